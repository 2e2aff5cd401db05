using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using IXVEVO.BasicDiags.Models;
using IXVEVO.SupportFramework.Localization;

namespace IXVEVO.SupportFramework.UI.UserControls.BasicDiags
{
    /// <summary>
    /// Runs the model in Application.Properties["diagObj"] off the UI thread, shows progress over its
    /// GetDiagDuration(), offers Cancel (result INCOMPLETE), then shows the result text and defect code.
    /// </summary>
    public partial class BasicDiagsProcessing : UserControl
    {
        private BasicDiagsModelBase _diag;
        private DispatcherTimer _timer;
        private DateTime _started;
        private bool _done;

        public BasicDiagsProcessing()
        {
            InitializeComponent();
            Loaded += new RoutedEventHandler(Start);
        }

        private static string T(string key)
        {
            return Translations.Instance.GetTranslationFromKey(key);
        }

        private void Start(object sender, RoutedEventArgs e)
        {
            if (_diag != null)
                return;
            _diag = (BasicDiagsModelBase)Application.Current.Properties["diagObj"];
            _diag.DiagStatusUpdated += new EventHandler(Diag_DiagStatusUpdated);
            StatusText.Text = T("BasicDiags_Running");
            ActionButton.Content = T("GLB_CancelButtonText");
            _started = DateTime.Now;
            _timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(250) };
            _timer.Tick += new EventHandler(Timer_Tick);
            _timer.Start();
            BackgroundWorker bw = new BackgroundWorker();
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);
            bw.RunWorkerAsync();
        }

        private void Diag_DiagStatusUpdated(object sender, EventArgs e)
        {
            Dispatcher.BeginInvoke(new Action(ShowResult));
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            Progress.Value = Math.Min(99, (DateTime.Now - _started).TotalMilliseconds * 100 / _diag.GetDiagDuration());
        }

        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            _diag.Run();
        }

        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            _timer.Stop();
            _done = true;
            Progress.Value = 100;
            ShowResult();
            ActionButton.IsEnabled = true;
            ActionButton.Content = T("GLB_Close");
        }

        private void ShowResult()
        {
            BasicDiagsResultsData results = BasicDiagsModelBase.TCResults;
            switch (results.DiagResultType)
            {
                case BasicDiagsResultsData.ResultType.PASS:
                case BasicDiagsResultsData.ResultType.SUCCESS:
                    StatusText.Text = T(results.DiagResultText1);
                    break;
                case BasicDiagsResultsData.ResultType.INCOMPLETE:
                    StatusText.Text = T("BasicDiags_Cancelled");
                    break;
                default:
                    StatusText.Text = T("BasicDiags_Failed");
                    if (!string.IsNullOrEmpty(results.DefectCode))
                        DefectCodeText.Text = T("BasicDiags_DefectCode") + " " + results.DefectCode;
                    break;
            }
        }

        private void ActionButton_Click(object sender, RoutedEventArgs e)
        {
            if (_done)
            {
                Window.GetWindow(this).Close();
                return;
            }
            BasicDiagsModelBase.TCResults.DiagResultType = BasicDiagsResultsData.ResultType.INCOMPLETE;
            ActionButton.IsEnabled = false;
            StatusText.Text = T("BasicDiags_Cancelling");
        }
    }
}
