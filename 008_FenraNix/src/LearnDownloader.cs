/*
 * Compares a local GARRIRA_H1S.xml manifest with the copy on the update server and downloads the
 * learn resources that are newer on the server or missing locally. Callers must run the methods in
 * a fixed order, as Program.Main does: isLearnUpdateNeeded, then loadLearnXml, then
 * buildUpdateList, then downloadResources. The first call loads serverXmlDoc and serVer, the
 * second loads localXmlDoc, and the third fills localResources, serverResources and updateList
 * from both documents. The last downloads each listed cab and image, writes the server manifest
 * over the local one and records the new version. Failures are stored in ErrorText and appended as
 * negative status codes through Program.updateStatusCode; they are not rethrown.
 */
using System;
using System.Collections;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;

namespace FenraNix
{
    class LearnDownloader
    {
        /// <summary>
        /// Entries read from the local manifest plus its Homepage and Escalation entries. Filled by
        /// buildUpdateList.
        /// </summary>
        ArrayList localResources = new ArrayList();
        /// <summary>
        /// Entries read from the server manifest plus its Homepage and Escalation entries, in the
        /// same order of filling as localResources.
        /// </summary>
        ArrayList serverResources = new ArrayList();
        /// <summary>
        /// Server entries that are missing locally or carry a higher version. This is the work list
        /// that downloadResources walks.
        /// </summary>
        ArrayList updateList = new ArrayList();
        ArrayList verifyList = new ArrayList();
        /// <summary>
        /// HASVersion of the server manifest, set by isLearnUpdateNeeded. downloadResources stores
        /// it as the new local version, so it must be set before that call.
        /// </summary>
        Version serVer;
        XmlDocument serverXmlDoc;
        XmlDocument localXmlDoc;
        /// <summary>
        /// Message of the most recent caught exception. Program.Main copies it into its own error
        /// text only when nothing with higher priority was recorded.
        /// </summary>
        public string ErrorText = String.Empty;

        public LearnDownloader()
        {
        }

        /// <summary>
        /// Loads the local manifest from the Resources folder under the application path. Load
        /// errors are swallowed, so when the file is missing, later lookups in localXmlDoc find
        /// nothing and every server entry is treated as new.
        /// </summary>
        internal void loadLearnXml()
        {
            string localXmlFile = HelperMethods.MainAppPath + "Resources\\GARRIRA_H1S.xml";
            localXmlDoc = new XmlDocument();
            try
            {
                localXmlDoc.Load(localXmlFile);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns true only when the server manifest exists and its HASVersion is greater than the
        /// locally recorded version. Version compares each component as a number: local "1.2"
        /// against server "1.10" compares minor 2 with 10, so the result is true, although the
        /// strings would sort the other way. On OS version 6.2 or later it returns false before any
        /// network access. Any exception, such as an unreachable server, a missing HASVersion node
        /// or an unparsable version, gives false and status -60.
        /// </summary>
        internal bool isLearnUpdateNeeded()
        {
            try
            {
                //START_GARRIRA_DelPreReq
                if (Environment.OSVersion.Version >= new Version("6.2"))
                {
                    // No learn update necessary for win8
                    return false;
                }
                //END_GARRIRA_DelPreReq
                Version locVer = HelperMethods.getHASVersion();

                string serverXmlFile = "GARRIRA_H1S.xml";
                string server_xml_url = HelperMethods.ServerLocation + "/HAS/" + serverXmlFile;

                if (HelperMethods.ServerFileExists(server_xml_url))
                {
                    serverXmlDoc = new XmlDocument();
                    // The parsed document is kept in the field because buildServerList,
                    // addHomepage, addEscalation and downloadResources all read it later.
                    serverXmlDoc.Load(server_xml_url);
                    // The XPath starts with a slash, so it is evaluated from the document root
                    // even though it is called on DocumentElement.
                    XmlNode ver = serverXmlDoc.DocumentElement.SelectSingleNode("/GARRIRA_H1S/HASVersion");
                    serVer = new Version(ver.InnerText);
                    if (serVer > locVer)
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-60");
                if (DebugLog.isDebug) DebugLog.debugMessage("isLearnUpdateNeeded: exception: " + e.Message, DebugLog.IndentType.None);
                return false;
            }
        }

        /// <summary>
        /// Turns each Resource element of the server manifest into a Resource object. Name and
        /// Version are required: a missing child throws NullReferenceException and a bad version
        /// string throws too. Either exception leaves the loop and reaches buildUpdateList, with
        /// serverResources only partly filled. GARRIRAImage defaults to an empty string. Script is
        /// parsed as an integer first, so "1" gives true, "0" gives false and "true" throws
        /// FormatException.
        /// </summary>
        private void buildServerList()
        {
            XmlNodeList resourceNodes = serverXmlDoc.SelectNodes("/GARRIRA_H1S/Resource");
            foreach (XmlNode resource in resourceNodes)
            {
                string resName = resource["Name"].InnerText;
                Version resVers = new Version(resource["Version"].InnerText);
                Resource res = new Resource(resName, resVers);
                res.GARRIRAImage = resource["GARRIRAImage"] != null ? resource["GARRIRAImage"].InnerText : "";
                res.IsScript = resource["Script"] != null ? Convert.ToBoolean(Convert.ToInt32(resource["Script"].InnerText)) : false;
                serverResources.Add(res);
            }
        }
        /// <summary>
        /// Parses entries the same way as buildServerList, but from localXmlDoc, and swallows every
        /// exception. A malformed entry therefore stops reading at that point, keeps the entries
        /// read before it, and does not fail the update.
        /// </summary>
        private void buildLocalList()
        {
            try
            {
                XmlNodeList resourceNodes = localXmlDoc.SelectNodes("/GARRIRA_H1S/Resource");
                foreach (XmlNode resource in resourceNodes)
                {
                    string resName = resource["Name"].InnerText;
                    Version resVers = new Version(resource["Version"].InnerText);
                    Resource res = new Resource(resName, resVers);
                    res.GARRIRAImage = resource["GARRIRAImage"] != null ? resource["GARRIRAImage"].InnerText : "";
                    res.IsScript = resource["Script"] != null ? Convert.ToBoolean(Convert.ToInt32(resource["Script"].InnerText)) : false;
                    localResources.Add(res);
                }
            }
            catch{}
        }

        /// <summary>
        /// Builds updateList by matching each server entry against localResources by exact,
        /// case-sensitive name. A matched entry is added only when the server version is higher; an
        /// unmatched entry is always added. Example: the server has A 1.1 and B 2.0, and local has
        /// A 1.0 and B 2.0; updateList gets A only, and a server entry C that local lacks is added
        /// as well. The Homepage and Escalation entries are appended to both lists first, so they
        /// go through the same comparison. An exception stops the scan, keeps what was already
        /// added, and records status -61.
        /// </summary>
        internal void buildUpdateList()
        {
            try
            {
                buildLocalList();
                buildServerList();
                addHomepage();
                addEscalation();

                for (int i = 0; i < serverResources.Count; i++)
                {
                    string name = ((Resource)serverResources[i]).Name;
                    Version vers = ((Resource)serverResources[i]).Version;
                    string hpsfimg = ((Resource)serverResources[i]).GARRIRAImage;
                    bool found = false;
                    for (int j = 0; j < localResources.Count; j++)
                    {
                        // Only the first local entry with a given name is compared, because the
                        // break below ends the inner loop at it.
                        if (name.Equals(((Resource)localResources[j]).Name))
                        {
                            found = true;
                            if (vers > ((Resource)localResources[j]).Version)
                            {
                                updateList.Add(serverResources[i]);
                            }
                            break;
                        }
                    }
                    if(!found) updateList.Add(serverResources[i]);
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-61");
                if (DebugLog.isDebug) DebugLog.debugMessage("buildUpdateList: exception: " + e.Message, DebugLog.IndentType.None);
            }
        }

        /// <summary>
        /// Downloads every entry in updateList, then saves the server manifest as the local one,
        /// copies it into the Windows help scripts folder and stores serVer as the installed
        /// version. These final steps run however many downloads succeeded, so failed resources do
        /// not stop the manifest and version from changing. The method returns true once the final
        /// steps complete; only an exception, recorded as status -62, gives false.
        /// </summary>
        internal bool downloadResources()
        {
            try
            {
                // The Windows folder is used only as the base of the copy destination at the end.
                string winDir = Environment.GetEnvironmentVariable("windir");
                //START_GARRIRA_DelPreReq
                bool isVista = HelperMethods.checkVista();
                //END_GARRIRA_DelPreReq
                bool oneSuccessfulDownload = false;

                for (int i = 0; i < updateList.Count; i++)
                {
                    string name = ((Resource)updateList[i]).Name;
                    string hpsfimg = ((Resource)updateList[i]).GARRIRAImage;
                    // getH1SFromServer can report failure per resource. oneSuccessfulDownload
                    // becomes true as soon as any call returns true.
                    bool downloadSuccess = getH1SFromServer(name, (Resource)updateList[i]);
                    // check overall download success
                    oneSuccessfulDownload |= downloadSuccess;
                    // The image download runs for every entry whatever the resource result was,
                    // and its own return value is ignored.
                    downloadImage(hpsfimg);
                }

                //START_GARRIRA_DelPreReq
                if (!isVista)
                {
                    // if OS isn't vista, and we downloaded one of the web based topics, use end-help-update to make effective
                    if (oneSuccessfulDownload)
                        HelperMethods.endHelpUpd();
                }
                //END_GARRIRA_DelPreReq

                localXmlDoc = null;
                // Throws if serVer was never set. The exception is caught below, and the manifest
                // is then not saved.
                HelperMethods.setHASVersion(serVer.ToString());
                // Replaces the local manifest with the server copy, so the next comparison starts
                // from the server's entries and versions.
                serverXmlDoc.Save(HelperMethods.MainAppPath + "Resources\\GARRIRA_H1S.xml");
                // The true argument overwrites any manifest already present in the help scripts
                // folder.
                File.Copy(HelperMethods.MainAppPath + "Resources\\GARRIRA_H1S.xml", winDir + "\\help\\oem\\scripts\\GARRIRA_H1S.xml", true);

                return true;
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-62");
                if (DebugLog.isDebug) DebugLog.debugMessage("isLearnUpdateNeeded: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return false;
        }

        /// <summary>
        /// Closes HelpPane first. A script resource is passed to downloadScript, whose result is
        /// ignored. For any other resource, each supported language L gets its own download into
        /// SystemRoot\Help\OEM\L, followed by extraction and recording of the topic title and
        /// version info. URL choice per language: Name_L.cab under /HAS/L/, then Name.cab there; if
        /// neither exists, the same two names under en-US, with the local folder also switched to
        /// en-US. Example: for language de-DE with only en-US/Name.cab on the server, the URL
        /// becomes /HAS/en-US/Name.cab and the local file becomes Help\OEM\en-US\Name_en-US.cab.
        /// The result turns false when HelpPane cannot be closed, or when any language fails its
        /// path check or download or throws; a failed extraction does not change it.
        /// </summary>
        internal bool getH1SFromServer(string strFile, Resource res)
        {
            bool overallSuccess = true;
            try
            {
                //an extraction of cab file can fail if helppane is open. so close the helppane before proceeding
                bool isSuccess = closeHelpPane();
                if (!isSuccess)
                {
                    // When HelpPane cannot be closed, no language is attempted and the whole
                    // resource counts as failed.
                    return false;
                }

                string strSystemRoot = "";
                string strH1SExt = "";
                string strDir = "";
                string strLocalFile = "";
                string strDownUrl = "";
                System.Collections.ArrayList supportLangs = HelperMethods.getSupportedLanguages();
                int iLang = 0;
                if (res.IsScript)
                {
                    downloadScript(strFile);
                }
                else
                {
                    for (iLang = 0; iLang < supportLangs.Count; iLang++)
                    {
                        try
                        {
                            strSystemRoot = Environment.GetEnvironmentVariable("SystemRoot");
                            strDir = supportLangs[iLang].ToString();
                            strH1SExt = "_" + strDir + ".cab";
                            strLocalFile = strSystemRoot + "\\Help\\OEM\\" + strDir + "\\" + strFile + strH1SExt;
                            strDownUrl = HelperMethods.ServerLocation + "/HAS/" + strDir + "/" + strFile + strH1SExt;
                            // The suffixed name is the first choice; the plain Name.cab under the
                            // same language folder is the fallback.
                            if (!HelperMethods.ServerFileExists(strDownUrl))
                            {
                                strDownUrl = HelperMethods.ServerLocation + "/HAS/" + strDir + "/" + strFile + ".cab";
                            }
                            if (!HelperMethods.ServerFileExists(strDownUrl))
                            {
                                // The fallback switches both the local folder and the URL to
                                // en-US, so the content lands in the en-US help folder.
                                strDir = "en-US";
                                strH1SExt = "_" + strDir + ".cab";
                                strLocalFile = strSystemRoot + "\\Help\\OEM\\" + strDir + "\\" + strFile + strH1SExt;
                                strDownUrl = HelperMethods.ServerLocation + "/HAS/" + strDir + "/" + strFile + strH1SExt;
                                if (!HelperMethods.ServerFileExists(strDownUrl))
                                {
                                    strDownUrl = HelperMethods.ServerLocation + "/HAS/" + strDir + "/" + strFile + ".cab";
                                }
                            }
                            // The path check runs before the download. A name whose resolved path
                            // leaves the language folder, for example one containing "..", is
                            // never downloaded, and that language counts as failed.
                            if (isInsideFolder(strLocalFile, strSystemRoot + "\\Help\\OEM\\" + strDir) && HelperMethods.DownloadFileFromServer(strDownUrl, strLocalFile))
                            {
                                // Extraction goes into the language folder. Topic title and
                                // version are recorded only when extraction succeeds.
                                if (HelperMethods.UnzipFile(strLocalFile, strSystemRoot + "\\Help\\OEM\\" + strDir))
                                {
                                    // Set the title of the topic to the filename
                                    // And set the GARRIRA version of the H1S
                                    HelperMethods.setTopicTitle(strDir, strFile);
                                    HelperMethods.setCustomH1SInfo(res);
                                }
                            }
                            else
                            {
                                overallSuccess = false;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure in one language is logged and marks the result false, and
                            // the loop goes on to the next language.
                            if (DebugLog.isDebug) DebugLog.debugMessage("getH1SFromServer: exception downloading " + strDownUrl + ": " + ex.Message, DebugLog.IndentType.None);
                            overallSuccess = false;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Reached only by exceptions outside the per-language handler. The status -63 is
                // recorded, but overallSuccess keeps its current value.
                ErrorText = e.Message;
                Program.updateStatusCode("-63");
                if (DebugLog.isDebug) DebugLog.debugMessage("getH1SFromServer: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return overallSuccess;
        }

        /// <summary>
        /// Resolves both paths to absolute form and checks that the file path starts with the
        /// folder path plus exactly one trailing separator, ignoring case. The added separator
        /// keeps a sibling with a shared prefix out: C:\Help\OEM\en-US2\x.cab does not start with
        /// C:\Help\OEM\en-US\. TrimEnd first keeps a folder given with a trailing backslash from
        /// ending in two separators.
        /// </summary>
        private static bool isInsideFolder(string filePath, string folder)
        {
            string fullPath = Path.GetFullPath(filePath);
            string baseDir = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Kills every running HelpPane process and waits two seconds after each kill. Returns true
        /// when none were running. If listing or killing any process throws, it returns false at
        /// once and any remaining processes are left running.
        /// </summary>
        private bool closeHelpPane()
        {
            Process[] helpPaneProc;

            //close helppane first.
            try
            {
                helpPaneProc = Process.GetProcessesByName("HelpPane");
                foreach(Process p in helpPaneProc)
                {
                    p.Kill();
                    System.Threading.Thread.Sleep(2000);
                }
            }
            catch
            {
                return false;
            }       

            return true;
        }

        /// <summary>
        /// Downloads Name.cab from the server's /HAS/scripts/ folder into Help\OEM\scripts under
        /// SystemRoot and extracts it there. There is no language suffix and no fallback. Returns
        /// true only when the path check, download and extraction all succeed; an exception records
        /// status -64.
        /// </summary>
        internal bool downloadScript(string strFile)
        {
            string strSystemRoot = "";
            string strH1SExt = "";
            string strLocalFile = "";
            string strDownUrl = "";
            try
            {
                strSystemRoot = Environment.GetEnvironmentVariable("SystemRoot");
                strH1SExt = ".cab";
                strLocalFile = strSystemRoot + "\\Help\\OEM\\scripts\\" + strFile + strH1SExt;
                strDownUrl = HelperMethods.ServerLocation + "/HAS/scripts/" + strFile + strH1SExt;
                if (isInsideFolder(strLocalFile, strSystemRoot + "\\Help\\OEM\\scripts") && HelperMethods.DownloadFileFromServer(strDownUrl, strLocalFile))
                {
                    if (HelperMethods.UnzipFile(strLocalFile, strSystemRoot + "\\Help\\OEM\\scripts"))
                    {
                        return true;
                    }
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-64");
                if (DebugLog.isDebug) DebugLog.debugMessage("downloadScript: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return false;
        }
        /// <summary>
        /// Fetches name.cab from the server's /images/ folder into the application's
        /// Resources\images folder and extracts it there. Returns true only when the path check,
        /// download and extraction all succeed; an exception gives status -65.
        /// </summary>
        internal bool downloadImage(string name)
        {
            try
            {
                string strLocalFile = HelperMethods.MainAppPath + "Resources\\images\\" + name + ".cab";
                string strDownUrl = HelperMethods.ServerLocation + "/images/" + name + ".cab";
                if (isInsideFolder(strLocalFile, HelperMethods.MainAppPath + "Resources\\images") && HelperMethods.DownloadFileFromServer(strDownUrl, strLocalFile))
                {
                    if (HelperMethods.UnzipFile(strLocalFile, HelperMethods.MainAppPath + "Resources\\images"))
                        return true;
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-65");
                if (DebugLog.isDebug) DebugLog.debugMessage("downloadImage: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return false;
        }
        /// <summary>
        /// Adds the Homepage element of each manifest as a Resource flagged IsHomepage: the local
        /// one goes to localResources and the server one to serverResources, so buildUpdateList
        /// compares it like any other entry. Each side has its own try block. A missing Homepage
        /// element, or a missing Name, Version, RedirectURL or CSS child, skips only that side,
        /// with status -66 for local or -67 for server. If only the server side is added, the
        /// homepage counts as new and goes into updateList.
        /// </summary>
        private void addHomepage()
        {
            try
            {
                XmlNode resource = localXmlDoc.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string resName = resource["Name"].InnerText;
                Version resVers = new Version(resource["Version"].InnerText);
                Resource res = new Resource(resName, resVers);
                res.GARRIRAImage = "";
                res.RedirectURL = resource["RedirectURL"].InnerText;
                res.CSS = resource["CSS"].InnerText;
                res.IsHomepage = true;
                localResources.Add(res);
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-66");
                if (DebugLog.isDebug) DebugLog.debugMessage("addHomepage: exception: " + e.Message, DebugLog.IndentType.None);
            }
            try
            {
                XmlNode resource = serverXmlDoc.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string resName = resource["Name"].InnerText;
                Version resVers = new Version(resource["Version"].InnerText);
                Resource res = new Resource(resName, resVers);
                res.GARRIRAImage = "";
                res.RedirectURL = resource["RedirectURL"].InnerText;
                res.CSS = resource["CSS"].InnerText;
                res.IsHomepage = true;
                serverResources.Add(res);
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-67");
                if (DebugLog.isDebug) DebugLog.debugMessage("addHomepage: exception: " + e.Message, DebugLog.IndentType.None);
            }
        }
        /// <summary>
        /// Works like addHomepage for the Escalation element, with status codes -68 and -69. On the
        /// server side RedirectURL and CSS are optional and stay null when absent; the local side
        /// still requires both.
        /// </summary>
        private void addEscalation()
        {
            try
            {
                XmlNode resource = localXmlDoc.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string resName = resource["Name"].InnerText;
                Version resVers = new Version(resource["Version"].InnerText);
                Resource res = new Resource(resName, resVers);
                res.GARRIRAImage = "";
                res.RedirectURL = resource["RedirectURL"].InnerText;
                res.CSS = resource["CSS"].InnerText;
                res.IsEscalationPage = true;
                localResources.Add(res);
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-68");
                if (DebugLog.isDebug) DebugLog.debugMessage("addEscalation: exception: " + e.Message, DebugLog.IndentType.None);
            }
            try
            {
                XmlNode resource = serverXmlDoc.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string resName = resource["Name"].InnerText;
                Version resVers = new Version(resource["Version"].InnerText);
                Resource res = new Resource(resName, resVers);
                res.GARRIRAImage = "";
                if (resource["RedirectURL"] != null)
                {
                    res.RedirectURL = resource["RedirectURL"].InnerText;
                }
                if (resource["CSS"] != null)
                {
                    res.CSS = resource["CSS"].InnerText;
                }
                res.IsEscalationPage = true;
                serverResources.Add(res);
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-69");
                if (DebugLog.isDebug) DebugLog.debugMessage("addEscalation: exception: " + e.Message, DebugLog.IndentType.None);
            }
        }
    }
}
