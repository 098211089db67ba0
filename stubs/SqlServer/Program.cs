// Stand-in for SQL Server: listens for TDS clients on 127.0.0.1 and serves each in its own session.
// Usage: SqlServerStandIn PORT "Host=127.0.0.1;Port=15432;Username=postgres"
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Program
{
    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 14330;
        Session.PgBase = args.Length > 1 ? args[1] : "Host=127.0.0.1;Port=15432;Username=postgres";
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{port}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            new Thread(() =>
            {
                using (client)
                {
                    try { new Session(client.GetStream()).Run(); }
                    catch (Exception e) { Console.Error.WriteLine(e); }
                }
            }) { IsBackground = true }.Start();
        }
    }
}
