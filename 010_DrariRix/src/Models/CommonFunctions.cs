using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.IO;
using System.Globalization;
using System.Text;
using Microsoft.Win32;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Xml;
using System.Management;
using System.Net.NetworkInformation;
using TaskScheduler;
using NETWORKLIST;

using IXVEVO.SupportFramework.Utilities.DORDALIOIssues;
using IXVEVO.SupportFramework.Common.Security;

namespace DrariRix.Models
{
    class CommonFunctions
    {
        /// <summary>
        /// Resource directory, ending in a backslash, so names such as HPSFupdate.xml,
        /// HPSFdetect.exe or update.xml are appended directly. Callers that hand it to an unzip
        /// tool as a destination cut the last character first. It reads the static programdatadir,
        /// which the runtime sets before the first instance is built, so the textual order of the
        /// field declarations does not matter here.
        /// </summary>
        private string strDrariRixPath = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\";
        private LogWriter LogWrite = new LogWriter();
        /// <summary>
        /// Only callDORDALIOReboot uses this instance, to find the main application folder; every
        /// other csSettings call in the class goes through static members.
        /// </summary>
        private csSettings SFSettings = new csSettings();

        /// <summary>
        /// The HTTP fallback in downloadFile keeps its request, output file, response and response
        /// stream in these fields rather than in locals so that its finally block, which lies
        /// outside the try where they are assigned, can close them. Each call to downloadFile
        /// assigns them again.
        /// </summary>
        HttpWebRequest reqFTP;
        FileStream outputStream;
        HttpWebResponse response;
        Stream ftpStream;
        public string FTPLocation;
        string SoftPaq;
        long iFileSize;
        private delegate void UpdateProgessCallback(Int64 BytesRead, Int64 TotalBytes);
        /// <summary>
        /// Static, so it is shared by every instance; only UpdateProgress writes it.
        /// </summary>
        static int PercentProgress;
        /// <summary>
        /// Folder that holds CIP.ini, which getCIPData reads and synchCIPwithCeement overwrites.
        /// </summary>
        private static String optinPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\MellaDor\\HP Ceement";
        /// <summary>
        /// These static paths are expanded once, when the class is first used, so later changes to
        /// the process environment do not reach them. tempdir and downloadFile both read the TEMP
        /// variable, so the verify-and-move methods look in the same folder that the HTTP download
        /// writes to.
        /// </summary>
        static String windir = System.Environment.ExpandEnvironmentVariables("%windir%");
        static String tempdir = System.Environment.ExpandEnvironmentVariables("%temp%");
        static String programdatadir = System.Environment.ExpandEnvironmentVariables("%programdata%");
        static String programfilesdir = System.Environment.ExpandEnvironmentVariables("%PROGRAMFILES%");
        /// <summary>
        /// ExpandEnvironmentVariables leaves an undefined variable as literal text, so on a system
        /// without PROGRAMFILES(X86) this stays "%PROGRAMFILES(X86)%"; launchCabarc reads it only
        /// when is64BitSystem is true.
        /// </summary>
        static String programfilesdir64 = System.Environment.ExpandEnvironmentVariables("%PROGRAMFILES(X86)%");
        

        /// <summary>
        /// Writes one value under HKLM\SOFTWARE and returns 0, or 1 on any exception. On 64-bit
        /// systems, as judged by is64BitSystem, Wow6432Node is placed after SOFTWARE, so the value
        /// lands in the 32-bit view. CreateSubKey creates any missing keys on the way. A path
        /// without a backslash fails because LastIndexOf returns -1 and Substring(0, -1) throws; a
        /// null value fails in the log line, since ToString is called on it.
        /// </summary>
        internal int SoftwareRegistryWriter(string strRegKeyPath, object objRegKeyValue)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Entering method.");
                string strOS = "";
                string strRegKeyValueName = "";
                string strKey = "";

                if (is64BitSystem())
                {
                    LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): 64 bit detected.  Wow6432Node set.");
                    strOS = "Wow6432Node\\";
                }

                // Everything before the last backslash is the key, the rest is the value name:
                // "A\B\Name" gives key SOFTWARE\Wow6432Node\A\B on 64-bit, SOFTWARE\A\B otherwise,
                // and value Name.
                strKey = "SOFTWARE\\" + strOS + strRegKeyPath.Substring(0, strRegKeyPath.LastIndexOf("\\"));
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): strKey = " + strKey);
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): objRegKeyValue = " + objRegKeyValue.ToString());

                strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);

                RegistryKey regKey = Registry.LocalMachine.CreateSubKey(strKey);
                // SetValue picks the registry type from the object: a string is stored as REG_SZ
                // and an int as REG_DWORD, so the callers here, which pass strings, write text
                // values.
                regKey.SetValue(strRegKeyValueName, objRegKeyValue);
                regKey.Close();

                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Catch statement. Error = " + ex.Message);
                return 1;
            }
        }

        /// <summary>
        /// Reads one value from HKLM\SOFTWARE with the same key and value split and the same
        /// Wow6432Node choice as SoftwareRegistryWriter; here that piece carries its backslash in
        /// front, which yields the same key. Returns the value as text, or "" when the key is
        /// missing, when the value is missing (GetValue gives null and ToString throws into the
        /// catch) or on any other error. An empty stored value and an absent one therefore look the
        /// same to callers, who all test for "".
        /// </summary>
        internal string RegistryReaderSoftware(string strRegKeyPath)
        {
            String strOS = "";

            try
            {
                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Entering method.");

                if (is64BitSystem())
                {
                    strOS = "\\Wow6432Node";
                    LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): 64-bit system detected.  Wow6432Node set.");
                }

                String strKey = null;
                String strRegKeyValueName = null;
                String strRegKeyValue = "";

                strKey = "SOFTWARE" + strOS + "\\" + strRegKeyPath.Substring(0, strRegKeyPath.LastIndexOf("\\"));
                strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);

                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(strKey, true);

                if (regKey == null)
                {
                    LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Registry Key " + strKey + " not found. Value set to \"\"");
                    return "";
                }

                strRegKeyValue = regKey.GetValue(strRegKeyValueName).ToString();
                regKey.Close();

                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Registry Key found. Value = " + strRegKeyValue);

                return strRegKeyValue;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): catch statement Error = " + ex.Message);
                return "";
            }
        }
        /// <summary>
        /// Asks the Network List Manager COM object, through the NETWORKLIST interop, whether the
        /// machine currently reports Internet connectivity. A failure to create the object or read
        /// the property counts as not connected.
        /// </summary>
        internal bool checkInternet()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Entering method.");

                Boolean isNetConnected = false;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected initialized to false.");

                NetworkListManager nlm = new NetworkListManager();
                isNetConnected = nlm.IsConnectedToInternet;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected = " + isNetConnected.ToString());

                return isNetConnected;

            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Catch statement: ex = " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Returns the Version value under HPActiveSupport, or "" when it is absent.
        /// RegistryReaderSoftware handles its own errors, so this catch only covers what escapes
        /// it.
        /// </summary>
        internal string GetDORDALIOVersion()
        {
            try
            {
                return RegistryReaderSoftware("MellaDor\\HPActiveSupport\\Version");
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Returns 0 only when two checks pass in turn: WinTrust.VerifyEmbeddedSignature must
        /// accept the file, and the organization in the signing certificate's subject must start
        /// with the lower-case prefix tested below. Either failure returns 1. Only
        /// CryptographicException is caught here, which CreateFromSignedFile throws for a file it
        /// cannot read a signature from; any other exception goes to the caller, and every caller
        /// in this class wraps the call in its own catch.
        /// </summary>
        internal int verifyHPSignature(String fileName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Entering method.");

                if (!WinTrust.VerifyEmbeddedSignature(fileName))
                {
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Certificate not valid. Exiting method.");
                    return 1;
                }

                X509Certificate cert = X509Certificate.CreateFromSignedFile(fileName);
                string strSubject = Validation.GetSubjectOrganization(cert);

                // ToLower makes the prefix test ignore case in the certificate's organization
                // text.
                if (strSubject.ToLower().StartsWith("mellador"))
                {
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Wintrust verification passed. Exiting method.");
                    return 0;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Not an HP signature. Exiting method.");
                    return 1;
                }
            }
            catch (CryptographicException err)
            {
                LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Catch statement: " + err.Message);
                return 1;
            }
        }
        /// <summary>
        /// Runs a signed installer hidden, with "-s -a -s" put in front of args, and waits up to
        /// 2,400,000 ms, which is 40 minutes. The result is the installer's exit code when it ends
        /// in time, 12 on timeout, 98902 when verifyHPSignature rejects the file, 98903 when the
        /// file is missing, or 1 on an exception. Every outcome but the exception also stores
        /// IssueResult: the exit code as text, InstallTimeout, HPSignatureVerificationFailed or
        /// PatchFileNotFound.
        /// </summary>
        internal int launchSP(String sFile, String args)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchSP(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchSP(): Launch path = " + sFile);

                // The existence test comes first, so a missing file reports 98903 rather than a
                // signature failure.
                if (File.Exists(sFile))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): Preparing EXE signature verification.");

                    int intVerifyHPSignatureReturnCode = verifyHPSignature(sFile);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE signature verified.");

                        ProcessStartInfo oInfo = new ProcessStartInfo();
                        Process oHotFix = new Process();

                        oInfo.FileName = sFile;
                        // args is joined without a separator, so a non-empty value must begin with
                        // its own space; LaunchPatches passes "".
                        oInfo.Arguments = "-s -a -s" + args;

                        // WindowStyle Hidden and CreateNoWindow keep the installer's window off
                        // the screen during the silent run.
                        oInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        oInfo.CreateNoWindow = true;
                        oHotFix.StartInfo = oInfo;

                        LogWrite.addEntry("App().CommonFunctions().launchSP(): Arguments = " + oInfo.Arguments);

                        oHotFix.Start();
                        // WaitForExit(int) returns false when the time runs out; the installer is
                        // left running and only the code 12 reports it.
                        bool blnFinished = oHotFix.WaitForExit(2400000);

                        if (blnFinished)
                        {
                            Int32 intSoftPAQ_ExitCode = oHotFix.ExitCode;

                            // The stored text is the raw exit code, e.g. "3010"; LaunchPatches
                            // later replaces it with a result name or the code before reporting.
                            Application.Current.Properties["IssueResult"] = oHotFix.ExitCode.ToString();

                            int intReturnCode = oHotFix.ExitCode;

                            LogWrite.addEntry("App().CommonFunctions().launchSP(): Patch Install finished. Return code = " + intReturnCode);
                            return intReturnCode;
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().launchSP(): SoftPAQ Install Timeout. Return code = 12");
                            Application.Current.Properties["IssueResult"] = "InstallTimeout";

                            return 12;
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE signature verification failed.  Exiting method.");
                        Application.Current.Properties["IssueResult"] = "HPSignatureVerificationFailed";

                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE not found. Exiting method.");
                    Application.Current.Properties["IssueResult"] = "PatchFileNotFound";
                    return 98903;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().launchSP(): Catch statement: " + ex.Message);
                return 1;
            }
        }
        /// <summary>
        /// Same existence check, signature check, hidden window and 40-minute limit as launchSP,
        /// but args is passed unchanged and a finished run leaves IssueResult alone. Timeout stores
        /// FailTimeout here instead of InstallTimeout; the signature and missing-file paths store
        /// the same names and codes as launchSP. ReconfirmObjects uses this to run HPSFdetect.exe,
        /// and LaunchPatches uses it to run a patch's setup.exe.
        /// </summary>
        internal int launchEXE(String sFile, String args)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchEXE(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchEXE(): Launch path = " + sFile);

                if (File.Exists(sFile))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): Preparing EXE signature verification.");

                    int intVerifyHPSignatureReturnCode = verifyHPSignature(sFile);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE signature verified.");

                        ProcessStartInfo oInfo = new ProcessStartInfo();
                        Process oHotFix = new Process();

                        oInfo.FileName = sFile;
                        oInfo.Arguments = args;

                        oInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        oInfo.CreateNoWindow = true;
                        oHotFix.StartInfo = oInfo;

                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): Arguments = " + oInfo.Arguments);

                        oHotFix.Start();
                        // A run longer than 40 minutes is abandoned by this method with 12, though
                        // the process itself keeps running.
                        bool blnFinished = oHotFix.WaitForExit(2400000);

                        if (blnFinished)
                        {
                            Int32 intSoftPAQ_ExitCode = oHotFix.ExitCode;

                            int intReturnCode = oHotFix.ExitCode;

                            LogWrite.addEntry("App().CommonFunctions().launchEXE(): Patch Install finished. Return code = " + intReturnCode);
                            return intReturnCode;
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().launchEXE(): Patch timed out. Return code = 12");
                            Application.Current.Properties["IssueResult"] = "FailTimeout";
                            return 12;
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE signature verification failed.  Exiting method.");
                        Application.Current.Properties["IssueResult"] = "HPSignatureVerificationFailed";
                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE not found. Exiting method.");
                    Application.Current.Properties["IssueResult"] = "PatchFileNotFound";
                    return 98903;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().launchEXE(): Error occurred e = " + ex.Message.ToString());
                return 1;
            }
        }
        /// <summary>
        /// Starts WaitWindow.exe from the resource directory after the same existence and signature
        /// checks and returns 0 once it has started, without waiting. No window style is set, so,
        /// unlike the installers, it opens normally. Failures return 98903, 98902 or 1 and, unlike
        /// launchEXE, leave IssueResult alone. CheckSilenceAndOptinForPatchInstall and
        /// ScheduledTaskNoPriorityActions close it again with killProcess.
        /// </summary>
        internal int launchWaitWindowEXE()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Entering method.");

                string strWaitWindowPath = strDrariRixPath + "WaitWindow.exe";
                LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Launch path = " + strWaitWindowPath);

                if (File.Exists(strWaitWindowPath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Preparing EXE signature verification.");

                    int intVerifyHPSignatureReturnCode = verifyHPSignature(strWaitWindowPath);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE signature verified.");

                        ProcessStartInfo oInfo = new ProcessStartInfo();
                        Process oHotFix = new Process();

                        oInfo.FileName = strWaitWindowPath;

                        oHotFix.StartInfo = oInfo;

                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Arguments = " + oInfo.Arguments);

                        oHotFix.Start();

                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE launched.  Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE signature verification failed.  Exiting method.");
                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE not found. Exiting method.");
                    return 98903;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Error occurred e = " + ex.Message.ToString());
                return 1;
            }
        }
        /// <summary>
        /// Ends processes by image name through taskkill /IM and waits for taskkill to finish. The
        /// result is true whenever taskkill could be started and has exited, even if no process
        /// matched, because its exit code is not read; it is false only when starting taskkill
        /// throws.
        /// </summary>
        internal Boolean killProcess(String sName, Boolean forecfully)
        {
            try
            {
                System.Diagnostics.Process proc = new System.Diagnostics.Process();
                proc.StartInfo.FileName = "taskkill";
                string args = "/IM " + sName;
                // /T takes the child processes with it and /F forces termination; without them
                // taskkill asks the processes to close.
                if (forecfully) { args += " /T /F"; }
                proc.StartInfo.Arguments = args;
                proc.StartInfo.CreateNoWindow = true;
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                proc.Start();
                // Waits without a time limit for taskkill itself.
                proc.WaitForExit();

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Unpacks a signed archive into strTargetBasePath + strTargetFolder using the unzip.exe in
        /// the Tools folder under Program Files. The target directory is created before the
        /// signature check, so it may exist even when the check rejects the archive. args is only
        /// logged. Returns 0 once unzip.exe has exited, without reading its exit code, and 1 for a
        /// missing archive, a rejected signature or an exception. VerifyAndMovePatchCabs passes the
        /// SP value as the folder; VerifyAndMoveCabFile passes "" with a base whose trailing
        /// backslash is removed.
        /// </summary>
        internal int launchCabarc(String strCabFilePath, String strTargetBasePath, String strTargetFolder, String args)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strCabFilePath = " + strCabFilePath);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strTargetBasePath = " + strTargetBasePath);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strTargetFolder = " + strTargetFolder);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): args = " + args);

                if (File.Exists(strCabFilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Launch path exists.");

                    // With an empty folder this tests base + "\", so a base passed without its
                    // trailing backslash still names the right directory.
                    if (!Directory.Exists(strTargetBasePath + strTargetFolder + "\\"))
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Target path: " + strTargetBasePath + strTargetFolder + "\\ does not exists. Creating directory.");

                        Directory.CreateDirectory(strTargetBasePath + strTargetFolder + "\\");
                    }

                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Preparing CAB signature verification.");

                    // Verify HP signature.
                    int intVerifyHPSignatureReturnCode = verifyHPSignature(strCabFilePath);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB signature verified.");

                        String strExtractEXEpath = programfilesdir + "\\MellaDor\\HP Health Check\\Tools\\unzip.exe";

                        // On 64-bit systems the tool is taken from the Program Files (x86) folder
                        // instead.
                        if (is64BitSystem())
                        {
                            strExtractEXEpath = programfilesdir64 + "\\MellaDor\\HP Health Check\\Tools\\unzip.exe";
                        }

                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strExtractEXEpath = " + strExtractEXEpath);

                        ProcessStartInfo oInfo = new ProcessStartInfo();
                        Process oHotFix = new Process();

                        oInfo.FileName = strExtractEXEpath;
                        // -qq keeps unzip quiet and -d names the destination, both paths quoted so
                        // spaces survive. With base "C:\Data\" and folder "SP1" the destination is
                        // "C:\Data\SP1", with no backslash before the closing quote.
                        oInfo.Arguments = "-qq \"" + strCabFilePath + "\" -d \"" + strTargetBasePath + strTargetFolder + "\"";

                        oInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        oInfo.CreateNoWindow = true;
                        oHotFix.StartInfo = oInfo;

                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Arguments = " + oInfo.Arguments);

                        oHotFix.Start();
                        // No time limit, so a hanging unzip.exe blocks this thread.
                        oHotFix.WaitForExit();

                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB succesfully extracted. Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB signature verification failed.  Exiting method.");
                        return 1;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB not found. Exiting method.");
                    return 1;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Error occurred e = " + ex.Message.ToString());
                return 1;
            }
        }
        /// <summary>
        /// Fetches one URL and returns 0 on success or 1 on failure, setting IssueResult to
        /// "FailDownload" on failure. BITS is tried first through BITSDownloadManager; when it
        /// cannot be created or its download reports false, the file is fetched with an HTTP GET
        /// into %temp% under the last path segment of the URL. VerifyAndMovePatchCabs,
        /// VerifyAndMoveCabFile and DownloadHPSFfixEXE then look for the file in the temp directory
        /// under that name.
        /// </summary>
        internal int downloadFile(String strWebAddress)
        {
            Boolean boolDownloadStatus = true;

            LogWrite.addEntry("App().CommonFunctions().downloadFile(): Entering method.");
            LogWrite.addEntry("App().CommonFunctions().downloadFile(): strWebAddress = " + strWebAddress);

            try
            {
                string strFile = strWebAddress.Substring(strWebAddress.LastIndexOf("/") + 1);
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): strFile = " + strFile);

                // BITS HEALTH TEST
                bool boolBitsHealthyTest = true;
                try
                {
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): Testing BITS.");

                    // Creating the manager is the whole test: if the constructor throws, BITS is
                    // skipped for this call and the HTTP path runs.
                    BITSDownloadManager BITSTEST = new BITSDownloadManager();

                }
                catch (Exception ex)
                {
                    boolBitsHealthyTest = false;
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS Error: Inner catch: " + ex.Message.ToString());
                }

                LogWrite.addEntry("App().CommonFunctions().downloadFile(): boolBitsHealthyTest = " + boolBitsHealthyTest.ToString());

                // BITS INTERFACE
                bool BITSDownloadSuccess = false;

                if (boolBitsHealthyTest)
                {
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS is good proceeding to BITS download method.");

                    BITSDownloadManager BITSdownloadMethod = new BITSDownloadManager();
                    IXVEVO.SupportFramework.Utilities.DORDALIOIssues.ActionItem DownloadItem = new IXVEVO.SupportFramework.Utilities.DORDALIOIssues.ActionItem();
                    
                        
                    DownloadItem.ExecutableName = strFile;
                    DownloadItem.UrlResult = strWebAddress;
                    DownloadItem.Guid = "DrariRixPackage";
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS download method: DownloadItem.ExecutableName = " + DownloadItem.ExecutableName);
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS download method: DownloadItem.UrlResult = " + DownloadItem.UrlResult);
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS download method: DownloadItem.Guid = " + DownloadItem.Guid);
                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS download method: Calling BITSDownloadManager.DownloadItems()");

                    // Call BITSDownloadManager
                    BITSDownloadSuccess = BITSdownloadMethod.DownloadItems(DownloadItem);


                    LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS download method: BITSDownloadSuccess = " + BITSDownloadSuccess.ToString());
                }


                // HTTP DOWNLOAD INTERFACE
                if (BITSDownloadSuccess == false)
                {
                    try
                    {
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): Starting HTTP download backup method.");
                    
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): HTTP download backup method: BITSDownloadSuccess = " + BITSDownloadSuccess.ToString());

                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): HTTP download backup method: BITSDownloadSuccess = " + BITSDownloadSuccess.ToString());
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): BITS not loading.  Proceeding to http download method try catch block.");

                        string strPath = Environment.GetEnvironmentVariable("temp");
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): strPath = " + strPath);

                        // FileMode.Create replaces any earlier file of the same name in the temp
                        // directory.
                        outputStream = new FileStream(strPath + "\\" + strFile, FileMode.Create);

                        reqFTP = (HttpWebRequest)HttpWebRequest.Create(new Uri(strWebAddress.Replace("ftp://", "http://")));
                        reqFTP.Method = "GET";
                        // Uses the system default proxy with the current account's credentials, so
                        // a proxy that asks for Windows authentication can be passed without a
                        // prompt.
                        reqFTP.Proxy = System.Net.WebRequest.DefaultWebProxy;
                        reqFTP.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
                        reqFTP.KeepAlive = false;

                        response = (HttpWebResponse)reqFTP.GetResponse();
                        ftpStream = response.GetResponseStream();
                        long cl = response.ContentLength;
                        int bufferSize = 2048;
                        int readCount;

                        byte[] buffer = new byte[bufferSize];
                        // Copies in 2048-byte chunks until Read returns 0 at the end of the
                        // stream. Read may return fewer bytes than asked, so each Write copies
                        // exactly readCount bytes; a 5000-byte body takes at least three reads.
                        readCount = ftpStream.Read(buffer, 0, bufferSize);

                        while (readCount > 0)
                        {
                            outputStream.Write(buffer, 0, readCount);
                            readCount = ftpStream.Read(buffer, 0, bufferSize);
                        }
                    }
                    catch (Exception ex)
                    {
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): HTTP Download Block Catch: " + ex.Message.ToString());
                        boolDownloadStatus = false;
                    }
                    finally
                    {
                        ftpStream.Close();
                        outputStream.Close();
                        response.Close();
                        LogWrite.addEntry("App().CommonFunctions().downloadFile(): HTTP Download Block: Finally: Clean up.");

                    }
                }
                
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): Outer catch: " + ex.Message.ToString());
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): Outer catch: Exiting Method.");

                // Reached when something outside the HTTP block threw, for example a null
                // strWebAddress in the Substring call at the top; the same FailDownload result is
                // stored.
                Application.Current.Properties["IssueResult"] = "FailDownload";

                return 1;
            }

            // boolDownloadStatus is false only after the HTTP path threw; true here means BITS
            // reported success or the HTTP copy loop finished.
            if (!boolDownloadStatus)
            {
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): Error occurred. Exiting method.");

                Application.Current.Properties["IssueResult"] = "FailDownload";

                return 1;
            }
            else
            {
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): File downloaded succesfully. Exiting method.");

                return 0;
            }
        }

        /// <summary>
        /// Whole percent from bytes read: 512 of 2048 gives 51200 / 2048 = 25. Multiplying first
        /// keeps precision in 64-bit integer math; a TotalBytes of 0 throws DivideByZeroException.
        /// </summary>
        private void UpdateProgress(Int64 BytesRead, Int64 TotalBytes)
        {
            // Calculate and display current progress
            PercentProgress = Convert.ToInt32((BytesRead * 100) / TotalBytes);
        }
        /// <summary>
        /// Returns the text of CIP.ini after first letting synchCIPwithCeement copy the tracking
        /// setting into it. When the file is missing, or anything throws, including the sync, the
        /// result is "2". The file text is returned as is, so any line break it holds is part of
        /// the result.
        /// </summary>
        internal String getCIPData()
        {
            try
            {
                synchCIPwithCeement();

                String filePath = optinPath + "\\CIP.ini";

                if (System.IO.File.Exists(filePath))
                    return System.IO.File.ReadAllText(filePath, Encoding.UTF8);
                else
                    return "2";
            }
            catch
            {
                return "2";
            }
        }
        /// <summary>
        /// Copies the value from getCeementOptin into CIP.ini only when it is "1" or "2" and
        /// CIP.ini already exists; the file is never created here, and "0" leaves it untouched.
        /// Exceptions are not caught here; getCIPData, the caller in this class, catches them.
        /// </summary>
        internal void synchCIPwithCeement()
        {
            String ceementOptin = getCeementOptin();

            if (ceementOptin == "1" || ceementOptin == "2")
            {
                String filePath = optinPath + "\\CIP.ini";

                if (System.IO.File.Exists(filePath))
                    System.IO.File.WriteAllText(filePath, ceementOptin);
            }
        }
        /// <summary>
        /// Reads an INI file path from the CeeIniFile value under the SDPApp key and maps the
        /// file's content: "Track=1" anywhere gives "1", otherwise "Track=0" gives "2", otherwise
        /// "0". Because Track=1 is tested first, a file with both gives "1". A missing file gives
        /// "0", and a missing key makes rk null, so the exception that follows also ends in "0".
        /// </summary>
        internal String getCeementOptin()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\SDPApp");

                Object o = rk.GetValue("CeeIniFile");

                String location = (String)o;

                // The whole path is lower-cased so the variable is found in any case; Windows
                // paths ignore case, so File.Exists still finds the file.
                if (location.ToLower().Contains("%programdata%"))
                    location = location.ToLower().Replace("%programdata%", System.Environment.GetEnvironmentVariable("programdata"));

                if (System.IO.File.Exists(location))
                {
                    String data = System.IO.File.ReadAllText(location);

                    if (data.IndexOf("Track=1") != -1)
                    {
                       return "1"; 
                    }
                    else if (data.IndexOf("Track=0") != -1)
                    {
                        return "2";
                    } 
                }

                return "0";
            }
            catch
            {
                return "0";
            }
        }
        internal String getServerAddress()
        {
            LogWrite.addEntry("App().CommonFunctions().getServerAddress():Entering method.");

            try
            {
                String strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\CPSS\\ServerName");

                if (strReadUpdateRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Registry Key value unreadable.");
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Result = updates.vendor.example");
                    return "updates.vendor.example";
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Server key found.");
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);

                    return strReadUpdateRegistryResult;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Catch statement = " + ex.Message);
                return "updates.vendor.example";
            }
        }
        /// <summary>
        /// Reads the Install opt-in level under HPActiveSupport\HPHC, keeps a copy in
        /// OptinStatusBackup when it is non-empty, and falls back to that copy when it is empty or
        /// missing. The level goes to GlobalDataClass.UpdateSetting, and the result is true for
        /// "1", "2" or "3". Across the three status methods, level "1" makes this and
        /// getVisibilityStatus true and getInstallPatchStatus false; "2" and "3" make this and
        /// getInstallPatchStatus true and getVisibilityStatus false; any other value makes all
        /// three false.
        /// </summary>
        internal Boolean getUpdateInstallStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Entering method.");

            try
            {
                LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Entering method.");

                try
                {
                    string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");

                    LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);

                    if (strReadUpdateRegistryResult != "")
                    {
                        LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");

                        // Every non-empty read rewrites the backup, so it holds the last non-empty
                        // level written by any of the three status methods.
                        SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                        strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                    }

                    // Stores the raw level, including "" when neither value exists.
                    GlobalDataClass.UpdateSetting = strReadUpdateRegistryResult;

                    if (strReadUpdateRegistryResult == "1" || strReadUpdateRegistryResult == "2" || strReadUpdateRegistryResult == "3")
                    {
                        LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): User opted in for updates. Exiting method.");
                        return true;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): User not opted in for updates. Exiting method.");
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Catch statement = " + ex.Message);
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Same read-and-backup steps as getUpdateInstallStatus, but it leaves
        /// GlobalDataClass.UpdateSetting alone and returns true only for "2" or "3".
        /// </summary>
        internal Boolean getInstallPatchStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): Entering method.");

            try
            {

                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");

                LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);

                if (strReadUpdateRegistryResult != "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");

                    SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                }

                if (strReadUpdateRegistryResult == "2" || strReadUpdateRegistryResult == "3")
                {
                    LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): User opted in for updates. Exiting method.");
                    return true;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): User not opted in for updates. Exiting method.");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getInstallPatchStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Same read-and-backup steps again; true only for level "1".
        /// </summary>
        internal Boolean getVisibilityStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus():Entering method.");

            try
            {
                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");

                LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);

                if (strReadUpdateRegistryResult != "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");

                    SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                }

                if (strReadUpdateRegistryResult == "1")
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): User opted for visibility. Exiting method.");
                    return true;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): User not opted in for visibility. Exiting method.");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Returns three flags: [0] the server has a newer DrariRix, [1] the server has a newer
        /// HPSFdetect, [2] the reporting flag. When GlobalDataClass.UpdaterVersionInfoFromAguments
        /// is set, the flags are read from GlobalDataClass as they stand; otherwise HPSFversion.xml
        /// is downloaded, compared with the running assembly and the local HPSFdetect.exe, and the
        /// flags are written back to GlobalDataClass. Any exception, including a failed download,
        /// returns three false values.
        /// </summary>
        internal bool[] GetHPSFversionXML(String serverLocation)
        {
            // A new bool array starts with all three entries false.
            bool[] boolUpdateVersionResults = new bool[3];

            try
            {
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Getting PLID for server path.");

                String plid = getPLID();

                String strFile = "HPSFversion.xml";
                String URL = "http://" + serverLocation + "/hpapps/OnlineDiag/ActiveCheck/" + plid + "/Resources/"+GlobalDataClass.UpdaterServerDirectory +"/" + strFile;

                string strDownloadXMLStringResult = "";
                bool boolDrariRixUpdateNeeded = false;
                bool boolHPSFdetectUpdateNeeded = false;
                bool boolReportingEnabled = true;

                if (!GlobalDataClass.UpdaterVersionInfoFromAguments)
                {
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): UpdaterVersionInfoFromAguments not detected.");

                    // Disposed in finally even when DownloadString throws; that exception then
                    // reaches the outer catch and all three flags come back false.
                    WebClient client = new WebClient();

                    try
                    {
                        client.Proxy = System.Net.WebRequest.DefaultWebProxy;
                        client.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
                        client.Encoding = Encoding.UTF8;
                        strDownloadXMLStringResult = client.DownloadString(URL);
                    }
                    finally
                    {
                        if (client != null)
                            ((IDisposable)client).Dispose();
                    }

                    Version DrariRixXMLVersion = ReturnXMLNodeValueByNodeReference(strDownloadXMLStringResult, "/GARRIRA/Comp", "Name", "DrariRix", "Ver");
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixXMLVersion = " + DrariRixXMLVersion.ToString());
                    // ToString(4) throws ArgumentException when the version has fewer than four
                    // parts, e.g. "2.1", which sends the whole method to its catch; the server's
                    // Ver for DrariRix therefore needs four numbers.
                    GlobalDataClass.DrariRixXMLVersion = DrariRixXMLVersion.ToString(4);

                    Version HPSFdetectXMLVersion = ReturnXMLNodeValueByNodeReference(strDownloadXMLStringResult, "/GARRIRA/Comp", "Name", "HPSFdetect", "Ver");
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectXMLVersion = " + HPSFdetectXMLVersion.ToString());

                    String strReportingEnabledCheck = ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(strDownloadXMLStringResult, "/GARRIRA/Comp", "Name", "ReportingEnabled", "Value");

                    Version DrariRixLocalVersion = new Version(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(4));
                    String HPSFdetect = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFdetect.exe";
                    Version HPSFdetectLocalVersion = new Version(0, 0, 0, 0);

                    if (Directory.Exists(programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\"))
                    {
                        if (File.Exists(programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFdetect.exe"))
                        {
                            // FileVersion is the version text in the file's resources; new Version
                            // throws on null or non-numeric text, which also ends in the catch.
                            HPSFdetectLocalVersion = new Version(System.Diagnostics.FileVersionInfo.GetVersionInfo(HPSFdetect).FileVersion);
                        }
                    }

                    if (DrariRixXMLVersion > DrariRixLocalVersion) { boolDrariRixUpdateNeeded = true; }
                    if (HPSFdetectXMLVersion > HPSFdetectLocalVersion) { boolHPSFdetectUpdateNeeded = true; }
                    if (strReportingEnabledCheck.ToLower().Contains("true")) { boolReportingEnabled = true; }

                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixXMLVersion = " + DrariRixXMLVersion.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixLocalVersion = " + DrariRixLocalVersion.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectXMLVersion = " + HPSFdetectXMLVersion.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectLocalVersion = " + HPSFdetectLocalVersion.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): strReportingEnabledCheck = " + strReportingEnabledCheck);

                    // Kept in GlobalDataClass so that CreateCallThreadSeperation can pass them on
                    // the HPSFfix task command line after /hpsfversion.
                    GlobalDataClass.DrariRixCheck = boolDrariRixUpdateNeeded;
                    GlobalDataClass.HPSFdetectCheck = boolHPSFdetectUpdateNeeded;
                    GlobalDataClass.ReportingEnabled = boolReportingEnabled;

                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): GlobalDataClass.DrariRixCheck set to = " + GlobalDataClass.DrariRixCheck.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): GlobalDataClass.HPSFdetectCheck set to = " + GlobalDataClass.HPSFdetectCheck.ToString());
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): GlobalDataClass.ReportingEnabled set to = " + GlobalDataClass.ReportingEnabled.ToString());

                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): UpdaterVersionInfoFromAguments detected.");

                    // On this path no download happens; the three values are used exactly as
                    // GlobalDataClass holds them.
                    boolDrariRixUpdateNeeded = GlobalDataClass.DrariRixCheck;
                    boolHPSFdetectUpdateNeeded = GlobalDataClass.HPSFdetectCheck;
                    boolReportingEnabled = GlobalDataClass.ReportingEnabled;
                }

                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolDrariRixUpdateNeeded = " + boolDrariRixUpdateNeeded.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolHPSFdetectUpdateNeeded = " + boolHPSFdetectUpdateNeeded.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolReportingEnabledCheck = " + boolReportingEnabled.ToString());

                boolUpdateVersionResults[0] = boolDrariRixUpdateNeeded;
                boolUpdateVersionResults[1] = boolHPSFdetectUpdateNeeded;
                boolUpdateVersionResults[2] = boolReportingEnabled;

                return boolUpdateVersionResults;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Catch statement = " + ex.Message);

                boolUpdateVersionResults[0] = false;
                boolUpdateVersionResults[1] = false;
                boolUpdateVersionResults[2] = false;

                return boolUpdateVersionResults;
            }
        }
        /// <summary>
        /// Flattens the HPSFdetect results into the five-field layout, leaving out any item whose
        /// attempt count in HPSFupdate.xml is five or more. The upgrade, when its GUID is
        /// non-empty, comes first, then each patch in file order. Example: an upgrade with 0
        /// attempts and two patches with 1 and 5 attempts give 10 strings, the upgrade's five then
        /// the first patch's five. On an exception the items gathered so far are returned.
        /// </summary>
        internal String[] BuildDetectionStringArray(String strXMLfilePath)
        {
            List<String> DetectionStringList = new List<string>();
            try
            {
                LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                String strGUID = "";
                String strName = "";
                String strSoftPAQ = "";
                String strFile = "";
                String strPayloadVersion = "";

                String[] UpgradeNodeValues = new String[5];

                UpgradeNodeValues = ReturnUpgradeXMLNodeValues(strXMLfilePath);

                // ReturnUpgradeXMLNodeValues returns five empty strings when there is no upgrade
                // or the file cannot be read, so an empty GUID means no upgrade.
                if (UpgradeNodeValues[0] != "")
                {
                    int intUpdateRetryInfo = ReturnRetryInfoFromXMLNode(UpgradeNodeValues[0]);

                    LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): intUpdateRetryInfo = " + intUpdateRetryInfo);

                    // The upgrade is left out when it already has 5 or more attempts; the patches
                    // are still checked one by one.
                    if (intUpdateRetryInfo < 5)
                    {
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Adding update object info to list.");

                        for (int i = 0; i < 5; i++)
                        {
                            // For the upgrade the fourth field holds its URL, while for a patch it
                            // holds a file name; LaunchPatches and the other batch methods tell
                            // them apart by looking for "http" or "ftp" in that field.
                            DetectionStringList.Add(UpgradeNodeValues[i]);
                        }
                    }
                }

                String[] PatchNodeValues = new String[5];

                PatchNodeValues = ReturnPatchXMLNodeValues(strXMLfilePath);

                if (PatchNodeValues.Length > 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Adding patch object info to list.");

                    // 5 * i < Length visits each block of five; ReturnPatchXMLNodeValues only adds
                    // whole blocks, so index 5 * i + 4 stays in range.
                    for (int i = 0; 5 * i < PatchNodeValues.Length; i++)
                    {
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Patches Detected FOR loop: Index x = " + i.ToString());

                        strGUID = PatchNodeValues[5 * i];
                        strName = PatchNodeValues[5 * i + 1];
                        strSoftPAQ = PatchNodeValues[5 * i + 2];
                        strFile = PatchNodeValues[5 * i + 3];
                        strPayloadVersion = PatchNodeValues[5 * i + 4];
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strGUID = " + strGUID);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strName = " + strName);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strSoftPAQ = " + strSoftPAQ);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strFile = " + strFile);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strPayloadVersion = " + strPayloadVersion);

                        // The count comes from HPSFupdate.xml by GUID; a GUID never recorded gives
                        // 0 and is included.
                        int intPatchRetryInfo = ReturnRetryInfoFromXMLNode(strGUID);

                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): intPatchRetryInfo = " + intPatchRetryInfo);

                        if (intPatchRetryInfo < 5)
                        {
                            DetectionStringList.Add(strGUID);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strGUID);

                            DetectionStringList.Add(strName);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strName);

                            DetectionStringList.Add(strSoftPAQ);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strSoftPAQ);

                            DetectionStringList.Add(strFile);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strFile);

                            DetectionStringList.Add(strPayloadVersion);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strPayloadVersion);
                        }
                    }
                }

                return DetectionStringList.ToArray();
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Catch statement = " + ex.Message);
                return DetectionStringList.ToArray();
            }
        }
        /// <summary>
        /// True when HPSFdetect.xml in the resource directory has a /Detect/Upgrade/GUID element
        /// with any text. SelectSingleNode looks only at the first match. A missing or unparsable
        /// file gives false.
        /// </summary>
        internal Boolean DORDALIOUpgradeDetected()
        {
            try
            {
                string strHPSFdetectResultsXMLpath = strDrariRixPath + "HPSFdetect.xml";
                string strPatchGUID = "/Detect/Upgrade/GUID";

                LogWrite.addEntry("App().CommonFunctions().DORDALIOUpgradeDetected(): Entering method.");
                XmlDocument xmlDoc = new XmlDocument();

                LogWrite.addEntry("App().CommonFunctions().DORDALIOUpgradeDetected(): Loading XML file: " + strHPSFdetectResultsXMLpath);
                xmlDoc.Load(strHPSFdetectResultsXMLpath);

                XmlNode xnUpgradeGUID = xmlDoc.SelectSingleNode(strPatchGUID);

                if (xnUpgradeGUID != null)
                {
                    if (xnUpgradeGUID.InnerText.Length > 0)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }
        internal Boolean ReconfirmObjects(string strRefGUID)
        {
            int intLaunchReturnCodeHPSFdetect = 0;

            try
            {
                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Entering method.");

                String strHPSFdetectEXEPath = strDrariRixPath + "HPSFdetect.exe";

                if (File.Exists(strHPSFdetectEXEPath))
                {
                    LogWrite.addEntry("App(): Launching HPSFdetect.exe.");

                    intLaunchReturnCodeHPSFdetect = launchEXE(strHPSFdetectEXEPath, "");

                    if (intLaunchReturnCodeHPSFdetect == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Read HPSFdetect.exe results.");

                        string strHPSFdetectResultsXMLpath = strDrariRixPath + "HPSFdetect.xml";

                        BuildDetectionStringArray(strHPSFdetectResultsXMLpath);

                        XmlDocument xmlDoc = new XmlDocument();

                        String strXMLfilePath = strHPSFdetectResultsXMLpath;
                        String strRefParentNodePath = "/Detect/Patch";
                        String strRefNodeName = "GUID";
                        String strRefNodeNameExpectedValue = strRefGUID;

                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Loading XML file: " + strXMLfilePath);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefParentNodePath = " + strRefParentNodePath);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefNodeName = " + strRefNodeName);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);

                        xmlDoc.Load(strXMLfilePath);
                        XmlNodeList xnPatch = xmlDoc.SelectNodes(strRefParentNodePath);

                        foreach (XmlNode xn in xnPatch)
                        {
                            string strGUID = xn[strRefNodeName].InnerText;

                            if (strGUID == strRefNodeNameExpectedValue)
                            {
                                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found in Patch section: " + strRefGUID);
                                return true;
                            }
                        }

                        strRefParentNodePath = "/Detect/Upgrade";

                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefParentNodePath = " + strRefParentNodePath);

                        xnPatch = xmlDoc.SelectNodes(strRefParentNodePath);

                        foreach (XmlNode xn in xnPatch)
                        {
                            string strGUID = xn[strRefNodeName].InnerText;

                            if (strGUID == strRefNodeNameExpectedValue)
                            {
                                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found in Upgrade section: " + strRefGUID);
                                return true;
                            }
                        }
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found: " + strRefGUID);
                        return false;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): HPSFdetect did not return 0.");
                        return false;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): HPSFdetect.exe does not exist.");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Catch statement = " + ex.Message);
                return false;
            }
        }
        internal String[] ReturnUpgradeXMLNodeValues(String strXMLfilePath)
        {
            String[] strNodeValues = new string[5];
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                String strGUID = "";
                String strName = "";
                String strSoftPAQ = "";
                String strURL = "";
                String strPayloadVersion = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);

                XmlNodeList xnPatch = xmlDoc.SelectNodes("/Detect/Upgrade");

                foreach (XmlNode xn in xnPatch)
                {
                    strGUID = xn["GUID"].InnerText;
                    strName = xn["Name"].InnerText;
                    strSoftPAQ = xn["SP"].InnerText;
                    strURL = xn["URL"].InnerText;
                    strPayloadVersion = xn["PayloadVersion"].InnerText;
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strGUID = " + strGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strName = " + strName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strSoftPAQ = " + strSoftPAQ);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strURL = " + strURL);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strPayloadVersion = " + strPayloadVersion);

                }

                 strNodeValues[0] = strGUID;
                 strNodeValues[1] = strName;
                 strNodeValues[2] = strSoftPAQ;
                 strNodeValues[3] = strURL;
                 strNodeValues[4] = strPayloadVersion;

                return strNodeValues;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Catch statement = " + ex.Message);

                strNodeValues[0] = "";
                strNodeValues[1] = "";
                strNodeValues[2] = "";
                strNodeValues[3] = "";
                strNodeValues[4] = "";

                return strNodeValues;
            }
        }
        internal String[] ReturnPatchXMLNodeValues(String strXMLfilePath)
        {
            List<String> PatchNodeValues = new List<string>();
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                String strGUID = "";
                String strName = "";
                String strSoftPAQ = "";
                String strFile = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);

                XmlNodeList xnPatch = xmlDoc.SelectNodes("/Detect/Patch");
                
                foreach (XmlNode xn in xnPatch)
                {
                    strGUID = xn["GUID"].InnerText;
                    strName = xn["Name"].InnerText;
                    strSoftPAQ = xn["SP"].InnerText;
                    strFile = xn["File"].InnerText;
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strGUID = " + strGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strName = " + strName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strSoftPAQ = " + strSoftPAQ);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strFile = " + strFile);

                    PatchNodeValues.Add(strGUID);
                    PatchNodeValues.Add(strName);
                    PatchNodeValues.Add(strSoftPAQ);
                    PatchNodeValues.Add(strFile);
                    PatchNodeValues.Add(""); // PayloadVersion: a patch has none; every item of the list has five fields
                }

                return PatchNodeValues.ToArray();
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Catch statement = " + ex.Message);

                return PatchNodeValues.ToArray();
            }
        }
        internal String[] ReturnUpdateXMLNodeValues(String strXMLfilePath)
        {
            List<String> PatchNodeValues = new List<string>();
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                String strGUID = "";
                String strName = "";
                String strSoftPAQ = "";
                String strURL = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);

                XmlNodeList xnPatch = xmlDoc.SelectNodes("/Detect/Patch");

                foreach (XmlNode xn in xnPatch)
                {
                    strGUID = xn["GUID"].InnerText;
                    strName = xn["Name"].InnerText;
                    strSoftPAQ = xn["SP"].InnerText;
                    strURL = xn["URL"].InnerText;
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strGUID = " + strGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strName = " + strName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strSoftPAQ = " + strSoftPAQ);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strURL = " + strURL);

                    PatchNodeValues.Add(strGUID);
                    PatchNodeValues.Add(strName);
                    PatchNodeValues.Add(strSoftPAQ);
                    PatchNodeValues.Add(strURL);
                }
                return PatchNodeValues.ToArray();
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Catch statement = " + ex.Message);

                return PatchNodeValues.ToArray();
            }
        }
        internal Boolean XMLNodeExistCheck(String strXMLfilePath, String strTargetNodePath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);

                // GET TARGET NODE INFORMATION
                XmlNode xnTarget = xmlDoc.SelectSingleNode(strTargetNodePath);
                if (xnTarget != null)
                {
                    LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Node: \"" + strTargetNodePath + "\" found. Returning true.");
                    return true;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Node: \"" + strTargetNodePath + "\" not found. Returning false.");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Catch statement: e = " + ex.Message);
                return false;
            }
        }
        internal String ReturnXMLNodeStringValueByNodeReference(String strXMLfilePath, String strRefParentNodePath, String strRefNodeName, String strRefNodeNameExpectedValue, String strTargetNodeName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();
                String strTargetValue = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);

                XmlNodeList xml = xmlDoc.SelectNodes(strRefParentNodePath);
                
                foreach (XmlNode xn in xml)
                {
                    string strRefNodeValue = xn[strRefNodeName].InnerText;

                    if (strRefNodeValue == strRefNodeNameExpectedValue)
                    {
                        strTargetValue = xn[strTargetNodeName].InnerText;
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Node value found: strTargetValue = " + strTargetValue.ToString());
                    }
                }

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strTargetValue = " + strTargetValue);

                return strTargetValue;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Catch statement = " + ex.Message);
                return "";
            }
        }
        internal String ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(string strXMLcontent, String strRefParentNodePath, String strRefNodeName, String strRefNodeNameExpectedValue, String strTargetNodeName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                String strTargetValue = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): Loading XML file: " + strXMLcontent);
                xmlDoc.LoadXml(strXMLcontent);

                XmlNodeList xml = xmlDoc.SelectNodes(strRefParentNodePath);

                foreach (XmlNode xn in xml)
                {
                    string strRefNodeValue = xn[strRefNodeName].InnerText;

                    if (strRefNodeValue == strRefNodeNameExpectedValue)
                    {
                        strTargetValue = xn[strTargetNodeName].InnerText;
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): Node value found: strTargetValue = " + strTargetValue.ToString());
                    }
                }

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): strTargetValue = " + strTargetValue);

                return strTargetValue;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReferenceFromXMLContent(): Catch statement = " + ex.Message);
                return "";
            }
        }
        internal Version ReturnXMLNodeValueByNodeReference(String strXMLContent, String strRefParentNodePath, String strRefNodeName, String strRefNodeNameExpectedValue, String strTargetNodeName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                Version targetVersion = new Version(0, 0, 0, 0);

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Loading XML file: " + strXMLContent);
                xmlDoc.LoadXml(strXMLContent);

                XmlNodeList xml = xmlDoc.SelectNodes(strRefParentNodePath);
                
                foreach (XmlNode xn in xml)
                {
                    string strRefNodeValue = xn[strRefNodeName].InnerText;

                    if (strRefNodeValue == strRefNodeNameExpectedValue)
                    {
                        targetVersion = new Version(xn[strTargetNodeName].InnerText);
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Node value found: FileVersionXML = " + targetVersion.ToString());
                    }
                }

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): FileVersionXML = " + targetVersion.ToString());

                return targetVersion;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Catch statement = " + ex.Message);
                return new Version(0, 0, 0, 0);
            }
        }
        internal int ReturnRetryInfoFromXMLNode(String strRefGUID)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();
                int intAttempts = 0;

                String strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                String strRefParentNodePath = "/Status/UPDATE";
                String strRefNodeName = "GUID";
                String strRefNodeNameExpectedValue = strRefGUID;
                String strTargetNodeName = "Attempts";

                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Loading XML file: " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strTargetNodeName = " + strTargetNodeName);

                xmlDoc.Load(strXMLfilePath);
                XmlNodeList xml = xmlDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xn in xml)
                {
                    string strRefNodeValue = xn[strRefNodeName].InnerText;
                    if (strRefNodeValue == strRefNodeNameExpectedValue)
                    {
                        intAttempts = Convert.ToInt32(xn[strTargetNodeName].InnerText);
                        LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Node value found: intAttempts = " + intAttempts);

                    }
                }

                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): intAttempts = " + intAttempts);

                return intAttempts;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Catch statement = " + ex.Message);
                return 0;
            }
        }
        internal int ModifyUpdateXMLFileNodeValueByNodeReference(String strRefGUID, String strTargetNodeName, String strTargetNodeValue)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Entering method.");

                XmlDocument xmlDoc = new XmlDocument();

                String strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                String strRefParentNodePath = "/Status/UPDATE";
                String strRefNodeName = "GUID";
                String strRefNodeNameExpectedValue = strRefGUID;

                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Loading XML file: " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strTargetNodeValue = " + strTargetNodeValue);

                xmlDoc.Load(strXMLfilePath);
                XmlNodeList xml = xmlDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xn in xml)
                {
                    string strRefNodeValue = xn[strRefNodeName].InnerText;

                    if (strRefNodeValue == strRefNodeNameExpectedValue)
                    {
                        xn[strTargetNodeName].InnerText = strTargetNodeValue;
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found.");
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found: Target Node, " + strTargetNodeName + ", changed to " + strTargetNodeValue);
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found: Committing changes.");

                        xmlDoc.Save(strXMLfilePath);
                        return 0;
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node not found.");
                return 1;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal int ModifyXMLFileNodeValue(String strXMLfilePath, String strTargetNodePath, String strTargetNodeValue)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Entering method.");

                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): strTargetNodePath = " + strTargetNodePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): strTargetNodeValue = " + strTargetNodeValue);
                
                XmlDocument xmlDoc = new XmlDocument();
                
                xmlDoc.Load(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Loaded XML file: " + strXMLfilePath);

                // GET TARGET NODE INFORMATION
                XmlNode xnTarget = xmlDoc.SelectSingleNode(strTargetNodePath);
                xnTarget.InnerText = strTargetNodeValue;
                xmlDoc.Save(strXMLfilePath);

                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Commit changes.");

                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal void CheckValidityAndCleanXMLStatusFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): Entering method.");

                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";

                bool boolUpdateNodeExists = XMLNodeExistCheck(strXMLfilePath, "/Status/UPDATE");

                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): boolUpdateNodeExists = " + boolUpdateNodeExists.ToString());

                if (!boolUpdateNodeExists)
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): File is not valid. Deleting status file.");
                    System.IO.File.Delete(strXMLfilePath);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): File is valid.");
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): Catch statement: e = " + ex.Message);
            }
        }
        internal int WriteXMLStatusFile(String strXMLfilePath, String strGuid, String strName, String strSP, String strType, String strStatus, String strResult, int intAttempts)
        {
            int intWriteXMLStatusFileReturnCode = 0;

            try
            {
                DateTime dtStart = System.DateTime.Now;

                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strGuid = " + strGuid);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): dtStart = " + dtStart.ToString());
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strName = " + strName);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strSP = " + strSP);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strType = " + strType);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strStatus = " + strStatus);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strResult = " + strResult);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): intAttempts = " + intAttempts.ToString());

                // ADD NEW STATUS NODE

                XmlDocument xmlDoc = new XmlDocument();

                // Check if xml file exists

                if (!File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Status File not found. Creating status file.");

                    intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + CreateXMLStatusFile();

                    LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): intWriteXMLStatusFileReturnCode = " + intWriteXMLStatusFileReturnCode);
                }

                xmlDoc.Load(strXMLfilePath);
                
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strXMLfilePath loaded.");

                XmlDocumentFragment xnF = xmlDoc.CreateDocumentFragment();

                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Creating InnerXml fragment text.");

                xnF.InnerXml = "<UPDATE>" +
                                    "<GUID>" + strGuid + "</GUID>" +
                                    "<Datetime>" + dtStart.ToString("yyyyMMdd:HHmmss") + "</Datetime>" +
                                    "<Name>" + strName + "</Name>" +
                                    "<SP>" + strSP + "</SP>" +
                                    "<TYPE>" + strType + "</TYPE>" +
                                    "<Status>" + strStatus + "</Status>" +
                                    "<Result>" + strResult + "</Result>" +
                                    "<Attempts>" + intAttempts.ToString() + "</Attempts>" +
                               "</UPDATE>";

                xmlDoc.DocumentElement.AppendChild(xnF);

                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): XML Fragment appended.");
                xmlDoc.Save(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): File saved. Exiting method. Exit code = " + intWriteXMLStatusFileReturnCode);
                return intWriteXMLStatusFileReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Catch statement. e = " + ex.Message);
                return 1;
            }
        }
        internal int AddModifyXMLStatusFile(String strGuid, String strName, String strSP, String strType, String strStatus, String strResult)
        {
            int intWriteXMLStatusFileReturnCode = 0;

            try
            {
                DateTime dtNow = System.DateTime.Now;
                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";

                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strGuid = " + strGuid);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): dtNow = " + dtNow.ToString());
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strName = " + strName);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strSP = " + strSP);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strType = " + strType);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strStatus = " + strStatus);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strResult = " + strResult);

                XmlDocument xmlDoc = new XmlDocument();

                // Check if xml file exists

                if (!File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Status File not found. Creating status file.");

                    intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + CreateXMLStatusFile();

                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intAddModifyXMLStatusFileReturnCode = " + intWriteXMLStatusFileReturnCode);
                }

                xmlDoc.Load(strXMLfilePath);

                var xnl = xmlDoc.SelectNodes("/Status/UPDATE");

                foreach (XmlNode xn in xnl)
                {
                    var strNodeValue = xn["GUID"].InnerText;

                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strNodeValue = " + strNodeValue);

                    // Details for same patch exist
                    if (strNodeValue == strGuid)
                    {
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Reference GUID node found.");
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Grabbing \"Attempt\" data.");

                        // Grab attempt data
                        int intPatchRetry = ReturnRetryInfoFromXMLNode(strGuid);

                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intPatchRetry = " + intPatchRetry);

                        string strUpdatedPatchRetry = (intPatchRetry + 1).ToString();
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strUpdatedPatchRetry = " + strUpdatedPatchRetry);

                        int intModifyXMLStatus = 0;

                        // CHANGE UPDATED SUCCESSFULLY UPDATED PATCH --> DATETIME
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Datetime", dtNow.ToString("yyyyMMdd:HHmmss"));
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Datetime\" = " + intModifyXMLStatus);
                        intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + intModifyXMLStatus;

                        // CHANGE UPDATED SUCCESSFULLY UPDATED PATCH --> STATUS
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Status", strStatus);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Status\" = " + intModifyXMLStatus);
                        intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + intModifyXMLStatus;

                        // CHANGE UPDATED SUCCESSFULLY UPDATED PATCH --> RESULT
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Result", strResult);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Result\" = " + intModifyXMLStatus);
                        intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + intModifyXMLStatus;

                        // CHANGE UPDATED SUCCESSFULLY UPDATED PATCH --> ATTEMPTS
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Attempts", strUpdatedPatchRetry);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Attempts\" = " + intModifyXMLStatus);
                        intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + intModifyXMLStatus;

                        return intWriteXMLStatusFileReturnCode;
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Reference GUID node not found. Creating new entry.");

                //CREATE NEW ENTRY.  

                int intCreateNewXMLStatusEntry = WriteXMLStatusFile(strXMLfilePath, strGuid, strName, strSP, strType, strStatus, strResult, 1);

                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intCreateNewXMLStatusEntry = " + intCreateNewXMLStatusEntry);

                intWriteXMLStatusFileReturnCode = intWriteXMLStatusFileReturnCode + intCreateNewXMLStatusEntry;

                return intWriteXMLStatusFileReturnCode;

            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Catch statement. e = " + ex.Message);
                return 1;
            }
        }
        internal void CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Entering method.");

                String strStatusFilePath = strDrariRixPath + "HPSFupdate.xml";

                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): strStatusFilePath = " + strStatusFilePath);

                DateTime dtNow = System.DateTime.Now;

                System.Xml.XmlTextWriter xtwStatusFile = new System.Xml.XmlTextWriter(strStatusFilePath, null);

                xtwStatusFile.WriteStartDocument();
                xtwStatusFile.WriteStartElement("Status");
                xtwStatusFile.WriteStartElement("Pending","");
                xtwStatusFile.WriteString("1");
                xtwStatusFile.WriteEndElement();
                xtwStatusFile.WriteStartElement("LastCheck", "");
                xtwStatusFile.WriteString(dtNow.ToString("yyyyMMdd:HHmmss"));
                xtwStatusFile.WriteEndElement();
                xtwStatusFile.WriteEndDocument();
                xtwStatusFile.Close();

                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Success. Exiting method.");


            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Catch statement: " + ex.Message);
            }
        }
        internal int CreateXMLStatusFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Entering method.");

                String strStatusFilePath = strDrariRixPath + "HPSFupdate.xml";

                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): strStatusFilePath = " + strStatusFilePath);

                DateTime dtNow = System.DateTime.Now;

                System.Xml.XmlTextWriter xtwStatusFile = new System.Xml.XmlTextWriter(strStatusFilePath, null);

                xtwStatusFile.WriteStartDocument();
                xtwStatusFile.WriteStartElement("Status");
                xtwStatusFile.WriteStartElement("Pending", "");
                xtwStatusFile.WriteString("0");
                xtwStatusFile.WriteEndElement();
                xtwStatusFile.WriteStartElement("LastCheck", "");
                xtwStatusFile.WriteString(dtNow.ToString("yyyyMMdd:HHmmss"));
                xtwStatusFile.WriteEndElement();
                xtwStatusFile.WriteEndDocument();
                xtwStatusFile.Close();

                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Success. Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Catch statement: " + ex.Message);
                return 1;
            }
        }
        internal int deleteCeementTemplate()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Entering method.");
  
                String templatePath = strDrariRixPath + "update.xml";

                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): templatePath = " + templatePath);

                if (File.Exists(templatePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): templatePath exists. Deleting template.");
                    File.Delete(templatePath);
                }

                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Exiting method.");

                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Catch statement: e = " + ex.Message);
            }

            return 1;
            
        }
        internal int createCeementTemplateBaseFile()
        {
            int intReturnCode = 0;

            try
            {
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Entering method.");

                String templatePath = strDrariRixPath + "update.xml";

                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): templatePath = " + templatePath);

                if (File.Exists(templatePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): templatePath exists. Deleting template.");
                    File.Delete(templatePath);
                }

                FileStream fileCeementTemplate = new FileStream(templatePath, FileMode.CreateNew, FileAccess.Write);
                fileCeementTemplate.Close();
                intReturnCode = intReturnCode + AddFileSecurity(templatePath);
                createTemplate(templatePath);

                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): intReturnCode = " + intReturnCode.ToString());

                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Exiting method.");
                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Catch statement: e = " + ex.Message);
                return 1;
            }
        }
        internal int createTemplate(string templatePath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Entering method.");

                XmlDocument doc = new XmlDocument();

                XmlNode docNode = doc.CreateXmlDeclaration("1.0", "UTF-8", null);
                doc.AppendChild(docNode);

                //Create new node <payload>
                XmlNode productsNode = doc.CreateElement("payload");
                doc.AppendChild(productsNode);

                addProductInfo(doc);
                addSessionTrackingInfo(doc);
                doc.Save(templatePath);

                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Catch statement: e = " + ex.Message);
                return 1;
            }
        }
        internal void addProductInfo(XmlDocument xDoc)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Entering method");

                XmlNode productsNode = xDoc.SelectSingleNode("payload");
                XmlElement productInfoElement = xDoc.CreateElement("element");
                productInfoElement.SetAttribute("name", "Product");
                productInfoElement.SetAttribute("type", "Description");
                productInfoElement.SetAttribute("sequence-id", "1");

                if (productsNode.FirstChild != null)
                {
                    productsNode.InsertBefore(productInfoElement, productsNode.FirstChild);
                }
                else
                {
                    productsNode.AppendChild(productInfoElement);
                }

                // Collect System info
                csSettings.getSysInformation();
                csSettings.getOSInformation();

                XmlElement element_ProductNumber = xDoc.CreateElement("attribute");
                element_ProductNumber.SetAttribute("name", "ProductNumber");
                element_ProductNumber.SetAttribute("value", csSettings.ProductNumber);
                productInfoElement.AppendChild(element_ProductNumber);

                XmlElement element_OS = xDoc.CreateElement("attribute");
                element_OS.SetAttribute("name", "OS");
                element_OS.SetAttribute("value", csSettings.OSName.ToString() + "." + csSettings.OS_SKU.ToString() + "." + csSettings.Architecture.ToString() + "." + csSettings.SPVersion.ToString());
                productInfoElement.AppendChild(element_OS);

                XmlElement element_Production = xDoc.CreateElement("attribute");
                element_Production.SetAttribute("name", "Production");
                element_Production.SetAttribute("value", csSettings.getBiosInfo());
                productInfoElement.AppendChild(element_Production);

                XmlElement element_MFGDate = xDoc.CreateElement("attribute");
                element_MFGDate.SetAttribute("name", "MFGDate");
                element_MFGDate.SetAttribute("value", csSettings.ManufacturingDate);
                productInfoElement.AppendChild(element_MFGDate);

                XmlElement element_SFVersion = xDoc.CreateElement("attribute");
                element_SFVersion.SetAttribute("name", "GARRIRAVersion");
                element_SFVersion.SetAttribute("value", csSettings.getGARRIRAVersion());
                productInfoElement.AppendChild(element_SFVersion);

                string strLocale = csSettings.getLocaleName(CultureInfo.CurrentUICulture.Name.ToLower());
                XmlElement element_Language = xDoc.CreateElement("attribute");
                element_Language.SetAttribute("name", "GARRIRALanguage");
                element_Language.SetAttribute("value", strLocale);
                productInfoElement.AppendChild(element_Language);

                XmlElement element_OptLevel = xDoc.CreateElement("attribute");
                element_OptLevel.SetAttribute("name", "OptLevel");
                element_OptLevel.SetAttribute("value", csSettings.getOptinLevel().ToString());
                productInfoElement.AppendChild(element_OptLevel);

                XmlElement element_a7 = xDoc.CreateElement("attribute");
                element_a7.SetAttribute("name", "a7");
                element_a7.SetAttribute("value", "98");
                productInfoElement.AppendChild(element_a7);

                XmlElement element_a8 = xDoc.CreateElement("attribute");
                element_a8.SetAttribute("name", "a8");
                element_a8.SetAttribute("value", "98");
                productInfoElement.AppendChild(element_a8);

                XmlElement element_a9 = xDoc.CreateElement("attribute");
                element_a9.SetAttribute("name", "a9");
                string Preload_Update_Availability = csSettings.getUpdateData();
                element_a9.SetAttribute("value", Preload_Update_Availability);
                productInfoElement.AppendChild(element_a9);

                // Country location
                XmlElement element_a10 = xDoc.CreateElement("attribute");
                element_a10.SetAttribute("name", "a10");
                element_a10.SetAttribute("value", csSettings.getLocation());
                productInfoElement.AppendChild(element_a10);

                XmlElement element_a11 = xDoc.CreateElement("attribute");
                element_a11.SetAttribute("name", "a11");
                element_a11.SetAttribute("value", "98");
                productInfoElement.AppendChild(element_a11);
  
                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Exiting method.");
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Catch statement: e = " + ex.Message);
            }
        }
        internal void addSessionTrackingInfo(XmlDocument xDoc)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Entering method.");

                XmlNode productsNode = xDoc.SelectSingleNode("payload");
                XmlElement sessionInfoElement = xDoc.CreateElement("session-tracking-info");
                sessionInfoElement.SetAttribute("appName", "GARRIRA");

                if (productsNode.FirstChild != null)
                {
                    productsNode.InsertBefore(sessionInfoElement, productsNode.FirstChild);
                }
                else
                {
                    productsNode.AppendChild(sessionInfoElement);
                }

                XmlElement element_DataVersion = xDoc.CreateElement("attribute");
                element_DataVersion.SetAttribute("name", "DataVersion");
                element_DataVersion.SetAttribute("value", "1.0");
                sessionInfoElement.AppendChild(element_DataVersion);

                DateTime dt = csSettings.getCurrentDate();

                XmlElement element_start = xDoc.CreateElement("attribute");
                element_start.SetAttribute("name", "start");
                element_start.SetAttribute("value", dt.ToString("M/d/yyyy H:mm:ss UTC"));
                sessionInfoElement.AppendChild(element_start);

                
                System.Collections.ArrayList myarraylist = new System.Collections.ArrayList();
                string ceement_Events = "";

                if (myarraylist.Count == 0)
                {
                    ceement_Events = "0" + ',';
                }
                else
                {
                    for (int k = 0; k < myarraylist.Count; k++)
                    {

                        ceement_Events = ceement_Events + myarraylist[k] + ',';
                    }
                }


                XmlElement element_a3 = xDoc.CreateElement("attribute");
                element_a3.SetAttribute("name", "a3");
                element_a3.SetAttribute("value", "0");
                sessionInfoElement.AppendChild(element_a3);

                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Exiting method.");
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Catch statement: e = " + ex.Message);
            }
        }
        internal Boolean CheckPreserveCeementFileRegistryKey()
        {
            try
            {
                String strCheckPreserveFile = (String)Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\DORDALIOTest").GetValue("SendLog", "0");
                
                if (strCheckPreserveFile == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }
        internal int CheckAndReportObjectResult(string[] strListPatches, int intPatchListIndex, string strNewStatus, string strResult)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Entering method.");

                // Create initial Ceement template
                int intReturnCode = 0;

                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Calling deleteCeementTemplate() method.");
                intReturnCode = intReturnCode + deleteCeementTemplate();
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);

                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Calling createCeementTemplateBaseFile() method.");
                intReturnCode = intReturnCode + createCeementTemplateBaseFile();
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);
                
                csSession SFSession;
                SFSession = new csSession();

                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                string strPatchGUID = strListPatches[5 * intPatchListIndex];
                string strPatchName = strListPatches[5 * intPatchListIndex + 1];
                string strPatchSP = strListPatches[5 * intPatchListIndex + 2];
                string strPatchFile = strListPatches[5 * intPatchListIndex + 3];
                string strOldStatus = ReturnXMLNodeStringValueByNodeReference(strXMLfilePath, "/Status/UPDATE", "GUID", strPatchGUID, "Status");


                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intPatchListIndex = " + intPatchListIndex);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strResult = " + strResult);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchGUID = " + strPatchGUID);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchName = " + strPatchName);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchSP = " + strPatchSP);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchFile = " + strPatchFile);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strOldStatus = " + strOldStatus);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strNewStatus = " + strNewStatus);

                if (strOldStatus != strNewStatus)
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Different status detected.");

                    Boolean boolIsSoftPaq = false;
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Creating Ceement data.");

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {
                        boolIsSoftPaq = true;
                    }

                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): boolIsSoftPaq = " + boolIsSoftPaq);

                    SFSession.ActionGuid = strPatchGUID;
                    SFSession.ActionName = strPatchName;
                    
                    if (boolIsSoftPaq)
                    {
                        SFSession.ActionType = csSession.ActionTypeEnum.Update;
                    }
                    else
                    {
                        SFSession.ActionType = csSession.ActionTypeEnum.Patch;
                    }
                    SFSession.ActionImportance = csSession.ActionImportanceEnum.Critical;
                    SFSession.ActionSource = csSession.ActionSourceEnum.ActiveCheck;
                    SFSession.ActionSoftPaq = strPatchSP;

                    String result = (String)Application.Current.Properties["IssueResult"];

                    string strOtherCode = "";
                    string strOtherText = "";

                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): sResult = " + result);


                    if (result == "Postpone")
                    {
                        SFSession.ActionStatus = csSession.ActionStatusEnum.NoAction;
                    }
                    else
                    {
                        SFSession.ActionStatus = csSession.ActionStatusEnum.Applied;
                    }

                    // If result is something other than empty string
                    if (!String.IsNullOrEmpty(result))
                    {
                        SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.NoSubCode;

                        if (result == "FailDownload")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.FailDownload;
                        }
                        else if (result == "SuccessNoReboot")                   
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.SuccessNoReboot;
                        }
                        else if (result == "SuccessReboot")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.SuccessReboot;
                        }
                        else if (result == "AlreadyUpToDate")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.SuccessNoReboot;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.SuccessAlreadyUpToDate;
                        }
                        else if (result == "LockedLocaleDirectory")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.LockedLocaleDir;
                        }
                        else if (result == "InstallTimeout")                 
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.FailTimeout;
                        }
                        else if (result == "SoftPAQNotInTemp")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.SoftPAQNotInTemp;
                        }
                        else if (result == "PatchFileNotFound")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.PatchFileNotFound;
                        }
                        else if (result == "CabExtractFail")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.CabExtractFail;
                        }
                        else if (result == "HPSignatureVerificationFailed")                 
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.HPSignatureVerificationFailed;
                        }
                        else if (result == "NotAdmin")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.NotAdmin;
                        }
                        else if (result == "SoftPAQNoExitCode")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.SoftPAQNoExitCode;
                        }
                        else if (result == "Postpone")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Postpone1Week;
                        }
                        else if (result == "FailForceCloseDORDALIO")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.FailForceCloseDORDALIO;
                        }
                        else if (result == "FailForceCloseDORDALIOUpdateEXE1")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.FailForceCloseDORDALIOUpdateEXE1;
                        }
                        else if (result == "Cancel")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                        }
                        else if (result == "DrariRixAlreadyRunning")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDrariRixAlreadyRunning;
                        }
                        else if (result == "DORDALIOAlreadyRunning")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDORDALIOAlreadyRunning;
                        }
                        else if (result == "NotAdmin")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelNotAdmin;
                        }
                        else if (result == "FTPConnectError")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelNotConnected;
                        }
                        else if (result == "DISMIsRunning")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDISM;
                        }
                        else if (result == "NoBITSAvailable")                
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.BITSNotAvailable;
                        }
                        else
                        {
                            switch (result)
                            {
                                case "0":
                                    strOtherCode = "1"; //Success No Reboot
                                    break;
                                case "3010":
                                    strOtherCode = "2"; //Success Reboot
                                    break;
                                case "3":
                                    strOtherCode = "3"; //Cancel
                                    break;
                                default: 
                                    strOtherCode = "15"; //NoResultError
                                    strOtherText = result;
                                    break;
                            }

                            LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strOtherCode = " + strOtherCode);
                        }
                    }
                    else
                    {
                        SFSession.ActionResult = FixableIssues.IssueResult.NoResultError;
                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Issue result = No Result Error");
                    }

                    SFSession.addActionInfo(strOtherCode, strOtherText);

                    if (GlobalDataClass.boolReportingEnabled)
                    {
                        string[] strOutputCodeConversions = convertReturnCodeToIIS(result);

                        string strDescCode =  strOutputCodeConversions[0];
                        string strDescSubcode = strOutputCodeConversions[1];

                        IISReporting objIISReporting;

                        objIISReporting = new IISReporting();

                        objIISReporting.reportIIS(false, true, strPatchGUID, strPatchSP, strDescCode, strDescSubcode);

                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): SFSession.closeSaveSession() called.");
                        SFSession.closeSaveSession();
                    }

                    csSettings.AddFileSecurityToProgramDataFiles();
                }

                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Exiting method.");

                return intReturnCode;

            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Catch statement: " + ex.Message);
                return 1;
            }
        }

        internal string[] convertReturnCodeToIIS(string sResult)
        {
            try
            {
                string strDescCode = "";
                string strDescSubcode = "";

                if (!String.IsNullOrEmpty(sResult))
                {
                    strDescSubcode = FixableIssues.IssueResultSubCode.NoSubCode.ToString();

                    if (sResult == "FailDownload")
                    {
                        strDescCode = FixableIssues.IssueResult.FailDownload.ToString();
                    }
                    else if (sResult == "SuccessNoReboot")
                    {
                        strDescCode = FixableIssues.IssueResult.SuccessNoReboot.ToString();
                    }
                    else if (sResult == "SuccessReboot")
                    {
                        strDescCode = FixableIssues.IssueResult.SuccessReboot.ToString();
                    }
                    else if (sResult == "AlreadyUpToDate")
                    {
                        strDescCode = FixableIssues.IssueResult.SuccessNoReboot.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.SuccessAlreadyUpToDate.ToString();
                    }
                    else if (sResult == "LockedLocaleDirectory")
                    {
                        strDescCode = FixableIssues.IssueResult.LockedLocaleDir.ToString();
                    }
                    else if (sResult == "InstallTimeout")
                    {
                        strDescCode = FixableIssues.IssueResult.FailTimeout.ToString();
                    }
                    else if (sResult == "SoftPAQNotInTemp")
                    {
                        strDescCode = FixableIssues.IssueResult.SoftPAQNotInTemp.ToString();
                    }
                    else if (sResult == "PatchFileNotFound")
                    {
                        strDescCode = FixableIssues.IssueResult.PatchFileNotFound.ToString();
                    }
                    else if (sResult == "CabExtractFail")
                    {
                        strDescCode = FixableIssues.IssueResult.CabExtractFail.ToString();
                    }
                    else if (sResult == "HPSignatureVerificationFailed")
                    {
                        strDescCode = FixableIssues.IssueResult.HPSignatureVerificationFailed.ToString();
                    }
                    else if (sResult == "NotAdmin")
                    {
                        strDescCode = FixableIssues.IssueResult.NotAdmin.ToString();
                    }
                    else if (sResult == "SoftPAQNoExitCode")
                    {
                        strDescCode = FixableIssues.IssueResult.SoftPAQNoExitCode.ToString();
                    }
                    else if (sResult == "Postpone")
                    {
                        strDescCode = FixableIssues.IssueResult.Postpone1Week.ToString();
                    }
                    else if (sResult == "FailForceCloseDORDALIO")
                    {
                        strDescCode = FixableIssues.IssueResult.FailForceCloseDORDALIO.ToString();
                    }
                    else if (sResult == "FailForceCloseDORDALIOUpdateEXE1")
                    {
                        strDescCode = FixableIssues.IssueResult.FailForceCloseDORDALIOUpdateEXE1.ToString();
                    }
                    else if (sResult == "Cancel")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                    }
                    else if (sResult == "DrariRixAlreadyRunning")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.CancelDrariRixAlreadyRunning.ToString();
                    }
                    else if (sResult == "DORDALIOAlreadyRunning")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.CancelDORDALIOAlreadyRunning.ToString();
                    }
                    else if (sResult == "NotAdmin")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.CancelNotAdmin.ToString();
                    }
                    else if (sResult == "FTPConnectError")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.CancelNotConnected.ToString();
                    }
                    else if (sResult == "DISMIsRunning")
                    {
                        strDescCode = FixableIssues.IssueResult.Cancel.ToString();
                        strDescSubcode = FixableIssues.IssueResultSubCode.CancelDISM.ToString();
                    }
                    else
                    {
                        switch (sResult)
                        {
                            case "0":
                                strDescCode = "1"; //Success No Reboot
                                break;
                            case "3010":
                                strDescCode = "2"; //Success Reboot
                                break;
                            case "3":
                                strDescCode = "3"; //Cancel
                                break;
                            default:
                                strDescCode = "15"; //NoResultError
                                strDescSubcode = sResult;
                                break;
                        }

                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strOtherCode = " + strDescCode);
                    }
                }
                else
                {
                    strDescCode = FixableIssues.IssueResult.NoResultError.ToString();
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Issue result = No Result Error");
                }

                return new List<string>{strDescCode, strDescSubcode}.ToArray();
            }
            catch
            {
                return new List<string> { "", "" }.ToArray();
            }
        }

        internal void CreateSendReport(int intResult, string strLaunchPoint)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateSendReport(): Entering method.");
                
                Reporting OSReporting = new DrariRix.Models.Reporting();
                ApplicationData OSappObject = new ApplicationData();

                _Property OSprop_Name = new _Property();
                OSprop_Name.Value = "DrariRix";
                OSprop_Name.Index = 0;
                OSprop_Name.Type = "a";

                _Property OSprop_DrariRixVersion = new _Property();

                Version DrariRixLocalVersion = new Version(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(4));

                OSprop_DrariRixVersion.Value = DrariRixLocalVersion.ToString();
                OSprop_DrariRixVersion.Index = 1;
                OSprop_DrariRixVersion.Type = "a";

                _Property OSprop_HPSFfixEXEVersion = new _Property();
                OSprop_HPSFfixEXEVersion.Value = "0";
                OSprop_HPSFfixEXEVersion.Index = 2;
                OSprop_HPSFfixEXEVersion.Type = "a";

                _Property OSprop_LaunchPoint = new _Property();
                OSprop_LaunchPoint.Value = strLaunchPoint;
                OSprop_LaunchPoint.Index = 3;
                OSprop_LaunchPoint.Type = "a";

                _Property OSprop_HPSFfixEXEDownloadTime = new _Property();

                string convertedTime = "00.00.00.00";

                OSprop_HPSFfixEXEDownloadTime.Value = convertedTime;
                OSprop_HPSFfixEXEDownloadTime.Index = 4;
                OSprop_HPSFfixEXEDownloadTime.Type = "a";

                _Property OSprop_Result = new _Property();
                OSprop_Result.Value = intResult.ToString();
                OSprop_Result.Index = 5;
                OSprop_Result.Type = "a";

                OSappObject.addProperty(OSprop_Name);
                OSappObject.addProperty(OSprop_DrariRixVersion);
                OSappObject.addProperty(OSprop_HPSFfixEXEVersion);
                OSappObject.addProperty(OSprop_LaunchPoint);
                OSappObject.addProperty(OSprop_HPSFfixEXEDownloadTime);
                OSappObject.addProperty(OSprop_Result);

                int intReportingReturnCode = OSReporting.sendReport(OSappObject, 0);

                if (intReportingReturnCode != 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().CreateSendReport(): Reporting.getSendError() = " + OSReporting.getSendError());
                }
            }
            catch { }
        }
        internal int PatchesPostponed(string[] strListPatches)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Entering method.");

                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";

                int intReturnCode = 0;

                for (int i = 0; 5 * i < strListPatches.Length; i++)
                {
                    Boolean boolIsSoftPaq = false;

                    strPatchGUID = strListPatches[5 * i];
                    strPatchName = strListPatches[5 * i + 1];
                    strPatchSP = strListPatches[5 * i + 2];
                    strPatchFile = strListPatches[5 * i + 3];
                    var strPatchPayloadVersion = strListPatches[5 * i + 4];

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {
                        boolIsSoftPaq = true;
                    }

                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Patches Detected FOR loop: Index x = " + i);
                    
                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): FOR loop: Index " + i + ": " + strPatchGUID + ". Creating Ceement data.");
                    intReturnCode = intReturnCode + CheckAndReportObjectResult(strListPatches, i, "postpone", "7");

                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): FOR loop: Index " + i + ": " + strPatchGUID + ". Updating status log.");
                    if (boolIsSoftPaq)
                    {
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "postpone", "7");
                    }
                    else
                    {
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "postpone", "7");
                    }
                }

                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Catch statement: " + ex.Message);
                return 1;
            }
        }
        
        internal int LaunchPatches(string[] strListPatches)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Entering method.");

                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";

                int intReturnCode = 0;

                for (int i = 0; 5 * i < strListPatches.Length; i++)
                {
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Patches Detected FOR loop: Index x = " + i);

                    strPatchGUID = strListPatches[5 * i];
                    strPatchName = strListPatches[5 * i + 1];
                    strPatchSP = strListPatches[5 * i + 2];
                    strPatchFile = strListPatches[5 * i + 3];
                    var strPatchPayloadVersion = strListPatches[5 * i + 4];

                    Boolean boolIsSoftPaq = false;

                    string strExtractedPatchFilePath = "";

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {
                        boolIsSoftPaq = true;
                    }

                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i);
                    
                    if (!boolIsSoftPaq)
                    {
                        String strPatchFileExtractDestinationPath = strDrariRixPath + strPatchSP + "\\";
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": strPatchFileExtractDestinationPath = " + strPatchFileExtractDestinationPath);
                      
                        strExtractedPatchFilePath = strPatchFileExtractDestinationPath + "setup.exe";

                    }
                    else
                    {
                        strPatchFile = strPatchFile.Substring(strPatchFile.LastIndexOf('/'));
                        strExtractedPatchFilePath = strDrariRixPath + strPatchFile;
                    }

                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": strExtractedPatchFilePath = " + strExtractedPatchFilePath);
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": Checking issue: " + strPatchGUID + " for retry count.");

                    int intRetry = ReturnRetryInfoFromXMLNode(strPatchGUID);

                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": intRetry = " + intRetry);

                    if (intRetry < 5)
                    {
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": Retry for issue is less than 5.");
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": Checking for existance of extracted setup.exe.");

                        if (File.Exists(strExtractedPatchFilePath))
                        {
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": File verified as exists.");
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": Doing object detection reconfirmation.");

                            Boolean boolFinalDetectVerify = ReconfirmObjects(strPatchGUID);

                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": boolFinalDetectVerify = " + boolFinalDetectVerify);

                            if (boolFinalDetectVerify)
                            {
                                int intLaunchPatchReturnCode = 0;

                                if (!boolIsSoftPaq)
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": File is a patch. Launching patch.");
                                    intLaunchPatchReturnCode = launchEXE(strExtractedPatchFilePath, "");
                                }
                                else
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": File is a SoftPAQ. Launching SoftPAQ.");
                                    intLaunchPatchReturnCode = launchSP(strExtractedPatchFilePath, "");

                                    if (intLaunchPatchReturnCode == 0 || intLaunchPatchReturnCode == 3010)
                                    {
                                        RevealCommunicatorTaskIcon();
                                    }
                                }

                                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": intLaunchPatchReturnCode = " + intLaunchPatchReturnCode);

                                intReturnCode = intReturnCode + intLaunchPatchReturnCode;
                                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": intReturnCode = " + intReturnCode);


                                if (intLaunchPatchReturnCode == 0)
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + " launched succesfully.");

                                    Application.Current.Properties["IssueResult"] = "SuccessNoReboot";

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, i, "pass", "0");

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". intReturnCode = " + intReturnCode);

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                }
                                else if (intLaunchPatchReturnCode == 3010)
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + " launched succesfully.");
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + " . Request for reboot made.  Updating status log.");

                                    Application.Current.Properties["IssueResult"] = "SuccessReboot";

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, i, "pass", "3010");

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". intReturnCode = " + intReturnCode);

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "pass", intLaunchPatchReturnCode.ToString());
                                    }

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Calling DORDALIO reboot.");
                                    callDORDALIOReboot();
                                }
                                else
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + " error occured.  Return code = " + intLaunchPatchReturnCode + "Updating status log.");

                                    Application.Current.Properties["IssueResult"] = intLaunchPatchReturnCode.ToString();
                                    
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, i, "fail", intLaunchPatchReturnCode.ToString());

                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "fail", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", intLaunchPatchReturnCode.ToString());
                                    }
                                }
                            }
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + i + ": Patch file does not exist.");
                            Application.Current.Properties["IssueResult"] = "CabExtractFail";
                            AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", "98900");
                        }
                    }
                }

                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Exiting FOR loop.");

                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): All patches executed.");
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Calling UpdateGARRIRAUpdateFilePendingStatus() method.");

                intReturnCode = intReturnCode + UpdateGARRIRAUpdateFilePendingStatus();

                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Exiting method.");

                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Catch statement = " + ex.Message);
                return 1;
            }
        }

        internal int callDORDALIOReboot()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().callDORDALIOReboot(): Entering method.");

                string strMainAppPath = SFSettings.getMainAppPath() + "GARRIRA.exe";

                if (File.Exists(strMainAppPath))
                {
                    ProcessStartInfo oInfo = new ProcessStartInfo();
                    Process oHotFix = new Process();

                    oInfo.FileName = strMainAppPath;
                    oInfo.Arguments = "/Reboot";

                    oHotFix.StartInfo = oInfo;

                    oHotFix.Start();

                    return 0;
                }
                else
                    return 1;
                
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().callDORDALIOReboot(): Catch statement = " + ex.Message);
                return 1;
            }

        }

        // HPSFfix EXE specific methods
        internal int downloadVerifyExtractCabFile(String strCabFile, String strServerLocation)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Entering method.");

                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strServerLocation = " + strServerLocation);

                int intReturnCode = 0;

                int intDownloadHPSFfixEXECabReturnCode = DownloadCabFile(strCabFile, strServerLocation);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intDownloadHPSFfixEXECabReturnCode = " + intDownloadHPSFfixEXECabReturnCode);


                int intVerifyAndMoveCabFileReturnCode = VerifyAndMoveCabFile(strCabFile);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intVerifyAndMoveCabFileReturnCode = " + intVerifyAndMoveCabFileReturnCode);


                // Create file download + path variables
                string strCabFileDestinationPath = (strDrariRixPath + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strCabFileDestinationPath = " + strCabFileDestinationPath);

                string strDrariRixPathStripped = strDrariRixPath.Substring(0, strDrariRixPath.Length - 1);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strDrariRixPathStripped = " + strDrariRixPathStripped);


                int intLaunchUnzipEXEReturnCode = launchUnzip(strCabFileDestinationPath, strDrariRixPathStripped, "", "");
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intLaunchUnzipEXEReturnCode = " + intLaunchUnzipEXEReturnCode);

                

                intReturnCode = intDownloadHPSFfixEXECabReturnCode + intVerifyAndMoveCabFileReturnCode + intLaunchUnzipEXEReturnCode;

                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Exiting method.");


                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Catch statement: e = " + ex.Message.ToString());
                return 1;
            }
        }
        internal int launchUnzip(String strCabFilePath, String strTargetBasePath, String strTargetFolder, String args)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strCabFilePath = " + strCabFilePath);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetBasePath = " + strTargetBasePath);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetFolder = " + strTargetFolder);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): args = " + args);

                if (File.Exists(strCabFilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Launch path exists.");
                    string strDestinationPath = "";

                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetFolder = " + strTargetFolder);
                    if(strTargetFolder == "")
                    {
                        strDestinationPath = (strTargetBasePath);
                    }
                    else
                    {
                        strDestinationPath = (strTargetBasePath + strTargetFolder + "\\");
                    }
                    
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strDestinationPath = " + strDestinationPath);

                    if (!Directory.Exists(strDestinationPath))
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Destination path \"" + strDestinationPath + "\" does not exists. Creating directory.");

                        Directory.CreateDirectory(strDestinationPath);
                    }

                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Preparing CAB signature verification.");

                    // Verify HP signature.
                    int intVerifyHPSignatureReturnCode = verifyHPSignature(strCabFilePath);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB signature verified.");

                        String strExtractEXEpath = strDrariRixPath + "unzip.exe";

                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strUnzipEXEpath = " + strExtractEXEpath);

                        ProcessStartInfo oInfo = new ProcessStartInfo();
                        Process oHotFix = new Process();

                        oInfo.FileName = strExtractEXEpath;
                        oInfo.Arguments = "-qq \"" + strCabFilePath + "\" -d \"" + strTargetBasePath + strTargetFolder + "\"";

                        oInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        oInfo.CreateNoWindow = true;
                        oHotFix.StartInfo = oInfo;

                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Arguments = " + oInfo.Arguments);

                        oHotFix.Start();
                        oHotFix.WaitForExit();

                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB succesfully extracted. Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB signature verification failed.  Exiting method.");
                        return 1;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB not found. Exiting method.");
                    return 1;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Error occurred e = " + ex.Message.ToString());
                return 1;
            }
        }
        internal int VerifyAndMoveCabFile(String strCabFile)
        {
            try
            {
                int intReturnCode = 0;

                String strTempFilePath = tempdir + "\\" + strCabFile;
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): strTempFilePath = " + strTempFilePath);

                if (File.Exists(strTempFilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): File exist check in TEMP directory passed.");

                    // Verify HP signature.
                    int intVerifyHPSignatureReturnCode = verifyHPSignature(strTempFilePath);

                    intReturnCode = intReturnCode + intVerifyHPSignatureReturnCode;

                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): intVerifyHPSignatureReturnCode = " + intVerifyHPSignatureReturnCode);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): intReturnCode = " + intReturnCode);

                    if (intVerifyHPSignatureReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Entering section.");

                        String strPatchFileDestinationPath = strDrariRixPath + strCabFile;
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: strPatchFileDestinationPath = " + strPatchFileDestinationPath);

                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Copying file from temp to programdata directory.");
                        intReturnCode = intReturnCode + CopyExe2ToDir(strTempFilePath, strPatchFileDestinationPath);
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intReturnCode = " + intReturnCode);


                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Using CabArc extracting CAB file = " + strCabFile);

                        // The folder goes without its trailing "\", which would escape the closing quote of -d.
                        int intExtractCAB = launchCabarc(strPatchFileDestinationPath, strDrariRixPath.Substring(0, strDrariRixPath.Length - 1), "", "");
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intExtractCAB = " + intExtractCAB); 
                        
                        intReturnCode = intReturnCode + intExtractCAB;
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intReturnCode = " + intReturnCode);
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): File exist check in TEMP directory failed.");
                }

                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): Catch statement = " + ex.Message);
                return 1;
            }
        }

        // Patch specific methods
        internal int DownloadCabFile(String strCabFile, String strServerLocation)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Initializing patch data for XML document.");

                String plid = getPLID();
                String strServerFile = "";
                int intReturnCode = 0;

                strServerFile = "http://" + strServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + plid + "/Resources/"+GlobalDataClass.UpdaterServerDirectory +"/" + strCabFile;
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strServerLocation = " + strServerLocation);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strServerFile = " + strServerFile);

                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Calling downloadFile method for cab file.");
                int intCabFileDownloadReturnCode = downloadFile(strServerFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): intCabFileDownloadReturnCode = " + intCabFileDownloadReturnCode);
                intReturnCode = intReturnCode + intCabFileDownloadReturnCode;
            
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Exiting method. intReturnCode = " + intReturnCode);

                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Catch statement = " + ex.Message);
                return 1;

            }
        }
        internal int VerifyAndMovePatchCabs(string[] strListPatches)
        {
            try
            {
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";
                int intReturnCode = 0;

                for (int i = 0; 5 * i < strListPatches.Length; i++)
                {
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index x = " + i);

                    strPatchGUID = strListPatches[5 * i];
                    strPatchName = strListPatches[5 * i + 1];
                    strPatchSP = strListPatches[5 * i + 2];
                    strPatchFile = strListPatches[5 * i + 3];
                    var strPatchPayloadVersion = strListPatches[5 * i + 4];

                    Boolean boolIsSoftPaq = false;

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): Patches Detected FOR loop: Index x = " + i + ": FTP SoftPAQ path detected");
                        strPatchFile = strPatchFile.Substring(strPatchFile.LastIndexOf('/'));
                        boolIsSoftPaq = true;
                    }

                    String strTempFilePath = tempdir + "\\" + strPatchFile;
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": strPatchGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": strPatchName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": strPatchSP = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": strPatchFile = " + strPatchFile);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": strTempFilePath = " + strTempFilePath);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": boolIsSoftPAQ = " + boolIsSoftPaq);


                    if (File.Exists(strTempFilePath))
                    {
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": File exist check in TEMP directory passed.");

                        // Verify HP signature.
                        int intVerifyHPSignatureReturnCode = verifyHPSignature(strTempFilePath);

                        intReturnCode = intReturnCode + intVerifyHPSignatureReturnCode;

                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": intVerifyHPSignatureReturnCode = " + intVerifyHPSignatureReturnCode);
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": intReturnCode = " + intReturnCode);

                        if (intVerifyHPSignatureReturnCode == 0)
                        {
                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: Entering section.");

                            String strPatchFileDestinationPath = strDrariRixPath + strPatchFile;

                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: strPatchFileDestinationPath = " + strPatchFileDestinationPath);

                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: Copying file from temp to programdata directory.");
                            intReturnCode = intReturnCode + CopyExe2ToDir(strTempFilePath, strPatchFileDestinationPath);

                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: intReturnCode = " + intReturnCode);

                            if (boolIsSoftPaq)
                            {
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: SoftPAQ detected.  No extraction required.");
                                // Dont need to do anything for SoftPaq
                            }
                            else
                            {
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: Using CabArc extracting CAB file = " + strPatchFile);

                                int intExtractCAB = launchCabarc(strPatchFileDestinationPath, strDrariRixPath, strPatchSP, "");

                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: intExtractCAB = " + intExtractCAB);

                                intReturnCode = intReturnCode + intExtractCAB;

                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": HP Signature verified section: intReturnCode = " + intReturnCode);
                            }
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + i + ": File exist check in TEMP directory failed.");
                        Application.Current.Properties["IssueResult"] = "SoftPAQNotInTemp";
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", "98886");
                    }
                }
                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal int DownloadPatchFiles(string[] strListPatches, string strServerLocation)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Initializing patch data for XML document.");

                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";
                string strPatchPayloadVersion = "";
                String plid = getPLID();
                String strServerFile = "";

                int intReturnCode = 0;

                for (int i = 0; 5 * i < strListPatches.Length; i++)
                {
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + i);

                    strPatchGUID = strListPatches[5 * i];
                    strPatchName = strListPatches[5 * i + 1];
                    strPatchSP = strListPatches[5 * i + 2];
                    strPatchFile = strListPatches[5 * i + 3];
                    strPatchPayloadVersion = strListPatches[5 * i + 4];

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {
                        LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + i + ": FTP SoftPAQ path detected");
                        strServerFile = strPatchFile;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + i + ": Patch file name detected");
                        strServerFile = "http://" + strServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + plid + "/Resources/"+GlobalDataClass.UpdaterServerDirectory +"/" + strPatchFile;
                    }

                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strPatchGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strPatchName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strPatchSP = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strPatchFile = " + strPatchFile);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strPayloadVersion = " + strPatchPayloadVersion);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strServerLocation = " + strServerLocation);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": strServerFile = " + strServerFile);

                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": Calling downloadFile method for patch file.");
                    int intPatchFileDownloadReturnCode = downloadFile(strServerFile);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": intPatchFileDownloadReturnCode = " + intPatchFileDownloadReturnCode);

                    if (intPatchFileDownloadReturnCode != 0)
                    {
                        CheckAndReportObjectResult(strListPatches, i, "fail", "3");
                    }

                    intReturnCode = intReturnCode + intPatchFileDownloadReturnCode;
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + i + ": intReturnCode = " + intReturnCode);

                }
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Exiting method. intReturnCode = " + intReturnCode);
                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal int UpdateGARRIRAUpdateFilePendingStatus()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Entering method.");

                int intPendingActionCount = 0;

                XmlDocument xmlDoc = new XmlDocument();
                String strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                String strTargetNodeValue = "Status";

                DateTime dt = System.DateTime.Now;

                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Loading XML file: " + strXMLfilePath);
                xmlDoc.Load(strXMLfilePath);
                XmlNodeList xnlStatus = xmlDoc.SelectNodes("/Status/UPDATE");

                foreach (XmlNode xn in xnlStatus)
                {
                    string strStatus = xn[strTargetNodeValue].InnerText;
                    if (strStatus == "fail" || strStatus == "cancel" || strStatus == "postpone")
                    {
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): fail, cancel, or postpone status found.");
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Checking Attempts information.");

                        String strRefGUID = xn["GUID"].InnerText;
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): strRefGUID = " + strRefGUID);

                        int intActionAttemptCount = ReturnRetryInfoFromXMLNode(strRefGUID);
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intActionAttemptCount = " + intActionAttemptCount);


                        if (intActionAttemptCount < 5)
                        {
                            intPendingActionCount++;
                            LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Retry of pending action less than 5. Incrementing pending count.");
                            LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intPendingActionCount = " + intPendingActionCount);
                        }
                    }
                }

                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Exiting XML navigation FOR loop.");
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Final value for intPendingActionCount = " + intPendingActionCount);

                xnlStatus = xmlDoc.SelectNodes("/Status");
                foreach (XmlNode xn in xnlStatus)
                {
                    xn["Pending"].InnerText = intPendingActionCount.ToString();
                    xn["LastCheck"].InnerText = dt.ToString("yyyyMMdd:HHmmss");
                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Updated Pending node with final intPendingActionCount.");

                }
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intPendingActionCount = " + intPendingActionCount);
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): dtStart = " + dt.ToString("yyyyMMdd:HHmmss"));
                
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Committing XML Modification to XML file.");
                xmlDoc.Save(strXMLfilePath);

                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Check for Pending count 0.");

                if (intPendingActionCount == 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Pending count 0: Preparing to call WCF call to messenger.");

                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Pending count 0: Preparing to call AllPendingTaskComplete() method.");
                    AllPendingUpdatesPatchesComplete();
                }
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal void AllPendingUpdatesPatchesComplete()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Entering section.");
                SendNoPendingUpdatesMessage();
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Execution successful.");
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Catch statement = " + ex.Message);
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Catch statement: No error being passed back to rest of execution.");
            }
        }
        
        internal int DownloadHPSFfixEXE()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Entering method.");

                int intReturnCode = 0;

                string strServerAddress = getServerAddress();
                string strHPSFfixEXETempPath = tempdir + "\\HPSFfix.exe";
                string strHPSFfixEXEResourcePath = strDrariRixPath + "HPSFfix.exe";

                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Gettting PLID.");
                String strPLID = getPLID();
                String strFile = "HPSFfix.exe";

                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strPLID = " + strPLID);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strFile = " + strFile);

                string strHPSFfixEXEServerPath = ("http://" + strServerAddress + "/hpapps/OnlineDiag/ActiveCheck/" + strPLID + "/Resources/"+GlobalDataClass.UpdaterServerDirectory +"/" + strFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strHPSFfixEXEServerPath = " + strHPSFfixEXEServerPath);

                // Download new HPSFfix into %temp% directory
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Download new HPSFfix into %temp% directory.");
                intReturnCode = intReturnCode + downloadFile(strHPSFfixEXEServerPath);


                // Check HPSFfix signature
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Verifying HP signature for file: " + strHPSFfixEXETempPath);
                int intVerifyHPSFfixEXE = verifyHPSignature(strHPSFfixEXETempPath);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): intVerifyHPSFfixEXE = " + intVerifyHPSFfixEXE);
                intReturnCode = intReturnCode + intVerifyHPSFfixEXE;


                // Copy HPSFfix from temp to ResourceDir
                if (intVerifyHPSFfixEXE == 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: Copying HPSFfix.exe from TEMP to Resource directory.");
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: strHPSFfixEXETempPath = " + strHPSFfixEXETempPath);
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: strHPSFfixEXEResourcePath = " + strHPSFfixEXEResourcePath);

                    intReturnCode = intReturnCode + CopyExe2ToDir(strHPSFfixEXETempPath, strHPSFfixEXEResourcePath);
                }

                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Leaving method.");

                return intReturnCode;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Catch statement: Returning 1. e = " + ex.Message);
                return 1;
            }
        }
        internal void RevealCommunicatorTaskIcon()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().RevealCommunicatorTaskIcon(): Entering method.");

                // Messenger initialization block
                IXVEVO.SupportFramework.Communicator.MessengerCommunicator Messenger = new IXVEVO.SupportFramework.Communicator.MessengerCommunicator();

                // Messenger -> Show icon
                LogWrite.addEntry("App().CommonFunctions().RevealCommunicatorTaskIcon(): Calling MessengerCommunicator.ShowTaskbar().");
                Messenger.ShowTaskbar();

                // Reset Messenger state green / > to green /
                Messenger.SetActionMessage(0);

            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().RevealCommunicatorTaskIcon(): Catch statement = " + ex.Message);
            }
        }
        internal void FixCommunicatorStateFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().FixCommunicatorStateFile(): Entering method.");

                LogWrite.addEntry("App().CommonFunctions().FixCommunicatorStateFile(): Calling DetectCommunicatorStateFileFreeze().");
                if (DetectCommunicatorStateFileFreeze())
                {
                    LogWrite.addEntry("App().CommonFunctions().FixCommunicatorStateFile(): Freezed Communicator state detected.");

                    LogWrite.addEntry("App().CommonFunctions().FixCommunicatorStateFile(): Calling ResetCommunicatorStateFile().");
                    ResetCommunicatorStateFile();
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().FixCommunicatorStateFile(): Catch statement = " + ex.Message);
            }
            
        }
        internal Boolean DetectCommunicatorStateFileFreeze()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Entering method.");

                // Do not test routine more than once
                LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Checking MellaDor\\DrariRix\\GARRIRACommunicator20130917 registry key flag.");
                if (RegistryReaderSoftware("MellaDor\\DrariRix\\GARRIRACommunicator20130917") != "1")
                {
                    LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Registry key flag not set.  Proceeding with test.");

                    LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Calling ReadCommunicatorStateFile().");
                    if (ReadCommunicatorStateFile() == "4")
                    {
                        LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Rest state is 4.");

                        LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Calling SendNoPendingUpdatesMessage().");
                        SendNoPendingUpdatesMessage();

                        LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Calling ReadCommunicatorStateFile().");
                        if (ReadCommunicatorStateFile() == "4")
                        {
                            LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Rest state is still 4.");
                            LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Rest state frozen detected. Returning True.");
                            return true;
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Rest state is not 4.");

                            LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Calling SendPendingUpdatesMessage().");
                            SendPendingUpdatesMessage();
                        }
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Rest state frozen not detected. Returning False.");
                return false;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().DetectCommunicatorStateFileFreeze(): Catch statement = " + ex.Message);
                return false;
            }
        }
        internal string ReadCommunicatorStateFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReadCommunicatorStateFile(): Entering method.");

                string strRestState = "";


                string strProgramDataPath = Environment.ExpandEnvironmentVariables("%programdata%");
                string strXMLfilePath = strProgramDataPath + "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger\\GARRIRAMsgrStatus.xml";

                if (File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().ReadCommunicatorStateFile(): Communicator state file exists.");

                    XmlDocument xmlDoc = new XmlDocument();

                    xmlDoc.Load(strXMLfilePath);

                    XmlNodeList xnl = xmlDoc.SelectNodes("Status");

                    foreach (XmlNode xn in xnl)
                    {
                        strRestState = xn["RestState"].InnerText;
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ReadCommunicatorStateFile(): Rest State = " + strRestState);
                return strRestState;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ReadCommunicatorStateFile(): Catch statement = " + ex.Message);
                return "";
            }
        }
        internal void ResetCommunicatorStateFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ResetCommunicatorStateFile(): Entering method.");

                string strProgramDataPath = Environment.ExpandEnvironmentVariables("%programdata%");
                string strXMLfilePath = strProgramDataPath + "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger\\GARRIRAMsgrStatus.xml";

                if (File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().ResetCommunicatorStateFile(): Messenger state file exists.");

                    XmlDocument xmlDoc = new XmlDocument();

                    xmlDoc.Load(strXMLfilePath);

                    XmlNodeList xnl = xmlDoc.SelectNodes("Status");

                    foreach (XmlNode xn in xnl)
                    {
                        xn["RestState"].InnerText = "0";
                        xmlDoc.Save(strXMLfilePath);
                    }

                    LogWrite.addEntry("App().CommonFunctions().ResetCommunicatorStateFile(): Messenger rest state set to 0.");
                    LogWrite.addEntry("App().CommonFunctions().ResetCommunicatorStateFile(): GARRIRACommunicator20130917 registry flag set.");

                    SoftwareRegistryWriter("MellaDor\\DrariRix\\GARRIRACommunicator20130917", "1");
                }


            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().ResetCommunicatorStateFile(): Catch statement = " + ex.Message);
            }
        }
        internal void SendPendingUpdatesMessage()
        {
            try
            {
                // Messenger initialization block
                IXVEVO.SupportFramework.Communicator.MessengerCommunicator Messenger = new IXVEVO.SupportFramework.Communicator.MessengerCommunicator();
                Messenger.SetUpdateMessage(1);
            }
            catch
            {

            }
        }
        internal void SendNoPendingUpdatesMessage()
        {
            try
            {
                // Messenger initialization block
                IXVEVO.SupportFramework.Communicator.MessengerCommunicator Messenger = new IXVEVO.SupportFramework.Communicator.MessengerCommunicator();
                Messenger.SetUpdateMessage(0);
            }
            catch
            {

            }
        }
        internal Boolean IsDORDALIOIdle()
        {
            try
            {
                IXVEVO.SupportFramework.Communicator.DORDALIOCommunicator  DORDALIOCommunicator = new IXVEVO.SupportFramework.Communicator.DORDALIOCommunicator();
                bool idle = DORDALIOCommunicator.IsIdle();
                return idle;
            }
            catch
            {
                return false;
            }
        }
        internal void DORDALIOSafeClose()
        {
            try
            {
                IXVEVO.SupportFramework.Communicator.DORDALIOCommunicator DORDALIOCommunicator = new IXVEVO.SupportFramework.Communicator.DORDALIOCommunicator();
                DORDALIOCommunicator.CloseSafely();
            }
            catch
            {

            }
        }
        internal int startTask(String strTask, String strTaskPath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().startTask(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().startTask(): strTask = " + strTask);
                LogWrite.addEntry("App().CommonFunctions().startTask(): strTaskPath = " + strTaskPath);

                Process p = new Process();

                String args = "/run /TN \"MellaDor\\IXVEVO Support Assistant\\" + strTask + "\"";

                ProcessStartInfo pInfo = new ProcessStartInfo();

                pInfo.FileName = windir + "\\System32\\schtasks";
                pInfo.Arguments = args;
                pInfo.WindowStyle = ProcessWindowStyle.Hidden;
                pInfo.CreateNoWindow = true;

                p.StartInfo = pInfo;
                p.Start();
                p.WaitForExit();

                LogWrite.addEntry("App().CommonFunctions().startTask(): Task execution successful. Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().startTask(): Catch statement = " + ex.Message);
                return 1;
            }
        }
        internal int CreateGeneralTask(String strTaskName, String strTaskPath, String strTaskDescription, String strFilePath, String strTaskFlag, Boolean boolIsSilent)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strName = " + strTaskName);
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskPath = " + strTaskPath);
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strDescription = " + strTaskDescription);
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strFilePath = " + strFilePath);
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskFlag = " + strTaskFlag);
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): boolIsSilent = " + boolIsSilent);

                var Now = getLocalizedDate();

                Scheduler Scheduling = new Scheduler();

                Now = Now.AddHours(-1);
                string strNow = getLocalizedDateString(Now);

                Scheduling.createTask(true, strTaskName, strTaskPath, strTaskDescription, strNow, 0, _TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON, strFilePath, strTaskFlag);

            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): Catch statement = " + ex.Message);
                return 1;
            }
            return 0;
        }
        internal void CheckDORDALIOScanTaskImminent()
        {
            try
            {
                Scheduler Scheduling = new Scheduler();

                DateTime dtNow = getLocalizedDate().AddHours(1);
                DateTime dtDORDALIOScan = Scheduling.GetNextRunDate("PC Health Analysis");

                if (dtDORDALIOScan <= dtNow)
                {
                    String message = "Need to launch scan";
                }
            }
            catch
            {

            }
        }
        internal int CreateRescheduleTask(String strTaskName, String strTaskPath, String strTaskDescription, String strFilePath, String strTaskFlag)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): strName = " + strTaskName);
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): strTaskPath = " + strTaskPath);
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): strDescription = " + strTaskDescription);
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): strFilePath = " + strFilePath);
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): strTaskFlag = " + strTaskFlag);

                var Now = getLocalizedDate();
                
                Scheduler Scheduling = new Scheduler();

                Now = Now.AddHours(2);
                string strNow = getLocalizedDateString(Now);

                Scheduling.createTask(true, strTaskName, strTaskPath, strTaskDescription, strNow, 1, _TASK_TRIGGER_TYPE2.TASK_TRIGGER_TIME, strFilePath, strTaskFlag);
                
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateRescheduleTask(): Catch statement = " + ex.Message);
                return 1;
            }
            return 0;
        }
        internal void CheckDORDALIOScanTaskImminent(String strTaskArgs)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckDORDALIOScanTaskImminent(): Entering method.");

                Scheduler Scheduling = new Scheduler();

                DateTime dtNow = getLocalizedDate().AddHours(1);
                DateTime dtDORDALIOScan = Scheduling.GetNextRunDate("PC Health Analysis");

                LogWrite.addEntry("App().CommonFunctions().CheckDORDALIOScanTaskImminent(): dtDORDALIOScan = " + dtDORDALIOScan);
                LogWrite.addEntry("App().CommonFunctions().CheckDORDALIOScanTaskImminent(): dtNow + 1 = " + dtNow);

                if (dtDORDALIOScan < dtNow || csSettings.isTaskRunning("GARRIRA"))
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckDORDALIOScanTaskImminent(): DORDALIO Scan is imminent.");

                    string strFilePath = strDrariRixPath + "DrariRix.exe";

                    strTaskArgs = "/draririxreshedule " + strTaskArgs;

                    var intResult = CreateRescheduleTask("DrariRixRedux", "\\MellaDor\\IXVEVO Support Assistant", "GARRIRA Updater Rescheduled.", strFilePath, strTaskArgs);

                    LogWrite.addEntry("App().CommonFunctions().CheckDORDALIOScanTaskImminent(): DORDALIO Scan is imminent: ReturnCode = " + intResult);

                    Environment.Exit(0);
                }
            }
            catch
            {

            }
        }
        internal DateTime getLocalizedDate()
        {
            DateTime dt_FormattedDateTime;

            try
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Entering method.");

                //If OS is arabic, strip timezone info from timestamp. Ar locale timezone causes XML error.
                if ((System.Threading.Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar")))
                {
                    DateTime _dt_start_time = Convert.ToDateTime(DateTime.Now); //Date time in current culture.
                    DateTimeFormatInfo dateTimeFormatInfo = new CultureInfo("en-US", false).DateTimeFormat;//Date time format Info.
                    dt_FormattedDateTime = Convert.ToDateTime(new DateTime(_dt_start_time.Year, _dt_start_time.Month, _dt_start_time.Day, _dt_start_time.Hour, _dt_start_time.Minute, _dt_start_time.Second), dateTimeFormatInfo);

                    LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): FormattedDateTime = " + dt_FormattedDateTime);

                    return dt_FormattedDateTime;
                }

                //Exact date that to be reported to Ceement. This is locale specific.
                dt_FormattedDateTime = Convert.ToDateTime((DateTime.Now), new CultureInfo("en-US"));

                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): FormattedDateTime = " + dt_FormattedDateTime);

                return dt_FormattedDateTime;

                
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Catch statement e = " + ex.Message);

                dt_FormattedDateTime = Convert.ToDateTime((DateTime.Now), new CultureInfo("en-US"));

                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Catch statement FormattedDateTime = " + dt_FormattedDateTime);

                return dt_FormattedDateTime;
            }
        }
        internal string getLocalizedDateString(DateTime dt)
        {
            string strResult;

            try
            {

                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): Entering method.");

                if ((System.Threading.Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar")))
                {
                    DateTimeFormatInfo dateTimeFormatInfo = new CultureInfo("en-US", false).DateTimeFormat;
                    strResult = dt.ToString("yyyy-MM-ddTHH:mm:ss", dateTimeFormatInfo);

                    LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);

                    return strResult;
                }

                strResult = dt.ToString("yyyy-MM-ddTHH:mm:ss", new CultureInfo("en-US"));

                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);

                return strResult;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): Catch statement. e = " + ex.Message);

                strResult = dt.Date.ToString("yyyy-MM-ddTHH:mm:ss", new CultureInfo("en-US"));

                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);

                return strResult;
            }
        }

        internal String getUsername()
        {
            try
            {

                LogWrite.addEntry("App().CommonFunctions().getUsername(): Entering method.");

                string strUserName;
                string strFullUserName;
                ObjectQuery qry = new ObjectQuery("SELECT * FROM Win32_ComputerSystem");
                ManagementObjectSearcher search = new ManagementObjectSearcher(qry);
                ManagementObjectCollection coll = search.Get();
                foreach (ManagementObject mo in coll)
                {
                    strFullUserName = mo["UserName"].ToString();

                    strFullUserName.LastIndexOf('\\');
                    strUserName = strFullUserName.Substring(strFullUserName.LastIndexOf('\\') + 1);

                    LogWrite.addEntry("App().CommonFunctions().getUsername(): strUserName = " + strUserName);

                    return strUserName;
                }

                LogWrite.addEntry("App().CommonFunctions().getUsername(): No user name found. Return NULL");
                return "NULL";
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getUsername(): Catch statement = " + ex.Message);
                return "NULL";

            }
        }
        internal String getSYSID()
        {
            try
            {

                LogWrite.addEntry("App().CommonFunctions().getSYSID(): Entering method.");

                String str;
                ObjectQuery qry = new ObjectQuery("SELECT * FROM Win32_Baseboard");
                ManagementObjectSearcher search = new ManagementObjectSearcher(qry);
                ManagementObjectCollection coll = search.Get();
                foreach (ManagementObject mo in coll)
                {
                    str = mo["Product"].ToString();

                    LogWrite.addEntry("App().CommonFunctions().getSYSID(): strSYSID = " + str);

                    return str;
                }

                LogWrite.addEntry("App().CommonFunctions().getSYSID(): No SYSID found. Return \"\"");
                return "";
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getSYSID(): Catch statement = " + ex.Message);
                return "NULL";

            }
        }
        internal int createPLIDBackup()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Entering method.");

                String strPLID = getPLID();

                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): strPLID = " + strPLID);

                int intPLIDWriteResult = SoftwareRegistryWriter("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup", strPLID);

                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): intPLIDWriteResult = " + intPLIDWriteResult);

                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Exiting method.");

                return intPLIDWriteResult;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Catch statement = " + ex.Message);
                return 1; ;
            }

        }
        internal String getPLID()
        {
            LogWrite.addEntry("App().CommonFunctions().getPLID():Entering method.");

            try
            {
                String strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\ProductLine");

                if (strReadPLIDRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLID(): Registry Key value unreadable.");

                    strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup");

                    LogWrite.addEntry("App().CommonFunctions().getPLID(): Result = " + strReadPLIDRegistryResult);
                    return strReadPLIDRegistryResult; ;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLID(): ProductLineID key found.");
                    LogWrite.addEntry("App().CommonFunctions().getPLID(): strReadPLIDRegistryResult = " + strReadPLIDRegistryResult);

                    return strReadPLIDRegistryResult;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getPLID(): Catch statement = " + ex.Message);
                
                String strReadPLIDBackupRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup");

                LogWrite.addEntry("App().CommonFunctions().getPLID(): Result = " + strReadPLIDBackupRegistryResult);
                return strReadPLIDBackupRegistryResult;
            }
        }
        internal String getPLIDBackup()
        {
            LogWrite.addEntry("App().CommonFunctions().getPLIDBackup():Entering method.");

            try
            {
                String strReadPLIDBackupRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\CPSS\\ServerName");

                if (strReadPLIDBackupRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Registry Key value unreadable.");
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Result = \"\"");

                    return "";
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): ProductLineIDBackup key found.");
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): strReadPLIDBackupRegistryResult = " + strReadPLIDBackupRegistryResult);

  
                    return strReadPLIDBackupRegistryResult; ;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Catch statement = " + ex.Message);
                return "";
            }
        }
        internal int CopyExe2ToDir(String strFileSourcePath, String strFileTargetPath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): strFileSourcePath = " + strFileSourcePath);
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): strFileTargetPath = " + strFileTargetPath);

                if (File.Exists(strFileTargetPath))
                {
                    LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Target file already detected. Deleting file.");
                    File.Delete(strFileTargetPath);
                }

                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Copying file to new location.");
                File.Copy(strFileSourcePath, strFileTargetPath);

                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Adding file security.");
                AddReadExecuteFileSecurity(strFileTargetPath);
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Catch statement = " + ex.Message);
                return 1;
            }

            if (File.Exists(strFileTargetPath))
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): File copy to new location SUCCESS! Exiting method.");

                return 0;
            }
            else
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): File copy to new location FAIL! Exiting method.");

                return 1;
            }
        }
        
        private int AddReadExecuteFileSecurity(string FileName)
        {
            try
            {
                if (!File.Exists(FileName))
                {
                    return 1;
                }

                FileInfo fInfo = new FileInfo(FileName);
                SecurityIdentifier account = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
                FileSecurity fSecurity = fInfo.GetAccessControl();
                fSecurity.AddAccessRule(new FileSystemAccessRule(account, FileSystemRights.ReadAndExecute, AccessControlType.Allow));
                fInfo.SetAccessControl(fSecurity);
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AddReadExecuteFileSecurity(): Catch statement. e = " + ex.Message);
                return 1;
            }
        }

        internal int AddFileSecurity(string FileName)
        {

            try
            {
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FileName = " + FileName);

                if (File.Exists(FileName))
                {
                    LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FileName, " + FileName + ", exists.");
                    FileInfo fInfo = new FileInfo(FileName);
                    SecurityIdentifier account = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
                    FileSecurity fSecurity = fInfo.GetAccessControl();
                    fSecurity.AddAccessRule(new FileSystemAccessRule(account, FileSystemRights.FullControl, AccessControlType.Allow));
                    fInfo.SetAccessControl(fSecurity);

                    LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): SUCCESS! Exiting method.");
                    return 0;
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FAIL! Exiting method.");
                    return 1;
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): Catch statement. e = " + ex.Message);
                return 1;
            }
        }
        internal List<String> RegistryWriter(String strRegKeyPath, object objRegKeyValue,  List<String> DebugLog)
        {
            try
            {
                if (strRegKeyPath.Substring(0, 5).ToLower().Contains("hklm\\") || strRegKeyPath.ToLower().Contains("hkey_local_machine") || strRegKeyPath.ToLower().Contains("hkey_lm"))
                {
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKLM section");

                    
                    string strOS = "";
                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    if (is64BitSystem())
                    {
                        strOS = "Wow6432Node\\";
                    }

                    if (strRegKeyPath.ToLower().Contains("hkey_local_machine"))
                    {
                        intRegPathSpacingOffSet = 18;
                    }
                    else if (strRegKeyPath.ToLower().Contains("hkey_lm"))
                    {
                        intRegPathSpacingOffSet = 7;
                    }
                    else
                    {
                        intRegPathSpacingOffSet = 4;
                    }

                    if (strRegKeyPath.ToLower().Contains("hklm\\software") || strRegKeyPath.ToLower().Contains("hkey_local_machine\\software") || strRegKeyPath.ToLower().Contains("hkey_lm\\software"))
                    {
                        strKey = "SOFTWARE\\" + strOS + strRegKeyPath.Substring(strRegKeyPath.ToLower().IndexOf("software\\") + 9, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 10);
                    }
                    else
                    {
                        strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);
                    }

                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);

                    RegistryKey regKey = Registry.LocalMachine.CreateSubKey(strKey);

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue);

                    regKey.SetValue(strRegKeyValueName, objRegKeyValue);
                    regKey.Close();

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKLM section");
                }
                else if (strRegKeyPath.Substring(0, 4).ToLower().Contains("hku\\") || strRegKeyPath.ToLower().Contains("hkey_users") || strRegKeyPath.ToLower().Contains("hkey_u"))
                {
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKU section");
 
                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    if (strRegKeyPath.ToLower().Contains("hkey_users"))
                    {
                        intRegPathSpacingOffSet = 10;
                    }
                    else if (strRegKeyPath.ToLower().Contains("hkey_u"))
                    {
                        intRegPathSpacingOffSet = 6;
                    }
                    else
                    {
                        intRegPathSpacingOffSet = 3;
                    }

                    strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);

                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);

                    RegistryKey regKey = Registry.Users.CreateSubKey(strKey);

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue);

                    regKey.SetValue(strRegKeyValueName, objRegKeyValue);
                    regKey.Close();

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKU section");

                }
                else if (strRegKeyPath.Substring(0, 5).ToLower().Contains("hkcr\\") || strRegKeyPath.ToLower().Contains("hkey_classes_root\\") || strRegKeyPath.ToLower().Contains("hkey_cr"))
                {
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKCR section");

                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    if (strRegKeyPath.ToLower().Contains("hkey_classes_root"))
                    {
                        intRegPathSpacingOffSet = 17;
                    }
                    else if (strRegKeyPath.ToLower().Contains("hkey_cr"))
                    {
                        intRegPathSpacingOffSet = 7;
                    }
                    else
                    {
                        intRegPathSpacingOffSet = 4;
                    }

                    strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);

                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);

                    RegistryKey regKey = Registry.ClassesRoot.CreateSubKey(strKey);

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue);

                    regKey.SetValue(strRegKeyValueName, objRegKeyValue);
                    regKey.Close();

                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKCR section");

                }

                return DebugLog;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Catch statement. Error = " + ex.Message);
                return DebugLog;
            }
        }
        internal String DetectDebug()
        {
            try
            {
                String strCheckDebug = (String)Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport\\DORDALIOTest").GetValue("Debug");
                
                if (strCheckDebug == null)
                {
                    return "false";
                }

                return strCheckDebug;
            }
            catch
            {
                return "false";
            }
        }
        internal void copyFileToResourceDir(string OutputPath, string FileName)
        {
            string tempExtractPath = Environment.GetEnvironmentVariable("temp") + "\\";

            string copyPath = OutputPath + "\\" + FileName;


            try
            {

                Assembly a = Assembly.GetExecutingAssembly();
                byte[] buffer = new byte[0];
                using (Stream s = a.GetManifestResourceStream("Resource." + FileName))
                {
                    buffer = new byte[s.Length];
                    s.Read(buffer, 0, buffer.Length);
                    s.Close();
                    s.Dispose();
                };
                using (Stream o = File.Create(copyPath))
                {
                    o.Write(buffer, 0, buffer.Length);
                    o.Close();
                    o.Dispose();
                }

                do
                {
                } while (!File.Exists(copyPath));
            }
            catch
            {

            }
        }
        internal String getStartUpPath()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer\\Shell Folders");

                Object o = rk.GetValue("Common Programs");

                String location = (String)o;

                return location;
            }
            catch
            {
                return "";
            }
        }
        internal Boolean SYSIDCheck(String[] strArraySYSID)
        {
            try
            {
                String strWMIModel = ReturnWMISYSID();

                for (int i = 0; i < strArraySYSID.Length; i++)
                {
                    if (strArraySYSID[i] == strWMIModel)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }
        internal String ReturnWMISYSID()
        {
            try
            {
                String str;
                ObjectQuery qry = new ObjectQuery("SELECT * FROM Win32_BaseBoard");
                ManagementObjectSearcher search = new ManagementObjectSearcher(qry);
                ManagementObjectCollection coll = search.Get();
                foreach (ManagementObject mo in coll)
                {
                    str = mo["Product"].ToString();
                    if ((str != "") || (str != null))
                    {

                        return str;
                    }
                }
                return "";
            }
            catch
            {
                return "";
            }
        }
        internal String set64BitPath()
        {
            try
            {
                string strOS = "";

                if (is64BitSystem())
                {
                    strOS = "Wow6432Node\\";
                }
                return strOS;
            }
            catch
            {
                return "";
            }
        }
        internal Boolean is64BitSystem()
        {
            if (File.Exists("c:\\windows\\syswow64\\notepad.exe"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        internal Boolean CheckSilenceAndOptinForPatchInstall()
        {
            killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.CommonFunctions().CheckSilenceAndOptinForPatchInstall(): WaitWindow.exe closed.");

            if (!GlobalDataClass.OptionS || GlobalDataClass.InstallOptIn)
            {
                return true;
            }

            return false;
        }
        internal String PostPromptForUpdateActions(string strServerLocation)
        {
            Boolean boolSilenceNotActiveResult = CheckSilenceAndOptinForPatchInstall();

            if (boolSilenceNotActiveResult)
            {
                // Check for HPSFfix patch file
                if (!GlobalDataClass.GARRIRAFixFlag)
                {
                    CreateCallThreadSeperation(strServerLocation);
                }
                else
                {
                    // At the point where a patch or update has been detected.  DORDALIO is no longer busy.  Logic to proceed with an install.
                    LogWrite.addEntry("All requirements met.  Proceed to Update/Patch installation");

                    LogWrite.addEntry("App.CommonFunctions().PostPromptForUpdateActions(): Navigating to Install page.");
                    return "InstallPatches";
                }

                return "SystemUpToDate";
            }
            else
            {
                LogWrite.addEntry("App.CommonFunctions().PostPromptForUpdateActions(): Updates or patches detected: Scheduled task with not high enough optin status detected");

                ScheduledTaskNoPriorityActions();

                return "SystemUpToDate";
            }
        }
        internal void CreateCallThreadSeperation(string strServerLocation)
        {
            // Post if HPSFfix not there
            LogWrite.addEntry("HPSFfix not detected. Scheduling HPSFfix to create thread seperation");
            int intReturnCode = 0;

            int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = 0;
            if (!GlobalDataClass.HPSFfixAlreadyDownloaded)
            {
                intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = downloadVerifyExtractCabFile("HPSFfixEXE.cab", strServerLocation);
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode);

                if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
                {
                    GlobalDataClass.HPSFfixAlreadyDownloaded = true;
                }
            }
            intReturnCode = intReturnCode + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
            LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): intReturnCode = " + intReturnCode);

            if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
            {
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Creating HPSFfix.exe task to launch.");

                string strFilePath = strDrariRixPath + "HPSFfix.exe";

                string strTaskArgs = "/hpsffix";

                if (GlobalDataClass.OptionA)
                {
                    strTaskArgs = strTaskArgs + " /a";
                }

                if (GlobalDataClass.OptionM)
                {
                    strTaskArgs = strTaskArgs + " /m";
                }

                strTaskArgs = strTaskArgs + " /p " + GlobalDataClass.strLaunchPoint;

                if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt)
                {
                    strTaskArgs = strTaskArgs + " /promptaccept";
                }

                strTaskArgs = strTaskArgs + " /NoNewDrariRix";

                strTaskArgs = strTaskArgs + " /hpsfversion " + GlobalDataClass.DrariRixCheck + " " + GlobalDataClass.HPSFdetectCheck + " " + GlobalDataClass.ReportingEnabled;

                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): strTaskArgs = " + strTaskArgs);

                intReturnCode = intReturnCode + CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strFilePath, strTaskArgs, !GlobalDataClass.Visibility);

                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Sleeping 3 seconds while task is created.");

                Thread.Sleep(3000);

                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Launching HPSFfix task.");

                startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");

                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Sleeping 10 seconds while task is launched.");

                Thread.Sleep(10000);

                Environment.Exit(1);
            }
        }
        internal void ScheduledTaskNoPriorityActions()
        {
            killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
     
            if (!File.Exists(GlobalDataClass.XMLfilePath))
            {
                LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
            }

            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
            ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "1");

            Environment.Exit(0);

        }
        internal void DeleteUpdater6Directory()
        {
            string strUpdater6path = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater\\";

            if (Directory.Exists(strUpdater6path))
            {
                Directory.Delete(strUpdater6path, true);
            }
                
        }
    }

}
