// Stand-in for SQL Server: MultipleActiveResultSets. After a login where PRELOGIN agreed to MARS, the client's TDS
// streams arrive multiplexed in SMP packets (16-byte header: 0x53, flags, session id, length, sequence
// number, window); each SMP session is served by its own Session in the database of the login.
using System.Collections.Concurrent;

namespace SqlServerStandIn;

/// <summary>
/// Reads SMP packets from the one connection, starts a Session thread for each SYN, queues each
/// DATA payload to its Channel and answers it with an ACK at once. Unlike the SMP protocol, the
/// client's ACK packets and window are ignored, so Send never waits for the window to open before
/// writing DATA.
/// </summary>
class Mux
{
    const byte Syn = 0x01, Ack = 0x02, Fin = 0x04, Data = 0x08;
    readonly Stream net;
    readonly object writeLock = new();
    readonly Dictionary<ushort, Channel> channels = new();
    readonly Session login; // the session that received LOGIN7: each SMP session starts in its database

    public Mux(Stream net, Session login) { this.net = net; this.login = login; }

    public void Run()
    {
        var head = new byte[16];
        try
        {
            while (Fill(head, 16))
            {
                byte flags = head[1]; ushort sid = BitConverter.ToUInt16(head, 2);
                int len = BitConverter.ToInt32(head, 4); uint seq = BitConverter.ToUInt32(head, 8);
                var payload = new byte[len - 16];
                if (!Fill(payload, payload.Length)) break;
                Channel ch;
                lock (channels) channels.TryGetValue(sid, out ch);
                if ((flags & Syn) != 0)
                {
                    ch = new Channel(this, sid);
                    lock (channels) channels[sid] = ch;
                    var session = new Session(ch, login);
                    new Thread(() =>
                    {
                        try { session.Run(); }
                        catch (Exception e) { Console.Error.WriteLine(e); }
                        finally { ch.Close(); }
                    }) { IsBackground = true }.Start();
                }
                else if ((flags & Data) != 0 && ch != null)
                {
                    ch.Received = seq;
                    Send(sid, Ack, Array.Empty<byte>(), ch.SendSeq, seq + 4);
                    ch.Incoming.Add(payload);
                }
                else if ((flags & Fin) != 0 && ch != null)
                {
                    ch.Incoming.CompleteAdding();
                    lock (channels) channels.Remove(sid);
                }
            }
        }
        catch (IOException) { }
        finally
        {
            lock (channels) foreach (var c in channels.Values) c.Incoming.CompleteAdding();
        }
    }

    bool Fill(byte[] b, int n)
    {
        int got = 0;
        while (got < n) { int r = net.Read(b, got, n - got); if (r <= 0) return false; got += r; }
        return true;
    }

    public void Send(ushort sid, byte flags, byte[] payload, uint seq, uint window)
    {
        var p = new byte[16 + payload.Length];
        p[0] = 0x53; p[1] = flags;
        BitConverter.GetBytes(sid).CopyTo(p, 2); BitConverter.GetBytes(p.Length).CopyTo(p, 4);
        BitConverter.GetBytes(seq).CopyTo(p, 8); BitConverter.GetBytes(window).CopyTo(p, 12);
        payload.CopyTo(p, 16);
        lock (writeLock) { net.Write(p); net.Flush(); }
    }

    /// <summary>One SMP session as a stream of TDS packets.</summary>
    class Channel : Stream
    {
        readonly Mux mux; readonly ushort sid;
        public readonly BlockingCollection<byte[]> Incoming = new();
        public uint Received, SendSeq;
        byte[] cur = Array.Empty<byte>(); int pos;
        public Channel(Mux mux, ushort sid) { this.mux = mux; this.sid = sid; }

        public override int Read(byte[] buffer, int offset, int count)
        {
            if (pos >= cur.Length)
            {
                if (!Incoming.TryTake(out cur, Timeout.Infinite)) return 0;
                pos = 0;
            }
            int n = Math.Min(count, cur.Length - pos);
            Buffer.BlockCopy(cur, pos, buffer, offset, n); pos += n;
            return n;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            var b = new byte[count]; Buffer.BlockCopy(buffer, offset, b, 0, count);
            mux.Send(sid, Data, b, SendSeq++, Received + 4);
        }

        public override void Flush() { }
        public override bool CanRead => true;
        public override bool CanWrite => true;
        public override bool CanSeek => false;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
    }
}
