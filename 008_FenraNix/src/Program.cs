/*
 * Runs one update session. After a registry check and debug-log setup, it either posts a metrics
 * record for an earlier self-update or runs the full update sequence. The full sequence runs
 * ProductConfig and asks ResourceDownloader whether resources changed, which may trigger a
 * self-update. Without a self-update it downloads resources, translations and config, then checks
 * warranty, disclaimer and learn content. neededUpdates and appliedUpdates are bit flags, set as
 * each step is found necessary and as it completes; statusCodes collects the negative codes from
 * every downloader through updateStatusCode, and all of these are posted with PostIISLog at the
 * end. With a self-update, a generated batch file replaces the running executable after this
 * process exits.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace FenraNix
{
    static class Program
    {
        /// <summary>
        /// Flags of the updates found necessary. Each step ORs in its flag, and the total is sent
        /// as a 16-bit integer.
        /// </summary>
        internal static UpdateType neededUpdates = UpdateType.None;
        /// <summary>
        /// Flags of the updates that completed, built the same way as neededUpdates.
        /// </summary>
        internal static UpdateType appliedUpdates = UpdateType.None;
        /// <summary>
        /// Latest error message from Main's own catch blocks. If it is still empty at the end, it
        /// is filled from the downloaders.
        /// </summary>
        internal static string ErrorText = String.Empty;
        /// <summary>
        /// Comma-separated status codes in the order they were recorded, for example "-60,-6".
        /// </summary>
        internal static string statusCodes = String.Empty;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // The exit comes before DebugLog is initialised, so nothing is logged in this case.
            if (HelperMethods.HPActiveSupportRegKey == null) Environment.Exit(-1); // exit if no HPASRoot registry present

            DebugLog.Initialize(HelperMethods.DebugRegKeyPath, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.CompanyName + "\\IXVEVO Support Framework\\Debug", System.Windows.Forms.Application.ProductName, false);

            if (DebugLog.isDebug) DebugLog.debugMessage("============Begin " + System.Windows.Forms.Application.ProductName + " v" + System.Windows.Forms.Application.ProductVersion.ToString() + "============", DebugLog.IndentType.None);
            bool bSelfUpdate = false;
            bool bIgnoreAutoUpdates = false;
            bool bInvokeForUpdated = false;
            ResourceDownloader resCheck = null;

            // Only the first argument is inspected. /IgnoreAutoUpdate skips the self-update check,
            // and an argument starting with /UpdatedFrom: marks a run started by the self-update
            // batch file.
            if (args.Length >= 1)
            {
                if (args[0] == "/IgnoreAutoUpdate")
                    bIgnoreAutoUpdates = true;

                if (bIgnoreAutoUpdates)
                    if (DebugLog.isDebug) DebugLog.debugMessage("Main: invoked with /IgnoreAutoUpdate", DebugLog.IndentType.None);

                if (args[0].StartsWith("/UpdatedFrom:"))
                    bInvokeForUpdated = true;
            }
            if (bInvokeForUpdated)
            {
                if (DebugLog.isDebug) DebugLog.debugMessage("Main: invoked for posting metrics", DebugLog.IndentType.None);
                // Substring(13) drops the 13 characters of "/UpdatedFrom:", leaving only the
                // version text that the batch file appended.
                HelperMethods.PostIISLog("0", 0, 0, Program.ErrorText, args[0].Substring(13));
            }
            else
            {
                if (DebugLog.isDebug) DebugLog.debugMessage("Main: Running ProductConfig", DebugLog.IndentType.None);
                try
                {
                    // A failure here is recorded as -1, and the session goes on to the resource
                    // check.
                    HelperMethods.RunProcess(HelperMethods.MainAppPath + "Resources\\ProductConfig.exe", true, "", 300000);
                }
                catch (Exception e)
                {
                    ErrorText = e.Message;
                    Program.updateStatusCode("-1");
                    if (DebugLog.isDebug) DebugLog.debugMessage("Exception in main running ProductConfig: " + e.Message, DebugLog.IndentType.None);
                }

                try
                {
                    resCheck = new ResourceDownloader();
                    if (DebugLog.isDebug) DebugLog.debugMessage("Main: Checking if resource update needed", DebugLog.IndentType.None);
                    bool bResourceUpdateNeeded = resCheck.isResourceUpdateNeeded();
                    if (DebugLog.isDebug) DebugLog.debugMessage("Main: resource update needed: " + bResourceUpdateNeeded.ToString(), DebugLog.IndentType.None); 
                    if (bResourceUpdateNeeded)
                    {
                        neededUpdates |= UpdateType.Resource;
                        bool bResourceSuccessful = true;
                        if (!bIgnoreAutoUpdates)
                        {
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Checking if self update needed", DebugLog.IndentType.None);
                            // The result becomes bSelfUpdate. AutoUpdateNeeded is read separately,
                            // so an update can be flagged as needed without being applied.
                            bSelfUpdate = resCheck.AutoUpdate();
                            if (resCheck.AutoUpdateNeeded)
                                 neededUpdates |= UpdateType.AutoUpdate;
                            if (bSelfUpdate) appliedUpdates |= UpdateType.AutoUpdate;
                        }
                        if (DebugLog.isDebug) DebugLog.debugMessage("Main: self update needed: " + bSelfUpdate.ToString(), DebugLog.IndentType.None);

                        // The resource, translation and config steps run only when no self-update
                        // is pending. Config is attempted only after translations succeed.
                        if (!bSelfUpdate)
                        {
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading resources", DebugLog.IndentType.None);
                            bResourceSuccessful = resCheck.downloadResources(false);
                            if (bResourceSuccessful)
                                appliedUpdates |= UpdateType.Resource;
                            HelperMethods.RunProcess(HelperMethods.MainAppPath + "Resources\\Resource.exe", true, "", 300000);

                            // Translations are marked as needed unconditionally, before the
                            // download is tried.
                            neededUpdates |= UpdateType.Translations;
                            bool bTranslationsSuccessful = resCheck.downloadTranslations();
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading translations", DebugLog.IndentType.None);
                            if (bTranslationsSuccessful)
                            {
                                appliedUpdates |= UpdateType.Translations;
                                neededUpdates |= UpdateType.Config;
                                if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading config", DebugLog.IndentType.None);
                                if (resCheck.downloadConfig())
                                    appliedUpdates |= UpdateType.Config;
                            }
                        }
                    }

                }
                catch (Exception e)
                {
                    ErrorText = e.Message;
                    Program.updateStatusCode("-2");
                    if (DebugLog.isDebug) DebugLog.debugMessage("Exception in main with ResourceDownloader: " + e.Message, DebugLog.IndentType.None);
                }

                // The generated batch file waits about a second, then loops: while the new
                // executable (%1) exists, it moves it over the current one (%2) and waits again.
                // After 60 attempts it ends without doing anything further. Once the source is
                // gone, it deletes the source's folder.
                if (bSelfUpdate)
                {
                    try
                    {
                        if(DebugLog.isDebug) DebugLog.debugMessage("Main: Kicking batch script to self update", DebugLog.IndentType.None);
                        string batchFile = "ping 1.1.1.1 -n 1 -w 1000\r\n";
                        // GetTempFileName creates an empty file. That file is deleted, and the
                        // same name with .bat appended is used for the script.
                        string fRename = Path.GetTempFileName();
                        HelperMethods.DeleteFile(fRename);
                        fRename += ".bat";
                        batchFile += "set /a waitCount=0\r\n";
                        // dead loop protection during copy
                        batchFile += ":Reattempt\r\n";
                        batchFile += "set /a waitCount+=1\r\n";
                        batchFile += "if %waitCount% gtr 60 goto :eof\r\n";
                        batchFile += "If EXIST %1 (\r\n";
                        batchFile += "move /Y %1 %2\r\n";
                        batchFile += "ping 1.1.1.1 -n 1 -w 1000\r\n";
                        batchFile += "GOTO Reattempt\r\n";
                        batchFile += ") ELSE (rd \"%~dp1\" /s /q\r\n";
                        batchFile += ")\r\n";
                        // The new version is started with /UpdatedFrom: and the current version
                        // only up to a fixed cutoff date; after that, the script just finishes.
                        if (DateTime.Today <= new DateTime(2013, 12, 31))
                        {
                            batchFile += "\"" + resCheck.HPResourceExePath + "\" /UpdatedFrom:" + System.Windows.Forms.Application.ProductVersion.ToString() + "\r\n";
                        }
                        // Outside debug mode, the script deletes itself (%0) as its last command.
                        if (!DebugLog.isDebug)
                            batchFile += "del %0\r\n";
                        File.WriteAllText(fRename, batchFile);
                        System.Threading.Thread.Sleep(1000);
                        // The new executable path becomes %1 and the current executable path
                        // becomes %2 in the script.
                        string batchArgs = "\"" + resCheck.NewHPResourceExePath + "\" \"" + resCheck.HPResourceExePath + "\"";

                        if (DebugLog.isDebug) DebugLog.debugMessage("Just about to perform self update launching batch script " + fRename + " " + batchArgs, DebugLog.IndentType.None);
                        ProcessStartInfo psi = new ProcessStartInfo(fRename);
                        psi.Arguments = batchArgs;
                        psi.WindowStyle = ProcessWindowStyle.Hidden;
                        Process.Start(psi);
                        if (DebugLog.isDebug) DebugLog.debugMessage("Batch script launched. Exiting program and resume with new version for log posting", DebugLog.IndentType.None);
                    }
                    catch (Exception e)
                    {
                        ErrorText = e.Message;
                        Program.updateStatusCode("-3");
                        if (DebugLog.isDebug) DebugLog.debugMessage("Exception in selfupdate batch script execution: " + e.Message, DebugLog.IndentType.None);
                        // The log is posted here because the final posting below runs only on the
                        // branch without a self-update.
                        HelperMethods.PostIISLog(Program.statusCodes, Convert.ToInt16(neededUpdates),
                                                Convert.ToInt16(appliedUpdates), ErrorText, ""); 
                    }
                }
                else
                {
                    // Each downloader runs in its own try block, so an exception in one still lets
                    // the next one run.
                    WarrantyDownloader wc = null;
                    LearnDownloader lc = null;
                    DisclaimerDownloader dc = null;
                    try
                    {
                        wc = new WarrantyDownloader();
                        if (DebugLog.isDebug) DebugLog.debugMessage("Main: Checking if warranty update needed", DebugLog.IndentType.None);
                        if (wc.isWarrantyUpdateNeeded())
                        {
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: warranty update needed", DebugLog.IndentType.None);
                            neededUpdates |= UpdateType.Warranty;
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading warranty", DebugLog.IndentType.None);
                            if (wc.downloadWarranty())
                                appliedUpdates |= UpdateType.Warranty;
                        }
                    }
                    catch (Exception e)
                    {
                        ErrorText = e.Message;
                        Program.updateStatusCode("-4");
                        if (DebugLog.isDebug) DebugLog.debugMessage("Exception in main with WarrantyDownloader: " + e.Message, DebugLog.IndentType.None);
                    }

                    try
                    {
                        dc = new DisclaimerDownloader();
                        if (DebugLog.isDebug) DebugLog.debugMessage("Main: Checking if disclaimer update needed", DebugLog.IndentType.None);
                        if (dc.isDisclaimerUpdateNeeded())
                        {
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: disclaimer update needed", DebugLog.IndentType.None);
                            neededUpdates |= UpdateType.Disclaimer;
                            // The order matters: the update check, then loading the local XML,
                            // then building the list, then downloading.
                            dc.loadDisclaimerXml();
                            dc.buildUpdateList();
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading disclaimers", DebugLog.IndentType.None);
                            if (dc.downloadDisclaimers())
                                appliedUpdates |= UpdateType.Disclaimer;
                        }
                    }
                    catch (Exception e)
                    {
                        ErrorText = e.Message;
                        Program.updateStatusCode("-5");
                        if (DebugLog.isDebug) DebugLog.debugMessage("Exception in main with DisclaimerDownloader: " + e.Message, DebugLog.IndentType.None);
                    }
                   
                    try
                    {
                        lc = new LearnDownloader();
                        if (DebugLog.isDebug) DebugLog.debugMessage("Main: Checking if learn update needed", DebugLog.IndentType.None);
                        if (lc.isLearnUpdateNeeded())
                        {
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: learn update needed", DebugLog.IndentType.None);
                            neededUpdates |= UpdateType.Learn;
                            // isLearnUpdateNeeded has already loaded the server manifest and
                            // version. loadLearnXml and buildUpdateList must follow before
                            // downloadResources.
                            lc.loadLearnXml();
                            lc.buildUpdateList();
                            if (DebugLog.isDebug) DebugLog.debugMessage("Main: Downloading learn resources", DebugLog.IndentType.None);
                            if (lc.downloadResources())
                                appliedUpdates |= UpdateType.Learn;
                        }
                    }
                    catch (Exception e)
                    {
                        ErrorText = e.Message;
                        Program.updateStatusCode("-6");
                        if (DebugLog.isDebug) DebugLog.debugMessage("Exception in main with LearnDownloader: " + e.Message, DebugLog.IndentType.None);
                    }

                    // A session with no needed updates and no recorded status codes posts nothing.
                    if ((neededUpdates != 0) || (Program.statusCodes != String.Empty))
                    {
                        // This runs only when Main's own catch blocks recorded nothing. Later
                        // checks overwrite earlier ones, so resCheck's message has the highest
                        // priority and lc's the lowest.
                        if (Program.ErrorText == String.Empty)
                        {
                            if (lc.ErrorText != String.Empty)
                                Program.ErrorText = lc.ErrorText;
                            if (dc.ErrorText != String.Empty)
                                Program.ErrorText = dc.ErrorText;
                            if (wc.ErrorText != String.Empty)
                                Program.ErrorText = wc.ErrorText;
                            if (resCheck.ErrorText != String.Empty)
                                Program.ErrorText = resCheck.ErrorText;
                        }
                        // An empty code list is sent as "0".
                        HelperMethods.PostIISLog(Program.statusCodes == String.Empty ? "0": Program.statusCodes, Convert.ToInt16(neededUpdates),
                                                Convert.ToInt16(appliedUpdates), Program.ErrorText, ""); 
                    }
                }
            }
            if (DebugLog.isDebug) DebugLog.debugMessage("============End session============\r\n", DebugLog.IndentType.None);
        }

        /// <summary>
        /// Appends a code and adds a comma only when codes already exist, so "-60" followed by "-6"
        /// gives "-60,-6". Duplicate codes are kept.
        /// </summary>
        internal static void updateStatusCode(string code)
        {
            if (Program.statusCodes != String.Empty)
                Program.statusCodes += ",";
            Program.statusCodes += code;
        }
    }
}
