using System.Windows.Controls;
using HPVideoCheck.ViewModels;

namespace HPVideoCheck.Views.Controls
{
    /// <summary>
    /// The video check's welcome screen (App's StartupScreen): title, warning, Next and Cancel from SelectionViewModel.
    /// </summary>
    public partial class SelectionOverlay : UserControl
    {
        public SelectionOverlay()
        {
            InitializeComponent();
            DataContext = new SelectionViewModel();
        }
    }
}
