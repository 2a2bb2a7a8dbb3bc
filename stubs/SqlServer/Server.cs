// Stand-in for Microsoft SQL Server: a small server that speaks TDS 7.4 on 127.0.0.1, so that the suite's
// unchanged System.Data.SqlClient code (and the sqloledb provider of the ADODB stand-in) logs in, runs SQL
// batches and parameterised commands (RPC sp_executesql), and reads result sets, row counts and errors.
// The work is handed to SQLite (Microsoft.Data.Sqlite): one file <database>.db per database in the data
// folder; the session's database is the login's Initial Catalog (default master), changed by USE.
// Only the T-SQL that the suite sends is translated (Tsql.cs). No encryption, any login is accepted.
// Settings: port = argument --port N or variable SQLSTUB_PORT (default 14330);
//           data folder = argument --data DIR or variable SQLSTUB_DATA (default <temp>/sqlstub).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    static class Program
    {
        static void Main(string[] args)
        {
            string Setting(string arg, string variable, string fallback)
            {
                int i = Array.IndexOf(args, arg);
                return i >= 0 && i + 1 < args.Length ? args[i + 1] : Environment.GetEnvironmentVariable(variable) ?? fallback;
            }
            int port = int.Parse(Setting("--port", "SQLSTUB_PORT", "14330"));
            Databases.Folder = Path.GetFullPath(Setting("--data", "SQLSTUB_DATA", Path.Combine(Path.GetTempPath(), "sqlstub")));
            Directory.CreateDirectory(Databases.Folder);
            // master here is an empty SQLite file, with none of SQL Server's own system tables.
            if (Databases.Find("master") == null) Databases.Create("master");
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port + ", data in " + Databases.Folder);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                // A reply written in parts goes out at once; with Nagle's algorithm each part after the first
                // waited for the client's delayed ACK (about 40 ms a query).
                client.NoDelay = true;
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    // One SQLite file per database.
    static class Databases
    {
        public static string Folder;
        static readonly object gate = new object();

        public static IEnumerable<string> Names() =>
            Directory.GetFiles(Folder, "*.db").Select(Path.GetFileNameWithoutExtension).OrderBy(n => n);

        public static string Find(string name) =>
            Directory.GetFiles(Folder, "*.db").FirstOrDefault(f =>
                string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));

        public static void Create(string name)
        {
            lock (gate)
            {
                if (Find(name) != null)
                    throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                if (name.Length == 0 || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                    throw new SqlError(102, "Incorrect syntax near '" + name + "'.");
                using (var c = Open(Path.Combine(Folder, name + ".db")))
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "PRAGMA journal_mode=WAL";
                    cmd.ExecuteNonQuery();
                }
            }
        }

        public static SqliteConnection Open(string file)
        {
            var b = new SqliteConnectionStringBuilder { DataSource = file, Pooling = false, DefaultTimeout = 30 };
            var c = new SqliteConnection(b.ToString());
            c.Open();
            return c;
        }
    }

    // One client connection: reads TDS messages, answers each with a tabular result.
    class Session
    {
        const int PacketSize = 4096;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        enum Kind { Text, Int, BigInt, Float, Bit, DateTime }

        readonly TcpClient client;
        readonly Stream net;
        readonly MemoryStream outBuf = new MemoryStream();
        readonly BinaryWriter w;
        readonly HashSet<string> attached = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        SqliteConnection db;
        string dbName, loginDb;
        byte packetId;

        public Session(TcpClient client)
        {
            this.client = client;
            net = client.GetStream();
            w = new BinaryWriter(outBuf, Encoding.Unicode);
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte[] msg = Receive(out byte type, out byte status);
                    if (msg == null) break;
                    try
                    {
                        // On a connection reset, the only thing restored is the login's database.
                        // SQL Server's reset of a pooled connection also drops temporary tables
                        // and restores SET options.
                        if ((status & 0x08) != 0 && loginDb != null && !Same(dbName, loginDb)) Use(loginDb); // pooled connection reset
                        switch (type)
                        {
                            case 0x12: PreLogin(); break;
                            case 0x10: if (!Login(msg)) { Send(); return; } break;
                            case 0x01: int skip = (int)BitConverter.ToUInt32(msg, 0);
                                Batch(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), null, false); break;
                            case 0x03: Rpc(msg); break;
                            case 0x06: Done(0xFD, 0x20, 0, 0); break; // attention: the request has already been answered
                            // Transaction manager requests (type 0x0E) land here and get an error,
                            // whereas SQL Server runs them. SqlClient sends these for
                            // SqlConnection.BeginTransaction.
                            default: throw new SqlError(0, "TDS message type " + type + " is not supported by the stand-in.");
                        }
                    }
                    catch (Exception e) when (!(e is IOException || e is SocketException))
                    {
                        w.Flush();
                        outBuf.SetLength(0);
                        Error(e is SqlError se ? se.Number : 50000, e.Message);
                        Done(0xFD, 2, 0, 0);
                    }
                    Send();
                }
            }
            catch (Exception) { } // the client went away
            finally
            {
                db?.Dispose();
                client.Close();
            }
        }

        static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        // ---- packets ----
        byte[] Receive(out byte type, out byte status)
        {
            var body = new MemoryStream();
            var head = new byte[8];
            type = status = 0;
            bool first = true;
            do
            {
                if (!ReadFull(head)) return null;
                if (first) { type = head[0]; status = head[1]; first = false; }
                var part = new byte[(head[2] << 8 | head[3]) - 8];
                if (!ReadFull(part)) return null;
                body.Write(part, 0, part.Length);
            } while ((head[1] & 1) == 0);
            return body.ToArray();
        }

        bool ReadFull(byte[] b)
        {
            for (int n = 0, r; n < b.Length; n += r)
                if ((r = net.Read(b, n, b.Length - n)) == 0) return false;
            return true;
        }

        void Send()
        {
            w.Flush();
            byte[] data = outBuf.ToArray();
            outBuf.SetLength(0);
            int offset = 0;
            do
            {
                int n = Math.Min(PacketSize - 8, data.Length - offset);
                bool last = offset + n == data.Length;
                // The SPID bytes and the window byte of each header stay 0, where SQL Server puts
                // the session's process id in the SPID.
                var head = new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, ++packetId, 0 };
                net.Write(head, 0, 8);
                net.Write(data, offset, n);
                offset += n;
            } while (offset < data.Length);
        }

        // ---- tokens ----
        void Token(byte token, Action<BinaryWriter> body)
        {
            var ms = new MemoryStream();
            var bw = new BinaryWriter(ms, Encoding.Unicode);
            body(bw);
            bw.Flush();
            w.Write(token);
            w.Write((ushort)ms.Length);
            w.Write(ms.ToArray());
        }

        static void BVarChar(BinaryWriter bw, string s) { bw.Write((byte)s.Length); bw.Write(Encoding.Unicode.GetBytes(s)); }

        void Done(byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token); w.Write(status); w.Write(curCmd); w.Write(count);
        }

        void Error(int number, string message, byte severity = 16) => Token(0xAA, bw =>
        {
            // The state is always 1, the server name a fixed string, the procedure name empty and
            // the line number always 1. SQL Server reports its instance name and the line of the
            // batch that failed.
            bw.Write(number); bw.Write((byte)1); bw.Write(severity);
            bw.Write((ushort)message.Length); bw.Write(Encoding.Unicode.GetBytes(message));
            BVarChar(bw, "SQLSTANDIN"); BVarChar(bw, ""); bw.Write(1);
        });

        void EnvChange(byte type, string value, string old) => Token(0xE3, bw => { bw.Write(type); BVarChar(bw, value); BVarChar(bw, old); });

        // ---- login ----
        void PreLogin()
        {
            // VERSION, ENCRYPTION (2 = not supported: no TLS at all), INSTOPT, MARS (off)
            byte[] head = { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF };
            w.Write(head);
            w.Write(new byte[] { 15, 0, 0x07, 0xD0, 0, 0, 2, 0, 0 });
        }

        bool Login(byte[] d)
        {
            string Field(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
            string user = (d[25] & 0x80) != 0 ? "(Windows)" : Field(40);
            string database = Field(68);
            loginDb = database.Length == 0 ? "master" : database;
            try { Use(loginDb); }
            catch (SqlError)
            {
                Error(4060, "Cannot open database \"" + loginDb + "\" requested by the login. The login failed.", 11);
                Error(18456, "Login failed for user '" + user + "'.", 14);
                Done(0xFD, 2, 0, 0);
                return false;
            }
            Token(0xE3, bw => { bw.Write((byte)7); bw.Write((byte)5); bw.Write(Collation); bw.Write((byte)0); });
            Token(0xAD, bw => { bw.Write((byte)1); bw.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(bw, "Microsoft SQL Server"); bw.Write(new byte[] { 15, 0, 0x07, 0xD0 }); });
            // The packet size is always 4096, whatever size the login asked for. SQL Server takes
            // the size that the client requests.
            EnvChange(4, PacketSize.ToString(), PacketSize.ToString());
            Done(0xFD, 0, 0, 0);
            return true;
        }

        // Makes name the session's database (the SQLite file that is "main").
        void Use(string name)
        {
            string file = Databases.Find(name) ?? throw NoDatabase(name);
            string old = dbName ?? "";
            db?.Dispose();
            attached.Clear();
            db = Databases.Open(file);
            dbName = Path.GetFileNameWithoutExtension(file);
            // sys.objects here lists only tables and views, with just name, type and type_desc.
            // sys.databases has only name and database_id, refilled by Execute before each
            // statement that reads it. SQL Server's views hold every kind of object and many more
            // columns.
            Run("CREATE TEMP VIEW sys_objects AS SELECT name COLLATE NOCASE AS name, " +
                "CASE type WHEN 'view' THEN 'V' ELSE 'U' END AS type, CASE type WHEN 'view' THEN 'VIEW' ELSE 'USER_TABLE' END AS type_desc " +
                "FROM main.sqlite_master WHERE type IN ('table','view'); " +
                "CREATE TEMP TABLE sys_databases (name TEXT COLLATE NOCASE, database_id INTEGER)");
            EnvChange(1, dbName, old);
        }

        static SqlError NoDatabase(string name) =>
            new SqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");

        void Run(string sql, params (string, object)[] prms)
        {
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = sql;
                foreach (var (n, v) in prms) cmd.Parameters.AddWithValue(n, v);
                cmd.ExecuteNonQuery();
            }
        }

        // Schema name under which database name is reached from this session (three-part names).
        string Schema(string name)
        {
            if (Same(name, dbName)) return "main";
            if (!attached.Contains(name))
            {
                Run("ATTACH DATABASE @file AS " + Tsql.Bracket(name), ("@file", Databases.Find(name) ?? throw NoDatabase(name)));
                attached.Add(name);
            }
            return Tsql.Bracket(name);
        }

        // ---- requests ----
        void Rpc(byte[] d)
        {
            int p = (int)BitConverter.ToUInt32(d, 0);
            int nameLength = BitConverter.ToUInt16(d, p); p += 2;
            string proc;
            // Of the procedures sent by number, only 10 (sp_executesql) is known. Any other number
            // becomes a name such as #n and is refused below, while SQL Server runs its other
            // numbered system procedures.
            if (nameLength == 0xFFFF) { proc = BitConverter.ToUInt16(d, p) == 10 ? "sp_executesql" : "#" + BitConverter.ToUInt16(d, p); p += 2; }
            else { proc = Encoding.Unicode.GetString(d, p, nameLength * 2); p += nameLength * 2; }
            p += 2; // option flags
            var args = new List<(string, object)>();
            while (p < d.Length && d[p] != 0xFF && d[p] != 0x80)
            {
                int n = d[p++];
                string name = Encoding.Unicode.GetString(d, p, n * 2);
                p += n * 2 + 1; // name, status flags
                args.Add((name, ReadValue(d, ref p)));
            }
            if (!Same(proc, "sp_executesql") || args.Count == 0 || !(args[0].Item2 is string sql))
            {
                Error(2812, "Could not find stored procedure '" + proc + "'.");
                Done(0xFE, 2, 0, 0);
                return;
            }
            // The second argument, the parameter declaration, is skipped unread. Values therefore
            // bind by name without being checked against it, and output parameters never come
            // back, whereas SQL Server checks each value against the declaration.
            Batch(sql, args.Skip(2).ToList(), true);
        }

        // Reads one RPC parameter (TYPE_INFO and value) as a value that SQLite stores.
        static object ReadValue(byte[] d, ref int p)
        {
            byte type = d[p++];
            switch (type)
            {
                case 0x26: case 0x6D: case 0x68: case 0x6F: case 0x6E: case 0x24: case 0x6A: case 0x6C:
                {
                    p++; // maximum length
                    int scale = 0;
                    if (type == 0x6A || type == 0x6C) { scale = d[p + 1]; p += 2; }
                    int n = d[p++];
                    int at = p;
                    p += n;
                    if (n == 0) return DBNull.Value;
                    switch (type)
                    {
                        case 0x26: return n == 1 ? d[at] : n == 2 ? BitConverter.ToInt16(d, at) : n == 4 ? BitConverter.ToInt32(d, at) : BitConverter.ToInt64(d, at);
                        case 0x6D: return n == 4 ? BitConverter.ToSingle(d, at) : BitConverter.ToDouble(d, at);
                        case 0x68: return d[at] != 0 ? 1 : 0;
                        case 0x24: return new Guid(new ReadOnlySpan<byte>(d, at, 16)).ToString();
                        case 0x6E: return (n == 4 ? BitConverter.ToInt32(d, at) : (long)BitConverter.ToInt32(d, at) << 32 | BitConverter.ToUInt32(d, at + 4)) / 10000.0;
                        case 0x6F:
                            var date = n == 4
                                ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, at)).AddMinutes(BitConverter.ToUInt16(d, at + 2))
                                : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, at + 4) * 10 / 3.0));
                            return Tsql.DateText(date);
                        default:
                            var magnitude = new BigInteger(new ReadOnlySpan<byte>(d, at + 1, n - 1), isUnsigned: true);
                            return (d[at] == 1 ? 1 : -1) * (double)magnitude / Math.Pow(10, scale);
                    }
                }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = BitConverter.ToUInt16(d, p); p += 2;
                    bool text = type != 0xA5 && type != 0xAD;
                    if (text) p += 5; // collation
                    byte[] raw = null;
                    if (max == 0xFFFF)
                    {
                        ulong total = BitConverter.ToUInt64(d, p); p += 8;
                        if (total != ulong.MaxValue)
                        {
                            var ms = new MemoryStream();
                            for (int n; (n = (int)BitConverter.ToUInt32(d, p)) != 0; p += n) { p += 4; ms.Write(d, p, n); }
                            p += 4;
                            raw = ms.ToArray();
                        }
                    }
                    else
                    {
                        int n = BitConverter.ToUInt16(d, p); p += 2;
                        if (n != 0xFFFF) { raw = new byte[n]; Array.Copy(d, p, raw, 0, n); p += n; }
                    }
                    if (raw == null) return DBNull.Value;
                    if (!text) return raw;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                }
                default:
                    throw new SqlError(8016, "The stand-in does not read parameters of TDS type 0x" + type.ToString("X2") + ".");
            }
        }

        // Runs the statements of a batch (or of an sp_executesql call) one by one.
        void Batch(string sql, List<(string, object)> prms, bool rpc)
        {
            var statements = Tsql.Split(sql);
            byte done = rpc ? (byte)0xFF : (byte)0xFD;
            for (int i = 0; i < statements.Count; i++)
            {
                bool more = rpc || i < statements.Count - 1;
                try
                {
                    var (curCmd, count) = Execute(statements[i], prms);
                    Done(done, (ushort)((more ? 1 : 0) | (count >= 0 ? 0x10 : 0)), curCmd, Math.Max(count, 0));
                }
                catch (Exception e) when (e is SqlError || e is SqliteException)
                {
                    var (number, message) = e is SqliteException se ? Tsql.Message(se) : (((SqlError)e).Number, e.Message);
                    Error(number, message);
                    Done(rpc ? (byte)0xFE : (byte)0xFD, 2, 0, 0);
                    return;
                }
            }
            if (rpc)
            {
                w.Write((byte)0x79); w.Write(0); // RETURNSTATUS 0
                Done(0xFE, 0, 0, 0);
            }
            else if (statements.Count == 0) Done(0xFD, 0, 0, 0);
        }

        // Runs one statement and writes its result set; returns the DONE command and row count (-1: none).
        (ushort, long) Execute(string statement, List<(string, object)> prms)
        {
            var m = Regex.Match(statement, @"^\s*(create\s+database|use)\s+(\[[^\]]+\]|[\w-]+)\s*$", RegexOptions.IgnoreCase);
            if (m.Success)
            {
                string name = Tsql.Unbracket(m.Groups[2].Value);
                if (m.Groups[1].Value.StartsWith("use", StringComparison.OrdinalIgnoreCase)) Use(name);
                else Databases.Create(name);
                return (0, -1);
            }
            string sql = Tsql.ToSqlite(statement, Schema);
            if (sql == null) return (0, -1);
            if (sql.Contains("temp.sys_databases"))
            {
                Run("DELETE FROM temp.sys_databases");
                int id = 0;
                foreach (var name in Databases.Names()) Run("INSERT INTO temp.sys_databases VALUES (@n, @i)", ("@n", name), ("@i", ++id));
            }
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = sql;
                if (prms != null)
                    foreach (var (n, v) in prms) cmd.Parameters.AddWithValue(n, v);
                using (var r = cmd.ExecuteReader())
                {
                    if (r.FieldCount == 0)
                        return Regex.IsMatch(statement, @"^\s*(insert|update|delete)\b", RegexOptions.IgnoreCase) ? ((ushort)0xC3, r.RecordsAffected) : ((ushort)0, -1L);
                    var declared = new string[r.FieldCount];
                    for (int i = 0; i < declared.Length; i++)
                        try { declared[i] = r.GetDataTypeName(i); } catch (InvalidOperationException) { }
                    var rows = new List<object[]>();
                    while (r.Read())
                    {
                        var row = new object[r.FieldCount];
                        r.GetValues(row);
                        rows.Add(row);
                    }
                    WriteResult(r, declared, rows);
                    return (0xC1, rows.Count);
                }
            }
        }

        // ---- result sets ----
        static Kind KindOf(string declared, List<object[]> rows, int column)
        {
            string t = (declared ?? "").ToLowerInvariant();
            var values = rows.Select(row => row[column]).Where(v => !(v is DBNull));
            bool fitsInt = values.All(v => !(v is long l) || (l >= int.MinValue && l <= int.MaxValue));
            if (Regex.IsMatch(t, "char|text|clob|guid")) return Kind.Text;
            if (t == "bit") return Kind.Bit;
            if (t.Contains("date") || t.Contains("time")) return Kind.DateTime;
            if (t == "bigint") return Kind.BigInt;
            if (t.Contains("int")) return fitsInt ? Kind.Int : Kind.BigInt;
            if (Regex.IsMatch(t, "float|real|double|dec|num|money")) return Kind.Float;
            object first = values.FirstOrDefault();
            return first is long ? (fitsInt ? Kind.Int : Kind.BigInt) : first is double ? Kind.Float : Kind.Text;
        }

        void WriteResult(SqliteDataReader r, string[] declared, List<object[]> rows)
        {
            var kinds = Enumerable.Range(0, r.FieldCount).Select(i => KindOf(declared[i], rows, i)).ToArray();
            w.Write((byte)0x81);
            w.Write((ushort)kinds.Length);
            for (int i = 0; i < kinds.Length; i++)
            {
                w.Write(0); // user type
                w.Write((ushort)1); // nullable
                switch (kinds[i])
                {
                    // Every text column goes out as nvarchar(max) whatever its declared length,
                    // where SQL Server describes the declared type and length.
                    case Kind.Text: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break; // nvarchar(max)
                    case Kind.Int: w.Write((byte)0x26); w.Write((byte)4); break;
                    case Kind.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
                    // Decimal, numeric and money columns come back as float (8-byte double), not
                    // as SQL Server's decimal and money types.
                    case Kind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                    case Kind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                    case Kind.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                }
                BVarChar(w, r.GetName(i));
            }
            foreach (var row in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < kinds.Length; i++) WriteValue(kinds[i], row[i]);
            }
        }

        void WriteValue(Kind kind, object v)
        {
            var inv = CultureInfo.InvariantCulture;
            string s = v is DBNull ? null : Convert.ToString(v, inv);
            switch (kind)
            {
                case Kind.Text:
                    if (s == null) { w.Write(ulong.MaxValue); return; }
                    byte[] b = Encoding.Unicode.GetBytes(s);
                    w.Write((ulong)b.Length);
                    if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                    w.Write(0);
                    return;
                case Kind.Int:
                case Kind.BigInt:
                    if (s == null || !double.TryParse(s, NumberStyles.Float, inv, out double n)) { w.Write((byte)0); return; }
                    if (kind == Kind.Int) { w.Write((byte)4); w.Write((int)n); } else { w.Write((byte)8); w.Write((long)n); }
                    return;
                case Kind.Float:
                    if (s == null || !double.TryParse(s, NumberStyles.Float, inv, out double f)) { w.Write((byte)0); return; }
                    w.Write((byte)8); w.Write(f);
                    return;
                case Kind.Bit:
                    bool isNumber = double.TryParse(s, NumberStyles.Float, inv, out double x);
                    if (s == null || !(bool.TryParse(s, out bool bit) || isNumber)) { w.Write((byte)0); return; }
                    w.Write((byte)1); w.Write((byte)(bit || (isNumber && x != 0) ? 1 : 0));
                    return;
                case Kind.DateTime:
                    if (s == null || !(DateTime.TryParse(s, inv, DateTimeStyles.None, out DateTime t) || DateTime.TryParse(s, out t))) { w.Write((byte)0); return; }
                    w.Write((byte)8);
                    w.Write((t.Date - new DateTime(1900, 1, 1)).Days);
                    w.Write((uint)Math.Min(25919999, Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3)));
                    return;
            }
        }
    }
}
