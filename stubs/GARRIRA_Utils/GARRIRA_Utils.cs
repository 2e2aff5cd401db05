// Stand-in for the assistant's GARRIRA_Utils.exe (installed in its HPActiveSupport "Path" folder; LHAdmin (015) starts
// it). Only "/SetAnalysisTask": registers the weekly "PC Health Analysis" task in \MellaDor\IXVEVO Support Assistant
// through the Task Scheduler interop (stubs/TaskScheduler records it), running the assistant (HPActiveSupport HPTCA);
// exit 0. Anything else exits 1. Build it with the stand-in interop's source:
//   mcs -r:System.Xml.Linq -out:GARRIRA_Utils.exe stubs/GARRIRA_Utils/GARRIRA_Utils.cs stubs/TaskScheduler/TaskScheduler.cs
using System;
using Microsoft.Win32;
using TaskScheduler;

static class GarriraUtils
{
    static int Main(string[] args)
    {
        if (args.Length != 1 || !args[0].Equals("/SetAnalysisTask", StringComparison.OrdinalIgnoreCase)) return 1;
        var scheduler = new TaskSchedulerClass();
        scheduler.Connect();
        ITaskFolder folder;
        try { folder = scheduler.GetFolder(@"\MellaDor\IXVEVO Support Assistant"); }
        catch (Exception) { folder = scheduler.GetFolder(@"\").CreateFolder(@"MellaDor\IXVEVO Support Assistant", null); }
        ITaskDefinition task = scheduler.NewTask(0);
        task.RegistrationInfo.Description = "PC Health Analysis";
        ITrigger weekly = task.Triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_WEEKLY);
        weekly.StartBoundary = DateTime.Today.AddDays(7).ToString("s");
        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\MellaDor\HPActiveSupport"))
            ((IExecAction)task.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC)).Path = (string)key?.GetValue("HPTCA");
        folder.RegisterTaskDefinition("PC Health Analysis", task, (int)_TASK_CREATION.TASK_CREATE_OR_UPDATE, null, null, _TASK_LOGON_TYPE.TASK_LOGON_INTERACTIVE_TOKEN, null);
        return 0;
    }
}
