using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.UserControls.BasicDiags;

namespace IXVEVO.SupportFramework.UI.UserControls.Windows
{
    /// <summary>
    /// The shared window of the basic diagnostics (the StartupUri of their App.xaml). It shows the page of the
    /// Navigator: first the program's Properties["StartupScreen"] when it set one, else the processing screen.
    /// </summary>
    public partial class BasicDiagsWindow : Window
    {
        public BasicDiagsWindow()
        {
            InitializeComponent();
            Title = Assembly.GetEntryAssembly().GetName().Name;
            Navigator.NavigationUpdated += new EventHandler(HandleNavigationEvent);
            Navigator.NavigateToUserControl(Application.Current.Properties["StartupScreen"] as UserControl ?? new BasicDiagsProcessing());
        }

        private void HandleNavigationEvent(object sender, EventArgs e)
        {
            PageHost.Content = Navigator.CurrentUserControl;
        }
    }
}
