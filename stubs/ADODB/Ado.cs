// Stand-in for ADO and ADOX (the COM classes ADODB.Connection, ADODB.Recordset, ADOX.Catalog, ADOX.Table) that
// the suite creates late-bound with CreateObject; under Mono, CreateObject finds these classes by their ProgId.
// Only the members the suite calls. Provider sqloledb hands on to System.Data.SqlClient (so to SQL Server or to
// its stand-in in stubs/SqlServer); any other provider (Microsoft.Jet.OLEDB.4.0) fails as ADO does when the
// provider is not installed. A recordset holds all its rows; AddNew/Update inserts into the table the
// recordset was opened on. Errors are COMExceptions with ADO's HRESULTs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace ADODB
{
    static class Ado
    {
        internal static COMException Error(uint hresult, string message) => new COMException(message, unchecked((int)hresult));
        internal static COMException Error(SqlException e, uint hresult = 0x80040E14) => Error(hresult, e.Errors.Count > 0 ? e.Errors[0].Message : e.Message);
        internal static int Number(object o) => o is IConvertible && !(o is string) ? Convert.ToInt32(o) : 0;
        internal static COMException Closed() => Error(0x800A0E78, "Operation is not allowed when the object is closed.");
    }

    [ComVisible(true), ProgId("ADODB.Connection")]
    public class Connection
    {
        internal SqlConnection Sql;

        public string ConnectionString { get; set; } = "";
        public string Provider { get; set; } = "MSDASQL";
        public int CursorLocation { get; set; } = 2;
        public int State => Sql != null ? 1 : 0;

        public void Open(object ConnectionString = null, object UserID = null, object Password = null, object Options = null)
        {
            if (ConnectionString is string text && text.Length > 0) this.ConnectionString = text;
            var provider = Regex.Match(this.ConnectionString, @"(?:^|;)\s*provider\s*=\s*([^;]*)", RegexOptions.IgnoreCase);
            if (provider.Success) Provider = provider.Groups[1].Value.Trim();
            if (!Regex.IsMatch(Provider, @"^(sqloledb|sqlncli|msoledbsql)", RegexOptions.IgnoreCase))
                throw Ado.Error(0x800A0E7A, "Provider cannot be found. It may not be properly installed.");
            var keys = new DbConnectionStringBuilder { ConnectionString = this.ConnectionString };
            keys.Remove("Provider");
            if (UserID is string user) keys["User ID"] = user;
            if (Password is string password) keys["Password"] = password;
            var sql = new SqlConnection(keys.ConnectionString);
            try { sql.Open(); }
            catch (SqlException e) { throw Ado.Error(e, 0x80004005); }
            Sql = sql;
        }

        /// <summary>
        /// RecordsAffected is never filled in and CommandText always runs as SQL text, unlike ADO,
        /// which reports the affected count through RecordsAffected and honours command-type
        /// options such as a bare table name.
        /// </summary>
        public Recordset Execute(string CommandText, object RecordsAffected = null, object Options = null)
        {
            var rs = new Recordset();
            rs.Run(CommandText, this);
            return (Ado.Number(Options) & 128) != 0 ? null : rs;
        }

        public void Close()
        {
            Sql?.Close();
            Sql = null;
        }
    }

    [ComVisible(true), ProgId("ADODB.Recordset")]
    public class Recordset
    {
        internal List<string> names = new List<string>();
        internal List<Type> types = new List<Type>();
        internal List<object[]> rows = new List<object[]>();
        internal int position;
        internal object[] added;       // the row that AddNew started, until Update or CancelUpdate
        internal bool[] set;
        string table;

        public object ActiveConnection { get; set; }
        public int CursorType { get; set; }
        public int LockType { get; set; } = 1;
        public int CursorLocation { get; set; } = 2;
        public int State { get; private set; }
        public Fields Fields => State == 1 ? new Fields(this) : throw Ado.Closed();

        public object this[object Index]
        {
            get => Fields[Index];
            set => Fields[Index].Value = value;
        }

        public bool EOF => State == 1 ? added == null && position >= rows.Count : throw Ado.Closed();
        public bool BOF => State == 1 ? added == null && (position < 0 || rows.Count == 0) : throw Ado.Closed();
        /// <summary>
        /// Gives the loaded row count whatever the cursor type, unlike ADO, which gives -1 for a
        /// forward-only server-side cursor.
        /// </summary>
        public int RecordCount => State == 1 ? rows.Count : throw Ado.Closed();

        public void Open(object Source = null, object ActiveConnection = null, object CursorType = null, object LockType = null, object Options = null)
        {
            if (State == 1) throw Ado.Error(0x800A0E79, "Operation is not allowed when the object is open.");
            if (ActiveConnection != null) this.ActiveConnection = ActiveConnection;
            if (this.ActiveConnection is string text)
            {
                var cn = new Connection();
                cn.Open(text);
                this.ActiveConnection = cn;
            }
            if (CursorType is IConvertible) this.CursorType = Ado.Number(CursorType);
            if (LockType is IConvertible) this.LockType = Ado.Number(LockType);
            Run(Source as string, this.ActiveConnection as Connection);
        }

        // Runs sql; a result set opens this recordset. Returns the rows affected.
        internal int Run(string sql, Connection cn)
        {
            if (cn == null || cn.Sql == null)
                throw Ado.Error(0x800A0E7D, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.");
            try
            {
                using (var cmd = new SqlCommand(sql, cn.Sql))
                using (var r = cmd.ExecuteReader())
                {
                    // Only the first result set of a batch is loaded; ADO reaches the others
                    // through NextRecordset, which this stub lacks.
                    if (r.FieldCount == 0) return r.RecordsAffected;
                    ActiveConnection = cn;
                    names = Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToList();
                    types = Enumerable.Range(0, r.FieldCount).Select(r.GetFieldType).ToList();
                    rows = new List<object[]>();
                    while (r.Read())
                    {
                        var row = new object[r.FieldCount];
                        r.GetValues(row);
                        rows.Add(row);
                    }
                }
            }
            catch (SqlException e) { throw Ado.Error(e); }
            var from = Regex.Match(sql, @"\bfrom\s+((?:\[[^\]]*\]|[^\s\[\],;()])+)", RegexOptions.IgnoreCase);
            table = from.Success ? from.Groups[1].Value : null;
            position = 0;
            added = null;
            State = 1;
            return -1;
        }

        public void MoveNext()
        {
            if (EOF) throw Ado.Error(0x800A0BCD, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.");
            position++;
        }

        public void AddNew()
        {
            // AddNew goes ahead whatever LockType says, unlike ADO, which refuses it on a
            // read-only recordset.
            if (State != 1) throw Ado.Closed();
            if (added != null) Update();
            added = new object[names.Count];
            set = new bool[names.Count];
        }

        // Inserts the row that AddNew started into the recordset's table, with the fields that were set.
        public void Update()
        {
            // Only a row begun by AddNew is written: a value set on an existing row changes just
            // the stub's copy and never reaches the server, unlike ADO, which writes an edited row
            // back on Update.
            if (added == null) return;
            var columns = Enumerable.Range(0, names.Count).Where(i => set[i]).ToList();
            string sql = columns.Count == 0 ? "INSERT INTO " + table + " DEFAULT VALUES"
                : "INSERT INTO " + table + " (" + string.Join(", ", columns.Select(i => "[" + names[i].Replace("]", "]]") + "]")) +
                  ") VALUES (" + string.Join(", ", columns.Select(i => "@p" + i)) + ")";
            try
            {
                using (var cmd = new SqlCommand(sql, ((Connection)ActiveConnection).Sql))
                {
                    foreach (int i in columns) cmd.Parameters.AddWithValue("@p" + i, added[i] ?? DBNull.Value);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (SqlException e) { throw Ado.Error(e); }
            rows.Add(added.Select(v => v ?? DBNull.Value).ToArray());
            position = rows.Count - 1;
            added = null;
        }

        public void CancelUpdate() => added = null;

        public void Close()
        {
            if (State != 1) throw Ado.Closed();
            State = 0;
            added = null;
        }
    }

    public class Fields : IEnumerable
    {
        readonly Recordset rs;
        internal Fields(Recordset rs) { this.rs = rs; }

        public int Count => rs.names.Count;

        public Field this[object Index]
        {
            get
            {
                int i = Index is string name ? rs.names.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                    : Convert.ToInt32(Index);
                if (i < 0 || i >= rs.names.Count)
                    throw Ado.Error(0x800A0CC1, "Item cannot be found in the collection corresponding to the requested name or ordinal.");
                return new Field(rs, i);
            }
        }

        public IEnumerator GetEnumerator() => Enumerable.Range(0, Count).Select(i => new Field(rs, i)).GetEnumerator();
    }

    public class Field
    {
        readonly Recordset rs;
        readonly int index;
        internal Field(Recordset rs, int index) { this.rs = rs; this.index = index; }

        public string Name => rs.names[index];

        public object Value
        {
            get => rs.added != null ? rs.added[index] ?? DBNull.Value : Current()[index];
            set
            {
                object v = Coerce(value is Field f ? f.Value : value, rs.types[index]);
                if (rs.added != null) { rs.added[index] = v; rs.set[index] = true; }
                else Current()[index] = v;
            }
        }

        object[] Current()
        {
            if (rs.State != 1) throw Ado.Closed();
            if (rs.EOF || rs.BOF) throw Ado.Error(0x800A0BCD, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.");
            return rs.rows[rs.position];
        }

        // The value in the column's type, as ADO converts it when a field is set.
        static object Coerce(object v, Type type)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (type.IsInstanceOfType(v)) return v;
            try { return type == typeof(string) ? Convert.ToString(v) : Convert.ChangeType(v, type); }
            catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException)
            {
                throw Ado.Error(0x800A0D5D, "Application uses a value of the wrong type for the current operation.");
            }
        }
    }
}

namespace ADOX
{
    [ComVisible(true), ProgId("ADOX.Catalog")]
    public class Catalog
    {
        public object ActiveConnection { get; set; }

        // Creating a database file is Jet's work, and no Jet provider is installed here.
        public void Create(string ConnectString)
        {
            var cn = new ADODB.Connection();
            cn.Open(ConnectString);
            cn.Close();
            throw ADODB.Ado.Error(0x800A0CB3, "Object or provider is not capable of performing requested operation.");
        }

        // The tables and views of the connection's database.
        public List<Table> Tables
        {
            get
            {
                // Every entry of sys.objects, stored procedures and constraints included, becomes
                // a Table here, unlike ADOX, whose Tables holds only tables and views.
                var rs = new ADODB.Recordset();
                rs.Open("select name, type from sys.objects", ActiveConnection);
                var list = new List<Table>();
                for (; !rs.EOF; rs.MoveNext())
                    list.Add(new Table { Name = (string)rs.Fields["name"].Value, Type = (string)rs.Fields["type"].Value == "V" ? "VIEW" : "TABLE" });
                return list;
            }
        }
    }

    [ComVisible(true), ProgId("ADOX.Table")]
    public class Table
    {
        public string Name { get; set; }
        public string Type { get; set; } = "TABLE";
    }
}
