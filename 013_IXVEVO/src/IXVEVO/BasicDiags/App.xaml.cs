/*
 * On startup, exits at once if another instance is already running. Otherwise it stores the video
 * diagnostic model and the selection overlay in Application.Properties under "diagObj" and
 * "StartupScreen", for other code to read.
 */
using System;
using System.Windows;
using IXVEVO.BasicDiags.Models;
using HPVideoCheck.Views.Controls;
using IXVEVO.SupportFramework.UI.UserControls.BasicDiags;
using System.Windows.Controls;
using IXVEVO.SupportFramework.UI.UserControls.Windows;

namespace IXVEVO.BasicDiags
{
    public partial class App : Application
    {
        SelectionOverlay VideoCheckSelection;

        void Application_Startup(object sender, StartupEventArgs e)
        {
            if (IXVEVO.SupportFramework.UI.Utilities.SingleInstance.isTaskRunning())
            {
                // Exits before anything is put into Application.Properties, so a second instance
                // leaves no shared state behind.
                System.Environment.Exit(0);
            }

            // VideoCheckDiagObj is a field initializer, so it already exists when the application
            // object is built, before Startup fires.
            Current.Properties["diagObj"] = VideoCheckDiagObj;
            VideoCheckSelection = new SelectionOverlay();
            Current.Properties["StartupScreen"] = VideoCheckSelection;
        }

        VideoCheckDiag VideoCheckDiagObj = new VideoCheckDiag();
    }
}
