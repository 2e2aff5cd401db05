using System;
using Microsoft.Win32;

namespace UninstallDORDALIO
{
    /// <summary>
    /// Removes what the older assistant (ASL) left behind: its RunOnce entries and its Start-menu shortcuts.
    /// </summary>
    static class removeASL
    {
        /// <summary>
        /// Deletes the RunOnce values that start a program from the suite's MellaDor\IXVEVO folders.
        /// </summary>
        internal static void deleteRunOnceKeys()
        {
            try
            {
                RegistryKey runOnce = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + Program.UninstallSettings.str64RegPath + "Microsoft\\Windows\\CurrentVersion\\RunOnce", true);
                if (runOnce != null)
                {
                    foreach (string name in runOnce.GetValueNames())
                    {
                        if (runOnce.GetValue(name, "").ToString().IndexOf("MellaDor\\IXVEVO", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            Program.LogMessage("Deleting RunOnce value " + name);
                            runOnce.DeleteValue(name, false);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Program.LogMessage("Exception in deleteRunOnceKeys: " + exc.Message);
            }
        }

        /// <summary>
        /// Deletes the shortcuts in the Start menu's IXVEVO folder ("Common Programs"\IXVEVO), where ASL kept them.
        /// </summary>
        internal static void deleteShortCuts()
        {
            try
            {
                RegistryKey shellFolders = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer\\Shell Folders");
                string commonPrograms = shellFolders == null ? null : shellFolders.GetValue("Common Programs") as string;
                if (!string.IsNullOrEmpty(commonPrograms))
                {
                    Tasks.deleteFiles(commonPrograms + "\\IXVEVO", "*.lnk");
                }
            }
            catch (Exception exc)
            {
                Program.LogMessage("Exception in removeASL.deleteShortCuts: " + exc.Message);
            }
        }
    }
}
