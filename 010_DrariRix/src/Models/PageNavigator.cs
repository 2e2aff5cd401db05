/*
 * Keeps the current page, overlay and overlay visibility in static fields shared by every
 * PageNavigator instance. Setting any of them raises a matching static event, passing the new
 * value as sender and EventArgs.Empty. The constructor seeds the page and overlay URIs only while
 * they are still null, so later instances keep whatever an earlier one set.
 */
using System;
using System.Windows;


namespace DrariRix.Models
{
    public class PageNavigator
    {
        private static Uri currentpage;
        private static Uri currentoverlay;
        /// <summary>
        /// Defaults to Visibility.Visible, the enum's zero value.
        /// </summary>
        private static Visibility overlayVisibilityState;

        public static event EventHandler NavigationPageUpdated;
        public static event EventHandler NavigationOverlayUpdated;
        public static event EventHandler NavigationOverlayVisibilityChanged;

        public void UpdatePageVM()
        {
            // Copying the delegate to a local before the null check means a handler removed
            // between check and call cannot cause a null invocation.
            EventHandler handler = NavigationPageUpdated;
            if (handler != null) handler(this.CurrentPage, EventArgs.Empty);
        }
        public void UpdateOverlayVM()
        {
            EventHandler handler = NavigationOverlayUpdated;
            if (handler != null) handler(this.CurrentOverlay, EventArgs.Empty);
        }
        public void UpdateOverlayVisibilityVM()
        {
            EventHandler handler = NavigationOverlayVisibilityChanged;
            if (handler != null) handler(this.CurrentOverlayVisibility, EventArgs.Empty);
        }
        public PageNavigator()
        {
            if (currentpage == null)
            {
                currentpage = new Uri("../Views/Pages/Loading.xaml", UriKind.RelativeOrAbsolute);
            }
            if (currentoverlay == null)
            {
                currentoverlay = new Uri("../Views/Overlays/PromptUpdate.xaml", UriKind.RelativeOrAbsolute);
            }
        }
        public Uri CurrentPage
        {
            get
            {
                return currentpage;
            }
            set
            {
                // Only CurrentPage skips unchanged values. Uri's != compares by value, so
                // assigning an equal Uri raises no event, while the overlay setters always raise
                // theirs.
                if (value != currentpage)
                {
                    currentpage = value;
                    this.UpdatePageVM();
                }
            }
        }
        public Uri CurrentOverlay
        {
            get
            {
                return currentoverlay;
            }
            set
            {
                currentoverlay = value;
                this.UpdateOverlayVM();
            }
        }
        public Visibility CurrentOverlayVisibility
        {
            get
            {
                return overlayVisibilityState;
            }
            set
            {
                overlayVisibilityState = value;
                this.UpdateOverlayVisibilityVM();
            }
        }
    }

}
