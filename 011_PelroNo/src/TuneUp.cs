/*
 * Wraps the registry reads and writes and the restart command used by Program, and declares the
 * advapi32 InitiateSystemShutdown function. The main application path and the Wow6432Node choice
 * both come from the vendor key under HKLM.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;
using Microsoft.Win32;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;

namespace PelroNo
{
    class TuneUp
    {
        [DllImport("advapi32.dll")]
        public static extern bool InitiateSystemShutdown(String Machinename, String Message, long Timeout, int ForceAppsClosed, int RebootAfterShutdown);
        String systemDrive = System.Environment.ExpandEnvironmentVariables("%SystemDrive%");

        /// <summary>
        ///  This method rebboots the system 
        /// </summary>
        public void shutdownSystem()
        {
            // Prefers system32 and falls back to syswow64. /g restarts the machine and then
            // registered applications, /t 000 removes the delay, and all errors are ignored.
            try
            {
                String path = systemDrive + @"\windows\system32\shutdown.exe";

                if (!File.Exists(path))
                {
                    path = systemDrive + @"\windows\syswow64\shutdown.exe";
                }

                if (File.Exists(path))
                {
                    ProcessStartInfo info = new ProcessStartInfo();
                    info.FileName = path;
                    info.Arguments = "/g /t 000";
                    info.WindowStyle = ProcessWindowStyle.Hidden;

                    Process process = new Process();
                    process.StartInfo = info;
                    process.Start();
                    process.WaitForExit();
                }
            }
            catch { }
        }

        private String readRegistryValueHKCU(String key, String value)
        {
            try
            {
                // CreateSubKey creates the key if it is absent. A missing value makes GetValue
                // return null, so ToString throws and the method returns null.
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(key);

                return regKey.GetValue(value).ToString();

            }
            catch (Exception)
            {
            }

            return null;
        }

        internal String readRegistryValueHKLM(String key, String value)
        {
            try
            {
                // OpenSubKey returns null for a missing key, so a missing key or a missing value
                // both end in the catch and yield null.
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(key);

                return regKey.GetValue(value).ToString();
            }
            catch (Exception)
            {
                return null;
            }
        }

        internal void writeRegistryValueHKLM(String subkey, String key, String value)
        {
            try
            {
                // Creates the whole subkey path if needed. Any failure, such as lacking write
                // access to HKLM, is swallowed without a signal.
                RegistryKey regKey = Registry.LocalMachine.CreateSubKey(subkey);

                regKey.SetValue(key, value);
            }
            catch (Exception) { }
        }

        internal static String getMainAppPath()
        {
            // If the vendor key is absent, the null key makes this throw. Callers append
            // "Resources\" directly, so the stored Path needs a trailing backslash.
            Microsoft.Win32.RegistryKey Hp_64 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"Velvito-Calmelix\ZalneTo");
            return (String)Hp_64.GetValue("Path");

        }

        /// <summary>
        /// Returns "Wow6432Node\" or "", so the result fits between "Software\" and the vendor
        /// path.
        /// </summary>
        internal static String set64BitPath()
        {
            try
            {
                String strResult = "";
                if (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Velvito-Calmelix\ZalneTo") != null && Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Velvito-Calmelix\ZalneTo").GetValue("Version", null) != null)
                {
                    strResult = @"Wow6432Node\";
                }
                return strResult;
            }
            catch
            {
                return "";
            }
        }
    }
}
