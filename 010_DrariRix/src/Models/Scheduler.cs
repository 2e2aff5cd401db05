namespace DrariRix.Models
{
    using System;
    using Microsoft.Win32;
    using System.IO;
    using System.Management;
    using System.Threading;
    using System.Windows.Shapes;
    using System.Windows.Documents;
    using System.Globalization;
    using TaskScheduler;
    using System.IO.Compression;
using System.Windows.Controls;
    using System.Security.Principal;

    /// <summary>
    /// Scheduler Class
    /// Handles Windows Task Sheduler tasks.
    /// </summary>
    internal class Scheduler
    {
        #region Variable Initializations

            /// <summary>
            /// One COM TaskScheduler instance serves every call. Each method connects lazily before
            /// first use, except createTask, which always reconnects.
            /// </summary>
            private TaskScheduler.TaskSchedulerClass tasks = new TaskScheduler.TaskSchedulerClass();
            private csSettings CSettings = new csSettings();
            private string strDrariRixPath = System.Environment.ExpandEnvironmentVariables("%programdata%") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\";
            private static string programdatadir = System.Environment.ExpandEnvironmentVariables("%programdata%");
            private LogWriter LogWrite = new LogWriter();
            private static Boolean boolSilent = false;

        #endregion Variable Initializations

        /// <summary>
        /// getLastRunDate
        /// Gets the Last Run Date of the scheduled task and registry stores last TuneUp date time.
        /// </summary>
        /// <param name="strName"></param>
        /// <returns></returns>
        internal DateTime getLastRunDate(string strName)
        {
            // MaxValue marks "not found" for both sources. The comparisons below test the year
            // against MaxValue for that reason.
            DateTime schedLastRun = DateTime.MaxValue;
            DateTime regLastRun = DateTime.MaxValue;
            
            try
            {
                //Check for updates on Sched lastruntime
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                    
                // All lookups except GetNextRunDate use the "IXVEVO Assistant" folder. A missing
                // folder or task throws, and each method's catch turns that into its default
                // result.
                TaskScheduler.ITaskFolder ttaskFolder = tasks.GetFolder(@"\MellaDor\IXVEVO Assistant");
                if (ttaskFolder != null)
                {
                    try
                    {
                        TaskScheduler.IRegisteredTask regTask = ttaskFolder.GetTask(strName);
                        if (regTask != null)
                        {
                            schedLastRun = regTask.LastRunTime;

                        }
                    }
                    catch 
                    { 
                        /* vars already set to a default value */ 
                    }
                }

                //Check for registry stored date time
                if (Registry.LocalMachine.OpenSubKey(@"Software\" + CSettings.set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up") != null)
                {
                    // LastRun is stored as month+day+year separated by '+'. Only the first four
                    // characters of the third part are read as the year, so any trailing time text
                    // is ignored. Fewer than three parts or non-numeric text throws, and the outer
                    // catch then returns today + 13 years.
                    string regDate = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + CSettings.set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up", false).GetValue("LastRun", "");

                    if (!(String.IsNullOrEmpty(regDate)))
                    {
                        char[] delimiterRun = "+".ToCharArray();
                        string[] readDate = regDate.Split(delimiterRun);
                        string yearOnly = readDate[2].Substring(0, 4);
                        regLastRun = new DateTime(Convert.ToInt32(yearOnly), Convert.ToInt32(readDate[0]), Convert.ToInt32(readDate[1]));
                    }
                }

                // When both sources have a date, the later of the two wins.
                if ((schedLastRun.Year < DateTime.MaxValue.Year) && (regLastRun.Year < DateTime.MaxValue.Year))
                {
                    if (regLastRun > schedLastRun)
                    {
                        return regLastRun;
                    }
                    else
                    {
                        return schedLastRun;
                    }
                }
                else if (regLastRun.Year < DateTime.MaxValue.Year)
                {
                    return regLastRun;
                }
                else if (schedLastRun.Year < DateTime.MaxValue.Year)
                {
                    return schedLastRun;
                }
                else
                {
                    // If neither source has a date, the result is today + 10 years, far in the
                    // future. Errors instead give + 13 years, so callers can tell the two cases
                    // apart.
                    regLastRun = getLocalizedDate().AddYears(10);
                    return regLastRun;
                }

            }
            catch 
            { 
                return getLocalizedDate().AddYears(13); 
            }
        }

        /// <summary>
        /// getNextRunDate
        /// Gets the Next Run Date of the task that is passed to the function.
        /// </summary>
        /// <param name="strName"></param>
        /// <returns></returns>
        internal DateTime getNextRunDate(string strName)
        {
            // The result is today + 10 years when the folder or task is missing or the query
            // fails.
            DateTime nextRun = getLocalizedDate().AddYears(10);

            try
            {
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                
                TaskScheduler.ITaskFolder ttaskFolder = tasks.GetFolder(@"\MellaDor\IXVEVO Assistant");

                if (ttaskFolder != null)
                {
                    TaskScheduler.IRegisteredTask regTask = ttaskFolder.GetTask(strName);

                    if (regTask != null)
                    {
                        nextRun = regTask.NextRunTime;
                    }
                }
                return nextRun;
            }
            catch 
            { 
                return nextRun; 
            }
        }

        /// <summary>
        /// connectSched
        /// Connects to the Task Scheduler service.
        /// </summary>
        private void connectSched()
        {
            tasks.Connect();
        }

        /// <summary>
        /// doesTaskExist
        /// Checks if a task exists in the task schedular.
        /// Takes the task name and task path as input.
        /// Gives output as true or false depending upon the task existence
        /// </summary>
        /// <param name="strTaskFolder"></param>
        /// <param name="strTaskName"></param>
        /// <returns></returns>
        internal Boolean doesTaskExist(string strTaskFolder, string strTaskName)
        {
            try
            {

                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                    
                ITaskFolder taskfolder = tasks.GetFolder(strTaskFolder);

                if (taskfolder != null)
                {
                    IRegisteredTask task = taskfolder.GetTask(strTaskName);

                    if (task != null)
                    {
                            return true;
                    }
                }

                return false;

            }
            catch 
            { 
                return false; 
            }
        }

        /// <summary>
        /// isTaskRunning
        /// Checks if a task is running.
        /// Takes a task name as input and gives a boolean output.
        /// </summary>
        /// <param name="strName"></param>
        /// <returns></returns>
        internal Boolean isTaskRunning(string strName)
        {
            try
            {
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                            
                ITaskFolder tFld = tasks.GetFolder(@"\MellaDor\IXVEVO Assistant");

                if (tFld != null)
                {
                    IRegisteredTask regTask = tFld.GetTask(strName);
                            
                    if (regTask != null)
                    {
                        // A queued task counts as running, so callers will not start a second
                        // instance while one waits.
                        if (regTask.State == _TASK_STATE.TASK_STATE_QUEUED || regTask.State == _TASK_STATE.TASK_STATE_RUNNING)
                        {
                            return true;
                        }
                    }

                }
                return false;

            }
            catch 
            { 
                return false; 
            }
        }

        private void stopTask(string strName)
        {
            try
            {
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                            
                ITaskFolder tFld = tasks.GetFolder(@"\MellaDor\IXVEVO Assistant");

                if (tFld != null)
                {
                    IRegisteredTask regTask = tFld.GetTask(strName);
                            
                    if (regTask != null)
                    {
                        // Only a task in the RUNNING state is stopped. A queued instance is left
                        // alone.
                        if (regTask.State == _TASK_STATE.TASK_STATE_RUNNING)
                        {
                              regTask.Stop(0);
                        }
                    }
                }

            }
            catch 
            { 
               // just ignore any exceptions and return
            }
        }

        /// <summary>
        /// startTask
        /// Starts a task. 
        /// Takes the task name as input.
        /// </summary>
        /// <param name="strName"></param>
        internal void startTask(string strName)
        {
            try
            {
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
                            
                ITaskFolder tFld = tasks.GetFolder(@"\MellaDor\IXVEVO Assistant");

                if (tFld != null)
                {
                    IRegisteredTask regTask = tFld.GetTask(strName);
                            
                    if (regTask != null)
                    {
                        // Run is called only from the READY state, so a disabled, queued or
                        // already running task is not started again. Every failure is silent.
                        if (regTask.State == _TASK_STATE.TASK_STATE_READY)
                        {
                            regTask.Run(null);
                        }
                    }
                }
                    
            }
            catch 
            { 
                // just ignore any exceptions and return
            }

        }

        /// <summary>
        /// GetNextRunDate
        /// Gets the next run date from the task scheduler.
        /// Takes the task name as input.
        /// Gives output as DateTime
        /// </summary>
        /// <param name="strName"></param>
        /// <returns></returns>
        internal DateTime GetNextRunDate(string strName)
        {
            // Unlike getNextRunDate, this looks in the "IXVEVO Support Assistant" folder and returns
            // DateTime.MaxValue when nothing is found.
            DateTime nextRun = DateTime.MaxValue;
           
            try
            {
                if (!tasks.Connected) 
                { 
                    connectSched(); 
                }
               
                TaskScheduler.ITaskFolder ttaskFolder = tasks.GetFolder(@"\MellaDor\IXVEVO Support Assistant");
               
                if (ttaskFolder != null)
                {
                    TaskScheduler.IRegisteredTask regTask = ttaskFolder.GetTask(strName);
                   
                    if (regTask != null)
                    {
                        nextRun = regTask.NextRunTime;
                    }
                }
                
                return nextRun;
            }
            catch 
            { 
                return nextRun; 
            }
        }

        private DateTime getLocalizedDate()
        {
            try
            {
                // Under Arabic cultures the current date is rebuilt field by field with en-US
                // formatting. The aim is to keep the Gregorian year, month and day that the
                // scheduler boundary strings rely on.
                if (Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar"))
                {
                    DateTime gDate2 = Convert.ToDateTime(DateTime.Now);

                    DateTimeFormatInfo DateFormat2 = new CultureInfo("en-US", false).DateTimeFormat;

                    return Convert.ToDateTime((new DateTime(gDate2.Year, gDate2.Month, gDate2.Day, gDate2.Hour, gDate2.Minute, gDate2.Second)), DateFormat2);

                }
                else
                {
                    return Convert.ToDateTime(DateTime.Now, (new CultureInfo("en-US")));
                }

            }
            catch 
            { 
                return Convert.ToDateTime(DateTime.Now, (new CultureInfo("en-US"))); 
            }
        }

        #region Scheduled task definition

        internal string getLocalizedDateString(DateTime dt)
        {
            try
            {
                if (Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar"))
                {
                  DateTimeFormatInfo DateFormat = new CultureInfo("en-US", false).DateTimeFormat;
                  // The Task Scheduler boundaries take this fixed ISO-like pattern. The en-US
                  // culture keeps the digits and calendar invariant whatever the thread culture.
                  return dt.ToString("yyyy-MM-ddTHH:mm:ss", DateFormat);
                    
                }
                else
                {
                    return dt.ToString("yyyy-MM-ddTHH:mm:ss", (new CultureInfo("en-US")));
                }

            }
            catch 
            { 
                // The fallback keeps only the date, so the time becomes midnight: T00:00:00.
                return dt.Date.ToString("yyyy-MM-ddTHH:mm:ss", (new CultureInfo("en-US"))); 
            }
        }

        /// <summary>
        /// convertDouble
        /// Converts a double digit number into string.
        /// </summary>
        /// <param name="iVal"></param>
        /// <returns></returns>
        private string convertDouble(int iVal)
        {

            // This pads single digits to two characters, for example 7 gives "07" and 12 stays
            // "12". The final "00" is reached only if ToString returns empty.
            string strVal = iVal.ToString();

            if (!string.IsNullOrEmpty(strVal))
            {
                if (strVal.Length == 1)
                {
                    return "0" + strVal;
                }
                else
                {
                    return strVal;
                }
            }

            return "00";
        }

        /// <summary>
        /// createTask
        /// Takes the task name, path, description, start time, end time and task arguments as input and 
        /// creates a task with those inputs.
        /// </summary>
        /// <param name="strName"></param>
        /// <param name="strTaskPath"></param>
        /// <param name="strDescription"></param>
        /// <param name="strStartTime"></param>
        /// <param name="strExeArgs"></param>
        internal void createTask(bool isAdmin, string strName, string strTaskPath, string strDescription, string strStartTime, short shrDOW, _TASK_TRIGGER_TYPE2 trigType, string strExePath, string strExeArgs)
        {

            try
            {
                DateTime currentDate = getLocalizedDate();
                // The default end boundary is 8 years out. The argument checks below may shorten
                // it to hours or days. A daily trigger ignores it, because no EndBoundary is set
                // in that case.
                string strEndTime = this.getLocalizedDateString(currentDate.AddYears(8));

                connectSched();
                TaskScheduler.ITaskDefinition tDef = tasks.NewTask(0);
                if (strExeArgs.Contains("/SetSchedule"))
                {
                    strEndTime = this.getLocalizedDateString(currentDate.AddYears(8));
                }
                // Package retrieval may start for only 2 hours after creation. Each run is
                // hard-killed after one minute ("PT1M" is an ISO 8601 duration).
                if (strExeArgs.Contains("/GetPackages"))
                {
                    strEndTime = this.getLocalizedDateString(currentDate.AddHours(2));
                    tDef.Settings.AllowHardTerminate = true;
                    tDef.Settings.ExecutionTimeLimit = "PT1M";
                }
                else if (strExeArgs.Contains("/HPUSPInstall"))
                {
                    strEndTime = this.getLocalizedDateString(currentDate.AddHours(2));
                    tDef.Settings.AllowHardTerminate = true;
                    tDef.Settings.ExecutionTimeLimit = "PT240M";
                }
                else if (strExeArgs.Contains("/DORDALIOUpdate"))
                {
                    strEndTime = this.getLocalizedDateString(currentDate.AddDays(5));
                }
                else
                {
                    // Every other task, including /DORDALIOUpdate, gets a 24-hour execution limit.
                    // /DORDALIOUpdate keeps the scheduler's own default limit.
                    tDef.Settings.ExecutionTimeLimit = "PT24H";
                }

                if (strExeArgs.Contains("TuneupTimer"))
                {
                    tDef.Settings.StopIfGoingOnBatteries = true;
                    tDef.Settings.DisallowStartIfOnBatteries = true;

                }
                else
                {
                    tDef.Settings.StopIfGoingOnBatteries = false;
                    tDef.Settings.DisallowStartIfOnBatteries = false;   
                }

                // The highest run level is the default. The registration step below lowers it to
                // LUA only for the non-admin user tasks.
                tDef.Principal.RunLevel = _TASK_RUNLEVEL.TASK_RUNLEVEL_HIGHEST;
                tDef.RegistrationInfo.Author = "MellaDor";
                tDef.RegistrationInfo.Description = strDescription;
                tDef.Settings.Compatibility = _TASK_COMPATIBILITY.TASK_COMPATIBILITY_V2;
                if (strExeArgs.Contains("/DORDALIOUpdate"))
                {
                    tDef.Settings.StartWhenAvailable = true;
                }
                else if (strExeArgs.ToLower().Contains("/hpsffix"))
                {
                    tDef.Settings.StartWhenAvailable = true;
                    tDef.Settings.DisallowStartIfOnBatteries = false;                    
                }

                else if (strExeArgs.ToLower().Contains("/draririxreshedule"))
                {
                    tDef.Settings.StartWhenAvailable = true;
                    tDef.Settings.DisallowStartIfOnBatteries = false;
                }
                else if (strExeArgs.ToLower().Contains("/draririx"))
                {
                    tDef.Settings.StartWhenAvailable = true;
                    tDef.Settings.DisallowStartIfOnBatteries = false;
                }
                else
                {
                    tDef.Settings.StartWhenAvailable = true;
                }

                tDef.Settings.WakeToRun = true;
                tDef.Settings.Enabled = true;
                
                TaskScheduler.IExecAction act = (TaskScheduler.IExecAction)tDef.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC);
                act.Id = "Action";

                act.Path = strExePath;

                if (strExeArgs.Contains("/DORDALIOUpdate"))
                {
                    string strDORDALIOUpdaterDir = "";
                    string strGARRIRADir = Environment.ExpandEnvironmentVariables("%WinDir%");
                    string strProgarmDataDir = Environment.ExpandEnvironmentVariables("%programdata%");

                        // boolSilent is static and never changed in this class, so the " -s" form
                        // is used only if it is set elsewhere.
                        if (boolSilent)
                            act.Arguments = strDORDALIOUpdaterDir + " -s";
                        else
                            act.Arguments = strDORDALIOUpdaterDir;

                        act.WorkingDirectory = strProgarmDataDir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\";

                }
                else if (strExeArgs.ToLower().Contains("/hpsffix"))
                {
                    string strProgarmDataDir = Environment.ExpandEnvironmentVariables("%programdata%");
                    act.WorkingDirectory = this.strDrariRixPath;
                    
                    // The switch text and one separator are cut off: "/GARRIRAFix" is 8 characters
                    // plus a space, so Substring(9) keeps only the arguments after it. Input
                    // shorter than 9 characters throws and is swallowed by the outer catch.
                    act.Arguments = strExeArgs.Substring(9);
                    LogWrite.addEntry("App().Scheduler().createTask(): act.Arguments = " + act.Arguments);
                }

                else if (strExeArgs.ToLower().Contains("/draririxreshedule"))
                {
                    string strProgarmDataDir = Environment.ExpandEnvironmentVariables("%programdata%");
                    act.WorkingDirectory = this.strDrariRixPath;
                    
                    // "/draririxreshedule" is 18 characters plus one separator, hence 19. The
                    // switch is assumed to be at the very start of strExeArgs.
                    act.Arguments = strExeArgs.Substring(19);
                    LogWrite.addEntry("App().Scheduler().createTask(): act.Arguments = " + act.Arguments);
                }
                else if (strExeArgs.ToLower().Contains("/draririx"))
                {
                    string strProgarmDataDir = Environment.ExpandEnvironmentVariables("%programdata%");
                    act.WorkingDirectory = this.strDrariRixPath;
                }
                else
                {

                    act.Arguments = strExeArgs;
                    act.WorkingDirectory = CSettings.getMainAppPath();
                }
                

                // Only these five trigger types are handled. Any other value registers a task with
                // no trigger.
                switch (trigType)
                {
                    case TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_TIME :
                        
                        TaskScheduler.ITimeTrigger ttrig = (TaskScheduler.ITimeTrigger)tDef.Triggers.Create(trigType);
                        
                        ttrig.Id = "Time";
                        ttrig.StartBoundary = strStartTime;
                        ttrig.EndBoundary = strEndTime;
                        
                        tDef.Settings.WakeToRun = true;
                        tDef.Settings.RunOnlyIfIdle = false;
                        tDef.Settings.IdleSettings.RestartOnIdle = false;
                        tDef.Settings.IdleSettings.StopOnIdleEnd = false;
                        break;

                    case TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_WEEKLY :
                        
                        TaskScheduler.IWeeklyTrigger wtrig = (TaskScheduler.IWeeklyTrigger)tDef.Triggers.Create(trigType);
                       
                        wtrig.Id = "Weekly";
                        wtrig.DaysOfWeek = shrDOW;
                        wtrig.StartBoundary = strStartTime;
                        wtrig.EndBoundary = strEndTime;
                        // RandomDelay spreads the start across up to 60 minutes after
                        // StartBoundary, so machines with the same schedule do not all start at
                        // once.
                        wtrig.RandomDelay = "PT60M";
                        
                        tDef.Settings.WakeToRun = true;
                        tDef.Settings.RunOnlyIfIdle = false;
                        tDef.Settings.IdleSettings.RestartOnIdle = false;
                        tDef.Settings.IdleSettings.StopOnIdleEnd = false;
                        break;

                    case _TASK_TRIGGER_TYPE2.TASK_TRIGGER_DAILY: 
                        
                        TaskScheduler.IDailyTrigger dtrig = (TaskScheduler.IDailyTrigger)tDef.Triggers.Create(trigType);
                       
                        dtrig.Id = "Daily";
                        dtrig.StartBoundary = strStartTime;

                        dtrig.DaysInterval = 1;
                        dtrig.RandomDelay = "PT60M";

                        tDef.Settings.WakeToRun = true;
                        tDef.Settings.RunOnlyIfIdle = false;
                        tDef.Settings.IdleSettings.RestartOnIdle = false;
                        tDef.Settings.IdleSettings.StopOnIdleEnd = false;
                        break;

                    case _TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON :

                        TaskScheduler.ILogonTrigger ltrig = (TaskScheduler.ILogonTrigger)tDef.Triggers.Create(trigType);

                        // The updater waits 15 minutes after logon; every other logon task waits 5
                        // minutes.
                        if (strExeArgs.Contains("/DORDALIOUpdate"))
                        {
                            //if doing the updater setup the run for onlogon after 15 minutes
                            ltrig.Delay = "PT15M";
                        }
                        else
                        {
                            ltrig.Delay = "PT5M";
                        }

                        ltrig.StartBoundary = strStartTime;
                        ltrig.EndBoundary = strEndTime;
                        
                        tDef.Settings.IdleSettings.RestartOnIdle = false;
                        tDef.Settings.IdleSettings.StopOnIdleEnd = false;
                        tDef.Settings.WakeToRun = true;
                        tDef.Settings.RunOnlyIfIdle = false;                            
                        break;

                    case _TASK_TRIGGER_TYPE2.TASK_TRIGGER_MONTHLY :
                        TaskScheduler.IMonthlyTrigger mtrig = (TaskScheduler.IMonthlyTrigger)tDef.Triggers.Create(trigType);
                        
                        mtrig.Id = "Monthly";
                        mtrig.RunOnLastDayOfMonth = false;
                        // The days bitmask comes from the tune-up day setting and the months
                        // bitmask from the tune-up frequency in months. Both are read at creation
                        // time, so changing either setting requires recreating the task.
                        mtrig.DaysOfMonth = getDaysBitmask();
                        mtrig.MonthsOfYear = getMonthBitmask(Convert.ToInt32(CSettings.getTuneUpFrequency()));
                        mtrig.StartBoundary = strStartTime;
                        mtrig.EndBoundary = strEndTime;
                        
                        tDef.Settings.WakeToRun = true;
                        tDef.Settings.RunOnlyIfIdle = false;
                        tDef.Settings.IdleSettings.RestartOnIdle = false;
                        tDef.Settings.IdleSettings.StopOnIdleEnd = false;
                        break;
                }

                // Get folder to register task
                var taskFolder = tasks.GetFolder("\\");
                TaskScheduler.ITaskFolder tFld = null;
                // GetFolder throws when the folder does not exist, so the catch creates it. Any
                // other failure in CreateFolder reaches the outer catch and no task is registered.
                try
                {
                    tFld = taskFolder.GetFolder(strTaskPath);
                }
                catch 
                {
                    tFld = taskFolder.CreateFolder(strTaskPath, null);
                }

                // Get userid to run task
                SecurityIdentifier security_id;
                string user_id;
                    // Using the Administrator instead of SYSTEM to workaround DST issue with LocalSystem.
                    security_id = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
                    user_id = security_id.Translate(typeof(NTAccount)).Value;

                // Tasks whose arguments contain any of these words are registered for the Users
                // group rather than Administrators. When isAdmin is false they also drop from the
                // highest run level set above to LUA, so that they can reach the user's desktop.
                if (strExeArgs.Contains("SPInstall") || strExeArgs.Contains("GetPackages") || strExeArgs.Contains("SetSchedule") || strExeArgs.Contains("PostTuneUp")  || strExeArgs.Contains("PostRepair"))
                {
                    // if running as MS App has to run as Users with limited access to interact with desktop
                    if (!isAdmin)
                        tDef.Principal.RunLevel = _TASK_RUNLEVEL.TASK_RUNLEVEL_LUA;
                    security_id = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
                    user_id = security_id.Translate(typeof(NTAccount)).Value;
                    // TASK_CREATE_OR_UPDATE replaces an existing task of the same name, so calling
                    // this again reschedules the task rather than failing. With a group logon type
                    // no password is passed.
                    tFld.RegisterTaskDefinition(strName,tDef,(int)_TASK_CREATION.TASK_CREATE_OR_UPDATE,user_id, null, _TASK_LOGON_TYPE.TASK_LOGON_GROUP,"");
                }
                else
                {
                    tFld.RegisterTaskDefinition(strName,tDef,(int)_TASK_CREATION.TASK_CREATE_OR_UPDATE,user_id, null, _TASK_LOGON_TYPE.TASK_LOGON_GROUP,"");

                }
                
            }
            catch 
            { 
                // just ignore any exceptions and return
            }


        }

        private string GetUpdaterStartDateTime()
        {          
            // The updater start is one week from now, on the hour. The hour is picked randomly so
            // that it avoids the analysis run window and the tune-up hour.
            DateTime currentDate = (Convert.ToDateTime((getLocalizedDate().AddDays(7))));
            int intAnalysisTime = Convert.ToInt32(AnalysisRunTime);
            int intTuneUpTime = Convert.ToInt32(TuneUpRunTime);
            // Random.Next has an exclusive upper bound: (8, 22) gives hours 8 to 21, (16, 22)
            // gives 16 to 21, and (8, 15) gives 8 to 14.
            int intRandomMinute = new Random().Next(8, 22);

            // For an analysis hour before 16, the updater goes to the evening range. For a later
            // analysis hour it goes to the morning range. The two conditions together cover every
            // integer, so the first random value is always replaced.
            if (intAnalysisTime < 16)
            {
                intRandomMinute = new Random().Next(16, 22);

                if (intRandomMinute == intTuneUpTime)
                {
                    // This re-draws so that the hour differs from the tune-up hour. Its range of
                    // 17 to 20 is narrower than the first draw.
                    intRandomMinute = GetRandom(intTuneUpTime, 17, 21);
                }
            }

            if (intAnalysisTime > 15)
            {
                intRandomMinute = new Random().Next(8, 15);

                if (intRandomMinute == intTuneUpTime)
                {
                    intRandomMinute = GetRandom(intTuneUpTime, 9, 14);
                }                
            }

            DateTime currentRun = new DateTime(currentDate.Year, currentDate.Month, currentDate.Day, intRandomMinute, 0, 0);

            return getLocalizedDateString(currentRun);
        }

        internal string AnalysisRunTime
        {
            get
            {
                // When the value is absent the analysis hour defaults to "1", which places the
                // updater in the evening range. A missing key makes OpenSubKey return null, so
                // GetValue throws.
                string sHealthCheckDate = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + CSettings.set64BitPath() + @"MellaDor\HPActiveSupport\HPHC").GetValue("RunTime", "1");
                return sHealthCheckDate;
            }
        }

        internal string TuneUpRunTime
        {
            get
            {
                
                // A missing or empty RunTime yields a random hour from 2 to 21. Each read can
                // therefore return a different value.
                string sTuneupDate = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + CSettings.set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up").GetValue("RunTime", new Random().Next(2, 22).ToString());
                
                if (sTuneupDate == "")
                {
                    sTuneupDate = new Random().Next(2, 22).ToString();
                }
                return sTuneupDate;
            }
        }

        /// <summary>
        /// getDaysBitmask
        /// Gets the bitmask for the day of the month on which the task is set to run.
        /// </summary>
        /// <returns></returns>
        private int getDaysBitmask()
        {
            // Day N of the month maps to bit N-1, for example day 3 gives 4 and day 28 gives
            // 134217728. Days outside 1 to 28 fall back to day 1, so the 29th to 31st are never
            // chosen.
            int iDay = Convert.ToInt32(CSettings.getTuneUpDay());
            switch (iDay)
            {
                case 1:
                    return 1;
                case 2:
                    return 2;
                case 3:
                    return 4;
                case 4:
                    return 8;
                case 5:
                    return 16;
                case 6:
                    return 32;
                case 7:
                   return 64;
                case 8:
                   return 128;
                case 9:
                    return 256;
                case 10:
                    return 512;
                case 11:
                    return 1024;
                case 12:
                   return 2048;
                case 13:
                    return 4096;
                case 14:
                    return 8192;
                case 15:
                    return 16384;
                case 16:
                   return 32768;
                case 17:
                    return 65536;
                case 18:
                    return 131072;
                case 19:
                    return 262144;
                case 20:
                    return 524288;
                case 21:
                  return 1048576;
                case 22:
                    return 2097152;
                case 23:
                    return 4194304;
                case 24:
                    return 8388608;
                case 25:
                    return 16777216;
                case 26:
                   return 33554432;
                case 27:
                    return 67108864;
                case 28:
                    return 134217728;
            }

            return 1;
        }

        /// <summary>
        /// getMonthBitmask
        /// Gets the bitmask for the months of a year when the monthly task should run.
        /// </summary>
        /// <returns></returns>
        private Int16 getMonthBitmask(int iInterval)
        {
            // Bit 0 is January and bit 11 is December, so 4095 (all twelve bits) means every
            // month.
            if (iInterval == 1)
            {
                return 4095;
            }
                        
            // The set of months is anchored on the current month, so the task's first run lands in
            // this month's cycle. Any interval other than 1 or 2 is treated as quarterly.
            int currmonth = getLocalizedDate().Month;
            switch (currmonth)
            {
                case 1:
                    {
                        if (iInterval == 2)
                        { 
                            // 1365 is binary 010101010101: bits 0, 2, 4, 6, 8 and 10.
                            return 1365; 
                            //Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        { 
                            // 585 sets bits 0, 3, 6 and 9, which is every third month starting
                            // with January.
                            return 585; //Jan, Apr, Jul, Oct ONLY
                        }
                    }

                case 2:
                {
                    if (iInterval == 2)
                    { 
                        return 2730; // Feb, Apr, Jun, Aug, Oct, Dec ONLY
                    }
                    else
                    { 
                        return 1170 ; //Feb, May, Aug, Nov ONLY
                    }
                } 

                case 3:
                    {
                        if (iInterval == 2)
                        { 
                            return 1365; // Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        { 
                            return 2340 ; // Mar, Jun, Sep, Dec ONLY
                        }
                    } 

                case 4:
                    {
                        if (iInterval == 2)
                        { 
                            return 2730;// Feb, Apr, Jun, Aug, Oct, Dec ONLY
                        }
                        else
                        { 
                             return 585;  //Jan, Apr, Jul, Oct ONLY
                        }
                    }

                case 5:
                    {
                        if (iInterval == 2)
                        { 
                            return 1365; //Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        { 
                            return 1170 ; //Feb, May, Aug, Nov ONLY
                        }
                    }

                case 6:
                    {
                        if (iInterval == 2)
                        { 
                            return 2730;// Feb, Apr, Jun, Aug, Oct, Dec ONLY
                        }
                        else
                        { 
                            return 2340 ; //Mar, Jun, Sep, Dec ONLY
                        }
                    }

                case 7:
                    {
                        if (iInterval == 2)
                        {
                            return 1365; //Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        {
                            return 585; //Jan, Apr, Jul, Oct ONLY
                        }
                    }

                case 8:
                    {
                        if (iInterval == 2)
                        { 
                            return 2730;//  Feb, Apr, Jun, Aug, Oct, Dec ONLY
                        }
                        else
                        {
                            return 1170; //Feb, May, Aug, Nov ONLY
                        }
                    }

                case 9:
                    {
                        if (iInterval == 2)
                        { 
                            return 1365; // Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        { 
                            return 2340;  // Mar, Jun, Sep, Dec ONLY
                        }
                    }

                case 10:
                    {
                        if (iInterval == 2)
                        { 
                            return 2730;  //Feb, Apr, Jun, Aug, Oct, Dec ONLY
                        }
                        else
                        { 
                            return 585; //Jan, Apr, Jul, Oct ONLY
                        }
                    }

                case 11:
                    {
                        if (iInterval == 2)
                        { 
                            return 1365; //Jan, Mar, May, Jul, Sep, Nov ONLY
                        }
                        else
                        { 
                            return 1170; //Feb, May, Aug, Nov ONLY
                        }
                    }

                case 12:
                    {
                        if (iInterval == 2)
                        { 
                            return 2730; //Feb, Apr, Jun, Aug, Oct, Dec ONLY
                        }
                        else
                        { 
                            return 2340; //Mar, Jun, Sep, Dec ONLY
                        }
                    }
            }

            // This is reached only if Month lies outside 1 to 12, and it then runs every month.
            return 4095;
        }

        #endregion Scheduled task definition


        /// <summary>
        /// HPSoftwareRegistryReader
        /// Reads the HP Registry to get the version parameter.
        /// Takes the registry key path as input and gives the registry value as output.
        /// </summary>
        /// <param name="strRegGARRIRAKeyPathValue"></param>
        /// <returns></returns>
        public static string HPSoftwareRegistryReader(string strRegGARRIRAKeyPathValue)
        {
            String strNode = "";

            // 64bit os check
            if (OSType64Check())
            {
                strNode = "\\Wow6432Node";
            }

            try
            {
                /* 
                   Adjust passed in key path. path defination : KeyPath + "\\" + KeyValue
               */
                string strRegKeyPath = "SOFTWARE" + strNode + "\\MellaDor\\" + strRegGARRIRAKeyPathValue.Substring(0, strRegGARRIRAKeyPathValue.LastIndexOf('\\'));

                string strRegKeyValue = strRegGARRIRAKeyPathValue.Substring(strRegGARRIRAKeyPathValue.LastIndexOf('\\') + 1);

                // The key is opened writable, so without write access to HKLM this throws and the
                // result is "NULL".
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(strRegKeyPath, true);

                if (regKey == null) 
                { 
                    // Callers get the literal string "NULL", not null, both for a missing key and
                    // for any error, including a missing value.
                    return "NULL" ; 
                }

                string Result = regKey.GetValue(strRegKeyValue).ToString();

                regKey.Close();
                return Result;

            }
            catch 
            { 
                return "NULL";
            }
        }


        /// <summary>
        /// compareStringVersion
        /// Compares the version of the assembly file and returns whether assembly is older or not
        /// </summary>
        /// <param name="strVerCompare"></param>
        /// <param name="strVerRef"></param>
        /// <returns></returns>
        public static int compareStringVersion(string strVerCompare, string strVerRef)
        {
            try
            {
                string[] arrSrtingVarCompare = strVerCompare.Split(new char[] { '.', '(', ' ' });
                string[] arrSrtingVarReference = strVerRef.Split(new char[] { '.', '(', ' ' });

                int[] arrIntegerCompare = new int[4];
                int[] arrIntegerReference = new int[4];

                // Exactly four numeric parts are required in each string. Fewer parts or
                // non-numeric text lands in the catch and returns -1.
                for (int i = 0; i < 4; i++)
                {
                    arrIntegerCompare[i] = Convert.ToInt32(arrSrtingVarCompare[i]);
                }

                for (int i = 0; i < 4; i++)
                {
                    arrIntegerReference[i] = Convert.ToInt32(arrSrtingVarReference[i]);
                }

                // A new version is detected
                if (arrIntegerCompare[0] > arrIntegerReference[0])
                    return 0;
                // A previous version is detected
                else if (arrIntegerCompare[0] < arrIntegerReference[0])
                    return 1;
                // The same main version is detected
                else
                {
                    if (arrIntegerCompare[1] > arrIntegerReference[1])
                        return 0;

                    else if (arrIntegerCompare[1] < arrIntegerReference[1])
                        return 1;

                    else
                    {
                        if (arrIntegerCompare[2] > arrIntegerReference[2])
                            return 0;

                        else if (arrIntegerCompare[2] < arrIntegerReference[2])
                            return 1;

                        else if (arrIntegerCompare[3] > arrIntegerReference[3])
                            return 0;

                        else if (arrIntegerCompare[3] < arrIntegerReference[3])
                            return 1;

                        else
                            return 0;
                    }
                }
            }
            catch 
            { 
                return -1; 
            }
        }


        /// <summary>
        /// OSType64Check
        /// Returns true if 64bit OS is detected.
        /// </summary>
        /// <returns></returns>
        private static bool OSType64Check()
        {
            // Directory check by Environment variable
            String strWinDir = Environment.ExpandEnvironmentVariables("%WinDir%");

            // Folder and file pass to check 64 bit operation system
            String filepath = strWinDir + "\\SysWOW64";
            // A 64-bit OS is inferred from the presence of the SysWOW64 folder and the notepad.exe
            // inside it.
            String filename = filepath + "\\notepad.exe";
            if (Directory.Exists(filepath) && File.Exists(filename))
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// GetRandom
        /// Get a function to get a Random number with the ability to exclude another number
        /// </summary>
        /// <param name="skip"></param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <returns></returns>
        private int GetRandom(int skip, int min, int max)
        {
            int result = skip;

            // The loop repeats until the result differs from skip. If skip is the only value in
            // [min, max) the loop never ends, so the range must hold at least one other value.
            while (result == skip)
            {
                // A new Random seeded from the clock on each pass can repeat the same value across
                // fast iterations, so the loop may spin several times.
                result = new Random().Next(min, max);
            }

            return result;
        }
    }
}
