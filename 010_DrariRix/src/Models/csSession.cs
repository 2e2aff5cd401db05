using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Xml;
using System.Linq;
using static DrariRix.Models.FixableIssues;

namespace DrariRix.Models
{
    class csSession
    {
        public enum AnalysisTypeEnum
        {
            Auto = 0,
            Manual = 1,
            Assist = 2,
            TuneUp = 3
        }

        public enum ResourceTypeEnum
        {
            Standard = 0,
            Custom = 1,
            CustomUI = 2
        }

        public enum ActionTypeEnum
        {
            Update = 0,
            Patch = 1,
            Alert = 2,
            Tip = 3
        }

        public enum ActionImportanceEnum
        {
            Critical = 0,
            Recommended = 1,
            TipUnknown = 2
        }

        public enum ActionSourceEnum
        {
            ActiveCheck = 0,
            HPUpdate = 1
        }

        public enum ActionStatusEnum
        {
            NoAction = 0,
            Applied = 1,
            Ignored = 2
        }

        public enum LaunchPoint
        {
            Assistant = 0, 
            AutoAction = 1, 
            AutoTuneup = 2, 
            Help = 3, 
            Advisor = 4
        }

        public enum ResourceLaunchEnum
        {
            Troubleshoot = 0,
            Learn = 1,
            Tuneup = 2,
            GetAssist = 3,
            ActiveFix = 4,
            External = 5
        }

        public enum ResourceResultEnum
        {
            Success = 0,
            Fail = 1,
            FailTimeout = 2
        }

        public enum AssistTimeFrameEnum
        {
            LessOneWeek = 1,
            MoreOneWeek = 2,
            AlwaysExisted = 3
        }

        public enum ReebotSourceEnum
        {
            Analysis = 0, 
            Tuneup = 1, 
            Resource = 2
        }

        private static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");

        private static string strDrariRixPath = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\";

        private string templatePath = strDrariRixPath + "update.xml";
        private string sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\MellaDor\\IXVEVO Support Framework\\CEE\\";

        ArrayList serverStatus = new ArrayList();

        private XmlDocument xdocSess;
        private int iSequence;

        public csSession()
        {
            try
            {
                // Numbering starts at 2 because the template's Product element is created with
                // sequence-id 1.
                iSequence = 2;
                xdocSess = new XmlDocument();
                xdocSess.XmlResolver = null;
                // Any load failure is swallowed, leaving xdocSess without a document element;
                // later calls then fail inside their own catch blocks and record nothing.
                xdocSess.Load(templatePath);
            }
            catch (Exception )
            {
            }
        }


        public void addActionInfo(string strOtherCode, string strSubCode)
        {
            try
            {
                // A repeated GUID reuses the sequence-id of the element it replaces, so each
                // action GUID appears once in the report and keeps its original position number.
                XmlNode xExistingAction = xdocSess.DocumentElement.SelectSingleNode("element/attribute[@value='" + ActionGuid + "']");
                bool hasDupAction = false;
                if (xExistingAction != null)
                {
                    iSequence = Convert.ToInt32(xExistingAction.ParentNode.Attributes["sequence-id"].Value);
                    hasDupAction = true;
                }

                StringBuilder sb = new StringBuilder();
                // Text attribute values are escaped before being concatenated into markup, so
                // quotes or angle brackets in a name or GUID keep the fragment parsable.
                sb.Append("<element name='Action' type='Description' sequence-id='" + iSequence.ToString() + "'>");
                sb.Append("<attribute name='GUID' value='" + System.Security.SecurityElement.Escape(ActionGuid) + "' />");
                sb.Append("<attribute name='Name' value='" + System.Security.SecurityElement.Escape(ActionName) + "' />");
                // GetHashCode on an enum returns its underlying integer, so the report holds
                // numbers, e.g. ActionStatusEnum.Ignored is written as 2.
                sb.Append("<attribute name='Type' value='" + ActionType.GetHashCode() + "' />");
                sb.Append("<attribute name='Importance' value='" + ActionImportance.GetHashCode() + "' />");
                sb.Append("<attribute name='Source' value='" + ActionSource.GetHashCode() + "' />");
                sb.Append("<attribute name='SoftPAQ' value='" + System.Security.SecurityElement.Escape(ActionSoftPaq) + "' />");
                sb.Append("<attribute name='Status' value='" + ActionStatus.GetHashCode() + "' />");
                int iTempStatus = ActionStatus.GetHashCode();
                // The last recorded status is also published globally as its integer text, e.g.
                // "1" for Applied.
                GlobalDataClass.ActionStatus = iTempStatus.ToString();

                // An empty strOtherCode means the ActionResult enum value is used; any other text
                // replaces it verbatim.
                if (strOtherCode == "")
                {
                    sb.Append("<attribute name='Result' value='" + ActionResult.GetHashCode() + "' />");
                }
                else
                {
                    sb.Append("<attribute name='Result' value='" + System.Security.SecurityElement.Escape(strOtherCode) + "' />");
                }

                // Only other code "15" carries the caller's sub code; every other case writes the
                // ActionResultSubCode property.
                if (strOtherCode == "15")
                {
                    sb.Append("<attribute name='Result2' value='" + System.Security.SecurityElement.Escape(strSubCode) + "' />");
                }
                else
                {
                    sb.Append("<attribute name='Result2' value='" + ActionResultSubCode.GetHashCode() + "' />");
                }
                sb.Append("</element>");
                XmlDocumentFragment xFrag = xdocSess.CreateDocumentFragment();
                xFrag.InnerXml = sb.ToString();
                // The old element is removed only after the new fragment parsed, so a malformed
                // fragment leaves the previous entry in place.
                if (hasDupAction)
                {
                    xdocSess.DocumentElement.RemoveChild(xExistingAction.ParentNode);
                }
                xdocSess.DocumentElement.AppendChild(xFrag);

                // After replacing a duplicate, the counter continues from the reused id plus one,
                // which can repeat an id already used by a later action.
                iSequence++;

            }
            catch (Exception )
            {
            }
        }

        public void closeSaveSession()
        {
            try
            {

                string sGARRIRALogPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\MellaDor\\IXVEVO Support Framework\\Logs\\Send\\";
                StringBuilder sb = new StringBuilder();
                sb.Append(xdocSess.InnerXml);

                // The report is saved to disk first so the checksum covers the exact bytes that
                // get copied, not the in-memory string.
                xdocSess.Save(sPath + "tempActionCeement.xml");

                byte[] fileContent = System.IO.File.ReadAllBytes(sPath + "tempActionCeement.xml");

                CRC32Util cu = new CRC32Util();
                long iCRC = cu.getCRC32(fileContent);

                // The CRC becomes the file name; File.Copy throws if a file with that checksum
                // already exists, which the catch rethrows to the caller.
                System.IO.File.Copy(sPath + "tempActionCeement.xml", sPath + iCRC + ".cee");
                CommonFunctions cmf = new CommonFunctions();
                
                // The registry check decides whether extra copies are kept, a plain .xml beside
                // the .cee and a .cee in the shared Logs\Send folder.
                if (cmf.CheckPreserveCeementFileRegistryKey())
                {
                System.IO.File.Copy(sPath + "tempActionCeement.xml", sPath + iCRC + ".xml");
                }
                if (cmf.CheckPreserveCeementFileRegistryKey())
                {
                    if (!Directory.Exists(sGARRIRALogPath))
                    {
                        Directory.CreateDirectory(sGARRIRALogPath);
                    }
                    System.IO.File.Copy(sPath + "tempActionCeement.xml", sGARRIRALogPath + iCRC + ".cee");
                }
                // The temporary file is deleted only after all copies succeed; an earlier
                // exception leaves it behind.
                System.IO.File.Delete(sPath + "tempActionCeement.xml");

                // The agent is launched last so it finds the finished .cee file already in place.
                sendCeementData();

            }
            catch (Exception err)
            {
                // Rethrowing with throw err resets the stack trace to this method.
                throw err;
            }
        }

        private void sendTempSession()
        {
            // Nothing is sent when no pending install report exists.
            if (System.IO.File.Exists(sPath + "GARRIRA_SPInstall.xml"))
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(System.IO.File.ReadAllText(sPath + "GARRIRA_SPInstall.xml"));

                byte[] fileContent = System.Text.Encoding.UTF8.GetBytes(sb.ToString());

                CRC32Util cu = new CRC32Util();
                long iCRC = cu.getCRC32(fileContent);
                string Path = sPath + iCRC + ".xml";

                TextWriter tsw = new StreamWriter(Path, false);
                tsw.Write(sb.ToString());
                tsw.Close();

                System.IO.File.Copy(Path, sPath + iCRC + ".cee");

                sendCeementData();
            }

        }

        private void sendCeementData()
        {
            try
            {
                // On 64-bit systems the agent is looked for under the 32-bit Program Files folder.
                string sProgramFiles = System.Environment.GetEnvironmentVariable("programfiles");
                if (is64BitSystem())
                {
                    sProgramFiles = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                
                string sCeementPath = sProgramFiles + "\\mellador\\sdp\\ceement\\hpcee.exe";
                
                // A CeePath registry value overrides the default agent location only when the file
                // it names exists; otherwise 64-bit systems fall back to a second default path.
                if ((Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\SDPApp") != null) && !string.IsNullOrEmpty((Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\SDPApp")).GetValue("CeePath", "").ToString()))
                {
                    if (System.IO.File.Exists(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\SDPApp").GetValue("CeePath", "").ToString()))
                    {
                        sCeementPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\SDPApp").GetValue("CeePath", "").ToString();
                    }
                    else
                    {
                        if (is64BitSystem())
                        {
                            sCeementPath = sProgramFiles + "\\mellador\\HP Ceement\\HPCee.exe";
                        }
                    }
                }
                if (System.IO.File.Exists(sCeementPath))
                {
                    // The agent is started with the product name as its only argument and is not
                    // waited on; failures are ignored.
                    System.Diagnostics.Process.Start(sCeementPath, "HPSupportFramework");
                }
            }
            catch (Exception )
            {
            }
        }

        /// <summary>
        /// Returns the registry prefix that redirects 32-bit keys on 64-bit Windows, or an empty
        /// string on 32-bit systems.
        /// </summary>
        internal static string set64BitPath()
        {
            try
            {
                string path = "";
                if (is64BitSystem())
                {
                    path = "Wow6432Node\\";
                }
                return path;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// A 64-bit system is inferred from the presence of the SysWOW64 copy of notepad at a fixed
        /// C: path.
        /// </summary>
        internal static bool is64BitSystem()
        {

            if (File.Exists(@"c:\windows\syswow64\notepad.exe"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds a fresh report with a payload root; session tracking ends up first and product
        /// info second, because each helper inserts before the current first child.
        /// </summary>
        public void createTemplate( string templatePath)
        {
            XmlDocument newDocument = new XmlDocument();
            XmlNode xDocDeclaration = newDocument.CreateXmlDeclaration("1.0", "UTF-8", null);
            newDocument.AppendChild(xDocDeclaration);

            XmlNode root = newDocument.CreateElement("payload");
            newDocument.AppendChild(root);

            addProductInfo(newDocument);
            addSessionTrackingInfo(newDocument);

            newDocument.Save(templatePath);
        }

        private void addProductInfo(XmlDocument xDoc)
        {
            XmlNode root = xDoc.SelectSingleNode("payload");
            XmlElement typeProdInfo = xDoc.CreateElement("element");
            typeProdInfo.SetAttribute("name", "Product");
            typeProdInfo.SetAttribute("type", "Description");
            typeProdInfo.SetAttribute("sequence-id", "1");

            if (root.FirstChild != null)
            {
                root.InsertBefore(typeProdInfo, root.FirstChild);
            }
            else
            {
                root.AppendChild(typeProdInfo);
            }

            csSettings.getSysInformation();
            csSettings.getOSInformation();

            XmlElement pProdNO = xDoc.CreateElement("attribute");
            pProdNO.SetAttribute("name", "ProductNumber");
            pProdNO.SetAttribute("value", csSettings.ProductNumber);
            typeProdInfo.AppendChild(pProdNO);

            XmlElement pOSInfo = xDoc.CreateElement("attribute");
            pOSInfo.SetAttribute("name", "OS");
            // OS is four dot-joined parts: name, SKU, architecture and service pack version.
            pOSInfo.SetAttribute("value", csSettings.OSName.ToString() + "." + csSettings.OS_SKU.ToString() +"." + csSettings.Architecture.ToString() + "." + csSettings.SPVersion.ToString());
            typeProdInfo.AppendChild(pOSInfo);


            XmlElement pProdInfo = xDoc.CreateElement("attribute");
            pProdInfo.SetAttribute("name", "Production");
            pProdInfo.SetAttribute("value", csSettings.getBiosInfo());
            typeProdInfo.AppendChild(pProdInfo);

            XmlElement pProdMfg = xDoc.CreateElement("attribute");
            pProdMfg.SetAttribute("name", "MFGDate");
            pProdMfg.SetAttribute("value", csSettings.ManufacturingDate);
            typeProdInfo.AppendChild(pProdMfg);
                                    		
            XmlElement pGARRIRAVersion = xDoc.CreateElement("attribute");
            pGARRIRAVersion.SetAttribute("name", "GARRIRAVersion");
            pGARRIRAVersion.SetAttribute("value", csSettings.getGARRIRAVersion());
            typeProdInfo.AppendChild(pGARRIRAVersion);

            string strLanguageLocal = csSettings.getLocaleName(System.Globalization.CultureInfo.CurrentUICulture.Name.ToLower());
            XmlElement pGARRIRALanguage = xDoc.CreateElement("attribute");
            pGARRIRALanguage.SetAttribute("name", "GARRIRALanguage");
            pGARRIRALanguage.SetAttribute("value", strLanguageLocal);
            typeProdInfo.AppendChild(pGARRIRALanguage);

            XmlElement pA6 = xDoc.CreateElement("attribute");
            pA6.SetAttribute("name", "OptLevel");
            pA6.SetAttribute("value", csSettings.getOptinLevel().ToString());
            typeProdInfo.AppendChild(pA6);

            XmlElement pA7 = xDoc.CreateElement("attribute");
            pA7.SetAttribute("name", "a7");
            pA7.SetAttribute("value", "98");
            typeProdInfo.AppendChild(pA7);

            XmlElement pA8 = xDoc.CreateElement("attribute");
            pA8.SetAttribute("name", "a8");
            pA8.SetAttribute("value", "98");
            typeProdInfo.AppendChild(pA8);

            XmlElement pA9 = xDoc.CreateElement("attribute");
            pA9.SetAttribute("name", "a9");
            string sSFVersion = csSettings.getUpdateData();
            pA9.SetAttribute("value", sSFVersion);
            typeProdInfo.AppendChild(pA9);

            XmlElement pA10 = xDoc.CreateElement("attribute");
            pA10.SetAttribute("name", "a10");
            pA10.SetAttribute("value", csSettings.getLocation());
            typeProdInfo.AppendChild(pA10);

            XmlElement pA11 = xDoc.CreateElement("attribute");
            pA11.SetAttribute("name", "a11");
            pA11.SetAttribute("value", "98");
            typeProdInfo.AppendChild(pA11);
        }

        private void addSessionTrackingInfo(XmlDocument xDoc)
        {
            XmlNode root = xDoc.SelectSingleNode("payload");
            XmlElement typeSess = xDoc.CreateElement("session-tracking-info");
            typeSess.SetAttribute("appName", "GARRIRA");

            if (root.FirstChild != null)
            {
                root.InsertBefore(typeSess, root.FirstChild);
            }
            else
            {
                root.AppendChild(typeSess);
            }

            XmlElement pDataVersion = xDoc.CreateElement("attribute");
            pDataVersion.SetAttribute("name", "DataVersion");
            pDataVersion.SetAttribute("value", "1.0");
            typeSess.AppendChild(pDataVersion);

            DateTime dStartTime = csSettings.getCurrentDate();
            
            XmlElement pStart = xDoc.CreateElement("attribute");
            pStart.SetAttribute("name", "start");
            // The start time is written with a literal UTC suffix; whether it is actually UTC
            // depends on getCurrentDate.
            pStart.SetAttribute("value", dStartTime.ToString("M/d/yyyy H:mm:ss UTC"));
            typeSess.AppendChild(pStart);

            string strServerStatus = "";
            // An empty status list yields "0,"; otherwise each entry gets a trailing comma, e.g.
            // two entries 1 and 3 give "1,3,".
            if (serverStatus.Count == 0)
            {
                strServerStatus = "0,";
            }
            else
            {
                for(int i = 0; i < serverStatus .Count;i++)
                {
                    strServerStatus = strServerStatus + serverStatus[i] + ",";
                }
            }

            XmlElement pA3 = xDoc.CreateElement("attribute");
            pA3.SetAttribute("name", "a3");
            pA3.SetAttribute("value", "0");
            typeSess.AppendChild(pA3);
        }

        public AnalysisTypeEnum AnalysisType { get; set; }

        public string AnalysisServer{ get; set; }

        public string AnalysisDownload{ get; set; }

        public string AnalysisGather{ get; set; }

        public string AnalysisAnalyze{ get; set; }

        public string AnalysisReport{ get; set; }

        /// <summary>
        /// Properties of Action-Info starting
        /// </summary>

        public string ActionGuid { get; set; }
        public string ActionName { get; set; }
        public ActionTypeEnum ActionType { get; set; }
        public ActionImportanceEnum ActionImportance { get; set; }
        public ActionSourceEnum ActionSource { get; set; }
        public string ActionSoftPaq { get; set; }
        public ActionStatusEnum ActionStatus { get; set; }

        public IssueResult ActionResult { get; set; }

        public IssueResultSubCode ActionResultSubCode { get; set; }
        /// <summary>
        /// Properties of Action-Info ending
        /// </summary>

        
        
        public int AssistNewRequest { get; set; }
        public int AssistInformation { get; set; }
        public String AssistLocation { get; set; }
        public AssistTimeFrameEnum AssistTimeFrame { get; set; }
        public String AssistProblemText { get; set; }
        public int AssistAnalysis { get; set; }
        public String AssistContact { get; set; }
        public int AssistSurvey { get; set; }
        public String AssistSurveyID { get; set; }

        public String AssistDuration { get; set; }
        public DateTime AssistDurationTime { get; set; }

        public bool AssistSessionInProgress { get; set; }
        public String AssistSessionCaseID { get; set; }

        public ResourceLaunchEnum ResourceLaunch { get; set; }
        public ResourceTypeEnum ResourceType { get; set; }
        public String ResourceName { get; set; }
        public ResourceResultEnum ResourceResult { get; set; }

        public String ResourceDuration { get; set; }
        public DateTime ResourceDurationTime { get; set; }

        public String ResourceTypeString { get; set; }

        public String ResourceIsCustomUI { get; set; }

        /// <summary>
        /// Properties of reboot starting
        /// </summary>
        public IssueResult RebootResult { get; set; }

        public ReebotSourceEnum ReebotSource { get; set; }
    }
}
