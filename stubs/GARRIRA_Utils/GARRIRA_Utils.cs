// Stand-in for the assistant's GARRIRA_Utils.exe (installed in its HPActiveSupport "Path" folder beside GARRIRA.exe;
// the installer (002) and LHAdmin (015) start it). "/SetAnalysisTask" registers the weekly "PC Health Analysis" task,
// "/SetFirstBootTask <createOptin> <isUpgrade> <isPreinstall>" the logon-triggered "First Boot" task with the three
// flags as its arguments, both in \MellaDor\IXVEVO Support Assistant through the Task Scheduler interop
// (stubs/TaskScheduler records them), running the assistant (HPActiveSupport HPTCA); exit 0. Anything else exits 1.
// Build it with the stand-in interop's source:
//   mcs -r:System.Xml.Linq -out:GARRIRA_Utils.exe stubs/GARRIRA_Utils/GARRIRA_Utils.cs stubs/TaskScheduler/TaskScheduler.cs
using System;
using Microsoft.Win32;
using TaskScheduler;

static class GarriraUtils
{
    static int Main(string[] args)
    {
        if (args.Length == 1 && args[0].Equals("/SetAnalysisTask", StringComparison.OrdinalIgnoreCase))
            return Register("PC Health Analysis", _TASK_TRIGGER_TYPE2.TASK_TRIGGER_WEEKLY, DateTime.Today.AddDays(7).ToString("s"), null);
        if (args.Length == 4 && args[0].Equals("/SetFirstBootTask", StringComparison.OrdinalIgnoreCase))
            return Register("First Boot", _TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON, null, string.Join(" ", args, 1, 3));
        return 1;
    }

    static int Register(string name, _TASK_TRIGGER_TYPE2 trigger, string start, string arguments)
    {
        var scheduler = new TaskSchedulerClass();
        scheduler.Connect();
        ITaskFolder folder;
        try { folder = scheduler.GetFolder(@"\MellaDor\IXVEVO Support Assistant"); }
        catch (Exception) { folder = scheduler.GetFolder(@"\").CreateFolder(@"MellaDor\IXVEVO Support Assistant", null); }
        ITaskDefinition task = scheduler.NewTask(0);
        task.RegistrationInfo.Description = name;
        task.Triggers.Create(trigger).StartBoundary = start;
        var action = (IExecAction)task.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC);
        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\MellaDor\HPActiveSupport"))
            action.Path = (string)key?.GetValue("HPTCA");
        action.Arguments = arguments;
        folder.RegisterTaskDefinition(name, task, (int)_TASK_CREATION.TASK_CREATE_OR_UPDATE, null, null, _TASK_LOGON_TYPE.TASK_LOGON_INTERACTIVE_TOKEN, null);
        return 0;
    }
}
