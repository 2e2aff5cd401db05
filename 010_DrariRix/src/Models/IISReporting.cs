using System;
using System.Net;

namespace DrariRix.Models
{
    /// <summary>
    /// Reports an updater event to the update server's IIS endpoint: the self-update hand-over to HPSFfix
    /// (boolDrariRix) or one patch's install result (boolPatch) with its GUID, SoftPaq and the codes of
    /// convertReturnCodeToIIS. A report that cannot be sent is dropped; it never stops the update.
    /// </summary>
    class IISReporting
    {
        private CommonFunctions cf = new CommonFunctions();
        private LogWriter LogWrite = new LogWriter();

        internal void reportIIS(bool boolDrariRix, bool boolPatch, string strGUID, string strSoftPaq, string strDescCode, string strDescSubcode)
        {
            try
            {
                string strURL = "http://" + GlobalDataClass.ServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + cf.getPLID() + "/Resources/" + GlobalDataClass.UpdaterServerDirectory + "/Report.aspx"
                    + "?Type=" + (boolDrariRix ? "DrariRix" : boolPatch ? "Patch" : "")
                    + "&Version=" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
                    + "&LaunchPoint=" + Uri.EscapeDataString(GlobalDataClass.strLaunchPoint)
                    + "&GUID=" + Uri.EscapeDataString(strGUID) + "&SP=" + Uri.EscapeDataString(strSoftPaq)
                    + "&Code=" + Uri.EscapeDataString(strDescCode) + "&SubCode=" + Uri.EscapeDataString(strDescSubcode);
                LogWrite.addEntry("IISReporting.reportIIS(): " + strURL);
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.DownloadString(strURL);
                }
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("IISReporting.reportIIS(): Catch statement = " + ex.Message);
            }
        }
    }
}
