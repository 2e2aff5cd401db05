using System;
using Microsoft.Win32;

namespace IXVEVO.SupportFramework.Common.AppProperties
{
    /// <summary>
    /// Machine facts shared by the suite's programs, read from the HPActiveSupport key that the installer writes.
    /// </summary>
    public static class SharedCommon
    {
        /// <summary>
        /// "Wow6432Node\" when the suite's keys live in the 32-bit view of a 64-bit system, else "": the redirected
        /// HPActiveSupport key with a Version value decides, then PROCESSOR_ARCHITECTURE.
        /// </summary>
        public static string Set64BitPath()
        {
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport");
                if (key != null && key.GetValue("Version", null) != null)
                {
                    return @"Wow6432Node\";
                }
                return Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE").Contains("64") ? @"Wow6432Node\" : "";
            }
            catch
            {
                return "";
            }
        }

        internal static string ReadSetting(string subKey, string name)
        {
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + @"MellaDor\HPActiveSupport" + subKey);
                return key == null ? "" : Convert.ToString(key.GetValue(name, ""));
            }
            catch
            {
                return "";
            }
        }

        /// <summary>The product line name, e.g. "Pavilion dv" (HPActiveSupport ProductLine).</summary>
        public static string ProductLine
        {
            get { return ReadSetting("", "ProductLine"); }
        }
    }
}
