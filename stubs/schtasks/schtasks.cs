// Stand-in for Windows' schtasks.exe on the tasks that the Task Scheduler stand-in (stubs/TaskScheduler) records:
// "/End /TN <\folder\name>" exits 0 when the task exists (nothing runs here), "/Delete /TN <\folder\name> /F" deletes
// it, "/Run /TN <folder\name>" starts its programs now (010); a missing task or folder exits 1, as schtasks does.
// Installed by stubs/env.sh as %windir%\system32\schtasks.exe (built together with stubs/TaskScheduler/TaskScheduler.cs),
// where the uninstaller (018) starts it.
using System;
using TaskScheduler;

static class SchTasks
{
    static int Main(string[] args)
    {
        int tn = Array.FindIndex(args, a => a.Equals("/TN", StringComparison.OrdinalIgnoreCase));
        if (tn < 0 || tn + 1 >= args.Length) return 1;
        string path = args[tn + 1].TrimEnd('\\');
        int cut = path.LastIndexOf('\\');
        try
        {
            var scheduler = new TaskSchedulerClass();
            scheduler.Connect();
            ITaskFolder folder = scheduler.GetFolder(cut > 0 ? path.Substring(0, cut) : "\\");
            string name = path.Substring(cut + 1);
            if (args[0].Equals("/Delete", StringComparison.OrdinalIgnoreCase)) folder.DeleteTask(name, 0);
            else if (args[0].Equals("/Run", StringComparison.OrdinalIgnoreCase)) folder.GetTask(name).Run(null);
            else folder.GetTask(name);
            return 0;
        }
        catch (Exception)
        {
            return 1;
        }
    }
}
