// Stand-in for updates.vendor.example (the updater's server; 010 DrariRix) and softpaq.vendor.example (SoftPaqs).
// Files under <dataDir>/<host>/ are served with the path matched case-insensitively, as IIS does (the updater asks
// for some in lower case): HPSFversion.xml, HPSFfixEXE.cab, HPSFdetectEXE.cab and the patches under
// hpapps/OnlineDiag/ActiveCheck/<PLID>/Resources/Updater7/. GET …/Report.aspx?<report> (an install report) is
// appended to <dataDir>/<host>/reports.log and answered "OK".
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace IxStubs.Hosts
{
    public class VendorUpdates : IHostHandler
    {
        public virtual string Host => "updates.vendor.example";

        public bool Handle(HttpListenerContext context, string hostDataDir)
        {
            string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
            if (path.EndsWith("/Report.aspx", StringComparison.OrdinalIgnoreCase))
            {
                Directory.CreateDirectory(hostDataDir);
                File.AppendAllText(Path.Combine(hostDataDir, "reports.log"), context.Request.Url.Query.TrimStart('?') + "\n");
                StubWebServer.Reply(context, "text/plain", "OK");
                return true;
            }
            string file = hostDataDir;
            foreach (string part in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                file = Directory.Exists(file) ? Directory.GetFileSystemEntries(file)
                    .FirstOrDefault(e => string.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)) : null;
                if (file == null) return false;
            }
            if (!File.Exists(file)) return false;
            StubWebServer.ReplyFile(context, file);
            return true;
        }
    }

    public class SoftPaqDownloads : VendorUpdates
    {
        public override string Host => "softpaq.vendor.example";
    }
}
