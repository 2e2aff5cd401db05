/*
 * Runs a TV tuner diagnostic and reports its outcome. RunDiagnostic calls RunTvTunerCheck. In test
 * mode that method takes a simulated defect code; otherwise it runs an external diagnostic
 * executable through RunTVTunerTest, which judges pass or fail from the output text. On failure it
 * reads a status value from the current user's registry, maps it to an error-code string and hands
 * that code to the base class's error-code handling. SendReport then runs in every case and
 * reports the result held in the base class's static TCResults and errorCode members.
 */
using System;
using System.Runtime.InteropServices;
using System.Linq;
using System.Threading;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.Logging;
using IXVEVO.BasicDiags.Models;
using System.Windows.Forms;


namespace IXVEVO.BasicDiags.Models
{
    /// <summary>
    /// Model to IXVEVO TV Tuner to run to verify Video tuner on system .
    /// </summary>
    public class TvTunerCheckDiag : BasicDiagsModelBase
    {
        static bool _isCancelling = false;
        static string _diagResult = string.Empty;
        DebugLogger logger = new DebugLogger();
        private string _GARRIRAPath = string.Empty;
        private string _touchExe = string.Empty;
        private string _resourceChecksFile = string.Empty;
        /// <summary>
        /// Stays empty unless test mode supplies a simulated defect code; a non-empty value forces
        /// FAIL and becomes the error code.
        /// </summary>
        private string _testingDefectCode = string.Empty;

        /// <summary>
        /// Refreshed from the base class setting at the start of each run; being static, it is
        /// shared by all instances.
        /// </summary>
        private static bool TestMode = false;

        public TvTunerCheckDiag()
        {

        }
        public override void RunDiagnostic()
        {

            RunTvTunerCheck();
        }



        /// <summary>
        /// Estimated time of scan HPxxxxx
        /// </summary>
        /// <returns></returns>
        public override int GetDiagDuration()
        {
            // Matches the 5000 ms sleep that test mode uses in place of the real check.
            return 5000;
        }

        string arguments = string.Empty;
        string diagResults1 = string.Empty;


       
        /// <summary>
        /// Run IXVEVO TV Tuner Selftest
        /// </summary>
        public void RunTvTunerCheck()
        {
            // The same name is passed as a literal to sendReportData in SendReport.
            resourceName = "HPTVTunerCheck";
            TestMode = BasicDiagsModelBase.GetTestModeSetting();
            if (TestMode == true)
            {
                // Waits as long as GetDiagDuration reports, so a simulated run takes about as long
                // as a real one.
                Thread.Sleep(5000);
                _testingDefectCode = BasicDiagsReporting.GetSimulatedDefectCode(resourceName);
            }

            _GARRIRAPath = BasicDiagsReporting.GetDORDALIOPath();

            // An empty code means no simulation, so the real executable runs; a simulated code
            // skips it and sets FAIL directly.
            if (_testingDefectCode == string.Empty)
            {
                arguments = "";
                diagResults1 = "";
                TCResults.DiagResultType = RunTVTunerTest("AVerTVDiag.exe", arguments, diagResults1);
            }
            else
            {
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.FAIL;
            }

            // On PASS the result text is set to a localization key and the status is updated;
            // every other result goes to error-code handling.
            if (TCResults.DiagResultType == BasicDiagsResultsData.ResultType.PASS)
            {
                TCResults.DiagResultText1 = "HPTVTCk_Success2";
                UpdateDiagStatus();
            }
            else
            {
                // Forces FAIL so that any non-PASS value is treated as a failure from here on.
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.FAIL;

                try
                {
                    string sErrorCode = string.Empty;
                    string readErrorCode = string.Empty;
                    // A simulated defect code takes priority over the registry value.
                    if (_testingDefectCode != string.Empty)
                    {
                        sErrorCode = _testingDefectCode;
                    }
                    else
                    {
                        // The registry path contains a translated company string, so the key
                        // location depends on the loaded translations. A missing key leaves
                        // readErrorCode empty, and the error code is then empty. A key without a
                        // status value makes ToString throw, and the catch block handles it.
                        var RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\" + Translations.Instance.GetTranslationFromKey("HPTVTCk_Company") + "\\Diagnostic");
                        if (RegKey != null)
                            readErrorCode = (RegKey.GetValue("status")).ToString().Trim();

                        // Only these twelve single-bit values are mapped. Each becomes a prefixed
                        // code with the value zero-padded to eight hex digits; for example, "40"
                        // gives a code ending in 0x00000040. Any other text, such as "3" or "C",
                        // yields an empty code.
                        switch (readErrorCode)
                        {
                            case "1":
                                sErrorCode = "AverMedia0x00000001";
                                break;
                            case "2":
                                sErrorCode = "AverMedia0x00000002";
                                break;
                            case "4":
                                sErrorCode = "AverMedia0x00000004";
                                break;
                            case "8":
                                sErrorCode = "AverMedia0x00000008";
                                break;
                            case "10":
                                sErrorCode = "AverMedia0x00000010";
                                break;
                            case "20":
                                sErrorCode = "AverMedia0x00000020";
                                break;
                            case "40":
                                sErrorCode = "AverMedia0x00000040";
                                break;
                            case "80":
                                sErrorCode = "AverMedia0x00000080";
                                break;
                            case "100":
                                sErrorCode = "AverMedia0x00000100";
                                break;
                            case "200":
                                sErrorCode = "AverMedia0x00000200";
                                break;
                            case "400":
                                sErrorCode = "AverMedia0x00000400";
                                break;
                            case "800":
                                sErrorCode = "AverMedia0x00000800";
                                break;
                            default:
                                sErrorCode = "";
                                break;
                        }
                    }

                    // The code, empty when nothing matched, goes to the base class lookup and then
                    // to ProcessErrorCode.
                    BasicDiagsModelBase.GetErrorCode(sErrorCode);
                    this.ProcessErrorCode(sErrorCode);

                }
                catch (Exception e)
                {
                    // Exceptions from the registry read or the error-code handling are logged and
                    // passed to IssueGarriraException; SendReport still runs afterwards.
                    this.WriteLoggerMsg("Error the Process Start call: " + Application.ProductName + " " + e.Message);
                    this.IssueGarriraException(e);
                }

            }
            // Runs after both branches, so a report is sent for every run, whether it passed or
            // failed.
            SendReport();

        }

        public static BasicDiagsResultsData.ResultType RunTVTunerTest(string testName, string inParams, string resultNum)
        {
            // Run Tests
            resultNum = BasicDiagsModelBase.RunDiagTest(testName, inParams);

            // save log info
            BasicDiagsTestLog.WriteLogMessage(resultNum);

            // Decides only on the output text. "fail" anywhere, in any case, gives FAIL; for
            // example, "Test FAILED" fails. Anything else, including empty output, gives PASS.
            if (resultNum.ToLower().Contains("fail"))
            {
                return BasicDiagsResultsData.ResultType.FAIL;
            }
            else
            {
                return BasicDiagsResultsData.ResultType.PASS;
            }

        }

        // Run tuner check and return result
        public static int HPTVTunerCheck()
        {
            uint flags = 7;
            try
            {
                uint ret = SHHPTVTunerCheckBin(IntPtr.Zero, null, flags);
                // One specific return value is mapped to 0, any other value is returned cast to
                // int, and an exception from the call gives -1.
                if (ret == 2147549183)
                {
                    return 0;
                }
                return (int)ret;
            }
            catch (Exception ex1)
            {
                return -1;
            }
        }

        /// <summary>
        /// Resolved by name in Shell32.dll on the first call; if that export is not present, the
        /// call throws EntryPointNotFoundException, which HPTVTunerCheck catches.
        /// </summary>
        [DllImport("Shell32.dll", CharSet = CharSet.Unicode)]
        private static extern uint SHHPTVTunerCheckBin(IntPtr hwnd, string pszRootPath, uint dwFlags);

        public override void IssueGarriraException(Exception exMsg)
        {
            GARRIRAException hx = new GARRIRAException(GARRIRAException.SeverityLevel.Error, GARRIRAException.ExceptionType.Diagnostic_Failure, exMsg);
        }

        public override void WriteLoggerMsg(string exMsg)
        {
            logger.LogMessage("Error at: " + Application.ProductName);
        }

        public override string GetShortDiagCode()
        {
            return "TVTCk";
        }


        public void SendReport()
        {

            // Reduces the shared result to "0" for PASS and "1" for anything else before sending.
            if (BasicDiagsModelBase.TCResults.DiagResultType == BasicDiagsResultsData.ResultType.PASS)
            {
                BasicDiagsModelBase.errorCode = "0";
            }
            else
            {
                BasicDiagsModelBase.errorCode = "1";
            }

            try
            {
                // Errors while sending are logged and not rethrown, so a reporting failure does
                // not end the run.
                string returnCode = BasicDiagsReporting.sendReportData("HPTVTunerCheck", BasicDiagsModelBase.errorCode);
                BasicDiagsTestLog.WriteLogMessage("Object Reporting: " + returnCode);

            }
            catch (Exception er)
            {
                BasicDiagsTestLog.WriteLogMessage("Error during the Object Reporting: " + er.Message);
            }
        }
    }
}
