/*
 * Records the outcome of an action in an XML status file under the common application data folder.
 * SetApplicationStatus loads or creates that file and chooses the status and detail codes,
 * replacing a non-failure status with a reboot-pending code when a separate messenger status file
 * reports a matching pending request. It then writes the stored action parameters, copies the
 * Status element of an updater status file into an UpdaterStatus element, and saves.
 * SetActionParameters must be called first if parameters are to be recorded, because the value
 * sits in a static field until the next save.
 */
using System;
using System.Xml;
using System.Linq;
using System.IO;

namespace LHAdmin.AppStatus
{
    public class StatusManager
    {
        /// <summary>
        /// Ends with a separator so statusFileName can be appended directly.
        /// </summary>
        static string statusFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                         "\\MellaDor\\IXVEVO Support Framework\\Logs\\Application\\LHAdmin\\";
        static string statusFileName = "ActionStatus.xml";
        static string updaterStatusFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                              "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFupdate.xml";
        static string garriraStatusFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                              "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger\\GARRIRAMsgrStatus.xml";

        /// <summary>
        /// Shared by every call and kept until replaced.
        /// </summary>
        private static string actionParameters { get; set; }

        public static void SetActionParameters(string parameters)
        {
            actionParameters = parameters;
        }

        public static string GetActionParameters()
        {
            return actionParameters;
        }

        /// <summary>
        /// Returns the parsed status file. When the file does not exist, it first creates the
        /// folder and writes a skeleton with empty ActionParameters, StatusCode and DetailCode
        /// elements. Load and Save errors go up to the caller.
        /// </summary>
        private static XmlDocument loadStatusFile()
        {
            XmlDocument statusDoc = new XmlDocument();
            // A null resolver keeps the parser from fetching external DTDs or entities.
            statusDoc.XmlResolver = null;

            if (!File.Exists(statusFolderPath + statusFileName))
            {
                string docString = "<LHAdminActionStatus>" +
                                        "<ActionParameters></ActionParameters>" +
                                        "<StatusCode></StatusCode>" +
                                        "<DetailCode></DetailCode>" +
                                    "</LHAdminActionStatus>";

                statusDoc.LoadXml(docString);
                if (!Directory.Exists(statusFolderPath))
                {
                    Directory.CreateDirectory(statusFolderPath);
                }
                statusDoc.Save(statusFolderPath + statusFileName);
            }
            else
            {
                statusDoc.Load(statusFolderPath + statusFileName);
            }

            return statusDoc;
        }

        /// <summary>
        /// Errors from any step are logged through SharedCommon.LogExceptionDetails and not
        /// rethrown. Because the save comes last, a failure part-way leaves the file as it was,
        /// apart from a skeleton that loadStatusFile may have just created.
        /// </summary>
        public static void SetApplicationStatus(StatusCodeEnum statusCode, DetailCodeEnum detailCode)
        {
            try
            {
                XmlDocument statusDoc = loadStatusFile();
                if (statusDoc != null)
                {
                    StatusCodeEnum newStatusCode;
                    DetailCodeEnum newDetailsCode;
                    // Read on every call, even when a Failure status will ignore it.
                    int garriraPendingRequestVal = getGARRIRAPendingStatus();
                    if (statusCode == StatusCodeEnum.Failure)
                    {
                        // don't overwrite existing Failure status (with RebootPending status)... 
                        newStatusCode = StatusCodeEnum.Failure;
                        newDetailsCode = detailCode;
                    }
                    else
                    {
                        // Example: a pending value of 7 turns a passed non-Failure status into
                        // RebootPending with the softpaq detail code. Any value other than 6, 7 or
                        // 8 keeps the passed codes.
                        if (garriraPendingRequestVal == 6)
                        {
                            // UPDATER_ACTION_INSTALL_UPGRADE  = 6, let LHClient know to resume LHA.
                            newStatusCode = StatusCodeEnum.RebootPending;
                            newDetailsCode = DetailCodeEnum.RebootPending_DORDALIOInstallUpgrade;
                        }
                        else if (garriraPendingRequestVal == 7)
                        {
                            // UPDATER_ACTION_INSTALL_SOFTPAQ  = 7
                            newStatusCode = StatusCodeEnum.RebootPending;
                            newDetailsCode = DetailCodeEnum.RebootPending_HPSoftpaqInstall;
                        }
                        else if (garriraPendingRequestVal == 8)
                        {
                            // UPDATER_ACTION_TUNE_UP = 8
                            newStatusCode = StatusCodeEnum.RebootPending;
                            newDetailsCode = DetailCodeEnum.RebootPending_Tuneup;
                        }
                        else
                        {
                            // use values as passed in
                            newStatusCode = statusCode;
                            newDetailsCode = detailCode;
                        }
                    }

                    // The // XPath finds the first element with that name anywhere in the
                    // document. A file lacking one of these elements is saved without it.
                    XmlNode actionParamsNode = statusDoc.SelectSingleNode("//ActionParameters");
                    if (actionParamsNode != null)
                    {
                        // Null is turned into an empty string before being written.
                        if (string.IsNullOrEmpty(actionParameters))
                        {
                            actionParameters = string.Empty;
                        }
                        actionParamsNode.InnerText = actionParameters;
                    }

                    XmlNode statusCodeNode = statusDoc.SelectSingleNode("//StatusCode");
                    if (statusCodeNode != null)
                    {
                        // Codes are stored as their integer values.
                        statusCodeNode.InnerText = ((int)newStatusCode).ToString();
                    }

                    XmlNode detailCodeNode = statusDoc.SelectSingleNode("//DetailCode");
                    string value;
                    if (detailCodeNode != null)
                    {
                        // A detail code of zero is written as an empty element rather than "0".
                        value = (int)newDetailsCode == 0 ? "" : ((int)newDetailsCode).ToString();
                        detailCodeNode.InnerText = value;
                    }

                    // The updater section is refreshed only while the updater file exists.
                    // Otherwise an UpdaterStatus element from an earlier save stays as it was.
                    if (File.Exists(updaterStatusFilePath))
                    {
                        XmlDocument UpdaterStatusDoc = new XmlDocument();
                        UpdaterStatusDoc.XmlResolver = null;
                        UpdaterStatusDoc.Load(updaterStatusFilePath);
                        // Only the first Status element anywhere in the updater file is copied.
                        XmlNode UpdaterStatusNode = UpdaterStatusDoc.SelectSingleNode("//Status");
                        if (UpdaterStatusNode != null)
                        {
                            XmlNode statusNode = statusDoc.SelectSingleNode("//UpdaterStatus");
                            if (statusNode == null)
                            {
                                statusNode = statusDoc.CreateElement("UpdaterStatus");
                                // A new UpdaterStatus element is added as the last child of the
                                // root.
                                statusDoc.DocumentElement.AppendChild(statusNode);
                            }
                            else
                            {
                                // Old child nodes are removed before copying, but old attributes
                                // are kept. Appending an attribute whose name already exists
                                // replaces it.
                                while (statusNode.ChildNodes.Count > 0)
                                {
                                    statusNode.RemoveChild(statusNode.ChildNodes[0]);
                                }
                            }
                            // ImportNode deep-copies the updater Status element into this document
                            // so its nodes can be added here.
                            XmlNode imported = statusDoc.ImportNode(UpdaterStatusNode, true);

                            foreach (XmlAttribute attr in imported.Attributes)
                            {
                                XmlAttribute newattr = statusDoc.CreateAttribute(attr.Name);
                                newattr.Value = attr.Value;
                                statusNode.Attributes.Append(newattr);
                            }

                            // AppendChild moves each node out of imported, so the loop ends when
                            // imported is empty.
                            while (imported.ChildNodes.Count > 0)
                            {
                                statusNode.AppendChild(imported.ChildNodes[0]);
                            }
                        }
                    }

                    // Overwrites the status file with the updated document.
                    statusDoc.Save(statusFolderPath + statusFileName);
                }
            }
            catch(Exception ex)
            {
                SharedCommon.LogExceptionDetails("SetApplicationStatus", ex);
            }
        }

        /// <summary>
        /// Get Pending Request Status code from GARRIRAMessenger status file
        /// </summary>
        private static int getGARRIRAPendingStatus()
        {
            // Returns 0 when the file is missing or unreadable, when it lacks a non-empty
            // PendingRequest element, or when that text is not an integer. 0 matches none of the
            // reboot cases in SetApplicationStatus.
            int reqVal = 0;

            if (File.Exists(garriraStatusFilePath))
            {
                XmlDocument garriraMsgrStatusDoc = new XmlDocument();
                garriraMsgrStatusDoc.XmlResolver = null;
                try
                {
                    garriraMsgrStatusDoc.Load(garriraStatusFilePath);
                }
                catch (Exception ex)
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("exception when trying to load GARRIRAMsgrStatus.xml: " + ex.Message);
                    }
                    return 0;
                }
                XmlNode pReqNode = garriraMsgrStatusDoc.SelectSingleNode("//PendingRequest");
                if (pReqNode != null)
                {
                    string val = pReqNode.InnerText;
                    if (!string.IsNullOrEmpty(val))
                    {
                        try{
                            // int.Parse accepts surrounding whitespace and a sign. It throws on
                            // any other text or on values outside the int range.
                            reqVal = int.Parse(val);
                        }
                        catch(Exception ex)
                        {
                            if (DebugLog.isDebug)
                            {
                                DebugLog.debugMessage("exception when trying to get PendingRequest value from GARRIRAMsgrStatus.xml: " 
                                                    + ex.Message);
                            }
                            return 0;
                        }
                    }
                }
            }
            return reqVal;
        }


    }
}
