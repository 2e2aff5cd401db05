using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Management;
using Microsoft.Win32;

namespace InstallDORDALIO
{
    /// <summary>
    /// The installer's settings: the gates, the assistant's folders and registry (HKLM\Software\[Wow6432Node\]
    /// MellaDor\HPActiveSupport, where the other parts read it), the settings kept over an upgrade, and the URL protocols.
    /// </summary>
    class csSettings
    {
        private const string Vendor = "Velvito-Calmelix";
        private const string ProductName = "IXVEVO Support Assistant";

        /// <summary>"Wow6432Node\" on 64-bit Windows (it holds a SysWOW64 folder), else "".</summary>
        internal string str64RegPath
        {
            get { return Directory.Exists(Environment.GetEnvironmentVariable("windir") + "\\SysWOW64") ? "Wow6432Node\\" : ""; }
        }

        /// <summary>The 32-bit program files folder, without a trailing "\".</summary>
        internal string progFilesPath
        {
            get { return Environment.GetEnvironmentVariable(str64RegPath != "" ? "ProgramFiles(x86)" : "ProgramFiles"); }
        }

        private string keyPath(string subKey)
        {
            return "Software\\" + str64RegPath + "MellaDor\\HPActiveSupport" + (subKey == "" ? "" : "\\" + subKey);
        }

        private string getValue(string subKey, string name)
        {
            using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(keyPath(subKey)))
                return rk == null ? "" : Convert.ToString(rk.GetValue(name, ""));
        }

        private void setValue(string subKey, string name, string value)
        {
            using (RegistryKey rk = Registry.LocalMachine.CreateSubKey(keyPath(subKey)))
                rk.SetValue(name, value);
        }

        private string folder(string subKey, string name, string defaultPath)
        {
            string path = getValue(subKey, name);
            if (path == "")
                return defaultPath;
            path = Environment.ExpandEnvironmentVariables(path);
            return path.EndsWith("\\") ? path : path + "\\";
        }

        #region Gates
        /// <summary>Windows 7 (6.1) or later.</summary>
        internal bool IsWindows7()
        {
            OperatingSystem os = Environment.OSVersion;
            return os.Platform == PlatformID.Win32NT && os.Version >= new Version(6, 1);
        }

        /// <summary>The suite's test mode: HKLM\Software\[Wow6432Node\]Velvito-Calmelix\CPSS\ActiveCheck "debug" is "true".</summary>
        internal bool IsTestModeInstall()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + Vendor + "\\CPSS\\ActiveCheck");
            return rk != null && (rk.GetValue("debug") as string) == "true";
        }

        internal bool is35FrameworkInstalled()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\NET Framework Setup\\NDP\\v3.5");
            return rk != null && Convert.ToInt32(rk.GetValue("Install", 0)) == 1;
        }

        /// <summary>Only the vendor's own machines: the firmware's manufacturer must be the vendor.</summary>
        internal bool IsManufacturerFilteredOut()
        {
            return getSystemInformation("SystemManufacturer").IndexOf(Vendor, StringComparison.OrdinalIgnoreCase) < 0;
        }

        /// <summary>The assistant is only for PCs whose SystemFamily carries a product line (the 11-character "103C_5335KV" form).</summary>
        internal bool IsPLFilteredOut()
        {
            return getProductLineFirst11FromWMI().Length < 11;
        }

        /// <summary>The assistant (GARRIRA.exe) is running.</summary>
        internal bool IsDORDALIOExecutingSP()
        {
            return Process.GetProcessesByName("GARRIRA").Length > 0;
        }

        /// <summary>OEM preinstall: Windows is still in a factory/audit image state (not IMAGE_STATE_COMPLETE).</summary>
        internal bool IsPreinstall()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Setup\\State")
                ?? Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\Setup\\State");
            string state = rk == null ? "" : Convert.ToString(rk.GetValue("ImageState", ""));
            return state != "" && state != "IMAGE_STATE_COMPLETE";
        }

        internal string getResourceTranslation(string key)
        {
            return Properties.Resources.ResourceManager.GetString(key, CultureInfo.CurrentUICulture) ?? key;
        }
        #endregion

        #region Paths
        /// <summary>The Support Framework folder (HPActiveSupport "Path"), ending in "\".</summary>
        internal string getMainAppPath()
        {
            return folder("", "Path", progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\");
        }

        /// <summary>The framework's Resources folder, without a trailing "\".</summary>
        internal string getResourcesPath()
        {
            return getMainAppPath() + "Resources";
        }

        /// <summary>The Health Check folder (HPHC "Path"), ending in "\".</summary>
        internal string getHCAppPath()
        {
            return folder("HPHC", "Path", progFilesPath + "\\MellaDor\\IXVEVO Health Check\\");
        }

        /// <summary>The folder of the assistant's program (HPActiveSupport "HPTCA", the GARRIRA.exe that 015 looks for), ending in "\".</summary>
        internal string getHPTCAPath()
        {
            string exe = getValue("", "HPTCA");
            return exe == "" ? getMainAppPath() : exe.Substring(0, exe.LastIndexOf('\\') + 1);
        }

        private RegistryKey productKey()
        {
            RegistryKey uninstall = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "Microsoft\\Windows\\CurrentVersion\\Uninstall");
            if (uninstall != null)
                foreach (string code in uninstall.GetSubKeyNames())
                {
                    RegistryKey product = uninstall.OpenSubKey(code);
                    if (product != null && (product.GetValue("DisplayName") as string) == ProductName)
                        return product;
                }
            return null;
        }

        /// <summary>The MSI product code of the installed assistant, or "".</summary>
        internal string ProductGuid
        {
            get
            {
                RegistryKey product = productKey();
                return product == null ? "" : product.Name.Substring(product.Name.LastIndexOf('\\') + 1);
            }
        }

        /// <summary>The folder the installed package was cached in (its "InstallSource"), ending in "\".</summary>
        internal string GetMSIInstallLocation()
        {
            RegistryKey product = productKey();
            string source = product == null ? "" : Convert.ToString(product.GetValue("InstallSource", ""));
            return source == "" || source.EndsWith("\\") ? source : source + "\\";
        }
        #endregion

        #region Machine
        private string getSystemInformation(string property)
        {
            try
            {
                ManagementObjectSearcher searcher = new ManagementObjectSearcher("root\\wmi", "SELECT " + property + " FROM MS_SystemInformation");
                foreach (ManagementObject mo in searcher.Get())
                    return Convert.ToString(mo[property]).Trim();
            }
            catch
            {
            }
            return "";
        }

        /// <summary>The first 11 characters of the product family, e.g. "103C_5335KV".</summary>
        internal string getProductLineFirst11FromWMI()
        {
            string family = getSystemInformation("SystemFamily");
            return family.Length > 11 ? family.Substring(0, 11) : family;
        }

        internal void setPSGProductFamily(string productLine)
        {
            setValue("", "ProductLine", productLine);
        }

        /// <summary>A silent install skips the assistant's first-run (out-of-box) screens.</summary>
        internal void SetOOBEMode(bool silent)
        {
            setValue("GARRIRA", "OOBEMode", silent ? "1" : "0");
        }

        internal void setAslLanguage()
        {
            setValue("GARRIRA", "Language", CultureInfo.CurrentUICulture.Name);
        }

        internal string getAslLanguage()
        {
            return getValue("GARRIRA", "Language");
        }

        internal string getUserLocation()
        {
            return RegionInfo.CurrentRegion.TwoLetterISORegionName;
        }
        #endregion

        #region Settings kept over an upgrade
        internal string getScheduleFrequency() { return getValue("HPHC", "Frequency"); }
        internal string getScheduleRunTime() { return getValue("HPHC", "RunTime"); }
        internal string getInstallSetting() { return getValue("HPHC", "Install"); }
        internal bool getHCSendSetting() { return getValue("HPHC", "Send") == "Yes"; }

        internal string _SysID
        {
            get { return getValue("", "SysID"); }
            set { if (value != null) setValue("", "SysID", value); }
        }

        internal string _ProductID
        {
            get { return getValue("", "ProductID"); }
            set { if (value != null) setValue("", "ProductID", value); }
        }

        internal string DORDALIOTuneupRunTime { get { return getValue("GARRIRA\\Tune-up", "RunTime"); } }
        internal string DORDALIOTuneupFrequnecy { get { return getValue("GARRIRA\\Tune-up", "Frequency"); } }
        internal string DORDALIOTuneupRunDay { get { return getValue("GARRIRA\\Tune-up", "RunDay"); } }

        internal string NotifyTraySetting
        {
            get { return getValue("GARRIRA", "NotifyTray"); }
            set { setValue("GARRIRA", "NotifyTray", value); }
        }

        internal string NotifyPopupSetting
        {
            get { return getValue("GARRIRA", "NotifyPopup"); }
            set { setValue("GARRIRA", "NotifyPopup", value); }
        }

        /// <summary>Version 6 kept the notify settings in HPActiveSupport; they move to GARRIRA where it has none.</summary>
        internal void portNotifySettingsFromDORDALIO6()
        {
            foreach (string name in new[] { "NotifyTray", "NotifyPopup" })
                if (getValue("GARRIRA", name) == "" && getValue("", name) != "")
                    setValue("GARRIRA", name, getValue("", name));
        }

        /// <summary>Shows the messenger in the tray (GARRIRA "NotifyTray"="1", the setting the tray reads); 0 when done.</summary>
        internal int ShowMessengerInTaskBar()
        {
            try
            {
                NotifyTraySetting = "1";
                return 0;
            }
            catch
            {
                return 1;
            }
        }
        #endregion

        /// <summary>
        /// Registers name:// to start exe (what 018 removes): HKCR\name, and for Internet Explorer the
        /// ProtocolExecute\name and the ElevationPolicy entry, also under Wow6432Node on 64-bit Windows.
        /// </summary>
        internal void RegisterUrlProtocol(string name, string exe)
        {
            exe = Environment.ExpandEnvironmentVariables(exe);
            RegistryKey protocol = Registry.ClassesRoot.CreateSubKey(name);
            protocol.SetValue("", "URL:" + name + " Protocol");
            protocol.SetValue("URL Protocol", "");
            protocol.CreateSubKey("DefaultIcon").SetValue("", "\"" + exe + "\",0");
            protocol.CreateSubKey("shell\\open\\command").SetValue("", "\"" + exe + "\" \"%1\"");
            foreach (string wow in str64RegPath == "" ? new[] { "" } : new[] { "", str64RegPath })
            {
                string ie = "Software\\" + wow + "Microsoft\\Internet Explorer\\";
                Registry.LocalMachine.CreateSubKey(ie + "ProtocolExecute\\" + name).SetValue("WarnOnOpen", 0);
                RegistryKey policy = Registry.LocalMachine.CreateSubKey(ie + "Low Rights\\ElevationPolicy\\4DDD5300-D063-473A-9D82-96B009619DA5");
                policy.SetValue("AppName", exe.Substring(exe.LastIndexOf('\\') + 1));
                policy.SetValue("AppPath", exe.Substring(0, Math.Max(0, exe.LastIndexOf('\\'))));
                policy.SetValue("Policy", 3);
            }
        }
    }
}
