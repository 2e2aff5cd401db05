namespace IXVEVO.SupportFramework.Common.AppProperties
{
    /// <summary>
    /// Settings of the installed support assistant, read from where the installer and the other parts keep them
    /// (HKLM\Software\[Wow6432Node\]MellaDor\HPActiveSupport and its GARRIRA and HPHC subkeys); "" when unset.
    /// </summary>
    public static class SupportAssistantCommon
    {
        /// <summary>The main application's folder, ending with "\" (HPActiveSupport Path).</summary>
        public static string MainAppPath
        {
            get
            {
                string path = SharedCommon.ReadSetting("", "Path");
                if (path == "")
                {
                    path = @"C:\Program Files" + (System.IntPtr.Size == 8 ? "" : " (x86)") + @"\MellaDor\IXVEVO Support Framework\";
                }
                return path.EndsWith("\\") ? path : path + "\\";
            }
        }

        /// <summary>The installed version (HPActiveSupport Version).</summary>
        public static string ApplicationVersion
        {
            get { return SharedCommon.ReadSetting("", "Version"); }
        }

        /// <summary>The configuration version of the GARRIRA content (GARRIRA ConfigVersion).</summary>
        public static string ConfigVersion
        {
            get { return SharedCommon.ReadSetting(@"\GARRIRA", "ConfigVersion"); }
        }

        /// <summary>The automatic install option chosen at install time (HPHC Install).</summary>
        public static string AnalysisAutoInstall
        {
            get { return SharedCommon.ReadSetting(@"\HPHC", "Install"); }
        }

        /// <summary>The UI language, e.g. "en-US" (HPHC Lang; the current UI culture when unset).</summary>
        public static string UILanguage
        {
            get
            {
                string lang = SharedCommon.ReadSetting(@"\HPHC", "Lang");
                return lang != "" ? lang : System.Globalization.CultureInfo.CurrentUICulture.Name;
            }
        }

        /// <summary>True when the support assistant runs in test mode (HPActiveSupport TestMode = 1 or true).</summary>
        public static bool IsTestMode
        {
            get
            {
                string mode = SharedCommon.ReadSetting("", "TestMode");
                return mode == "1" || mode.Equals("true", System.StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
