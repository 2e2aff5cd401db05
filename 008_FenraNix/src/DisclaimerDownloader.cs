using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace FenraNix
{
    /// <summary>
    /// Disclaimer update, in the pattern of LearnDownloader: {server}/Disc/GARRIRA_Disc.xml
    /// (&lt;GARRIRA_Disc&gt;&lt;DiscVersion/&gt;&lt;Resource&gt;&lt;Name/&gt;&lt;Version/&gt;&lt;/Resource&gt;…) against the local
    /// Resources\Disc\GARRIRA_Disc.xml; each newer disclaimer's {server}/Disc/&lt;Name&gt;.cab is unpacked into
    /// Resources\Disc, and the server xml is kept as the local one once all have been applied.
    /// </summary>
    class DisclaimerDownloader
    {
        ArrayList localResources = new ArrayList();
        ArrayList serverResources = new ArrayList();
        ArrayList updateList = new ArrayList();
        XmlDocument serverXmlDoc;
        XmlDocument localXmlDoc;
        public string ErrorText = String.Empty;

        public DisclaimerDownloader()
        {
        }

        internal bool isDisclaimerUpdateNeeded()
        {
            try
            {
                Version locVer = HelperMethods.getDisclaimerVersion();
                string server_xml_url = HelperMethods.ServerLocation + "/Disc/GARRIRA_Disc.xml";
                if (HelperMethods.ServerFileExists(server_xml_url))
                {
                    serverXmlDoc = new XmlDocument();
                    serverXmlDoc.Load(server_xml_url);
                    Version serVer = new Version(serverXmlDoc.DocumentElement.SelectSingleNode("/GARRIRA_Disc/DiscVersion").InnerText);
                    return serVer > locVer;
                }
                return false;
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-50");
                if (DebugLog.isDebug) DebugLog.debugMessage("isDisclaimerUpdateNeeded: exception: " + e.Message, DebugLog.IndentType.None);
                return false;
            }
        }

        internal void loadDisclaimerXml()
        {
            localXmlDoc = new XmlDocument();
            try
            {
                localXmlDoc.Load(HelperMethods.MainAppPath + "Resources\\Disc\\GARRIRA_Disc.xml");
            }
            catch
            {
            }
        }

        private static void buildList(XmlDocument doc, ArrayList list)
        {
            foreach (XmlNode resource in doc.SelectNodes("/GARRIRA_Disc/Resource"))
                list.Add(new Resource(resource["Name"].InnerText, new Version(resource["Version"].InnerText)));
        }

        internal void buildUpdateList()
        {
            try
            {
                buildList(localXmlDoc, localResources);
                buildList(serverXmlDoc, serverResources);
                foreach (Resource server in serverResources)
                {
                    Resource local = null;
                    foreach (Resource r in localResources)
                        if (r.Name.Equals(server.Name)) local = r;
                    if (local == null || server.Version > local.Version)
                        updateList.Add(server);
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-51");
                if (DebugLog.isDebug) DebugLog.debugMessage("buildUpdateList: exception: " + e.Message, DebugLog.IndentType.None);
            }
        }

        internal bool downloadDisclaimers()
        {
            try
            {
                string discDir = HelperMethods.MainAppPath + "Resources\\Disc";
                Directory.CreateDirectory(discDir);
                bool allSuccessful = true;
                foreach (Resource res in updateList)
                {
                    string strLocalFile = discDir + "\\" + res.Name + ".cab";
                    if (!(HelperMethods.DownloadFileFromServer(HelperMethods.ServerLocation + "/Disc/" + res.Name + ".cab", strLocalFile)
                          && HelperMethods.UnzipFile(strLocalFile, discDir)))
                        allSuccessful = false;
                }
                if (allSuccessful)
                    serverXmlDoc.Save(discDir + "\\GARRIRA_Disc.xml");
                return allSuccessful;
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-52");
                if (DebugLog.isDebug) DebugLog.debugMessage("downloadDisclaimers: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return false;
        }
    }
}
