/*
 * Downloads an updater action item's executable into the temp folder with a BITS job and reports
 * success as a bool. Before creating the job, the code probes the file's URL over HTTP.
 * DownloadItems drives the sequence. It rewrites the item's ftp URL to an HTTP host taken from
 * GlobalDataClass, calls isFilePresent, cancels older jobs with the same display name, then
 * creates and fills a job. doJob then polls that job once per second until it transfers, errors or
 * about 1800 polls pass. The shared isSuccessful field is reset at the start of each download and
 * can be cleared by the job event handlers as well as by doJob's result. OSInformation builds OS
 * description strings from WMI, one of which goes into the probe's User-Agent header. LogWriter
 * appends timestamped lines only when a registry value enables logging.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Threading;
using System.Windows;

using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.Utilities;
using Microsoft.Msdn.Samples.BITS;
using Microsoft.Win32;

using System.Security.Policy;
using System.Collections.Generic;

namespace DrariRix.Models
{
    /// <summary>
    /// Runs one download at a time per instance, because the job, target URL and success flag live
    /// in instance fields that each DownloadItems call overwrites.
    /// </summary>
    public class BITSDownloadManager
    {
        private Microsoft.Msdn.Samples.BITS.Job job;
        private string fileLocation;
        private bool isSuccessful;
        private string sActionProgress;
        private Manager manager = new Manager();
        /// <summary>
        /// Captured when the instance is constructed, so a later change to
        /// GlobalDataClass.SoftPaqFtpAddress is not seen by the URL rewrites in this instance.
        /// </summary>
        private string SoftPaqFtpAddress = GlobalDataClass.SoftPaqFtpAddress;
        private CommonFunctions cf = new CommonFunctions();
        private LogWriter LogWrite = new LogWriter();

        /// <summary>
        /// Returns true only when the internet check passes, the HTTP probe opens the file and
        /// doJob returns true, with no event handler having cleared isSuccessful meanwhile. Any
        /// exception, including the ArgumentException from GetLocalFileName, is logged and turned
        /// into false.
        /// </summary>
        public bool DownloadItems(IXVEVO.SupportFramework.Utilities.DORDALIOIssues.ActionItem _downloadItem)
        {
            try
            {
                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Entering method");
                isSuccessful = true;
                string CompletePath = Environment.GetEnvironmentVariable("temp");

                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: ExecutableName = " + _downloadItem.ExecutableName);
                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: UrlResult = " + _downloadItem.UrlResult);
                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Guid = " + _downloadItem.Guid);

                sActionProgress = _downloadItem.Guid;

                // The local target is the temp folder plus the bare executable name;
                // GetLocalFileName throws for anything carrying a directory part.
                string localFile = CompletePath + "\\" + GetLocalFileName(_downloadItem.ExecutableName);

                // The old copy is removed before the connectivity check, so it is gone even when
                // this call ends up returning false.
                if (File.Exists(localFile))
                {
                    File.Delete(localFile);
                }

                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Calling cf.checkInternet()");
                bool isConntectedtoInternet = cf.checkInternet();

                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: isConntectedtoInternet = " + isConntectedtoInternet.ToString());

                // Short-circuit order means isFilePresent only makes its network request when
                // checkInternet reported a connection.
                if (isConntectedtoInternet && isFilePresent(_downloadItem.UrlResult))
                {
                    string message = "Downloading " + _downloadItem.ExecutableName;

                    string wholePath = _downloadItem.UrlResult.ToLower();

                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Changing ftp address from ftp://ftp.vendor.example to: " + GlobalDataClass.SoftPaqFtpAddress);
                    wholePath = wholePath.Replace("ftp://ftp.vendor.example", "http://" + SoftPaqFtpAddress);

                    fileLocation = wholePath.Clone().ToString();

                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Calling CancelCurrentJobs()");

                    // Clears leftover jobs sharing the display name before a new one with that
                    // name is created.
                    CancelCurrentJobs();

                    // OptionS picks a low-priority job and passes 20 and 60 to CreateJob;
                    // otherwise it makes a foreground job with 300 and 600. The numbers go to
                    // CreateJob unchanged.
                    if (GlobalDataClass.OptionS)
                    {
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): OptionS = True.");
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Creating BITS Manager Job.");
                        job = manager.CreateJob("GARRIRA Updater Job", _downloadItem.Guid, 20, 60);
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Job priority set to Low");
                        job.Priority = JobPriority.Low;

                    }
                    else
                    {
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): OptionS = True.");
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Creating BITS Manager Job.");
                        job = manager.CreateJob("GARRIRA Updater Job", _downloadItem.Guid, 300, 600);
                        LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Job priority set to Foreground");
                        job.Priority = JobPriority.Foreground;
                    }


                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Calling job.AddFile()");
                    // Remote URL is the second argument; the local path built above is the first.
                    job.AddFile(localFile, fileLocation);

                    JobEvents events = new JobEvents();

                    // The transferred handler is attached before the job is added to the event
                    // source, and the error handler after; both only change isSuccessful.
                    events.JobTransferred += new JobEvents.JobTransferredEventHandler(myEvents_JobTransferred);
                    events.AddJob(job);
                    events.JobError += new JobEvents.JobErrorEventHandler(myEvents_JobError);

                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: Calling doJob()");
                    // Blocks the calling thread while doJob polls, which can last around half an
                    // hour.
                    if (!doJob(job))
                    {
                        isSuccessful = false;
                    }
                }
                else if (!isConntectedtoInternet)
                {
                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: No Internet connection");
                    isSuccessful = false;
                }
                else
                {
                    LogWrite.addEntry("BITSDownloadManager.DownloadItems(): ActionItem: File is not on the ftp server");
                    isSuccessful = false;
                }

                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): isSuccessful = " + isSuccessful.ToString());
                return isSuccessful;
            }
            catch (Exception ex)
            {
                string errorMessage = ex.Message;
                LogWrite.addEntry("BITSDownloadManager.DownloadItems(): Catch: " + ex.Message);

                return false;
            }
        }

        /// <summary>
        /// Accepts only a plain file name. Path.GetFileName keeps just the last segment, so
        /// "sub\\a.exe" gives "a.exe", which differs from the input and throws. Null, empty, "."
        /// and ".." are rejected directly.
        /// </summary>
        private static string GetLocalFileName(string fileName)
        {
            if (string.IsNullOrEmpty(fileName) || Path.GetFileName(fileName) != fileName || fileName == "." || fileName == "..")
            {
                throw new ArgumentException("Executable name must be a plain file name.");
            }
            return fileName;
        }

        /// <summary>
        /// Reacts only to jobs whose name contains the updater job name, and clears isSuccessful
        /// when that job reports a nonzero error count.
        /// </summary>
        private void myEvents_JobTransferred(object sender, JobEventArgs e)
        {
            LogWrite.addEntry("BITSDownloadManager.myEvents_JobTransferred(): Entering method.");
            if (e.JobName.Contains("GARRIRA Updater Job"))
            {
                if (e.Job.ErrorCount > 0)
                {
                    LogWrite.addEntry("BITSDownloadManager.myEvents_JobTransferred(): isSuccessful = false");
                    isSuccessful = false;
                }
            }
        }

        //  Use to cancel downloading of any files from previously stopped sessions
        public void CancelCurrentJobs()
        {
            LogWrite.addEntry("BITSDownloadManager.CancelCurrentJobs(): Entering method.");
            // Cancels every job in the manager's list whose display name contains the updater job
            // name, whichever session or instance created it.
            JobCollection jc = manager.GetListofJobs();
            foreach (Job myJob in jc)
            {
                string displayName = myJob.DisplayName;
                if (myJob.DisplayName.Contains("GARRIRA Updater Job"))
                {
                    myJob.Cancel();
                }
            }
        }

        /// <summary>
        /// Starts the job with ResumeJob, then polls its state. Returns true only when the job
        /// completes into the Transferred or Acknowledged state, and false on timeout.
        /// </summary>
        private bool doJob(Job job)
        {
            LogWrite.addEntry("BITSDownloadManager.doJob(): Entering method.");
            LogWrite.addEntry("BITSDownloadManager.doJob(): Calling job.ResumeJob()");
            job.ResumeJob();

            // TimeElapsed counts loop passes of one-second sleeps rather than wall time. With
            // TimeExpiry at 1800, the expiry flag is set on the 1801st pass.
            int TimeExpiry = 1800;
            int TimeElapsed = 0;
            bool TimeExpired = false;

            do
            {
                // Both branches sleep and advance the counter the same way; the transferring
                // branch only adds the rounded percentage calculation.
                if (job.State == JobState.Transferring || job.State == JobState.Transferred)
                {
                    decimal percentTransferred = job.Progress.BytesTransferred / job.Progress.BytesTotal;

                    percentTransferred *= 100;

                    percentTransferred = Math.Round(percentTransferred, 0);

                    Thread.Sleep(1000);

                    TimeElapsed++;
                    if (TimeElapsed > TimeExpiry)
                    {
                        TimeExpired = true;
                    }
                }
                else
                {
                    Thread.Sleep(1000);

                    TimeElapsed++;
                    if (TimeElapsed > TimeExpiry)
                    {
                        TimeExpired = true;
                    }
                }
            } while (job.State != JobState.Transferred && job.State != JobState.Error && TimeExpired == false);

            // The loop ends on Transferred, Error or expiry. Only expiry cancels the job and
            // returns early; a job that ended in Error still gets Complete called and then fails
            // the state check below.
            if (TimeExpired)
            {
                LogWrite.addEntry("BITSDownloadManager.doJob(): TimeExpired triggered.");
                LogWrite.addEntry("BITSDownloadManager.doJob(): Calling job.Cancel()");
                job.Cancel();
                LogWrite.addEntry("BITSDownloadManager.doJob(): Returning false.");
                return false;
            }
            else
            {
                LogWrite.addEntry("BITSDownloadManager.doJob(): Calling job.Complete()");
                job.Complete();
            }
            // The state read after Complete decides the result, so Transferred or Acknowledged
            // counts as success.
            if (job.State == JobState.Transferred || job.State == JobState.Acknowledged)
            {
                LogWrite.addEntry("BITSDownloadManager.doJob(): Returning true.");
                return true;
            }
            else
            {
                LogWrite.addEntry("BITSDownloadManager.doJob(): Returning false.");
                return false;
            }

        }

        /// <summary>
        /// Unlike the transferred handler, this clears isSuccessful for any error event it
        /// receives, with no job name check.
        /// </summary>
        private void myEvents_JobError(object sender, JobErrorEventArgs e)
        {
            LogWrite.addEntry("BITSDownloadManager.myEvents_JobError(): Entering method.");
            LogWrite.addEntry("BITSDownloadManager.myEvents_JobError(): isSuccessful = false");
            isSuccessful = false;
        }

        /// <summary>
        /// Probes the file by opening a read stream to the rewritten HTTP URL. Success of the open
        /// alone counts as "present", and any exception, such as a failed lookup or an HTTP error
        /// status, yields false.
        /// </summary>
        private bool isFilePresent(string RemoteFile)
        {
            try
            {

                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): Entering method.");
                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): RemoteFile = " + RemoteFile);

                string newPath = RemoteFile.ToLower();

                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): Changing ftp address from ftp://ftp.vendor.example to: " + GlobalDataClass.SoftPaqFtpAddress);
                newPath = newPath.Replace("ftp://ftp.vendor.example", "http://" + SoftPaqFtpAddress);

                WebClient wc = new WebClient();

                var DrariRixLocalVersion = new System.Version(Assembly.GetExecutingAssembly().GetName().Version.ToString(4));
                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): DrariRixLocalVersion = " + DrariRixLocalVersion.ToString());
                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): OSInformation.OSVersionString = " + OSInformation.OSVersionString);

                wc.Headers.Add(HttpRequestHeader.UserAgent, "DrariRix-" + DrariRixLocalVersion + "-" + OSInformation.OSVersionString);

                // The stream is closed without reading it; only whether the request opens matters.
                Stream stream = wc.OpenRead(newPath);
                stream.Close();
                wc.Dispose();

                return true;
            }
            catch (Exception ex)
            {
                string error = ex.Message;
                LogWrite.addEntry("BITSDownloadManager.isFilePresent(): Catch: " + ex.Message);
                return false;
            }
        }
    }

    public class OSInformation
    {
        /// <summary>
        /// Returns the Locale property of the Win32_OperatingSystem row, keeping the last non-null
        /// value if several rows come back. Falls back to "0409" when no value is found or the
        /// query throws.
        /// </summary>
        public string GetUserLocale()
        {
            try
            {
                string LCI = "0409";
                ObjectQuery query = new ObjectQuery("Select * from Win32_OperatingSystem");
                using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(query))
                {
                    using (ManagementObjectCollection os = searcher.Get())
                    {
                        foreach (ManagementObject os1 in os)
                        {
                            if (os1["Locale"] != null)
                            {
                                LCI = os1["Locale"].ToString();
                            }
                        }
                    }
                }
                return LCI;
            }
            catch
            {
                return "0409";
            }
        }

        public static string OSVersionString
        {
            get
            {
                var query = new ObjectQuery("SELECT * FROM Win32_OperatingSystem");
                var searcher = new ManagementObjectSearcher(query);

                try
                {
                    string rc = "";
                    int major = Environment.OSVersion.Version.Major;
                    int minor = Environment.OSVersion.Version.Minor;
                    if (major < 6)
                    {
                        rc = "0.";
                    }
                    else if (major == 6 && minor == 0)
                    {
                        rc = "1.";
                    }
                    else if (major == 6 && minor == 1)
                    {
                        rc = "2.";
                    }
                    else
                    {
                        rc = "3.";
                    }

                    string OperatingSystemSKU = "";
                    string OSArchitecture = "";
                    string ServicePackMajorVersion = "";
                    foreach (ManagementObject os in searcher.Get())
                    {
                        // With several rows the last one wins; a null property makes ToString
                        // throw, which turns the result into "err".
                        OperatingSystemSKU = os["OperatingSystemSKU"].ToString() + ".";
                        OSArchitecture = os["OSArchitecture"].ToString();
                        ServicePackMajorVersion = os["ServicePackMajorVersion"].ToString();
                    }

                    rc = rc + OperatingSystemSKU;
                    // Trims "64-bit" to "64" and "32-bit" to "32"; values of two characters or
                    // fewer are kept whole.
                    if (OSArchitecture != null && OSArchitecture.Length > 2)
                        OSArchitecture = OSArchitecture.Substring(0, 2);
                    rc = rc + OSArchitecture + ".";

                    rc = rc + ServicePackMajorVersion;
                    return rc;
                }
                catch
                {
                    return "err";
                }
                finally
                {
                    searcher.Dispose();
                }
            }
        }

        /// <summary>
        /// Runs three separate WMI queries and takes the first row of each. It joins caption,
        /// architecture and service pack text with spaces, so a null CSDVersion leaves a trailing
        /// space, as in "Windows 10 Pro 64-bit ". First throws when a query returns no rows, and
        /// this getter does not catch it.
        /// </summary>
        public static string OSVersion
        {
            get
            {
                string rc = string.Empty;
                string os = string.Empty;
                string osBuild = string.Empty;
                string osArch = string.Empty;

                //---Get Caption---
                object Caption = (from x in new ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem").Get().OfType<ManagementObject>()
                                  select x.GetPropertyValue("Caption")).First();

                //---Get CSDVersion---
                object CSDVersion = (from x in new ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem").Get().OfType<ManagementObject>()
                                     select x.GetPropertyValue("CSDVersion")).First();

                //---Get OSArchitecture---
                object OSArchitecture = (from x in new ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem").Get().OfType<ManagementObject>()
                                         select x.GetPropertyValue("OSArchitecture")).First();

                if (Caption != null)
                {
                    os = Caption.ToString().Trim();
                    if (os.Contains("Microsoft"))
                    {
                        // Removes ten characters from the first "Microsoft", which is the word
                        // plus the character after it. "Microsoft Windows 10 Pro" becomes "Windows
                        // 10 Pro".
                        os = os.Remove(os.IndexOf("Microsoft"), 10);
                    }
                }
                if (CSDVersion != null)
                {
                    osBuild = CSDVersion.ToString();
                }
                if (OSArchitecture != null)
                {
                    osArch = OSArchitecture.ToString();
                }

                //---Version---
                rc = os + " " + osArch + " " + osBuild;

                return rc;
            }
        }
    }

    /// <summary>
    /// Process-wide mutable settings read by the other classes here: the download manager uses
    /// OptionS and SoftPaqFtpAddress, and LogWriter uses GARRIRAFixFlag.
    /// </summary>
    public static class GlobalDataClass
    {
        public static string strLaunchPoint = "0";
        public static string[] strArrayGARRIRADetectObjectList;
        public static bool boolReportingEnabled;
        public static string CompleteMessageToken;
        public static string NoInternetPromptCaller;
        public static bool boolInstallActive = false;
        public static string ServerLocation = "updates.vendor.example";

        public static string UpdaterServerDirectory = "Updater7";

        /// <summary>
        /// When true, DownloadItems creates the BITS job at low priority instead of foreground.
        /// </summary>
        public static bool OptionS = false;

        public static bool OptionA = false;

        public static bool OptionM = false;

        public static bool InstallOptIn = false;

        public static bool InstallPatchOptIn = false;

        public static bool GARRIRAFixFlag = false;

        /// <summary>
        /// Expanded once when the class is first used, so it follows %programdata% as it was at
        /// that moment.
        /// </summary>
        public static string XMLfilePath = Environment.ExpandEnvironmentVariables("%programdata%") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFupdate.xml";

        public static bool Visibility = false;

        //  SoftPaq ftp address
        public static string SoftPaqFtpAddress = "softpaq.vendor.example";

        public static string UpdateSetting = "";

        public static string DrariRixXMLVersion = "";

        public static string ActionStatus = "";

        public static bool DrariRixCheck = false;
        public static bool HPSFdetectCheck = false;

        public static bool ReportingEnabled = true;

        public static bool UpdaterVersionInfoFromAguments = false;

        public static bool HPSFfixAlreadyDownloaded = false;

        public static bool UserAlreadyAcceptedUpdatePrompt = false;

    }

    /// <summary>
    /// Appends timestamped lines to a log file under %programdata%, opening and closing the file on
    /// each entry; every public call swallows its own errors.
    /// </summary>
    class LogWriter
    {
        /// <summary>
        /// The file name is chosen when the instance is built, so setting GARRIRAFixFlag afterwards
        /// does not redirect an existing writer.
        /// </summary>
        public LogWriter()
        {
            if (GlobalDataClass.GARRIRAFixFlag)
            {
                strInstallLogFile = strInstallLogFilePath + "DrariRixLogFile2.txt";
            }
        }
        private static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");
        static string strDrariRixPath = programdatadir + @"\MellaDor\IXVEVO Support Framework\Resources\Updater7\";

        private StreamWriter sw;

        private static string strInstallLogFilePath = strDrariRixPath + @"\Logs\";
        private string strInstallLogFile = strInstallLogFilePath + "DrariRixLogFile.txt";

        /// <summary>
        /// Acts only when logging is enabled. It deletes the current log file if the Logs folder
        /// exists and otherwise creates the folder, so a later addEntry has somewhere to write.
        /// </summary>
        public void deleteLogFile()
        {
            try
            {
                if (DetectLogging())
                {
                    if (Directory.Exists(strInstallLogFilePath))
                    {
                        if (File.Exists(strInstallLogFile))
                            File.Delete(strInstallLogFile);
                    }
                    else
                    {
                        Directory.CreateDirectory(strInstallLogFilePath);
                    }
                }
            }
            catch
            {
                return;
            }
        }

        /// <summary>
        /// Checks the registry switch on every call, then opens the file in append mode, writes one
        /// line and closes it. If the Logs folder does not exist, StreamWriter throws and the entry
        /// is dropped silently.
        /// </summary>
        public void addEntry(string text)
        {
            try
            {
                if (DetectLogging())
                {
                    using (sw = new StreamWriter(strInstallLogFile, true))
                    {
                        // Convert.ToDateTime keeps the same value, and the ToString below formats
                        // it with the current thread culture rather than the en-US culture passed
                        // here.
                        DateTime LocalTime = Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US"));
                        sw.WriteLine("[" + LocalTime.ToString() + "] - " + text);
                    }
                }
            }
            catch
            {
                return;
            }
        }

        public void commit()
        {
        }

        /// <summary>
        /// Reads the Log value under HKLM Software, optionally Wow6432Node, then
        /// MellaDor\DORDALIOTest. It returns true when the text contains "true" in any case, so
        /// "True" and "TRUE" both enable logging. A missing key makes OpenSubKey return null, and
        /// the resulting exception is caught as false.
        /// </summary>
        internal bool DetectLogging()
        {
            try
            {
                var registryvars = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor" + @"\DORDALIOTest").GetValue("Log");
                if (registryvars != null)
                {
                    {
                        if (registryvars.ToString().ToLower().Contains("true"))
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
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

        /// <summary>
        /// Returns "Wow6432Node\\" when is64BitSystem is true and an empty string otherwise, so it
        /// can be spliced straight into the registry path.
        /// </summary>
        internal string set64BitPath()
        {
            try
            {
                string get64BitVariable = "";
                if (is64BitSystem())
                {
                    get64BitVariable = @"Wow6432Node\";
                }
                return get64BitVariable;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Decides 64-bit purely by whether the SysWOW64 copy of notepad.exe exists at that fixed
        /// drive path.
        /// </summary>
        internal bool is64BitSystem()
        {
            if (File.Exists(@"c:\windows\syswow64\notepad.exe"))
                return true;

            return false;
        }
    }
}
