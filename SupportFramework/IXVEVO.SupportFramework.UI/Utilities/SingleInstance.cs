using System.Diagnostics;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    /// <summary>
    /// One copy of a program at a time: another process of the same name is already running.
    /// </summary>
    public static class SingleInstance
    {
        public static bool isTaskRunning()
        {
            Process current = Process.GetCurrentProcess();
            return Process.GetProcessesByName(current.ProcessName).Length > 1;
        }
    }
}
