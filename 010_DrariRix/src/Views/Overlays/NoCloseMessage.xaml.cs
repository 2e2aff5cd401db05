using System.Windows.Controls;

namespace DrariRix.Views.Overlays
{
    /// <summary>
    /// This class needs to control the display of the message for entering the waterline period 
    /// where the update process can no longer be stopped.
    /// </summary>
    public partial class NoCloseMessage : UserControl
    {
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public NoCloseMessage()
        {
            // Loads the layout from the markup file; without this call the panel shows no message
            // and named elements stay null.
            InitializeComponent();
        }
    }
}
