/*
 * At startup, exits the process if another instance is already running; otherwise it creates the
 * TV tuner diagnostic model and stores it in the application properties under "diagObj".
 */
using System;
using System.Windows;
using IXVEVO.BasicDiags.Models;
using IXVEVO.SupportFramework.UI.Utilities;

namespace IXVEVO.BasicDiags
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            if (SingleInstance.isTaskRunning())
                Environment.Exit(0);
            BasicDiagsModelBase diagObj = new TvTunerCheckDiag();
            this.Properties["diagObj"] = diagObj;
        }
    }
}
