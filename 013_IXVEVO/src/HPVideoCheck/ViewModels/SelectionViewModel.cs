/*
 * Backs the selection screen with two commands and four localized strings. Next swaps the view for
 * a new BasicDiagsProcessing control through Navigator, and Cancel ends the whole process. Each
 * text property fetches its translation by key the first time it is read and caches it in its
 * backing field. A setter can override the cached text and raise change notification. Because the
 * getter reloads whenever the field is null or empty, setting a property to "" or null makes the
 * next read fetch the translation again.
 */
using System;

using System.Windows.Threading;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.UserControls.BasicDiags;

using System.Windows.Controls;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;

namespace HPVideoCheck.ViewModels
{
    class SelectionViewModel : ViewModelBase
    {
        private string _cancel;
        private string _next;
        private string _welcomeTitle;
        private string _warningText;

        public ICommand HandleCommandNext { get; set; }
        public ICommand HandleCommandCancel { get; set; }

        public SelectionViewModel()
        {
            HandleCommandCancel = new RelayCommand(HandleCommandCancelAction);
            HandleCommandNext = new RelayCommand(HandleCommandNextAction);
        }

        /// <summary>
        /// Builds a fresh BasicDiagsProcessing control on every Next, so no state carries over from
        /// an earlier visit to that screen.
        /// </summary>
        private void HandleCommandNextAction(object sender)
        {
            Navigator.NavigateToUserControl(new BasicDiagsProcessing());
        }

        /// <summary>
        /// Cancel does not navigate back; it ends the process with exit code 0.
        /// </summary>
        private void HandleCommandCancelAction(object sender)
        {
            System.Environment.Exit(0);
        }

        public string CancelButtonText
        {
            get
            {
                // The null-or-empty test is what makes the cache lazy. It also means an empty
                // translation is looked up again on every read instead of being cached.
                if (string.IsNullOrEmpty(_cancel))
                {
                    _cancel = Translations.Instance.GetTranslationFromKey("GLB_CancelButtonText");
                }

                return _cancel;
            }
            set
            {
                _cancel = value;
                // The name passed here must match the property name exactly, or bound controls
                // won't refresh when the text is overridden.
                OnPropertyChanged("CancelButtonText");
            }
        }

        public string NextButtonText
        {
            get
            {
                if (string.IsNullOrEmpty(_next))
                {
                    _next = Translations.Instance.GetTranslationFromKey("GLB_Next");
                }

                return _next;
            }
            set
            {
                _next = value;
                OnPropertyChanged("NextButtonText");
            }
        }

        public string WelcomeTitle
        {
            get
            {
                if (string.IsNullOrEmpty(_welcomeTitle))
                {
                    _welcomeTitle = Translations.Instance.GetTranslationFromKey("HPVideoCk_WelcomeTitle");
                }

                return _welcomeTitle;
            }
            set
            {
                _welcomeTitle = value;
                OnPropertyChanged("WelcomeTitle");
            }
        }

        public string WarningText
        {
            get
            {
                if (string.IsNullOrEmpty(_warningText))
                {
                    _warningText = Translations.Instance.GetTranslationFromKey("HPVideoCk_WARNING");
                }

                return _warningText;
            }
            set
            {
                _warningText = value;
                OnPropertyChanged("WarningText");
            }
        }
    }
}
