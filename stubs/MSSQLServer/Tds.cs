// Stand-in for SQL Server: the TDS side of one client connection (pre-login, login, SQL batch, sp_executesql RPC, begin / commit / rollback) and the tokens it answers with.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using Mono.Data.Sqlite;

namespace MSSQLServer
{
    /// <summary>Reads the little-endian fields of a request.</summary>
    class Rd
    {
        readonly byte[] b;
        public int Pos;
        public Rd(byte[] b, int pos) { this.b = b; Pos = pos; }
        public bool End { get { return Pos >= b.Length; } }
        public byte U8() { return b[Pos++]; }
        public int U16() { Pos += 2; return b[Pos - 2] | b[Pos - 1] << 8; }
        public int I32() { Pos += 4; return BitConverter.ToInt32(b, Pos - 4); }
        public byte[] Bytes(int n) { var r = new byte[n]; Buffer.BlockCopy(b, Pos, r, 0, n); Pos += n; return r; }
        public string Str(int chars) { return Encoding.Unicode.GetString(Bytes(chars * 2)); }

        /// <summary>A PLP value (the max types): total length, chunks, zero terminator.</summary>
        public byte[] Plp()
        {
            if (BitConverter.ToUInt64(Bytes(8), 0) == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (int n; (n = I32()) != 0; ) ms.Write(Bytes(n), 0, n);
            return ms.ToArray();
        }
    }

    /// <summary>Writes the tokens of an answer.</summary>
    class Wr : BinaryWriter
    {
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        static readonly DateTime Base = new DateTime(1900, 1, 1);

        public Wr() : base(new MemoryStream()) { }
        public byte[] ToArray() { return ((MemoryStream)BaseStream).ToArray(); }
        public void B(string s) { Write((byte)s.Length); Write(Encoding.Unicode.GetBytes(s)); }

        public void Done(byte token, int status, int curCmd, long rows)
        {
            Write(token); Write((ushort)status); Write((ushort)curCmd); Write(rows);
        }

        public void EnvChange(byte type, byte[] nv, byte[] ov, bool text)
        {
            Write((byte)0xE3); Write((ushort)(3 + nv.Length + ov.Length)); Write(type);
            Write((byte)(text ? nv.Length / 2 : nv.Length)); Write(nv);
            Write((byte)(text ? ov.Length / 2 : ov.Length)); Write(ov);
        }

        public void EnvChange(byte type, string nv, string ov) { EnvChange(type, Encoding.Unicode.GetBytes(nv), Encoding.Unicode.GetBytes(ov), true); }

        public void LoginAck()
        {
            const string prog = "Microsoft SQL Server";
            // The program name and the version bytes are fixed here, whereas SQL Server sends its
            // own name and version.
            Write((byte)0xAD); Write((ushort)(10 + prog.Length * 2)); Write((byte)1);
            Write(new byte[] { 0x74, 0, 0, 4 }); B(prog); Write(new byte[] { 11, 0, 0x0B, 0xB8 });
        }

        public void Error(Exception e)
        {
            var se = e as SqliteException;
            string msg = e.Message.Replace("\r\n", ": ").Replace("\n", ": ");
            if (msg.Length > 4000) msg = msg.Substring(0, 4000);
            Write((byte)0xAA); Write((ushort)(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + 22 + 1 + 4));
            Write(se != null ? (int)se.ErrorCode : 50000); Write((byte)1); Write((byte)16);
            Write((ushort)msg.Length); Write(Encoding.Unicode.GetBytes(msg)); B("MSSQLServer"); B(""); Write(1);
        }

        public void ColMetadata(Col[] cols)
        {
            Write((byte)0x81); Write((ushort)cols.Length);
            foreach (var c in cols)
            {
                // Every column is flagged nullable with user type 0, whereas SQL Server reports
                // each column's actual nullability.
                Write(0); Write((ushort)1); // user type, flags: nullable
                switch (c.Kind)
                {
                    case 'i': Write(new byte[] { 0x26, 4 }); break;
                    case 'l': Write(new byte[] { 0x26, 8 }); break;
                    case 'b': Write(new byte[] { 0x68, 1 }); break;
                    case 'f': Write(new byte[] { 0x6D, 8 }); break;
                    case 'm': Write(new byte[] { 0x6A, 17, c.Prec, c.Scale }); break;
                    case 'd': Write(new byte[] { 0x6F, 8 }); break;
                    case 'g': Write(new byte[] { 0x24, 16 }); break;
                    case 's': Write((byte)0xE7); Write((ushort)(c.Size < 0 ? 0xFFFF : c.Size)); Write(Collation); break;
                    default: Write((byte)0xA5); Write((ushort)(c.Size < 0 ? 0xFFFF : c.Size)); break;
                }
                B(c.Name);
            }
        }

        public void Row(Col[] cols, object[] row)
        {
            Write((byte)0xD1);
            for (int i = 0; i < cols.Length; i++)
            {
                object v = row[i];
                char k = cols[i].Kind;
                if (k == 's' || k == 'x')
                {
                    var d = v == null ? null : k == 's' ? Encoding.Unicode.GetBytes((string)v) : (byte[])v;
                    if (cols[i].Size >= 0) { Write((ushort)(d == null ? 0xFFFF : d.Length)); if (d != null) Write(d); }
                    else if (d == null) Write(ulong.MaxValue);
                    else { Write((ulong)d.Length); if (d.Length > 0) { Write(d.Length); Write(d); } Write(0); }
                    continue;
                }
                if (v == null) { Write((byte)0); continue; }
                switch (k)
                {
                    case 'i': Write((byte)4); Write((int)v); break;
                    case 'l': Write((byte)8); Write((long)v); break;
                    case 'b': Write((byte)1); Write((bool)v); break;
                    case 'f': Write((byte)8); Write((double)v); break;
                    case 'g': Write((byte)16); Write(((Guid)v).ToByteArray()); break;
                    case 'd':
                        var t = (DateTime)v;
                        long ticks = (long)Math.Round((t - t.Date).TotalMilliseconds * 0.3);
                        Write((byte)8); Write((t.Date - Base).Days + (int)(ticks / 25920000)); Write((uint)(ticks % 25920000));
                        break;
                    case 'm':
                        var dv = Math.Round((decimal)v, cols[i].Scale);
                        var abs = Math.Abs(dv);
                        for (int s = 0; s < cols[i].Scale; s++) abs *= 10;
                        var bits = decimal.GetBits(decimal.Truncate(abs));
                        Write((byte)17); Write((byte)(dv < 0 ? 0 : 1)); Write(bits[0]); Write(bits[1]); Write(bits[2]); Write(0);
                        break;
                }
            }
        }

        /// <summary>One RPC parameter (TYPE_INFO and value), converted to what SQLite stores: integers, doubles, text
        /// (uniqueidentifier lower-case "D", datetime "yyyy/MM/dd HH:mm:ss", bit 0/1), blobs; NULL as DBNull.</summary>
        public static object Param(Rd r)
        {
            byte t = r.U8();
            int scale = 0;
            byte[] d;
            int fixedLen = t == 0x30 || t == 0x32 ? 1 : t == 0x34 ? 2 : t == 0x38 || t == 0x3B ? 4 : t == 0x3D || t == 0x3E || t == 0x7F ? 8 : 0;
            if (fixedLen > 0) d = r.Bytes(fixedLen);
            else if (t == 0xE7 || t == 0xEF || t == 0xA5 || t == 0xAD)
            {
                int max = r.U16();
                if (t == 0xE7 || t == 0xEF) r.Bytes(5); // collation
                if (max == 0xFFFF) d = r.Plp();
                else { int n = r.U16(); d = n == 0xFFFF ? null : r.Bytes(n); }
            }
            else if (t == 0x22 || t == 0x63) // image, ntext (SqlClient sends a long statement as ntext)
            {
                r.I32();
                if (t == 0x63) r.Bytes(5);
                int n = r.I32();
                d = n < 0 ? null : r.Bytes(n);
            }
            else
            {
                r.U8();
                if (t == 0x6A || t == 0x6C) { r.U8(); scale = r.U8(); }
                int n = r.U8();
                d = n == 0 ? null : r.Bytes(n);
            }
            if (d == null) return DBNull.Value;
            switch (t)
            {
                case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                    return d.Length == 1 ? d[0] : d.Length == 2 ? BitConverter.ToInt16(d, 0) : d.Length == 4 ? BitConverter.ToInt32(d, 0) : BitConverter.ToInt64(d, 0);
                case 0x32: case 0x68: return d[0] != 0 ? 1L : 0L;
                case 0x3B: case 0x3E: case 0x6D: return d.Length == 4 ? BitConverter.ToSingle(d, 0) : BitConverter.ToDouble(d, 0);
                case 0x24: return new Guid(d).ToString();
                case 0x3D: case 0x6F:
                    var dt = Base.AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(BitConverter.ToUInt32(d, 4) / 0.3);
                    return dt.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                case 0x6A: case 0x6C:
                    var m = new byte[17];
                    Buffer.BlockCopy(d, 0, m, 0, d.Length);
                    return (double)new decimal(BitConverter.ToInt32(m, 1), BitConverter.ToInt32(m, 5), BitConverter.ToInt32(m, 9), m[0] == 0, (byte)scale);
                case 0xE7: case 0xEF: case 0x63: return Encoding.Unicode.GetString(d);
                case 0xA5: case 0xAD: case 0x22: return d;
            }
            throw new NotSupportedException("TDS type 0x" + t.ToString("X2") + " is not supported by this stand-in");
        }
    }

    /// <summary>One client connection: reads requests, answers each with the tokens SqlClient expects.</summary>
    class Session
    {
        readonly TcpClient client;
        readonly Stream net;
        readonly string dbPath;
        Db db;
        int packetSize = 4096;
        byte packetId;
        long tranId;

        public Session(TcpClient client, string dbPath)
        {
            this.client = client;
            net = client.GetStream();
            this.dbPath = dbPath;
        }

        public void Run()
        {
            try
            {
                byte type, status;
                byte[] msg;
                while ((msg = Receive(out type, out status)) != null)
                {
                    var w = new Wr();
                    Handle(type, status, msg, w);
                    Send(w.ToArray());
                }
            }
            catch (IOException) { } // client gone
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally
            {
                if (db != null) db.Dispose(); // an open transaction rolls back
                client.Close();
            }
        }

        void Handle(byte type, byte status, byte[] msg, Wr w)
        {
            switch (type)
            {
                case 0x12: // PRELOGIN: version 11.0, encryption not supported, no instance, no MARS
                    w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 11, 0, 0x0B, 0xB8, 0, 0, 2, 0, 0 });
                    break;
                case 0x10: // LOGIN7: any login is accepted
                    int size = BitConverter.ToInt32(msg, 8);
                    int dbOff = BitConverter.ToUInt16(msg, 68), dbLen = BitConverter.ToUInt16(msg, 70);
                    db = new Db(dbPath);
                    // Any database name is accepted and reported as current, yet every session
                    // opens the same SQLite file; SQL Server switches to the named database and
                    // refuses the login if that database does not exist.
                    w.EnvChange(1, dbLen > 0 ? Encoding.Unicode.GetString(msg, dbOff, dbLen * 2) : "master", "master");
                    w.EnvChange(7, Wr.Collation, new byte[0], false);
                    w.LoginAck();
                    if (size >= 512) { w.EnvChange(4, size.ToString(), packetSize.ToString()); packetSize = size; }
                    w.Done(0xFD, 0, 0, 0);
                    break;
                case 0x01: // SQL batch
                    // Only an open transaction is undone here, whereas SQL Server's reset also
                    // clears other session state, such as SET options and temporary tables.
                    if ((status & 0x08) != 0) db.Rollback(); // a pooled connection comes back reset
                    var rb = new Rd(msg, BitConverter.ToInt32(msg, 0));
                    Exec(rb.Str((msg.Length - rb.Pos) / 2), null, w, false);
                    break;
                case 0x03: // RPC: sp_executesql
                    if ((status & 0x08) != 0) db.Rollback();
                    Rpc(new Rd(msg, BitConverter.ToInt32(msg, 0)), w);
                    break;
                case 0x0E: // transaction manager request
                    if ((status & 0x08) != 0) db.Rollback();
                    Transaction(new Rd(msg, BitConverter.ToInt32(msg, 0)), w);
                    break;
                case 0x06: // attention: every request has been answered in full already
                    w.Done(0xFD, 0x20, 0, 0);
                    break;
                default:
                    throw new InvalidDataException("TDS packet type 0x" + type.ToString("X2") + " is not supported by this stand-in");
            }
        }

        void Rpc(Rd r, Wr w)
        {
            int len = r.U16();
            string proc = len == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Str(len);
            r.U16(); // option flags
            var ps = new List<KeyValuePair<string, object>>();
            try
            {
                if (!proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
                    throw new NotSupportedException("procedure " + proc + " is not supported by this stand-in");
                while (!r.End)
                {
                    string name = r.Str(r.U8());
                    // The status flags are skipped, so an output parameter is read like an input
                    // and no value comes back for it; SQL Server returns output parameters in
                    // RETURNVALUE tokens.
                    r.U8(); // status flags
                    ps.Add(new KeyValuePair<string, object>(name, Wr.Param(r)));
                }
            }
            catch (Exception e)
            {
                w.Error(e);
                w.Done(0xFE, 2, 0, 0);
                return;
            }
            Exec((string)ps[0].Value, ps.Skip(2).ToList(), w, true);
        }

        void Exec(string sql, List<KeyValuePair<string, object>> ps, Wr w, bool rpc)
        {
            long lastDone = -1;
            bool failed = false;
            foreach (var stmt in Db.Split(sql))
            {
                try
                {
                    var res = db.Run(stmt, ps);
                    if (res.Cols != null)
                    {
                        w.ColMetadata(res.Cols);
                        foreach (var row in res.Rows) w.Row(res.Cols, row);
                    }
                    lastDone = w.BaseStream.Position;
                    w.Done(rpc ? (byte)0xFF : (byte)0xFD, 0x01 | (res.Count >= 0 ? 0x10 : 0), res.Cols != null ? 0xC1 : 0, Math.Max(res.Count, 0));
                }
                catch (Exception e)
                {
                    w.Error(e);
                    failed = true;
                    // The batch stops at the first failing statement, whereas SQL Server goes on
                    // with the next statement after many statement-level errors, such as a
                    // constraint violation.
                    break;
                }
            }
            if (rpc)
            {
                w.Write((byte)0x79); w.Write(failed ? 1 : 0); // return status
                w.Done(0xFE, failed ? 2 : 0, 0, 0);
            }
            else if (failed || lastDone < 0) w.Done(0xFD, failed ? 2 : 0, 0, 0);
            else { w.Flush(); ((MemoryStream)w.BaseStream).GetBuffer()[lastDone + 1] &= 0xFE; } // the last statement's DONE ends the batch
        }

        void Transaction(Rd r, Wr w)
        {
            int request = r.U16();
            try
            {
                var desc = BitConverter.GetBytes(tranId);
                switch (request)
                {
                    // Begin reads neither an isolation level nor a transaction name from the
                    // request, so every transaction is SQLite's BEGIN IMMEDIATE, whereas SQL
                    // Server applies the isolation level that the request asks for.
                    case 5: db.Begin(); w.EnvChange(8, BitConverter.GetBytes(++tranId), new byte[0], false); break;
                    case 7: db.Commit(); w.EnvChange(9, new byte[0], desc, false); break;
                    case 8: db.Rollback(); w.EnvChange(10, new byte[0], desc, false); break;
                    default: throw new NotSupportedException("transaction request " + request + " is not supported by this stand-in");
                }
                w.Done(0xFD, 0, 0, 0);
            }
            catch (Exception e)
            {
                w.Error(e);
                w.Done(0xFD, 2, 0, 0);
            }
        }

        byte[] Receive(out byte type, out byte status)
        {
            var ms = new MemoryStream();
            type = status = 0;
            while (true)
            {
                var h = ReadExact(8);
                if (h == null) return null;
                if (ms.Length == 0) { type = h[0]; status = h[1]; }
                var body = ReadExact((h[2] << 8 | h[3]) - 8);
                if (body == null) return null;
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }

        byte[] ReadExact(int n)
        {
            var b = new byte[n];
            for (int got = 0, k; got < n; got += k)
                if ((k = net.Read(b, got, n - got)) <= 0) return null;
            return b;
        }

        void Send(byte[] data)
        {
            int off = 0;
            do
            {
                int n = Math.Min(packetSize - 8, data.Length - off);
                bool last = off + n >= data.Length;
                // Every packet header carries SPID 0, whereas SQL Server puts the session's
                // process id there.
                net.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, ++packetId, 0 }, 0, 8);
                net.Write(data, off, n);
                off += n;
            } while (off < data.Length);
            net.Flush();
        }
    }
}
