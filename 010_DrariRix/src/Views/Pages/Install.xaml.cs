/*
 * WPF user control code-behind: the constructor builds the layout defined in XAML, and a
 * routed-event handler shows a fixed message box.
 */
using System.Windows;
using System.Windows.Controls;

namespace DrariRix.Views.Pages
{
    public partial class Install : UserControl
    {
        public Install()
        {
            InitializeComponent();
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            MessageBox.Show("I am in Page Install");
        }
    }
}
