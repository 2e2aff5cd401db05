/*
 * Uninstalls IXVEVO Support Assistant and removes what it left behind, with Main choosing one of
 * three paths from the command line and from an upgrade marker file in %temp%. With /Services,
 * Main stops tasks, services and processes, writes a temp.bat under ProgramData\MellaDor and
 * returns. With /silent or no arguments, it goes on to remove services and the product, then clean
 * up registry keys, shortcuts, URL protocols and files. The isUpgrade and removeSystemTray flags
 * are set once in Main and passed to the helpers, which use them to keep what a following
 * reinstall reuses. Each step logs through LogMessage to one randomly named file in %temp%, and
 * most helpers catch and log their own exceptions so later steps still run.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using System.Text;
using System.Management;

namespace UninstallDORDALIO
{
    /// <summary>
    /// Holds the state of one uninstall run in static fields that Main and its helpers read and
    /// set; no instance is created.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Its str64RegPath is inserted right after "Software\\" in every HKLM path built here, and
        /// when it is non-empty remInstallShieldMess also switches to the programfiles(x86) folder.
        /// </summary>
        internal static csSettings UninstallSettings = new csSettings();
        /// <summary>
        /// Set from Tasks.getProductGuid on upgrade or from the second /silent argument, which
        /// overwrites it; it stays null otherwise, and remInstallShieldMess then does nothing.
        /// removeDORDALIO declares its own local with the same name and does not read this field.
        /// </summary>
        static String strProductCode;
        internal static StringBuilder sbInstall = new StringBuilder();
        /// <summary>
        /// Main returns this on the normal path. It starts at 0 and only removeDORDALIO replaces
        /// it, with the result of Tasks.remProduct.
        /// </summary>
        static int ExitCode;
        /// <summary>
        /// Random.Next gives a non-negative int, so each run writes its own file, e.g.
        /// DORDALIO_Uninstall_12345.txt. The name stays fixed for the process, so LogMessage and
        /// the final copy in Main use the same file.
        /// </summary>
        private static String dordalioUninstallLogFileName = "DORDALIO_Uninstall_" + new Random().Next() + ".txt";
        /// <summary>
        /// Written as the last log line of a run, after "End session".
        /// </summary>
        internal static String dashesLine = "---------------------------------------------------------------";
        /// <summary>
        /// Read once at start-up from the LHAdmin value. When true, the post-uninstall form is not
        /// shown and deleteRegKeys also deletes LHAdmin.
        /// </summary>
        internal static bool silentModeOn = false;
        [STAThread]
        static int Main(string[] args)
        {
            // Both calls must come before any form is created; the only form here is
            // PostUninstall.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            try
            {
                // True only for /silent. It skips remOtherMSI and removeDORDALIO, and together
                // with an upgrade it ends the run before any cleanup.
                bool isFromControlPane =false;

                bool isUpgrade = false;
                //Control whether remove SystemTray exe is required, If this value is true, remove SystemTray exe, in case of Upgrade, don't 
                // remove SystemTray exe
                bool removeSystemTray = true;

                // If the key or the value is missing, silent mode stays off; only a value whose
                // text equals "1" under a case-insensitive compare turns it on.
                RegistryKey Hkey = Registry.LocalMachine.OpenSubKey("Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA");
                if (Hkey != null)
                {
                    if (Hkey.GetValue("LHAdmin") != null)
                    {
                        string isSilent = Hkey.GetValue("LHAdmin").ToString();
                        if (string.Compare(isSilent, "1", true) == 0)
                        {
                            silentModeOn = true;
                        }
                    }
                }
                             
                ExitCode = 0;
                
                // Every LogMessage call appends to the same file, so this line marks the start of
                // the run in the log.
                LogMessage("Uninstaller is initializing..");

                // for upgrade scenario - if upgrade.txt exists in %temp%, dont remove certain files/folders/services/tasks/registry keys/etc.
                if (File.Exists(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                {
                    // Only whether the text contains KeepSystemTray matters. Any other content,
                    // including an empty file, still marks an upgrade but leaves removeSystemTray
                    // true.
                    String upgradeTxtContent = File.ReadAllText(System.Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt");
                    if (upgradeTxtContent.Contains(@"KeepSystemTray"))
                    {
                        removeSystemTray = false;
                    }
                    LogMessage("upgrade.txt exists. RemoveSystemTray: " + removeSystemTray.ToString());
                    // This value is looked up only on upgrade; a second /silent argument read
                    // below replaces it.
                    strProductCode = Tasks.getProductGuid();
                    isUpgrade = true;

                }

                // A first argument other than /silent or /Services leaves isFromControlPane false.
                // It still skips the task and process cleanup further down, which runs only when
                // there are no arguments at all.
                if (args != null && args.Length > 0)
                {
                    if (args[0] == "/silent")
                    {
                        LogMessage("/silent is passed as argument");
                        isFromControlPane = true;

                        if (args.Length > 1)
                        {
                            // Any arguments after the second are ignored.
                            strProductCode = args[1];
                        }
                    }
                    else if (args[0] == "/Services")
                    {
                        LogMessage("uninstall called from msi");
                        LogMessage("/Services is passed as argument");

                        //hide the icon in system tray
                        LogMessage("Calling HideTaskBar");
                        // This branch ends with return 0, so a /Services run never reaches the
                        // registry, shortcut, protocol or file cleanup below.
                        Tasks.HideTaskBar();

                        LogMessage("Removing windows tasks");
                        removeWindowsTask();

                        LogMessage("Cancel possible health check");
                        Tasks.CancelPossibleHealthCheck();

                        LogMessage("Stopping services");
                        // Each stop is a separate net.exe run. stopService does not check the exit
                        // code, so an absent or already stopped service does not stop the
                        // sequence.
                        stopService("TrustedInstaller");
                        stopService("IXVEVO Support Assistant Service");
                        stopService("IXVEVO Health Check Service");
                        stopService("hpqwmiex");

                        LogMessage("Stopping all the processes in IXVEVO Support Framework and IXVEVO Health Check folder");
                        // Runs after the services are stopped, so any processes still running from
                        // those folders are also ended.
                        Tasks.KillProcessesInGARRIRAFolder();

                        // for upgrade scenario - dont remove DORDALIO service since we dont reinstall it while upgrading
                        if (!isUpgrade)
                        {
                            // Besides stopping it, remService removes the service registration
                            // with sc.exe. An upgrade keeps the registration.
                            remService("IXVEVO Support Assistant Service");
                        }

                        // The DLL path is built from %SystemRoot%, not from the product install
                        // paths.
                        Tasks.UnRegisterDll(System.Environment.GetEnvironmentVariable("SystemRoot") + "\\Help\\OEM\\scripts\\checkmui.dll");

                        LogMessage("Uninstalling custom resources");
                        Tasks.uninstallResources();

                        // Windows Installer take exclusive lock on installed files until
                        // uninstallation is finished, so creating temp.bat to move installed files 
                        // out of program data and executing file is moved to break installer's locking
                        StringBuilder tempbat = new StringBuilder();
                        tempbat.AppendLine("@ECHO OFF");
                        LogMessage("creating temp.bat");
                        // The copies and temp.bat all go to ProgramData\MellaDor. The folder is
                        // created below, if missing, before the file is written.
                        string dataDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\MellaDor";
                        // Copies from an earlier run may carry attributes such as read-only;
                        // setting them to Normal lets xcopy overwrite them.
                        if (File.Exists(dataDirectory + "\\UninstallDORDALIO.exe"))
                        {
                            File.SetAttributes(dataDirectory + @"\UninstallDORDALIO.exe", FileAttributes.Normal);
                        }
                        if (File.Exists(UninstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe"))
                        {
                            File.SetAttributes(UninstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe", FileAttributes.Normal);
                        }
                        // xcopy switches: /r overwrites read-only files, /y skips the prompt, /d
                        // copies only when the source is newer, /s includes subfolders, /q is
                        // quiet, and output goes to nul. The trailing backslash makes xcopy treat
                        // the target as a folder.
                        tempbat.AppendLine("xcopy \"" + UninstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe\" \"" + dataDirectory + "\\\" /r /y /d /s /q > nul");
                        tempbat.AppendLine("xcopy \"" + UninstallSettings.getMainAppPath() + "Resources\\Resource.exe\" \"" + dataDirectory + "\\\" /r /y /d /s /q > nul");
                        tempbat.AppendLine("xcopy \"" + UninstallSettings.getMainAppPath() + "Resources\\HPHelpUpdater.exe\" \"" + dataDirectory + "\\\" /r /y /d /s /q > nul");
                        if (!Directory.Exists(dataDirectory))
                        {
                            Directory.CreateDirectory(dataDirectory);
                        }
                        // Encoding.Default writes the system ANSI code page, which cmd reads as
                        // plain batch text.
                        File.WriteAllText(dataDirectory + "\\temp.bat", tempbat.ToString(), System.Text.Encoding.Default);

                        LogMessage("temp.bat created. Exiting");
                        // Returns 0 without reading ExitCode; the finally block still writes the
                        // end-of-session lines.
                        return 0;
                    }
                }
                
                // for upgrade scenario - dont remove shortcuts since we will reinstall it while upgrading
                if (isUpgrade && isFromControlPane)
                {
                    // An upgrade started with /silent ends here, before any removal step.
                    LogMessage("isUpgrade and isFromControlPane are true. exiting");
                    return 0;
                }

                LogMessage("Uninstalling IXVEVO Support Assistant");

                // This must run before removeDORDALIO, because it uses the code taken from the upgrade
                // file or the argument, not the one removeDORDALIO looks up.
                remInstallShieldMess(strProductCode);

                //copy HPHASUtil.exe from IXVEVO Health Check's tools folder to temp folder only if not upgrade
                if (!isUpgrade)
                {
                    // The tool is copied into %temp% and overwrites any earlier copy there. This
                    // happens before removeAppsDirs deletes the Health Check folder, so the tool
                    // still exists after that folder is gone.
                    if (File.Exists(UninstallSettings.getHCAppPath() + "tools\\HPHASUtil.exe"))
                    {
                        File.Copy(UninstallSettings.getHCAppPath() + "tools\\HPHASUtil.exe", Environment.GetEnvironmentVariable("temp") + "\\HPHASUtil.exe", true);
                    }
                }
                LogMessage("Removing services");
                // Runs on every path that reaches this point, whether or not it is an upgrade.
                remService("IXVEVO Health Check Service");

                
                // A /silent run skips these steps. The /Services branch above has already done the
                // same ones before returning.
                if (args == null || args.Length == 0)
                {
                    LogMessage("Removing windows tasks");
                    removeWindowsTask();
                    
                    LogMessage("Cancel possible health check");
                    Tasks.CancelPossibleHealthCheck();

                    LogMessage("Stopping all the processes in IXVEVO Support Framework and IXVEVO Health Check folder");
                    Tasks.KillProcessesInGARRIRAFolder();

                    LogMessage("Uninstalling custom resources");
                    Tasks.uninstallResources();
                }
                
                //don't uninstall sys tray or hphs if called from the control pane
                if (!isFromControlPane)
                {
                    
                    LogMessage("Calling remOtherMSI");
                    // remOtherMSI runs before removeDORDALIO, and both are skipped for /silent.
                    Tasks.remOtherMSI();
                        
                    LogMessage("Calling removeDORDALIO");
                    // Replaces ExitCode with the product removal result, which becomes Main's
                    // return value unless an exception escapes later.
                    removeDORDALIO();
                    
                }
                LogMessage("Deleting reg keys, isUpgrade=" + isUpgrade.ToString());
                // The flag decides whether the DrariRix and CPSS keys are deleted as well.
                deleteRegKeys(isUpgrade);

                LogMessage("Deleting run once keys");
                removeASL.deleteRunOnceKeys();

                LogMessage("Deleting shortcuts");
                // Three separate shortcut removals, each owned by a different class; their order
                // is kept as written.
                removeASL.deleteShortCuts();
                DTOCustom.deleteShortCuts();
                Tasks.RemoveDORDALIOShortcuts();

                LogMessage("Unregistering custom protocols");
                // Each protocol has its own call, so an error on one name does not stop the ones
                // after it.
                UnregisterUrlProtocol("HPSupportAssistant");
                UnregisterUrlProtocol("HPHDDCheck");
                UnregisterUrlProtocol("HPODDCheck");
                UnregisterUrlProtocol("NorlaFen");
                UnregisterUrlProtocol("HPSystemBoardCheck");
                UnregisterUrlProtocol("HPTouchCheck");
                UnregisterUrlProtocol("HPTVTunerCheck");
                UnregisterUrlProtocol("HPWebcamCheck");
                UnregisterUrlProtocol("HPVideoCheck");
                UnregisterUrlProtocol("DORDALIOLauncher");

                // for upgrade scenario - dont change the HPU scheduler since we are not removing IXVEVO Update
                if (!isUpgrade)
                {
                    LogMessage("Calling enableHPUScheduler");
                    // Resets the IXVEVO Software Update settings. An upgrade keeps them.
                    enableHPUScheduler();
                }
                
                // for upgrade scenario - dont run post uninstall since we will reinstall support shortcuts while upgrading
                if (!isUpgrade)
                {
                    //show the post-uninstall form
                    LogMessage("Running post uninstall");
                    // The form is created even in silent mode. Only Show is skipped, and
                    // performPostUninstall runs in both cases.
                    PostUninstall postUninstall = new PostUninstall(false);

                    if (!silentModeOn)
                    {
                        postUninstall.Show();
                    }
                    
                    postUninstall.performPostUninstall();
                }
               
                LogMessage("Calling UnregisterTaskbar");
                // removeSystemTray is false only when upgrade.txt contained KeepSystemTray.
                Tasks.UnregisterTaskbar(removeSystemTray);

                LogMessage("Calling removeSupportFiles");
                // Support files are removed first by pattern and named folder; removeAppsDirs then
                // deletes the whole application folders.
                removeSupportFiles(isUpgrade,removeSystemTray);

                LogMessage("Calling removeAppsDirs");
                removeAppsDirs(isUpgrade,removeSystemTray);
                
                LogMessage("ExitCode=" + ExitCode);
                // This is 0 unless removeDORDALIO ran and stored a different result.
                return ExitCode;
            }
            catch (Exception exc)
            {
                LogMessage("Exception in main: " + exc.Message + "\r\n" + exc.StackTrace);
                // Any exception that escapes returns 1, replacing an ExitCode already set by
                // removeDORDALIO.
                return 1;
            }
            finally
            {
                LogMessage("End session");
                LogMessage(dashesLine);
                // Copies this run's log under the same file name and overwrites any file with that
                // name in the target folder.
                if (Directory.Exists("c:\\system.sav\\logs"))
                {
                    File.Copy(System.Environment.GetEnvironmentVariable("temp") + "\\" + dordalioUninstallLogFileName, "c:\\system.sav\\logs\\" + dordalioUninstallLogFileName, true);
                }
            }
        }

        /// <summary>
        /// Looks up the product code again through Tasks.getProductGuid instead of using the
        /// strProductCode field. It stores the result of Tasks.remProduct in ExitCode, which Main
        /// returns.
        /// </summary>
        private static void removeDORDALIO()
        {
            string strProductCode = Tasks.getProductGuid();
            ExitCode = Tasks.remProduct(strProductCode);
        }

        /// <summary>
        /// Stops the named service with net.exe, waits, then removes its registration with a second
        /// hidden process chosen by name. For the Support Assistant service that process is sc.exe
        /// delete; for the Health Check service it is installutil /u on hphc_service.exe. Both exit
        /// codes are only logged, and any exception, such as a missing executable, is logged and
        /// ends the method.
        /// </summary>
        private static void remService(String serviceName)
        {
            try
            {
                Process p = new Process();
                ProcessStartInfo info = new ProcessStartInfo();
                info.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\net.exe";
                info.Arguments = "stop \"" + serviceName + "\"";
                info.WindowStyle = ProcessWindowStyle.Hidden;
                info.CreateNoWindow = true;
                p.StartInfo = info;

                LogMessage("remService: " + serviceName + ", stopping with command: " + info.FileName + " " + info.Arguments);
                p.Start();
                p.WaitForExit();
                LogMessage("remService: exit code: " + p.ExitCode);

                    string windir = Environment.GetEnvironmentVariable("windir");
                    // installutil is taken from the .NET Framework v2.0.50727 folder under
                    // %windir%.
                    string frameworkDir = windir+ "\\Microsoft.NET\\Framework\\v2.0.50727";
                    p = new Process();
                    info = new ProcessStartInfo();
                    // installutil is the default program. The Support Assistant case below
                    // replaces FileName with sc.exe.
                    info.FileName = frameworkDir + "\\installutil.exe";
                    switch (serviceName)
                    {
                        case "IXVEVO Support Assistant Service":
                            info.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\sc.exe";
                            info.Arguments = "delete \"IXVEVO Support Assistant Service\"";
                            break;
                        case "IXVEVO Health Check Service":
                            // getHCAppPath is joined here and elsewhere without a separator, so it
                            // is expected to end with a backslash.
                            info.Arguments = "/u \"" + UninstallSettings.getHCAppPath() + "hphc_service.exe\"";
                            break;
                    }
                    info.WindowStyle = ProcessWindowStyle.Hidden;
                    info.CreateNoWindow = true;
                    p.StartInfo = info;

                    LogMessage("remService: " + serviceName + ", removing with: " + info.FileName + " " + info.Arguments);
                    p.Start();
                    p.WaitForExit();
                    LogMessage("remService: exit code: " + p.ExitCode);
            }
            catch (Exception exc)
            {
                LogMessage("Exception uninstalling " + serviceName + ": " + exc.Message);
            }
        }

        /// <summary>
        /// Clears settings in three stages. It deletes whole HKLM subtrees from a list, clears the
        /// GARRIRA key in each matching user hive except its Warranty subkey, then removes
        /// FirstBootTaskStatus and, in silent mode, LHAdmin from the HKLM GARRIRA key. Inner try
        /// blocks keep one failed key or value from stopping the rest; the outer catch logs
        /// anything else and ends the method.
        /// </summary>
        private static void deleteRegKeys(bool isUpgrade)
        {
            try
            {
                // During an upgrade, the DrariRix and CPSS keys are not in the list and are
                // kept. The full list is used only for a real uninstall.
                string[] regKeys = { "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", 
                                       "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC",
                                       "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPBC"
                                   };

                if (!isUpgrade)
                {
                    regKeys = new string[]{ "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", 
                                            "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC",
                                            "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPBC",
                                            "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\DrariRix",
                                            "Software\\" + UninstallSettings.str64RegPath + "MellaDor\\CPSS"
                                    };
                }
                
                foreach (string key in regKeys)
                {
                    if (key != null)
                    {
                        try
                        {
                            LogMessage("trying to access the registry key : " + key);
                            // Opening with write access first tests whether the key exists and is
                            // writable; DeleteSubKeyTree throws on a missing key.
                            if (Registry.LocalMachine.OpenSubKey(key, true) != null)
                            {
                                LogMessage("trying to delete the subkeytree under key : " + key);
                                Registry.LocalMachine.DeleteSubKeyTree(key);
                            }
                        }
                        catch (Exception exc)
                        {
                            LogMessage("Exception when trying to delete user's registry key: " + exc.Message);
                        }
                        
                    }
                }
                //delete garrira registry keys from each user key
                string[] userKeys = Registry.Users.GetSubKeyNames();
                
                // Due the modifications done in IXVEVO Support Assistant 7.2.3,
                // iterate through the every user key to delete reg entries related to multi-user session.
                // In case of earlier version of DORDALIO, RegKeys will be created under .Default hive. 
                foreach (string userKey in userKeys)
                {
                    // Matches .DEFAULT in any case and hives whose SID starts with S-1-5-21, which
                    // are regular account SIDs, and skips their _Classes companions. For example,
                    // S-1-5-18 and S-1-5-21-...-1001_Classes are left alone.
                    if (string.Compare(userKey, ".DEFAULT", true) == 0 || (userKey.StartsWith("S-1-5-21") && !userKey.EndsWith("_Classes")))
                    {
                        RegistryKey GARRIRAKey = Registry.Users.OpenSubKey(userKey + "\\Software\\MellaDor\\GARRIRA", true);
                        if (GARRIRAKey != null)
                        {
                            string[] subKeyNames = GARRIRAKey.GetSubKeyNames();

                            foreach (string subKey in subKeyNames)
                            {
                                try
                                {
                                    // Names are compared in lower case, so a Warranty subkey in
                                    // any casing is kept along with its contents.
                                    if (subKey.ToLower() != "warranty")
                                    {
                                        LogMessage("Deleting subkey " + subKey + " for user key " + userKey);
                                        GARRIRAKey.DeleteSubKeyTree(subKey);
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                            // Values are removed after the subkeys, so the GARRIRA key itself
                            // stays in place but is left with only Warranty.
                            string[] valueNames = GARRIRAKey.GetValueNames();
                            foreach (string value in valueNames)
                            {
                                try
                                {
                                    LogMessage("Deleting " + value + " for user key " + userKey);
                                    // Every value directly under GARRIRA is removed. With
                                    // throwOnMissingValue set to false, a value that is already
                                    // gone is ignored.
                                    GARRIRAKey.DeleteValue(value, false);
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                }

                // This read-only handle is only used to test for the key and the value. Each
                // delete below opens the key again with write access.
                RegistryKey GARRIRAKeyLM = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA");
                if (GARRIRAKeyLM != null)
                {
                    {
                        LogMessage("Deleting Registry key FirstBootTaskStatus&LHAdmin under GARRIRA if available");
                        // The value is deleted only if it is present.
                        if (GARRIRAKeyLM.GetValue("FirstBootTaskStatus") != null)
                        {
                            LogMessage("Deleting Registry key FirstBootTaskStatus");
                            Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true).DeleteValue("FirstBootTaskStatus");
                        }

                        // LHAdmin is deleted only when it read "1" at start-up. DeleteValue
                        // without the false flag throws if the value is gone, and the outer catch
                        // logs that.
                        if (silentModeOn)
                        {
                            LogMessage("Deleting Registry key LHAdmin");
                            Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true).DeleteValue("LHAdmin");
                        }
                    }
                }
               
            }
            catch (Exception exc)
            {
                LogMessage("Exception in deleteRegKeys: " + exc.Message);
            }
        }

        /// <summary>
        /// Appends one timestamped line to this run's log file in %temp%. The file is opened and
        /// closed on every call, so each line is written to disk before the next step starts. Null
        /// or empty messages are skipped, and write errors are swallowed, so logging never throws
        /// to the caller.
        /// </summary>
        internal static void LogMessage(String message)
        {
            if (!String.IsNullOrEmpty(message))
            {
                StreamWriter sw = null;

                try
                {
                    // The true argument opens the file for append and creates it on the first
                    // call.
                    sw = new StreamWriter(Environment.GetEnvironmentVariable("temp") + "\\" + dordalioUninstallLogFileName, true);
                    // DateTime.Now.ToString uses the current culture's date format, so timestamp
                    // layout depends on the machine's settings.
                    sw.WriteLine(DateTime.Now.ToString() + ": " + message);
                }
                catch (Exception)
                {
                }
                finally
                {
                    if (sw != null)
                    {
                        sw.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Removes the leftovers named by a product code: the matching subkey in the setup engine's
        /// uninstall-information key under HKLM, and the matching folder under Program Files.
        /// Nothing happens for a null or empty code, and errors are logged.
        /// </summary>
        private static void remInstallShieldMess(string strProductCode)
        {
            try
            {
                if (!String.IsNullOrEmpty(strProductCode))
                {
                    // DeleteSubKey throws if the key has subkeys. The catch then logs it, and the
                    // folder below is not deleted.
                    if (Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + UninstallSettings.str64RegPath + "Microsoft\\Windows\\CurrentVersion\\Uninstall\\InstallShield Uninstall Information\\" + strProductCode) != null)
                    {
                        RegistryKey instalUIInfLoc;
                        instalUIInfLoc = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + UninstallSettings.str64RegPath + "Microsoft\\Windows\\CurrentVersion\\Uninstall\\InstallShield Uninstall Information", true);
                        if (instalUIInfLoc != null)
                        {
                            instalUIInfLoc.DeleteSubKey(strProductCode);
                        }
                    }

                    String programFilesDir = Environment.GetEnvironmentVariable("programfiles");
                    // Any non-empty str64RegPath selects %programfiles(x86)% as the root. The
                    // product code is appended as the last folder name, e.g. code {X} gives
                    // ...\Installshield Installation Information\{X}.
                    if (UninstallSettings.str64RegPath != "")
                    {
                        programFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)");
                    }
                    programFilesDir = string.Concat(programFilesDir, @"\Installshield Installation Information\", strProductCode);
                    if (Directory.Exists(programFilesDir))
                    {
                        // Deletes the folder and everything in it.
                        Directory.Delete(programFilesDir, true);
                    }
                    
                }
            }
            catch (Exception exc)
            {
                LogMessage("Exception in remInstallShieldMess: " + exc.Message);
            }
        }

        /// <summary>
        /// Deletes data files in two passes: first specific file patterns through
        /// Tasks.deleteFiles(path, pattern), then up to six folders through
        /// Tasks.deleteFiles(path). Slots left null, such as slot 3 on upgrade or slot 4 when the
        /// tray is kept, are skipped. An exception ends the method after logging its message, so
        /// later paths are not attempted.
        /// </summary>
        private static void removeSupportFiles(bool bIsUpgrade, bool removeSystemTray)
        {
            try
            {

                // Both folders come from environment variables, not from UninstallSettings.
                String programDataDir = System.Environment.GetEnvironmentVariable("programdata");
                String localAppData = System.Environment.GetEnvironmentVariable("localAppdata");

                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO System Information", "*.xml");

                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Active Support\\HPDOM", "*.xml");

                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\HPDOM", "*.xml");

                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check\\ActiveCheck\\\\resources", "*");

                // Only the named files are removed here; the Health Check folder itself is deleted
                // later by removeAppsDirs.
                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check\\ActiveCheck", "runAssetAgent.wsf");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check\\HPAsset", "SIAssetExt.exe");
                // Slot use: 0, 1 and 5 are always set, 2 and 3 depend on upgrade, and 4 depends on
                // removeSystemTray.
                String[] pathsTodelete = new String[6];

                pathsTodelete[0] = UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Active Support";
                pathsTodelete[1] = programDataDir + "\\MellaDor\\IXVEVO Active Support";
                if (!bIsUpgrade)
                {
                    // A real uninstall clears all Support Framework data. An upgrade removes only
                    // the GARRIRAMessenger resources and keeps the rest for the new version.
                    pathsTodelete[2] = localAppData + @"\MellaDor\IXVEVO Support Framework\Reg";
                    pathsTodelete[3] = programDataDir + "\\MellaDor\\IXVEVO Support Framework";
                }
                else
                {
                    pathsTodelete[2] = programDataDir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger";
                }

                if (removeSystemTray)
                {
                    // This Resources folder under local app data is kept whenever the tray is
                    // kept.
                    pathsTodelete[4] = localAppData + "\\MellaDor\\IXVEVO Support Framework\\Resources"; 
                }

                pathsTodelete[5] = UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check\\guid";
                foreach (string path in pathsTodelete)
                {
                    if (path != null)
                    {
                        Tasks.deleteFiles(path);
                    }
                }
            }
            catch (Exception exc)
            {
                LogMessage(exc.Message);
            }
            
  
       }

        /// <summary>
        /// Deletes the product folders under progFilesPath. For a real uninstall, it also deletes
        /// the HKLM HPActiveSupport tree and any ProgramData folder that holds the product msi. The
        /// upgrade list leaves out Support Framework; the full list names its Resources, Warranty
        /// and Logs subfolders before the parent folder. The folder loop has no try of its own, so
        /// an exception thrown by Tasks.deleteFiles goes to Main's catch and Main returns 1.
        /// </summary>
        private static void removeAppsDirs(bool isUpgrade, bool RemoveSystemTray)
        {
            String[] pathsTodelete;

            if (isUpgrade)
            {
                pathsTodelete = new String[]{ 
                                                 
                                                 UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check", 
                                                 UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Active Support",
                                                 UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO System Information", 
                                                 UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Battery Check", 
                                         };
            }
            else
            {
                pathsTodelete = new String[]{ 
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check", 
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Active Support",
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO System Information", 
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Battery Check",
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\Resources", 
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\Warranty",
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\Logs",
                                                UninstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework"
                                    };
            }

            foreach (string path in pathsTodelete)
            {
                if(path != null)
                {
                    Tasks.deleteFiles(path);
                }
            }
            
            try
            {
                // An upgrade keeps the registry tree for the reinstall.
                if (!isUpgrade)
                {
                    // This removes the whole HPActiveSupport tree, including the GARRIRA key that
                    // deleteRegKeys handled value by value. An absent key throws and is ignored
                    // here.
                    Registry.LocalMachine.DeleteSubKeyTree("Software\\" + UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport");
                }
            }
            catch { }
            try
            {
                // Any folder directly under C:\ProgramData that holds "IXVEVO Support
                // Assistant.msi" is deleted in full. The first failure ends the scan because the
                // catch is outside the loop.
                String[] programDataA = System.IO.Directory.GetDirectories("C:\\ProgramData");
                foreach (String directory in programDataA)
                {
                    if (System.IO.File.Exists(directory + "\\IXVEVO Support Assistant.msi"))
                    {
                        System.IO.Directory.Delete(directory, true);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Runs net stop for the named service in a hidden window and waits for it to finish. The
        /// exit code is not read, so an unknown or already stopped service passes without notice;
        /// only a failure to start net.exe is logged.
        /// </summary>
        private static void stopService(String strName)
        {
            try
            {
                Process stopService = new Process();
                ProcessStartInfo infoStopService = new ProcessStartInfo();
                infoStopService.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\net.exe";
                infoStopService.Arguments = "stop \"" + strName + "\"";
                infoStopService.WindowStyle = ProcessWindowStyle.Hidden;
                infoStopService.CreateNoWindow = true;
                stopService.StartInfo = infoStopService;
                stopService.Start();
                stopService.WaitForExit();
            } catch(Exception exc)
            {
                LogMessage("Exception in stopService: " + exc.Message);
            }
        }

        /// <summary>
        /// Ends and then deletes 25 scheduled tasks by full path with schtasks.exe, starting one
        /// hidden process per task and waiting for each. Entries 13 and 14 are the parent paths of
        /// the other entries. Returns 0 when both loops finish, whatever schtasks reported, and 1
        /// only if starting a process throws; both callers in Main ignore the result.
        /// </summary>
        private static int removeWindowsTask()
        {
            string[] taskNames;
            taskNames = new string[25];
            taskNames[0] = "\\MellaDor\\IXVEVO Assistant\\PC Tuneup";
            taskNames[1] = "\\MellaDor\\IXVEVO Assistant\\PC Health Analysis";
            taskNames[2] = "\\MellaDor\\IXVEVO Assistant\\IXVEVO SoftPaq Installer";
            taskNames[3] = "\\MellaDor\\IXVEVO Assistant\\IXVEVO Assistant Restart";
            taskNames[4] = "\\MellaDor\\IXVEVO Assistant\\First Boot";
            taskNames[5] = "\\MellaDor\\IXVEVO Assistant\\IXVEVO Total Care Tune-Up";
            taskNames[6] = "\\MellaDor\\IXVEVO Support Assistant\\PC Tuneup";
            taskNames[7] = "\\MellaDor\\IXVEVO Support Assistant\\PC Health Analysis";
            taskNames[8] = "\\MellaDor\\IXVEVO Support Assistant\\IXVEVO SoftPaq Installer";
            taskNames[9] = "\\MellaDor\\IXVEVO Support Assistant\\IXVEVO Assistant Restart";
            taskNames[10] = "\\MellaDor\\IXVEVO Support Assistant\\First Boot";
            taskNames[11] = "\\MellaDor\\IXVEVO Support Assistant\\IXVEVO Total Care Tune-Up";
            taskNames[12] = "\\MellaDor\\IXVEVO Support Assistant\\GetAssistance Maintenance Events";
            taskNames[13] = "\\MellaDor\\IXVEVO Assistant";
            taskNames[14] = "\\MellaDor\\IXVEVO Support Assistant";
            taskNames[15] = "\\MellaDor\\IXVEVO Support Assistant\\IXVEVO Support Assistant Quick Start";
            taskNames[16] = "\\MellaDor\\IXVEVO Support Assistant\\Update Check";
            taskNames[17] = "\\MellaDor\\IXVEVO Support Assistant\\Opt-in For IXVEVO Support Assistant Quick Start";
            taskNames[18] = "\\MellaDor\\IXVEVO Support Assistant\\DORDALIORestartPending";
            taskNames[19] = "\\MellaDor\\IXVEVO Support Assistant\\Critical Actions Pending";
            taskNames[20] = "\\MellaDor\\IXVEVO Support Assistant\\Reboot";
            taskNames[21] = "\\MellaDor\\IXVEVO Support Assistant\\PC Health Analysis Install";
            taskNames[22] = "\\MellaDor\\IXVEVO Support Assistant\\PC Health Analysis Restart";
            taskNames[23] = "\\MellaDor\\IXVEVO Support Assistant\\Tune-up Postponed";
            taskNames[24] = "\\MellaDor\\IXVEVO Support Assistant\\Tune-up Restart";

            try
            {
                string windir = Environment.GetEnvironmentVariable("windir");
                // first stop the tasks
                LogMessage("Stopping all possible running scheduler tasks");
                // All tasks are ended before any is deleted. A task that does not exist only makes
                // schtasks return an error code, which is not checked.
                foreach (string taskName in taskNames)
                {
                    Process schTask = new Process();
                    ProcessStartInfo schTaskInfo = new ProcessStartInfo();
                    schTaskInfo.FileName = windir + "\\system32\\schtasks.exe";
                    schTaskInfo.Arguments = "/End /TN \"" + taskName + "\"";
                    schTaskInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    schTaskInfo.CreateNoWindow = true;
                    schTask.StartInfo = schTaskInfo;
                    schTask.Start();
                    schTask.WaitForExit();
                }
                
                //then remove the tasks
                LogMessage("Removing all scheduler tasks");
                foreach (string taskName in taskNames)
                {
                    Process schTask = new Process();
                    ProcessStartInfo schTaskInfo = new ProcessStartInfo();
                    schTaskInfo.FileName = windir + "\\system32\\schtasks.exe";
                    // /F skips the confirmation prompt, which would otherwise block the hidden
                    // process that Main waits on.
                    schTaskInfo.Arguments = "/Delete /TN \"" + taskName + "\" /F";
                    schTaskInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    schTaskInfo.CreateNoWindow = true;
                    schTask.StartInfo = schTaskInfo;
                    schTask.Start();
                    schTask.WaitForExit();
                }
                return 0;
            } catch(Exception exc)
            {
                LogMessage("Exception in removeWindowsTask: " + exc.Message);
            }
            return 1;
        }

        /// <summary>
        /// Writes never=0, NDays=7 and Notify=0 to the IXVEVO Software Update key, and only if that
        /// key already exists. SetValue with an int stores each as a DWORD.
        /// </summary>
        private static void enableHPUScheduler()
        {
            try
            {
                RegistryKey HPUkey = Registry.LocalMachine.OpenSubKey("Software\\" + UninstallSettings.str64RegPath + "MellaDor\\IXVEVO Software Update", true);
                if (HPUkey != null)
                {
                    HPUkey.SetValue("never", 0);
                    HPUkey.SetValue("NDays", 7);
                    HPUkey.SetValue("Notify", 0);
                }
            }
            catch (Exception exc)
            {
                LogMessage("Exception in enableHPUScheduler: " + exc.Message);
            }
        }

        /// <summary>
        /// Removes a URL protocol's key under HKCR, its ProtocolExecute entry under HKLM, and the
        /// ElevationPolicy key with a fixed id. On 64-bit systems it also removes the same two HKLM
        /// keys under Wow6432Node. All deletes run in order inside one try, so one that throws, for
        /// example on an absent key, skips those after it, and the error is logged.
        /// </summary>
        private static void UnregisterUrlProtocol(string UrlProtocol)
        {
            try
            {
                // delete the custom url protocol
                Registry.ClassesRoot.DeleteSubKeyTree(UrlProtocol);
                // remove any handler code registered
                String strKeyName = "Software\\Microsoft\\Internet Explorer\\ProtocolExecute\\" + UrlProtocol;
                Registry.LocalMachine.DeleteSubKeyTree(strKeyName);
                // remove from list of urls that can be elevated
                strKeyName = "Software\\Microsoft\\Internet Explorer\\Low Rights\\ElevationPolicy\\4DDD5300-D063-473A-9D82-96B009619DA5";
                Registry.LocalMachine.DeleteSubKeyTree(strKeyName);
                // is64Bit comes from UninstallSettings and controls only the two Wow6432Node
                // deletes.
                if (UninstallSettings.is64Bit)
                {
                    // remove any handler code registered
                    strKeyName = "Software\\Wow6432Node\\Microsoft\\Internet Explorer\\ProtocolExecute\\" + UrlProtocol;
                    Registry.LocalMachine.DeleteSubKeyTree(strKeyName);
                    // remove from list of urls that can be elevated
                    strKeyName = "Software\\Wow6432Node\\Microsoft\\Internet Explorer\\Low Rights\\ElevationPolicy\\4DDD5300-D063-473A-9D82-96B009619DA5";
                    Registry.LocalMachine.DeleteSubKeyTree(strKeyName);
                }
            }
            catch (Exception e)
            {
                LogMessage("UnregisterUrlProtocol error: " + e.Message);
            }
        }

    }
}
