using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

namespace InstallDORDALIO
{
    /// <summary>
    /// The assistant's place in Windows Help and Support: its keys (HKLM\Software\[Wow6432Node\]Velvito-Calmelix\
    /// HelpAndSupport) and the help content updater.
    /// </summary>
    class HelpAndSupport
    {
        internal static string KeyPath
        {
            get { return "Software\\" + Program.InstallSettings.str64RegPath + "Velvito-Calmelix\\HelpAndSupport"; }
        }

        /// <summary>Removes what an earlier install set, before the new one sets it again.</summary>
        internal static void CleanupHSC()
        {
            Registry.LocalMachine.DeleteSubKeyTree(KeyPath, false);
            Program.LogMessage("Help and Support settings removed: " + KeyPath);
        }

        /// <summary>Windows 8: Help and Support opens the vendor's customized help.</summary>
        internal static void SetHelpCustomzedKeyForWin8()
        {
            Registry.LocalMachine.CreateSubKey(KeyPath).SetValue("Customized", "1");
        }

        /// <summary>Windows 7: the "ask for help" (escalation) page of Help and Support starts the assistant.</summary>
        internal static void SetNewEscPageKeys()
        {
            Registry.LocalMachine.CreateSubKey(KeyPath).SetValue("EscPage", Program.InstallSettings.getMainAppPath() + "GARRIRA.exe");
        }

        /// <summary>Runs HPHelpUpdater.exe from the resources; its exit code, or -1 when it cannot run.</summary>
        internal static int RunHelpUpdater(string resPath)
        {
            try
            {
                Process p = Process.Start(new ProcessStartInfo(resPath + "\\HPHelpUpdater.exe") { CreateNoWindow = true, WindowStyle = ProcessWindowStyle.Hidden });
                p.WaitForExit();
                Program.LogMessage("Executing: " + resPath + "\\HPHelpUpdater.exe");
                return p.ExitCode;
            }
            catch (Exception ex)
            {
                Program.LogMessage("HPHelpUpdater.exe not run: " + ex.Message);
                return -1;
            }
        }
    }
}
