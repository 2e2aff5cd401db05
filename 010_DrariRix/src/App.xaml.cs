/*
 * Hooks application exit so any running WaitWindow.exe is killed before the process ends. If that
 * throws, it retries the kill, sends report code 1 and exits with code 1.
 */
using System;
using DrariRix.Models;
using System.Windows;

namespace DrariRix
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        DrariRix.Models.CommonFunctions cf = new CommonFunctions();

        private void Application_Startup(object sender, StartupEventArgs e)
        {
            // Attaching this at startup makes App_Exit run on every normal application exit.
            Exit += new ExitEventHandler(App_Exit);
        }

        private void App_Exit(object sender, ExitEventArgs e)
        {
            try
            {
                cf.killProcess("WaitWindow.exe", true);
                Environment.Exit(0);
            }
            catch (Exception)
            {
                cf.killProcess("WaitWindow.exe", true);
                cf.CreateSendReport(1, GlobalDataClass.strLaunchPoint);
                Environment.Exit(1);
            }
        }
    }
}
