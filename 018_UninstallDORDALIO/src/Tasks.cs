using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

namespace UninstallDORDALIO
{
    /// <summary>
    /// The uninstaller's removal steps: product code lookup, tray, processes, resources, MSI products, shortcuts, files.
    /// </summary>
    static class Tasks
    {
        private static csSettings settings = Program.UninstallSettings;

        /// <summary>
        /// The MSI product code of the assistant: the Uninstall key whose DisplayName is "IXVEVO Support Assistant".
        /// Null when it is not registered.
        /// </summary>
        internal static string getProductGuid()
        {
            RegistryKey uninstall = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + settings.str64RegPath + "Microsoft\\Windows\\CurrentVersion\\Uninstall");
            if (uninstall != null)
            {
                foreach (string code in uninstall.GetSubKeyNames())
                {
                    RegistryKey product = uninstall.OpenSubKey(code);
                    if (product != null && (product.GetValue("DisplayName", "") as string) == "IXVEVO Support Assistant")
                    {
                        return code;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Hides the assistant's icon in the system tray (GARRIRA "NotifyTray"="0", the setting the tray reads).
        /// </summary>
        internal static void HideTaskBar()
        {
            try
            {
                RegistryKey garrira = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + settings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                if (garrira != null)
                {
                    garrira.SetValue("NotifyTray", "0");
                }
            }
            catch (Exception exc)
            {
                Program.LogMessage("Exception in HideTaskBar: " + exc.Message);
            }
        }

        /// <summary>
        /// Ends a health check that may be running: the processes started from the Health Check folder.
        /// </summary>
        internal static void CancelPossibleHealthCheck()
        {
            killProcessesIn(settings.getHCAppPath());
        }

        /// <summary>
        /// Ends the processes running from the Support Framework and Health Check folders, so their files can go.
        /// </summary>
        internal static void KillProcessesInGARRIRAFolder()
        {
            killProcessesIn(settings.getMainAppPath());
            killProcessesIn(settings.getHCAppPath());
        }

        private static void killProcessesIn(string folder)
        {
            folder = folder.Replace('\\', Path.DirectorySeparatorChar);
            foreach (Process process in Process.GetProcesses())
            {
                try
                {
                    if (process.Id != Process.GetCurrentProcess().Id
                        && process.MainModule.FileName.StartsWith(folder, StringComparison.OrdinalIgnoreCase))
                    {
                        Program.LogMessage("Ending process " + process.MainModule.FileName);
                        process.Kill();
                        process.WaitForExit();
                    }
                }
                catch (Exception)
                {
                    // processes of other users or already gone
                }
            }
        }

        internal static void UnRegisterDll(string dllPath)
        {
            Program.LogMessage("Unregistering " + dllPath + ", exit code: " + run("regsvr32.exe", "/u /s \"" + dllPath + "\""));
        }

        /// <summary>
        /// Removes the stand-alone resources: each file in the Resources\Install folder holds a quoted command line that
        /// removes one of them (the same files the installer runs before it installs).
        /// </summary>
        internal static void uninstallResources()
        {
            string installResourcesPath = settings.getMainAppPath() + "Resources\\Install";
            if (!Directory.Exists(installResourcesPath))
            {
                Program.LogMessage("No stand-alone resources were found in path: " + installResourcesPath);
                return;
            }
            foreach (string file in Directory.GetFiles(installResourcesPath))
            {
                string commandLine = File.ReadAllText(file);
                string[] parts = commandLine.Split('"');
                if (parts.Length > 1)
                {
                    string arguments = parts.Length > 2 ? commandLine.Substring(commandLine.IndexOf('"', commandLine.IndexOf('"') + 1) + 1).Trim() : "";
                    Program.LogMessage("Executing: " + parts[1] + " " + arguments + ", exit code: " + run(parts[1], arguments));
                }
            }
        }

        /// <summary>
        /// Removes the other MSI products of the suite (the old ActiveCheck packages the installer also removes).
        /// </summary>
        internal static void remOtherMSI()
        {
            foreach (string code in new[] { "{669D4A35-146B-4314-89F1-1AC3D7B88367}", "{254C37AA-6B72-4300-84F6-98A82419187E}",
                                            "{228C6B46-64E2-404E-898A-EF0830603EF4}", "{6F340107-F9AA-47C6-B54C-C3A19F11553F}" })
            {
                remProduct(code);
            }
        }

        /// <summary>
        /// msiexec /x of the product; its exit code (1 when msiexec cannot be started).
        /// </summary>
        internal static int remProduct(string strProductCode)
        {
            int exitCode = run(Environment.GetEnvironmentVariable("windir") + "\\system32\\msiexec.exe", "/x \"" + (strProductCode ?? "").Replace("\"", "") + "\" /qn");
            Program.LogMessage("Removing product " + strProductCode + ", exit code: " + exitCode);
            return exitCode;
        }

        /// <summary>
        /// Deletes the assistant's shortcuts that the installer creates: on the desktop and in the Start menu.
        /// </summary>
        internal static void RemoveDORDALIOShortcuts()
        {
            string startMenu = Environment.GetEnvironmentVariable("programdata") + "\\Microsoft\\Windows\\Start Menu\\Programs\\";
            deleteFile(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + "\\IXVEVO Support Assistant.lnk");
            deleteFile(startMenu + "IXVEVO\\IXVEVO Support Assistant.lnk");
            deleteFile(startMenu + "IXVEVO Help and Support\\IXVEVO Support Assistant.lnk");
        }

        /// <summary>
        /// Unregisters the tray (GARRIRATaskbar.dll) and removes its files, unless an upgrade keeps the tray.
        /// </summary>
        internal static void UnregisterTaskbar(bool removeSystemTray)
        {
            if (removeSystemTray)
            {
                string trayFolder = settings.getMainAppPath() + "Resources\\GARRIRAMessenger";
                UnRegisterDll(trayFolder + "\\GARRIRATaskbar.dll");
                deleteFiles(trayFolder);
            }
        }

        /// <summary>
        /// Deletes the files matching the pattern in the folder (read-only ones too).
        /// </summary>
        internal static void deleteFiles(string strPath, string fileType)
        {
            try
            {
                foreach (FileInfo file in new DirectoryInfo(strPath).GetFiles(fileType))
                {
                    deleteFile(file.FullName);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Deletes the folder with everything in it.
        /// </summary>
        internal static void deleteFiles(string strPath)
        {
            try
            {
                if (Directory.Exists(strPath))
                {
                    foreach (string file in Directory.GetFiles(strPath, "*", SearchOption.AllDirectories))
                    {
                        File.SetAttributes(file, FileAttributes.Normal);
                    }
                    Directory.Delete(strPath, true);
                    Program.LogMessage("Deleted folder " + strPath);
                }
            }
            catch (Exception exc)
            {
                Program.LogMessage("Exception deleting " + strPath + ": " + exc.Message);
            }
        }

        internal static void deleteFile(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    File.SetAttributes(path, FileAttributes.Normal);
                    File.Delete(path);
                }
            }
            catch (Exception)
            {
            }
        }

        private static int run(string fileName, string arguments)
        {
            try
            {
                ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
                info.UseShellExecute = false;
                info.CreateNoWindow = true;
                info.WindowStyle = ProcessWindowStyle.Hidden;
                Process process = Process.Start(info);
                process.WaitForExit();
                return process.ExitCode;
            }
            catch (Exception exc)
            {
                Program.LogMessage("Could not run " + fileName + ": " + exc.Message);
                return 1;
            }
        }
    }
}
