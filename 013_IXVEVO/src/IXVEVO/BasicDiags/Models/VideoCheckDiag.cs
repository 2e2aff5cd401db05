/*
 * Runs the video diagnostic by launching one external tool six times with different subtest
 * arguments, judging each run by its text output, and reporting the outcome. RunDiagnostic enters
 * RunVideoCheckDiag, which either takes a simulated defect code in test mode or calls
 * RunVideoTest. RunVideoTest hands one shared ProcessStartInfo to RunDiagTest once per subtest. On
 * anything but success, an event code is cut out of the application log and passed to the base
 * class's error handlers, and SendReport then turns the outcome into error code 0 or 1. The static
 * TCResults.DiagResultType both carries the outcome and, when it is INCOMPLETE, makes later
 * subtests skip.
 */
using System;
using System.Linq;
using IXVEVO.SupportFramework.Logging;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;


namespace IXVEVO.BasicDiags.Models
{
    public class VideoCheckDiag : BasicDiagsModelBase
    {

        /// <summary>
        /// Unicode marshalling passes the path argument as a UTF-16 string. Within this class only
        /// HPVideoCheck calls this import.
        /// </summary>
        [DllImport("Shell32.dll", CharSet = CharSet.Unicode)]
        static extern uint SHHPVideoCheckBin(IntPtr hwnd, string pszRootPath, uint dwFlags);

        /// <summary>
        /// Used here only by WriteLoggerMsg. The step-by-step messages go to BasicDiagsTestLog
        /// instead.
        /// </summary>
        IXVEVO.SupportFramework.Logging.DebugLogger logger = new IXVEVO.SupportFramework.Logging.DebugLogger();


        public static bool _isCanceled = false;
        private static string _diagResult = string.Empty;
        private static bool TestMode = false;
        private string _GARRIRAPath = string.Empty;
        private static string result1 = string.Empty;
        string _touchExe = string.Empty;
        string _resourceChecksFile = string.Empty;
        private string _testingDefectCode = string.Empty;
        string arguments = string.Empty;
        string diagResults1 = string.Empty;
        static string result2 = string.Empty;
        static string result3 = string.Empty;
        static string result4 = string.Empty;
        static string result5 = string.Empty;
        static string result6 = string.Empty;
        static string result7 = string.Empty;
        /// <summary>
        /// Public and static, it refers to the process started by the most recent RunDiagTest call.
        /// That process is closed and disposed before RunDiagTest returns.
        /// </summary>
        public static System.Diagnostics.Process calling;

        public VideoCheckDiag() : base()
		{
        }
        
        public override void RunDiagnostic()
        {
            RunVideoCheckDiag();
        }

        public override int GetDiagDuration()
        {
            return 80000;
        }

        /// <summary>
        /// Order of work: initialise the log, pick a real or simulated result, handle a failure if
        /// there is one, then always report. TCResults.DiagResultType ends as SUCCESS, FAILED or
        /// INCOMPLETE, and SendReport reads it.
        /// </summary>
        public void RunVideoCheckDiag()
        {
            BasicDiagsTestLog.InitialLogFile();
            resourceName = "HPVideoCheck";

            // In test mode the run waits 8000 ms and asks for a simulated defect code. If that
            // code comes back empty, the real tool still runs below, so test mode on its own does
            // not skip the hardware test.
            TestMode = GetTestModeSetting();
            if (TestMode)
            {
                System.Threading.Thread.Sleep(8000);
                _testingDefectCode = BasicDiagsReporting.GetSimulatedDefectCode(resourceName);
            }
            _GARRIRAPath = BasicDiagsReporting.GetDORDALIOPath();

            BasicDiagsTestLog.WriteLogMessage("_GARRIRAPath : " + _GARRIRAPath);

            // Setting FAILED before RunVideoTest matters because RunVideoTest skips subtests while
            // the shared result is INCOMPLETE. A leftover INCOMPLETE from an earlier run would
            // otherwise skip all six subtests.
            TCResults.DiagResultType = BasicDiagsResultsData.ResultType.FAILED;
            if (_testingDefectCode == string.Empty)
            {
                TCResults.DiagResultType = RunVideoTest("video-diags.exe");
            }
            else
            {
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.FAILED;
            }

            if (TCResults.DiagResultType == BasicDiagsResultsData.ResultType.SUCCESS)
            {
                // This stores a translation key rather than display text as the result line, and
                // it is set before UpdateDiagStatus runs.
                TCResults.DiagResultText1 = "HPTVTCk_Success2";
                UpdateDiagStatus();
            }
            else
            {
                try
                {
                    string Eventcode;
                    if (_testingDefectCode != string.Empty)
                    {
                        Eventcode = _testingDefectCode;
                    }
                    else
                    {
                        // The whole product log is read into Eventcode. If neither keyword below
                        // appears, the entire log text is passed on as the event code unchanged.
                        StreamReader TCReader = new StreamReader(BasicDiagsTestLog.appDataFolder
                        + "\\logs\\" + Application.ProductName + ".LOG");
                        Eventcode = TCReader.ReadToEnd();
                        TCReader.Close();
                        // The lowered copy is used only to find the keyword; the code is cut from
                        // the original text. "reportfailure" is 13 characters, so taking 20 and
                        // dropping 13 leaves 7. For example, "reportfailure 12345 more" becomes
                        // "reportfailure 12345 ", then " 12345 ", then "12345".
                        if (Eventcode.ToLower().Contains("reportfailure"))
                        {
                            Eventcode = Eventcode.Substring(
                                Eventcode.ToLower().IndexOf("reportfailure"), 20).Substring(13).Trim();
                        }
                        // "testfailed" is 10 characters, so taking 17 and dropping 10 again leaves
                        // 7 to trim. If the reportfailure branch already ran, Eventcode is at most
                        // 7 characters and cannot match here, so reportfailure wins when both
                        // keywords are present.
                        if (Eventcode.ToLower().Contains("testfailed"))
                        {
                            Eventcode = Eventcode.Substring(
                                Eventcode.ToLower().IndexOf("testfailed"), 17).Substring(10).Trim();
                        }
                    }
                    // Both handlers receive the same code, in this order.
                    GetErrorCode(Eventcode);
                    ProcessErrorCode(Eventcode);
                }
                catch (Exception failMsg)
                {
                    WriteLoggerMsg("Error the Process Start call: "
                    + Application.ProductName + " " + failMsg.Message);
                    BasicDiagsTestLog.WriteLogMessage("Error the Process Start call: "
                    + Application.ProductName + " " + failMsg.Message);
                    // The wrapper is built as a warning-level failure and not thrown, so control
                    // falls through to SendReport.
                    IssueGarriraException(failMsg);
                }
            }
            // Runs on every path, including after the catch above, so a report is always
            // attempted.
            SendReport();
        }


        /// <summary>
        /// Runs the six subtests in a fixed order. Any run whose output holds a failure keyword
        /// makes the result FAILED, and any exception also gives FAILED. If the shared result turns
        /// INCOMPLETE before the sixth subtest, INCOMPLETE is returned whatever the earlier runs
        /// gave.
        /// </summary>
        public static BasicDiagsResultsData.ResultType RunVideoTest(string testName)
        {

            try
            {
                string executePath = string.Empty;
                string arguments = string.Empty;


                BasicDiagsTestLog.InitialLogFile();
                string resFilesPath = BasicDiagsReporting.GetAppPath();

                executePath = Environment.ExpandEnvironmentVariables(resFilesPath
                    + "\\Resources\\VisionDiags\\" + testName);
                // Changes the working directory for the whole process. The tool inherits it
                // because startInfo leaves WorkingDirectory unset.
                Directory.SetCurrentDirectory
                    (Environment.ExpandEnvironmentVariables(resFilesPath
                    + "\\Resources\\VisionDiags"));
                // This one start-info object is reused for all six runs; only Arguments changes
                // between them.
                ProcessStartInfo startInfo = new
                    ProcessStartInfo(executePath);

                // Shell execute must be off for stdout to be redirected. Stderr is also redirected
                // and drained in the background, but its contents are not kept.
                startInfo.CreateNoWindow = true;
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.UseShellExecute = false;
                startInfo.RedirectStandardOutput = true;
                startInfo.RedirectStandardError = true;
                // Each subtest's flag string is passed to the tool verbatim. Editing one string
                // changes only that subtest's run.
                arguments = "-subtest=BltTest " +
                     "-interactive=false " +
                     "-Mode640x480x8=false " +
                     "-Mode640x480x32=true " +
                     "-Mode640x480x24=false " +
                     "-Mode640x480x16=true " +
                     "-Mode2048x1536x8=false " +
                     "-Mode2048x1536x24=false " +
                     "-Mode2048x1536x16=false " +
                     "-Mode1920x1440x8=false " +
                     "-Mode1920x1440x32=false " +
                     "-Mode1920x1440x24=false " +
                     "-Mode1920x1440x16=false " +
                     "-Mode1920x1200x8=false " +
                     "-Mode1920x1200x32=false " +
                     "-Mode1920x1200x24=false " +
                     "-Mode1920x1200x16=false " +
                     "-Mode1920x1080x8=false " +
                     "-Mode1920x1080x32=false " +
                     "-Mode1920x1080x24=false " +
                     "-Mode1920x1080x16=false " +
                     "-Mode1800x1880x8=false " +
                     "-Mode1800x1880x32=false " +
                     "-Mode1800x1880x24=false " +
                     "-Mode1800x1880x16=false " +
                     "-Mode1800x1440x8=false " +
                     "-Mode1800x1440x32=false " +
                     "-Mode1800x1440x24=false " +
                     "-Mode1800x1440x16=false " +
                     "-Mode1792x1344x8=false " +
                     "-Mode1792x1344x32=false " +
                     "-Mode1792x1344x24=false " +
                     "-Mode1792x1344x16=false " +
                     "-Mode1600x1200x8=false " +
                     "-Mode1600x1200x32=false " +
                     "-Mode1600x1200x24=false " +
                     "-Mode1600x1200x16=false " +
                     "-Mode1400x1050x8=false " +
                     "-Mode1400x1050x32=false " +
                     "-Mode1400x1050x24=false " +
                     "-Mode1400x1050x16=false " +
                     "-Mode1280x768x8=false " +
                     "-Mode1280x768x32=false " +
                     "-Mode1280x768x24=false " +
                     "-Mode1280x768x16=false " +
                     "-Mode1280x1024x8=false " +
                     "-Mode1280x1024x32=false " +
                     "-Mode1280x1024x24=false " +
                     "-Mode1280x1024x16=false " +
                     "-Mode1152x864x8=false " +
                     "-Mode1152x864x32=false " +
                     "-Mode1152x864x24=false " +
                     "-Mode1152x864x16=false " +
                     "-Mode1024x768x8=false " +
                     "-Mode1024x768x32=true " +
                     "-Mode1024x768x24=false " +
                     "-Mode1024x768x16=true " +
                     "-HighMode=false " +
                     "-Display=0 " +
                     "-Calibrate=false " +
                     "-AnalyzeOnCalibrate=false " +
                     "-AnalyzeLogFile=false " +
                     "-AnalyzeFault=false " +
                     "-AnalyzeEnable=false " +
                     "-AnalyzeAlways=false " +
                     "-ActiveDisplay=false " +
                     "-Prompt=211 " +
                     "-VerifyChecksum=false";
                // A skipped subtest keeps 1, which is neither -1 nor 0, so skipping is never
                // counted as a failure.
                int diag1 = 1;
                // The shared result is checked again before each subtest, so a change to
                // INCOMPLETE partway through skips every later run.
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag1 = RunDiagTest(startInfo, arguments, result1);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #1");
                }

                arguments = "-subtest=ModeTest " +
                    "-interactive=false " +
                    "-Width=0 " +
                    "-RefreshRate=0 " +
                    "-Mode800x600x8=false " +
                    "-Mode800x600x32=true " +
                    "-Mode800x600x24=false " +
                    "-Mode800x600x16=true " +
                    "-Mode720x480x8=false " +
                    "-Mode720x480x32=true " +
                    "-Mode720x480x24=false " +
                    "-Mode720x480x16=true " +
                    "-Mode640x480x8=false " +
                    "-Mode640x480x32=true " +
                    "-Mode640x480x24=false " +
                    "-Mode640x480x16=true " +
                    "-Mode2048x1536x8=false " +
                    "-Mode2048x1536x24=false " +
                    "-Mode2048x1536x16=false " +
                    "-Mode1920x1440x8=false " +
                    "-Mode1920x1440x32=false " +
                    "-Mode1920x1440x24=false " +
                    "-Mode1920x1440x16=false " +
                    "-Mode1920x1200x8=false " +
                    "-Mode1920x1200x32=false " +
                    "-Mode1920x1200x24=false " +
                    "-Mode1920x1200x16=false " +
                    "-Mode1920x1080x8=false " +
                    "-Mode1920x1080x32=false " +
                    "-Mode1920x1080x24=false " +
                    "-Mode1920x1080x16=false " +
                    "-Mode1800x1880x8=false " +
                    "-Mode1800x1880x32=false " +
                    "-Mode1800x1880x24=false " +
                    "-Mode1800x1880x16=false " +
                    "-Mode1800x1440x8=false " +
                    "-Mode1800x1440x32=false " +
                    "-Mode1800x1440x24=false " +
                    "-Mode1800x1440x16=false " +
                    "-Mode1792x1344x8=false " +
                    "-Mode1792x1344x32=false " +
                    "-Mode1792x1344x24=false " +
                    "-Mode1792x1344x16=false " +
                    "-Mode1600x1200x8=false " +
                    "-Mode1600x1200x32=false " +
                    "-Mode1600x1200x24=false " +
                    "-Mode1600x1200x16=false " +
                    "-Mode1400x1050x8=false " +
                    "-Mode1400x1050x32=false " +
                    "-Mode1400x1050x24=false " +
                    "-Mode1400x1050x16=false " +
                    "-Mode1280x768x8=false " +
                    "-Mode1280x768x32=false " +
                    "-Mode1280x768x24=false " +
                    "-Mode1280x768x16=false " +
                    "-Mode1280x1024x8=false " +
                    "-Mode1280x1024x32=false " +
                    "-Mode1280x1024x24=false " +
                    "-Mode1280x1024x16=false " +
                    "-Mode1152x864x8=false " +
                    "-Mode1152x864x32=false " +
                    "-Mode1152x864x24=false " +
                    "-Mode1152x864x16=false " +
                    "-Mode1024x768x8=false " +
                    "-Mode1024x768x32=true " +
                    "-Mode1024x768x24=false " +
                    "-Mode1024x768x16=true " +
                    "-HighMode=false " +
                    "-Height=0 " +
                    "-Display=0 " +
                    "-CheckRefreshRate=false " +
                    "-CheckMode=false " +
                    "-Calibrate=false " +
                    "-BPP=0 " +
                    "-AnalyzeOnCalibrate=false " +
                    "-AnalyzeLogFile=false " +
                    "-AnalyzeFault=false " +
                    "-AnalyzeEnable=false " +
                    "-AnalyzeAlways=false " +
                    "-ActiveDisplay=false " +
                    "-Prompt=211 " +
                    "-VerifyChecksum=false";
                int diag2 = 1;
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag2 = RunDiagTest(startInfo, arguments, result2);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #2");
                }

                arguments = "-subtest=LineTest " +
                    "-interactive=false " +
                    "-Mode800x600x8=false " +
                    "-Mode800x600x32=true " +
                    "-Mode800x600x24=false " +
                    "-Mode800x600x16=true " +
                    "-Mode720x480x8=false " +
                    "-Mode720x480x32=true " +
                    "-Mode720x480x24=false " +
                    "-Mode720x480x16=true " +
                    "-Mode640x480x8=false " +
                    "-Mode640x480x32=true " +
                    "-Mode640x480x24=false " +
                    "-Mode640x480x16=true " +
                    "-Mode2048x1536x8=false " +
                    "-Mode2048x1536x24=false " +
                    "-Mode2048x1536x16=false " +
                    "-Mode1920x1440x8=false " +
                    "-Mode1920x1440x32=false " +
                    "-Mode1920x1440x24=false " +
                    "-Mode1920x1440x16=false " +
                    "-Mode1920x1200x8=false " +
                    "-Mode1920x1200x32=false " +
                    "-Mode1920x1200x24=false " +
                    "-Mode1920x1200x16=false " +
                    "-Mode1920x1080x8=false " +
                    "-Mode1920x1080x32=false " +
                    "-Mode1920x1080x24=false " +
                    "-Mode1920x1080x16=false " +
                    "-Mode1800x1880x8=false " +
                    "-Mode1800x1880x32=false " +
                    "-Mode1800x1880x24=false " +
                    "-Mode1800x1880x16=false " +
                    "-Mode1800x1440x8=false " +
                    "-Mode1800x1440x32=false " +
                    "-Mode1800x1440x24=false " +
                    "-Mode1800x1440x16=false " +
                    "-Mode1792x1344x8=false " +
                    "-Mode1792x1344x32=false " +
                    "-Mode1792x1344x24=false " +
                    "-Mode1792x1344x16=false " +
                    "-Mode1600x1200x8=false " +
                    "-Mode1600x1200x32=false " +
                    "-Mode1600x1200x24=false " +
                    "-Mode1600x1200x16=false " +
                    "-Mode1400x1050x8=false " +
                    "-Mode1400x1050x32=false " +
                    "-Mode1400x1050x24=false " +
                    "-Mode1400x1050x16=false " +
                    "-Mode1280x768x8=false " +
                    "-Mode1280x768x32=false " +
                    "-Mode1280x768x24=false " +
                    "-Mode1280x768x16=false " +
                    "-Mode1280x1024x8=false " +
                    "-Mode1280x1024x32=false " +
                    "-Mode1280x1024x24=false " +
                    "-Mode1280x1024x16=false " +
                    "-Mode1152x864x8=false " +
                    "-Mode1152x864x32=false " +
                    "-Mode1152x864x24=false " +
                    "-Mode1152x864x16=false " +
                    "-Mode1024x768x8=false " +
                    "-Mode1024x768x32=true " +
                    "-Mode1024x768x24=false " +
                    "-Mode1024x768x16=true " +
                    "-HighMode=false " +
                    "-Display=0 " +
                    "-Calibrate=false " +
                    "-AnalyzeOnCalibrate=false " +
                    "-AnalyzeLogFile=false " +
                    "-AnalyzeFault=false " +
                    "-AnalyzeEnable=false " +
                    "-AnalyzeAlways=false " +
                    "-ActiveDisplay=false " +
                    "-Prompt=211 " +
                    "-VerifyChecksum=false";
                int diag3 = 1;
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag3 = RunDiagTest(startInfo, arguments, result3);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #3");
                }

                // This subtest runs with no flags beyond its name.
                arguments = "-subtest=VideoMemoryTest";

                int diag4 = 1;
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag4 = RunDiagTest(startInfo, arguments, result4);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #4");
                }


                arguments = "-subtest=DX93DRenderingTest " +
                    "-interactive=false " +
                    "-Calibrate=false " +
                    "-VerifyChecksum=false";
                int diag5 = 1;
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag5 = RunDiagTest(startInfo, arguments, result5);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #5");
                }

                arguments = "-subtest=GPUTest";
                
                int diag6 = 1;
                if (TCResults.DiagResultType != BasicDiagsResultsData.ResultType.INCOMPLETE)
                {
                    diag6 = RunDiagTest(startInfo, arguments, result6);

                    // Any single -1 among the six runs fails the whole check. Skipped runs hold 1
                    // and passed runs hold 0.
                    if (diag1 == -1 || diag2 == -1 || diag3 == -1 || diag4 == -1 || diag5 == -1 || diag6 == -1)
                    {
                        return (BasicDiagsResultsData.ResultType.FAILED);
                    }
                    else
                    {
                        return (BasicDiagsResultsData.ResultType.SUCCESS);
                    }
                }
                else
                {
                    // Returns INCOMPLETE even if earlier subtests already returned -1, because the
                    // failure check above is only reached when the sixth subtest runs.
                    BasicDiagsTestLog.WriteLogMessage("Skipping sub test #6");
                    return (BasicDiagsResultsData.ResultType.INCOMPLETE);
                }
            }
            catch (Exception failMsg)
            {
                // Reached if, for example, the executable cannot be started. Process.Start then
                // throws, and whatever subtests remain are not run.
                BasicDiagsTestLog.WriteLogMessage("Error during the Video Check diag: "
                                                        + failMsg.Message);
                return (BasicDiagsResultsData.ResultType.FAILED);
            }
        }


        /// <summary>
        /// Starts the tool with inParams and blocks until its standard output closes. It returns -1
        /// if that output contains "testfailed" or "reportfailure" in any letter case, and 0
        /// otherwise. The exit code is not examined.
        /// </summary>
        public static int RunDiagTest(ProcessStartInfo startInfo, string inParams, string resultNum)
        {

            calling = new System.Diagnostics.Process();
            startInfo.Arguments = inParams;

            calling = System.Diagnostics.Process.Start(startInfo);
            // Stderr is drained asynchronously before the blocking stdout read starts, so a full
            // stderr pipe cannot stall the child while this thread waits on stdout.
            calling.BeginErrorReadLine();
            // The value is assigned to the local parameter. It is logged and scanned below.
            resultNum = calling.StandardOutput.ReadToEnd();

            calling.Close();
            calling.Dispose();

            BasicDiagsTestLog.WriteLogMessage(resultNum);

            // This only adds a note to the log; it does not change the value returned.
            if (BasicDiagsModelBase.TCResults.DiagResultType == BasicDiagsResultsData.ResultType.INCOMPLETE)
            {
                BasicDiagsTestLog.WriteLogMessage("** Testing Canceled **");
            }

            // For example, output containing "ReportFailure 0042" returns -1, while output with
            // neither keyword returns 0 even if it is empty.
            if (resultNum.ToLower().Contains("testfailed") || resultNum.ToLower().Contains("reportfailure"))
            {
                return (-1);
            }
            else
            {
                return (0);
            }
        }

        /// <summary>
        /// Calls the Shell32 import with no window handle and no path. It returns 0 when the import
        /// returns 0x8000FFFF, otherwise the returned value as an int, and -1 if the call throws.
        /// </summary>
        public static int HPVideoCheck()
        {
            // The three flag bits add up to 7.
            uint FlagSet = 0x00000004 + 0x00000002 + 0X00000001;

            try
            {
                uint ret = SHHPVideoCheckBin(IntPtr.Zero, null, FlagSet);
                if (ret == 0x8000FFFF)
                {
                    return (0);
                }
                else
                    return ((int)ret);
            }
            catch (Exception)
            {
                return (-1);
            }
        }
        public override void IssueGarriraException(Exception exMsg)
        {
            GARRIRAException garriraException = new GARRIRAException(GARRIRAException.SeverityLevel.Warning, GARRIRAException.ExceptionType.Failure, exMsg);
        }

        public override void WriteLoggerMsg(string exMsg)
        {
            logger.LogMessage("Error at: " + Application.ProductName);
        }

        public override string GetShortDiagCode()
        {
            return "VideoCk";
        }

        /// <summary>
        /// Maps the final result to the shared error code and sends it under the "HPVideoCheck"
        /// name.
        /// </summary>
        public void SendReport()
        {
            // Only SUCCESS gives "0"; FAILED and INCOMPLETE both give "1". The static errorCode is
            // set before sendReportData reads it.
            if (BasicDiagsModelBase.TCResults.DiagResultType == BasicDiagsResultsData.ResultType.SUCCESS)
            {
                BasicDiagsModelBase.errorCode = "0";
            }
            else
            {
                BasicDiagsModelBase.errorCode = "1";
            }

            try
            {
                string resultsPath =
                    BasicDiagsReporting.sendReportData("HPVideoCheck", BasicDiagsModelBase.errorCode);
                BasicDiagsTestLog.WriteLogMessage("Object Reporting: " + resultsPath);
            }
            catch (Exception g)
            {
                // A reporting failure is logged and swallowed, so RunVideoCheckDiag still returns
                // normally.
                BasicDiagsTestLog.WriteLogMessage("Error during the Object Reporting: " + g.Message);
            }
        }
    }
}
