using System.Windows.Controls;

namespace DrariRix.Views.Overlays
{
    /// <summary>
    /// Shown over the page when there is no Internet connection: Retry or Cancel.
    /// </summary>
    public partial class NoInternet : UserControl
    {
        public NoInternet()
        {
            InitializeComponent();
        }
    }
}
