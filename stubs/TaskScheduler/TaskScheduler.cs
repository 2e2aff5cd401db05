// Stand-in for the Task Scheduler 2.0 COM interop (tlbimp of taskschd.dll). Only the members the parts call.
// Tasks are really recorded: one XML file per task under $IXRUN/Tasks/<folder path>/<name>.xml (IXRUN is set by
// stubs/env.sh; without it, the system temp folder). Nothing runs them on time (Run starts their programs at once,
// in their working folder with "\" read as "/"); NextRunTime is the trigger's StartBoundary.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace TaskScheduler
{
    public enum _TASK_RUNLEVEL { TASK_RUNLEVEL_LUA = 0, TASK_RUNLEVEL_HIGHEST = 1 }
    public enum _TASK_TRIGGER_TYPE2 { TASK_TRIGGER_EVENT = 0, TASK_TRIGGER_TIME = 1, TASK_TRIGGER_DAILY = 2, TASK_TRIGGER_WEEKLY = 3, TASK_TRIGGER_MONTHLY = 4, TASK_TRIGGER_LOGON = 9 }
    public enum _TASK_ACTION_TYPE { TASK_ACTION_EXEC = 0 }
    public enum _TASK_CREATION { TASK_VALIDATE_ONLY = 1, TASK_CREATE = 2, TASK_UPDATE = 4, TASK_CREATE_OR_UPDATE = 6 }
    public enum _TASK_LOGON_TYPE { TASK_LOGON_NONE = 0, TASK_LOGON_PASSWORD = 1, TASK_LOGON_S4U = 2, TASK_LOGON_INTERACTIVE_TOKEN = 3, TASK_LOGON_GROUP = 4 }
    public enum _TASK_ENUM_FLAGS { TASK_ENUM_HIDDEN = 1 }
    public enum _TASK_STATE { TASK_STATE_UNKNOWN = 0, TASK_STATE_DISABLED = 1, TASK_STATE_QUEUED = 2, TASK_STATE_READY = 3, TASK_STATE_RUNNING = 4 }
    public enum _TASK_COMPATIBILITY { TASK_COMPATIBILITY_AT = 0, TASK_COMPATIBILITY_V1 = 1, TASK_COMPATIBILITY_V2 = 2 }

    public interface ITaskService { }

    public class TaskSchedulerClass : ITaskService
    {
        internal static string Root
        {
            get
            {
                var run = Environment.GetEnvironmentVariable("IXRUN");
                return Path.Combine(string.IsNullOrEmpty(run) ? Path.GetTempPath() : run, "Tasks");
            }
        }

        public bool Connected { get; private set; }

        public void Connect(object serverName = null, object user = null, object domain = null, object password = null) { Directory.CreateDirectory(Root); Connected = true; }

        /// <summary>Throws, as the real one does, when the folder does not exist.</summary>
        public ITaskFolder GetFolder(string path) { return new TaskFolder("\\").GetFolder(path); }

        public ITaskDefinition NewTask(uint flags) { return new TaskDefinition(); }
    }

    public interface ITaskFolder
    {
        string Path { get; }
        ITaskFolder CreateFolder(string subFolderName, object sddl);
        ITaskFolder GetFolder(string path);
        IRegisteredTask GetTask(string path);
        IEnumerable GetTasks(int flags);
        void DeleteTask(string name, int flags);
        IRegisteredTask RegisterTaskDefinition(string path, ITaskDefinition pDefinition, int flags, object userId, object password, _TASK_LOGON_TYPE logonType, object sddl);
    }

    public interface IRegistrationInfo { string Author { get; set; } string Description { get; set; } }
    public interface IPrincipal { _TASK_RUNLEVEL RunLevel { get; set; } }
    public interface IIdleSettings { string IdleDuration { get; set; } bool StopOnIdleEnd { get; set; } bool RestartOnIdle { get; set; } string WaitTimeout { get; set; } }
    public interface ITaskSettings
    {
        bool AllowDemandStart { get; set; } bool StartWhenAvailable { get; set; } bool DisallowStartIfOnBatteries { get; set; }
        bool StopIfGoingOnBatteries { get; set; } IIdleSettings IdleSettings { get; } bool RunOnlyIfIdle { get; set; }
        string ExecutionTimeLimit { get; set; } bool AllowHardTerminate { get; set; } string RestartInterval { get; set; }
        int RestartCount { get; set; } bool RunOnlyIfNetworkAvailable { get; set; }
        _TASK_COMPATIBILITY Compatibility { get; set; } bool WakeToRun { get; set; } bool Enabled { get; set; }
    }
    public interface IRepetitionPattern { string Interval { get; set; } }
    public interface ITrigger { string Id { get; set; } string StartBoundary { get; set; } string EndBoundary { get; set; } IRepetitionPattern Repetition { get; } }
    public interface ITimeTrigger : ITrigger { }
    public interface IWeeklyTrigger : ITrigger { short DaysOfWeek { get; set; } string RandomDelay { get; set; } }
    public interface IDailyTrigger : ITrigger { short DaysInterval { get; set; } string RandomDelay { get; set; } }
    public interface ILogonTrigger : ITrigger { string Delay { get; set; } }
    public interface IMonthlyTrigger : ITrigger { bool RunOnLastDayOfMonth { get; set; } int DaysOfMonth { get; set; } short MonthsOfYear { get; set; } }
    public interface ITriggerCollection : IEnumerable { ITrigger Create(_TASK_TRIGGER_TYPE2 type); ITrigger this[int index] { get; } int Count { get; } }
    public interface IAction { string Id { get; set; } }
    public interface IExecAction : IAction { string Path { get; set; } string Arguments { get; set; } string WorkingDirectory { get; set; } }
    public interface IActionCollection : IEnumerable { IAction Create(_TASK_ACTION_TYPE type); }
    public interface ITaskDefinition
    {
        IRegistrationInfo RegistrationInfo { get; } IPrincipal Principal { get; } ITaskSettings Settings { get; }
        ITriggerCollection Triggers { get; } IActionCollection Actions { get; }
    }
    public interface IRegisteredTask
    {
        string Name { get; } string Path { get; } ITaskDefinition Definition { get; } DateTime NextRunTime { get; }
        _TASK_STATE State { get; } DateTime LastRunTime { get; }
        /// <summary>Starts the task's programs now (Process.Start) and records the time as LastRunTime.</summary>
        object Run(object parameters);
        void Stop(int flags);
    }

    class RegistrationInfo : IRegistrationInfo { public string Author { get; set; } public string Description { get; set; } }
    class Principal : IPrincipal { public _TASK_RUNLEVEL RunLevel { get; set; } }
    class IdleSettings : IIdleSettings { public string IdleDuration { get; set; } public bool StopOnIdleEnd { get; set; } public bool RestartOnIdle { get; set; } public string WaitTimeout { get; set; } }
    class TaskSettings : ITaskSettings
    {
        public bool AllowDemandStart { get; set; } public bool StartWhenAvailable { get; set; } public bool DisallowStartIfOnBatteries { get; set; }
        public bool StopIfGoingOnBatteries { get; set; } public IIdleSettings IdleSettings { get; } = new IdleSettings(); public bool RunOnlyIfIdle { get; set; }
        public string ExecutionTimeLimit { get; set; } public bool AllowHardTerminate { get; set; } public string RestartInterval { get; set; }
        public int RestartCount { get; set; } public bool RunOnlyIfNetworkAvailable { get; set; }
        public _TASK_COMPATIBILITY Compatibility { get; set; } public bool WakeToRun { get; set; } public bool Enabled { get; set; }
    }
    class Repetition : IRepetitionPattern { public string Interval { get; set; } }
    class Trigger : ITimeTrigger, IWeeklyTrigger, IDailyTrigger, ILogonTrigger, IMonthlyTrigger
    {
        public string RandomDelay { get; set; } public short DaysInterval { get; set; } public string Delay { get; set; }
        public bool RunOnLastDayOfMonth { get; set; } public int DaysOfMonth { get; set; } public short MonthsOfYear { get; set; }
        public _TASK_TRIGGER_TYPE2 Type;
        public string Id { get; set; } public string StartBoundary { get; set; } public string EndBoundary { get; set; }
        public IRepetitionPattern Repetition { get; } = new Repetition(); public short DaysOfWeek { get; set; }
    }
    class Triggers : List<Trigger>, ITriggerCollection
    {
        public ITrigger Create(_TASK_TRIGGER_TYPE2 type) { var t = new Trigger { Type = type }; Add(t); return t; }
        ITrigger ITriggerCollection.this[int index] { get { return this[index - 1]; } } // 1-based, as in COM
    }
    class ExecAction : IExecAction { public string Id { get; set; } public string Path { get; set; } public string Arguments { get; set; } public string WorkingDirectory { get; set; } }
    class Actions : List<ExecAction>, IActionCollection
    {
        public IAction Create(_TASK_ACTION_TYPE type) { var a = new ExecAction(); Add(a); return a; }
    }

    class TaskDefinition : ITaskDefinition
    {
        public IRegistrationInfo RegistrationInfo { get; } = new RegistrationInfo();
        public IPrincipal Principal { get; } = new Principal();
        public ITaskSettings Settings { get; } = new TaskSettings();
        public ITriggerCollection Triggers { get; } = new Triggers();
        public IActionCollection Actions { get; } = new Actions();

        internal XElement ToXml()
        {
            return new XElement("Task",
                new XElement("Author", RegistrationInfo.Author), new XElement("Description", RegistrationInfo.Description),
                new XElement("RunLevel", Principal.RunLevel), new XElement("RunOnlyIfIdle", Settings.RunOnlyIfIdle),
                ((Triggers)Triggers).Select(t => new XElement("Trigger", new XAttribute("Type", t.Type), new XAttribute("Id", t.Id ?? ""),
                    new XAttribute("StartBoundary", t.StartBoundary ?? ""), new XAttribute("DaysOfWeek", t.DaysOfWeek),
                    new XAttribute("Interval", t.Repetition.Interval ?? ""))),
                ((Actions)Actions).Select(a => new XElement("Exec", new XAttribute("Id", a.Id ?? ""), new XAttribute("Path", a.Path ?? ""),
                    new XAttribute("Arguments", a.Arguments ?? ""), new XAttribute("WorkingDirectory", a.WorkingDirectory ?? ""))));
        }

        internal static TaskDefinition FromXml(XElement x)
        {
            var d = new TaskDefinition();
            d.RegistrationInfo.Author = (string)x.Element("Author");
            d.RegistrationInfo.Description = (string)x.Element("Description");
            foreach (var t in x.Elements("Trigger"))
            {
                var tr = (Trigger)d.Triggers.Create((_TASK_TRIGGER_TYPE2)Enum.Parse(typeof(_TASK_TRIGGER_TYPE2), (string)t.Attribute("Type")));
                tr.Id = (string)t.Attribute("Id"); tr.StartBoundary = (string)t.Attribute("StartBoundary");
                tr.DaysOfWeek = (short)t.Attribute("DaysOfWeek"); tr.Repetition.Interval = (string)t.Attribute("Interval");
            }
            foreach (var a in x.Elements("Exec"))
            {
                var ac = (ExecAction)d.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC);
                ac.Id = (string)a.Attribute("Id"); ac.Path = (string)a.Attribute("Path"); ac.Arguments = (string)a.Attribute("Arguments"); ac.WorkingDirectory = (string)a.Attribute("WorkingDirectory");
            }
            return d;
        }
    }

    class RegisteredTask : IRegisteredTask
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public ITaskDefinition Definition { get; set; }
        internal string File;
        public _TASK_STATE State { get { return _TASK_STATE.TASK_STATE_READY; } }
        public DateTime LastRunTime { get { DateTime d; return DateTime.TryParse((string)XElement.Load(File).Element("LastRun"), out d) ? d : DateTime.MinValue; } }
        public object Run(object parameters)
        {
            foreach (ExecAction a in (Actions)Definition.Actions)
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(a.Path, a.Arguments ?? "") { WorkingDirectory = (a.WorkingDirectory ?? "").Replace('\\', System.IO.Path.DirectorySeparatorChar), UseShellExecute = false });
            var x = XElement.Load(File);
            x.SetElementValue("LastRun", DateTime.Now.ToString("s"));
            x.Save(File);
            return null;
        }
        public void Stop(int flags) { }
        public DateTime NextRunTime
        {
            get
            {
                var t = ((Triggers)Definition.Triggers).FirstOrDefault();
                DateTime d;
                return t != null && DateTime.TryParse(t.StartBoundary, out d) ? d : DateTime.MinValue;
            }
        }
    }

    class TaskFolder : ITaskFolder
    {
        public TaskFolder(string path) { Path = "\\" + path.Trim('\\'); }
        public string Path { get; }
        internal string Dir { get { return System.IO.Path.Combine(new[] { TaskSchedulerClass.Root }.Concat(Path.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries)).ToArray()); } }
        string FileOf(string name) { return System.IO.Path.Combine(Dir, name + ".xml"); }

        public ITaskFolder CreateFolder(string subFolderName, object sddl)
        {
            var f = new TaskFolder(Path.TrimEnd('\\') + "\\" + subFolderName);
            Directory.CreateDirectory(f.Dir);
            return f;
        }

        /// <summary>A folder below this one; throws, as the real one does, when it does not exist.</summary>
        public ITaskFolder GetFolder(string path)
        {
            var f = new TaskFolder(Path.TrimEnd('\\') + "\\" + path.Trim('\\'));
            if (!Directory.Exists(f.Dir)) throw new FileNotFoundException("The system cannot find the file specified.", path);
            return f;
        }

        /// <summary>Throws for a missing task, as the real one does.</summary>
        public IRegisteredTask GetTask(string name)
        {
            if (!File.Exists(FileOf(name))) throw new FileNotFoundException("The system cannot find the file specified.", name);
            return new RegisteredTask { Name = name, File = FileOf(name), Path = Path.TrimEnd('\\') + "\\" + name, Definition = TaskDefinition.FromXml(XElement.Load(FileOf(name))) };
        }

        public IEnumerable GetTasks(int flags)
        {
            return Directory.GetFiles(Dir, "*.xml").Select(f => GetTask(System.IO.Path.GetFileNameWithoutExtension(f))).ToList();
        }

        public void DeleteTask(string name, int flags)
        {
            if (!File.Exists(FileOf(name))) throw new FileNotFoundException("The system cannot find the file specified.", name);
            File.Delete(FileOf(name));
        }

        public IRegisteredTask RegisterTaskDefinition(string path, ITaskDefinition pDefinition, int flags, object userId, object password, _TASK_LOGON_TYPE logonType, object sddl)
        {
            Directory.CreateDirectory(Dir);
            var x = ((TaskDefinition)pDefinition).ToXml();
            x.Add(new XElement("UserId", userId), new XElement("LogonType", logonType));
            x.Save(FileOf(path));
            return GetTask(path);
        }
    }
}
