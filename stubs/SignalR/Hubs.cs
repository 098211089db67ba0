// Stands in for SignalR 0.5's server hub API (SignalR.Hubs; not served by any package registry):
// Hub with the dynamic Caller and Clients, whose method calls become invocations sent to the
// calling connection or to every client of the hub, and Context.ConnectionId. The transport
// (IConnection) is supplied by the host that creates the hub.
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Security.Principal;
using System.Threading.Tasks;

namespace SignalR
{
    /// <summary>Sends a value to every connection listening on a signal (a connection id or a hub name).</summary>
    public interface IConnection
    {
        Task Send(string signal, object value);
    }
}

namespace SignalR.Hubs
{
    /// <summary>A call of a client-side method, as sent to the clients.</summary>
    public class ClientHubInvocation
    {
        public string Hub { get; set; }
        public string Method { get; set; }
        public object[] Args { get; set; }
        public IDictionary<string, object> State { get; set; }
    }

    public class HubCallerContext
    {
        public HubCallerContext(string connectionId, IPrincipal user)
        {
            ConnectionId = connectionId;
            User = user;
        }
        public string ConnectionId { get; private set; }
        public IPrincipal User { get; private set; }
    }

    /// <summary>Base of the server-side hubs; the host sets Context, Caller and Clients before it invokes a hub method.</summary>
    public abstract class Hub : IDisposable
    {
        public HubCallerContext Context { get; set; }
        /// <summary>The calling client: its methods, and the state it sent (Caller.Name reads state "Name").</summary>
        public dynamic Caller { get; set; }
        /// <summary>Every client connected to this hub.</summary>
        public dynamic Clients { get; set; }

        protected virtual void Dispose(bool disposing) { }
        public void Dispose() { Dispose(true); }
    }

    /// <summary>Any method called on it is sent as an invocation on its signal.</summary>
    public class SignalProxy : DynamicObject
    {
        private readonly IConnection _connection;
        private readonly string _signal;
        private readonly string _hubName;

        public SignalProxy(IConnection connection, string signal, string hubName)
        {
            _connection = connection; _signal = signal; _hubName = hubName;
        }

        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            result = _connection.Send(_signal, new ClientHubInvocation { Hub = _hubName, Method = binder.Name, Args = args, State = GetState() });
            return true;
        }

        protected virtual IDictionary<string, object> GetState() { return null; }
    }

    /// <summary>Every client of a hub: the signal is the hub's name.</summary>
    public class ClientProxy : SignalProxy
    {
        public ClientProxy(IConnection connection, string hubName) : base(connection, hubName, hubName) { }
    }

    /// <summary>
    /// The calling connection, with the state its client sent: reading a member reads that state,
    /// setting one changes it (and goes back with every invocation).
    /// </summary>
    public class StatefulSignalProxy : SignalProxy
    {
        private readonly IDictionary<string, object> _state;

        public StatefulSignalProxy(IConnection connection, string connectionId, string hubName, IDictionary<string, object> state)
            : base(connection, connectionId, hubName)
        {
            _state = new Dictionary<string, object>(state ?? new Dictionary<string, object>(), StringComparer.OrdinalIgnoreCase);
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            _state.TryGetValue(binder.Name, out result);
            return true;
        }

        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            _state[binder.Name] = value;
            return true;
        }

        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            // Visual Basic's late binder reads a member (x = Caller.Name) through an invoke
            // binder of its own with no arguments.
            if (args.Length == 0 && binder.GetType().Name == "VBGetBinder")
            {
                _state.TryGetValue(binder.Name, out result);
                return true;
            }
            return base.TryInvokeMember(binder, args, out result);
        }

        protected override IDictionary<string, object> GetState() { return _state; }
    }
}
