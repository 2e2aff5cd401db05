using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using DrariRix.Views.Pages;
using DrariRix.ViewModels.Main;
using DrariRix.Models;
using System.Windows.Input;
using System;

namespace DrariRix.ViewModels.Overlays
{
    /// <summary>
    /// Validates and initializes the NoInternet ViewModel
    /// </summary>
    public class NoInternetVM : ViewModelBase
    {
        /// <summary>
        /// The ICommand for the retry button
        /// </summary>
        public ICommand HandleCommandRetry { get; set; }

        /// <summary>
        /// The ICommand for the cancel button
        /// </summary>
        public ICommand HandleCommandCancel { get; set; }
        /// <summary>
        /// Sets up the commands
        /// </summary>
        public NoInternetVM()
        {
            // The commands are assigned before the silent-mode check, but in silent mode the
            // process exits before they can ever be used.
            HandleCommandRetry = new RelayCommand(handlecomretry);
            HandleCommandCancel = new RelayCommand(handlecomcancel);
            // If the /s flag was used and the device is offline, the app closes itself.
            // This is accomplished with Environment.Exit(0);
            if (GlobalDataClass.OptionS)
                Environment.Exit(0);

        }

        /// <summary>
        /// Closes the overlay and triggers a retry of internet connection
        /// </summary>
        /// <param name="sender"></param>
        private void handlecomretry(object sender)
        {
            // The flag is set before navigating so the page being loaded can see that a retry was
            // requested.
            MainWindowVM.InternetRetry = true;
            Navigator.SetOverlayVisibility(false); // just to be sure

            // Only the exact strings "Loading" and "Install" return to their step; any other
            // caller value, including null, falls through to the finished screen as up to date.
            switch (GlobalDataClass.NoInternetPromptCaller)
            {
                case "Loading":
                    Navigator.NavigateToUserControl(new Loading());
                    break;
                case "Install":
                    Navigator.NavigateToUserControl(new Install());
                    break;
                default:
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Complete());
                    break;
            }
        }

        /// <summary>
        /// Closes the overlay and returns UserPromptNoPostponed
        /// </summary>
        /// <param name="sender"></param>
        private void handlecomcancel(object sender)
        {
            MainWindowVM.InternetRetry = false;
            // The token has to be set before Complete is created, since that page reads it to pick
            // its message.
            GlobalDataClass.CompleteMessageToken = "UserPromptNoPostponed"; // Return User Prompt No, No Postponed
            Navigator.NavigateToUserControl(new Complete());
            // The overlay is hidden only after the Complete page has been navigated to.
            Navigator.SetOverlayVisibility(false);
            
        }
    }
}
