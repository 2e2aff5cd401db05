using System.Windows.Controls;

namespace DrariRix.Views.Pages
{
    /// <summary>
    /// Asks whether to install the updates found now (Yes) or postpone them (No).
    /// </summary>
    public partial class PromptUpdate : UserControl
    {
        public PromptUpdate()
        {
            InitializeComponent();
        }
    }
}
