// Stand-in for the web servers that the code names (the *.example hosts). One HttpListener on this machine, reached
// through http_proxy (Mono's WebRequest.DefaultWebProxy honours it), so no URL in the code changes.
// Start:  mono stubs/WebServer/bin/Debug/net48/WebServer.exe [port=8080] [dataDir=stubs/web] &
//         export http_proxy=http://127.0.0.1:8080
// A request for http://<host>/<path> goes to the IHostHandler whose Host is <host> (one file per host in Hosts/;
// it computes its answer from the data files in <dataDir>/<host>/); a host without a handler, or a handler that
// returns false, gets the file <dataDir>/<host>/<path> (GET/HEAD), else 404. Tests: StubWebServer.Start(port, dir).
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;

namespace IxStubs
{
    /// <summary>One host's part of the protocol. Return false to let the request be served as a file.</summary>
    public interface IHostHandler
    {
        string Host { get; }
        bool Handle(HttpListenerContext context, string hostDataDir);
    }

    public static class StubWebServer
    {
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8080;
            string dir = args.Length > 1 ? args[1] : Path.Combine("stubs", "web");
            Start(port, dir);
            Console.WriteLine("WebServer: listening on port {0}, data {1}", port, Path.GetFullPath(dir));
            Thread.Sleep(Timeout.Infinite);
        }

        public static HttpListener Start(int port, string dataDir)
        {
            var handlers = typeof(StubWebServer).Assembly.GetTypes()
                .Where(t => typeof(IHostHandler).IsAssignableFrom(t) && !t.IsInterface && !t.IsAbstract)
                .Select(t => (IHostHandler)Activator.CreateInstance(t))
                .ToDictionary(h => h.Host, StringComparer.OrdinalIgnoreCase);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://*:" + port + "/");
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch { return; }
                    ThreadPool.QueueUserWorkItem(_ => Serve(context, handlers, dataDir));
                }
            }) { IsBackground = true }.Start();
            return listener;
        }

        static void Serve(HttpListenerContext context, System.Collections.Generic.Dictionary<string, IHostHandler> handlers, string dataDir)
        {
            var url = context.Request.Url;
            string hostDir = Path.Combine(dataDir, url.Host);
            try
            {
                if (!(handlers.TryGetValue(url.Host, out var handler) && handler.Handle(context, hostDir)))
                    ServeFile(context, hostDir);
            }
            catch (Exception e)
            {
                Console.WriteLine("WebServer: " + e);
                context.Response.StatusCode = 500;
            }
            Console.WriteLine("WebServer: {0} {1} -> {2}", context.Request.HttpMethod, url, context.Response.StatusCode);
            try { context.Response.Close(); } catch { }
        }

        static void ServeFile(HttpListenerContext context, string hostDir)
        {
            string file = Path.Combine(hostDir, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/'));
            if (context.Request.HttpMethod != "GET" && context.Request.HttpMethod != "HEAD" || !File.Exists(file)
                || !Path.GetFullPath(file).StartsWith(Path.GetFullPath(hostDir)))
            {
                context.Response.StatusCode = 404;
                return;
            }
            ReplyFile(context, file);
        }

        /// <summary>Writes a file as the answer, its body only for GET (for handlers).</summary>
        public static void ReplyFile(HttpListenerContext context, string file)
        {
            byte[] body = File.ReadAllBytes(file);
            context.Response.ContentType = "application/octet-stream";
            context.Response.ContentLength64 = body.Length;
            if (context.Request.HttpMethod == "GET") context.Response.OutputStream.Write(body, 0, body.Length);
        }

        /// <summary>Writes a text answer (for handlers).</summary>
        public static void Reply(HttpListenerContext context, string contentType, string text)
        {
            byte[] body = System.Text.Encoding.UTF8.GetBytes(text);
            context.Response.ContentType = contentType;
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
        }
    }
}
