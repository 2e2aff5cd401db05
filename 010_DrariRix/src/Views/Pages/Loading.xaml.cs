/*
 * WPF user control code-behind whose constructor only builds its XAML-defined layout.
 */
using System.Windows;
using System.Windows.Controls;


namespace DrariRix.Views.Pages
{
    public partial class Loading : UserControl
    {
        public Loading()
        {
            InitializeComponent();
        }


    }
}
