/*
 * Runs an updater's startup sequence. It exits early when another copy is running, DORDALIO is
 * busy or update opt-in is missing, and it cleans leftover files and scheduled tasks. It then
 * reads command-line flags and stored opt-in settings into GlobalDataClass and asks the server
 * whether new DrariRix or HPSFdetect builds exist. A new DrariRix build is handled by downloading
 * HPSFfix.exe and starting it through a one-off scheduled task; a new HPSFdetect build is
 * downloaded before HPSFdetect.exe runs and its XML results become a detection list.
 * PerformDrariRixLoading returns a word naming the caller's next step, such as "NoInternet",
 * "UserUpdatePromptNeeded", "InstallPatches" or "SystemUpToDate", while several branches end the
 * process with Environment.Exit instead. State is shared through static GlobalDataClass flags,
 * static helpers and Application.Current.Properties, so the call order in PerformDrariRixLoading
 * matters.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading;
using System.IO;
using System.Management;
using System.Xml;
using System.Timers;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Utilities;
using IXVEVO.SupportFramework.Communicator;
using IXVEVO.SupportFramework.UI;
using System.Collections.Generic;
using NETWORKLIST;

namespace DrariRix.Models
{
    /// <summary>
    /// Keeps its helper objects in static fields, so every instance shares the same settings
    /// object, common-function helper, log writer and return-code total.
    /// </summary>
    public class DrariRixLoading
    {
        /// <summary>
        /// Set by DebugDetect when the debug check returns "true"; it is static, so once set it
        /// stays set for the rest of the process.
        /// </summary>
        private static bool boolDebug = false;
        private Translations trans = new Translations();
        private BackgroundWorker bw = new BackgroundWorker();
        internal bool[] GetHPSFversionXMLArray = new bool[1];

        /// <summary>
        /// These three flags are filled from the server's version array in PerformDrariRixLoading;
        /// they are instance fields, so each DrariRixLoading object holds its own copy, unlike the
        /// static helpers.
        /// </summary>
        internal bool boolDrariRixCheck = false;
        internal bool boolHPSFdetectCheck = false;
        internal bool boolReportingEnabled = false;

        /// <summary>
        /// The three helpers are static and shared by all instances; LogWrite is the one log sink
        /// that every step writes to, and SFSettings handles translation setup and task deletion.
        /// </summary>
        private static csSettings SFSettings = new csSettings();
        private static CommonFunctions cf = new CommonFunctions();
        private static LogWriter LogWrite = new LogWriter();

        private static List<string> DebugLog = new List<string>();
        /// <summary>
        /// Holds the start time of the current run; PerformDrariRixLoading sets it first and
        /// SetLogging sets it again after the old log file is removed.
        /// </summary>
        static DateTime dt = new DateTime();
        /// <summary>
        /// Both variables are expanded once, when the class is first used;
        /// ExpandEnvironmentVariables leaves the text unchanged if a variable is not defined.
        /// </summary>
        static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");
        static string tempdir = Environment.ExpandEnvironmentVariables("%temp%");
        /// <summary>
        /// Ends with a backslash, so names such as HPSFfix.exe, HPSFdetect.exe and HPSFdetect.xml
        /// are appended by plain concatenation.
        /// </summary>
        static string strDrariRixPath = programdatadir + @"\MellaDor\IXVEVO Support Framework" + @"\Resources\Updater7\";
        /// <summary>
        /// Logs folder under strDrariRixPath; SetLogging creates it when it is absent.
        /// </summary>
        static string strInstallLogFilePath = strDrariRixPath + @"Logs\";
        /// <summary>
        /// Running sum of return codes from cab downloads, task creation and the HPSFdetect launch;
        /// it is static, so it is not reset between calls, and in this class it is only written to
        /// the log.
        /// </summary>
        static int intReturnCode = 0;
        public static bool boolPromptUpdateOverlayYes = false;

        internal delegate bool SetUpdatePromptCallback();

        /// <summary>
        /// Drives the whole run and returns a result word for the caller; paths that end in
        /// Environment.Exit never return. The steps before the Internet check need no network, and
        /// everything after it also requires InstallOptIn, which comes from the stored setting or
        /// from /a or /m.
        /// </summary>
        public string PerformDrariRixLoading()
        {
            dt = DateTime.Now;

            // Runs first so that a second copy exits before it touches the log file, status files
            // or scheduled tasks.
            UpdaterInstanceCheck();

            // Check for the '/hpsffixflag' flag to determine if the DrariRix was called from HPSFfix.exe
            //   This needs to be run to ensure correct logging paths
            CheckHPSFfixArgument();

            // Set the logging up
            SetLogging();


            //Get the version numbers of DrariRix and HPSFdetect
            csSettings.getGARRIRAVersion();

            // Proceed with normal execution.
            LogWrite.addEntry("DrariRix.exe started: " + dt.ToString());

            
            LogWrite.addEntry("DrariRixLoading(): Deleting Updater 6 directory.");
            cf.DeleteUpdater6Directory();

            LogWrite.addEntry("DrariRixLoading(): Checking for/fixing Communicator State Freeze.");
            cf.FixCommunicatorStateFile();

            // CheckPersistanceFile and CheckSoftPaqFile delete older-format XML files under the
            // common framework folder when their structure fails a check; both swallow any error.
            LogWrite.addEntry("DrariRixLoading(): Calling CheckPersistanceFile() to delete GARRIRA6 GARRIRA_Persistance.xml file.");
            CheckPersistanceFile();

            LogWrite.addEntry("DrariRixLoading(): Calling CheckSoftPaqFile() to delete GARRIRA6 HC_Softpaqs.xml file.");
            CheckSoftPaqFile();

            // Exits with code 0 if DORDALIO is not idle, so translation setup, argument parsing
            // and any server contact are skipped in that case.
            LogWrite.addEntry("DrariRixLoading(): Calling DORDALIOIdleCheck()");
            DORDALIOIdleCheck();

            LogWrite.addEntry("DrariRixLoading(): Setting translation files.");
            // Translation files are set before the arguments are read, so this also happens on
            // runs that exit later for lack of opt-in.
            SFSettings.setTranslationFiles();

            LogWrite.addEntry("DrariRixLoading(): Detect debug mode.");
            DebugDetect();

            // Get Arguments
            LogWrite.addEntry("DrariRixLoading(): Load in DrariRix arguments.");
            // Arguments are parsed before the opt-in reads and overrides below, because
            // setArgumentOverrides tests OptionA, OptionM and OptionS.
            LoadAppArguments();

            // Check Install Selection
            LogWrite.addEntry("DrariRixLoading(): Calling checkOptinInstallVisibleStatus()");
            // Must run before setArgumentOverrides: it loads Visibility, InstallOptIn and
            // InstallPatchOptIn from stored settings, and the overrides then replace them; in the
            // reverse order the stored values would undo /a, /m or /s.
            checkOptinInstallVisibleStatus();

            // Check argument overrides for install visibile
            LogWrite.addEntry("DrariRixLoading(): Calling setArgumentOverrides()");
            setArgumentOverrides();
            LogWrite.addEntry("DrariRixLoading(): Calling deleteDrariRixScheduledTasks()");
            // Removes HPSFfix, HPSFpostpone, HPSFretry, DrariRix and DrariRixRedux tasks from any
            // earlier run before this run may create an HPSFfix task again under the same name.
            deleteDrariRixScheduledTasks();

            // Checked only after all local cleanup and parsing, so an offline start still clears
            // old tasks and files before it returns "NoInternet".
            bool boolInternetConnection = cf.checkInternet();
            if (boolInternetConnection == false)
            {
                LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                return "NoInternet";
            }
            else
            {
                LogWrite.addEntry("DrariRixLoading(): Connected to Internet.");
            }
            // Without update opt-in the else branch logs the value and exits with code 0, and no
            // server request is made.
            if (GlobalDataClass.InstallOptIn)
            {
                LogWrite.addEntry("App(): GlobalDataClass.InstallOptIn = " + GlobalDataClass.InstallOptIn.ToString());
                //Assign Server Location 
                LogWrite.addEntry("App(): Assigning server address.");
                // The address is stored globally so the cab downloads here and the later call to
                // PostPromptForUpdateActions use the same server location.
                GlobalDataClass.ServerLocation = cf.getServerAddress();
                LogWrite.addEntry("App(): GlobalDataClass.ServerLocation = " + GlobalDataClass.ServerLocation);

                // Get Version number of DrariRix XML file on server.
                LogWrite.addEntry("App(): Checking XML version file from server for DrariRix and HPSFdetect.");
                bool[] HPSFversionXMLArray = cf.GetHPSFversionXML(GlobalDataClass.ServerLocation);
                // The array is read by position: 0 is the DrariRix update flag, 1 is the HPSFdetect
                // update flag, 2 is reporting enabled. These three reads need at least three
                // elements.
                boolDrariRixCheck = HPSFversionXMLArray[0];
                boolHPSFdetectCheck = HPSFversionXMLArray[1];
                boolReportingEnabled = HPSFversionXMLArray[2];
                LogWrite.addEntry("App(): boolReportingEnabled = " + boolReportingEnabled.ToString());
                LogWrite.addEntry("App(): GlobalDataClass.boolReportingEnabled initialized to true.");
                // The global reporting flag is first set true and then cleared only when the
                // server flag is false, so it ends up equal to boolReportingEnabled.
                GlobalDataClass.boolReportingEnabled = true;

                if (boolReportingEnabled == false)
                {
                    LogWrite.addEntry("App(): GlobalDataClass.boolReportingEnabled set to false.");
                    GlobalDataClass.boolReportingEnabled = false;
                }


                // Check DrariRix Override Key
                bool boolDrariRixOverride = false;
                // A registry value of exactly "1" forces the DrariRix self-update branch even when
                // the server reports no new build; any other value leaves the override off.
                string strDrariRixOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\DrariRixOverride");
                LogWrite.addEntry("App(): strDrariRixOverride = " + strDrariRixOverride);
                if (strDrariRixOverride == "1")
                {
                    boolDrariRixOverride = true;
                }
                LogWrite.addEntry("App.OnStartup(): boolDrariRixOverride = " + boolDrariRixOverride.ToString());

                // Update DrariRix.exe if it exists.
                if ((boolDrariRixCheck == true) || (boolDrariRixOverride == true))
                {
                    LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected.");

                    // The pending-updates message is sent before the opt-in test and before the
                    // download, so it goes out even on a silent run that exits, or when the
                    // download later fails.
                    cf.SendPendingUpdatesMessage();

                    LogWrite.addEntry("App(): New DrariRix section: intReturnCode = " + intReturnCode.ToString());
                    // The download path runs unless the start is silent (/s) without update
                    // opt-in; that combination instead marks an update as pending in the status
                    // file and exits.
                    if ((GlobalDataClass.OptionS == false) || (GlobalDataClass.InstallOptIn == true))
                    {
                        if (cf.checkInternet() == false)
                        {
                            LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                            return "NoInternet";
                        }

                        // Check if HPSFfix.exe has already been downloaded in the general pass
                        int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = 0;
                        // HPSFfixAlreadyDownloaded lets a later call in the same process, such as
                        // CreateCallThreadSeperation, skip a second download; when it is already
                        // true the code stays 0 and the task is created from the existing file.
                        if (GlobalDataClass.HPSFfixAlreadyDownloaded == false)
                        {
                            intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", GlobalDataClass.ServerLocation);
                            LogWrite.addEntry("App() DrariRix section: intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode.ToString());
                            if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
                            {
                                GlobalDataClass.HPSFfixAlreadyDownloaded = true;
                            }
                        }

                        intReturnCode += intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
                        LogWrite.addEntry("App() DrariRix section: intReturnCode = " + intReturnCode.ToString());

                        // The task is created only when the download returned 0 or was skipped; on
                        // a non-zero code the run goes on to the HPSFdetect check without starting
                        // HPSFfix.
                        if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
                        {
                            LogWrite.addEntry("App() DrariRix section: Creating HPSFfix.exe task to launch.");
                            string strHPSFfixExecutable = strDrariRixPath + "HPSFfix.exe";
                            // /hpsffix always comes first; each optional flag is appended with a
                            // leading space in the fixed order /s, /a, /m, then /p with the launch
                            // point, then /promptaccept.
                            string strTaskArgs = "/hpsffix";
                            if (GlobalDataClass.OptionS == true)
                            {
                                strTaskArgs = strTaskArgs + " /s";
                            }
                            if (GlobalDataClass.OptionA == true)
                            {
                                strTaskArgs = strTaskArgs + " /a";
                            }
                            if (GlobalDataClass.OptionM == true)
                            {
                                strTaskArgs = strTaskArgs + " /m";
                            }
                            // Example: with /s, launch point 1, no /a, /m or /promptaccept, and
                            // all three version flags false, the finished string is "/hpsffix /s
                            // /p 1 /hpsfversion False False False"; bool.ToString gives "True" or
                            // "False", which LoadAppArguments accepts through its lowercase
                            // Contains("true") test.
                            strTaskArgs = strTaskArgs + " /p " + GlobalDataClass.strLaunchPoint;
                            if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == true)
                            {
                                strTaskArgs = strTaskArgs + " /promptaccept";
                            }
                            // The three values passed on are the ones read from a /hpsfversion
                            // argument, not the server flags read above. The launched HPSFfix.exe
                            // gets them back through its own /hpsfversion parsing, in this order:
                            // DrariRix, HPSFdetect, reporting.
                            strTaskArgs = strTaskArgs + " /hpsfversion " + GlobalDataClass.DrariRixCheck.ToString() + " " + GlobalDataClass.HPSFdetectCheck.ToString() + " " + GlobalDataClass.ReportingEnabled.ToString();
                            LogWrite.addEntry("App() DrariRix section: strTaskArgs = " + strTaskArgs);
                            // The last argument passes the inverse of Visibility, so a silent run
                            // (Visibility false) passes true; the call's return code is added to
                            // intReturnCode.
                            intReturnCode += cf.CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strHPSFfixExecutable, strTaskArgs, !GlobalDataClass.Visibility);
                            IISReporting reporter = new IISReporting(); reporter.reportIIS(true, false, "", "", "0", "");
                            LogWrite.addEntry("App() DrariRix section: Sleeping 3 seconds while task is created.");
                            // The waits give three seconds between creating the task and
                            // startTask, and ten seconds after the launch.
                            System.Threading.Thread.Sleep(3000);
                            LogWrite.addEntry("App() DrariRix section: Launching HPSFfix task.");
                            cf.startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");
                            LogWrite.addEntry("App() DrariRix section: Sleeping 10 seconds while task is launched.");
                            // Unlike CreateCallThreadSeperation, this path does not exit after
                            // launching HPSFfix; the run goes on to the HPSFdetect check.
                            System.Threading.Thread.Sleep(10000);
                        }
                    }
                    else
                    {
                        // Silent start without opt-in: WaitWindow is closed, the status file is
                        // created if absent, its /Status/Pending node is set to "1" and the
                        // process exits with code 0, so the new build is recorded but not
                        // downloaded.
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
                        LogWrite.addEntry("App.StartUp(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                        // The file is only created when missing; in both cases
                        // ModifyXMLFileNodeValue then writes "1" to /Status/Pending in
                        // GlobalDataClass.XMLfilePath.
                        if (File.Exists(GlobalDataClass.XMLfilePath) == false)
                        {
                            LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                            cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
                        }
                        LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, @"/Status/Pending", "1");

                        Environment.Exit(0);
                    }
                }

                // Path of the detector that runs after both update checks, whether or not a new
                // HPSFdetect build was downloaded.
                string strHPSFdetectexeSupportPath = strDrariRixPath + "HPSFdetect.exe";

                // Check HPSFdetect Override Key
                bool boolHPSFdetectOverride = false;
                // Same rule as the DrariRix override: only the exact value "1" forces the
                // HPSFdetect download.
                string strHPSFdetectOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\HPSFdetectOverride");
                LogWrite.addEntry("App(): strHPSFdetectOverride = " + strHPSFdetectOverride);
                if (strHPSFdetectOverride == "1")
                {
                    boolHPSFdetectOverride = true;
                }
                LogWrite.addEntry("App(): boolHPSFdetectOverride = " + boolHPSFdetectOverride.ToString());

                // Update HPSFdetect if it exists
                if ((boolHPSFdetectCheck == true) || (boolHPSFdetectOverride == true))
                {
                    LogWrite.addEntry("App(): New HPSFdetect.exe detected.");

                    // As in the DrariRix branch, the pending message goes out before the opt-in
                    // test, so it is also sent on a silent run that then exits.
                    cf.SendPendingUpdatesMessage();

                    if ((GlobalDataClass.OptionS == false) || (GlobalDataClass.InstallOptIn == true))
                    {
                        if (cf.checkInternet() == false)
                        {
                            LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                            return "NoInternet";
                        }
                        // HPSFdetect has no already-downloaded flag, so the cab is fetched each
                        // time this branch is taken; its return code is summed and the launch
                        // below follows either way.
                        int intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFdetectEXE.cab", GlobalDataClass.ServerLocation);
                        LogWrite.addEntry("App() New HPSFdetect.exe section: intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode.ToString());

                        intReturnCode += intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode;
                        LogWrite.addEntry("App() New HPSFdetect.exe section: intReturnCode = " + intReturnCode.ToString());
                    }
                    else
                    {
                        // Same pending-and-exit sequence as in the DrariRix branch, for a silent
                        // start without opt-in.
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
                        LogWrite.addEntry("App.StartUp(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                        if (File.Exists(GlobalDataClass.XMLfilePath) == false)
                        {
                            LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                            cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
                        }
                        LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, @"/Status/Pending", "1");
                        Environment.Exit(0);
                    }

                    LogWrite.addEntry("App() New HPSFdetect.exe section: Leaving code section.");
                }
                LogWrite.addEntry("App(): DrariRix.exe and HPSFdetect.exe are now up to date.");

                LogWrite.addEntry("App(): Calling CheckValidityAndCleanXMLStatusFile() to check and clean out status file if needed.");
                // Runs before HPSFdetect.exe, so the status file is checked and cleaned before
                // this run's results decide its Pending value.
                cf.CheckValidityAndCleanXMLStatusFile();

                LogWrite.addEntry("App(): Launching HPSFdetect.exe.");
                // launchEXE gets an empty argument string and its return code joins intReturnCode;
                // the results are read from HPSFdetect.xml in the same folder right after.
                intReturnCode += cf.launchEXE(strHPSFdetectexeSupportPath, "");

                //Read results
                LogWrite.addEntry("App(): Read HPSFdetect.exe results.");
                string strHPSFdetectFilePath = strDrariRixPath + "HPSFdetect.xml";
                // Each detected item becomes one string in strArrayGARRIRADetectObjectList; the
                // length test below treats an empty array as nothing to install.
                GlobalDataClass.strArrayGARRIRADetectObjectList = cf.BuildDetectionStringArray(strHPSFdetectFilePath);

                // Handle Silence for Debug Notification
                System.Windows.Application.Current.Properties["Silent"] = (GlobalDataClass.Visibility == false);
                System.Windows.Application.Current.Properties["HPSFdetectListArray"] = GlobalDataClass.strArrayGARRIRADetectObjectList;
                LogWrite.addEntry("No update detected. Checking for packages.");

                LogWrite.addEntry("App.StartUp() Patch check section: Entering section.");
                if (GlobalDataClass.strArrayGARRIRADetectObjectList.Length > 0 )
                {
                    LogWrite.addEntry("App.StartUp() Updates or patches detected: Entering section.");
                    cf.SendPendingUpdatesMessage();

                    // With /m the user must confirm first, unless /promptaccept shows they already
                    // did; WaitWindow is closed and the caller gets "UserUpdatePromptNeeded".
                    if ((GlobalDataClass.OptionM == true) && (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == false))
                    {
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: WaitWindow.exe closed.");
                        LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: Prompting user to apply updates.");

                        return "UserUpdatePromptNeeded";
                    }
                    else
                    {
                        // Without /m, or after an earlier acceptance, the install decision moves
                        // to PostPromptForUpdateActions, and its result is returned unchanged.
                        return PostPromptForUpdateActions(GlobalDataClass.ServerLocation);
                    }
                }
                else
                {
                    // Nothing detected: a no-pending message is sent, and the status file is
                    // created if missing or has its Pending node reset to "0", so a "1" left by an
                    // earlier silent run is cleared.
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: Entering section.");
                    cf.SendNoPendingUpdatesMessage();
                    cf.killProcess("WaitWindow.exe", true);
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: WaitWindow closed.");
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                    if (File.Exists(GlobalDataClass.XMLfilePath) == false)
                    {
                        LogWrite.addEntry("App.StartUp(): Updates or patches not detected: Status file not detected: Creating status file.");
                        cf.CreateXMLStatusFile();
                    }
                    else
                    {
                        LogWrite.addEntry("App.StartUp(): Updates or patches not detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"0\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, @"/Status/Pending", "0");
                    }
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: Exiting application.");
                    return "SystemUpToDate";
                }
            }
            else
            {
                LogWrite.addEntry("App.StartUp(): GlobalDataClass.InstallOptIn = " + GlobalDataClass.InstallOptIn.ToString());
                Environment.Exit(0);
            }
            return "SystemUpToDate";
        }

        /// <summary>
        /// Decides what happens once updates are known and any prompt is answered. A silent start
        /// without patch opt-in exits inside ScheduledTaskNoPriorityActions; a first-pass instance
        /// hands off to HPSFfix and exits with code 1; an instance started with /hpsffixflag
        /// returns "InstallPatches" when online and "NoInternetInstall" when offline.
        /// </summary>
        internal string PostPromptForUpdateActions(string strServerLocation)
        {
            // Check silence for continuation
            bool isContinuationAllowed = CheckSilenceAndOptinForPatchInstall();

            // Example: a start with /s and no patch opt-in gives false here and leads to
            // ScheduledTaskNoPriorityActions; a start without /s always gives true.
            if (isContinuationAllowed == true)
            {
                //Start Thread Seperation
                if (GlobalDataClass.GARRIRAFixFlag == false)
                {
                    // CreateCallThreadSeperation exits the process after launching HPSFfix, so
                    // "SystemUpToDate" is returned only when the HPSFfix download failed and
                    // nothing was launched.
                    CreateCallThreadSeperation(strServerLocation);
                    return "SystemUpToDate";
                }
                else
                {
                    // Check internet for user update instance
                    if (cf.checkInternet() == false)
                    {
                        // Only an instance with GARRIRAFixFlag set reaches this check, so losing
                        // the network here yields "NoInternetInstall" rather than "NoInternet".
                        LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                        return "NoInternetInstall";
                    }
                    LogWrite.addEntry("All requirements met.  Proceed to Update/Patch installation");
                    LogWrite.addEntry("App.StartUp(): Navigating to Install page.");
                    return "InstallPatches";
                }
            }
            else
            {
                LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                ScheduledTaskNoPriorityActions();
                return "SystemUpToDate";
            }
        }

        /// <summary>
        /// Schedules HPSFfix to run the install in a separate process. It builds the same arguments
        /// as the self-update branch, plus /NoNewDrariRix, and ends this process with exit code 1
        /// after starting the task; after a failed download it returns without exiting.
        /// </summary>
        internal void CreateCallThreadSeperation(string strServerLocation)
        {
            LogWrite.addEntry("HPSFfix not detected. Scheduling HPSFfix to create thread seperation");
            int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = 0;
            // Skips the download when the self-update branch of PerformDrariRixLoading already
            // fetched HPSFfix in this process.
            if (GlobalDataClass.HPSFfixAlreadyDownloaded == false)
            {
                intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", strServerLocation);
                LogWrite.addEntry("App.StartUp(): intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode.ToString());
                if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
                {
                    GlobalDataClass.HPSFfixAlreadyDownloaded = true;
                }
            }

            intReturnCode += intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
            LogWrite.addEntry("App.StartUp(): intReturnCode = " + intReturnCode.ToString());

            if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
            {
                LogWrite.addEntry("App.StartUp(): Creating HPSFfix.exe task to launch.");
                string strHPSFfixExecutable = strDrariRixPath + "HPSFfix.exe";
                string strTaskArgs = "/hpsffix";
                if (GlobalDataClass.OptionS == true)
                {
                    strTaskArgs = strTaskArgs + " /s";
                }
                if (GlobalDataClass.OptionA == true)
                {
                    strTaskArgs = strTaskArgs + " /a";
                }
                if (GlobalDataClass.OptionM == true)
                {
                    strTaskArgs = strTaskArgs + " /m";
                }
                strTaskArgs = strTaskArgs + " /p " + GlobalDataClass.strLaunchPoint;
                if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == true)
                {
                    strTaskArgs = strTaskArgs + " /promptaccept";
                }
                strTaskArgs = strTaskArgs + " /NoNewDrariRix";
                // /NoNewDrariRix is added only on this path, where HPSFfix is scheduled to separate
                // the install from this process. The self-update path in PerformDrariRixLoading
                // leaves it out.
                strTaskArgs = strTaskArgs + " /hpsfversion " + GlobalDataClass.DrariRixCheck.ToString() + " " + GlobalDataClass.HPSFdetectCheck.ToString() + " " + GlobalDataClass.ReportingEnabled.ToString();
                LogWrite.addEntry("App.StartUp(): strTaskArgs = " + strTaskArgs);
                intReturnCode += cf.CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strHPSFfixExecutable, strTaskArgs, !GlobalDataClass.Visibility);
                // Same three-second and ten-second waits around startTask as in the self-update
                // branch.
                LogWrite.addEntry("App.StartUp(): Sleeping 3 seconds while task is created.");
                System.Threading.Thread.Sleep(3000);
                LogWrite.addEntry("App.StartUp(): Launching HPSFfix task.");
                cf.startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");
                LogWrite.addEntry("App.StartUp(): Sleeping 10 seconds while task is launched.");
                System.Threading.Thread.Sleep(10000);
                // Exit code 1 here, while the other early exits in this class use 0.
                Environment.Exit(1);
            }
        }

        /// <summary>
        /// Closes WaitWindow in every case, then allows the install unless the start is silent (/s)
        /// and patch installation was not opted into. OptionS false gives true; OptionS true with
        /// InstallPatchOptIn true gives true; OptionS true with InstallPatchOptIn false gives
        /// false. /a and /m set InstallPatchOptIn to true, so they allow the install even with /s.
        /// </summary>
        internal bool CheckSilenceAndOptinForPatchInstall()
        {
            // Close WaitWindow
            cf.killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.StartUp(): WaitWindow.exe closed.");

            //Silence Check
            if ((GlobalDataClass.OptionS == false) || (GlobalDataClass.InstallPatchOptIn == true))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Records pending updates for a later run and ends the process with code 0: the status
        /// file is created if absent, then its /Status/Pending node is set to "1".
        /// </summary>
        internal void ScheduledTaskNoPriorityActions()
        {
            // Close WaitWindow
            cf.killProcess("WaitWindow.exe", true);

            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);

            if (File.Exists(GlobalDataClass.XMLfilePath) == false)
            {
                LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
            }

            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
            cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, @"/Status/Pending", "1");

            Environment.Exit(0);
        }

        /// <summary>
        /// Asks the Windows Network List Manager COM object whether there is Internet connectivity;
        /// any exception, such as a COM failure, is logged and reported as not connected.
        /// </summary>
        private bool checkInternet()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Entering method.");
                bool isNetConnected = false;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected initialized to false.");


                NetworkListManager Manager = new NetworkListManager();
                isNetConnected = Manager.IsConnectedToInternet;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected = " + isNetConnected.ToString());

                return isNetConnected;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Catch statement: ex = " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The five task names are fixed, and SFSettings.deleteTask is called for each one in turn.
        /// </summary>
        private void deleteDrariRixScheduledTasks()
        {
            LogWrite.addEntry("App(): Delete Task Scheduler tasks.");
            SFSettings.deleteTask("HPSFfix");
            SFSettings.deleteTask("HPSFpostpone");
            SFSettings.deleteTask("HPSFretry");
            SFSettings.deleteTask("DrariRix");
            SFSettings.deleteTask("DrariRixRedux");
        }

        /// <summary>
        /// Order matters: /a and /m are applied first, and each turns on visibility, update opt-in
        /// and patch opt-in; /s is applied last and turns visibility off. Example: "/a /s" ends
        /// with Visibility false but InstallOptIn and InstallPatchOptIn true, so a silent run still
        /// updates.
        /// </summary>
        private void setArgumentOverrides()
        {
            // Check for Option A overring Visibility and Update Installation optin.
            LogWrite.addEntry("App(): Checking for parameter A overrides.");
            if (GlobalDataClass.OptionA == true)
            {
                LogWrite.addEntry("App(): Option A detected.");
                GlobalDataClass.Visibility = true;
                GlobalDataClass.InstallOptIn = true;
                GlobalDataClass.InstallPatchOptIn = true;
                LogWrite.addEntry("App(): Option A detected: GlobalDataClass.Visibility = true");
                LogWrite.addEntry("App(): Option A detected: GlobalDataClass.InstallOptIn = true");
                LogWrite.addEntry("App(): Option A detected: GlobalDataClass.InstallPatchOptIn = true");
            }

            // Check for Option M overring Visibility and Update Installation optin.
            LogWrite.addEntry("App(): Checking for parameter M overrides.");
            if (GlobalDataClass.OptionM == true)
            {
                LogWrite.addEntry("App(): Option M detected.");
                GlobalDataClass.Visibility = true;
                GlobalDataClass.InstallOptIn = true;
                GlobalDataClass.InstallPatchOptIn = true;
                LogWrite.addEntry("App(): Option M detected: GlobalDataClass.Visibility = true");
                LogWrite.addEntry("App(): Option M detected: GlobalDataClass.InstallOptIn = true");
                LogWrite.addEntry("App(): Option A detected: GlobalDataClass.InstallPatchOptIn = true");
            }
            // Check for Option S overring Visibility optin.
            LogWrite.addEntry("App(): Checking for parameter S overrides.");
            if (GlobalDataClass.OptionS == true)
            {
                LogWrite.addEntry("App(): Option S detected.");
                GlobalDataClass.Visibility = false;
                LogWrite.addEntry("App(): Option S detected: boolVisibility = false");

                //Check for DORDALIO imminent scan task
                string arguments = "/s /p 1";
                // The fixed arguments "/s /p 1" are passed to CheckDORDALIOScanTaskImminent for
                // the silent case.
                cf.CheckDORDALIOScanTaskImminent(arguments);

                // Check if DORDALIO is running already for silent input
                if (csSettings.isTaskRunning("GARRIRA"))
                {
                    // A silent start yields to a GARRIRA task that is already running: WaitWindow
                    // is closed and the process exits with code 0.
                    LogWrite.addEntry("App(): Option S detected: GARRIRA.exe already running");

                    cf.killProcess("WaitWindow.exe", true);
                    LogWrite.addEntry("App.StartUp(): Option S detected: GARRIRA.exe already running: WaitWindow.exe closed.");
                    Environment.Exit(0);
                }
            }
        }

        /// <summary>
        /// Reads the three stored opt-in values into GlobalDataClass, overwriting what was there
        /// before; setArgumentOverrides may replace them afterwards.
        /// </summary>
        private void checkOptinInstallVisibleStatus()
        {
            LogWrite.addEntry("App(): Checking for Update Install status.");
            // InstallPatchOptIn is used by CheckSilenceAndOptinForPatchInstall. InstallOptIn gates
            // the whole update path in PerformDrariRixLoading.
            GlobalDataClass.InstallPatchOptIn = cf.getInstallPatchStatus();
            LogWrite.addEntry("App(): GlobalDataClass.InstallOptIn = " + GlobalDataClass.InstallOptIn.ToString());

            // Update DrariRix.exe logic check
            LogWrite.addEntry("App(): Checking for Update Install status.");
            GlobalDataClass.InstallOptIn = cf.getUpdateInstallStatus();
            LogWrite.addEntry("App(): GlobalDataClass.InstallOptIn = " + GlobalDataClass.InstallOptIn.ToString());

            //Check Visibility optin
            LogWrite.addEntry("App(): Checking for Visibility Optin status.");
            GlobalDataClass.Visibility = cf.getVisibilityStatus();
            LogWrite.addEntry("App(): GlobalDataClass.Visibility = " + GlobalDataClass.Visibility.ToString());
        }

        /// <summary>
        /// Scans every command-line argument, including the program path that GetCommandLineArgs
        /// puts first, and sets GlobalDataClass flags. Matching is an exact comparison after
        /// ToLower, so "/S" counts but "/s1" does not; apart from the three /hpsfversion values,
        /// flags are only ever set to true here.
        /// </summary>
        private void LoadAppArguments()
        {
            // Check for command line arguments.
            LogWrite.addEntry("App(): Getting Command Line Args.");
            string[] args = System.Environment.GetCommandLineArgs();

            if (args.Length > 0)
            {
                LogWrite.addEntry("App(): Arguments detected.");
                for (int i = 0; i < args.Length; i++)
                {
                    LogWrite.addEntry("App(): Argument " + (i + 1).ToString() + " : " + args[i]);
                    if (args[i].ToLower() == "/s")
                    {
                        LogWrite.addEntry("App(): Argument /s detected.");
                        GlobalDataClass.OptionS = true;

                    }
                    if (args[i].ToLower() == "/p")
                    {
                        LogWrite.addEntry("App(): Argument /p detected determining launch point.");
                        // Takes the next argument as the launch point; that value is visited again
                        // on the next pass, where it only has an effect if it equals one of the
                        // flags.
                        GlobalDataClass.strLaunchPoint = args[i + 1];
                        LogWrite.addEntry("App(): Launch point = " + GlobalDataClass.strLaunchPoint);
                    }

                    if (args[i].ToLower() == "/a")
                    {
                        LogWrite.addEntry("App(): Argument /a detected.");
                        GlobalDataClass.OptionA = true;
                    }

                    if (args[i].ToLower() == "/m")
                    {
                        LogWrite.addEntry("App(): Argument /m.");
                        GlobalDataClass.OptionM = true;
                    }

                    if (args[i].ToLower() == "/promptaccept")
                    {
                        LogWrite.addEntry("App(): Argument /promptaccept.");
                        GlobalDataClass.UserAlreadyAcceptedUpdatePrompt = true;
                        LogWrite.addEntry("App(): boolUserAlreadyAcceptedUpdatePrompt = true");
                    }

                    // Boolean values for if DrariRix and HPSFdetect DrariRix Communicator items were updated.
                    if (args[i].ToLower() == "/hpsfversion")
                    {
                        LogWrite.addEntry("App(): Argument /hpsfversion detected determining values");
                        // Needs three values after the flag: with args = [program, "/hpsfversion",
                        // "True", "False", "True"] and i = 1, Length 5 >= 5 holds and the flags
                        // become true, false, true. With fewer values the three flags keep their
                        // previous values and UpdaterVersionInfoFromAguments is not set, though
                        // all four are still logged.
                        if (args.Length >= ((i + 4)))
                        {
                            // Contains("true") after ToLower accepts "True" as written into the
                            // HPSFfix task arguments; any value without that text gives false.
                            if (args[i + 1].ToLower().Contains("true")){ GlobalDataClass.DrariRixCheck = true; }
                            else{ GlobalDataClass.DrariRixCheck = false; }

                            if (args[i + 2].ToLower().Contains("true")){ GlobalDataClass.HPSFdetectCheck = true; }
                            else{ GlobalDataClass.HPSFdetectCheck = false; }

                            if (args[i + 3].ToLower().Contains("true")){ GlobalDataClass.ReportingEnabled = true; }
                            else{ GlobalDataClass.ReportingEnabled = false; }

                            //Override GlobalDataClass.UpdaterVersionInfoFromAguments
                            GlobalDataClass.UpdaterVersionInfoFromAguments = true;
                        }
                        LogWrite.addEntry("App(): GlobalDataClass.DrariRixCheck = " + GlobalDataClass.DrariRixCheck.ToString());
                        LogWrite.addEntry("App(): GlobalDataClass.HPSFdetectCheck = " + GlobalDataClass.HPSFdetectCheck.ToString());
                        LogWrite.addEntry("App(): GlobalDataClass.ReportingEnabled = " + GlobalDataClass.ReportingEnabled.ToString());
                        LogWrite.addEntry("App(): GlobalDataClass.UpdaterVersionInfoFromAguments = " + GlobalDataClass.UpdaterVersionInfoFromAguments.ToString());
                    }

                    bool boolGARRIRAFixFlagOverride = false;
                    // The registry override is read on every pass of the loop; a value of "1" sets
                    // GARRIRAFixFlag on the first pass, whatever the arguments are.
                    string strGARRIRAFixFlagOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\GARRIRAFixFlagOverride");
                    if (strGARRIRAFixFlagOverride == "1")
                    {
                        boolGARRIRAFixFlagOverride = true;
                    }

                    if ((args[i].ToLower() == "/hpsffixflag") || (boolGARRIRAFixFlagOverride == true))
                    {
                        LogWrite.addEntry("App(): Argument /hpsffixflag.");
                        GlobalDataClass.GARRIRAFixFlag = true;
                        LogWrite.addEntry("App(): boolGARRIRAFixFlag = true");
                    }
                }
            }
        }

        /// <summary>
        /// Looks only for /hpsffixflag and sets GARRIRAFixFlag. It writes no log entries and
        /// swallows any exception; PerformDrariRixLoading calls it before SetLogging.
        /// </summary>
        private void CheckHPSFfixArgument()
        {
            try
            {
                string[] args = System.Environment.GetCommandLineArgs();

                if (args.Length > 0)
                {
                    for (int i = 0; i < args.Length; i++)
                    {
                        // Check for DrariRix.exe instance flag
                        if (args[i].ToLower() == "/hpsffixflag")
                        {
                            GlobalDataClass.GARRIRAFixFlag = true;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// cf.DetectDebug returns a string; only a case-insensitive "true" turns debug on, and
        /// nothing here turns it off again.
        /// </summary>
        private void DebugDetect()
        {
            // Check for Debug Flag/Checks.
            if (cf.DetectDebug().ToLower() == "true")
            {
                boolDebug = true;
                LogWrite.addEntry("App(): Debug Registry detected.  boolDebug = 'true'");
            }
        }

        /// <summary>
        /// /setup Logging
        /// </summary>
        private void SetLogging()
        {
            // deleteLogFile is called before any entry of this run is written; dt is then reset
            // and the Logs folder is created if missing, and CreateDirectory also creates any
            // missing parent folders.
            LogWrite.deleteLogFile();


            dt = DateTime.Now;

            // Initialize/clear the logging files.
            if (System.IO.Directory.Exists(strInstallLogFilePath) == false)
            {
                System.IO.Directory.CreateDirectory(strInstallLogFilePath);
            }
        }

        /// <summary>
        /// If SingleInstance reports another copy running, "DrariRixAlreadyRunning" is stored under
        /// "IssueResult" in the application properties and the process exits with code 0 before any
        /// other work.
        /// </summary>
        private void UpdaterInstanceCheck()
        {
            // Check for DrariRix.exe instance prior to processing
            if (IXVEVO.SupportFramework.UI.Utilities.SingleInstance.isTaskRunning() == true)
            {
                System.Windows.Application.Current.Properties["IssueResult"] = "DrariRixAlreadyRunning";

                Environment.Exit(0);
            }
        }

        private void DORDALIOIdleCheck()
        {
            // Check DORDALIO Idle status first.
            if (cf.IsDORDALIOIdle() == false)
            {
                LogWrite.addEntry("App(): DORDALIO Not Idle");
                cf.killProcess("WaitWindow.exe", true);
                Environment.Exit(0);
            }
        }

        /// <summary>  
        /// Checks GARRIRA6 HC_Persistance.xml file if it exists for Activity attributes.  
        /// This file causes GARRIRA7 to crash.
        /// If the attribute doesn't exist the file is deleted.
        /// It will be created automatically.
        /// </summary>  
        private void CheckPersistanceFile()
        {
            // Deletes the file if any direct child of the root lacks an Activity attribute; one
            // missing attribute is enough. A root with no children leaves the file in place, and
            // any load or read error is swallowed, which also leaves it.
            try
            {
                // Boolean to flag file for deletion.
                bool boolDeleteFile = false;

                // Determine if file exists 
                if (File.Exists(CommonLogPath + @"HC_Persistance.xml") == true)
                {
                    // Load XML file.
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.Load(CommonLogPath + @"HC_Persistance.xml");

                    // Determine number of Section nodes
                    int intSections = xmlDoc.DocumentElement.ChildNodes.Count;

                    for (int i = 0; i < intSections; i++)
                    {
                        //Check for Activity attribute, flag for deletion if it doesn't exist
                        if (xmlDoc.DocumentElement.ChildNodes[i].Attributes["Activity"] == null )
                        {
                            boolDeleteFile = true;
                        }
                    }

                    // Delete file if flagged for deletion
                    if (boolDeleteFile == true)
                    {
                        File.Delete(CommonLogPath + @"HC_Persistance.xml");
                    }
                }
            }
            catch
            { 
            }
        }

        /// <summary>  
        /// Checks GARRIRA6 HC_Softpaqs.xml file if it exists for Size child node.  
        /// This file causes GARRIRA7 to crash.
        /// If the node doesn't exist the file is deleted.
        /// It will be created automatically.
        /// </summary>  
        private void CheckSoftPaqFile()
        {
            // Same pattern as CheckPersistanceFile, but the test is for a child element named SIZE
            // under each direct child of the root. XPath names are case-sensitive, so a child
            // called Size does not count and flags the file for deletion.
            try
            {
                // Boolean to flag file for deletion.
                bool boolDeleteFile = false;

                // Determine if file exists 
                if (File.Exists(CommonLogPath + @"HC_Softpaqs.xml") == true)
                {
                    // Load XML file.
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.Load(CommonLogPath + @"HC_Softpaqs.xml");

                    // Determine number of Section nodes
                    int intSoftPaqs = xmlDoc.DocumentElement.ChildNodes.Count;

                    for (int i = 0; i < intSoftPaqs; i++)
                    {
                        //Check for SIZE node, flag for deletion if it doesn't exist
                        if (xmlDoc.DocumentElement.ChildNodes[i].SelectSingleNode("SIZE") == null)
                        {
                            boolDeleteFile = true;
                        }
                    }

                    // Delete file if flagged for deletion
                    if (boolDeleteFile == true)
                    {
                        File.Delete(CommonLogPath + @"HC_Softpaqs.xml");
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Built from CommonApplicationData on each access and ends with a backslash, so the XML
        /// file names are appended directly.
        /// </summary>
        private string CommonLogPath
        {
            get
            {
                // This resolves to the common application data folder (the %programdata% path used
                // by strDrariRixPath). It sits one level above the Resources\Updater7 directory.
                return Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + @"\MellaDor\IXVEVO Support Framework\";
            }
        }
    }
}
