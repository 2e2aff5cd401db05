using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;

namespace InstallDORDALIO
{
    /// <summary>
    /// Settings of a "Microsoft Signature" image (a clean OEM image type, told by 016's ProductInfo): the patched tray
    /// from the Patch folder beside the installer, update opt-in, no IE network-check plug-in, the logo, simple help.
    /// </summary>
    class PatchSettings
    {
        internal bool CheckIfSignatureImage()
        {
            try
            {
                return new ProductInfo().IsMicrosoftSignature;
            }
            catch (Exception ex)
            {
                Program.LogMessage("Signature image check failed: " + ex.Message);
                return false;
            }
        }

        /// <summary>Puts the patched tray DLL in place of the installed one and registers it.</summary>
        internal void PatchSystemTray()
        {
            string patch = Application.StartupPath + "\\Patch\\GARRIRATaskbar.dll";
            string tray = Program.InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll";
            if (File.Exists(patch))
            {
                File.Copy(patch, tray, true);
                InstallTasks.RegisterDll(tray);
            }
        }

        /// <summary>Updates are installed without asking (HPHC "Install"="1").</summary>
        internal void SetUpdatesInstallOptin()
        {
            Registry.LocalMachine.CreateSubKey("Software\\" + Program.InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC").SetValue("Install", "1");
        }

        /// <summary>Unregisters the network check's Internet Explorer plug-in (007's NorlaFenPlugin).</summary>
        internal void UnregisterNetworkCheckIEPlugin()
        {
            foreach (string dll in new[] { "NorlaFenPlugin.dll", "NorlaFenPluginx64.dll" })
            {
                string file = Program.InstallSettings.getResourcesPath() + "\\NorlaFen\\" + dll;
                if (!File.Exists(file))
                    continue;
                try
                {
                    Process p = Process.Start(new ProcessStartInfo("regsvr32.exe", "/u /s \"" + file + "\"") { UseShellExecute = false, CreateNoWindow = true });
                    p.WaitForExit();
                    Program.LogMessage("Unregistering DLL: " + file + " Exit Code: " + p.ExitCode);
                }
                catch (Exception ex)
                {
                    Program.LogMessage("Error unregistering DLL: " + file + " " + ex.Message);
                }
            }
        }

        /// <summary>Writes the embedded HPLogo.png into the resources.</summary>
        internal void ExtractHPLogo()
        {
            using (Stream logo = Assembly.GetExecutingAssembly().GetManifestResourceStream("InstallDORDALIO.HPLogo.png"))
            using (FileStream file = File.Create(Program.InstallSettings.getResourcesPath() + "\\HPLogo.png"))
                logo.CopyTo(file);
        }

        /// <summary>Help and Support opens in its simple mode.</summary>
        internal void SetSimpleModeHelpandSupport()
        {
            Registry.LocalMachine.CreateSubKey(HelpAndSupport.KeyPath).SetValue("SimpleMode", "1");
        }
    }
}
