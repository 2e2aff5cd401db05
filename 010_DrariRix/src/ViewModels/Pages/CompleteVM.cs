using IXVEVO.SupportFramework.UI.ViewModel;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Controls;
using System.Windows.Input;

namespace DrariRix.ViewModels.Pages
{
    public class CompleteVM : ViewModelBase
    {
        private static Models.CommonFunctions cf = new Models.CommonFunctions();
        private Models.csSettings SFSettings = new Models.csSettings();
        internal string strHPSAURL = "http://www.support-assistant.example/go/assistant";
        internal string strCompleteMessageToken;
        private string _completemessage;
        private string _DORDALIOCurrentVersion;
        private string _IsLinkVisible;

        public CompleteVM()
        {
            strCompleteMessageToken = Models.GlobalDataClass.CompleteMessageToken;
            // The registry test value may replace the token read from global data, so it must run
            // before the link visibility check below.
            CompleteMessageOverride(); //for testing
            HandleCommandOK = new RelayCommand(handlecomok);
            HandleCommandGoToWebsite = new RelayCommand(handlecommandgotowebsite);
            SetHPSAURL();
            IsLinkVisible = "Collapsed";
            if (strCompleteMessageToken == "GeneralErrorOccurred")
            {
                IsLinkVisible = "Visible";
            }
            // With OptionS set the process exits during construction and the page is never shown.
            if (Models.GlobalDataClass.OptionS)
            {
                Environment.Exit(0);
            }
        }

        private void handlecomok(object sender)
        {
            Environment.Exit(0);
        }

        private void handlecommandgotowebsite(object sender)
        {
            IXVEVO.SupportFramework.Utilities.Tasks.CommonTasks.LaunchRedirector("DordalioCountrySites");
        }

        public System.Windows.Input.ICommand HandleCommandOK { get; set; }
        public System.Windows.Input.ICommand HandleCommandGoToWebsite { get; set; }

        /// <summary>
        /// Only the error message embeds a hyperlink, placed between the two halves of the failure
        /// text.
        /// </summary>
        public List<Inline> CompleteMessageInline
        {
            get
            {
                List<Inline> messagesInline = new List<Inline>();
                switch (strCompleteMessageToken)
                {
                    case "SystemUpToDate":
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("UPGSuccess") });
                        break;

                    case "UserPromptNoPostponed":
                        // This token exits the process as soon as the message is read, so the
                        // postponed text is never returned.
                        Environment.Exit(0);
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("UpdatePostponed") });
                        break;

                    case "GeneralErrorOccurred":
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("UPGFail") });
                        messagesInline.Add(DORDALIOHyperLink());
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("UPGFail2") });
                        break;

                    case "NoInternet":
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("Not_connected") });
                        break;

                    default:
                        messagesInline.Add(new Run { Text = SFSettings.getResourceTranslation("UPGSuccess") });
                        break;
                }

                return messagesInline;
            }
        }

        public string CompleteMessage
        {
            get
            {
                // The text is computed on first read and cached; assigning null makes the next
                // read compute it again.
                if (_completemessage == null)
                {
                    _completemessage = SetCompleteMessageText(strCompleteMessageToken);
                }
                return _completemessage;
            }
            set
            {
                _completemessage = value;
            }
        }


        //anchor link visibility
        public string IsLinkVisible
        {
            get
            {
                if (_IsLinkVisible == null)
                {
                    _IsLinkVisible = "Collapsed";
                }
                return _IsLinkVisible;
            }
            set
            {
                _IsLinkVisible = value;
            }
        }

        public string DORDALIOCurrentVersion
        {
            get
            {
                if (_DORDALIOCurrentVersion == null)
                {
                    _DORDALIOCurrentVersion = SetDORDALIOCurrentVersionText();
                }
                return _DORDALIOCurrentVersion;
            }
            set
            {
                _DORDALIOCurrentVersion = value;
            }
        }

        /// <summary>
        /// Any failure reading the version shows an empty string instead of stopping the page.
        /// </summary>
        internal string SetDORDALIOCurrentVersionText()
        {
            try
            {
                return cf.GetDORDALIOVersion();
            }
            catch
            {
                return "";
            }
        }

        internal string SetCompleteMessageText(string strMessageToken)
        {
            switch (strMessageToken)
            {
                case "SystemUpToDate":
                    return SFSettings.getResourceTranslation("UPGSuccess");

                case "UserPromptNoPostponed":
                    Environment.Exit(0);
                    return SFSettings.getResourceTranslation("UpdatePostponed");

                case "GeneralErrorOccurred":
                    return SFSettings.getResourceTranslation("UPGFailTitle");

                case "NoInternet":
                    return SFSettings.getResourceTranslation("Not_connected");

                default:
                    return SFSettings.getResourceTranslation("UPGSuccess");
            }
        }

        /// <summary>
        /// Japanese UI language gets a local site; every other language uses the global address.
        /// </summary>
        internal void SetHPSAURL()
        {
            string strAslLanguage = SFSettings.getAslLanguage();
            switch (strAslLanguage)
            {
                case "ja-JP":
                    strHPSAURL = "http://jp.support-assistant.example/program/assistant/jp/ja/";
                    break;

                default:
                    strHPSAURL = "http://www.support-assistant.example/go/assistant";
                    break;

            }
        }

        private Hyperlink DORDALIOHyperLink()
        {
            Hyperlink hl = new Hyperlink
            {
                 
            };
            TextBlock tb =
                new TextBlock()
                {
                    HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
                    Text = strHPSAURL,
                };
               hl.Inlines.Add(tb);
            // The link text shows strHPSAURL, but clicking opens the country redirector rather
            // than that address.
            hl.Click += new RoutedEventHandler(HPSAURLLink_Click);
            return hl;
        }

        private void HPSAURLLink_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                IXVEVO.SupportFramework.Utilities.Tasks.CommonTasks.LaunchRedirector("DordalioCountrySites");
            }
            catch (Exception)
            {
            }
        }

        private void CompleteMessageOverride()
        {
            try
            {
                // A test registry value selects the completion message; a missing, unknown or
                // unreadable value keeps the token from global data.
                string strRegMessage = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\GARRIRACompleteMessage");
                switch (strRegMessage)
                {
                    case "0": //regular
                        strCompleteMessageToken = Models.GlobalDataClass.CompleteMessageToken;
                        break;

                    case "1": //up to date
                        strCompleteMessageToken = "SystemUpToDate";
                        break;

                    case "2": //general error
                        strCompleteMessageToken = "GeneralErrorOccurred";
                        break;

                    case "3": //patches to install (MCURepairNeeded)
                        strCompleteMessageToken = "InstallPatches";
                        break;

                    case "4": //no internet
                        strCompleteMessageToken = "NoInternet";
                        break;

                    case "5": //user update prompt needed
                        strCompleteMessageToken = "UserUpdatePromptNeeded";
                        break;
                    case "6": //user no upt allowed
                        strCompleteMessageToken = "UserPromptNoPostponed";
                        break;

                    default:
                        strCompleteMessageToken = Models.GlobalDataClass.CompleteMessageToken;
                        break;
                }
            }
            catch
            {
                strCompleteMessageToken = Models.GlobalDataClass.CompleteMessageToken;
            }
        }
    }



}
