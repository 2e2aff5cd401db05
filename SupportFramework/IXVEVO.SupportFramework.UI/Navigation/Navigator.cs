using System;
using System.Windows.Controls;

namespace IXVEVO.SupportFramework.UI.Navigation
{
    /// <summary>
    /// The page a framework window shows. Setting CurrentUserControl raises NavigationUpdated, on which the window
    /// shows the new page.
    /// </summary>
    public static class Navigator
    {
        private static UserControl _currentUserControl;

        public static event EventHandler NavigationUpdated;

        public static UserControl CurrentUserControl
        {
            get { return _currentUserControl; }
            set
            {
                _currentUserControl = value;
                EventHandler handler = NavigationUpdated;
                if (handler != null)
                    handler(value, EventArgs.Empty);
            }
        }

        public static void NavigateToUserControl(UserControl userControl)
        {
            CurrentUserControl = userControl;
        }

        /// <summary>Raised with the overlay's new content (a UserControl) as the sender.</summary>
        public static event EventHandler OverlayContentChanged;

        /// <summary>Raised with the overlay's visibility (a boxed bool) as the sender.</summary>
        public static event EventHandler OverlayVisibilityChanged;

        public static void SetOverlayContent(UserControl userControl)
        {
            EventHandler handler = OverlayContentChanged;
            if (handler != null)
                handler(userControl, EventArgs.Empty);
        }

        public static void SetOverlayVisibility(bool visible)
        {
            EventHandler handler = OverlayVisibilityChanged;
            if (handler != null)
                handler(visible, EventArgs.Empty);
        }
    }
}
