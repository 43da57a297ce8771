// Stand-in for SQL Server: the TDS protocol side of one client connection (PRELOGIN without
// encryption, LOGIN7 with an SSPI token answered by a plain LOGINACK, SQL batches, RPC
// sp_executesql with typed and output parameters, transaction-manager requests, the
// reset-connection flag, attention, errors as ERROR tokens).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn
{
    public class TdsSession : IResults
    {
        readonly TcpClient client;
        readonly NetworkStream net;
        readonly Session s = new Session();
        int packetSize = 4096;
        uint tdsVersion = 0x74000004;
        long tranId;
        MemoryStream outBuf = new MemoryStream();
        bool inRpc;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        static readonly Encoding Ansi = Encoding.GetEncoding(28591);

        public TdsSession(TcpClient c)
        {
            client = c; net = c.GetStream();
            s.KillConnection = () => { try { client.Client.Shutdown(SocketShutdown.Both); } catch { } try { client.Close(); } catch { } };
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte type, status;
                    var msg = ReadMessage(out type, out status);
                    if (msg == null) break;
                    lock (s.Sync) Handle(type, status, msg);
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (SocketException) { }
            finally
            {
                lock (Catalog.Sessions) Catalog.Sessions.Remove(s);
                lock (s.Sync) s.CloseAll();
                try { client.Close(); } catch { }
            }
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            var ms = new MemoryStream(); type = 0; status = 0; bool first = true;
            while (true)
            {
                var h = ReadExact(8);
                if (h == null) return null;
                if (first) { type = h[0]; status = h[1]; first = false; }
                int len = (h[2] << 8) | h[3];
                var body = ReadExact(len - 8);
                if (body == null) return null;
                ms.Write(body, 0, body.Length);
                if ((h[1] & 0x01) != 0) return ms.ToArray();
            }
        }

        byte[] ReadExact(int n)
        {
            var b = new byte[n]; int got = 0;
            while (got < n) { int r = net.Read(b, got, n - got); if (r <= 0) return null; got += r; }
            return b;
        }

        void Send()
        {
            var data = outBuf.ToArray(); outBuf = new MemoryStream();
            int max = packetSize - 8, off = 0; byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                var p = new byte[n + 8];
                p[0] = 0x04; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
                p[4] = (byte)(s.Spid >> 8); p[5] = (byte)s.Spid; p[6] = id++;
                Buffer.BlockCopy(data, off, p, 8, n);
                net.Write(p, 0, p.Length);
                off += n;
            } while (off < data.Length);
        }

        // ---- writers ----
        void B(int v) { outBuf.WriteByte((byte)v); }
        void U16(int v) { B(v); B(v >> 8); }
        void U32(long v) { U16((int)(v & 0xFFFF)); U16((int)((v >> 16) & 0xFFFF)); }
        void U64(long v) { U32(v & 0xFFFFFFFF); U32((v >> 32) & 0xFFFFFFFF); }
        void Bytes(byte[] b) { outBuf.Write(b, 0, b.Length); }
        void BVarChar(string v) { v = v ?? ""; B(v.Length); Bytes(Encoding.Unicode.GetBytes(v)); }
        void UsVarChar(string v) { v = v ?? ""; U16(v.Length); Bytes(Encoding.Unicode.GetBytes(v)); }

        /// <summary>Token with a USHORT length prefix written after its body is built.</summary>
        void LenToken(int token, Action body)
        {
            var saved = outBuf; outBuf = new MemoryStream(); body(); var b = outBuf.ToArray(); outBuf = saved;
            B(token); U16(b.Length); Bytes(b);
        }

        void EnvChange(int type, byte[] nv, byte[] ov)
        {
            LenToken(0xE3, () => { B(type); B(nv.Length); Bytes(nv); B(ov.Length); Bytes(ov); });
        }
        void EnvChange(int type, string nv, string ov)
        {
            LenToken(0xE3, () => { B(type); BVarChar(nv); BVarChar(ov); });
        }

        void Done(int token, int status, ushort curCmd, long rows)
        {
            B(token); U16(status); U16(curCmd); U64(rows);
        }

        void Message(int token, int number, byte cls, string text)
        {
            // Every message is sent with state 1, line number 1, a fixed server name and no
            // procedure name. SQL Server reports the real state, the line and procedure where the
            // message arose, and its own server name.
            LenToken(token, () => { U32(number); B(1); B(cls); UsVarChar(text); BVarChar("RALVAVAN"); BVarChar(""); U32(1); });
        }

        int StmtDone { get { return inRpc ? 0xFF : 0xFD; } }

        public void Rows(List<Col> cols, List<object[]> rows)
        {
            // SQL Server takes a column's type from its declaration. Here a text column is sent as
            // nvarchar(max) only when some value in this result is longer than 4000 characters, so
            // the same column can change type from one result to the next.
            var plp = new bool[cols.Count];
            for (int i = 0; i < cols.Count; i++)
                plp[i] = cols[i].Type == ColType.NVarChar && rows.Any(r => r[i] != null && Str(r[i]).Length > 4000);
            B(0x81); U16(cols.Count);
            for (int i = 0; i < cols.Count; i++)
            {
                // Every column is sent with user type 0 and the nullable flag set, whatever the
                // data. SQL Server reports each column's real nullability.
                U32(0); U16(0x0001);
                TypeInfo(cols[i].Type, plp[i]);
                BVarChar(cols[i].Name);
            }
            foreach (var r in rows)
            {
                B(0xD1);
                for (int i = 0; i < cols.Count; i++) Value(cols[i].Type, r[i], plp[i]);
            }
            Done(StmtDone, 0x11, 0xC1, rows.Count);
        }

        public void Count(ushort curCmd, long rows)
        {
            Done(StmtDone, curCmd == 0 ? 0x01 : 0x11, curCmd, rows);
        }

        public void DatabaseChanged(string newDb, string oldDb)
        {
            EnvChange(1, newDb, oldDb);
            Message(0xAB, 5701, 0, "Changed database context to '" + newDb + "'.");
        }

        static string Str(object v)
        {
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff");
            return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
        }

        void TypeInfo(ColType t, bool plp)
        {
            switch (t)
            {
                case ColType.Int1: B(0x26); B(1); break;
                case ColType.Int2: B(0x26); B(2); break;
                case ColType.Int4: B(0x26); B(4); break;
                case ColType.Int8: B(0x26); B(8); break;
                case ColType.Bit: B(0x68); B(1); break;
                case ColType.Float: B(0x6D); B(8); break;
                case ColType.DateTime: B(0x6F); B(8); break;
                case ColType.Numeric: B(0x6C); B(17); B(38); B(0); break;
                case ColType.VarBinary: B(0xA5); U16(8000); break;
                default: B(0xE7); U16(plp ? 0xFFFF : 8000); Bytes(Collation); break;
            }
        }

        void Value(ColType t, object v, bool plp)
        {
            try
            {
                switch (t)
                {
                    case ColType.Int1: if (v == null) B(0); else { B(1); B(Convert.ToByte(v)); } return;
                    case ColType.Int2: if (v == null) B(0); else { B(2); U16(Convert.ToInt16(v)); } return;
                    case ColType.Int4: if (v == null) B(0); else { B(4); U32(Convert.ToInt32(v)); } return;
                    case ColType.Int8: if (v == null) B(0); else { B(8); U64(Convert.ToInt64(v)); } return;
                    case ColType.Bit: if (v == null) B(0); else { B(1); B(Convert.ToBoolean(v is string ? (object)(((string)v) != "0") : v) ? 1 : 0); } return;
                    case ColType.Float: if (v == null) B(0); else { B(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); } return;
                    case ColType.DateTime:
                        {
                            if (v == null) { B(0); return; }
                            DateTime d = v is DateTime ? (DateTime)v : DateTime.Parse(Str(v), System.Globalization.CultureInfo.InvariantCulture);
                            var days = (d.Date - new DateTime(1900, 1, 1)).Days;
                            long ticks = (long)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3);
                            B(8); U32(days); U32(ticks);
                            return;
                        }
                    case ColType.Numeric:
                        {
                            if (v == null) { B(0); return; }
                            // The value is rounded to a whole number and sent with scale 0 under a
                            // fixed precision of 38, so any fraction is lost. SQL Server sends the
                            // column's own precision and scale.
                            decimal d = Math.Round(Convert.ToDecimal(v));
                            var bits = decimal.GetBits(d);
                            B(17); B(d < 0 ? 0 : 1); U32((uint)bits[0]); U32((uint)bits[1]); U32((uint)bits[2]); U32(0);
                            return;
                        }
                    case ColType.VarBinary:
                        if (v == null) U16(0xFFFF); else { var b = (byte[])v; U16(b.Length); Bytes(b); }
                        return;
                    default:
                        {
                            if (plp)
                            {
                                if (v == null) { U64(-1); return; }
                                var b = Encoding.Unicode.GetBytes(Str(v)); U64(b.Length);
                                if (b.Length > 0) { U32(b.Length); Bytes(b); }
                                U32(0); return;
                            }
                            if (v == null) { U16(0xFFFF); return; }
                            var bytes = Encoding.Unicode.GetBytes(Str(v)); U16(bytes.Length); Bytes(bytes);
                            return;
                        }
                }
            }
            catch (FormatException) { Value(t, null, plp); }
            catch (InvalidCastException) { Value(t, null, plp); }
        }

        // ---- requests ----

        void Handle(byte type, byte status, byte[] m)
        {
            if ((status & 0x18) != 0 && type != 0x06 && s.LoginDb != null)
            {
                // RESETCONNECTION (0x08) / RESETCONNECTIONSKIPTRAN (0x10): a pooled connection reused.
                if ((status & 0x08) != 0) s.Reset(); else { s.Db = Catalog.Find(s.LoginDb.Name) ?? Catalog.Find("master"); }
                EnvChange(18, new byte[0], new byte[0]);
            }
            try { Request(type, m); }
            catch (Exception e)
            {
                // A request this server cannot read still gets an answer instead of a dropped connection.
                outBuf = new MemoryStream();
                Program.Log("error in request type " + type + ": " + e);
                Error(e as SqlError ?? new SqlError(50000, e.Message)); Done(0xFD, 0x02, 0, 0);
            }
            Send();
        }

        void Request(byte type, byte[] m)
        {
            switch (type)
            {
                case 0x12: PreLogin(); break;
                case 0x10: Login(m); break;
                case 0x01: Batch(m); break;
                case 0x03: Rpc(m); break;
                case 0x0E: Tm(m); break;
                case 0x06: outBuf = new MemoryStream(); Done(0xFD, 0x20, 0, 0); break;
                default: throw new SqlError(0, "Unsupported TDS packet type " + type);
            }
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS
            var opts = new List<Tuple<int, byte[]>> {
                Tuple.Create(0, new byte[] { 0x0F, 0x00, 0x07, 0xD0, 0x00, 0x00 }),
                Tuple.Create(1, new byte[] { 0x02 }),
                Tuple.Create(2, new byte[] { 0x00 }),
                Tuple.Create(3, new byte[0]),
                Tuple.Create(4, new byte[] { 0x00 }) };
            int off = opts.Count * 5 + 1;
            foreach (var o in opts) { B(o.Item1); B(off >> 8); B(off); B(o.Item2.Length >> 8); B(o.Item2.Length); off += o.Item2.Length; }
            B(0xFF);
            foreach (var o in opts) Bytes(o.Item2);
        }

        static string LoginStr(byte[] m, int at)
        {
            int off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2);
            return len == 0 ? "" : Encoding.Unicode.GetString(m, off, len * 2);
        }

        void Login(byte[] m)
        {
            tdsVersion = BitConverter.ToUInt32(m, 4);
            if (tdsVersion > 0x74000004 || tdsVersion < 0x72090002) tdsVersion = 0x74000004;
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            s.Host = LoginStr(m, 36);
            string user = LoginStr(m, 40);
            string dbName = LoginStr(m, 68);
            // With integrated security the login name comes from this process's user. SQL Server
            // takes it from the client's authenticated account instead.
            s.Login = user != "" ? user : Environment.UserName;
            var db = Catalog.Find(dbName == "" ? "master" : dbName);
            if (db == null)
            {
                Message(0xAA, 4060, 11, "Cannot open database \"" + dbName + "\" requested by the login. The login failed.");
                Message(0xAA, 18456, 14, "Login failed for user '" + s.Login + "'.");
                Done(0xFD, 0x02, 0, 0);
                return;
            }
            s.Db = s.LoginDb = db;
            EnvChange(1, db.Name, "master");
            Message(0xAB, 5701, 0, "Changed database context to '" + db.Name + "'.");
            EnvChange(7, Collation, new byte[0]);
            EnvChange(2, "us_english", "");
            LenToken(0xAD, () => { B(1); B((int)(tdsVersion >> 24)); B((int)(tdsVersion >> 16)); B((int)(tdsVersion >> 8)); B((int)tdsVersion); BVarChar("Microsoft SQL Server"); B(9); B(0); B(0x05); B(0x77); });
            EnvChange(4, packetSize.ToString(), "4096");
            Done(0xFD, 0, 0, 0);
            lock (Catalog.Sessions) Catalog.Sessions.Add(s);
        }

        int SkipHeaders(byte[] m)
        {
            if (tdsVersion < 0x72000000 || m.Length < 4) return 0;
            int total = BitConverter.ToInt32(m, 0);
            return total >= 4 && total <= m.Length ? total : 0;
        }

        void Error(SqlError e)
        {
            Message(0xAA, e.Number, e.Class, e.Message);
        }

        void Exec(string sql, Dictionary<string, object> prm)
        {
            s.Command = "SELECT";
            Program.Trace("spid " + s.Spid + " [" + (s.Db == null ? "" : s.Db.Name) + "] " + sql);
            try { new Executor(s, this, prm).Run(sql); }
            catch (SqlError e) { Program.Log("spid " + s.Spid + " error " + e.Number + ": " + e.Message + " in: " + sql); Error(e); Done(StmtDone, 0x03, 0, 0); }
            catch (Exception e) { Program.Log("spid " + s.Spid + " failed: " + e + " in: " + sql); Error(new SqlError(50000, e.Message)); Done(StmtDone, 0x03, 0, 0); }
            finally { s.Command = "AWAITING COMMAND"; }
        }

        void Batch(byte[] m)
        {
            int off = SkipHeaders(m);
            string sql = Encoding.Unicode.GetString(m, off, m.Length - off);
            inRpc = false;
            Exec(sql, null);
            Done(0xFD, 0x00, 0, 0);
        }

        class Param { public string Name; public byte Status; public byte[] TypeInfo; public byte[] Raw; public object Value; }

        void Rpc(byte[] m)
        {
            int p = SkipHeaders(m);
            string proc;
            int nameLen = BitConverter.ToUInt16(m, p); p += 2;
            // Only procedure id 10 is recognised, as sp_executesql. Any other id becomes "proc#"
            // plus the number and is run as EXEC of that name. SQL Server maps each of its fixed
            // ids to a system procedure.
            if (nameLen == 0xFFFF) { int id = BitConverter.ToUInt16(m, p); p += 2; proc = id == 10 ? "sp_executesql" : "proc#" + id; }
            else { proc = Encoding.Unicode.GetString(m, p, nameLen * 2); p += nameLen * 2; }
            p += 2; // option flags
            var ps = new List<Param>();
            while (p < m.Length)
            {
                // Reading stops at the first separator, so only the first RPC in a message runs.
                // SQL Server runs each RPC of a batched request in turn.
                if (m[p] == 0x80 || m[p] == 0xFF) break; // batch separators (not used by the suite)
                var x = new Param();
                int nl = m[p++]; x.Name = Encoding.Unicode.GetString(m, p, nl * 2); p += nl * 2;
                x.Status = m[p++];
                int ts = p; ReadValue(m, ref p, x, ts);
                ps.Add(x);
            }
            inRpc = true;
            var prm = new Dictionary<string, object>();
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                string sql = ps.Count > 0 ? Convert.ToString(ps[0].Value) : "";
                foreach (var x in ps.Skip(2)) prm[x.Name.TrimStart('@').ToLowerInvariant()] = x.Value;
                Exec(sql, prm);
            }
            else
            {
                // A stored procedure by name: run as EXEC with the named parameters.
                var sb = new StringBuilder("EXEC " + proc);
                for (int i = 0; i < ps.Count; i++)
                {
                    string key = "rpc" + i; prm[key] = ps[i].Value;
                    sb.Append((i == 0 ? " " : ", ") + (ps[i].Name != "" ? ps[i].Name + "=" : "") + "@" + key);
                }
                Exec(sb.ToString(), prm);
            }
            // The return status is always 0, and each output parameter comes back with the bytes
            // the client sent for it. SQL Server returns the procedure's actual return code and
            // the values the execution assigned.
            B(0x79); U32(0);
            for (int i = 0; i < ps.Count; i++)
            {
                var x = ps[i];
                if ((x.Status & 0x01) == 0) continue;
                B(0xAC); U16(i); BVarChar(x.Name); B(0x01); U32(0); U16(0x0001); Bytes(x.TypeInfo); Bytes(x.Raw);
            }
            Done(0xFE, 0x00, 0xE0, 0);
        }

        /// <summary>Reads TYPE_INFO and the value of one RPC parameter.</summary>
        void ReadValue(byte[] m, ref int p, Param x, int typeStart)
        {
            byte t = m[p++];
            int maxLen = 0, scale = 0; bool isPlp = false, unicode = false, text = false, bin = false;
            switch (t)
            {
                case 0x30: case 0x32: case 0x34: case 0x38: case 0x7F: case 0x3B: case 0x3E: case 0x3A: case 0x3D: case 0x3C: case 0x7A: case 0x1F:
                    maxLen = t == 0x30 || t == 0x32 ? 1 : t == 0x34 ? 2 : t == 0x38 || t == 0x3B || t == 0x3A || t == 0x7A ? 4 : t == 0x1F ? 0 : 8;
                    break;
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E: case 0x24: maxLen = m[p++]; break;
                case 0x6A: case 0x6C: maxLen = m[p++]; p++; scale = m[p++]; break;
                case 0x28: break;
                case 0x29: case 0x2A: case 0x2B: scale = m[p++]; break;
                case 0xA5: case 0xAD: maxLen = BitConverter.ToUInt16(m, p); p += 2; bin = true; isPlp = maxLen == 0xFFFF; break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                    maxLen = BitConverter.ToUInt16(m, p); p += 2 + 5; text = true; unicode = t == 0xE7 || t == 0xEF; isPlp = maxLen == 0xFFFF; break;
                case 0x23: case 0x63: case 0x22:
                    p += 4; if (t != 0x22) p += 5; text = t != 0x22; unicode = t == 0x63; bin = t == 0x22; break;
                default: throw new SqlError(8016, "Unsupported parameter type 0x" + t.ToString("X2") + " for parameter " + x.Name + ".");
            }
            x.TypeInfo = m.Skip(typeStart).Take(p - typeStart).ToArray();
            int vs = p; byte[] data = null;
            if (isPlp)
            {
                long total = BitConverter.ToInt64(m, p); p += 8;
                if (total != -1)
                {
                    var ms = new MemoryStream();
                    while (true) { int cl = BitConverter.ToInt32(m, p); p += 4; if (cl == 0) break; ms.Write(m, p, cl); p += cl; }
                    data = ms.ToArray();
                }
            }
            else if (t == 0x23 || t == 0x63 || t == 0x22)
            {
                int l = BitConverter.ToInt32(m, p); p += 4;
                if (l != -1) { data = m.Skip(p).Take(l).ToArray(); p += l; }
            }
            else if (text || bin)
            {
                int l = BitConverter.ToUInt16(m, p); p += 2;
                if (l != 0xFFFF) { data = m.Skip(p).Take(l).ToArray(); p += l; }
            }
            else if (t == 0x30 || t == 0x32 || t == 0x34 || t == 0x38 || t == 0x7F || t == 0x3B || t == 0x3E || t == 0x3A || t == 0x3D || t == 0x3C || t == 0x7A || t == 0x1F)
            {
                data = m.Skip(p).Take(maxLen).ToArray(); p += maxLen;
            }
            else
            {
                int l = m[p++];
                if (l != 0) { data = m.Skip(p).Take(l).ToArray(); p += l; }
            }
            x.Raw = m.Skip(vs).Take(p - vs).ToArray();
            x.Value = data == null ? null : Decode(t, data, scale, text, unicode, bin);
        }

        static object Decode(byte t, byte[] d, int scale, bool text, bool unicode, bool bin)
        {
            if (text) return unicode ? Encoding.Unicode.GetString(d) : Ansi.GetString(d);
            if (bin) return d;
            switch (t)
            {
                case 0x32: case 0x68: return d[0] != 0;
                case 0x6D: case 0x3B: case 0x3E: return d.Length == 4 ? (double)BitConverter.ToSingle(d, 0) : BitConverter.ToDouble(d, 0);
                case 0x6F: case 0x3D: case 0x3A:
                    if (d.Length == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3));
                case 0x6E: case 0x3C: case 0x7A:
                    if (d.Length == 4) return BitConverter.ToInt32(d, 0) / 10000m;
                    return ((long)BitConverter.ToInt32(d, 0) << 32 | BitConverter.ToUInt32(d, 4)) / 10000m;
                case 0x6A: case 0x6C:
                    {
                        var b = new byte[16]; Buffer.BlockCopy(d, 1, b, 0, Math.Min(16, d.Length - 1));
                        var v = new decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), d[0] == 0, (byte)scale);
                        return v;
                    }
                case 0x24: return new Guid(d);
                case 0x28: return new DateTime(1, 1, 1).AddDays(d[0] | d[1] << 8 | d[2] << 16);
                case 0x2A:
                    {
                        int tl = d.Length - 3; long units = 0;
                        for (int i = tl - 1; i >= 0; i--) units = units << 8 | d[i];
                        int days = d[tl] | d[tl + 1] << 8 | d[tl + 2] << 16;
                        return new DateTime(1, 1, 1).AddDays(days).AddTicks(units * (long)Math.Pow(10, 7 - scale));
                    }
                default:
                    switch (d.Length)
                    {
                        case 1: return d[0];
                        case 2: return BitConverter.ToInt16(d, 0);
                        case 4: return BitConverter.ToInt32(d, 0);
                        case 8: return BitConverter.ToInt64(d, 0);
                    }
                    return d;
            }
        }

        void Tm(byte[] m)
        {
            int p = SkipHeaders(m);
            int req = BitConverter.ToUInt16(m, p);
            var desc = BitConverter.GetBytes(tranId);
            try
            {
                switch (req)
                {
                    // The isolation level and transaction name that a begin request can carry are
                    // not read.
                    case 5: // TM_BEGIN_XACT
                        if (s.InTran) throw new SqlError(266, "Transaction is already open.");
                        s.BeginTran();
                        tranId++;
                        EnvChange(8, BitConverter.GetBytes(tranId), new byte[0]);
                        break;
                    case 7: // TM_COMMIT_XACT
                        s.EndTran(true);
                        EnvChange(9, new byte[0], desc);
                        break;
                    case 8: // TM_ROLLBACK_XACT
                        s.EndTran(false);
                        EnvChange(10, new byte[0], desc);
                        break;
                    // Nothing is done for a save request, so no savepoint exists. A later rollback
                    // always ends the whole transaction, where SQL Server can roll back to a named
                    // savepoint.
                    case 9: break; // TM_SAVE_XACT
                    default: throw new SqlError(8525, "Distributed transactions are not supported by this server.");
                }
                Done(0xFD, 0, 0, 0);
            }
            catch (SqlError e) { Error(e); Done(0xFD, 0x02, 0, 0); }
            catch (Exception e) { Error(new SqlError(3930, e.Message)); Done(0xFD, 0x02, 0, 0); }
        }
    }
}
