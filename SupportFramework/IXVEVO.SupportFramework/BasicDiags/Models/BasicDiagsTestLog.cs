using System;
using System.IO;
using System.Windows.Forms;

namespace IXVEVO.BasicDiags.Models
{
    /// <summary>
    /// The test log of a basic diagnostic: appDataFolder\logs\&lt;ProductName&gt;.LOG, where appDataFolder is
    /// ProgramData\&lt;CompanyName&gt;\&lt;ProductName&gt;. The video check reads it back for the event code.
    /// </summary>
    public static class BasicDiagsTestLog
    {
        public static string appDataFolder = (Environment.GetEnvironmentVariable("ProgramData") ?? Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
            + "\\" + Application.CompanyName + "\\" + Application.ProductName;

        private static string LogFile
        {
            get { return appDataFolder + "\\logs\\" + Application.ProductName + ".LOG"; }
        }

        /// <summary>Starts a new, empty log for this run.</summary>
        public static void InitialLogFile()
        {
            try
            {
                Directory.CreateDirectory(appDataFolder + "\\logs");
                File.WriteAllText(LogFile, DateTime.Now + ": " + Application.ProductName + " log started" + Environment.NewLine);
            }
            catch
            {
            }
        }

        public static void WriteLogMessage(string message)
        {
            try
            {
                Directory.CreateDirectory(appDataFolder + "\\logs");
                File.AppendAllText(LogFile, DateTime.Now + ": " + message + Environment.NewLine);
            }
            catch
            {
            }
        }
    }
}
