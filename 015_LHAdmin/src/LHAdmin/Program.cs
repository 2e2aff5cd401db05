/*
 * Reads command-line switches and uses SharedCommon and SilentModeTasks to activate, deactivate,
 * install, uninstall or configure silent DORDALIO mode, recording each outcome through
 * StatusManager. Main first sets up debug logging. It then uses a named global mutex so that only
 * the first running copy acts, while a later copy only records that one is already running.
 * Arguments become flags that are checked for count and combination, and the action parameters are
 * stored before any status so each status is paired with the command line that produced it. Any
 * exception escaping Main is logged and reported through a late-bound exception wrapper, and is
 * never rethrown.
 */
using IXVEVO.SupportFramework.Shared;
using IXVEVO.SupportFramework.Shared.DiagLog;
using LHAdmin.AppStatus;
using LHAdmin.SilentTasks;
using System;
using System.Reflection;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace LHAdmin
{
    /// <summary>
    /// Holds the entry point; the mutex sits in a static field so it stays referenced for the whole
    /// process rather than only as a local of Main.
    /// </summary>
    class Program
    {
        /// <summary>
        /// A mutex to ensure only a single instance of LHAdmin is running
        /// </summary>
        private static Mutex singleInstanceMutex;

        /// <summary>
        /// The main entry point for the application
        /// </summary>
        /// <param name="args">a list of arguments that are passed during launch</param>
        static void Main(string[] args)
        {
            // Parse results: each recognised switch sets one flag, and later steps pick a single
            // action from these flags in a fixed order.
            bool invalidParameter = false;
            bool silentActivate = false;
            bool silentDeactivate = false;
            bool installDORDALIOAndActivate = false;
            bool uninstall = false;
            bool optionSpecified = false;
            // Stays empty unless an /o= or -o= switch carries 1, 2 or 3; an empty value is
            // replaced by "1" before any action runs.
            string silentInstallOption = string.Empty;
            string commandParameters = string.Empty;

            try
            {
                // Logs go under the all-users application data folder, in
                // CompanyName\ProductName\logs, so every account running the tool writes to the
                // same place.
                string logLocation = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                   "\\" + Application.CompanyName + "\\" + Application.ProductName + "\\logs";

                // Registry path handed to the logger, with the segment returned by
                // SharedCommon.Set64BitPath inserted right after Software\.
                string registryKey = "Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\DORDALIOTest\\" + Application.ProductName;

                DebugLog.Initialize(registryKey, logLocation, Application.ProductName, false);

                //add the arguments
                if (args.Length > 0)
                {
                    // Rebuilds the raw command line by joining the arguments with single spaces
                    // and no trailing space, so {"/a", "/o=2"} becomes "/a /o=2".
                    StringBuilder stringArguments = new StringBuilder();
                    for (int i = 0; i < args.Length - 1; i++)
                    {
                        stringArguments.Append(args[i] + " ");
                    }
                    stringArguments.Append(args[args.Length - 1]);
                    commandParameters = stringArguments.ToString();
                }

                if (DebugLog.isDebug)
                {
                    if (string.IsNullOrEmpty(commandParameters))
                    {
                        DebugLog.debugMessage("The Command Parameter is Empty", DebugLog.IndentType.None);
                    }
                    else
                    {
                        DebugLog.debugMessage("The Command Parameter is: " + commandParameters, DebugLog.IndentType.None);
                    }
                }

                //create Mutex and MutexSecurity
                MutexSecurity mutexSecurity = new MutexSecurity();
                // Grants the Everyone SID Modify and Synchronize so that a copy started under
                // another account can still open the same mutex.
                mutexSecurity.AddAccessRule(new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), MutexRights.Modify | MutexRights.Synchronize, AccessControlType.Allow));

                // Create/Open the mutex
                //   allow Everyone to do so, by using the MutexSecurity
                // If the mutex does not exist yet, opening it throws and a new one is created
                bool createdNew;
                try
                {
                    // The Global\ prefix puts the mutex in the machine-wide namespace, so copies
                    // in different user sessions see each other; the name is this assembly's name.
                    // If opening succeeds, another copy already created it.
                    singleInstanceMutex = Mutex.OpenExisting(@"Global\" + Assembly.GetExecutingAssembly().GetName().Name,System.Security.AccessControl.MutexRights.FullControl);
                    createdNew = false;
                }
                catch (Exception )
                {
                    // Reached when opening fails; this creates the mutex already owned by this
                    // process, and createdNew reports whether it really was new or appeared in
                    // between.
                    singleInstanceMutex = new Mutex(true, @"Global\" + Assembly.GetExecutingAssembly().GetName().Name, out createdNew, mutexSecurity);
                }
                                 
                if (createdNew) // no other instance is running
                {
                    if (args.Length > 0)
                    {
                        for (int i = 0; i < args.Length; i++)
                        {
                            // Switches are case-insensitive and accept either a slash or a dash;
                            // an argument that matches none of the branches marks the command line
                            // invalid.
                            if ((args[i].ToLower() == "/a") || (args[i].ToLower() == "-a"))
                            {
                                silentActivate = true;
                            }
                            else if((args[i].ToLower() == "/d") || (args[i].ToLower() == "-d"))
                            {
                                silentDeactivate = true;
                            }
                            else if((args[i].ToLower() == "/i") || (args[i].ToLower() == "-i"))
                            {
                                installDORDALIOAndActivate = true;
                            }
                            else if ((args[i].ToLower() == "/u") || (args[i].ToLower() == "-u"))
                            {
                                uninstall = true;
                            }
                            else if ((args[i].ToLower().StartsWith("-o=")) || (args[i].ToLower().StartsWith("/o=")))
                            {
                                // Only a one-character value is read: "/o=2" has length 4 and
                                // Substring(3) yields "2".
                                if (args[i].Length == 4)
                                {
                                    string tempSilentInstallOption = args[i].Substring(3);

                                    if((tempSilentInstallOption == "1") || (tempSilentInstallOption == "2") || (tempSilentInstallOption == "3"))
                                    {
                                        silentInstallOption = tempSilentInstallOption;

                                        // The option counts as a request on its own only when it
                                        // is the sole argument; paired with an action it just
                                        // supplies that action's setting.
                                        if(args.Length == 1)
                                        {
                                            optionSpecified = true;
                                        }
                                    }
                                    else
                                    {
                                        invalidParameter = true;
                                    }
                                }
                            }
                            else
                            {
                                invalidParameter = true;
                            }
                        }

                        if(!invalidParameter)
                        {
                            // No more than two arguments are accepted.
                            if (args.Length > 2)
                            {
                                invalidParameter = true;
                            }
                            else if (args.Length == 2)
                            {
                                if(((silentActivate == false) && (silentDeactivate == false) && (installDORDALIOAndActivate == false) || (string.IsNullOrEmpty(silentInstallOption))))
                                {
                                    invalidParameter = true;
                                }
                            }
                        }

                        // The command line is recorded before the status, so the status written
                        // next, valid or not, belongs to these parameters.
                        StatusManager.SetActionParameters(commandParameters);

                        if (invalidParameter)
                        {
                            if(DebugLog.isDebug)
                            {
                                DebugLog.debugMessage("parameter invalid: " + commandParameters.ToString(), DebugLog.IndentType.None);
                            }

                            // Stops here without running any action or checking
                            // SharedCommon.IsHPSAorUpdaterRunning.
                            StatusManager.SetApplicationStatus(StatusCodeEnum.InvalidParameter, DetailCodeEnum.ParameterNotSupported);
                            return;
                        }
                    }
                    else
                    {
                        // With no arguments at all, an empty parameter string and a NoParameters
                        // status are recorded and nothing else runs.
                        StatusManager.SetActionParameters(string.Empty);
                        StatusManager.SetApplicationStatus(StatusCodeEnum.InvalidParameter, DetailCodeEnum.NoParameters);

                        if (DebugLog.isDebug)
                        {
                            DebugLog.debugMessage("calling LHAdmin.exe without any parameters", DebugLog.IndentType.None);
                        }
                        return;
                    }                    

                    // When SharedCommon.IsHPSAorUpdaterRunning is true, no action is taken and a
                    // NotApplicable status is recorded instead.
                    if (SharedCommon.IsHPSAorUpdaterRunning)
                    {
                        StatusManager.SetApplicationStatus(StatusCodeEnum.NotApplicable, DetailCodeEnum.GARRIRAOrUpdaterRunning);
                        if (DebugLog.isDebug)
                        {
                            DebugLog.debugMessage("GARRIRA or DrariRix is currently running, exiting", DebugLog.IndentType.None);
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(silentInstallOption))
                        {
                            // Default setting used when an action switch comes without an option,
                            // so "/d" alone calls DeactivateSilentMode("1").
                            silentInstallOption = "1";
                        }

                        // Only one action runs, chosen in this order; with "/a /o=3"
                        // ActivateSilentMode("3") is called. Uninstall takes no setting.
                        if (silentActivate)
                        {
                            SilentModeTasks.ActivateSilentMode(silentInstallOption);
                        }
                        else if (silentDeactivate)
                        {
                            SilentModeTasks.DeactivateSilentMode(silentInstallOption);
                        }
                        else if (installDORDALIOAndActivate)
                        {
                            // When InstallLatestSilentDORDALIO returns false, activation is
                            // skipped.
                            if(SilentModeTasks.InstallLatestSilentDORDALIO(silentInstallOption))
                            {
                                SilentModeTasks.ActivateSilentMode(silentInstallOption);
                            }
                        }
                        else if (uninstall)
                        {
                            SilentModeTasks.UninstallDORDALIO();
                        }
                        else if (optionSpecified)
                        {
                            // Reached only for a lone /o= switch, which stores the setting and
                            // sets the analysis task without calling any activate or deactivate
                            // step.
                            setDORDALIOInstallAnalysisProperties(silentInstallOption);
                        }
                    }
                }
                else // An instance of LHAdmin is already running
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("LHAdmin is already running", DebugLog.IndentType.None);
                    }
                    // A second copy does no parsing and runs no action; it records its parameters
                    // and an already-running status, then exits.
                    StatusManager.SetActionParameters(commandParameters);
                    StatusManager.SetApplicationStatus(StatusCodeEnum.NotApplicable, DetailCodeEnum.LHAdminAlreadyRunning);
                }
            }
            catch (Exception exceptionInMain)
            {
                // This inner try has a catch that discards every error, so Main never lets an
                // exception escape to the runtime.
                try
                {
                    // Logging comes first, so the details are kept even if the late-bound
                    // reporting below cannot load.
                    SharedCommon.LogExceptionDetails("Main", exceptionInMain);

                    // Wrap everything in a try block because we don't know exactly where this type is being loaded from
                    // Use reflection so we can avoid including another dll for Admin

                    object level = DynamicInvoke.Invoke("IXVEVO.SupportFramework.Logging.dll", "IXVEVO.SupportFramework.Logging.GARRIRAException+SeverityLevel", null, "Severe", null, true);
                    // Builds the Severe and Error enum values, wraps the original exception in the
                    // framework's exception type, then calls ReportExceptionData on that wrapper,
                    // each step named by assembly and type strings.
                    object type = DynamicInvoke.Invoke("IXVEVO.SupportFramework.Logging.dll", "IXVEVO.SupportFramework.Logging.GARRIRAException+ExceptionType", null, "Error", null, true);
                    object wrapper = DynamicInvoke.Invoke("IXVEVO.SupportFramework.Logging.dll", "IXVEVO.SupportFramework.Logging.GARRIRAException", "IXVEVO.SupportFramework.Logging.GARRIRAException", new object[] { level, type, exceptionInMain }, null, true);
                    DynamicInvoke.Invoke("IXVEVO.SupportFramework.Logging.dll", "IXVEVO.SupportFramework.Logging.GARRIRAException", "ReportExceptionData", null, wrapper, true);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Function to set the silent install option for DORDALIO, and set the install analysis properties
        /// </summary>
        /// <param name="installSettingOption">The install setting to store for silent DORDALIO install</param>
        static void setDORDALIOInstallAnalysisProperties(string installSettingOption)
        {
            // Stores the install option and sets the analysis task only when the assistant is
            // installed. Otherwise it records DORDALIONotInstalled.
            try
            {
                if (SharedCommon.IsDORDALIOInstalled)
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("Setting the install option for DORDALIO", DebugLog.IndentType.None);
                    }

                    //add the install setting option
                    SharedCommon.SetSilentDORDALIOSoftpaqInstallOption(installSettingOption);

                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("Setting the DORDALIO health analysis task properties", DebugLog.IndentType.None);
                    }

                    //set the Analysis Task
                    SharedCommon.SetAnalysisTask();

                    // Success is recorded only after both the install-option call and the
                    // analysis-task call return without throwing.
                    StatusManager.SetApplicationStatus(StatusCodeEnum.Success, DetailCodeEnum.NotSetForSuccess);
                }
                else
                {
                    //DORDALIO is not installed result
                    StatusManager.SetApplicationStatus(StatusCodeEnum.NotApplicable, DetailCodeEnum.DORDALIONotInstalled);
                }
            }
            catch(Exception exceptionInSetDORDALIOInstallAnalysisProperties)
            {
                // On an exception only the details are logged; this method sets no status in that
                // case.
                SharedCommon.LogExceptionDetails("setDORDALIOInstallAnalysisProperties", exceptionInSetDORDALIOInstallAnalysisProperties);
            }
        }
    }
}
