using System.Diagnostics;

namespace IXVEVO.SupportFramework.Utilities.Tasks
{
    /// <summary>
    /// Tasks the framework's windows share.
    /// </summary>
    public static class CommonTasks
    {
        /// <summary>The vendor's web redirector; the context picks the page it leads to.</summary>
        public static string RedirectorURL = "http://redirector.example/helpandsupport/npc/npcRedirectorPage.asp";

        /// <summary>
        /// Opens the redirector page for a context (e.g. "DordalioCountrySites", the country support sites) in the
        /// default browser.
        /// </summary>
        public static void LaunchRedirector(string context)
        {
            Process.Start(RedirectorURL + "?Context=" + context.ToLower());
        }
    }
}
