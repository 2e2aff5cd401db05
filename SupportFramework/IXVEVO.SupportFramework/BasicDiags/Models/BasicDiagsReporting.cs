using System;
using System.Diagnostics;
using System.Reflection;
using IXVEVO.SupportFramework.GARRIRAReporting;
using Microsoft.Win32;

namespace IXVEVO.BasicDiags.Models
{
    /// <summary>
    /// Paths, test-mode defect codes and the usage report of a basic diagnostic.
    /// </summary>
    public static class BasicDiagsReporting
    {
        /// <summary>"Wow6432Node\" where the 32-bit registry view exists (64-bit Windows), else "".</summary>
        private static string Wow
        {
            get { return Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node") != null ? "Wow6432Node\\" : ""; }
        }

        internal static string TestKeyPath
        {
            get { return "Software\\" + Wow + "Velvito-Calmelix\\CPSS\\ActiveCheck"; }
        }

        /// <summary>
        /// The defect code a test-mode run simulates: the test key's value named after the resource, or "".
        /// </summary>
        public static string GetSimulatedDefectCode(string resourceName)
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(TestKeyPath);
            return rk == null ? string.Empty : Convert.ToString(rk.GetValue(resourceName, string.Empty));
        }

        /// <summary>The Support Assistant's folder (HPActiveSupport "Path"), or "" when it is not installed.</summary>
        public static string GetDORDALIOPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + Wow + "MellaDor\\HPActiveSupport");
            return rk == null ? string.Empty : Convert.ToString(rk.GetValue("Path", string.Empty));
        }

        /// <summary>The folder of the running program, without a trailing separator.</summary>
        public static string GetAppPath()
        {
            return AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/');
        }

        /// <summary>
        /// Sends the usage record of a run (a0 name, a1 version, a2 0, a3 launch point, a4 duration, a5 result)
        /// through the framework's reporting, which keeps it only when the user opted in. Returns the send error.
        /// </summary>
        public static string sendReportData(string appName, string result)
        {
            Assembly entry = Assembly.GetEntryAssembly() ?? typeof(BasicDiagsReporting).Assembly;
            TimeSpan elapsed = DateTime.Now - Process.GetCurrentProcess().StartTime;
            string[] values =
            {
                appName, entry.GetName().Version.ToString(), "0", "0",
                string.Format("{0:00}.{1:00}.{2:00}.{3:00}", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds), result
            };
            ApplicationData appData = new ApplicationData();
            for (int i = 0; i < values.Length; i++)
                appData.addProperty(new _Property { Type = "a", Index = i, Value = values[i] });
            Reporting reporting = new Reporting();
            reporting.sendReport(appData, 0);
            return reporting.getSendError();
        }
    }
}
