using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Management;
using System.Security.AccessControl;
using System.Security.Principal;

namespace InstallDORDALIO
{
    class Program
    {

        private const int SW_MINIMIZE = 6;
        private const int SW_MAXIMIZE = 3;
        private const int SW_RESTORE = 9;

        [DllImport("user32.dll")]
        private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        internal static csSettings InstallSettings = new csSettings();
        internal static int VersionUpgrading = 0;
        internal static bool isUpgrading = false;
        internal static StringBuilder sbInstall = new StringBuilder();
        internal static bool InstallSystemTray = false;
        internal static string logFile = "";
        internal static string dashesLine = "---------------------------------------------------------------";
        internal static bool silentMode = false;

        private static string sSchedulerFrequency;
        private static string sSchedulerTime;
        private static string tuneUpFrequency;
        private static string tuneUpRunTime;
        private static string tuneUpRunDay;
        private static string installSetting;
        private static string NotifyTray;
        private static string NotifyPopup;
        private static bool isSendEnabled = false;
        private static string SysID;
        private static string ProductID;

        private static int exitCode = 1602;

        /// <summary>
        /// Result returned by every early exit and by an unhandled failure in the main flow. It is
        /// only replaced once the main installer package has run, or with -4 when the installer
        /// mutex never becomes free.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string CmdParameters = "";
            bool silent = false;    //DORDALIO Installation of Setup
            bool preinstall = InstallSettings.IsPreinstall();
            LogMessage("Preinstall: " + preinstall.ToString());           

            // Switches are matched without regard to case. "/s" hides message boxes, and "/h"
            // selects the fully silent path with no dialogs. "/l<path>" names the log file, so
            // "/lC:\tmp\a.log" gives "C:\tmp\a.log".
            if (args != null)
            {
                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i].ToLower() == "/s" || args[i].ToLower() == "-s")
                    {
                        silent = true;
                    }
                    if (args[i].ToLower() == "/h" || args[i].ToLower() == "-h")
                    {
                        silentMode = true;
                    }
                    if (args[i].ToLower().StartsWith("/l") || args[i].ToLower().StartsWith("-l"))
                    {
                        logFile = args[i].Substring(2);
                    }
                    else
                    {
                        // Every argument except "/l…" is passed on to msiinstaller.exe, including
                        // "/s" and "/h". For example, "/s /x" becomes "/s /x ".
                        CmdParameters = CmdParameters + args[i] + " ";
                    }
                }
            }

            try
            {
                //Check pre-conditions for installation.
                if ((!InstallSettings.IsWindows7()) && (!InstallSettings.IsTestModeInstall()))
                {
                    if (!silent) { MessageBox.Show(InstallSettings.getResourceTranslation("Install_OS")); }
                    LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_OS"));
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (!hasAdminRights()) 
                {
                    if (!silent) { MessageBox.Show(InstallSettings.getResourceTranslation("Install_Admin")); }
                    LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_Admin"));
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (!InstallSettings.is35FrameworkInstalled())
                {
                    if (!silent) { MessageBox.Show(InstallSettings.getResourceTranslation("Install_Framework")); }
                    LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_Framework"));                   
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (InstallSettings.IsManufacturerFilteredOut())
                {
                    if (!silent) { MessageBox.Show(InstallSettings.getResourceTranslation("Install_NotSupported")); }
                    LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_NotSupported"));
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (InstallSettings.IsPLFilteredOut())
                {
                    if (!silent) { MessageBox.Show(InstallSettings.getResourceTranslation("Install_NotSupported")); }
                    LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_NotSupported"));   
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (InstallSettings.IsDORDALIOExecutingSP())
                {
                    string strDORDALIORunningMsg = "IXVEVO Support Assistant is currently open. Please close the application before attempting to install it.";
                    if (!silent) { MessageBox.Show(strDORDALIORunningMsg); }
                    LogMessage("Error: " + strDORDALIORunningMsg);
                    LogMessage("Return Code: " + exitCode.ToString());
                    return exitCode;
                }
                else if (isNewer())
                {
                    if (!silent)
                    {
                        MessageBox.Show(InstallSettings.getResourceTranslation("Install_Version"));
                        LogMessage("Error: " + InstallSettings.getResourceTranslation("Install_Version"));
                        LogMessage("Return Code: " + exitCode.ToString());
                    }
                    return exitCode;
                }

                InstallSystemTray = true;

                Version verInstalled = new Version(getAppVersion());
                if (verInstalled.Major > 0)
                {
                    try
                    {
                        VersionUpgrading = verInstalled.Major;
                        isUpgrading = true;
                        string upgradeText = "upgrade";
                        
                        if (File.Exists(Application.StartupPath + "\\TaskBar.txt") && File.Exists(InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll"))
                        {
                            Version verInstalledTray = new Version(FileVersionInfo.GetVersionInfo(InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll").FileVersion);
                            LogMessage("System Tray Version Installed: " + verInstalledTray.ToString());                           
                            Version verInstalling = new Version(File.ReadAllText(Application.StartupPath + "\\TaskBar.txt"));
                            if (verInstalling > verInstalledTray)
                            {
                                LogMessage("System Tray Upgrading to: " + verInstalling.ToString());
                            }
                            else
                            {
                                upgradeText += " KeepSystemTray";
                                InstallSystemTray = false;
                                LogMessage("System Tray Not Upgraded. Version Installing: " + verInstalling.ToString());                                                      
                                
                            }
                            LogMessage("");
                        }

                        //Check temp to determine "upgrade"
                        if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                        {
                            File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", FileAttributes.Normal);
                        }
                        File.WriteAllText(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", upgradeText);
                        LogMessage("Upgrading version: " + verInstalled.ToString());
                        //Get existing settings.
                        getHCSettings();

                        Version verInstalling1 = new Version(FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion);
                        // Old health check files are removed only when crossing from a major
                        // version below 7 to major version 7.
                        if (verInstalled.Major < 7 && verInstalling1.Major == 7)
                        {
                            LogMessage(string.Format("Removing some old dordalio(version older than 7) health check files"));
                            InstallTasks.removeOldHealthCheckFiles();                           
                        }
                    }
                    catch (Exception e)
                    {
                        LogMessage(string.Format("exception: {0}",e.Message));
                    }

                    LogMessage("Install Settings:");
                    // LogMessage drops empty strings, so the LogMessage("") calls throughout add
                    // no blank lines to the log.
                    LogMessage("Ugrading: " + isUpgrading.ToString()); //setup should know this already
                    LogMessage("Installing System Tray Icon: " + InstallSystemTray.ToString()); //setup should know this already
                    LogMessage("");

                    // The copy is made under the UninstallHPTCA.exe name only when that file
                    // already exists. Its attributes are reset first so an overwrite with a
                    // read-only flag does not throw.
                    if (File.Exists(InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe"))
                    {
                        File.SetAttributes(InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe", FileAttributes.Normal);
                        if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe"))
                        {
                            File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", FileAttributes.Normal);
                        }
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe", true);
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", true);
                    }

                    // adding this part back in as there are exceptions thrown where the folder does not exist.
                    if (Directory.Exists(InstallSettings.getHCAppPath() + "tools"))
                    {
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", InstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe", true);
                    }

                    // The temp copy of the uninstaller is always refreshed during an upgrade.
                    // Clearing the attributes avoids a failure when the earlier copy is read-only.
                    if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe"))
                    {
                        File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe", FileAttributes.Normal);
                    }
                    File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe", true);

                    LogMessage("Removing previous installation");

                    // patch for the case: install newer DORDALIO when current is silent DORDALIO installation
                    int LhAdmin = (int)Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA").GetValue("LHAdmin", 0);
                    if (LhAdmin == 1)
                    {
                        Microsoft.Win32.RegistryKey regKeyInstallerProducts = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Installer\\Products", true);
                        if (regKeyInstallerProducts != null)
                        {
                            try
                            {
                                foreach (string subKeyNamePath in regKeyInstallerProducts.GetSubKeyNames())
                                {
                                    Microsoft.Win32.RegistryKey subKeyNamePathKey = regKeyInstallerProducts.OpenSubKey(subKeyNamePath, true);
                                    if (subKeyNamePathKey != null)
                                    {
                                        string tmpValue = subKeyNamePathKey.GetValue("NoProductName", "").ToString();

                                        // Matching ignores case, and only entries whose
                                        // NoProductName equals the product display name are
                                        // changed.
                                        if (!String.IsNullOrEmpty(tmpValue) && String.Compare(tmpValue, "IXVEVO Support Assistant", true) == 0)
                                        {
                                            LogMessage("install newer DORDALIO when current in silent mode, reverting NoProductName back to ProductName");
                                            // since we changed/hided the product name in the silent uninstall mode, should rename it back here
                                            subKeyNamePathKey.DeleteValue("NoProductName");
                                            subKeyNamePathKey.SetValue("ProductName", "IXVEVO Support Assistant");
                                        }
                                    }
                                } 
                            }
                            catch (Exception excp)
                            {
                                LogMessage("exception when trying to revert NoProductName back to ProductName: " + excp.Message); 
                            }
                        }
                    }

                    // This is to be performed before uninstallation if an upgrade.
                    if (!silentMode)
                    {
                        RemPrev Remove1 = new RemPrev(InstallTasks.RunTasks.RemoveALL, silent, isUpgrading);
                        Remove1.ShowDialog();
                    }
                    else
                    {
                        InstallTasks.performInstallerTask(InstallTasks.RunTasks.RemoveALL);
                    }
                }

                // The product line read here also decides the TALLEVIK handling later, where "6J"
                // enables the feedback removal and the update patches.
                string f_ProductLine = InstallSettings.getProductLineFirst11FromWMI();
                LogMessage("Setting ProductLine: " + f_ProductLine);
                InstallSettings.setPSGProductFamily(f_ProductLine);

                LogMessage("Removing possible old version aclm");
                // These product codes are removed on every run, fresh install or upgrade alike.
                InstallTasks.remProduct("{669D4A35-146B-4314-89F1-1AC3D7B88367}");
                InstallTasks.remProduct("{254C37AA-6B72-4300-84F6-98A82419187E}");
                InstallTasks.remProduct("{228C6B46-64E2-404E-898A-EF0830603EF4}");
                InstallTasks.remProduct("{6F340107-F9AA-47C6-B54C-C3A19F11553F}");

                //Provides a preventative if the user moved the ACLM.NET files
                //Cleans out Provision Keys if it failed with Provision_Failed and Incomplete
                InstallTasks.removeRemainingACLMFilesAndRegEntries();

                //In case we must remove the previous installation
                deleteMSI();

                //Stop the WHN service to avoid a MsiInstallError when removing/installing new assemblies
                stopService("IXVEVO Support Assistant Service");
                stopService("trustedinstaller");

                //
                //Custom TALLEVIK feature setup.
                //
                DTOCustom objTALLEVIK = new DTOCustom(f_ProductLine);
                if (objTALLEVIK.ProductLine == "6J")
                {
                    objTALLEVIK.RemoveOldCustomerFeedback();
                }

                //this will remove Installshield messages for IXVEVO Support Center 7.5
                //this was added to remove the messages allowing the 'Feedback" to be available when installing HPSC 7.5
                InstallTasks.remInstallShieldMess("{495A8A3C-8FD0-4C46-9979-95C26181A1AB}");

                LogMessage("Installing Help and Support (pre-install)");
                if (!silentMode)
                {
                    RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallHelpSupportPre, silent, isUpgrading);
                    InstallRes.ShowDialog();
                }
                else
                {
                    InstallTasks.performInstallerTask(InstallTasks.RunTasks.InstallHelpSupportPre);
                }


                LogMessage("Removing stand-alone resources");
                if (!silentMode)
                {
                    RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.RemoveStandAloneResources, silent, isUpgrading);
                    InstallRes.ShowDialog();
                }
                else
                {
                    InstallTasks.performInstallerTask(InstallTasks.RunTasks.RemoveStandAloneResources);
                }

                // The main package starts only once the Windows Installer mutex is free. Otherwise
                // exitCode becomes -4 and all post-install steps are skipped.
                if (InstallTasks.WaitForMSIMutexAvailability())
                {
                    //Start the main Setup
                    ProcessStartInfo setupInfo = new ProcessStartInfo();
                    Process setupRun = new Process();
                    setupRun.StartInfo = setupInfo;

                    setupInfo.FileName = Application.StartupPath + "\\msiinstaller.exe";
                    setupInfo.CreateNoWindow = true;
                    // The random suffix keeps this verbose log separate from logs of earlier runs.
                    // The log is read into the install log and then deleted.
                    string log = System.Environment.GetEnvironmentVariable("temp") + "\\DORDALIO_MSI_" + new Random().Next().ToString() + ".log";

                    if (silentMode)
                    {
                        // In silent mode the caller's arguments are replaced by a fixed quiet
                        // command line. In other modes they are forwarded as they were given.
                        setupInfo.Arguments = "/s /v\"/qn\" /Verbose\"" + log + "\"";
                    }
                    else
                    {
                        setupInfo.Arguments = CmdParameters + " /Verbose\"" + log + "\"";
                    }
                    LogMessage("Executing MSI:" + Application.StartupPath + "\\msiinstaller.exe");
                    LogMessage(dashesLine);
                    setupRun.Start();
                    setupRun.WaitForExit();

                    try
                    {
                        // If the exit code cannot be read, 99999 marks the result as unknown, and
                        // that value also skips the post-install block.
                        exitCode = setupRun.ExitCode;
                    }
                    catch
                    {
                        exitCode = 99999;
                    }

                    // A package that wrote no log leaves nothing to merge.
                    if (File.Exists(log))
                    {
                        LogMessage(File.ReadAllText(log));
                        LogMessage(dashesLine);
                        File.Delete(log);
                    }
                    LogMessage("MSI Return Code: " + exitCode);

                    if (exitCode == -3)
                    {
                        //mutex established
                        exitCode = -3;
                    }
                }
                else
                {
                    exitCode = -4;
                }

                // Only success (0) and success-with-reboot (3010) continue into configuration. Any
                // other code is returned as the final result.
                if (exitCode == 0 || exitCode == 3010)
                {
                    LogMessage("Set permissions for users group on GARRIRAMsgrStatus.xml to full control");
                    InstallTasks.AddDirectorySecurity();

                    LogMessage("Copy OOBE opt-in folders and xml files into " + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString() + "\\Velvito-Calmelix\\IXVEVO Registration Service\\Staging");
                    InstallTasks.CopyOOBEFiles();

                    // This stays true unless the tray dialog below returns something other than
                    // Yes. In silent mode no tray dialog is shown.
                    bool isTaskBarInstalled = true; // if taskbar is not upgraded, will not be installed.
                    setProductType();

                    InstallSettings.SetOOBEMode(silent);
                    killASLUnistaller();

                    LogMessage("Reseting optin values for upgrades");
                    // Writes back the values captured by getHCSettings. On a fresh install those
                    // fields are unset, and nothing except the SysID and ProductID assignment
                    // takes effect.
                    setHCSettings(verInstalled); 
                    
                    InstallSettings.setAslLanguage();
                    updateUnistallFiles();
                    // asl.txt is created only when missing, so an existing ID survives upgrades.
                    SetAslID(); //create new guid 

                    LogMessage("Setting First boot scheduled task");
                    bool InstallOptin = true;
                    // InstallOptin starts true, but setSchedule forces it to false under /h or
                    // when an unchanged tray had been turned off.
                    setSchedule(InstallOptin, isUpgrading, preinstall);

                    LogMessage("Installing Resources");
                    if (!silentMode)
                    {
                        RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallResources, silent, isUpgrading);
                        InstallRes.ShowDialog();
                    }
                    else
                    {
                        InstallTasks.performInstallerTask(InstallTasks.RunTasks.InstallResources);
                    }

                    // Install TALLEVIK Update patches if they are available.
                    if (objTALLEVIK.ProductLine == "6J")
                    {
                        objTALLEVIK.ApplyTALLEVIKUpdates(InstallSettings.getResourcesPath());
                    }

                    // System Tray - only install if first time installation or coming from "HPSC 7 - System Tray Enabled"

                    if (!silentMode)
                    {
                        LogMessage("Installing System Tray");
                        RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallTaskBar, silent, isUpgrading);
                        DialogResult dlg = InstallRes.ShowDialog();
                        // Declining or failing the tray step turns a successful install into a
                        // reboot request (3010).
                        if (dlg != DialogResult.Yes)
                        {
                            isTaskBarInstalled = false;
                            exitCode = 3010;
                        }
                    }

                    LogMessage("Deleting shortcuts for older installations.");
                    InstallTasks.deleteShortCuts();
                    InstallTasks.deleteWHNSetupShortcut();

                    LogMessage("Remove the word 'support' so that DORDALIO shows up in start menu.");
                    InstallTasks.removeSupportFromStartMenu();

                    // The installer mutex is acquired again because the ACLM and Ceement tasks run
                    // further MSI installs. If it cannot be obtained, exitCode becomes -4 even
                    // after a successful main install.
                    if (InstallTasks.WaitForMSIMutexAvailability())
                    {
                        LogMessage("Installing ACLM.Net");
                        if (!silentMode)
                        {
                            RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallACLM, silent, isUpgrading);
                            InstallRes.ShowDialog();
                        }
                        else
                        {
                            InstallTasks.performInstallerTask(InstallTasks.RunTasks.InstallACLM);
                        }

                        // So the old HPBroker.dll in the HC tools folder must be overwritten, otherwise a single reboot is going to be 
                        // needed to replace them with the resigned new files, the most simple option is to overwrite the old file 
                        // before the system update HPA original files during installation, then there is no need for doing that which 
                        // requires a machine to reboot: 
                        LogMessage("Updating the old HPBroker.dll in health check\\tools folder with the resigned new file");
                        // This must run after the ACLM task and before the files are replaced, so
                        // the signed DLL overwrites the old one without needing a reboot.
                        InstallTasks.updateHPBrokerFileForACLM();

                        LogMessage("Installing Ceement");
                        if (!silentMode)
                        {
                            RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallCeement, silent, isUpgrading);
                            InstallRes.ShowDialog();
                        }
                        else
                        {
                            InstallTasks.performInstallerTask(InstallTasks.RunTasks.InstallCeement);
                        }
      
                        LogMessage("Set Shared Uninstall Key");
                        InstallTasks.setSharedUninstall();



                        LogMessage("Register HPU (if it was unregistered incorrectly by previous version.)");
                        string file = InstallSettings.progFilesPath + "\\IXVEVO\\Common\\hpupdatecomponent.dll";
                        InstallTasks.RegisterDll(file);

                        LogMessage("Set UUID");
                        InstallTasks.setUUID();

                        LogMessage("Copy DORDALIO Updater");
                        InstallTasks.CopyDORDALIOUpdater(isUpgrading);

                        LogMessage("Installing Help and Support");
                        if (!silentMode)
                        {
                            RemPrev InstallRes = new RemPrev(InstallTasks.RunTasks.InstallHelpSupportPost, silent, isUpgrading);
                            InstallRes.ShowDialog();
                        }
                        else
                        {
                            InstallTasks.performInstallerTask(InstallTasks.RunTasks.InstallHelpSupportPost);
                        }


                        // Tray and popup settings are applied only in interactive mode. With /h,
                        // LHAdmin -a sets the silent state instead.
                        if (!silentMode)
                        {
                            if (isTaskBarInstalled)
                            {
                                SetSystemTrayProperties(isUpgrading, preinstall);
                            }

                            LogMessage("Setting NotifyPopup for DORDALIO popup mode");
                            SetDORDALIOPopupMode(preinstall);
                        }

                        /**********************************************************

                         code below is replacing the MakeApplications_Calls_RWvalue.exe call in Install.exe.
                         Root cause of why they used a sub process exe to write into regedit (something to do 
                         with treating the % char as part of an environment variable.) Same problem 
                         doing it in C#, so resolved by decoding the string with % back into directory paths 
                         prior to writing to the registry.

                        **********************************************************/
                        InstallSettings.RegisterUrlProtocol("HPSupportAssistant", InstallSettings.getMainAppPath() + "GARRIRA.exe");
                        InstallSettings.RegisterUrlProtocol("HPHDDCheck", InstallSettings.getResourcesPath() + "\\HPHDDCheck\\HPHDDCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPODDCheck", InstallSettings.getResourcesPath() + "\\HPODDCheck\\HPODDCheck.exe");
                        InstallSettings.RegisterUrlProtocol("NorlaFen", InstallSettings.getResourcesPath() + "\\NorlaFen\\NorlaFen.exe");
                        InstallSettings.RegisterUrlProtocol("HPSystemBoardCheck", InstallSettings.getResourcesPath() + "\\HPSystemBoardCheck\\HPSystemBoardCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPTouchCheck", InstallSettings.getResourcesPath() + "\\HPTouchCheck\\HPTouchCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPTVTunerCheck", InstallSettings.getResourcesPath() + "\\HPTVTunerCheck\\HPTVTunerCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPWebcamCheck", InstallSettings.getResourcesPath() + "\\HPWebcamCheck\\HPWebcamCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPVideoCheck", InstallSettings.getResourcesPath() + "\\HPVideoCheck\\HPVideoCheck.exe");
                        InstallSettings.RegisterUrlProtocol("DORDALIOLauncher", InstallSettings.getResourcesPath() + "\\DORDALIOLauncher.exe");


                        //Move this from Install.exe process call to native C# method here.
                        string file1 = InstallSettings.getResourcesPath() + "\\NorlaFen\\NorlaFenPlugin.dll";
                        string file2 = InstallSettings.getResourcesPath() + "\\NorlaFen\\NorlaFenPluginx64.dll";
                        if (File.Exists(file1))
                        {
                            LogMessage("Registering " + file1);
                            InstallTasks.RegisterDll(file1);
                        }
                        if (File.Exists(file2))
                        {
                            LogMessage("Registering " + file2);
                            InstallTasks.RegisterDll(file2);
                        }


                        /*******************************************************
                        Microsoft Signature Patching
                        Copies patch files into Resources rather than HPTCA as DORDALIO does not exist yet.
                        DORDALIO Startup.exe copies the files from Resource into HPTCA at runtime.
                        Install opts, patching the systemtray and setting the regkey together
                         *******************************************************/

                        //Skip MSS detection and application of patch. If this is present the patch is always used.
                        //Check for Patch File
                        PatchSettings objPatchPacked = new PatchSettings();
                        // Every patch step here runs only on a signature image, and the data-send
                        // opt-in is then switched on without asking.
                        if (objPatchPacked.CheckIfSignatureImage() == true)
                        {
                            LogMessage("Microsoft Signature Image detected. Applying patch.");
                            objPatchPacked.PatchSystemTray(); //Patch systemtray and register patched version.
                            objPatchPacked.SetUpdatesInstallOptin(); //set regkeys to opt-in
                            objPatchPacked.UnregisterNetworkCheckIEPlugin();
                            objPatchPacked.ExtractHPLogo(); // HPLogo.png to resource
                            objPatchPacked.SetSimpleModeHelpandSupport();

                            //Send initial Registry keys automatically.
                            CIPOptIn objInitialRegkeys = new CIPOptIn();
                            objInitialRegkeys.setSendData(true);
                            LogMessage("Microsoft Signature Patch Completed.");
                        }
                    }
                    else
                    {
                        exitCode = -4;
                    }
                }
                
                // Removes the probe file that hasAdminRights created. Failures are ignored.
                removeFile(Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt");

                // The exit code is also written to standard output so a calling script can read
                // it.
                Console.Write(exitCode.ToString());

                if (!silentMode)
                {
                    InstallTasks.CreateDORDALIOShortcuts(preinstall);
                }

                if (!silent)
                {
                    // Completed OBJECT is now passing the exit code.
                    if (exitCode == 3010)
                    {
                        LogMessage("Reboot Window displayed. A reboot is requested");
                        // For Setup: When it prompts for Reboot, it misses launching DORDALIO on reboot
                        Process.Start(InstallSettings.getMainAppPath() + "GARRIRA.exe","/Reboot");
                    }
                    else
                    {
                        Completed Complete = new Completed(exitCode.ToString());
                        Complete.TopMost = true;
                        Complete.ShowDialog();
                    }
                }

                // LHAdmin -a runs and must finish before anything else can show the application
                // window or tray icon.
                if (silentMode)
                {
                    string sLhadmin = InstallSettings.getResourcesPath() + "\\LHAdmin.exe";
                    if (File.Exists(sLhadmin))
                    {
                        LogMessage("Executing LHAdmin.exe in preinstall mode to activate DORDALIO silent mode.");
                        //LHAdmin -a will set DORDALIO into silent mode.
                        Process psLhadmin = new Process();
                        psLhadmin.StartInfo.FileName = sLhadmin;
                        psLhadmin.StartInfo.Arguments = "-a";
                        psLhadmin.StartInfo.CreateNoWindow = true;
                        psLhadmin.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

                        //Suppress the DORDALIO window and tray icon for Preinstall BEFORE THEY POP UP so the user never sees it.
                        psLhadmin.Start();
                        psLhadmin.WaitForExit();
                    }
                }

                LogMessage("Exit code: " + exitCode.ToString());
                LogMessage("Installation has completed.");
                // The finally block below still runs after this return, saving the log and the
                // status file.
                return exitCode;
            }
            catch (Exception e)
            {
                LogMessage("An error occured before the installation was completed. Error: " + e.Message);
                // The result stays 1602, or whatever was set before the failure. Execution reaches
                // the return after finally.
                sbInstall.Append(e.StackTrace);
            }
            finally
            {
                try
                {
                    if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                    {
                        File.Delete(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt");
                    }
                }
                catch { }


            // Install Cleanup - this is called to assess whether the shield message box was triggered.
                InstallTasks.remInstallShieldMess("");

                // Save the log file and copy it to system.sav\logs
                string installLog = "DORDALIO_Install_" + new Random().Next().ToString() + ".txt";
                // When /l was given, the log is appended to that path, and the copy in
                // system.sav\logs keeps only its file name.
                if (logFile != "") { installLog = Path.GetFileName(logFile); }
                File.AppendAllText(logFile == "" ? Environment.GetEnvironmentVariable("temp") + "\\" + installLog : logFile, sbInstall.ToString());
                if (Directory.Exists(@"c:\system.sav\logs"))
                {
                    if (logFile == "")
                    {   
                        File.Copy(Environment.GetEnvironmentVariable("temp") + "\\" + installLog, "c:\\system.sav\\logs\\" + installLog, true);
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(installLog))
                        {
                            File.Copy(logFile, "c:\\system.sav\\logs\\" + installLog, true);
                        }
                    }
                }

                // With /h the final code is also written to a status file for LHAdmin. The folder
                // is created if needed.
                if (silentMode)
                {
                    string folderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString() + "\\Velvito-Calmelix\\IXVEVO Support Framework\\Logs" + @"\Application\LHAdmin\";
                    string fileName = "DORDALIOInstallStatus.txt";
                    if (!Directory.Exists(folderPath))
                        Directory.CreateDirectory(folderPath);
                    try
                    {
                        StreamWriter file = new StreamWriter(folderPath + fileName);
                        file.WriteLine(exitCode);
                        file.Close();
                    }
                    catch (Exception ex)
                    {
                        LogMessage("exception trying to write the install status file: " + ex.Message);
                    }
                }
            } // finally

            return exitCode;
        }

        /// <summary>
        /// isPreInstall is not consulted here.
        /// </summary>
        private static void SetSystemTrayProperties(bool isUpgrading, bool isPreInstall)
        {

            LogMessage("Setting System Tray Properties");
            if (!String.IsNullOrEmpty(NotifyTray))
            {
                InstallSettings.NotifyTraySetting = NotifyTray;
            }

            //We did not change the system tray. Upgraded a version which has the save version dll.
            //Does not apply if its the HPAF to DORDALIO upgrade because this ALWAYS changed the system tray dll despite the version.
            if (!InstallSystemTray)
            {
                LogMessage("We did not change the system tray. We upgraded a version that had the same system tray dll version installed.");
                LogMessage("");
                return;
            }

            if (isUpgrading)
            {
                // Before major version 6, registering and showing need two calls about 8 seconds
                // apart. The log line appears only when the first call returns 0.
                if (VersionUpgrading < 6)
                {
                     //This shows the systemtray
                    int spinturns = InstallSettings.ShowMessengerInTaskBar(); //need to spin
                    Thread.Sleep(8000);
                    InstallSettings.ShowMessengerInTaskBar(); //need to spin
                    if (spinturns == 0)
                    {
                        LogMessage("We Upgraded a version < 6 so we can register and show the taskbar.");
     
                    }
                }
                else //don't restart the system tray for a silent preinstall because it will show.
                {
                    //Install tasks will only restart systemtray if this was set.
                    exitCode = 3010;  //MUST FORCE REBOOT because the system tray is already installed and matches the version being installed. Must force a reboot in order to show it.
                    LogMessage("Upgrading a version with the system tray and installing system tray. Therefore, taskbar installation will be done after next reboot");

                }
            }
            else //brand new install
            {
                // The first call registers the tray and the second, after an 8 second wait, shows
                // it.
                InstallSettings.ShowMessengerInTaskBar(); //this registers it
                Thread.Sleep(8000);
                InstallSettings.ShowMessengerInTaskBar(); //this shows it
                LogMessage("We should have registered the taskbar. Now we are showing in the sytem tray.");
            }
            LogMessage("");
        }

        private static void SetDORDALIOPopupMode(bool isPreInstall)
        {

            try
            {
                // NotifyPopup is Low Mem (Popup) mode. Launcher check for this option in system.sav/HPTCA.
                if (!String.IsNullOrEmpty(NotifyPopup))
                {
                    InstallSettings.NotifyPopupSetting = NotifyPopup;
                }

                //Gaming machines must suppress DORDALIO to evade bad timing with a game.
                if (isPreInstall && !String.IsNullOrEmpty(InstallSettings._SysID))
                {
                    if ((InstallSettings._SysID == "2332") || (InstallSettings._SysID == "2333"))
                    {
                        LogMessage("The current detected PC is a Reacher gaming PC, set NotifyPopup to 0 to suppress DORDALIO popup by default");
                        InstallSettings.NotifyPopupSetting = "0";
                    }
                }
            }
            catch (Exception excep)
            {
                LogMessage("Exception in SetDORDALIOPopupMode: " + excep.Message);
                LogMessage("Stacktrace: " + excep.StackTrace);
            }
        }
        public static void BindCountries()
        {
            csSettings Country = new csSettings();
            setGARRIRACountry(Country.getUserLocation());
        }

        internal static void setGARRIRACountry(string IsoTwoLetter)
        {
            try
            {
                Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "Velvito-Calmelix\\HPActiveSupport\\GARRIRA", true).SetValue("Country", IsoTwoLetter);
                LogMessage("Set DORDALIO Country: " + IsoTwoLetter);
                LogMessage("");
            }
            catch (Exception e)
            {
                LogMessage("An Error occured: " + e.Message);
                LogMessage("");
            }
        }

        private static void killASLUnistaller()
        {
            try
            {
                Process tk = new Process();
                tk.StartInfo.FileName = "taskkill";
                // The arguments end in "> nul 2>&1". With UseShellExecute false no shell is
                // involved, so these go to taskkill unchanged. All failures are ignored.
                tk.StartInfo.Arguments = "/IM UninstallHPActiveSupportLibrary.exe /T /F > nul 2>&1";
                tk.StartInfo.CreateNoWindow = true;
                tk.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                tk.StartInfo.UseShellExecute = false;
                tk.Start();
                tk.WaitForExit();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Stops a Windows service by its display or service name using net.exe. The exit code is
        /// only logged, so a service that is already stopped or missing does not halt the install.
        /// </summary>
        private static void stopService(string strName)
        {
            try
            {
                Process proc1 = new Process();
                ProcessStartInfo startinfo1 = new ProcessStartInfo();
                startinfo1.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\net.exe";
                startinfo1.Arguments = "stop \"" + strName + "\"";
                startinfo1.WindowStyle = ProcessWindowStyle.Hidden;
                startinfo1.CreateNoWindow = true;
                proc1.StartInfo = startinfo1;
                proc1.Start();
                proc1.WaitForExit();
                int nExit1 = proc1.ExitCode;
                LogMessage("Service Stopped: " + strName + " Exit Code: " + nExit1);
            }
            catch (Exception e)
            {
                LogMessage("Error Stopping Service: " + strName + " Message: " + e.Message);
            }
        }

        /// <summary>
        /// Admin rights are inferred from being able to write into %windir%\help\oem. Any exception
        /// counts as no rights.
        /// </summary>
        private static bool hasAdminRights()
        {
            try
            {

                File.WriteAllText(Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt", "");
                return true;
            }
            catch
            {
                return false;
            }
        }

        private static void removeFile(string strFile)
        {
            try
            {
                if (File.Exists(strFile))
                {
                    File.Delete(strFile);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Captures the previous installation's settings into static fields before removal. Empty
        /// scheduler values leave the earlier field values in place. The notify settings are ported
        /// from version 6 before they are read.
        /// </summary>
        private static void getHCSettings()
        {


            string freq = InstallSettings.getScheduleFrequency();
            if (freq != null && freq != "")
            {
                sSchedulerFrequency = freq;
            }

            string runtime = InstallSettings.getScheduleRunTime();
            if (runtime != null && runtime != "")
            {
                sSchedulerTime = runtime;
            }

            installSetting = InstallSettings.getInstallSetting();
            isSendEnabled = InstallSettings.getHCSendSetting();
            SysID = InstallSettings._SysID;
            ProductID = InstallSettings._ProductID;

            tuneUpRunTime = InstallSettings.DORDALIOTuneupRunTime;
            tuneUpFrequency = InstallSettings.DORDALIOTuneupFrequnecy;
            tuneUpRunDay = InstallSettings.DORDALIOTuneupRunDay;

            InstallSettings.portNotifySettingsFromDORDALIO6();

            NotifyTray = InstallSettings.NotifyTraySetting;
            NotifyPopup = InstallSettings.NotifyPopupSetting;

            LogMessage("Saving Previous Installation Settings for Upgrade:");
            LogMessage("Analysis Frequency: " + sSchedulerFrequency);
            LogMessage("Analysis Run Time: " + sSchedulerTime);
            LogMessage("Reporting Optin: " + isSendEnabled.ToString());

            LogMessage("Tuneup Run Time: " + tuneUpRunTime);
            LogMessage("Tuneup Frequency: " + tuneUpFrequency);
            LogMessage("Tuneup Run Day: " + tuneUpRunDay);

            LogMessage("Install Optin: " + installSetting);
            LogMessage("Messenger Notification Setting: " + NotifyTray);

            LogMessage("");
        }

        private static void setSchedule(bool createOptin, bool isUpgrade, bool isPreinstall)
        {
            try
            {
                // do not force opt in if upgrading and system tray is not installing and opt in setting
                // was to disable the system tray. 
                if (isUpgrade && !InstallSystemTray && NotifyTray == "1" ||
                    (silentMode))
                {
                    createOptin = false;
                }

                Process proc2 = new Process();
                ProcessStartInfo startinfo2 = new ProcessStartInfo();
                startinfo2.FileName = InstallSettings.getHPTCAPath() + "GARRIRA_Utils.exe";
                // The flags are passed as "True"/"False", for example "/SetFirstBootTask False
                // True False".
                startinfo2.Arguments = "/SetFirstBootTask " + createOptin.ToString() + " " + isUpgrade.ToString() + " "+ isPreinstall.ToString();
                startinfo2.WindowStyle = ProcessWindowStyle.Hidden;
                startinfo2.CreateNoWindow = true;
                proc2.StartInfo = startinfo2;
                proc2.Start();
                proc2.WaitForExit();

                int nExit = proc2.ExitCode;

                // The command is logged only after it finishes, and any exception (such as a
                // missing GARRIRA_Utils.exe) is ignored without a log line.
                LogMessage("Executing: " + startinfo2.FileName + " " + startinfo2.Arguments);
                LogMessage("Exit Code: " + nExit.ToString());
                LogMessage("");
            }
            catch
            {
            }
        }

        private static void setHCSettings(Version verInstalled)
        {
            try
            {
                InstallSettings._SysID = SysID;
                InstallSettings._ProductID = ProductID;
                if (installSetting != null && installSetting != "")
                {
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true).SetValue("Install", installSetting);
                }
                // Send is only ever set to "Yes" here. A previous "No" leaves whatever the new
                // package wrote.
                if (isSendEnabled)
                {
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true).SetValue("Send", "Yes");
                }

                // Schedules are stored in different keys in DORDALIO 6.
                if (verInstalled.Major > 4)
                {
                    if (sSchedulerTime != null && sSchedulerTime != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true).SetValue("RunTime", sSchedulerTime);
                    }
                    if (sSchedulerFrequency != null && sSchedulerFrequency != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true).SetValue("Frequency", sSchedulerFrequency);
                    }
                    if (installSetting != null && installSetting != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true).SetValue("Install", installSetting);
                    }

                    if (tuneUpRunDay != null && tuneUpRunDay != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true).SetValue("RunDay", tuneUpRunDay);
                    }
                    if (tuneUpFrequency != null && tuneUpFrequency != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true).SetValue("Frequency", tuneUpFrequency);
                    }
                    if (tuneUpRunTime != null && tuneUpRunTime != "")
                    {
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true).SetValue("RunTime", tuneUpRunTime);
                    }
                }
            }
            catch
            {
            }
        }

        private static void updateUnistallFiles()
        {
            try
            {
                string uninstallerPath = InstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe";
                removeFile(uninstallerPath);
                File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", uninstallerPath, true);
                LogMessage("Copying Uninstaller: " + Application.StartupPath + "\\UninstallDORDALIO.exe --> " + uninstallerPath);
                LogMessage("");
            }
            catch
            {
            }
        }

        private static void addMenuforHardDriveCheck()
        {
            try
            {
                Process.Start("Regedit.exe", "/S \"" + Application.StartupPath + "\\HDDDriveOption.reg\"");
                Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Classes\\Drive\\Shell\\IXVEVO Hard Drive Check\\command", true);
                key.SetValue("", InstallSettings.progFilesPath + "\\velvito-calmelix\\hp hard drive check\\hphdc.exe");

            }
            catch
            {

            }
        }

        private static void addHASRegKeys()
        {
        }

        private static void SetAslID()
        {
            try
            {
                // Creates asl.txt with a new GUID the first time only. Existing content is never
                // replaced.
                string aslIdPath = InstallSettings.getHCAppPath() + "tools\\asl.txt";
                if (!File.Exists(aslIdPath))
                {
                    Guid NewID = Guid.NewGuid();
                    File.WriteAllText(aslIdPath, NewID.ToString());
                }
            }
            catch
            {
            }
        }

        private static void deleteMSI()
        {
            try
            {
                string msiInstallLocation = new csSettings().GetMSIInstallLocation();

                if (File.Exists(msiInstallLocation + "IXVEVO Support Assistant.msi"))
                {
                    File.Delete(msiInstallLocation + "IXVEVO Support Assistant.msi");
                    LogMessage("Previous MSI Deleted: " + msiInstallLocation + "IXVEVO Support Assistant.msi");
                }
                else
                {
                    LogMessage("Previous MSI Not Found: " + msiInstallLocation + "IXVEVO Support Assistant.msi");
                }
            }
            catch
            {
            }
        }

        private static bool isNewer()
        {
            try
            {
                // Any failure to read or parse either version counts as not newer, so the install
                // goes ahead.
                Version verInstalled = new Version(getAppVersion());
                Version verInstalling = new Version(FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion);
                if (verInstalled > verInstalling)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }


        private static string getAslPath()
        {
            Microsoft.Win32.RegistryKey activeSupportKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "Velvito-Calmelix\\HPActiveSupport");
            return (string)activeSupportKey.GetValue("Path");
        }

        private static bool is64BitSystem()
        {
            if (File.Exists("c:\\windows\\syswow64\\notepad.exe"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private static string getAppVersion()
        {
            try
            {
                Microsoft.Win32.RegistryKey activeSupportKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport");
                return (string)activeSupportKey.GetValue("Version", "0.0.0.0");
            }
            catch
            {
                return "0.0.0.0";
            }

        }

        // Check if hardware type is desktop
        private static void setProductType()
        {
            try
            {
                short chassisType = 0;
                ObjectQuery productTypeQuery = new ObjectQuery("Select ChassisTypes from Win32_SystemEnclosure");
                ManagementObjectSearcher productTypeSearcher = new ManagementObjectSearcher(productTypeQuery);
                ManagementObjectCollection productTypeCollection = productTypeSearcher.Get();
                Microsoft.Win32.RegistryKey activeSupportKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport", true);

                // When there are several enclosures the last one read wins. Only the first entry
                // of each ChassisTypes array is used.
                foreach (ManagementObject productType in productTypeCollection)
                {
                    {
                        // ChassisTypes is an array of integer values
                        // Get the first value in the array
                        short[] chassisTypes = (short[])productType.Properties["ChassisTypes"].Value;
                        chassisType = chassisTypes[0];
                    }
                }
                productTypeSearcher.Dispose();
                productTypeCollection.Dispose();

                switch (chassisType)
                {

                    // If chassis type is desktop or low profile desktop, update registry entry ProductType in GARRIRA as Desktop
                    // ChassisType values 3 and 4 corresponds to desktop and low profile desktop
                    case 0:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 13:
                                    activeSupportKey.SetValue("ProductType", "Desktop");
                        break;

                        default: // if Chassis Type is not desktop
                        break;
                }


            }
            catch (Exception )
            {
            }
        }

        /// <summary>
        /// Entries are buffered in memory with a timestamp and written out only in Main's finally
        /// block. Null or empty messages are dropped.
        /// </summary>
        internal static void LogMessage(string message)
        {
            if (!string.IsNullOrEmpty(message))
            {
            sbInstall.AppendLine(DateTime.Now.ToString() + ": " + message);
            }
        }


    }
}
