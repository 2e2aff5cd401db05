using System.Windows;
using System.Windows.Controls;
using DrariRix.ViewModels.Pages;

namespace DrariRix.Views.Pages
{
    /// <summary>
    /// The finished page: the message for CompleteMessageToken; for an error, the text with the support link.
    /// </summary>
    public partial class Complete : UserControl
    {
        public Complete()
        {
            InitializeComponent();
        }

        private void Complete_Loaded(object sender, RoutedEventArgs e)
        {
            // TextBlock.Inlines cannot be bound, so the view model's inlines (text and hyperlink) are placed here.
            MessageText.Inlines.Clear();
            MessageText.Inlines.AddRange(((CompleteVM)DataContext).CompleteMessageInline);
        }
    }
}
