/*
 * Keeps a local resource folder in step with a server. isResourceUpdateNeeded fetches the server's
 * GARRIRA_Resources.xml, compares its ResourceVersion with the installed one, and keeps the parsed
 * document and version in fields that later calls read, so it must run first. downloadResources
 * walks the server's Resource entries, downloads and extracts each cab that is missing or newer
 * locally, and records each success in the local XML file. AutoUpdate runs it for the FenraNix
 * entry alone and then starts the new executable. downloadConfig and downloadTranslations fetch
 * and extract the config cab and per-language cabs. Each method catches its own failures, keeps
 * the message in ErrorText and returns false.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;
using System.Diagnostics;
using System.Management;

namespace FenraNix
{
    internal class ResourceDownloader
    {
        /// <summary>
        /// Server ResourceVersion parsed by isResourceUpdateNeeded; downloadConfig records it as
        /// the installed version, so that call must have succeeded first.
        /// </summary>
        private Version serVer;
        private ArrayList localResources;
        private ArrayList serverResources;
        private ArrayList updateList;
        private ArrayList verifyList;
        /// <summary>
        /// Set only by isResourceUpdateNeeded when the server file exists; downloadResources and
        /// downloadConfig dereference it, so calling them earlier throws inside their try and they
        /// return false.
        /// </summary>
        private XmlDocument serverXmlDoc;
        /// <summary>
        /// In-memory local resource list; its entries are matched to server entries by the text of
        /// their Name child.
        /// </summary>
        private XmlDocument localXmlDoc;
        private String localXmlFile;
        /// <summary>
        /// Set by downloadResources in FenraNix-only mode as soon as a newer or missing entry is
        /// found, whether or not its download then succeeds.
        /// </summary>
        public bool AutoUpdateNeeded = false;
        public String HPResourceExePath;
        public String NewHPResourceExePath;
        /// <summary>
        /// Message of the most recent exception caught by an outer handler; nothing resets it.
        /// </summary>
        public string ErrorText = string.Empty;
        /// <summary>
        /// Loads the local resource XML when present; a missing or unparsable file leaves an empty
        /// document that gets a fresh root below, kept only in memory until downloadResources saves
        /// it.
        /// </summary>
        public ResourceDownloader()
        {
            HPResourceExePath = HelperMethods.MainAppPath + "Resources\\FenraNix.exe";
            localXmlFile = HelperMethods.MainAppPath + @"Resources\GARRIRA_Resources.xml";

            String localPath = HelperMethods.MainAppPath + @"Resources\GARRIRA_Resources.xml";

            localResources = new ArrayList();
            serverResources = new ArrayList();
            updateList = new ArrayList();
            verifyList = new ArrayList();

            localXmlDoc = new XmlDocument();
            if (File.Exists(localPath))
            {
                try
                {
                    localXmlDoc.Load(localPath);
                }
                catch (Exception e)
                {
                    ErrorText = e.Message;
                    if (DebugLog.isDebug)
                        DebugLog.debugMessage("Exception loading localXmlDoc: " + e.Message);
                }
            }
            // DocumentElement is null both when the file is absent and when Load threw, so both
            // cases build the same default root carrying the currently installed version.
            if (localXmlDoc.DocumentElement == null)
            {
                XmlNode root = HelperMethods.AddOrUpdateXmlNode(ref localXmlDoc, "GARRIRA_Resources", null, localXmlDoc);
                HelperMethods.AddOrUpdateXmlNode(ref localXmlDoc, "ResourceVersion", HelperMethods.getResourceVersion().ToString(), root);
            }

        }

        internal bool isResourceUpdateNeeded()
        {
            try
            {
                Version myVersion = HelperMethods.getResourceVersion();

                String xmlFile = "GARRIRA_Resources.xml";
                String serverXmlUrl = HelperMethods.ServerLocation + "/" + xmlFile;
                if (HelperMethods.ServerFileExists(serverXmlUrl))
                {
                    serverXmlDoc = new XmlDocument();


                    // A server document without a ResourceVersion element makes verNode null and
                    // the next line throw, which sets status -20 and returns false.
                    serverXmlDoc.Load(serverXmlUrl);

                    XmlNode verNode = serverXmlDoc.DocumentElement.SelectSingleNode("ResourceVersion");
                    serVer = new Version(verNode.InnerText);

                    return (serVer > myVersion);
                }
                else
                {
                    if (DebugLog.isDebug)
                        DebugLog.debugMessage("isResourceUpdateNeeded: server file doesnt exist: " + serverXmlUrl);
                }

            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-20");
                if (DebugLog.isDebug)
                    DebugLog.debugMessage("isResourceUpdateNeeded: exception: " + e.Message);
            }
            // Reached when the server file is absent or any step threw, so false means "no update"
            // or "could not tell".
            return false;
        }

        internal bool AutoUpdate()
        {
            if (DebugLog.isDebug)
                DebugLog.debugMessage("AutoUpdate: Begin", DebugLog.IndentType.Indent);

            bool isAUSuccessful = false;
            // True only when the FenraNix entry was missing or newer locally and its cab
            // extracted; an already current entry also returns false, so nothing is launched.
            if (downloadResources(true))   // Only FenraNix here
            {
                NewHPResourceExePath = HelperMethods.MainAppPath + "Resources\\FenraNix\\FenraNix.exe";

                // Launch the new exe
                try
                {
                    Version downloadedVersion = new Version(HelperMethods.GetFileVersion(NewHPResourceExePath));
                    // An extracted build below this version is left in place but not started, and
                    // the method returns false; unparsable version text throws into the catch
                    // below.
                    if (downloadedVersion >= new Version("7.3.0.0"))
                    {
                        if (DebugLog.isDebug)
                            DebugLog.debugMessage("AutoUpdate: launching newly downloaded exe");

                        // Success depends only on RunProcess reporting true; the argument tells
                        // the new process not to run this auto-update again.
                        if (HelperMethods.RunProcess(NewHPResourceExePath, true, "/IgnoreAutoUpdate", 0))
                            isAUSuccessful = true;
                    }
                }
                catch (Exception e)
                {
                    ErrorText = e.Message;
                    Program.updateStatusCode("-21");
                    if (DebugLog.isDebug)
                        DebugLog.debugMessage("AutoUpdate: exception running downloaded exe: " + e.Message);
                }
            }

            if (DebugLog.isDebug)
                DebugLog.debugMessage("AutoUpdate: Exiting with isAutoUpdateSuccessful=" + isAUSuccessful, DebugLog.IndentType.Outdent);

            return isAUSuccessful;
        }

        internal bool downloadResources(bool fenraNixOnly = false)
        {
            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadResources: Begin; fenraNixOnly=" + fenraNixOnly, DebugLog.IndentType.Indent);

            bool allResourcesSuccessful = false;
            int resourcesToDownloadNumber=0;
            int resourcesDownloadedNumber = 0;

            try
            {
                if (DebugLog.isDebug)
                    DebugLog.debugMessage("downloadResources: looping through server resources");

                // Every Resource child of the server root is checked; a missing Name or Version
                // child throws into the outer catch and ends the whole loop.
                foreach (XmlNode serverResource in serverXmlDoc.DocumentElement.SelectNodes("Resource"))
                {
                    bool isNewResource = false;
                    String name = serverResource["Name"].InnerText;

                    // Case-insensitive prefix test, so any name such as "FENRANIX_Tools" also
                    // counts as the FenraNix entry.
                    bool isFenraNixRES = name.ToLower().StartsWith("fenranix");
                    if (fenraNixOnly)
                    {
                        // Process only FenraNix.exe
                        if (!isFenraNixRES)
                            continue;
                    }
                    else
                    {
                        // Skip FenraNix.exe
                        if (isFenraNixRES)
                            continue;
                    }


                    Version serverResourceVersion = new Version(serverResource["Version"].InnerText);
                    // Only the first local entry with the same Name text is used; no match means
                    // the resource has never been installed.
                    XmlNode localResource = localXmlDoc.DocumentElement.SelectSingleNode("Resource[Name='" + name + "']");
                    if (localResource == null)
                    {
                        isNewResource = true;
                    }
                    else
                    {
                        if (serverResourceVersion > new Version(localResource.SelectSingleNode("Version").InnerText))
                        {
                            if (DebugLog.isDebug)
                                DebugLog.debugMessage("downloadResources: " + name + " has higher version on server");

                            isNewResource = true;
                            // The stale entry is dropped before downloading, so after a failure
                            // the in-memory document has no entry for it, and the file changes
                            // only when a later success saves.
                            localXmlDoc.DocumentElement.RemoveChild(localResource);
                        }
                    }

                    if (isNewResource)
                    {
                        resourcesToDownloadNumber++;

                        if (fenraNixOnly)
                            AutoUpdateNeeded = true;

                        if (DebugLog.isDebug)
                            DebugLog.debugMessage("downloadResources: " + name + " need to be downloaded");

                        // download cab file
                        String downloadedFilename = HelperMethods.MainAppPath + "Resources\\" + name + ".cab";
                        // The cab lands in Resources\<name>.cab; a failed download leaves the
                        // downloaded count below the needed count.
                        if (HelperMethods.DownloadFileFromServer(HelperMethods.ServerLocation + "/" + name + ".cab", downloadedFilename))
                        {
                            // Extract the cab
                            try
                            {
                                // Check if need to kill any processes before overwriting them in an update
                                XmlAttribute xa = serverResource.Attributes["DepKill"];
                                // DepKill holds comma-separated image names; "a.exe,b.exe" runs
                                // taskkill /F /IM twice, with quotes stripped from each name,
                                // before extraction.
                                if (xa != null)
                                {
                                    if (DebugLog.isDebug)
                                        DebugLog.debugMessage("downloadResources: Killing processes: " + xa.Value);

                                    String[] resourcesToKill = xa.Value.Split(',');

                                    for (int i = 0; i < resourcesToKill.Length; i++)
                                    {
                                        HelperMethods.RunProcess("taskkill.exe", true, "/F /IM \"" + resourcesToKill[i].Replace("\"", "") + "\"", 0);
                                    }
                                }

                                if (HelperMethods.UnzipFile(downloadedFilename, HelperMethods.MainAppPath + "Resources"))
                                {
                                    // Save local xml after successful download of each resource
                                    if (DebugLog.isDebug)
                                        DebugLog.debugMessage("downloadResources: saving local xml file");

                                    // The whole server entry is copied, so the next run compares
                                    // against the server's version; saving after each resource
                                    // keeps earlier successes if a later one fails.
                                    localResource = localXmlDoc.ImportNode(serverResource, true);
                                    localXmlDoc.DocumentElement.AppendChild(localResource);
                                    localXmlDoc.Save(localXmlFile);
                                    resourcesDownloadedNumber++;
                                }
                            }
                            catch (Exception e)
                            {
                                // Per-resource failures are only logged: the count stays short and
                                // the loop moves on to the next resource.
                                if (DebugLog.isDebug)
                                    DebugLog.debugMessage("downloadResources: exception downloading " + name + ": " + e.Message);
                            }
                        }
                    }

                    // In FenraNix-only mode this stops after the first matching entry whether or
                    // not it needed a download; in the other mode such entries were already
                    // skipped by continue.
                    if (isFenraNixRES)   // Done with FenraNix.exe
                        break;
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-22");
                if (DebugLog.isDebug)
                    DebugLog.debugMessage("downloadResources: exception: " + e.Message);
            }

            // Check how many resources in the list were actually downloaded
            allResourcesSuccessful = (resourcesToDownloadNumber > 0) ? (resourcesToDownloadNumber == resourcesDownloadedNumber) : false;

            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadResources: Exiting with allResourcesSuccessful=" + allResourcesSuccessful, DebugLog.IndentType.Outdent);

            return allResourcesSuccessful;
        }

        /// <summary>
        /// Downloads and extracts the config cab, then marks the server version as installed; it
        /// needs serVer and serverXmlDoc from isResourceUpdateNeeded.
        /// </summary>
        internal bool downloadConfig()
        {
            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadConfig: Begin", DebugLog.IndentType.Indent);

            bool isConfigSuccess = false;
            try
            {
                String downloadedFilename = HelperMethods.MainAppPath + "Resources\\GARRIRA_Config.cab";
                if (HelperMethods.DownloadFileFromServer(HelperMethods.ServerLocation + "/GARRIRA_Config.cab", downloadedFilename))
                {
                    if (HelperMethods.UnzipFile(downloadedFilename, HelperMethods.MainAppPath + "Resources"))
                    {
                        if (DebugLog.isDebug)
                            DebugLog.debugMessage("downloadResources: updating registry with resource version " + serVer);

                        // The new version and the reload flag are written only after extraction
                        // succeeds, so a failed config leaves the old version and the next check
                        // still reports an update.
                        HelperMethods.setResourceVersion(serVer.ToString());
                        HelperMethods.setReload();
                        isConfigSuccess = true;
                        // Replaces the local resource file with the whole server document, so
                        // every local entry now carries the server's version.
                        serverXmlDoc.Save(localXmlFile);
                    }
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-23");
                if (DebugLog.isDebug)
                    DebugLog.debugMessage("downloadConfig: exception: " + e.Message);
            }

            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadConfig: Exiting with isConfigSuccess=" + isConfigSuccess, DebugLog.IndentType.Outdent);

            return isConfigSuccess;
        }

        internal bool downloadTranslations()
        {
            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadTranslations: Begin", DebugLog.IndentType.Indent);

            // Starts true, and only an extraction failure or an exception for a language clears
            // it, so an empty language list returns true.
            bool allDownloaded = true;
            try
            {
                ArrayList supportedLangs = HelperMethods.getSupportedLanguages();
                for (int i = 0; i < supportedLangs.Count; i++)
                {
                    try
                    {
                        String currentLang = supportedLangs[i].ToString();
                        // Example: language "de" downloads
                        // ServerLocation/Translations/de/localize_de.cab to
                        // Resources\Translations\de\ and extracts it into that same folder.
                        String downloadedFilename = HelperMethods.MainAppPath + "Resources\\Translations\\" + currentLang + "\\localize_" + currentLang + ".cab";
                        if (HelperMethods.DownloadFileFromServer(HelperMethods.ServerLocation + "/Translations/" + supportedLangs[i] + "/localize_" + supportedLangs[i] + ".cab", downloadedFilename))
                        {
                            if (!HelperMethods.UnzipFile(downloadedFilename, HelperMethods.MainAppPath + "Resources\\Translations\\" + currentLang))
                                allDownloaded = false;
                        }
                    }
                    catch (Exception)
                    {
                        // The inner catch keeps one language's failure from stopping the remaining
                        // languages.
                        allDownloaded = false;
                    }
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-24");
                if (DebugLog.isDebug)
                    DebugLog.debugMessage("downloadTranslations: exception: " + e.Message);
            }

            if (DebugLog.isDebug)
                DebugLog.debugMessage("downloadTranslations: Exiting with allDownloaded=" + allDownloaded, DebugLog.IndentType.Outdent);

            return allDownloaded;
        }
    }
}
