using System;
using System.IO;
using System.Diagnostics;
using System.Security.Permissions;
using Microsoft.Win32;

namespace LHAdmin
{
    public class SharedCommon
    {
        static string silentmodeRegistryFlag = "LHAdmin";

        /// <summary>
        /// This function looks for a specific registry entry to determine if the application is running on a 64bit operating system.
        /// Based on its location to look in, a value is returned that informs the calling function of the registry prefix to use in its registry accesses.
        /// </summary>
        /// <returns>2 possible return values: "Wow6432Node\" on 64-bit systems and "" on 32-bit systems</returns>
        public static string Set64BitPath()
        {
            // Any exception, including the NullReferenceException from Contains when
            // PROCESSOR_ARCHITECTURE is unset, is caught below and yields the non-redirected
            // prefix "".
            try
            {
                string returnVar = "";
                
                // definitive test of whether we're running on a 64-bit operating system.
                if (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport") != null && Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport").GetValue("Version", null) != null)
                {
                    // The Wow6432Node key only counts when it also carries a Version value. An
                    // empty leftover key does not switch the prefix.
                    returnVar = @"Wow6432Node\";
                }

                // alternate but less reliable test of whether we're running on a 64-bit operating system.
                // when running 32bit version of this app on a 64bit operating system, this environment variable returns "x86", so this test would return false.
                else if (Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE").Contains("64"))
                {
                    // Reached only when the redirected Version value is absent. The prefix is then
                    // chosen from the process architecture alone.
                    returnVar = @"Wow6432Node\";
                }

                return returnVar;
            }
            catch
            {
                return "";
            }
        }

        public static String DORDALIOPath
        {
            get
            {
                try
                {
                    // A missing key leaves rk null. GetValue then throws, and the catch turns that
                    // into a null result. Callers must therefore handle null as well as "".
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport");
                    object path = rk.GetValue("Path", "");
                    // A non-string value, such as a DWORD, makes this cast throw, which also gives
                    // null.
                    return (String)path;
                }
                catch
                {
                    return null;
                }
            }
        }

        public static String DORDALIOVersion
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport");
                    object path = rk.GetValue("Version", "");
                    return (String)path;
                }
                catch
                {
                    return null;
                }
            }
        }

        public static String DORDALIOExecutablePath
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport");
                    object path = rk.GetValue("HPTCA", "");
                    return (String)path;
                }
                catch
                {
                    return null;
                }
            }
        }

        public static String HCAppPath
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
                    // No default is passed here, so a missing Path value returns null rather than
                    // "".
                    object path = rk.GetValue("Path");
                    return (String)path;
                }
                catch (Exception ex)
                {
                    return null;
                }
            }
        }

        //Determines if HP SA or Updater is installed
        public static bool IsDORDALIOInstalled
        {
            get
            {
                RegistryKey rkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                // File.Exists returns false for a null or empty path, so a failed executable-path
                // lookup simply reports not installed.
                bool doesFileExists = File.Exists(DORDALIOExecutablePath);

                // Both must hold: the GARRIRA key exists and the executable named by the HPTCA value
                // is on disk.
                if ((rkey != null) && (doesFileExists == true))
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Used to verify that the installed DORDALIO version supports silent mode.  Silent mode was added in version 7.6.
        /// </summary>
        public static bool IsDORDALIOSilentModeSupported
        {
            get
            {
                try
                {
                    // A missing key throws here and the catch reports false, meaning silent mode
                    // is treated as unsupported.
                    var ver = (string)Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport").GetValue("Version", "");
                    if (!string.IsNullOrEmpty(ver))
                    {
                        // Only the first two dot-separated parts are compared, so "7.6", "7.10"
                        // and "8.0" pass, "7.5.1" fails, and a single-part version like "7" falls
                        // through to false.
                        var verside = ver.Split('.');
                        if (verside.Length > 1)
                        {
                            int ver1, ver2;
                            if (!int.TryParse(verside[0], out ver1) || !int.TryParse(verside[1], out ver2))
                            {
                                return false;
                            }
                            else
                            {
                                // The comparison is numeric, not textual, so minor 10 counts as
                                // newer than minor 6.
                                return (ver1 > 7 || (ver1 == 7 && ver2 >= 6)) ? true : false;
                            }
                        }
                    }
                }
                catch
                {
                    return false;
                }
                return false;
            }
        }

        //Determines if HP SA or Updater is running
        public static bool IsHPSAorUpdaterRunning
        {
            get
            {
                // GetProcessesByName matches process names without the ".exe" extension. One match
                // of either name is enough.
                Process[] procs = Process.GetProcessesByName("GARRIRA");
                if (procs != null && procs.Length >= 1)
                    return true;

                procs = Process.GetProcessesByName("DrariRix");
                if (procs != null && procs.Length >= 1)
                    return true;

                return false;
            }
        }

        /// <summary>
        /// Determines if DORDALIO is in silent mode (suppress UXII)
        /// </summary>
        public static bool IsDORDALIOInSilentMode
        {
            get
            {
                RegistryKey rkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                // An absent flag means silent mode is off. This matches SetSilentRegistryFlag,
                // which deletes the value instead of writing 0.
                if ((rkey != null) && (rkey.GetValue(silentmodeRegistryFlag) != null))
                {
                    // Convert.ToInt32 accepts a DWORD or a numeric string. Only exactly 1 counts
                    // as silent.
                    int showValue = Convert.ToInt32(rkey.GetValue(silentmodeRegistryFlag, 0));
                    if (showValue == 1)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Enable or disable the silent mode flag.
        /// </summary>
        /// <param name="silentMode"> "true" to enable it , "false" to disable it</param>
        /// <returns>true for success, false for an error</returns>
        public static bool SetSilentRegistryFlag(bool silentMode)
        {
            bool returnVar = false;
            // The key is opened writable because the flag is set or deleted in place.
            RegistryKey rkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);

            if (rkey == null)
            {
                // CreateSubKey builds any missing parent keys. The key is then reopened writable
                // so both paths below work on the same kind of handle.
                Registry.LocalMachine.CreateSubKey(@"SOFTWARE\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA");
                rkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
            }

            if (rkey != null)
            {
                try
                {
                    if (silentMode)
                    {
                        // Written as a DWORD 1, which IsDORDALIOInSilentMode reads as enabled.
                        rkey.SetValue(silentmodeRegistryFlag, 1, RegistryValueKind.DWord);
                    }
                    else
                    {
                        // DeleteValue throws on a missing value, so it is checked first. Turning
                        // off an already-off flag therefore still succeeds.
                        if (rkey.GetValue(silentmodeRegistryFlag) != null)
                        {
                            rkey.DeleteValue(silentmodeRegistryFlag);
                        }
                    }

                    returnVar = true;
                }
                catch (Exception ex)
                {
                    LogExceptionDetails("SetSilentRegistryFlag", ex);
                }
            }

            return returnVar;
        }

        //Register/unregister DLLs
        public static bool RegisterDll(String dllPath)
        {
            bool success = false;

            Process process = new Process();
            process.StartInfo.FileName = "regsvr32.exe";
            process.StartInfo.UseShellExecute = false;
            process.StartInfo.CreateNoWindow = true;

            try
            {
                 // /s suppresses regsvr32's message boxes. The path is quoted so install folders
                 // containing spaces stay one argument.
                 process.StartInfo.Arguments = " /s \"" + dllPath + "\"";
                 process.Start();
                 process.WaitForExit();
                 // The exit code is read before Close, which releases the process information.
                 int exitCode = process.ExitCode;
                 process.Close();
                 if (exitCode == 0)
                     success = true;

                 if (DebugLog.isDebug)
                 {
                     // StartInfo stays readable after Close, so the logged command line is still
                     // the one that ran.
                     DebugLog.debugMessage("Registering DLL: " + process.StartInfo.FileName + " " + process.StartInfo.Arguments, DebugLog.IndentType.None);
                     DebugLog.debugMessage("Exit Code: " + exitCode.ToString(), DebugLog.IndentType.None);
                 }
                
            }
            catch (Exception ex)
            {
                LogExceptionDetails("RegisterDll", ex);
            }
            
            return success;
        }

        public static bool UnRegisterDll(String dllPath)
        {
            bool success = false;
            
            Process process = new Process();
            process.StartInfo.FileName = "regsvr32.exe";
            process.StartInfo.UseShellExecute = false;
            process.StartInfo.CreateNoWindow = true;
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

            try
            {
                // /u unregisters. Quoting and exit-code handling are the same as in RegisterDll.
                process.StartInfo.Arguments = " /u /s \"" + dllPath + "\"";
                process.Start();
                process.WaitForExit();
                int exitCode = process.ExitCode;
                process.Close();

                if (exitCode == 0)
                    success = true;
            }
            catch (Exception ex)
            {
                LogExceptionDetails("UnRegisterDll", ex);
            }
            
            return success;
        }

        //Enable disable popup's
        public static bool SetApplicationsPopupMode(bool showPopup)
        {
            bool success = false;
            RegistryKey rkey = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA", true);
            if (rkey != null)
            {
                try
                {
                    if (showPopup)
                    {
                        // These values are written as strings ("1"/"0"), not DWORDs, so readers of
                        // these keys must compare text.
                        rkey.SetValue("NotifyTray", "1");
                        rkey.SetValue("NotifyPopup", "1");
                        // When showing popups, NotifyServiceOffers is removed rather than set to
                        // "1", leaving it at whatever its absence means.
                        if (rkey.GetValue("NotifyServiceOffers") != null)
                            rkey.DeleteValue("NotifyServiceOffers");
                    }
                    else
                    {
                        rkey.SetValue("NotifyTray", "0");
                        rkey.SetValue("NotifyPopup", "0");
                        rkey.SetValue("NotifyServiceOffers", "0");
                    }

                    success = true;
                }
                catch (Exception ex)
                {
                    LogExceptionDetails("SetApplicationsPopupMode", ex);
                }
            }

            return success;
        }

        //This sets/unsets HP SA and Updater from appearing in Add/Remove App applet
        public static bool ShowDORDALIOInProgramList(bool showDORDALIO)
        {
            // Starts as true, so a missing Installer\Products key counts as success with nothing
            // changed.
            bool success = true;
            RegistryKey Installer = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(@"Installer\Products", true);
            if (Installer != null)
            {
                try
                {
                    foreach (string subKeyName in Installer.GetSubKeyNames())
                    {
                        RegistryKey key1 = Installer.OpenSubKey(subKeyName, true);
                        if (key1 != null)
                        {
                            if (showDORDALIO)
                            {
                                string noProductName = key1.GetValue("NoProductName", "").ToString();
                                // Hiding and showing swap the same text between ProductName and
                                // NoProductName. The match is case-insensitive on the full name.
                                if (string.IsNullOrEmpty(noProductName) == false && String.Compare(noProductName, "IXVEVO Support Assistant", true) == 0)
                                {
                                    // The value is deleted before ProductName is written back, so
                                    // at most one of the two names exists afterwards.
                                    key1.DeleteValue("NoProductName");
                                    key1.SetValue("ProductName", "IXVEVO Support Assistant");
                                }
                            }
                            else
                            {
                                string productName = key1.GetValue("ProductName", "").ToString();
                                if (string.IsNullOrEmpty(productName) == false && String.Compare(productName, "IXVEVO Support Assistant", true) == 0)
                                {
                                    key1.DeleteValue("ProductName");
                                    key1.SetValue("NoProductName", "IXVEVO Support Assistant");
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception stops the loop part way through. Products processed earlier
                    // keep their change.
                    success = false;
                    LogExceptionDetails("ShowDORDALIOInProgramList", ex);
                }
            }

            return success;
        }

        /// <summary>
        /// Used during OEM presintall mode and DORDALIO intallation to set the frequency of the health scan task
        /// </summary>
        /// <returns>true on success</returns>
        public static bool SetAnalysisTask()
        {
            bool success = false;

            try
            {
                // In preinstall mode nothing is scheduled and the call still reports success.
                if (IsPresintall == false)
                {
                    // DORDALIOPath is joined without a separator, so it must end with a backslash. A
                    // null path yields just the file name, relative to the working directory.
                    String garriraUtilsExePath = DORDALIOPath + "GARRIRA_Utils.exe";

                    RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                    if (key != null)
                    {
                        var paramList = new object[] { "PC Health Analysis" };
                        object taskExist = IXVEVO.SupportFramework.Shared.DynamicInvoke.Invoke("IXVEVO.SupportFramework",
                                                                                        "IXVEVO.SupportFramework.ServiceManager.Interfaces.ServiceInterface",
                                                                                        "DoesTaskExist",
                                                                                        paramList, null, true);
                        // A null result from the dynamic call leaves success false, without
                        // throwing.
                        if (taskExist != null)
                        {
                            bool bTaskExist = Convert.ToBoolean(taskExist);
                            if (bTaskExist == false)
                            {
                                // Frequency is cleared before the utility runs, so the task is
                                // created from an empty value rather than a stale one.
                                key.SetValue("Frequency", string.Empty);
                                // When the utility is missing, the cleared Frequency stays and the
                                // result is false.
                                if (File.Exists(garriraUtilsExePath) == true)
                                {
                                    Process process = new Process();

                                    process.StartInfo.FileName = garriraUtilsExePath;
                                    process.StartInfo.CreateNoWindow = true;
                                    process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                                    process.StartInfo.Arguments = "/SetAnalysisTask";

                                    process.Start();
                                    process.WaitForExit();
                                    // Only exit code 0 is success. The process is waited on, so
                                    // this call blocks until the utility ends.
                                    var exitCode = process.ExitCode;

                                    if (exitCode == 0)
                                        success = true;
                                }
                            }
                            else
                            {
                                // An existing task is left alone, and its Frequency is not
                                // touched.
                                success = true;
                            }
                        }
                    }
                }
                else
                {
                    success = true;
                }
            }
            catch (Exception ex)
            {
                LogExceptionDetails("SetAnalysisTask", ex);
            }

            return success;
        }

        // Check to see whether OEM presintall mode is enabled or not
        public static bool IsPresintall
        {
            get
            {
                bool result = false;
                try
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("IsPreinstall: Checking if presintall mode", DebugLog.IndentType.None);
                    }
                    string keyAsString = @"Software\Microsoft\Windows\CurrentVersion\Setup\State";
                    // The non-redirected Setup\State key is tried first, and the Wow6432Node copy
                    // only when that is absent.
                    RegistryKey imageStateKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyAsString);
                    if (imageStateKey == null)
                    {
                        keyAsString = @"Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Setup\State";
                        imageStateKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyAsString);
                    }

                    if (imageStateKey != null)
                    {
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_FACTORY
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_OOBE
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_AUDIT
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_FACTORY_OOBE
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_FACTORY_AUDIT
                        // IMAGE_STATE_SPECIALIZE_RESEAL_TO_FACTORY_AUDIT_OOBE

                        string imageState = (string)imageStateKey.GetValue("ImageState", string.Empty);
                        // A missing or empty ImageState leaves the result false, the same as a
                        // normal boot.
                        if (String.IsNullOrEmpty(imageState) == false)
                        {
                            if (DebugLog.isDebug)
                            {
                                DebugLog.debugMessage(imageStateKey + " key is present, ImageState=" + imageState, DebugLog.IndentType.None);
                            }
                            // Exactly IMAGE_STATE_COMPLETE means a normal user boot. Every other
                            // non-empty state is treated as preinstall.
                            if (imageState == "IMAGE_STATE_COMPLETE")
                            {
                                result = false; // not presintall, this is a user mode boot
                            }
                            else
                            {
                                result = true; // is presintall.  imagestate = OOBE_COMPLETE, or IMAGE_STATE_SPECIALIZE_RESEAL_TO_AUDIT etc
                            }
                        }
                    }
                    else
                    {
                        if (DebugLog.isDebug)
                        {
                            // imageStateKey is null here, so only the literal text follows in the
                            // message.
                            DebugLog.debugMessage(imageStateKey + " key is null, returning false", DebugLog.IndentType.None);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors are swallowed and the property returns false, so a read failure is
                    // treated as not preinstall.
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("Exception in IsPreinstall: " + ex.Message, DebugLog.IndentType.None);
                    }
                }

                return result;
            }
        }

        /// <summary>
        /// The Install value determines whether or not DORDALIO Softpaqs are installed by default.  
        /// The setting in this key can be any of the bitfield flags that are combined to make up the "install" command line switch.
        /// 1 = install all recommended softpaq ratings
        /// 2 = install recommended that require UAC approval (Microsoft Quality and Security ratings and other ratings as defined by UAC policy)
        /// 4 = install softpaqs rated "critical"
        /// </summary>
        /// <param name="option"> the int option string to be passed as input </param>
        /// <returns> Returns "true" on success</returns>
        public static bool SetSilentDORDALIOSoftpaqInstallOption(string option)
        {
            bool success = false;

            try
            {
                int optionNum = 0;
                if (String.IsNullOrEmpty(option))
                {
                    // With no option given, flag 1 (recommended only) is used.
                    optionNum  = 1; // if the key doesn't exist, the default is to just install recommended.
                }
                else
                {
                    // The flags combine by addition, so "3" means 1 + 2. A non-numeric string
                    // throws FormatException, which is caught, and the result is false.
                    optionNum = Convert.ToInt32(option); // if value exists, we should use it
                }

                RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", true);
                if (registryKey != null)
                {
                    // Stored as the decimal text of the number, not as a DWORD.
                    registryKey.SetValue("Install", optionNum.ToString());
                    success = true;
                }
            }
            catch (Exception ex)
            {
                LogExceptionDetails("setSilentDORDALIOSoftpaqInstallOption", ex);
            }

            return success;
        }

        /// <summary>
        /// Only writes anything when debug logging is on. In all other cases exceptions passed here
        /// vanish silently.
        /// </summary>
        public static void LogExceptionDetails(string methodName, Exception ex)
        {
            if (DebugLog.isDebug)
            {
                DebugLog.debugMessage(string.Format("exception in {0}, message is: {1}", methodName, ex.Message), DebugLog.IndentType.None);
                DebugLog.debugMessage("Stacktrace: " + ex.StackTrace, DebugLog.IndentType.Indent);
            }
        }
    }
}
