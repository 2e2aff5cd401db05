namespace DrariRix.ViewModels.Pages
{
    using System;
    using System.Windows;
    using System.Windows.Input;
    using IXVEVO.SupportFramework.UI.Navigation;
    using IXVEVO.SupportFramework.UI.ViewModel;
    using IXVEVO.SupportFramework.Utilities;
    using DrariRix.Views.Pages;
    using DrariRix.Models;
    using System.Windows.Controls;

    public class PromptUpdateVM : ViewModelBase
    {

        #region Private Variable Initializations
        private string _DORDALIOCurrentVersion;
        private string _DORDALIOPayloadVersion;
        /// <summary>
        /// This instance is static and therefore shared by every PromptUpdateVM instance.
        /// </summary>
        private static CommonFunctions cf = new CommonFunctions();
        private string _IsVersionVisible;
        private string _PayloadLabel;

        #endregion Private Variable Initializations

        public ICommand HandlePromptUpdateCommandYes { get; set; }
        public ICommand HandlePromptUpdateCommandNo { get; set; }

        private csSettings SFSettings = new csSettings();
        LogWriter LogWrite = new LogWriter();

        public PromptUpdateVM()
        {

            HandlePromptUpdateCommandYes = new RelayCommand(handlecompromptupdatecomyes);
            HandlePromptUpdateCommandNo = new RelayCommand(handlecompromptupdatecomno);
            // The string is bound as a WPF Visibility value. The versions stay hidden unless the
            // offered version is strictly greater than the installed one.
            IsVersionVisible = "Collapsed";
            bool result = checkDORDALIOVersion();
            if (result == true)
            {
                IsVersionVisible = "Visible";
            }


            // In silent mode the accept path runs inside the constructor, so navigation happens
            // before this page is ever shown to the user.
            if (GlobalDataClass.OptionS == true)
            { 
                SilentYes();
            }

        }

        void handlecompromptupdatecomyes(object sender)
        {
            // UserAlreadyAcceptedUpdatePrompt is set only here and not in SilentYes, so a silent
            // accept leaves the flag unchanged.
            DrariRixLoading.boolPromptUpdateOverlayYes = true;
            GlobalDataClass.UserAlreadyAcceptedUpdatePrompt = true;

            // Without a high enough opt-in, nothing is installed: the scheduled-task fallback runs
            // and the user sees the up-to-date page.
            bool OptedinPatch = cf.CheckSilenceAndOptinForPatchInstall();
            
            if (OptedinPatch == true)
            {

                    // When GARRIRAFixFlag is false, the server call is started and Complete is shown
                    // without going through the Install page.
                    if(GlobalDataClass.GARRIRAFixFlag == false)
                    {
                        cf.CreateCallThreadSeperation(GlobalDataClass.ServerLocation);
                         GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                         Navigator.NavigateToUserControl(new Complete());
                    }
                    else
                    {

                        LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): All requirements met.  Proceed to Update/Patch installation");
                        LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Navigating to Install page.");

                        Navigator.NavigateToUserControl(new Install());
                    }


            }
            else
            {
                 LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                 cf.ScheduledTaskNoPriorityActions();
                 GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                 Navigator.NavigateToUserControl(new Complete());
            }

        }
        void handlecompromptupdatecomno(object sender)
        {

            // A refusal postpones the update rather than cancelling it. The Complete page shows
            // the postponed message.
            PromptUpdateResultActions.UserSaidNo();
            DrariRixLoading.boolPromptUpdateOverlayYes = false;
            GlobalDataClass.CompleteMessageToken = "UserPromptNoPostponed";
            Navigator.NavigateToUserControl(new Complete());


        }

        #region getters/setters

        public string IsVersionVisible
        {
            get
            {
                // A null backing field means "not yet computed". Setting any property back to null
                // makes the next get recompute it.
                if (_IsVersionVisible == null)
                {
                    _IsVersionVisible = "Collapsed";
                }
                return _IsVersionVisible;
            }
            set
            {
                _IsVersionVisible = value;
            }
        }

        public string DORDALIOCurrentVersion
        {
            get {
                    if (_DORDALIOCurrentVersion == null)
                    {
                        _DORDALIOCurrentVersion = SetDORDALIOCurrentVersionText();
                    }
                    return _DORDALIOCurrentVersion; 
            }
            set { _DORDALIOCurrentVersion = value; }
        }
        public string DORDALIOPayloadVersion
        {
            get
            {
                    if (_DORDALIOPayloadVersion == null)
                    {
                        _DORDALIOPayloadVersion = SetDORDALIOPayloadVersionText();
                    }
                    return _DORDALIOPayloadVersion;
            }
            set { _DORDALIOPayloadVersion = value; }
        }

        public string PayloadLabel
        {
            get
            {
                if (_PayloadLabel == null)
                {
                    _PayloadLabel = SetPayloadText();
                }
                return _PayloadLabel;
            }
            set
            {
                _PayloadLabel = value;
            }
        }

        #endregion getters/setters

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

        internal string SetDORDALIOPayloadVersionText()
        {
            try
            {
                // Index 4 of the detect list holds the offered version. A short or missing list
                // yields "" instead of throwing.
                return GlobalDataClass.strArrayGARRIRADetectObjectList[4];
            }
            catch 
            { 
                return ""; 
            }
        }

        internal bool checkDORDALIOVersion()
        {
        
            try
            {
                // Both strings must parse as System.Version, with two to four numeric parts. Parse
                // failures and a missing list entry return false, which keeps the versions hidden.
                Version _DORDALIOCurVersion = new Version(cf.GetDORDALIOVersion());
                Version _DORDALIOPayVersion = new Version(GlobalDataClass.strArrayGARRIRADetectObjectList[4]);

                if (_DORDALIOPayVersion > _DORDALIOCurVersion)
                { 
                    return true; 
                }
                
                return false;
                

            }
            catch 
            { 
                return false; 
            }

        }

        internal string SetPayloadText()
        {
            // The label names either an assistant upgrade or a patch, depending on what was
            // detected.
            if (cf.DORDALIOUpgradeDetected() == true)
            {
                return SFSettings.getResourceTranslation("DORDALIOAvailableVersion");
            }
            else
            {
                return SFSettings.getResourceTranslation("NewPatchAvailable");
            }
        }

        /// <summary>
        /// This mirrors the accept handler but skips the user-accepted flag. Its log entries still
        /// carry the handler's name.
        /// </summary>
        private void SilentYes()
        {
            DrariRixLoading.boolPromptUpdateOverlayYes = true;

            bool OptedinPatch = cf.CheckSilenceAndOptinForPatchInstall();

            if (OptedinPatch == true)
            {


                if (GlobalDataClass.GARRIRAFixFlag == false)
                {
                    cf.CreateCallThreadSeperation(GlobalDataClass.ServerLocation);
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Complete());
                }
                else
                {

                    LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): All requirements met.  Proceed to Update/Patch installation");
                    LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Navigating to Install page.");

                    Navigator.NavigateToUserControl(new Install());
                }


            }
            else
            {
                LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                cf.ScheduledTaskNoPriorityActions();
                GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                Navigator.NavigateToUserControl(new Complete());
            }

        }


    }
}
