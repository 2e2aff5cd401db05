using System;
using System.IO;
using System.Reflection;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// The framework's debug log: each message is appended, with a time stamp, to
    /// ProgramData\MellaDor\IXVEVO Support Framework\Logs\&lt;program&gt;.log. A failure to write drops the message.
    /// </summary>
    public class DebugLogger
    {
        internal static string LogFolder
        {
            get
            {
                string data = Environment.GetEnvironmentVariable("ProgramData") ?? Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                return Path.Combine(data, "MellaDor", "IXVEVO Support Framework", "Logs");
            }
        }

        public void LogMessage(string message)
        {
            try
            {
                Assembly entry = Assembly.GetEntryAssembly();
                Directory.CreateDirectory(LogFolder);
                File.AppendAllText(Path.Combine(LogFolder, (entry == null ? "SupportFramework" : entry.GetName().Name) + ".log"),
                    DateTime.Now + ": " + message + Environment.NewLine);
            }
            catch
            {
            }
        }
    }
}
