using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

namespace IXVEVO.BasicDiags.Models
{
    /// <summary>
    /// Base of a basic diagnostic that the framework's BasicDiagsWindow runs (the model is handed over in
    /// Application.Properties["diagObj"]). The result lives in the static TCResults; the processing screen sets it to
    /// INCOMPLETE on Cancel and listens to DiagStatusUpdated for the result.
    /// </summary>
    public abstract class BasicDiagsModelBase
    {
        public static BasicDiagsResultsData TCResults = new BasicDiagsResultsData();
        public static string errorCode = string.Empty;
        public string resourceName = string.Empty;

        public event EventHandler DiagStatusUpdated;

        public abstract void RunDiagnostic();
        public abstract int GetDiagDuration();
        public abstract string GetShortDiagCode();
        public abstract void IssueGarriraException(Exception exMsg);
        public abstract void WriteLoggerMsg(string exMsg);

        /// <summary>
        /// Runs the diagnostic for the processing screen. An exception that leaves it (its tool cannot start) ends the
        /// run as the models end a failure: logged and issued, result FAIL handed to the screen, usage report "1".
        /// </summary>
        public void Run()
        {
            try
            {
                RunDiagnostic();
            }
            catch (Exception e)
            {
                WriteLoggerMsg("Error the Process Start call: " + e.Message);
                IssueGarriraException(e);
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.FAIL;
                ProcessErrorCode(string.Empty);
                errorCode = "1";
                BasicDiagsTestLog.WriteLogMessage("Object Reporting: " + BasicDiagsReporting.sendReportData(resourceName, errorCode));
            }
        }

        /// <summary>Hands the result in TCResults to the screen.</summary>
        public void UpdateDiagStatus()
        {
            EventHandler handler = DiagStatusUpdated;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        /// <summary>Hands a failure with its defect code to the screen.</summary>
        public void ProcessErrorCode(string code)
        {
            TCResults.DefectCode = code ?? string.Empty;
            UpdateDiagStatus();
        }

        /// <summary>Keeps the defect code of the run and returns it.</summary>
        public static string GetErrorCode(string code)
        {
            errorCode = code ?? string.Empty;
            return errorCode;
        }

        /// <summary>
        /// Test mode is on when HKLM\Software\[Wow6432Node\]Velvito-Calmelix\CPSS\ActiveCheck "debug" is "true".
        /// </summary>
        public static bool GetTestModeSetting()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey(BasicDiagsReporting.TestKeyPath);
            return rk != null && (rk.GetValue("debug") as string) == "true";
        }

        /// <summary>
        /// Runs a vendor tool (from the program's folder, else by name on the path) and returns its output.
        /// </summary>
        public static string RunDiagTest(string exeName, string args)
        {
            string exe = BasicDiagsReporting.GetAppPath() + "\\" + exeName;
            ProcessStartInfo info = new ProcessStartInfo(File.Exists(exe) ? exe : exeName, args);
            info.UseShellExecute = false;
            info.CreateNoWindow = true;
            info.RedirectStandardOutput = true;
            using (Process p = Process.Start(info))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }
    }
}
