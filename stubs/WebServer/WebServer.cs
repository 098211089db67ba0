// Stands in for IIS (Debian's xsp4 does not start under Mono 6.8): a small web server that serves an
// ASP.NET application folder on 127.0.0.1. An HttpListener runs inside the application's AppDomain
// (made by ApplicationHost.CreateApplicationHost) and hands every request to HttpRuntime through
// ListenerWorkerRequest. Usage: WebServer.exe WEBROOT [PORT]; the port defaults to the Port setting.
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace SelraVik.Stubs.WebServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: WebServer.exe WEBROOT [PORT]"); return 2; }
            string root = Path.GetFullPath(args[0]);
            int port = int.Parse(args.Length > 1 ? args[1] : ConfigurationManager.AppSettings["Port"] ?? "8080");
            // The host type is loaded again inside the application's domain, from WEBROOT/bin.
            var host = (AppHost)ApplicationHost.CreateApplicationHost(typeof(AppHost), "/", root);
            host.Start(port);
            Console.WriteLine("Serving {0} on http://127.0.0.1:{1}/", root, port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }

    public class AppHost : MarshalByRefObject
    {
        HttpListener listener;

        public override object InitializeLifetimeService() { return null; }

        public void Start(int port)
        {
            listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        void Listen()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        static void Serve(HttpListenerContext context)
        {
            try { HttpRuntime.ProcessRequest(new ListenerWorkerRequest(context)); }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                try { context.Response.StatusCode = 500; context.Response.Close(); } catch { }
            }
        }
    }
}
