/*
 * Checks whether the warranty package on the update server is newer than the installed one and, if
 * so, downloads and extracts it. isWarrantyUpdateNeeded must run first because it sets serVer.
 * downloadWarranty stores serVer as the new local version only after the cab is downloaded and
 * extracted.
 */
using System;
using System.Xml;

namespace FenraNix
{
    class WarrantyDownloader
    {
        Version serVer;
        public string ErrorText = String.Empty;

        public WarrantyDownloader()
        {
        }
        
        /// <summary>
        /// Returns true only when GARRIRA_Warranty.xml exists at the server root and its
        /// WarrantyVersion is greater than the recorded one, compared component by component. Any
        /// exception, including a missing version node, gives false with status -40.
        /// </summary>
        internal bool isWarrantyUpdateNeeded()
        {
            try
            {
                Version locVer = HelperMethods.getWarrantyVersion();

                string serverXmlFile = "GARRIRA_Warranty.xml";
                string server_xml_url = HelperMethods.ServerLocation + "/" + serverXmlFile;

                if (HelperMethods.ServerFileExists(server_xml_url))
                {
                    XmlDocument serverXmlDoc = new XmlDocument();
                    serverXmlDoc.Load(server_xml_url);
                    XmlNode ver = serverXmlDoc.DocumentElement.SelectSingleNode("/Warranty/GARRIRA_Warranty/WarrantyVersion");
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
                Program.updateStatusCode("-40");
                if (DebugLog.isDebug) DebugLog.debugMessage("isWarrantyUpdateNeeded: exception: " + e.Message, DebugLog.IndentType.None);
                return false;
            }
        }

        /// <summary>
        /// Downloads the single warranty cab into the application's Warranty folder and extracts it
        /// there. On any failure the recorded version stays unchanged, and an exception records
        /// status -41.
        /// </summary>
        internal bool downloadWarranty()
        {
            try
            {
                string strLocalFile = HelperMethods.MainAppPath + "Warranty\\HPWSD.cab";
                string strDownUrl = HelperMethods.ServerLocation + "/HPWSD.cab";
                if (HelperMethods.DownloadFileFromServer(strDownUrl, strLocalFile))
                {
                    if (HelperMethods.UnzipFile(strLocalFile, HelperMethods.MainAppPath + "Warranty"))
                    {
                        HelperMethods.setWarrantyVersion(serVer.ToString());
                        return true;
                    }
                }
            }
            catch (Exception e)
            {
                ErrorText = e.Message;
                Program.updateStatusCode("-41");
                if (DebugLog.isDebug) DebugLog.debugMessage("downloadWarranty: exception: " + e.Message, DebugLog.IndentType.None);
            }
            return false;
        }
    }
}
