// Stand-in for SQL Server: one physical client connection. It reads TDS packets from the socket
// and, when the client turns on multiple active result sets, the session multiplexing protocol
// (SMP) around them: each SMP session gets its own TdsSession, all sharing one Engine (one
// database context and transaction per connection, as on SQL Server).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    public sealed class Mux
    {
        readonly TcpClient client;
        readonly Stream stream;
        readonly object writeLock = new object();
        static int nextSpid = 51;
        public readonly int Spid;
        public readonly Engine Engine;
        readonly TdsSession plain;
        readonly Dictionary<ushort, Channel> channels = new Dictionary<ushort, Channel>();
        volatile bool closed;

        sealed class Channel
        {
            public ushort Sid;
            public uint SendSeq;       // last sequence number sent
            public uint ClientWindow;  // highest sequence number the client accepts
            public uint ReceiveSeq;    // last sequence number received
            public TdsSession Session;
        }

        public Mux(TcpClient client)
        {
            this.client = client;
            stream = client.GetStream();
            Spid = Interlocked.Increment(ref nextSpid);
            Engine = new Engine(this);
            plain = new TdsSession(this, null);
        }

        public void Close()
        {
            closed = true;
            try { client.Close(); } catch { }
        }

        /// <summary>Reads packets until the client goes, handing each to its session.</summary>
        public void Run()
        {
            var plainThread = new Thread(plain.Run) { IsBackground = true };
            plainThread.Start();
            try
            {
                var header = new byte[16];
                while (!closed)
                {
                    if (!ReadFully(header, 0, 1)) break;
                    if (header[0] == 0x53)
                    {
                        if (!ReadFully(header, 1, 15)) break;
                        HandleSmp(header);
                    }
                    else
                    {
                        if (!ReadFully(header, 1, 7)) break;
                        int length = header[2] << 8 | header[3];
                        var packet = new byte[length];
                        Array.Copy(header, packet, 8);
                        if (!ReadFully(packet, 8, length - 8)) break;
                        plain.Enqueue(packet);
                    }
                }
            }
            catch (Exception ex) { Program.Log("connection ended: " + ex.Message); }
            finally
            {
                closed = true;
                plain.Enqueue(null);
                lock (channels) foreach (var c in channels.Values) c.Session.Enqueue(null);
                Engine.Dispose();
                try { client.Close(); } catch { }
            }
        }

        void HandleSmp(byte[] h)
        {
            byte flags = h[1];
            ushort sid = (ushort)(h[2] | h[3] << 8);
            int length = BitConverter.ToInt32(h, 4);
            uint seq = BitConverter.ToUInt32(h, 8);
            uint window = BitConverter.ToUInt32(h, 12);
            byte[] payload = new byte[length - 16];
            if (payload.Length > 0 && !ReadFully(payload, 0, payload.Length)) throw new IOException("connection closed");
            Channel ch;
            lock (channels)
            {
                if (!channels.TryGetValue(sid, out ch))
                {
                    if ((flags & 0x01) == 0) return; // data for an unknown session
                    ch = new Channel { Sid = sid, Session = new TdsSession(this, sid) };
                    Program.Log("MARS session " + sid);
                    channels[sid] = ch;
                    var t = new Thread(ch.Session.Run) { IsBackground = true };
                    t.Start();
                }
            }
            lock (writeLock)
            {
                if (window > ch.ClientWindow) ch.ClientWindow = window;
                Monitor.PulseAll(writeLock);
            }
            if ((flags & 0x04) != 0) // FIN
            {
                lock (channels) channels.Remove(sid);
                ch.Session.Enqueue(null);
                return;
            }
            if ((flags & 0x08) != 0 && payload.Length > 0) // DATA: one TDS packet
            {
                ch.ReceiveSeq = seq;
                // acknowledge at once, so that a long request never waits for window
                WriteSmp(ch, 0x02, null);
                ch.Session.Enqueue(payload);
            }
        }

        uint ReceiveWindow(Channel ch) => ch.ReceiveSeq + 64;

        void WriteSmp(Channel ch, byte flags, byte[] payload)
        {
            lock (writeLock)
            {
                if (payload != null)
                {
                    while (!closed && ch.SendSeq + 1 > ch.ClientWindow) Monitor.Wait(writeLock, 1000);
                    ch.SendSeq++;
                }
                var h = new byte[16];
                h[0] = 0x53; h[1] = flags;
                h[2] = (byte)ch.Sid; h[3] = (byte)(ch.Sid >> 8);
                BitConverter.GetBytes(16 + (payload?.Length ?? 0)).CopyTo(h, 4);
                BitConverter.GetBytes(ch.SendSeq).CopyTo(h, 8);
                BitConverter.GetBytes(ReceiveWindow(ch)).CopyTo(h, 12);
                stream.Write(h, 0, 16);
                if (payload != null) stream.Write(payload, 0, payload.Length);
                stream.Flush();
            }
        }

        /// <summary>Writes one TDS packet for a session (sid null: the plain connection).</summary>
        public void Write(ushort? sid, byte[] packet)
        {
            if (sid == null)
            {
                lock (writeLock) { stream.Write(packet, 0, packet.Length); stream.Flush(); }
                return;
            }
            Channel ch;
            lock (channels) channels.TryGetValue(sid.Value, out ch);
            if (ch == null) return;
            WriteSmp(ch, 0x08, packet);
        }

        bool ReadFully(byte[] buffer, int offset, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, offset + read, count - read);
                if (n <= 0) return false;
                read += n;
            }
            return true;
        }
    }
}
