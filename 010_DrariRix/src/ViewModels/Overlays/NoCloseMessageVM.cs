/*
 * Backs the overlay shown when closing is refused; its OK command hides the overlay through
 * Navigator and does nothing else.
 */
using DrariRix.Models;
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;

namespace DrariRix.ViewModels.Overlays
{
    public class NoCloseMessageVM : ViewModelBase
    {
        public ICommand HandleCommandOK { get; set; }

        public NoCloseMessageVM()
        {
            HandleCommandOK = new IXVEVO.SupportFramework.UI.ViewModel.RelayCommand(handlecomok);
        }

        private void handlecomok(object sender)
        {
            Navigator.SetOverlayVisibility(false);
        }

    }
}
