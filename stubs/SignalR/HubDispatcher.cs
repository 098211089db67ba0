// Part of the SignalR 0.5 stand-in: the HTTP side of the hubs, under ~/signalr (RouteTable.Routes.MapHubs()).
// POST signalr/connect {Hubs:[names]}         -> {ConnectionId}
// POST signalr/send {ConnectionId, Hub, Method, Args:[...], State:{...}}
//                                             -> {Result, State} or {Error}; runs the hub method, whose
//                                                Caller/Clients calls are queued for the clients
// POST signalr/poll {ConnectionId}            -> [{Hub, Method, Args, State}, ...] (long polling)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Routing;
using System.Web.Script.Serialization;
using SignalR.Hubs;

namespace SignalR
{
    public class HubDispatcher : IHttpHandler, IRouteHandler
    {
        static readonly TimeSpan PollTimeout = TimeSpan.FromSeconds(20);
        readonly MessageBus bus = MessageBus.Default;

        public bool IsReusable { get { return true; } }

        public IHttpHandler GetHttpHandler(RequestContext requestContext) { return this; }

        class Request
        {
            public string ConnectionId { get; set; }
            public string[] Hubs { get; set; }
            public string Hub { get; set; }
            public string Method { get; set; }
            public object[] Args { get; set; }
            public Dictionary<string, object> State { get; set; }
        }

        /// <summary>The caller proxy, giving the state back to the host after the call.</summary>
        class CallerProxy : StatefulSignalProxy
        {
            public CallerProxy(IConnection connection, string connectionId, string hubName, IDictionary<string, object> state)
                : base(connection, connectionId, hubName, state) { }
            public IDictionary<string, object> State { get { return GetState(); } }
        }

        public void ProcessRequest(HttpContext context)
        {
            var json = new JavaScriptSerializer();
            string body = new StreamReader(context.Request.InputStream).ReadToEnd();
            var request = body.Length > 0 ? json.Deserialize<Request>(body) : new Request();
            string operation = (string)context.Request.RequestContext.RouteData.Values["operation"];
            object answer;
            switch ((operation ?? "").ToLowerInvariant())
            {
                case "connect": answer = new { ConnectionId = bus.Connect(request.Hubs ?? new string[0]) }; break;
                case "poll": answer = bus.Receive(request.ConnectionId, PollTimeout); break;
                case "send": answer = Invoke(context, request, json); break;
                default: context.Response.StatusCode = 404; return;
            }
            if (answer == null) { context.Response.StatusCode = 404; return; }
            context.Response.ContentType = "application/json";
            context.Response.Write(json.Serialize(answer));
        }

        object Invoke(HttpContext context, Request request, JavaScriptSerializer json)
        {
            Type type = FindHub(request.Hub);
            var args = request.Args ?? new object[0];
            MethodInfo method = type == null ? null : type.GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .FirstOrDefault(m => m.DeclaringType != typeof(Hub) && string.Equals(m.Name, request.Method, StringComparison.OrdinalIgnoreCase)
                    && m.GetParameters().Length >= args.Length && m.GetParameters().Skip(args.Length).All(p => p.IsOptional));
            if (method == null) return new { Error = string.Format("'{0}' has no method '{1}' taking {2} arguments.", request.Hub, request.Method, args.Length) };

            var parameters = method.GetParameters();
            var values = parameters.Select((p, i) => i < args.Length ? json.ConvertToType(args[i], p.ParameterType) : p.DefaultValue).ToArray();
            var caller = new CallerProxy(bus, request.ConnectionId, type.Name, request.State);
            using (var hub = (Hub)Activator.CreateInstance(type))
            {
                hub.Context = new HubCallerContext(request.ConnectionId, context.User);
                hub.Caller = caller;
                hub.Clients = new ClientProxy(bus, type.Name);
                try { return new { Result = method.Invoke(hub, values), State = caller.State }; }
                catch (TargetInvocationException ex) { return new { Error = ex.InnerException.Message }; }
            }
        }

        /// <summary>
        /// Hubs are matched here by class name alone, ignoring case. SignalR also lets a [HubName]
        /// attribute give a hub another name, which this stub never reads.
        /// </summary>
        static Type FindHub(string name)
        {
            return AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(a =>
            {
                try { return a.GetTypes(); } catch (ReflectionTypeLoadException ex) { return ex.Types.Where(t => t != null).ToArray(); }
            }).FirstOrDefault(t => typeof(Hub).IsAssignableFrom(t) && !t.IsAbstract && string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }
}

namespace System.Web.Routing
{
    public static class RouteExtensions
    {
        /// <summary>Serves every hub of the application under ~/signalr.</summary>
        public static RouteCollection MapHubs(this RouteCollection routes)
        {
            routes.Add("signalr.hubs", new HubRoute());
            return routes;
        }

        /// <summary>Answers requests only: links to pages are never made from it.</summary>
        class HubRoute : Route
        {
            public HubRoute() : base("signalr/{*operation}", new SignalR.HubDispatcher()) { }
            public override VirtualPathData GetVirtualPath(RequestContext requestContext, RouteValueDictionary values) { return null; }
        }
    }
}
