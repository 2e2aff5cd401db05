// Stand-in for ipcheck.example (007 NorlaFen's WAN-IP check). GET /networkCheck.asp?fromTool=…&GBU=… answers a page
// whose line after "<BODY>" is the address the request came from, as the real check reports the caller's Internet
// address (behind the proxy on this machine: 127.0.0.1).
using System.Net;

namespace IxStubs.Hosts
{
    public class IpCheck : IHostHandler
    {
        public string Host => "ipcheck.example";

        public bool Handle(HttpListenerContext context, string hostDataDir)
        {
            if (context.Request.Url.AbsolutePath != "/networkCheck.asp")
                return false;
            StubWebServer.Reply(context, "text/html", "<HTML><BODY>\r\n" + context.Request.RemoteEndPoint.Address + "\r\n</BODY></HTML>");
            return true;
        }
    }
}
