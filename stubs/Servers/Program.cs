// Stand-ins for the two outside servers the module calls, which can't be had here: the licence server
// (LicenseServer.cs) and the language-pack server (LanguagePackServer.cs), on one listener on 127.0.0.1.
// example/start.sh starts it on port 8099 (web.config's appSettings DMX_LicenseServer and
// DMX_LanguagePackServer point there); the tests start it in-process on a port of their own.
// Usage: mono Servers.exe <port> <pack folder>
using System;
using System.Net;
using System.Text;
using System.Threading;

namespace Servers {
    public static class Program {
        public static void Main(string[] args) {
            Start(int.Parse(args[0]), args[1]);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Answers on http://127.0.0.1:port/ until the listener is closed; packs holds the pack folders.</summary>
        public static HttpListener Start(int port, string packs) {
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            var packServer = new LanguagePackServer(packs);
            new Thread(() => {
                while (listener.IsListening) {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => Serve(context, packServer));
                }
            }) { IsBackground = true }.Start();
            return listener;
        }

        static void Serve(HttpListenerContext context, LanguagePackServer packServer) {
            var request = context.Request;
            var path = request.Url.AbsolutePath;
            Console.Error.WriteLine("{0:u} {1} {2}", DateTime.Now, request.HttpMethod, request.RawUrl);
            byte[] body = null;
            var contentType = "text/plain";
            if (request.HttpMethod == "GET" && path.EndsWith("/activation/activate", StringComparison.OrdinalIgnoreCase)) {
                body = LicenseServer.Activate(out contentType);
            } else if (request.HttpMethod == "GET") {
                body = packServer.Pack(path, out contentType);
            } else if (request.HttpMethod == "POST" && path.EndsWith("/packs.ashx", StringComparison.OrdinalIgnoreCase)) {
                body = packServer.List(request, out contentType);
            }
            var response = context.Response;
            if (body == null) {
                response.StatusCode = 404;
                body = Encoding.ASCII.GetBytes("Not found");
                contentType = "text/plain";
            }
            response.ContentType = contentType;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.Close();
        }
    }
}
