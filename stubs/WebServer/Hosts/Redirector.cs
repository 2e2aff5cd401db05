// Stand-in for redirector.example (the help-and-support redirector page; 015 LHAdmin /i).
// GET /helpandsupport/npc/npcRedirectorPage.asp?Context=<ctx> answers the page whose script sets
// "var redirectUrl = '<url>';" with the URL held in <dataDir>/redirector.example/<ctx>.txt; an unknown context gets a
// page without it. Other paths are served as files from <dataDir>/redirector.example/ (the downloads).
using System.IO;
using System.Net;

namespace IxStubs.Hosts
{
    public class Redirector : IHostHandler
    {
        public string Host => "redirector.example";

        public bool Handle(HttpListenerContext context, string hostDataDir)
        {
            if (context.Request.Url.AbsolutePath != "/helpandsupport/npc/npcRedirectorPage.asp")
                return false;
            string target = Path.Combine(hostDataDir, Path.GetFileName(context.Request.QueryString["Context"] ?? "") + ".txt");
            string script = File.Exists(target) ? "<script type=\"text/javascript\">var redirectUrl = '" + File.ReadAllText(target).Trim() + "';</script>" : "";
            StubWebServer.Reply(context, "text/html", "<html><head>" + script + "</head><body>Redirecting...</body></html>");
            return true;
        }
    }
}
