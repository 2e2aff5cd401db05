using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;

namespace InstallDORDALIO
{
	public partial class RemPrev : Form
	{
		#region Declarations
		private delegate void UpdateProgress();
		private InstallTasks.RunTasks _runTasks;		
		BackgroundWorker bgInstaller;
		private bool isSilent;
        private bool _isUpgrade;
		#endregion
		/// <summary>
		/// Initializes a new instance of the <see cref="RemPrev"/> class.
		/// </summary>
		/// <param name="runTasks">The task to run.</param>
		/// <param name="bIsSilent">if set to <c>true</c> the window is hidden.</param>
		/// <param name="isUpgrade">if set to <c>true</c> the task is part of an upgrade.</param>
		internal RemPrev(InstallTasks.RunTasks runTasks, bool bIsSilent, bool isUpgrade)
		{
			InitializeComponent();
			this.isSilent = bIsSilent;
            _isUpgrade = isUpgrade;

			if (bIsSilent)
			{
				this.Visible = false;
				this.WindowState = FormWindowState.Minimized;
				this.ShowInTaskbar = false;
			}

            if (runTasks == InstallTasks.RunTasks.InstallHelpSupportPre)
            {
                this.lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_Init");
            }
            else if (runTasks == InstallTasks.RunTasks.RemoveASL)
            {
                this.lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            }
            else if (runTasks == InstallTasks.RunTasks.RemoveALL)
            {
                this.lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            }
            else if (runTasks == InstallTasks.RunTasks.RemoveStandAloneResources)
            {
                this.lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            }
            else
            {
                this.lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_finishing");
            }

			_runTasks = runTasks;
		}

		#region Events
		/// <summary>
		/// Handles the Load event of the RemPrev control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		private void RemPrev_Load(object sender, EventArgs e)
		{
			// Starts just above zero so the bar shows some fill before the first tick;
			// updateProgress adds 4 per tick below 30.
			progressBar1.Value = 2;
			progressBar1.Enabled = true;

			timer = new System.Windows.Forms.Timer();

			// The preparatory step ticks every 500 ms, other steps every 3000 ms, so the bar
			// climbs faster while that step runs.
			if (_runTasks == InstallTasks.RunTasks.InstallHelpSupportPre)
			{
				timer.Interval = 500;
			}
			else
			{
				timer.Interval = 3000;
			}
			
			timer.Tick += new EventHandler(this.tim_Tick);
			timer.Start();

			// The step runs on a worker thread so the UI thread stays free to pump the timer ticks
			// and repaint the bar.
			bgInstaller = new System.ComponentModel.BackgroundWorker();			
			bgInstaller.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgInstaller_DoWork);			
			bgInstaller.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgInstaller_RunWorkerCompleted);

			bgInstaller.RunWorkerAsync();
		}

		/// <summary>
		/// Handles the RunWorkerCompleted event of the bgInstaller control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.ComponentModel.RunWorkerCompletedEventArgs"/> instance containing the event data.</param>
		private void bgInstaller_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			// Only the InstallTaskBar step turns the worker's result into a dialog result;
			// e.Result must then be a bool, or the cast throws. Other steps close with the default
			// dialog result.
			if (_runTasks == InstallTasks.RunTasks.InstallTaskBar)
			{
				if (e.Error == null && (bool)e.Result)
				{
					this.DialogResult = DialogResult.Yes;
				}
				else
				{
					this.DialogResult = DialogResult.No;
				}
			}

			// Stop the timer before closing so no tick runs against a form that is being disposed.
			this.timer.Stop();
			this.Close();


		}

		/// <summary>
		/// Handles the DoWork event of the bgInstaller control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
		private void bgInstaller_DoWork(object sender, DoWorkEventArgs e)
		{			
			e.Result = InstallTasks.performInstallerTask(_runTasks);

		}

		/// <summary>
		/// Handles the Tick event of the tim control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		private void tim_Tick(object sender, EventArgs e)
		{
			// The Windows Forms timer already ticks on the UI thread, so Invoke runs
			// updateProgress synchronously on that same thread.
			UpdateProgress d = new UpdateProgress(this.updateProgress);
			this.Invoke(d, new object[] { });

		}

		/// <summary>
		/// Updates the progressBar.
		/// </summary>
		private void updateProgress()
		{
            try
            {
                // The bar loops instead of finishing: it climbs fast at first, slows near the top,
                // then drops back to 30 and climbs again. Starting at 2 it goes 2, 6, ..., 30, 33,
                // ..., 60, 62, ..., 90, 91, ..., 100, then 30.
                if (progressBar1.Value < 101)
                {
                    if (progressBar1.Value > 99)
                    {
                        progressBar1.Value = 30;
                    }
                    // These checks run one after another on the updated value, so a reset to 30 at
                    // 100 and the +3 step at 30 both happen in the same tick, giving 33.
                    if (progressBar1.Value > 89 && progressBar1.Value < 100)
                    {
                        progressBar1.Value = progressBar1.Value + 1;
                    }
                    if (progressBar1.Value < 90 && progressBar1.Value > 59)
                    {
                        progressBar1.Value = progressBar1.Value + 2;
                    }
                    else if (progressBar1.Value < 60 && progressBar1.Value > 29)
                    {
                        progressBar1.Value = progressBar1.Value + 3;
                    }
                    else if (progressBar1.Value < 30)
                    {
                        progressBar1.Value = progressBar1.Value + 4;
                    }
                }
            }
            catch
            {
                // If setting Value throws, for example when it leaves the bar's range, the bar
                // restarts at 20 instead of ending the loop.
                progressBar1.Value = 20;
            }

		}
		#endregion
    }
}
