// Stand-in for productlookup.example (product identification service; 001 ContactOptionParameters).
// POST /ediags/solutions/ProductIdentification with {"pk":[{"ProductNumber":"<pn>"}]} answers a JSON array holding
// the row of <dataDir>/productlookup.example/products.tsv whose ProductNumber matches (case-insensitive), or [] for
// an unknown product. products.tsv: a header row of the response's key names, then one product a row, tab-separated.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;

namespace IxStubs.Hosts
{
    public class ProductLookup : IHostHandler
    {
        public string Host => "productlookup.example";

        public bool Handle(HttpListenerContext context, string hostDataDir)
        {
            if (context.Request.HttpMethod != "POST" || context.Request.Url.AbsolutePath != "/ediags/solutions/ProductIdentification")
                return false;
            string body = new StreamReader(context.Request.InputStream).ReadToEnd();
            string number = Regex.Match(body, @"""ProductNumber""\s*:\s*""(?<pn>[^""]*)""").Groups["pn"].Value;
            var rows = File.ReadAllLines(Path.Combine(hostDataDir, "products.tsv")).Where(l => l.Length > 0).Select(l => l.Split('\t')).ToList();
            string[] keys = rows[0];
            var found = rows.Skip(1).Where(r => string.Equals(r[Array.IndexOf(keys, "ProductNumber")], number, StringComparison.OrdinalIgnoreCase))
                .Select(r => "{" + string.Join(",", keys.Select((k, i) => "\"" + k + "\":\"" + Escape(r[i]) + "\"")) + "}");
            StubWebServer.Reply(context, "application/json; charset=utf-8", "[" + string.Join(",", found) + "]");
            return true;
        }

        static string Escape(string s) => s.Replace("\\", "\\\\").Replace("\"", "\\\"");
    }
}
