using System.ComponentModel;
using System.Windows;
using System.Xml;
using DrariRix.Models;
using DrariRix.Views.Pages;
using DrariRix.Views.Overlays;
using DrariRix.ViewModels.Main;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;

namespace DrariRix.ViewModels.Pages
{
    /// <summary>
    /// Drives the install page: on a worker, downloads the detected patches and upgrades, verifies and unpacks
    /// them, launches them (which reports each item and updates the pending status), then shows the Complete page.
    /// While it runs, the close button shows the NoCloseMessage overlay instead of exiting.
    /// </summary>
    public class InstallVM : ViewModelBase
    {
        static CommonFunctions cf = new CommonFunctions();
        static LogWriter LogWrite = new LogWriter();
        BackgroundWorker bw = new BackgroundWorker();

        public InstallVM()
        {
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);

            if (!DesignerProperties.GetIsInDesignMode(new DependencyObject()))
            {
                GlobalDataClass.boolInstallActive = true;
                bw.RunWorkerAsync();
            }
        }

        void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            string[] strListPatches = GlobalDataClass.strArrayGARRIRADetectObjectList;
            if (cf.checkInternet() == false)
            {
                LogWrite.addEntry("InstallVM: Not connected to Internet.");
                e.Result = "NoInternetInstall";
                return;
            }
            LogWrite.addEntry("InstallVM: DownloadPatchFiles = " + cf.DownloadPatchFiles(strListPatches, GlobalDataClass.ServerLocation));
            LogWrite.addEntry("InstallVM: VerifyAndMovePatchCabs = " + cf.VerifyAndMovePatchCabs(strListPatches));
            LogWrite.addEntry("InstallVM: LaunchPatches = " + cf.LaunchPatches(strListPatches));

            // LaunchPatches leaves in Pending the number of items that failed and will be retried.
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(GlobalDataClass.XMLfilePath);
            e.Result = xmlDoc.SelectSingleNode("/Status/Pending").InnerText == "0" ? "SystemUpToDate" : "GeneralErrorOccurred";
        }

        void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            GlobalDataClass.boolInstallActive = false;
            if (e.Error == null && (string)e.Result == "NoInternetInstall")
            {
                MainWindowVM.InternetRetry = false;
                GlobalDataClass.NoInternetPromptCaller = "Install";
                Navigator.SetOverlayContent(new NoInternet());
                Navigator.SetOverlayVisibility(true);
                return;
            }
            GlobalDataClass.CompleteMessageToken = e.Error == null ? (string)e.Result : "GeneralErrorOccurred";
            Navigator.NavigateToUserControl(new Complete());
        }
    }
}
