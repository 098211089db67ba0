// Part of the SignalR 0.5 stand-in: the connections of this application and the messages waiting for
// them. A message sent on a signal (a connection id or a hub name) is queued for every connection
// listening on it, until that connection's client polls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace SignalR
{
    public class MessageBus : IConnection
    {
        public static readonly MessageBus Default = new MessageBus();
        static readonly TimeSpan Abandoned = TimeSpan.FromMinutes(2);

        class Client
        {
            public HashSet<string> Signals;
            public Queue<object> Messages = new Queue<object>();
            public DateTime LastSeen = DateTime.UtcNow;
        }

        readonly Dictionary<string, Client> clients = new Dictionary<string, Client>();

        /// <summary>A new connection listening on its own id and on the hubs named.</summary>
        public string Connect(IEnumerable<string> hubs)
        {
            string id = Guid.NewGuid().ToString();
            lock (clients)
            {
                foreach (var gone in clients.Where(c => DateTime.UtcNow - c.Value.LastSeen > Abandoned).Select(c => c.Key).ToList())
                    clients.Remove(gone);
                clients[id] = new Client { Signals = new HashSet<string>(hubs.Concat(new[] { id }), StringComparer.OrdinalIgnoreCase) };
            }
            return id;
        }

        public Task Send(string signal, object value)
        {
            lock (clients)
            {
                foreach (var client in clients.Values.Where(c => c.Signals.Contains(signal)))
                    client.Messages.Enqueue(value);
                Monitor.PulseAll(clients);
            }
            var done = new TaskCompletionSource<object>();
            done.SetResult(null);
            return done.Task;
        }

        /// <summary>The messages waiting for a connection; waits up to timeout for the first one. Nothing for an unknown connection.</summary>
        public object[] Receive(string connectionId, TimeSpan timeout)
        {
            DateTime until = DateTime.UtcNow + timeout;
            lock (clients)
            {
                Client client;
                if (connectionId == null || !clients.TryGetValue(connectionId, out client)) return null;
                while (client.Messages.Count == 0 && DateTime.UtcNow < until)
                    Monitor.Wait(clients, until - DateTime.UtcNow);
                client.LastSeen = DateTime.UtcNow;
                var messages = client.Messages.ToArray();
                client.Messages.Clear();
                return messages;
            }
        }
    }
}
