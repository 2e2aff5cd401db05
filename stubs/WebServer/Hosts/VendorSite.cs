// Stand-in for www.vendor.example (the web site that 007 NorlaFen's "Test URL" checks by default): "/" is
// <dataDir>/www.vendor.example/index.html; other paths are served as files.
using System.IO;
using System.Net;

namespace IxStubs.Hosts
{
    public class VendorSite : IHostHandler
    {
        public string Host => "www.vendor.example";

        public bool Handle(HttpListenerContext context, string hostDataDir)
        {
            string index = Path.Combine(hostDataDir, "index.html");
            if (context.Request.Url.AbsolutePath != "/" || !File.Exists(index))
                return false;
            StubWebServer.Reply(context, "text/html", File.ReadAllText(index));
            return true;
        }
    }
}
