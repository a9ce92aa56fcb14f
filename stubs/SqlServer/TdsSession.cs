// Stand-in for SQL Server: one client connection. Reads TDS messages (pre-login, login, SQL
// batches, RPC calls, transaction requests, bulk loads, attention) and writes the token streams
// that System.Data.SqlClient expects back.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn
{
    public sealed class SqlServerError : Exception
    {
        public int Number;
        public byte Class;
        public SqlServerError(int number, string message, byte cls = 16) : base(message) { Number = number; Class = cls; }
    }

    public sealed partial class TdsSession
    {
        readonly Mux mux;
        readonly ushort? sid;
        readonly BlockingCollection<byte[]> inbox = new BlockingCollection<byte[]>();
        int packetSize = 4096;
        readonly TdsBuffer output = new TdsBuffer();
        public Engine Engine => mux.Engine;
        public int Spid => mux.Spid;

        public TdsSession(Mux mux, ushort? sid)
        {
            this.mux = mux;
            this.sid = sid;
        }

        /// <summary>Hands a TDS packet read from the connection to this session; null ends it.</summary>
        public void Enqueue(byte[] packet)
        {
            if (packet == null) inbox.CompleteAdding();
            else if (!inbox.IsAddingCompleted) inbox.Add(packet);
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte type; byte status;
                    byte[] message = ReadMessage(out type, out status);
                    if (message == null) break;
                    try
                    {
                        lock (Engine)
                        {
                            if ((status & 0x08) != 0 || (status & 0x10) != 0) Engine.ResetConnection((status & 0x10) != 0);
                        }
                        Handle(type, message);
                    }
                    catch (IOException) { throw; }
                    catch (Exception ex)
                    {
                        Program.Log("error: " + ex);
                        output.Clear();
                        WriteError(ex as SqlServerError ?? new SqlServerError(50000, ex.Message));
                        WriteDone(0xFD, 0x02, 0, 0);
                        Send(0x04);
                    }
                }
            }
            catch (Exception ex)
            {
                Program.Log("session ended: " + ex.Message);
                if (sid == null) mux.Close();
            }
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            var ms = new MemoryStream();
            type = 0; status = 0;
            while (true)
            {
                byte[] packet;
                try { packet = inbox.Take(); }
                catch (InvalidOperationException) { return null; }
                type = packet[0]; status = packet[1];
                ms.Write(packet, 8, packet.Length - 8);
                if ((status & 0x01) != 0) break;
            }
            return ms.ToArray();
        }

        /// <summary>Sends what the output buffer holds as one message of packets.</summary>
        void Send(byte type)
        {
            byte[] payload = output.ToArray();
            output.Clear();
            if (Program.Verbose && payload.Length < 400) Program.Log("  reply: " + BitConverter.ToString(payload));
            int max = packetSize - 8;
            int offset = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, payload.Length - offset);
                bool last = offset + n >= payload.Length;
                var packet = new byte[n + 8];
                packet[0] = type;
                packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((n + 8) >> 8);
                packet[3] = (byte)((n + 8) & 0xFF);
                packet[4] = (byte)(Spid >> 8); packet[5] = (byte)Spid;
                packet[6] = id++;
                Array.Copy(payload, offset, packet, 8, n);
                mux.Write(sid, packet);
                offset += n;
            } while (offset < payload.Length);
        }

        void Handle(byte type, byte[] message)
        {
            switch (type)
            {
                case 0x12: PreLogin(message); break;
                case 0x10: Login(message); break;
                case 0x01: SqlBatch(message); break;
                case 0x03: Rpc(message); break;
                case 0x0E: TransactionRequest(message); break;
                case 0x07: BulkLoad(message); break;
                case 0x06:
                    WriteDone(0xFD, 0x20, 0, 0);
                    Send(0x04);
                    break;
                default:
                    throw new SqlServerError(50000, "Unsupported TDS message type 0x" + type.ToString("X2"));
            }
        }

        void PreLogin(byte[] message)
        {
            // Options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (as the client asks)
            byte mars = 0;
            for (int at = 0; at + 4 < message.Length && message[at] != 0xFF; at += 5)
                if (message[at] == 0x04)
                {
                    int off = message[at + 1] << 8 | message[at + 2];
                    if (off < message.Length) mars = message[off];
                }
            var options = new List<(byte, byte[])>
            {
                (0x00, new byte[] { 11, 0, 0x0B, 0xB8, 0, 0 }),
                (0x01, new byte[] { 0x02 }),
                (0x02, new byte[] { 0x00 }),
                (0x03, new byte[0]),
                (0x04, new byte[] { mars }),
            };
            int offset = options.Count * 5 + 1;
            foreach (var (token, value) in options)
            {
                output.Byte(token);
                output.Byte((byte)(offset >> 8)); output.Byte((byte)offset);
                output.Byte((byte)(value.Length >> 8)); output.Byte((byte)value.Length);
                offset += value.Length;
            }
            output.Byte(0xFF);
            foreach (var (_, value) in options) output.Bytes(value);
            Send(0x04);
        }

        void Login(byte[] m)
        {
            var r = new TdsReader(m);
            int requestedPacketSize = BitConverter.ToInt32(m, 8);
            string Field(int at)
            {
                int off = m[at] | m[at + 1] << 8;
                int len = m[at + 2] | m[at + 3] << 8;
                return Encoding.Unicode.GetString(m, off, len * 2);
            }
            string user = Field(40);
            string app = Field(48);
            string database = Field(68);
            if (string.IsNullOrEmpty(database)) database = "master";
            Program.Log("login user=" + user + " app=" + app + " database=" + database);
            try
            {
                lock (Engine) Engine.UseDatabase(database, true);
            }
            catch (SqlServerError)
            {
                WriteError(new SqlServerError(4060, "Cannot open database \"" + database + "\" requested by the login. The login failed.", 11));
                WriteError(new SqlServerError(18456, "Login failed for user '" + user + "'.", 14));
                WriteDone(0xFD, 0x02, 0, 0);
                Send(0x04);
                // as SQL Server does, the connection ends after a failed login
                throw new IOException("login failed");
            }
            if (requestedPacketSize >= 512 && requestedPacketSize <= 32767) packetSize = requestedPacketSize;

            WriteEnvChange(1, Engine.DatabaseName, "master");
            // collation
            output.Byte(0xE3); output.UShort(1 + 1 + 5 + 1); output.Byte(7); output.Byte(5); output.Bytes(SqlType.Collation); output.Byte(0);
            WriteEnvChange(2, "us_english", "");
            // LOGINACK
            var ack = new TdsBuffer();
            ack.Byte(1);
            ack.Byte(0x74); ack.Byte(0x00); ack.Byte(0x00); ack.Byte(0x04);
            ack.BVarChar("Microsoft SQL Server");
            ack.Byte(11); ack.Byte(0); ack.Byte(0x0B); ack.Byte(0xB8);
            byte[] ackBytes = ack.ToArray();
            output.Byte(0xAD); output.UShort((ushort)ackBytes.Length); output.Bytes(ackBytes);
            WriteEnvChange(4, packetSize.ToString(), "4096");
            WriteDone(0xFD, 0, 0, 0);
            Send(0x04);
        }

        void WriteEnvChange(byte type, string newValue, string oldValue)
        {
            var b = new TdsBuffer();
            b.Byte(type); b.BVarChar(newValue); b.BVarChar(oldValue);
            byte[] bytes = b.ToArray();
            output.Byte(0xE3); output.UShort((ushort)bytes.Length); output.Bytes(bytes);
        }

        public void WriteDatabaseChange(string newDb, string oldDb) => WriteEnvChange(1, newDb, oldDb);

        void WriteTransactionEnvChange(byte type, long descriptor) => WriteTransactionEnvChange(output, type, descriptor);

        static void WriteTransactionEnvChange(TdsBuffer output, byte type, long descriptor)
        {
            // 8 begin, 9 commit, 10 rollback
            var b = new TdsBuffer();
            b.Byte(type);
            if (type == 8) { b.Byte(8); b.Long(descriptor); b.Byte(0); }
            else { b.Byte(0); b.Byte(8); b.Long(descriptor); }
            byte[] bytes = b.ToArray();
            output.Byte(0xE3); output.UShort((ushort)bytes.Length); output.Bytes(bytes);
        }

        public void WriteError(SqlServerError e)
        {
            var b = new TdsBuffer();
            b.Int(e.Number); b.Byte(1); b.Byte(e.Class);
            b.UsVarChar(e.Message);
            b.BVarChar("SQLSTANDIN");
            b.BVarChar("");
            b.Int(1);
            byte[] bytes = b.ToArray();
            output.Byte(0xAA); output.UShort((ushort)bytes.Length); output.Bytes(bytes);
        }

        public void WriteDone(byte token, ushort status, ushort curCmd, long rows)
        {
            output.Byte(token); output.UShort(status); output.UShort(curCmd); output.Long(rows);
        }

        static void SkipAllHeaders(TdsReader r)
        {
            int total = r.Int();
            r.Pos += total - 4;
        }

        void SqlBatch(byte[] m)
        {
            var r = new TdsReader(m);
            SkipAllHeaders(r);
            string sql = Encoding.Unicode.GetString(m, r.Pos, m.Length - r.Pos);
            Program.Log("batch: " + sql);
            RunStatements(sql, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), false);
            Send(0x04);
        }

        /// <summary>Runs a T-SQL text and writes its results; in a procedure call DONEINPROC tokens are used.</summary>
        void RunStatements(string sql, Dictionary<string, object> parameters, bool inProc)
        {
            byte doneToken = inProc ? (byte)0xFF : (byte)0xFD;
            int written = 0;
            try
            {
                Engine.Execute(sql, parameters, outcome =>
                {
                    if (outcome.Tokens != null) { output.Bytes(outcome.Tokens); return; }
                    if (outcome.Result != null)
                    {
                        WriteResultSet(outcome.Result, Engine.BrowseMode);
                        WriteDone(doneToken, (ushort)(0x10 | 0x01), 0xC1, outcome.Result.Rows.Count);
                    }
                    else
                    {
                        WriteDone(doneToken, (ushort)((outcome.RowCount >= 0 && !Engine.NoCount ? 0x10 : 0) | 0x01), outcome.CurCmd, Math.Max(0, outcome.RowCount));
                    }
                    written++;
                });
                if (!inProc)
                {
                    if (written > 0) FixLastDone();
                    else WriteDone(0xFD, 0, 0, 0);
                }
            }
            catch (SqlServerError e)
            {
                Program.Log("sql error " + e.Number + ": " + e.Message);
                WriteError(e);
                WriteDone(doneToken, 0x02, 0, 0);
                if (!inProc) FixLastDone();
            }
        }

        // the last DONE of a batch carries no DONE_MORE bit
        void FixLastDone()
        {
            byte[] all = output.ToArray();
            int at = all.Length - 13;
            if (at >= 0 && (all[at] == 0xFD || all[at] == 0xFF))
            {
                all[at + 1] &= 0xFE;
                output.Clear(); output.Bytes(all);
            }
        }

        public void WriteResultSet(ResultSet rs, bool browse)
        {
            output.Byte(0x81);
            output.UShort((ushort)rs.Columns.Count);
            foreach (var c in rs.Columns)
            {
                output.Int(0);
                ushort flags = 0;
                // Columns always go as nullable: the client reads a NOT NULL int, bit, float, money or
                // datetime column as the fixed-length type, and the stand-in writes the nullable forms.
                flags |= 0x01;
                // updatability: the client masks the flags with 0x0B and shifts by 2, so only
                // "unknown" (bit 3) reads back as not read-only
                if (c.Updatable || c.BaseTable == null) flags |= 0x08;
                if (c.Identity) flags |= 0x10;
                output.UShort(flags);
                c.Type.WriteTypeInfo(output);
                output.BVarChar(c.Name);
            }
            if (browse)
            {
                var tables = new List<string>();
                foreach (var c in rs.Columns)
                    if (!string.IsNullOrEmpty(c.BaseTable) && !tables.Contains(c.BaseTable)) tables.Add(c.BaseTable);
                var tb = new TdsBuffer();
                foreach (var t in tables) { tb.Byte(1); tb.UsVarChar(t); }
                byte[] tbytes = tb.ToArray();
                output.Byte(0xA4); output.UShort((ushort)tbytes.Length); output.Bytes(tbytes);
                var ci = new TdsBuffer();
                for (int i = 0; i < rs.Columns.Count; i++)
                {
                    var c = rs.Columns[i];
                    ci.Byte((byte)(i + 1));
                    int tableNum = string.IsNullOrEmpty(c.BaseTable) ? 0 : tables.IndexOf(c.BaseTable) + 1;
                    ci.Byte((byte)tableNum);
                    byte status = 0;
                    if (tableNum == 0) status |= 0x04; // expression
                    if (c.Key) status |= 0x08;
                    bool different = tableNum != 0 && !string.Equals(c.BaseColumn, c.Name, StringComparison.Ordinal);
                    if (different) status |= 0x20;
                    ci.Byte(status);
                    if (different) ci.BVarChar(c.BaseColumn);
                }
                byte[] cbytes = ci.ToArray();
                output.Byte(0xA5); output.UShort((ushort)cbytes.Length); output.Bytes(cbytes);
            }
            foreach (var row in rs.Rows)
            {
                output.Byte(0xD1);
                for (int i = 0; i < rs.Columns.Count; i++) rs.Columns[i].Type.WriteValue(output, row[i]);
            }
        }

        void Rpc(byte[] m)
        {
            var r = new TdsReader(m);
            SkipAllHeaders(r);
            while (!r.AtEnd)
            {
                string procName;
                int nameLen = r.UShort();
                if (nameLen == 0xFFFF)
                {
                    int procId = r.UShort();
                    procName = procId switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc" + procId };
                }
                else procName = r.Unicode(nameLen);
                r.UShort(); // option flags
                var args = new List<(string name, object value, bool output, TdsReader.TypeInfo type)>();
                while (!r.AtEnd)
                {
                    byte peek = m[r.Pos];
                    if (peek == 0x80 || peek == 0xFF || peek == 0xFE) { r.Pos++; break; }
                    string name = r.BVarChar();
                    byte status = r.Byte();
                    var ti = r.ReadTypeInfo();
                    object value = r.ReadValue(ti);
                    args.Add((name, value, (status & 1) != 0, ti));
                }
                RunProcedure(procName, args);
            }
            Send(0x04);
        }

        void RunProcedure(string procName, List<(string name, object value, bool output, TdsReader.TypeInfo type)> args)
        {
            string proc = procName.Trim().Trim('[', ']');
            int dot = proc.LastIndexOf('.');
            if (dot >= 0) proc = proc.Substring(dot + 1).Trim('[', ']');
            Program.Log("rpc " + proc + " (" + args.Count + " args)");
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) && args.Count > 0)
            {
                string sql = Convert.ToString(args[0].value);
                var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 2; i < args.Count; i++) parameters[args[i].name] = args[i].value;
                Program.Log("exec: " + sql);
                RunStatements(sql, parameters, true);
            }
            else
            {
                // Any other procedure is run as EXEC with named parameters.
                var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                var sb = new StringBuilder("EXEC " + procName);
                for (int i = 0; i < args.Count; i++)
                {
                    string pname = string.IsNullOrEmpty(args[i].name) ? "@__p" + i : args[i].name;
                    parameters[pname] = args[i].value;
                    sb.Append(i == 0 ? " " : ", ").Append(pname);
                }
                RunStatements(sb.ToString(), parameters, true);
            }
            output.Byte(0x79); output.Int(0);
            WriteDone(0xFE, 0, 0xE0, 0);
        }

        void TransactionRequest(byte[] m)
        {
            var r = new TdsReader(m);
            SkipAllHeaders(r);
            int request = r.UShort();
            lock (Engine)
            switch (request)
            {
                case 5: // begin
                    {
                        long d = Engine.BeginTransaction();
                        WriteTransactionEnvChange(8, d);
                        break;
                    }
                case 7: // commit
                    {
                        long d = Engine.CommitTransaction();
                        WriteTransactionEnvChange(9, d);
                        break;
                    }
                case 8: // rollback
                    {
                        long d = Engine.RollbackTransaction();
                        WriteTransactionEnvChange(10, d);
                        break;
                    }
                case 9: // save point: nothing kept
                    break;
                default:
                    throw new SqlServerError(50000, "Distributed transactions are not supported by the stand-in.");
            }
            WriteDone(0xFD, 0, 0, 0);
            Send(0x04);
        }

        /// <summary>Writes the transaction change tokens for BEGIN/COMMIT/ROLLBACK sent as T-SQL.</summary>
        public static byte[] TransactionTokens(byte type, long descriptor)
        {
            var b = new TdsBuffer();
            WriteTransactionEnvChange(b, type, descriptor);
            return b.ToArray();
        }

        void BulkLoad(byte[] m)
        {
            var r = new TdsReader(m);
            if (r.Byte() != 0x81) throw new SqlServerError(4861, "Bulk load: column metadata expected.");
            int count = r.UShort();
            var names = new List<string>();
            var types = new List<TdsReader.TypeInfo>();
            for (int i = 0; i < count; i++)
            {
                r.UInt(); r.UShort();
                var ti = r.ReadTypeInfo();
                if (ti.Type == 0x22 || ti.Type == 0x23 || ti.Type == 0x63)
                {
                    int parts = r.Byte();
                    for (int p = 0; p < parts; p++) r.UsVarChar();
                }
                types.Add(ti);
                names.Add(r.BVarChar());
            }
            var rows = new List<object[]>();
            while (!r.AtEnd)
            {
                byte token = r.Byte();
                if (token == 0xD1)
                {
                    var row = new object[count];
                    for (int i = 0; i < count; i++) row[i] = r.ReadValue(types[i], true);
                    rows.Add(row);
                }
                else break; // DONE
            }
            try
            {
                long n;
                lock (Engine) n = Engine.BulkInsert(names, rows);
                WriteDone(0xFD, 0x10, 0, n);
            }
            catch (SqlServerError e)
            {
                WriteError(e);
                WriteDone(0xFD, 0x02, 0, 0);
            }
            Send(0x04);
        }
    }
}
