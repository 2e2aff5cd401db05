/*
 * Calls CloseSafely on a DORDALIOCommunicator, then starts the loading work on a BackgroundWorker.
 * When the work finishes, its string result is mapped to the next page, overlay or completion
 * token. Any exception in the work logs the error, sends report 98885, kills WaitWindow.exe and
 * ends the process with that code.
 */
using System;
using System.ComponentModel;
using System.Windows;
using DrariRix.Models;
using DrariRix.Views.Pages;
using DrariRix.Views.Overlays;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using DrariRix.ViewModels.Main;
using IXVEVO.SupportFramework.Communicator;

namespace DrariRix.ViewModels.Pages
{
    /// <summary>
    /// Drives the loading page: runs DrariRixLoading off the UI thread and routes to the next page or
    /// overlay by its string result.
    /// </summary>
    public class LoadingVM : ViewModelBase
    {
        //Handle any issues w/ closing out software gracefully
        static CommonFunctions cf = new CommonFunctions();
        /// <summary>
        /// This is the launch point sent with the crash report; here it is fixed at "0", whereas
        /// App reads it from GlobalDataClass.
        /// </summary>
        static string strLaunchPoint = "0";
        static LogWriter LogWrite = new LogWriter();

        private Translations trans = new Translations();

        #region Constructor/Destructor
        public LoadingVM()
        {
            IXVEVO.SupportFramework.Communicator.IHPSACommunicator comm = new IXVEVO.SupportFramework.Communicator.DORDALIOCommunicator();
            comm.CloseSafely();

            // bw is declared at the end of the class, but as a field initializer it already exists
            // before this constructor body runs.
            bw.WorkerReportsProgress = true;
            bw.WorkerSupportsCancellation = true;
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);

            // The work is skipped in the designer so it never runs at design time.
            if (!DesignerProperties.GetIsInDesignMode(new DependencyObject()))
            {
                bw.RunWorkerAsync();
            }
        }

        private void DestroyHandlers()
        {
            // Removing a newly built delegate still detaches the original handler, because
            // delegates with the same target and method compare equal.
            bw.DoWork -= new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);
        }
        #endregion

        #region Backgroundworker
        void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                DrariRixLoading DrariRixLoading = new DrariRixLoading();
                e.Result = DrariRixLoading.PerformDrariRixLoading();
                
            }
            catch (Exception ex)
            {
                // The exit below ends the whole process from the worker thread, so no result is
                // routed after a failure.
                LogWrite.addEntry("App.StartUp(): Catch statement e = " + ex.Message);
                cf.CreateSendReport(98885, strLaunchPoint);
                LogWrite.addEntry("App.StartUp(): Catch statement: WaitWindow.exe closed.");
                cf.killProcess("WaitWindow.exe", true);
                System.Environment.Exit(98885);
            }
        }

        void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            DestroyHandlers();        

            //Result = Is any additional work require
            switch((string) e.Result)
            {
                // A null or unrecognised result falls to default, which shows Complete as
                // SystemUpToDate. For example, a null result casts to a null string and matches no
                // case.
                case "SystemUpToDate":
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Complete());
                    break;
                case "InstallPatches":
                    Navigator.NavigateToUserControl(new Install());
                    break;               
                case "NoInternet":
                    // Both no-internet cases clear InternetRetry; they differ only in the
                    // NoInternetPromptCaller value, Loading or Install.
                    MainWindowVM.InternetRetry = false;
                    GlobalDataClass.NoInternetPromptCaller = "Loading";
                    Navigator.SetOverlayContent(new NoInternet());
                    Navigator.SetOverlayVisibility(true);
                    break;
                case "NoInternetInstall":
                    MainWindowVM.InternetRetry = false;
                    GlobalDataClass.NoInternetPromptCaller = "Install";
                    Navigator.SetOverlayContent(new NoInternet());
                    Navigator.SetOverlayVisibility(true);
                    break;
                case "UserPromptNoPostponed":
                    // Postponed prompts and up-to-date systems share the Complete page and are
                    // told apart only by CompleteMessageToken.
                    GlobalDataClass.CompleteMessageToken = "UserPromptNoPostponed";
                    Navigator.NavigateToUserControl(new Complete());
                    break;
                case "UserUpdatePromptNeeded":
                    Navigator.NavigateToUserControl(new PromptUpdate());
                    break;                
                default:
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Complete());
                    break;
            }            
        }
        #endregion

        #region Properties
        private string _loadingtext = null;
        public string LoadingText
        {
            get
            {
                // The text is filled lazily from translations, and assigning null makes the next
                // read reload it. The setter raises no change notification.
                if (_loadingtext == null)
                {
                    _loadingtext = trans.LoadingText;
                }
                return _loadingtext;
            }
            set
            {
                _loadingtext = value;
            }
        }

        BackgroundWorker bw = new BackgroundWorker();
        #endregion

    } //end class
}
