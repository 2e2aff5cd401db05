/*
 * Carries out the installer's individual setup and cleanup steps. These include running child
 * installers and helpers through msiexec, regsvr32 and bundled executables, writing and deleting
 * registry keys, copying files into ProgramData and Program Files, granting the built-in Users
 * group access, and creating or removing shortcuts. performInstallerTask maps a RunTasks value
 * onto one private step, while the internal helpers are also called on their own by other code.
 * Paths are built on each call from Program.InstallSettings, environment variables and the
 * registry; set64BitPath and getToolsPath switch to the 32-bit registry view and Program Files
 * folder when is64BitSystem is true. Most steps catch their own exceptions and report through
 * Program.LogMessage, so failures are logged rather than thrown.
 */
using System;
using System.Security;
using System.IO;
using System.Diagnostics;
using System.Xml;
using System.Management;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Reflection;
using System.Threading;

namespace InstallDORDALIO
{
    /// <summary>
    /// Every member is static and the class has no fields, so each method reads its paths and flags
    /// afresh from Program, Program.InstallSettings, the environment and the registry on every
    /// call.
    /// </summary>
    class InstallTasks
    {
        /// <summary>
        /// Steps that performInstallerTask can dispatch. Each value selects one branch there, and
        /// InstallResources is the only value that runs two private steps in sequence.
        /// </summary>
        internal enum RunTasks
        {
            InstallCeement,
            InstallHelpSupportPre,
            InstallHelpSupportPost,
            RemoveASL,
            RemoveDORDALIO40,
            RemoveALL,
            InstallACLM,
            InstallResources,
            RemoveStandAloneResources,
            InstallTaskBar
        }

        /// <summary>
        /// Delete InstallShield's install info to allow it to install after uninstalling.
        /// </summary>
        /// <param name="strProductCode"></param>
        internal static void remInstallShieldMess(string strProductCode)
        {
            try
            {
                // A null or empty argument falls back to the product GUID from the install
                // settings; if that is also empty, the method does nothing.
                if (string.IsNullOrEmpty(strProductCode))
                {
                    strProductCode = Program.InstallSettings.ProductGuid;
                }
                if (!string.IsNullOrEmpty(strProductCode))
                {
                    RegistryKey Install;
                    // The product's subkey is probed read-only first, so the parent key is opened
                    // for writing only when there is something to delete; DeleteSubKey would throw
                    // on a missing subkey. On a 64-bit system set64BitPath inserts Wow6432Node\,
                    // giving SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\...
                    // as the path.
                    if (Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information\" + strProductCode) != null)
                    {
                        Install = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information", true);
                        Install.DeleteSubKey(strProductCode);
                    }

                    // The cached installation-information folder is looked up under the Program
                    // Files folder that matches the registry view used above: programfiles
                    // normally, programfiles(x86) when set64BitPath reports a 64-bit system.
                    string installShieldInfoDir = Environment.GetEnvironmentVariable("programfiles");
                    if (set64BitPath() != "")
                    {
                        installShieldInfoDir = Environment.GetEnvironmentVariable("programfiles(x86)");
                    }
                    installShieldInfoDir = installShieldInfoDir + @"\Installshield Installation Information\" + strProductCode;
                    if (Directory.Exists(installShieldInfoDir))
                    {
                        // The recursive delete removes the folder and everything in it. A failure
                        // here or in the registry step lands in the catch below and is only
                        // logged.
                        Directory.Delete(installShieldInfoDir, true);
                        Program.LogMessage("Deleted directory: " + installShieldInfoDir);
                        Program.LogMessage("");
                    }
                }

            }
            catch (Exception ex)
            {
                Program.LogMessage("Error deleting directory: ..\\Installshield Installation Information\\" + strProductCode + " Error: " + ex.Message);
                Program.LogMessage("");
            }
        }

        /// <summary>
        /// Adds new key for SharedDLLs for uninstallation
        /// </summary>
        internal static void setSharedUninstall()
        {
            try
            {
                // SharedDLLs values are shared-file reference counts keyed by full path, and here
                // the uninstaller under getToolsPath is recorded with a count of 2. If the key
                // cannot be opened, the null result makes SetValue throw and the error is logged.
                RegistryKey SharedDLLs = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"Microsoft\Windows\CurrentVersion\SharedDLLs", true);
                SharedDLLs.SetValue(getToolsPath() + "UninstallDORDALIO.exe", 2);
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occurred");
                Program.LogMessage(ex.Message);
                Program.LogMessage("");
            }
        }

        internal static void removeSupportFromStartMenu()
        {
            try
            {
                // Edits the AddRemoveNames string value under FileAssociation. Nothing happens
                // when the key or the value is absent or empty, and any failure is swallowed by
                // the empty catch.
                RegistryKey FileAssociation = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\FileAssociation", true);
                if (FileAssociation != null)
                {
                    string value = (string)FileAssociation.GetValue("AddRemoveNames", "");
                    if (!string.IsNullOrEmpty(value))
                    {
                        // String.Replace removes every occurrence, so "Support;Tools;" becomes
                        // "Tools;"; an entry only matches when it carries the trailing semicolon.
                        FileAssociation.SetValue("AddRemoveNames", value.Replace("Support;", ""));
                    }
                }
            }
            catch { }
        }

        internal static void installWarrantyExe()
        {
            try
            {
                // Runs the bundled HPWSDInstall.exe from the installer's own folder with /s and
                // blocks until it exits. Its exit code is not read, and a start failure, such as
                // the file being absent, is silently ignored.
                Process p = new Process();
                p.StartInfo.Arguments = @"/s";
                p.StartInfo.FileName = Application.StartupPath + @"\HPWSDInstall.exe";
                p.StartInfo.CreateNoWindow = true;
                p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                p.Start();
                p.WaitForExit();
            }
            catch { }
        }

        internal static void deleteWHNSetupShortcut()
        {
            try
            {
                // The shortcut path is built under the all-users Programs folder returned by
                // getStartUpPath. A missing shortcut is simply skipped, and errors are swallowed.
                string strLnkPath = getStartUpPath() + "\\IXVEVO\\";
                string strLnkName = "Wireless Home Network Setup";
                string strLnkFilePath = strLnkPath + strLnkName + ".lnk";
                if (File.Exists(strLnkFilePath))
                {
                    File.Delete(strLnkFilePath);
                }

            }
            catch { }
        }
        
        /// <summary>
        /// Deletes all of the shortcuts the user can see on start menu
        /// </summary>
        internal static void deleteShortCuts()
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // Shortcut names come from the embedded ASLInstallLoc XML resource. The text of
                // each child node in a named section is taken as a .lnk file name inside the
                // product folder of the all-users Programs menu.
                xmlDoc.LoadXml(InstallDORDALIO.Properties.Resources.ASLInstallLoc.ToString());
                string strValue = "";
                string strLnkPath = getStartUpPath() + "\\IXVEVO\\";
                string strLnkName = "";
                string strLnkFilePath = "";
                // get all lang ..
                string strLang = Program.InstallSettings.getAslLanguage();

                // The four loops differ only in section name. If SelectSingleNode finds no such
                // section it returns null, and the resulting exception ends the whole method
                // through the empty catch, so any later sections are not processed.
                foreach (XmlNode node in xmlDoc.DocumentElement.SelectSingleNode("HPBC").ChildNodes)
                {
                    strValue = node.InnerText;
                    strLnkName = strValue;
                    strLnkFilePath = strLnkPath + strLnkName + ".lnk";
                    if (File.Exists(strLnkFilePath))
                    {
                        File.Delete(strLnkFilePath);
                    }
                }
                foreach (XmlNode node in xmlDoc.DocumentElement.SelectSingleNode("HPHC").ChildNodes)
                {
                    strValue = node.InnerText;
                    strLnkName = strValue;
                    strLnkFilePath = strLnkPath + strLnkName + ".lnk";
                    if (File.Exists(strLnkFilePath))
                    {
                        File.Delete(strLnkFilePath);
                    }
                }
                foreach (XmlNode node in xmlDoc.DocumentElement.SelectSingleNode("HPSI").ChildNodes)
                {
                    strValue = node.InnerText;
                    strLnkName = strValue;
                    strLnkFilePath = strLnkPath + strLnkName + ".lnk";
                    if (File.Exists(strLnkFilePath))
                    {
                        File.Delete(strLnkFilePath);
                    }
                }
                foreach (XmlNode node in xmlDoc.DocumentElement.SelectSingleNode("HPHNC").ChildNodes)
                {
                    strValue = node.InnerText;
                    strLnkName = strValue;
                    strLnkFilePath = strLnkPath + strLnkName + ".lnk";
                    if (File.Exists(strLnkFilePath))
                    {
                        File.Delete(strLnkFilePath);
                    }
                }

            }
            catch { }
        }

        /// <summary>
        /// Deletes the desktop icon
        /// </summary>
        internal static void DeleteDesktopIcon()
        {
            try
            {
                // %public% expands to the shared Public profile, so only the desktop shortcut
                // stored there is removed. A failure is logged rather than thrown.
                string publicDesktopPath = Environment.ExpandEnvironmentVariables(@"%public%\Desktop\IXVEVO Support Assistant.lnk");
                if (File.Exists(publicDesktopPath))
                    File.Delete(publicDesktopPath);
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured in DeleteDesktopIcon: " + ex.Message);
            }
        }
        private static string getStartUpPath()
        {
            try
            {
                // Reads the all-users Programs folder from the Shell Folders key. If the key
                // cannot be opened, the catch returns an empty string; if only the value is
                // missing, the cast yields null.
                RegistryKey Shell_Folders = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders");
                return (string)Shell_Folders.GetValue("Common Programs");
            }
            catch 
            {
                return "";
            }
        }

        /// <summary>
        /// Registers the passed in DLL
        /// </summary>
        /// <param name="dllPath">Path to DLL</param>
        internal static void RegisterDll(string dllPath)
        {
            // The process is configured outside the try block, so only starting, waiting and
            // logging are guarded.
            Process reg = new Process();
            reg.StartInfo.FileName = "regsvr32.exe";
            reg.StartInfo.UseShellExecute = false;
            reg.StartInfo.CreateNoWindow = true;
            try
            {
                // /s suppresses regsvr32's dialogs. The path is wrapped in quotes so a path
                // containing spaces, such as one under Program Files, stays a single argument.
                reg.StartInfo.Arguments = " /s \"" + dllPath + "\"";
                reg.Start();
                reg.WaitForExit();

                // ExitCode is read before Close releases the process resources. regsvr32 returns 0
                // on success, and the value is only logged, never returned to the caller.
                int exitCode = reg.ExitCode;       //Storing exit code for future diagnostics.
                reg.Close();

                Program.LogMessage("Registering DLL: " + reg.StartInfo.FileName + " " + reg.StartInfo.Arguments);
                Program.LogMessage("Exit Code: " + exitCode.ToString());
                Program.LogMessage("");
            }
            catch (Exception ex)
            {
                Program.LogMessage("Erro occured Registering DLL: \"" + dllPath + "\"");
                Program.LogMessage("Message: " + ex.Message);
                Program.LogMessage("");
            }
        }

        /// <summary>
        /// This method waits for MSI to be done uinstalling before we call into it ourselves.
        /// </summary>
        /// <returns>True when MSI is not busy</returns>
        internal static bool WaitForMSIMutexAvailability()
        {
            // Polls once per second while the Windows Installer execution mutex exists and gives
            // up after about 30 minutes. The caller gets true only if the mutex is absent at the
            // final check.
            Stopwatch sw = new Stopwatch();
            sw.Start();

            while (IsMsiRunning())
            {
                Program.LogMessage("msi Mutex not available, sleeping 1 second");
                Thread.Sleep(1000);

                // Will exit if unable to get available in 30 min.
                if (sw.Elapsed.Minutes >= 30)
                {
                    // Elapsed.Minutes is the minutes component, so the check first holds at 30:00
                    // elapsed; with one-second sleeps that is roughly 1,800 polls.
                    break;
                }
            }
            sw.Stop();

            // A fresh check decides the result. After a timeout it normally still finds the mutex
            // and returns false; when the loop ended because the mutex vanished, it returns true
            // unless another installation has taken the mutex in between.
            return !IsMsiRunning();
        }

        private static bool IsMsiRunning()
        {
            bool running = false;
            try
            {
                // Global\_MSIExecute is the named mutex Windows Installer holds while an
                // installation runs. OpenExisting succeeds only when it exists, and the using
                // block releases the handle at once; any exception, whether the mutex is missing
                // or access is denied, leaves the result false.
                using (Mutex msiMutex = Mutex.OpenExisting(@"Global\_MSIExecute"))
                {
                    running = true;
                }
            }
            catch (Exception)
            {
            }
            return running;
        }

        private static string getToolsPath()
        {
            try
            {
                // On a 64-bit system " (x86)" is appended to the Program Files path, so C:\Program
                // Files becomes C:\Program Files (x86) before the Tools subpath is added. The
                // result ends with a backslash because callers append file names directly.
                string strProgFilesPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                if (is64BitSystem())
                {
                    strProgFilesPath = strProgFilesPath + " (x86)";
                }
                return strProgFilesPath + @"\MellaDor\IXVEVO Health Check\Tools\";
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Gets path to ActiveCheck from registry
        /// </summary>
        /// <returns>path to ActiveCheck</returns>
        internal static string getActiveCheckPath()
        {
            // Reads the 32-bit registry view on 64-bit systems, and there is no catch. A missing
            // key gives a null that throws when read, and a missing Path value returns null.
            // Callers append product_line\ directly, so the stored path is expected to end with a
            // separator.
            RegistryKey crescendoKey = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\CPSS\ActiveCheck");
            return (string)crescendoKey.GetValue(@"Path");
        }

        /// <summary>
        /// Sets the registry path for 64 bit systems
        /// </summary>
        /// <returns>
        /// returns - "Wow6432Node\" if on 64 bit machine
        /// </returns>
        private static string set64BitPath()
        {
            try
            {
                // Returns the Wow6432Node\ segment, trailing backslash included, for splicing
                // between SOFTWARE\ and the rest of a key path. On a 32-bit system the empty
                // string leaves paths such as SOFTWARE\Microsoft\... unchanged.
                string strReturn = "";
                if (is64BitSystem())
                {
                    strReturn = @"Wow6432Node\";
                }
                return strReturn;
            }
            catch
            {
                return "";
            }
        }

        internal static bool is64BitSystem()
        {
            // The test is whether notepad.exe exists in C:\Windows\SysWOW64, a folder present only
            // on 64-bit Windows, so it reflects the operating system rather than this process. It
            // is re-evaluated on every call made through set64BitPath and getToolsPath.
            if (File.Exists(@"c:\windows\syswow64\notepad.exe"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Sets the UUID for ACLM.
        /// </summary>
        internal static void setUUID()
        {
            try
            {
                // getUUID returns an empty string when WMI yields nothing, and that empty value is
                // still written and logged.
                string strUUID = getUUID();
                // CreateSubKey opens the key if it exists or creates it. The key is then reopened
                // for writing to store the UUID string value.
                if (Registry.LocalMachine.CreateSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties") == null)
                {
                    Registry.LocalMachine.CreateSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties");
                }
                Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\System Properties", true).SetValue("UUID", strUUID);
                Program.LogMessage("Setting UUID: " + strUUID);
                Program.LogMessage("");
            }
            catch(Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }

        /// <summary>
        /// Copies the specified files to a location that enables PCAY
        /// </summary>
        internal static void CopyDORDALIOUpdater(bool isUpgrade)
        {
            try
            {
                // The source is the Updater folder under the resources path, and the destination
                // is the Updater7 folder under ProgramData. Only DrariRix.exe is used for the
                // version comparison, but when copying proceeds every file directly in the source
                // folder is copied.
                string from = Program.InstallSettings.getResourcesPath() + "\\Updater\\DrariRix.exe";
                string fromDir = Program.InstallSettings.getResourcesPath() + "\\Updater";
                string to = System.Environment.GetEnvironmentVariable("programdata") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\DrariRix.exe";
                string toDir = System.Environment.GetEnvironmentVariable("programdata") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7";
                bool copyFilesFromInstaller = false;
                if(isUpgrade)
                    copyFilesFromInstaller = false;

                if (File.Exists(to))
                {
                    Version start = new Version(System.Diagnostics.FileVersionInfo.GetVersionInfo(to).FileVersion);
                    Version end = new Version(System.Diagnostics.FileVersionInfo.GetVersionInfo(from).FileVersion);
                    if (start < end)
                    {
                        copyFilesFromInstaller = true;
                    }
                }
                else
                {
                    copyFilesFromInstaller = true;
                }

                if (copyFilesFromInstaller)
                {
                    //copy updater.exe file
                    DirectoryInfo fromFiles = new DirectoryInfo(fromDir);
                    if (!Directory.Exists(toDir))
                    {
                        Directory.CreateDirectory(toDir);
                    }


                    foreach (FileInfo fi in fromFiles.GetFiles())
                    {
                        // Overwrite is true, so older files in the destination are replaced.
                        // Subfolders of the source are not copied because only GetFiles is
                        // enumerated.
                        fi.CopyTo(Path.Combine(toDir, fi.Name), true);
                        Program.LogMessage("Copying: " + fi.FullName + " --> " + Path.Combine(toDir, fi.Name));
                    }
                }
                else
                {
                    Program.LogMessage("No files were copied for Upgrader due to installation being upgraded or same version in programdata.");
                }
                
                Program.LogMessage("");
            }
            catch(Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }

        internal static void CreateTaskForGAFix()
        {
            try
            {
                // Copies DORDALIOObjUtil.exe from the installer folder into the product_line
                // subfolder of the ActiveCheck path, overwriting any existing copy, then launches
                // it hidden. This step does not wait for the process to exit. Every failure,
                // including a missing ActiveCheck key, is silently ignored.
                System.IO.File.Copy(System.Windows.Forms.Application.StartupPath + "\\DORDALIOObjUtil.exe", InstallTasks.getActiveCheckPath() + @"product_line\DORDALIOObjUtil.exe", true);
                ProcessStartInfo processStartInfo = new ProcessStartInfo();
                processStartInfo.FileName = InstallTasks.getActiveCheckPath() + @"product_line\DORDALIOObjUtil.exe";
                processStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                processStartInfo.CreateNoWindow = true;
                Process process = Process.Start(processStartInfo);
            }
            catch { }
        }

        private static ManagementObjectCollection wmiCall(string nSpace, string query)
        {
            try
            {
                // Builds a local WMI scope of root\ followed by the given namespace and runs the
                // query through a searcher. Any failure returns null instead of throwing, so
                // callers must tolerate a null collection.
                ManagementScope globalNamespace = new ManagementScope(@"\\localhost\root\" + nSpace);
                ObjectQuery objQuery = new ObjectQuery(query);

                ManagementObjectSearcher searcher = new ManagementObjectSearcher(globalNamespace, objQuery);
                return searcher.Get();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Gets the UUID from WMI
        /// </summary>
        /// <returns>UUID</returns>
        private static string getUUID()
        {
            string strReturn = "";
            try
            {
                ManagementObjectCollection moc = wmiCall("cimv2", "Select * from Win32_ComputerSystemProduct");

                // If several rows come back, the last row's UUID wins. A null collection or a
                // missing property throws and is absorbed here, leaving the empty string.
                foreach (ManagementObject mo in moc)
                {
                    strReturn = mo["UUID"].ToString();
                }
            }
            catch
            {
            }
            return strReturn;
        }

        /// <summary>
        /// Copy OOBE files into a folder for file info. Used by MOOBE
        /// </summary>
        internal static void CopyOOBEFiles()
        {
            // The staging path is built before the try, under the shared application data folder.
            string stagedir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString() + @"\MellaDor\IXVEVO Registration Service\Staging";
            try
            {
                // Only a preinstall run stages files; otherwise the method returns without
                // touching the disk.
                bool bIsPreinstall = Program.InstallSettings.IsPreinstall();
                if (bIsPreinstall)
                {
                    if (!Directory.Exists(stagedir))
                    {
                        Directory.CreateDirectory(stagedir);
                    }

                    DirectoryInfo di = new DirectoryInfo(stagedir);
                    // Grants the built-in Users group full control on the staging folder.
                    // ObjectInherit and ContainerInherit make files and subfolders created inside
                    // it inherit the rule, and AddAccessRule adds to the existing rules rather
                    // than replacing them.
                    SecurityIdentifier securityID = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
                    DirectorySecurity ds = di.GetAccessControl();
                    ds.AddAccessRule(new FileSystemAccessRule(securityID, FileSystemRights.FullControl, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit , PropagationFlags.None, AccessControlType.Allow));
                    System.IO.Directory.SetAccessControl(stagedir, ds);
                    
                    string sourceDir = Application.StartupPath + @"\OOBE_files";
                    // The OOBE_files source folder is optional, and its absence is not logged.
                    if (Directory.Exists(sourceDir))
                    {
                        InstallUtils.CopyDirectory(sourceDir, stagedir, true);
                    }
                }
            }
            catch(Exception ex)
            {
                Program.LogMessage("exception occurred during copying OOBE files, reason is: " + ex.Message);
            }
        }

        internal static void AddDirectorySecurity()
        {
            try
            {
                // Ensures the messenger status XML exists with both counters at 0.
                // DirectoryInfo.Create first makes the parent folder and does nothing if it
                // already exists.
                string strGARRIRATraySatusPath = System.Environment.GetEnvironmentVariable("programdata") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger\\GARRIRAMsgrStatus.xml";
                FileInfo fil = new FileInfo(strGARRIRATraySatusPath);
                fil.Directory.Create();
                
                // An existing file is left intact, so the state it holds survives a reinstall.
                if (!File.Exists(strGARRIRATraySatusPath))
                {
                    string strXMLData = "<?xml version='1.0' encoding='utf-8' standalone='yes'?>" + System.Environment.NewLine +
                                            "<Status>" + System.Environment.NewLine +
                                            "<RestState>0</RestState>" + System.Environment.NewLine +
                                            "<PendingRequest>0</PendingRequest>" + System.Environment.NewLine +
                                            "</Status>";

                    File.WriteAllText(strGARRIRATraySatusPath, strXMLData);
                }

                FileInfo fl = new FileInfo(strGARRIRATraySatusPath);
                // Users get full control on the file whether it is new or already existed. A rule
                // on a file takes no inheritance flags, and all errors are ignored.
                SecurityIdentifier securityID = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
                FileSecurity fileSecurity = fl.GetAccessControl();
                fileSecurity.AddAccessRule(new FileSystemAccessRule(securityID, FileSystemRights.FullControl, AccessControlType.Allow));
                fl.SetAccessControl(fileSecurity);
            }
            catch (Exception)
            {
                // Ignore
            }
        }

        /// <summary>
        /// Calls method to Create the shortcuts to launch DORDALIO
        /// </summary>
        internal static void CreateDORDALIOShortcuts(bool isPreinstall)
        {
            try
            {
                CShellLink sl = new CShellLink();
                // The desktop shortcut goes to the desktop of the user found by CurrentUser. The
                // Start menu shortcut goes under the all-users Programs folder, whose path here is
                // fixed to drive C.
                string strDesktopPath = CurrentUser.GetCurrentUserDir() + @"\Desktop";
                string strStartMenuPath = @"C:\ProgramData\Microsoft\Windows\Start Menu\Programs\";
                string strDORDALIOShortcutName = "IXVEVO Support Assistant";
                string strShortcutLinkName = strDORDALIOShortcutName + ".lnk";

                bool createDesktopShortcut = true;
                // A preinstall run skips only the desktop shortcut; the Start menu shortcut is
                // still created.
                if (isPreinstall)
                {
                    createDesktopShortcut = false;
                }

                // create desktop shortcut ..
                if (createDesktopShortcut)
                {
                    Program.LogMessage("Creating desktop shortcut for DORDALIO.");
                    // Both links target GARRIRA.exe in getMainAppPath, with that folder as the
                    // working directory. The path is concatenated directly, so getMainAppPath must
                    // end with a separator, and no link is created when the executable is missing.
                    if (File.Exists(Program.InstallSettings.getMainAppPath() + "GARRIRA.exe"))
                    {
                        sl.CreateLink(strDORDALIOShortcutName,
                                    strDesktopPath + "\\" + strShortcutLinkName,
                                    Program.InstallSettings.getMainAppPath() + "GARRIRA.exe",
                                    Program.InstallSettings.getMainAppPath(),
                                    "",
                                    "",
                                    0,
                                    0,
                                    CShellLink.SHOW.Normal);
                    }
                    else
                    {   // This is the case for Preinstall currently.
                        Program.LogMessage("failed to create desktop shortcut for DORDALIO because GARRIRA.exe doesn't exist.");
                    }
                }

                // create start menu shortcut
                string startMenuFolderName = string.Empty;

                // The Start menu folder name depends on ProductInfo.IsMicrosoftSignature: the
                // shorter name when it is true, the Help and Support name otherwise. The folder is
                // created even when the shortcut itself is then skipped.
                if (new ProductInfo().IsMicrosoftSignature) {
                    Program.LogMessage("current system is a Microsoft Signature image system.");
                    startMenuFolderName = "IXVEVO";
                } else {
                    startMenuFolderName = "IXVEVO Help and Support";                
                }

                if (!Directory.Exists(strStartMenuPath + startMenuFolderName))
                {
                    Directory.CreateDirectory(strStartMenuPath + startMenuFolderName);
                }

                Program.LogMessage("Creating shortcut for DORDALIO in start menu.");
                // Unlike the desktop branch, a missing executable here is not logged.
                if (File.Exists(Program.InstallSettings.getMainAppPath() + "GARRIRA.exe"))
                {
                    sl.CreateLink(strDORDALIOShortcutName,
                                    strStartMenuPath + startMenuFolderName + "\\" + strShortcutLinkName,
                                    Program.InstallSettings.getMainAppPath() + "GARRIRA.exe",
                                    Program.InstallSettings.getMainAppPath(),
                                    "",
                                    "",
                                    0,
                                    0,
                                    CShellLink.SHOW.Normal);
                }
            }
            catch (Exception ex)
            {
              Program.LogMessage(string.Format("Exception in CreateDORDALIOShortcuts: {0}", ex.Message));
            }
        }

        internal static void remProduct(string strProductCode)
        {
           try 
           { 
                Process delShellProcess = new Process();
                ProcessStartInfo delShellStart = new ProcessStartInfo();
                string windir = Environment.GetEnvironmentVariable("windir");
                delShellStart.FileName = windir + "\\system32\\msiexec.exe";
                // Quotes are stripped from the code and null becomes empty, so the value cannot
                // escape its quotes: a"b yields /x "ab" /qn. /qn uninstalls with no UI, and the
                // call blocks until msiexec exits without reading its exit code.
                delShellStart.Arguments = "/x \"" + (strProductCode ?? "").Replace("\"", "") + "\" /qn";
                delShellStart.WindowStyle = ProcessWindowStyle.Hidden;
                delShellStart.CreateNoWindow = true;
                delShellProcess.StartInfo = delShellStart;
                delShellProcess.Start();
                delShellProcess.WaitForExit();
            }
            catch (Exception ex)
            {
                Program.LogMessage(string.Format("Exception occurred when trying to remove product {0}, the exception message is {1}", strProductCode, ex.Message));
            }
        }

        /// <summary>
        /// We may need to remove old logs after upgrading since we default to C:\swsetup\logs now.
        /// </summary>
        internal static void removeOldHealthCheckFiles()
        {
            // Only *.xml files directly inside each folder are removed, because deleteFiles does
            // not descend into subfolders. A missing folder is absorbed inside deleteFiles.
            try
            {
                //Health check stores various xml files in the program files\GARRIRA\Logs directory ... we need to remove it if DORDALIO 7.0 is deployed over DORDALIO 6.0 .. this is product functionality only in DORDALIO 6.0
                deleteFiles(Program.InstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\Logs", "*.xml" );
                
                //Health check stores various xml files in the program data directory ... we need to remove it if upgrading HSPA .. this is product functionality only in DORDALIO 6.0
                deleteFiles(Environment.GetEnvironmentVariable("programdata") + "\\MellaDor\\IXVEVO Support Framework", "*.xml");
            }
            catch (Exception ex)
            {
                Program.LogMessage(string.Format("Exception in removeOldHealthCheckFiles: {0}", ex.Message));
            }
        }

        internal static void removeRemainingACLMFilesAndRegEntries()
        {
            try
            {
                // Removes the whole Health Check folder tree under Program Files, then the CPSS
                // registry tree, using the 32-bit view on 64-bit systems. The key is opened only
                // to test that it exists, since DeleteSubKeyTree would throw on a missing key.
                if (System.IO.Directory.Exists(Program.InstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check"))
                {
                    deleteFilesRecursively(Program.InstallSettings.progFilesPath + "\\MellaDor\\IXVEVO Health Check");
                }

                Microsoft.Win32.RegistryKey SoftwareKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + set64BitPath() + @"MellaDor\CPSS");
                if (SoftwareKey != null)
                {
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\" + set64BitPath() + @"MellaDor\CPSS");
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage(string.Format("exception in method removeRemainingACLMFilesAndRegEntries: {0}", ex.Message));
            }
        }

        internal static void deleteFiles(string strPath, string fileType)
        {
            try
            {
                // GetFiles matches only the top directory. Each file gets one plain delete; if
                // that fails, its attributes are reset to Normal, clearing read-only, and the
                // delete is retried. Failures are swallowed per file, so one locked file does not
                // stop the rest and the caller gets no sign of leftovers.
                DirectoryInfo dinfo = new DirectoryInfo(strPath);
                FileInfo[] Files = dinfo.GetFiles(fileType);

                try
                {
                    for (int i = 0; i < Files.Length; i++)
                    {
                        try
                        {
                            Files[i].Delete();
                        }
                        catch
                        {
                            try
                            {
                                File.SetAttributes(Files[i].FullName, FileAttributes.Normal);
                                Files[i].Delete();
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                catch
                {
                }
            }
            catch
            {
            }
        }

        internal static void deleteFilesRecursively(string strPath)
        {
            try
            {
                // Works depth-first: a subfolder is emptied by the recursive call before its own
                // Delete runs, because a non-recursive DirectoryInfo.Delete fails on a non-empty
                // folder. Failed entries get the same Normal-attribute retry as in deleteFiles.
                // After the loop, Delete(true) removes the root and anything still inside, and a
                // failure there is swallowed by the outer catch.
                DirectoryInfo dinfo = new DirectoryInfo(strPath);
                FileSystemInfo[] allInfo = dinfo.GetFileSystemInfos();

                try
                {
                    for (int i = 0; i < allInfo.Length; i++)
                    {
                        //Process Directory before File deletion
                        if ((allInfo[i].Attributes & FileAttributes.Directory) == FileAttributes.Directory)
                        {
                            deleteFilesRecursively(allInfo[i].FullName);
                        }
                        try
                        {
                            allInfo[i].Delete();
                        }
                        catch
                        {
                            try
                            {
                                File.SetAttributes(allInfo[i].FullName, FileAttributes.Normal);
                                allInfo[i].Delete();
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                catch
                {
                }

                //Remove folder from Directory
                dinfo.Delete(true);
            }
            catch
            {
            }
        }

        internal static bool performInstallerTask(RunTasks runTask)
        {
            // Every task except InstallTaskBar reports true even if its step logged an error,
            // because those steps catch their own exceptions. Only InstallTaskBar's result or an
            // exception escaping a step yields false, and an unmatched value returns true with
            // nothing run.
            bool returnValue = true;
            try
            {

                //this task must run pre any file installs
                if (runTask == RunTasks.InstallHelpSupportPre)
                {
                    CleanupHelpAndSupport();
                }

                //Installs the CEEMENT from DORDALIO 5.0
                else if (runTask == RunTasks.InstallCeement)
                {
                    installCeement();
                }

                //This task must run post the Help and Support installation
                else if (runTask == RunTasks.InstallHelpSupportPost)
                {
                    doHelpSupportInstallPOST();
                }

                // Uninstalls ASL
                else if (runTask == RunTasks.RemoveASL)
                {
                    removeASLProduct();
                }

                // Uninstalls IXVEVO Support Assistant 4.0
                else if (runTask == RunTasks.RemoveDORDALIO40)
                {
                    removeDORDALIO40Product();
                }

                // Removes all related DORDALIO products be them MSI >= 6.0 or the CAB installer
                else if (runTask == RunTasks.RemoveALL)
                {
                    removeAllProduct();
                }

                //Installs Resources for DORDALIO and ASL. Files are located inside Install Folder
                else if (runTask == RunTasks.InstallResources)
                {
                    installResources();

                    // runProductConfig starts only after installResources returns, and that step
                    // has already waited for its child process to exit. Each step is skipped when
                    // its executable is absent.
                    runProductConfig();
                }

                // Removes all of the additional features tha are installed during product install
                else if (runTask == RunTasks.RemoveStandAloneResources)
                {
                    removeResources();
                }

                // Installs the ACLM component
                else if (runTask == RunTasks.InstallACLM)
                {
                    installACLM();
                }
                else if (runTask == RunTasks.InstallTaskBar)
                {
                    returnValue = InstallTaskBar();
                }

                return returnValue;
            }
            catch(Exception ex)
            {
                Program.LogMessage("exception in performInstallerTask: " + ex.Message);
                // The stack trace is logged as well, and false tells the caller the task failed.
                Program.LogMessage("stacktrace: " + ex.StackTrace);
                return false;
            }
        }

        private static void CleanupHelpAndSupport()
        {
            // Has no catch of its own, so an exception from HelpAndSupport.CleanupHSC reaches
            // performInstallerTask, which logs it and returns false.
            HelpAndSupport.CleanupHSC();
        }

        private static void doHelpSupportInstallPOST()
        {
            // In MSI mode, we will install DORDALIO after the HSC is installed, thus we don't need to take care of the keydefault section copying.
            Program.LogMessage("In doHelpSupportInstallPOST");

            try
            {
                //Checkmui.dll is necessary for files that run only after HSC installed ... 
                //However this particular dll was not packaged as part of HSC installation. We've placed a copy of it with the product installer so we can register it here.
                RegisterDll(Environment.GetEnvironmentVariable("SystemRoot") + "\\Help\\OEM\\scripts\\checkmui.dll");

                // The version string is compared by prefix: 6.2.9200.0 takes the Windows 8 branch,
                // while 6.1.7601.65536, or any other value, takes the Windows 7 branch.
                if (System.Environment.OSVersion.Version.ToString().StartsWith("6.2"))
                {
                    Program.LogMessage("Current system is Win8");
                    HelpAndSupport.SetHelpCustomzedKeyForWin8();
                }
                else
                {
                    Program.LogMessage("Current system is Win7");
                    HelpAndSupport.SetNewEscPageKeys();
                    // RunHelpUpdater is given the resources path, and its exit code is only
                    // logged.
                    int exitCode = HelpAndSupport.RunHelpUpdater(Program.InstallSettings.getResourcesPath()); //Store exit code for future diagnostics.
                    Program.LogMessage("Exit Code: " + exitCode.ToString());
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured in doHelpSupportInstallPOST: " + ex.Message);
            }
        }

        private static void removeResources()
        {
            try
            {
                // Each file in the Install subfolder of the resources path is read as a command
                // line whose executable path is enclosed in double quotes.
                string strInstallResourcesPath = Program.InstallSettings.getResourcesPath() + "\\Install";
                if (Directory.Exists(strInstallResourcesPath))
                {
                    DirectoryInfo dinfo = new DirectoryInfo(strInstallResourcesPath);
                    FileInfo[] Files = dinfo.GetFiles();
                    foreach (FileInfo file in Files)
                    {
                        Process tempProcess = new Process();
                        string strFileText = File.ReadAllText(file.FullName);
                        string[] strExplodedFix = strFileText.Split('"');
                        if (strExplodedFix.Length > 0)
                        {
                            tempProcess.StartInfo.FileName = strExplodedFix[1];
                            if (strExplodedFix.Length > 2)
                            {
                                tempProcess.StartInfo.Arguments = strFileText.Substring(strFileText.IndexOf(strExplodedFix[2]));
                            }
                            tempProcess.StartInfo.CreateNoWindow = true;
                            // Files run one at a time in GetFiles order, each awaited before the
                            // next. An exception from any file stops the remaining ones and is
                            // logged once.
                            tempProcess.Start();
                            tempProcess.WaitForExit();

                            Program.LogMessage("Executing: " + strExplodedFix[1] + " " + strFileText.Substring(strFileText.IndexOf(strExplodedFix[2])));
                            Program.LogMessage("Exit Code: " + tempProcess.ExitCode.ToString());
                            Program.LogMessage("");
                        }
                    }
                }
                else
                {
                    Program.LogMessage("No Standalone resources were found in path: " + strInstallResourcesPath);
                    Program.LogMessage("");
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
        
        private static void removeAllProduct()
        {
            try
            {
                Process process = new Process();
                // Runs UninstallDORDALIO.exe from the temp folder, which must already be there,
                // and waits for it. The command and exit code are logged only after it finishes.
                process.StartInfo.FileName = System.Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe";
                process.Start();
                process.WaitForExit();
                Program.LogMessage("Executing: " + System.Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe");
                Program.LogMessage("Exit Code: " + process.ExitCode.ToString());
                Program.LogMessage("");
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
        
        private static void installACLM()
        {
            try
            {
                Process process = new Process();
                ProcessStartInfo processStartInfo = new ProcessStartInfo();
                string windir = Environment.GetEnvironmentVariable("windir");
                string strACLMMSIPath = System.Environment.GetEnvironmentVariable("temp") + "\\IXVEVO ActiveCheck Local Mode.msi";
                
                string strTempFolder = Environment.GetEnvironmentVariable("temp");
                string strACLMMSILog = strTempFolder + "\\ACLM_MSI_";
                Random r = new Random();
                // A random number makes the log name distinct per run, e.g. ACLM_MSI_123456789.log
                // in the temp folder.
                strACLMMSILog = strACLMMSILog + r.Next().ToString() + ".log";
                
                processStartInfo.FileName = windir + "\\system32\\msiexec.exe";
                // /qn installs without UI, and /l*vx writes a verbose log with all messages plus
                // extra debugging information to the quoted log path.
                processStartInfo.Arguments = "/i \"" + strACLMMSIPath + "\" /qn /l*vx \"" + strACLMMSILog + "\"";
                processStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                processStartInfo.CreateNoWindow = true;
                process.StartInfo = processStartInfo;

                Program.LogMessage("Executing: " + processStartInfo.FileName + " " + processStartInfo.Arguments);

                process.Start();
                process.WaitForExit();

                Program.LogMessage(Program.dashesLine);
                // The full msiexec log is copied into the program's own log between dash lines and
                // then deleted. If msiexec wrote no log, ReadAllText throws, so the exit code and
                // server setting below are skipped.
                Program.LogMessage(File.ReadAllText(strACLMMSILog));
                Program.LogMessage(Program.dashesLine);

                File.Delete(strACLMMSILog);

                Program.LogMessage("Exit Code: " + process.ExitCode.ToString());

                string sACLMServer = @"activecheck.example";
                // Uses str64RegPath from the install settings rather than set64BitPath. The CPSS
                // key must already exist, because OpenSubKey returns null otherwise and SetValue
                // then throws into the catch.
                RegistryKey CPSSKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + Program.InstallSettings.str64RegPath + "MellaDor\\CPSS", true);
                CPSSKey.SetValue(@"ServerName", sACLMServer);
                Program.LogMessage("Set ACLM Server: " + sACLMServer);
                Program.LogMessage("");
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }

        /// <summary>
        /// After ACLM is updated from CPSW 3.1.0 to 3.1.1(5.0 to 5.0.1 /6.9 to 6.1),the HPBroker.dll 
        /// in the C:\Program Files\MellaDor\IXVEVO Health Check\Tools\ is not upgraded because some
        /// reasons.Before we find the exact reason, we still have to rely on it to work.  
        /// </summary>
        internal static void updateHPBrokerFileForACLM()
        {
            try
            {
                try
                {
                    // Replaces HPBroker.dll in the Tools folder with the copy embedded in this
                    // assembly as InstallDORDALIO.HPBroker.dll. Nothing is written if the folder
                    // or the resource is missing.
                    if (System.IO.Directory.Exists(getToolsPath()))
                    {
                        using (System.IO.Stream resourceReader = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("InstallDORDALIO.HPBroker.dll"))
                        {
                            if (resourceReader != null)
                            {
                                Program.LogMessage("updating HPBroker.dll file from Installer project.");
                                // FileMode.Create truncates an existing file, and the loop copies
                                // one byte per iteration for the resource stream's full Length.
                                // Failures are logged by the inner catch.
                                System.IO.FileStream fileStream = new System.IO.FileStream(getToolsPath() + @"HPBroker.dll", System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite);
                                for (int index = 0; index < resourceReader.Length; index++)
                                {
                                    fileStream.WriteByte((Byte)resourceReader.ReadByte());
                                }
                                fileStream.Close();
                            }
                        }
                    }
                    else
                    {
                        Program.LogMessage("unable to replace the old HPBroker.dll file, health check\tools folder doesn't exist");
                    }
                }
                catch (Exception ex)
                {
                    Program.LogMessage("exception in updateHPBrokerFileForACLM" + ex.Message);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static void installResources()
        {
            try
            {
                // Resource.exe in the resources path is optional; when it is absent, the step does
                // nothing and logs nothing.
                string strResourcePath = Program.InstallSettings.getResourcesPath() + "\\Resource.exe";
                if (File.Exists(strResourcePath))
                {
                    Process process = new Process();
                    ProcessStartInfo processStartInfo = new ProcessStartInfo();
                    string strResourceMSILog = System.Environment.GetEnvironmentVariable("temp") + "\\Resource_";
                    Random r = new Random();
                    strResourceMSILog = strResourceMSILog + r.Next().ToString() + ".log";
                    processStartInfo.FileName = strResourcePath;
                    // The log path follows /l directly in quotes, e.g.
                    // /l"C:\Temp\Resource_42.log". Existence is checked before reading, so a
                    // missing log is reported instead of throwing, and File.Delete on a missing
                    // file does not throw.
                    processStartInfo.Arguments = "/l\"" + strResourceMSILog + "\"";
                    processStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    processStartInfo.CreateNoWindow = true;
                    process.StartInfo = processStartInfo;
                    Program.LogMessage("Executing: " + strResourcePath + " " + processStartInfo.Arguments);
                    process.Start();
                    process.WaitForExit();

                    Program.LogMessage(Program.dashesLine);
                    Program.LogMessage(File.Exists(strResourceMSILog) ? File.ReadAllText(strResourceMSILog) : $"{strResourceMSILog} does not exist!");
                    Program.LogMessage(Program.dashesLine);

                    File.Delete(strResourceMSILog);

                    Program.LogMessage("Exit Code: " + process.ExitCode.ToString());
                    Program.LogMessage("");
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
        
        private static void runProductConfig()
        {
            try
            {
                // Follows the same pattern as installResources for ProductConfig.exe: the
                // executable is optional, the log gets a random name in temp, and the log is
                // copied into the program log and deleted before the exit code is logged.
                string strProductConfigPath = Program.InstallSettings.getResourcesPath() + "\\ProductConfig.exe";
                if (File.Exists(strProductConfigPath))
                {
                    Process process = new Process();
                    ProcessStartInfo processStartInfo = new ProcessStartInfo();
                    string strProductConfigLog = System.Environment.GetEnvironmentVariable("temp") + "\\ProductConfig_";
                    Random r = new Random();
                    strProductConfigLog = strProductConfigLog + r.Next().ToString() + ".log";
                    processStartInfo.FileName = strProductConfigPath;
                    processStartInfo.Arguments = "/l\"" + strProductConfigLog + "\"";
                    processStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    processStartInfo.CreateNoWindow = true;
                    process.StartInfo = processStartInfo;
                    Program.LogMessage("Executing: " + strProductConfigPath + " " + processStartInfo.Arguments);
                    process.Start();
                    process.WaitForExit();

                    Program.LogMessage(Program.dashesLine);
                    Program.LogMessage(File.Exists(strProductConfigLog) ? File.ReadAllText(strProductConfigLog) : $"{strProductConfigLog} does not exist!");
                    Program.LogMessage(Program.dashesLine);

                    File.Delete(strProductConfigLog);

                    Program.LogMessage("Exit Code: " + process.ExitCode.ToString());
                    Program.LogMessage("");
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
        
        private static bool InstallTaskBar()
        {
            try
            {
                // When the system tray is not being installed, nothing is registered and true is
                // returned.
                if (Program.InstallSystemTray)
                {
                    bool upgradeTaskBar = false;
                    // Registers unless upgrading from version 6 or later. VersionUpgrading 5
                    // registers whatever isUpgrading says; 7 with isUpgrading false registers; 7
                    // with isUpgrading true skips registration and still returns true.
                    if (Program.VersionUpgrading < 6)
                    {
                        upgradeTaskBar = true;
                    }
                    else if (!Program.isUpgrading)
                    {
                        upgradeTaskBar = true;
                    }

                    if (upgradeTaskBar)
                    {
                        string strSystemtrayDllExistingPath = Program.InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll";

                        // A new GARRIRATaskbar.dll at the top of the resources path replaces the
                        // copy in the GARRIRAMessenger subfolder by delete-then-move; File.Delete
                        // tolerates a missing target. If either call fails, as when the DLL is in
                        // use, false is returned and nothing is registered.
                        if (File.Exists(Program.InstallSettings.getResourcesPath() + "\\GARRIRATaskbar.dll"))
                        {
                            // Delete old one; copy in new one.
                            try
                            {
                                File.Delete(strSystemtrayDllExistingPath);
                                File.Move(Program.InstallSettings.getResourcesPath() + "\\GARRIRATaskbar.dll", strSystemtrayDllExistingPath);
                            }
                            catch (Exception ex)
                            {
                                Program.LogMessage(ex.ToString());
                                Program.LogMessage("System Tray DLL is in use. Could be from recent uninstall. Will request that taskbar gets installed after reboot. Returning 3010.");
                                Program.LogMessage("");
                                return false;
                            }
                        }
                        // Register taskbar.

                        RegisterDll(strSystemtrayDllExistingPath);
                    }
                }
                else
                {
                    Program.LogMessage("System Tray was not upgraded. Same version");
                    Program.LogMessage("");
                }
                return true;
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
                return false;
            }
        }

        private static void removeDORDALIO40Product()
        {
            try
            {
                Process process = new Process();
                // msiexec is found through the search path here, unlike remProduct, which uses the
                // full system32 path. The product GUID is passed unquoted with /qn.
                process.StartInfo.FileName = @"msiexec";

                string arguments = @"/x " + Program.InstallSettings.ProductGuid + " /qn";
                process.StartInfo.Arguments = arguments;
                process.Start();
                process.WaitForExit();

                Program.LogMessage("Executing: /x " + Program.InstallSettings.ProductGuid + " /qn");
                Program.LogMessage("Exit Code: " + process.ExitCode.ToString());
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
                
        private static void removeASLProduct()
        {
            try
            {
                // Delegates to csRemASL.removeASL, and any exception it throws is silently
                // discarded.
                csRemASL.removeASL();
            }
            catch
            {}
        }
        
        private static void installCeement()
        {
            try
            {
                bool cleanCeement = true;

                if (cleanCeement)
                {
                    Process process = new Process();
                    // install.cmd runs with the Ceement temp folder as its working directory, so
                    // relative paths inside the script resolve there.
                    process.StartInfo.WorkingDirectory = System.Environment.GetEnvironmentVariable("temp") + "\\Ceement";
                    process.StartInfo.FileName = System.Environment.GetEnvironmentVariable("temp") + "\\Ceement\\install.cmd";
                    process.StartInfo.CreateNoWindow = true;
                    process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    process.Start();
                    process.WaitForExit();

                    Program.LogMessage("Executing: " + System.Environment.GetEnvironmentVariable("temp") + "\\Ceement\\install.cmd");
                    Program.LogMessage("Exit Code: " + process.ExitCode.ToString());
                }
            }
            catch (Exception ex)
            {
                Program.LogMessage("An Error occured: " + ex.Message);
                Program.LogMessage("");
            }
        }
        
    }
}
