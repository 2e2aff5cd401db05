/*
 * Holds the main window's bindable state: the current page, the overlay control and its
 * visibility, and the title. Static Navigator events feed it, and each handler copies the event's
 * sender into the matching property. Each property setter raises OnPropertyChanged so bound views
 * refresh. The close command exits the process unless GlobalDataClass reports an active install.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DrariRix.Models;
using DrariRix.Views.Pages;
using DrariRix.Views.Overlays;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using System.Windows.Input;

namespace DrariRix.ViewModels.Main
{
    public class MainWindowVM : ViewModelBase
    {
        private Translations MainTranslations = new Translations();
        
        private UserControl _currentusercontrol = null;
        private UserControl _currenoverlaycontrol = null;
        private string _mainwindowtitle = null;
        private System.Windows.Visibility _overlayvisible = Visibility.Collapsed;
        private Uri _currentOverlay = null;

        private PageNavigator nav = new PageNavigator();

        /// <summary>
        /// Backing field for IsOverLayVisible; overlays start hidden.
        /// </summary>
        private Visibility ovisible = Visibility.Collapsed;

        /// <summary>
        /// These are static so page view models such as LoadingVM can reset them without a
        /// reference to this instance.
        /// </summary>
        public static bool InternetRetry = false;
        public static bool UserUpdatePromptAlreadyPrompted = false;
        public static bool UserUpdatePromptYes = false;

        public ICommand CloseBtn { get; set; }

        #region Constructor/Destructor

        public MainWindowVM()
        {
            // The Navigator events pass the new value as the sender, which the handlers below cast
            // back.
            Navigator.NavigationUpdated += new EventHandler(HandleNavigationEvent);
            Navigator.OverlayVisibilityChanged += new EventHandler(HandleOverlayVisibilityChanged);
            Navigator.OverlayContentChanged += new EventHandler(HandleOverlayContentChanged);

            // Outside the designer, the window starts on the Loading page.
            if (!System.ComponentModel.DesignerProperties.GetIsInDesignMode(new DependencyObject()))
            {
                Navigator.CurrentUserControl = new Loading();
            }

            CloseBtn = new DelegateCommand<object>(CloseApp);
        }



        #endregion Constructor/Destructor

        private void HandleOverlayContentChanged(object sender, System.EventArgs args)
        {
            // A sender that is not a UserControl is ignored, leaving the current overlay
            // unchanged.
            if (sender is UserControl)
            {
                OverlayContent = (UserControl)sender;
            }
        }

        private void HandleOverlayVisibilityChanged(object sender, System.EventArgs args)
        {
            // A non-bool sender is ignored; true shows the overlay and false collapses it.
            if (sender is bool)
            {
                if ((bool)sender == true)
                {
                    IsOverLayVisible = Visibility.Visible;
                }
                else
                {
                    IsOverLayVisible = Visibility.Collapsed;
                }
            }
        }

        public void HandleNavigationEvent(object sender, System.EventArgs args)
        {
            // The cast expects the sender to be the new page control.
            AppContent = (UserControl)sender;
        }

        public void HandleOverlayNavigationVisibilityChangedEvent(object sender, System.EventArgs args)
        {

            // Unlike HandleOverlayVisibilityChanged, this takes a Visibility value directly as the
            // sender.
            IsOverLayVisible = (Visibility)sender;

        }

        private void CloseApp(Object obj)
        {
            // During an install, the close button shows the NoCloseMessage overlay instead of
            // exiting; that overlay's OK command only hides it again.
            if (GlobalDataClass.boolInstallActive)
            {
                GlobalDataClass.NoInternetPromptCaller = "Loading";
                Navigator.SetOverlayContent(new NoCloseMessage());
                Navigator.SetOverlayVisibility(true);
            }
            else
            {
                System.Environment.Exit(0);
            }
        }

        #region "MainWindow Properties"
        public string MainWindowTitle
        {
            get
            {
                // The title is read from translations on first access, or again after null has
                // been assigned.
                if (_mainwindowtitle == null)
                {

                    _mainwindowtitle = MainTranslations.ResourceTitle;

                }
                return _mainwindowtitle;
            }

            set
            {
                _mainwindowtitle = value;
                OnPropertyChanged("MainWindowTitle");
            }
        }

        public UserControl AppContent
        {
            get
            {
                return _currentusercontrol;
            }
            set
            {
                _currentusercontrol = value;
                OnPropertyChanged("AppContent");
            }
        }

        public UserControl OverlayContent
        {
            get
            {
                // When nothing has been assigned, the overlay defaults to a NoInternet control,
                // which is created once and then kept.
                if (_currenoverlaycontrol == null)
                {
                    _currenoverlaycontrol = new NoInternet();
                }

                return _currenoverlaycontrol;
            }
            set
            {
                _currenoverlaycontrol = value;
                OnPropertyChanged("OverlayContent");
            }
        }

        public Visibility IsOverLayVisible
        {
            get
            {
                return ovisible;
            }

            set
            {
                ovisible = value;
                OnPropertyChanged("IsOverLayVisible");
            }
        }
        #endregion
    }
}
