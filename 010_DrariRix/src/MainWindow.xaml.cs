using System.Windows;

namespace DrariRix
{
    /// <summary>
    /// The updater's window: the current page (MainWindowVM.AppContent) with the overlay above it.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
