using System;
using System.Diagnostics;
using System.IO;
using LHAdmin.AppStatus;
using LHAdmin.Utilities;

namespace LHAdmin.SilentTasks
{
    /// <summary>
    /// The actions of LHAdmin. Each records its outcome through StatusManager.
    /// </summary>
    public static class SilentModeTasks
    {
        /// <summary>
        /// Silent mode on: the silent flag set, tray and pop-ups off, hidden from the programs list; the install option
        /// stored and the analysis task set.
        /// </summary>
        public static void ActivateSilentMode(string installOption)
        {
            SetSilentMode(true, installOption);
        }

        /// <summary>
        /// Silent mode off: the reverse of ActivateSilentMode; the install option is stored the same way.
        /// </summary>
        public static void DeactivateSilentMode(string installOption)
        {
            SetSilentMode(false, installOption);
        }

        private static void SetSilentMode(bool silent, string installOption)
        {
            try
            {
                if (!SharedCommon.IsDORDALIOInstalled || !SharedCommon.IsDORDALIOSilentModeSupported)
                {
                    StatusManager.SetApplicationStatus(StatusCodeEnum.NotApplicable, DetailCodeEnum.DORDALIONotInstalled);
                    return;
                }

                bool success = SharedCommon.SetSilentRegistryFlag(silent);
                success &= SharedCommon.SetApplicationsPopupMode(!silent);
                success &= SharedCommon.ShowDORDALIOInProgramList(!silent);
                success &= SharedCommon.SetSilentDORDALIOSoftpaqInstallOption(installOption);
                // As with -o alone, the analysis task's result does not change the outcome.
                SharedCommon.SetAnalysisTask();

                StatusManager.SetApplicationStatus(success ? StatusCodeEnum.Success : StatusCodeEnum.Failure, DetailCodeEnum.NotSetForSuccess);
            }
            catch (Exception ex)
            {
                SharedCommon.LogExceptionDetails("SetSilentMode", ex);
                StatusManager.SetApplicationStatus(StatusCodeEnum.Failure, DetailCodeEnum.NotSetForSuccess);
            }
        }

        /// <summary>
        /// Downloads the latest silent build through the redirector (signature checked by DownloadUtil) and runs it the way
        /// the installer runs silently (/h). True when it installed (0, or 3010 with a reboot to follow).
        /// </summary>
        public static bool InstallLatestSilentDORDALIO(string installOption)
        {
            try
            {
                string fileName = "InstallDORDALIO.exe";
                if (DownloadUtil.DownloadFile(fileName))
                {
                    int exitCode = RunAndWait(DownloadUtil.DownloadsFolder + fileName, "/h");
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("Silent install exit code: " + exitCode, DebugLog.IndentType.None);
                    }
                    if (exitCode == 0 || exitCode == 3010)
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                SharedCommon.LogExceptionDetails("InstallLatestSilentDORDALIO", ex);
            }

            StatusManager.SetApplicationStatus(StatusCodeEnum.Failure, DetailCodeEnum.NotSetForSuccess);
            return false;
        }

        /// <summary>
        /// Runs the installed uninstaller the way the installer does: copied to %temp% first (it removes the folder it
        /// lives in), started without arguments.
        /// </summary>
        public static void UninstallDORDALIO()
        {
            try
            {
                string uninstaller = SharedCommon.HCAppPath + "tools\\UninstallDORDALIO.exe";
                if (!SharedCommon.IsDORDALIOInstalled || !File.Exists(uninstaller))
                {
                    StatusManager.SetApplicationStatus(StatusCodeEnum.NotApplicable, DetailCodeEnum.DORDALIONotInstalled);
                    return;
                }

                string tempUninstaller = Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe";
                File.Copy(uninstaller, tempUninstaller, true);
                int exitCode = RunAndWait(tempUninstaller, string.Empty);
                StatusManager.SetApplicationStatus(exitCode == 0 ? StatusCodeEnum.Success : StatusCodeEnum.Failure, DetailCodeEnum.NotSetForSuccess);
            }
            catch (Exception ex)
            {
                SharedCommon.LogExceptionDetails("UninstallDORDALIO", ex);
                StatusManager.SetApplicationStatus(StatusCodeEnum.Failure, DetailCodeEnum.NotSetForSuccess);
            }
        }

        private static int RunAndWait(string fileName, string arguments)
        {
            Process process = new Process();
            process.StartInfo.FileName = fileName;
            process.StartInfo.Arguments = arguments;
            process.StartInfo.UseShellExecute = false;
            process.StartInfo.CreateNoWindow = true;
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            process.Start();
            process.WaitForExit();
            return process.ExitCode;
        }
    }
}
