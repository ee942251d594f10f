// Stand-in for SQL Server: the SQLite side of one client connection; runs each statement as sent (TOP n becomes LIMIT n) and types result columns from their declared SQLite types.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace MSSQLServer
{
    /// <summary>A result column: Kind i=int l=bigint b=bit f=float m=decimal d=datetime g=uniqueidentifier s=nvarchar x=varbinary; Size in bytes, -1 = max.</summary>
    class Col
    {
        public string Name;
        public char Kind;
        public int Size = -1;
        public byte Prec = 18, Scale;
    }

    class Result
    {
        public Col[] Cols;            // null: the statement returns no rows
        public List<object[]> Rows;
        public long Count = -1;       // rows read or changed; -1: no count
    }

    class Db : IDisposable
    {
        static readonly Regex Top = new Regex(@"^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s*(?:PERCENT\s+)?", RegexOptions.IgnoreCase);
        static readonly Regex Decl = new Regex(@"^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?");
        static readonly Regex Dml = new Regex(@"^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase);

        readonly SqliteConnection conn;
        bool inTran;

        public Db(string path)
        {
            conn = new SqliteConnection("Data Source=" + path);
            conn.Open();
            // Concurrent clients wait up to 8 s for each other's locks: less than the Connect Timeout (10 s) that
            // SqlClient gives a begin / commit request, so a wait that is too long ends as an error, not a broken connection.
            Plain("PRAGMA busy_timeout = 8000");
        }

        public void Dispose() { conn.Dispose(); }

        SqliteCommand Command(string sql)
        {
            var cmd = conn.CreateCommand();
            cmd.CommandText = sql;
            cmd.CommandTimeout = 0; // no retries of Mono.Data.Sqlite's own on top of the busy timeout
            return cmd;
        }

        void Plain(string sql)
        {
            using (var cmd = Command(sql)) cmd.ExecuteNonQuery();
        }

        // IMMEDIATE takes the write lock at once, so two transactions never deadlock on upgrading their locks.
        public void Begin() { Plain("BEGIN IMMEDIATE"); inTran = true; }
        public void Commit() { Plain("COMMIT"); inTran = false; }
        public void Rollback() { if (inTran) Plain("ROLLBACK"); inTran = false; }

        /// <summary>Statements of a batch, split at semicolons outside quotes, brackets and -- comments.</summary>
        public static IEnumerable<string> Split(string sql)
        {
            var sb = new StringBuilder();
            char q = '\0';
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (q != '\0') { if (c == q) q = '\0'; }
                else if (c == '\'' || c == '"') q = c;
                else if (c == '[') q = ']';
                else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') q = '\n';
                else if (c == ';')
                {
                    if (sb.ToString().Trim().Length > 0) yield return sb.ToString();
                    sb.Clear();
                    continue;
                }
                sb.Append(c);
            }
            if (sb.ToString().Trim().Length > 0) yield return sb.ToString();
        }

        public Result Run(string stmt, List<KeyValuePair<string, object>> ps)
        {
            var m = Top.Match(stmt);
            using (var cmd = Command(m.Success ? m.Groups[1].Value + stmt.Substring(m.Length) + " LIMIT " + m.Groups[2].Value : stmt))
            {
                foreach (var p in ps ?? new List<KeyValuePair<string, object>>()) cmd.Parameters.Add(new SqliteParameter(p.Key, p.Value));
                using (var r = cmd.ExecuteReader())
                {
                    if (r.FieldCount == 0) return new Result { Count = Dml.IsMatch(stmt) ? r.RecordsAffected : -1 };
                    var cols = Enumerable.Range(0, r.FieldCount).Select(i => FromDecl(r.GetName(i), r.GetDataTypeName(i))).ToArray();
                    var rows = new List<object[]>();
                    while (r.Read())
                    {
                        var row = new object[cols.Length];
                        for (int i = 0; i < cols.Length; i++)
                            row[i] = r.IsDBNull(i) ? null : cols[i].Kind == '\0' ? r.GetValue(i) : Read(r, i, cols[i].Kind);
                        rows.Add(row);
                    }
                    for (int i = 0; i < cols.Length; i++)
                    {
                        if (cols[i].Kind == '\0') Infer(cols[i], rows, i);
                        if (cols[i].Size >= 0 && rows.Any(row => row[i] != null && (row[i] is string ? ((string)row[i]).Length * 2 : ((byte[])row[i]).Length) > cols[i].Size))
                            cols[i].Size = -1; // SQLite kept a longer value than declared: send it as max
                    }
                    return new Result { Cols = cols, Rows = rows, Count = rows.Count };
                }
            }
        }

        /// <summary>A stored value as the declared column type wants it (see Tds.Param for how values are stored).</summary>
        static object Read(SqliteDataReader r, int i, char kind)
        {
            switch (kind)
            {
                case 'i': return Convert.ToInt32(r.GetValue(i));
                case 'l': return Convert.ToInt64(r.GetValue(i));
                case 'b': return Convert.ToBoolean(r.GetValue(i));
                case 'f': return Convert.ToDouble(r.GetValue(i));
                case 'm': return Convert.ToDecimal(r.GetValue(i));
                case 'd': return DateTime.Parse(r.GetString(i), CultureInfo.InvariantCulture);
                case 'g': return Guid.Parse(r.GetString(i));
                case 'x': return r.GetValue(i) as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture));
                default: return Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Type of an expression column (no declared type) from the values SQLite gave.</summary>
        static void Infer(Col c, List<object[]> rows, int i)
        {
            var vals = rows.Select(row => row[i]).Where(v => v != null).ToList();
            if (vals.Any(v => v is byte[])) c.Kind = 'x';
            else if (vals.Any(v => v is string)) c.Kind = 's';
            else if (vals.Any(v => v is double)) c.Kind = 'f';
            else c.Kind = vals.All(v => Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue) ? 'i' : 'l';
            foreach (var row in rows)
                if (row[i] != null)
                    row[i] = c.Kind == 'x' ? row[i] : c.Kind == 's' ? Convert.ToString(row[i], CultureInfo.InvariantCulture)
                        : c.Kind == 'f' ? Convert.ToDouble(row[i]) : c.Kind == 'i' ? (object)Convert.ToInt32(row[i]) : Convert.ToInt64(row[i]);
        }

        static Col FromDecl(string name, string decl)
        {
            var c = new Col { Name = name };
            var m = Decl.Match(decl ?? "");
            int n;
            bool sized = int.TryParse(m.Groups[2].Value, out n);
            switch (m.Groups[1].Value.ToLowerInvariant())
            {
                case "int": case "smallint": case "tinyint": c.Kind = 'i'; break;
                case "bigint": case "integer": c.Kind = 'l'; break;
                case "bit": case "boolean": c.Kind = 'b'; break;
                case "float": case "real": case "double": c.Kind = 'f'; break;
                case "decimal": case "numeric":
                    c.Kind = 'm';
                    if (sized) c.Prec = (byte)n;
                    if (m.Groups[3].Success) c.Scale = byte.Parse(m.Groups[3].Value);
                    break;
                case "datetime": case "date": case "smalldatetime": case "datetime2": c.Kind = 'd'; break;
                case "uniqueidentifier": c.Kind = 'g'; break;
                case "nvarchar": case "varchar": case "nchar": case "char": case "text": case "ntext":
                    c.Kind = 's';
                    if (sized && n <= 4000) c.Size = n * 2;
                    break;
                case "varbinary": case "binary": case "image": case "blob":
                    c.Kind = 'x';
                    if (sized && n <= 8000) c.Size = n;
                    break;
            }
            return c;
        }
    }
}
