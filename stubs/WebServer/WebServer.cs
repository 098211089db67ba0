// Stands in for IIS (Debian's xsp4 does not start under Mono 6.8): a small web server that serves an
// ASP.NET application folder on 127.0.0.1. An HttpListener takes each request and hands it, with its
// body, into the application's AppDomain (made by ApplicationHost.CreateApplicationHost), where
// HttpRuntime processes it through ListenerWorkerRequest. As IIS does, the application starts afresh
// (a new AppDomain) once its web.config has changed; the old one is unloaded when its last request ends.
// Usage: WebServer.exe WEBROOT [PORT]; the port defaults to the Port setting.
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace SelraVik.Stubs.WebServer
{
    public static class Program
    {
        static string root;
        static Application current;

        public static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: WebServer.exe WEBROOT [PORT]"); return 2; }
            // With a closing separator, as under IIS: the application's BaseDirectory is this path.
            root = Path.GetFullPath(args[0]).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            int port = int.Parse(args.Length > 1 ? args[1] : ConfigurationManager.AppSettings["Port"] ?? "8080");
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Serving {0} on http://127.0.0.1:{1}/", root, port);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        static void Serve(HttpListenerContext context)
        {
            try
            {
                var request = RequestData.From(context.Request);
                var response = new ResponseSink(context.Response);
                Application application = Enter();
                try { application.Host.Process(request, response); }
                finally { Leave(application); }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                try { context.Response.StatusCode = 500; } catch (InvalidOperationException) { }
            }
            try { context.Response.Close(); } catch (Exception) { }
        }

        /// <summary>The running application, started afresh where there is none or its web.config has changed since.</summary>
        static Application Enter()
        {
            DateTime config = File.GetLastWriteTimeUtc(Path.Combine(root, "web.config"));
            lock (typeof(Program))
            {
                if (current == null || current.Config != config)
                {
                    Application old = current;
                    current = new Application
                    {
                        Config = config,
                        Host = (AppHost)ApplicationHost.CreateApplicationHost(typeof(AppHost), "/", root)
                    };
                    if (old != null) { old.Retired = true; if (old.Requests == 0) old.Unload(); }
                }
                current.Requests++;
                return current;
            }
        }

        static void Leave(Application application)
        {
            lock (typeof(Program))
                if (--application.Requests == 0 && application.Retired) application.Unload();
        }

        class Application
        {
            public DateTime Config;
            public AppHost Host;
            public int Requests;
            public bool Retired;

            public void Unload()
            {
                try { AppDomain.Unload(Host.Domain); } catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
            }
        }
    }

    /// <summary>Lives in the application's AppDomain.</summary>
    public class AppHost : MarshalByRefObject
    {
        public override object InitializeLifetimeService() { return null; }

        public AppDomain Domain { get { return AppDomain.CurrentDomain; } }

        public void Process(RequestData request, ResponseSink response)
        {
            var done = new ManualResetEvent(false);
            HttpRuntime.ProcessRequest(new ListenerWorkerRequest(request, response, done));
            done.WaitOne();
        }
    }

    /// <summary>What the listener received, handed into the application's AppDomain.</summary>
    [Serializable]
    public class RequestData
    {
        public string Method, RawUrl, Path, Query, Host, Version, RemoteAddress, LocalAddress;
        public int RemotePort, LocalPort;
        public string[][] Headers;
        public byte[] Body;

        public static RequestData From(HttpListenerRequest request)
        {
            var body = new MemoryStream();
            request.InputStream.CopyTo(body);
            return new RequestData
            {
                Method = request.HttpMethod, RawUrl = request.RawUrl, Host = request.Url.Host,
                Path = Uri.UnescapeDataString(request.Url.AbsolutePath),
                Query = request.Url.Query.Length > 0 ? request.Url.Query.Substring(1) : "",
                Version = "HTTP/" + request.ProtocolVersion,
                RemoteAddress = request.RemoteEndPoint.Address.ToString(), RemotePort = request.RemoteEndPoint.Port,
                LocalAddress = request.LocalEndPoint.Address.ToString(), LocalPort = request.LocalEndPoint.Port,
                Headers = request.Headers.AllKeys.Select(name => new[] { name, request.Headers[name] }).ToArray(),
                Body = body.ToArray()
            };
        }
    }

    /// <summary>The listener's response, written from the application's AppDomain.</summary>
    public class ResponseSink : MarshalByRefObject
    {
        readonly HttpListenerResponse response;

        public ResponseSink(HttpListenerResponse response) { this.response = response; }

        public override object InitializeLifetimeService() { return null; }

        public void Status(int code, string description)
        {
            response.StatusCode = code;
            response.StatusDescription = description;
        }

        public void Header(string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "content-length": response.ContentLength64 = long.Parse(value); break;
                case "content-type": response.ContentType = value; break;
                case "location": response.RedirectLocation = value; break;
                case "transfer-encoding": case "connection": case "server": case "date": break;
                case "keep-alive": response.KeepAlive = true; break;
                default: response.AppendHeader(name, value); break;
            }
        }

        public void Write(byte[] data, int length) { response.OutputStream.Write(data, 0, length); }

        public void Flush() { response.OutputStream.Flush(); }
    }
}
