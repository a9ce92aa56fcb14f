// Stand-in for SQL Server: the database side of one connection. Each database is a SQLite file
// in the data folder; "master" is an empty in-memory database. Statements are translated by
// Translator and run through SQLite; results are read with their column metadata.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn
{
    public sealed class Column
    {
        public string Name;
        public SqlType Type;
        public bool Nullable = true;
        public bool Identity;
        public bool Key;
        public bool Updatable;
        public string BaseTable;
        public string BaseColumn;
    }

    public sealed class ResultSet
    {
        public List<Column> Columns = new List<Column>();
        public List<object[]> Rows = new List<object[]>();
    }

    public sealed class Outcome
    {
        public ResultSet Result;
        public long RowCount = -1;
        public ushort CurCmd;
        public byte[] Tokens;
    }

    public sealed partial class Engine : IDisposable
    {
        static readonly ConcurrentDictionary<Engine, byte> All = new ConcurrentDictionary<Engine, byte>();
        static readonly object FileLock = new object();
        static long nextTransaction = 1;

        readonly Mux session;
        SqliteConnection conn;
        public string DatabaseName;
        string loginDatabase;
        public bool BrowseMode;
        public bool FormatOnly;
        public bool NoCount;
        long transaction;
        string pendingBulkTable;
        bool pendingBulkKeepIdentity;

        public Engine(Mux session)
        {
            this.session = session;
            All[this] = 0;
        }

        public void Dispose()
        {
            All.TryRemove(this, out _);
            lock (this) CloseDatabase();
        }

        void CloseDatabase()
        {
            if (conn != null)
            {
                try { if (transaction != 0) Exec("ROLLBACK"); } catch { }
                transaction = 0;
                conn.Dispose();
                conn = null;
            }
        }

        public static string FileOf(string database) => Path.Combine(Program.DataFolder, database + ".sqlite");

        /// <summary>The file of an existing database, matched without regard to case, or null.</summary>
        public static string FindDatabase(string name, out string realName)
        {
            realName = null;
            if (name.Equals("master", StringComparison.OrdinalIgnoreCase) || name.Equals("tempdb", StringComparison.OrdinalIgnoreCase)) { realName = name.ToLowerInvariant(); return ":memory:"; }
            foreach (var f in Directory.GetFiles(Program.DataFolder, "*.sqlite"))
            {
                string n = Path.GetFileNameWithoutExtension(f);
                if (n.Equals(name, StringComparison.OrdinalIgnoreCase)) { realName = n; return f; }
            }
            return null;
        }

        public static List<string> DatabaseNames()
        {
            var names = new List<string> { "master", "tempdb", "model", "msdb" };
            names.AddRange(Directory.GetFiles(Program.DataFolder, "*.sqlite").Select(f => Path.GetFileNameWithoutExtension(f)).OrderBy(n => n));
            return names;
        }

        public void UseDatabase(string name, bool login)
        {
            string file = FindDatabase(name, out string realName);
            if (file == null) throw new SqlServerError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
            if (transaction != 0) throw new SqlServerError(226, "USE statement not allowed within multi-statement transaction.");
            CloseDatabase();
            conn = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Pooling = false, Mode = SqliteOpenMode.ReadWriteCreate }.ToString());
            conn.Open();
            raw.sqlite3_busy_timeout(conn.Handle, 30000);
            if (file != ":memory:") Exec("PRAGMA journal_mode=WAL");
            RegisterFunctions();
            CreateCatalogViews();
            DatabaseName = realName;
            if (login) loginDatabase = realName;
        }

        public void ResetConnection(bool keepTransaction)
        {
            BrowseMode = false; FormatOnly = false; NoCount = false;
            if (!keepTransaction && transaction != 0)
            {
                try { Exec("ROLLBACK"); } catch { }
                transaction = 0;
            }
            if (loginDatabase != null && !string.Equals(DatabaseName, loginDatabase, StringComparison.OrdinalIgnoreCase) && transaction == 0)
            {
                try { UseDatabase(loginDatabase, false); } catch { }
            }
        }

        public long BeginTransaction()
        {
            if (transaction == 0)
            {
                Exec("BEGIN IMMEDIATE");
                transaction = System.Threading.Interlocked.Increment(ref nextTransaction);
            }
            return transaction;
        }

        public long CommitTransaction()
        {
            long d = transaction;
            if (transaction != 0) { Exec("COMMIT"); transaction = 0; }
            return d;
        }

        public long RollbackTransaction()
        {
            long d = transaction;
            if (transaction != 0) { Exec("ROLLBACK"); transaction = 0; }
            return d;
        }

        public int TranCount => transaction != 0 ? 1 : 0;

        /// <summary>Runs a statement text with no parameters and no results.</summary>
        public void Exec(string sql)
        {
            int rc = raw.sqlite3_exec(conn.Handle, sql);
            if (rc != raw.SQLITE_OK) throw MapError(rc, raw.sqlite3_errmsg(conn.Handle).utf8_to_string());
        }

        public static SqlServerError MapError(int rc, string message)
        {
            string m = message ?? "";
            if (m.StartsWith("no such table", StringComparison.OrdinalIgnoreCase))
                return new SqlServerError(208, "Invalid object name '" + m.Substring(m.IndexOf(':') + 1).Trim() + "'.");
            if (m.StartsWith("no such column", StringComparison.OrdinalIgnoreCase))
                return new SqlServerError(207, "Invalid column name '" + m.Substring(m.IndexOf(':') + 1).Trim() + "'.");
            if (m.Contains("already exists"))
                return new SqlServerError(2714, "There is already an object named " + m.Replace("table ", "").Replace(" already exists", "") + " in the database.");
            if (m.StartsWith("UNIQUE constraint failed", StringComparison.OrdinalIgnoreCase))
                return new SqlServerError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key (" + m + ").", 14);
            if (m.StartsWith("NOT NULL constraint failed", StringComparison.OrdinalIgnoreCase))
                return new SqlServerError(515, "Cannot insert the value NULL into column (" + m + "); column does not allow nulls. INSERT fails.");
            if (m.Contains("syntax error"))
                return new SqlServerError(102, "Incorrect syntax (" + m + ").", 15);
            if (rc == raw.SQLITE_BUSY || rc == raw.SQLITE_LOCKED)
                return new SqlServerError(1222, "Lock request time out period exceeded (" + m + ").");
            return new SqlServerError(50000, m);
        }

        /// <summary>Runs one SQLite statement (or several, separated by semicolons) with the given parameters.</summary>
        public Outcome RunSqlite(string sql, Dictionary<string, object> vars, Dictionary<string, SqlType> hints = null, bool formatOnly = false)
        {
            Program.Log("  sqlite: " + sql);
            Outcome last = null;
            string rest = sql;
            while (!string.IsNullOrWhiteSpace(rest))
            {
                int rc = raw.sqlite3_prepare_v2(conn.Handle, rest, out sqlite3_stmt stmt, out string tail);
                if (rc != raw.SQLITE_OK) throw MapError(rc, raw.sqlite3_errmsg(conn.Handle).utf8_to_string());
                rest = tail;
                if (stmt == null || stmt.IsInvalid) continue;
                using (stmt)
                {
                    Bind(stmt, vars);
                    last = Step(stmt, hints, formatOnly);
                }
            }
            return last ?? new Outcome();
        }

        void Bind(sqlite3_stmt stmt, Dictionary<string, object> vars)
        {
            int count = raw.sqlite3_bind_parameter_count(stmt);
            for (int i = 1; i <= count; i++)
            {
                string name = raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string();
                if (name == null) continue;
                if (!vars.TryGetValue(name, out object v))
                    throw new SqlServerError(137, "Must declare the scalar variable \"" + name + "\".", 15);
                BindValue(stmt, i, v);
            }
        }

        static void BindValue(sqlite3_stmt stmt, int i, object v)
        {
            switch (v)
            {
                case null: raw.sqlite3_bind_null(stmt, i); break;
                case DBNull _: raw.sqlite3_bind_null(stmt, i); break;
                case long l: raw.sqlite3_bind_int64(stmt, i, l); break;
                case int n: raw.sqlite3_bind_int64(stmt, i, n); break;
                case bool b: raw.sqlite3_bind_int64(stmt, i, b ? 1 : 0); break;
                case double d: raw.sqlite3_bind_double(stmt, i, d); break;
                case decimal m: raw.sqlite3_bind_double(stmt, i, (double)m); break;
                case byte[] bytes: raw.sqlite3_bind_blob(stmt, i, bytes); break;
                case DateTime dt: raw.sqlite3_bind_text(stmt, i, SqlType.FormatDate(dt)); break;
                default: raw.sqlite3_bind_text(stmt, i, SqlType.ToText(v)); break;
            }
        }

        Outcome Step(sqlite3_stmt stmt, Dictionary<string, SqlType> hints, bool formatOnly)
        {
            int columns = raw.sqlite3_column_count(stmt);
            if (columns == 0)
            {
                int rc = raw.sqlite3_step(stmt);
                if (rc != raw.SQLITE_DONE && rc != raw.SQLITE_ROW) throw MapError(rc, raw.sqlite3_errmsg(conn.Handle).utf8_to_string());
                bool readOnly = raw.sqlite3_stmt_readonly(stmt) != 0;
                return new Outcome { RowCount = readOnly ? -1 : raw.sqlite3_changes(conn.Handle) };
            }
            var rs = new ResultSet();
            var origins = new List<(string table, string column, string decl)>();
            for (int i = 0; i < columns; i++)
            {
                string name = raw.sqlite3_column_name(stmt, i).utf8_to_string();
                string table = raw.sqlite3_column_table_name(stmt, i).utf8_to_string();
                string origin = raw.sqlite3_column_origin_name(stmt, i).utf8_to_string();
                string decl = raw.sqlite3_column_decltype(stmt, i).utf8_to_string();
                origins.Add((table, origin, decl));
                rs.Columns.Add(new Column { Name = name });
            }
            if (!formatOnly)
            {
                while (true)
                {
                    int rc = raw.sqlite3_step(stmt);
                    if (rc == raw.SQLITE_DONE) break;
                    if (rc != raw.SQLITE_ROW) throw MapError(rc, raw.sqlite3_errmsg(conn.Handle).utf8_to_string());
                    var row = new object[columns];
                    for (int i = 0; i < columns; i++)
                    {
                        switch (raw.sqlite3_column_type(stmt, i))
                        {
                            case raw.SQLITE_INTEGER: row[i] = raw.sqlite3_column_int64(stmt, i); break;
                            case raw.SQLITE_FLOAT: row[i] = raw.sqlite3_column_double(stmt, i); break;
                            case raw.SQLITE_TEXT: row[i] = raw.sqlite3_column_text(stmt, i).utf8_to_string(); break;
                            case raw.SQLITE_BLOB: row[i] = raw.sqlite3_column_blob(stmt, i).ToArray(); break;
                            default: row[i] = null; break;
                        }
                    }
                    rs.Rows.Add(row);
                }
            }
            var tableInfos = new Dictionary<string, Dictionary<string, ColumnInfo>>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < columns; i++)
            {
                var c = rs.Columns[i];
                var (table, origin, decl) = origins[i];
                if (table != null && origin != null)
                {
                    if (!tableInfos.TryGetValue(table, out var info)) tableInfos[table] = info = TableColumns(table);
                    if (info.TryGetValue(origin, out ColumnInfo ci))
                    {
                        c.Type = ci.Type;
                        c.Nullable = !ci.NotNull && !ci.Identity;
                        c.Identity = ci.Identity;
                        c.Key = ci.Key;
                        c.Updatable = !ci.Identity;
                        c.BaseTable = table;
                        c.BaseColumn = ci.Name;
                    }
                }
                if (c.Type == null && hints != null && hints.TryGetValue(c.Name, out SqlType hinted)) c.Type = hinted;
                // MIN or MAX of a column of the statement's first table has that column's type
                var minMax = System.Text.RegularExpressions.Regex.Match(c.Type == null ? c.Name : "", @"^(?i:min|max)\s*\(\s*[\[""]?(\w+)[\]""]?\s*\)$");
                var from = System.Text.RegularExpressions.Regex.Match(minMax.Success ? raw.sqlite3_sql(stmt).utf8_to_string() : "", @"(?i)\bfrom\s+(?:[\[""]?dbo[\]""]?\s*\.\s*)?[\[""]?(\w+)");
                if (from.Success && TableColumns(from.Groups[1].Value).TryGetValue(minMax.Groups[1].Value, out ColumnInfo aggregated)) c.Type = aggregated.Type;
                // SQL Server gives an expression without an alias no name
                if (c.BaseTable == null && hints != null && !hints.ContainsKey(c.Name) && !IsIdentifier(c.Name)) c.Name = "";
                if (c.Type == null) c.Type = SqlType.Parse(decl);
                if (c.Type == null) c.Type = Infer(rs.Rows, i);
                if (c.Type.IsString && !c.Type.IsPlp)
                {
                    // a declared length may be shorter than what SQLite holds
                    foreach (var row in rs.Rows)
                        if (row[i] != null && SqlType.ToText(row[i]).Length > c.Type.Length) { c.Type = new SqlType { Name = "nvarchar", Length = -1 }; break; }
                }
            }
            return new Outcome { Result = rs };
        }

        static bool IsIdentifier(string name) => name.Length > 0 && (char.IsLetter(name[0]) || name[0] == '_') && name.All(ch => char.IsLetterOrDigit(ch) || ch == '_');

        static SqlType Infer(List<object[]> rows, int i)
        {
            bool anyDouble = false, anyString = false, anyBlob = false, anyLong = false, big = false;
            int maxLen = 1;
            foreach (var row in rows)
            {
                switch (row[i])
                {
                    case long l: anyLong = true; if (l > int.MaxValue || l < int.MinValue) big = true; break;
                    case double _: anyDouble = true; break;
                    case string s: anyString = true; maxLen = Math.Max(maxLen, s.Length); break;
                    case byte[] _: anyBlob = true; break;
                }
            }
            if (anyString) return new SqlType { Name = "nvarchar", Length = maxLen > 4000 ? -1 : 4000 };
            if (anyBlob) return new SqlType { Name = "varbinary", Length = -1 };
            if (anyDouble) return new SqlType { Name = "float" };
            if (anyLong) return new SqlType { Name = big ? "bigint" : "int" };
            return new SqlType { Name = "nvarchar", Length = 4000 };
        }

        public sealed class ColumnInfo
        {
            public string Name;
            public SqlType Type;
            public bool NotNull, Key, Identity;
        }

        /// <summary>The columns of a table as SQL Server types, with keys and identity columns.</summary>
        public Dictionary<string, ColumnInfo> TableColumns(string table)
        {
            var result = new Dictionary<string, ColumnInfo>(StringComparer.OrdinalIgnoreCase);
            var identities = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (TableExists("__tds_identity"))
            {
                foreach (var row in RunSqliteQuiet("SELECT col, type FROM __tds_identity WHERE tbl = @t COLLATE NOCASE", new Dictionary<string, object> { ["@t"] = table }))
                    identities[(string)row[0]] = (string)row[1];
            }
            var outcome = RunSqliteQuiet("SELECT name, type, \"notnull\", pk FROM pragma_table_info(@t)", new Dictionary<string, object> { ["@t"] = table });
            foreach (var row in outcome)
            {
                string name = (string)row[0];
                var ci = new ColumnInfo { Name = name, NotNull = Convert.ToInt64(row[2]) != 0, Key = Convert.ToInt64(row[3]) != 0 };
                if (identities.TryGetValue(name, out string idType)) { ci.Identity = true; ci.Type = SqlType.Parse(idType); }
                else ci.Type = SqlType.Parse(row[1] as string) ?? new SqlType { Name = "nvarchar", Length = -1 };
                result[name] = ci;
            }
            return result;
        }

        List<object[]> RunSqliteQuiet(string sql, Dictionary<string, object> vars)
        {
            var rows = new List<object[]>();
            int rc = raw.sqlite3_prepare_v2(conn.Handle, sql, out sqlite3_stmt stmt);
            if (rc != raw.SQLITE_OK) throw MapError(rc, raw.sqlite3_errmsg(conn.Handle).utf8_to_string());
            using (stmt)
            {
                Bind(stmt, vars);
                int n = raw.sqlite3_column_count(stmt);
                while (raw.sqlite3_step(stmt) == raw.SQLITE_ROW)
                {
                    var row = new object[n];
                    for (int i = 0; i < n; i++)
                    {
                        switch (raw.sqlite3_column_type(stmt, i))
                        {
                            case raw.SQLITE_INTEGER: row[i] = raw.sqlite3_column_int64(stmt, i); break;
                            case raw.SQLITE_FLOAT: row[i] = raw.sqlite3_column_double(stmt, i); break;
                            case raw.SQLITE_TEXT: row[i] = raw.sqlite3_column_text(stmt, i).utf8_to_string(); break;
                            case raw.SQLITE_BLOB: row[i] = raw.sqlite3_column_blob(stmt, i).ToArray(); break;
                        }
                    }
                    rows.Add(row);
                }
            }
            return rows;
        }

        public bool TableExists(string name)
        {
            return RunSqliteQuiet("SELECT 1 FROM main.sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE",
                new Dictionary<string, object> { ["@n"] = name }).Count > 0
                || RunSqliteQuiet("SELECT 1 FROM temp.sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE",
                new Dictionary<string, object> { ["@n"] = name }).Count > 0;
        }

        public void RecordIdentity(string table, string column, string type)
        {
            Exec("CREATE TABLE IF NOT EXISTS __tds_identity (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, type TEXT)");
            RunSqlite("DELETE FROM __tds_identity WHERE tbl = @t AND col = @c", new Dictionary<string, object> { ["@t"] = table, ["@c"] = column });
            RunSqlite("INSERT INTO __tds_identity (tbl, col, type) VALUES (@t, @c, @y)", new Dictionary<string, object> { ["@t"] = table, ["@c"] = column, ["@y"] = type });
        }

        public void ForgetTable(string table)
        {
            if (TableExists("__tds_identity"))
                RunSqlite("DELETE FROM __tds_identity WHERE tbl = @t", new Dictionary<string, object> { ["@t"] = table });
        }

        public void CreateDatabase(string name)
        {
            lock (FileLock)
            {
                if (FindDatabase(name, out _) != null) throw new SqlServerError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                if (name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) throw new SqlServerError(15151, "Cannot create the database '" + name + "'.");
                using (var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = FileOf(name), Pooling = false, Mode = SqliteOpenMode.ReadWriteCreate }.ToString()))
                {
                    c.Open();
                    using (var cmd = c.CreateCommand()) { cmd.CommandText = "PRAGMA journal_mode=WAL"; cmd.ExecuteNonQuery(); }
                }
            }
        }

        /// <summary>Ends every other connection that uses the database, as single-user mode with rollback does.</summary>
        public void KillOthers(string name)
        {
            foreach (var e in All.Keys)
                if (e != this && string.Equals(e.DatabaseName, name, StringComparison.OrdinalIgnoreCase))
                {
                    e.session.Close();
                    lock (e) e.CloseDatabase();
                }
        }

        public void DropDatabase(string name)
        {
            string file = FindDatabase(name, out string realName);
            if (file == null || file == ":memory:") throw new SqlServerError(3701, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission.", 11);
            if (string.Equals(DatabaseName, realName, StringComparison.OrdinalIgnoreCase))
                throw new SqlServerError(3702, "Cannot drop database \"" + name + "\" because it is currently in use.");
            KillOthers(realName);
            lock (FileLock)
            {
                foreach (var f in new[] { file, file + "-wal", file + "-shm" })
                    if (File.Exists(f)) File.Delete(f);
            }
        }

        public long BulkInsert(List<string> names, List<object[]> rows)
        {
            if (pendingBulkTable == null) throw new SqlServerError(4861, "Bulk load without an INSERT BULK statement.");
            string table = pendingBulkTable;
            pendingBulkTable = null;
            var info = TableColumns(table);
            var use = new List<int>();
            for (int i = 0; i < names.Count; i++)
            {
                if (info.TryGetValue(names[i], out var ci) && ci.Identity && !pendingBulkKeepIdentity) continue;
                use.Add(i);
            }
            string sql = "INSERT INTO [" + table + "] (" + string.Join(", ", use.Select(i => "[" + names[i] + "]")) + ") VALUES (" +
                string.Join(", ", use.Select(i => "@b" + i)) + ")";
            bool own = transaction == 0;
            if (own) Exec("BEGIN IMMEDIATE");
            try
            {
                foreach (var row in rows)
                {
                    var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    foreach (int i in use) vars["@b" + i] = row[i];
                    RunSqlite(sql, vars);
                }
                if (own) Exec("COMMIT");
            }
            catch
            {
                if (own) try { Exec("ROLLBACK"); } catch { }
                throw;
            }
            return rows.Count;
        }

        void RegisterFunctions()
        {
            conn.CreateFunction("getdate", () => SqlType.FormatDate(DateTime.Now));
            conn.CreateFunction("sysdatetime", () => SqlType.FormatDate(DateTime.Now));
            conn.CreateFunction("getutcdate", () => SqlType.FormatDate(DateTime.UtcNow));
            conn.CreateFunction("sysutcdatetime", () => SqlType.FormatDate(DateTime.UtcNow));
            conn.CreateFunction("newid", () => Guid.NewGuid().ToString().ToUpperInvariant());
            conn.CreateFunction("isnull", (object a, object b) => a ?? b);
            conn.CreateFunction("len", (object a) => a == null ? (object)null : (long)SqlType.ToText(a).TrimEnd(' ').Length);
            conn.CreateFunction("datalength", (object a) => a == null ? (object)null : a is byte[] b ? b.Length : (long)Encoding.Unicode.GetByteCount(SqlType.ToText(a)));
            conn.CreateFunction("charindex", (object find, object within) => find == null || within == null ? (object)null : (long)(SqlType.ToText(within).IndexOf(SqlType.ToText(find), StringComparison.OrdinalIgnoreCase) + 1));
            conn.CreateFunction("charindex", (object find, object within, object start) =>
            {
                if (find == null || within == null) return (object)null;
                int s = Math.Max(0, Convert.ToInt32(start ?? 1L) - 1);
                string w = SqlType.ToText(within);
                if (s > w.Length) return 0L;
                return (long)(w.IndexOf(SqlType.ToText(find), s, StringComparison.OrdinalIgnoreCase) + 1);
            });
            conn.CreateFunction("tsql_left", (object s, object n) => s == null ? null : Left(SqlType.ToText(s), Convert.ToInt32(n)));
            conn.CreateFunction("tsql_right", (object s, object n) => { if (s == null) return null; string t = SqlType.ToText(s); int k = Math.Min(t.Length, Convert.ToInt32(n)); return t.Substring(t.Length - k); });
            conn.CreateFunction("space", (object n) => new string(' ', Convert.ToInt32(n)));
            conn.CreateFunction("serverproperty", (object p) => ServerProperty(Convert.ToString(p)));
            conn.CreateFunction("db_name", () => DatabaseName);
            conn.CreateFunction("db_id", () => (long)(DatabaseNames().FindIndex(n => n.Equals(DatabaseName, StringComparison.OrdinalIgnoreCase)) + 1));
            conn.CreateFunction("db_id", (object n) => { int i = DatabaseNames().FindIndex(x => x.Equals(Convert.ToString(n), StringComparison.OrdinalIgnoreCase)); return i < 0 ? (object)null : (long)(i + 1); });
            conn.CreateFunction("suser_sname", () => "sa");
            conn.CreateFunction("suser_name", () => "sa");
            conn.CreateFunction("user_name", () => "dbo");
            conn.CreateFunction("schema_name", () => "dbo");
            conn.CreateFunction("is_srvrolemember", (object r) => 1L);
            conn.CreateFunction("is_member", (object r) => 1L);
            conn.CreateFunction("has_dbaccess", (object r) => 1L);
            conn.CreateFunction("isnumeric", (object v) => v is long || v is double || (v is string s && double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out _)) ? 1L : 0L);
            conn.CreateFunction("object_id", (object n) => ObjectId(Convert.ToString(n)));
            conn.CreateFunction("object_id", (object n, object t) => ObjectId(Convert.ToString(n)));
            conn.CreateFunction("tsql_convert", (object type, object v, object style) => Functions.Convert(Convert.ToString(type), v, style));
            conn.CreateFunction("dateadd", (object part, object n, object d) => Functions.DateAdd(Convert.ToString(part), n, d));
            conn.CreateFunction("datediff", (object part, object a, object b) => Functions.DateDiff(Convert.ToString(part), a, b));
            conn.CreateFunction("datepart", (object part, object d) => Functions.DatePart(Convert.ToString(part), d));
            conn.CreateFunction("datename", (object part, object d) => Functions.DateName(Convert.ToString(part), d));
            conn.CreateFunction("year", (object d) => Functions.DatePart("year", d));
            conn.CreateFunction("month", (object d) => Functions.DatePart("month", d));
            conn.CreateFunction("day", (object d) => Functions.DatePart("day", d));
        }

        static string Left(string s, int n) => s.Substring(0, Math.Min(s.Length, Math.Max(0, n)));

        object ObjectId(string name)
        {
            if (name == null) return null;
            string obj = TSql.ObjectName(name);
            var rows = RunSqliteQuiet("SELECT rootpage FROM main.sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE",
                new Dictionary<string, object> { ["@n"] = obj });
            return rows.Count > 0 ? rows[0][0] : null;
        }

        object ServerProperty(string property)
        {
            switch ((property ?? "").ToLowerInvariant())
            {
                case "engineedition": return 3L;
                case "edition": return "Developer Edition (64-bit)";
                case "productversion": return "11.0.3000.0";
                case "productlevel": return "RTM";
                case "servername": case "machinename": return "SQLSTANDIN";
                case "instancename": return null;
                case "collation": return "SQL_Latin1_General_CP1_CI_AS";
                case "isintegratedsecurityonly": return 0L;
                case "isclustered": return 0L;
                case "isfulltextinstalled": return 0L;
                default: return null;
            }
        }

        void CreateCatalogViews()
        {
            Exec(@"
CREATE TEMP TABLE IF NOT EXISTS sys_databases (name TEXT COLLATE NOCASE, database_id INTEGER, state INTEGER, state_desc TEXT,
  user_access INTEGER, user_access_desc TEXT, snapshot_isolation_state INTEGER, is_read_committed_snapshot_on INTEGER,
  collation_name TEXT, compatibility_level INTEGER, create_date TEXT, owner_sid BLOB, recovery_model INTEGER, is_read_only INTEGER);
CREATE TEMP VIEW IF NOT EXISTS sys_tables AS SELECT name, rootpage AS object_id, 1 AS schema_id, 'U' AS type, 'USER_TABLE' AS type_desc,
  0 AS is_ms_shipped, 0 AS parent_object_id, NULL AS create_date, NULL AS modify_date
  FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name NOT LIKE '\_\_tds\_%' ESCAPE '\';
CREATE TEMP VIEW IF NOT EXISTS sys_views AS SELECT name, rootpage AS object_id, 1 AS schema_id, 'V' AS type, 'VIEW' AS type_desc FROM main.sqlite_master WHERE type = 'view';
CREATE TEMP VIEW IF NOT EXISTS sys_objects AS SELECT name, object_id, schema_id, type, type_desc, 0 AS parent_object_id, 0 AS is_ms_shipped FROM sys_tables
  UNION ALL SELECT name, object_id, schema_id, type, type_desc, 0, 0 FROM sys_views;
CREATE TEMP VIEW IF NOT EXISTS sysobjects AS SELECT name, object_id AS id, CASE type WHEN 'U' THEN 'U ' ELSE type END AS xtype, type, 1 AS uid FROM sys_objects;
CREATE TEMP VIEW IF NOT EXISTS sys_schemas AS SELECT 'dbo' AS name, 1 AS schema_id, 1 AS principal_id;
CREATE TEMP VIEW IF NOT EXISTS sys_types AS SELECT 0 AS user_type_id, 0 AS system_type_id, 'sql_variant' AS name, 1 AS schema_id, 0 AS is_user_defined;
CREATE TEMP VIEW IF NOT EXISTS sys_index_columns AS SELECT NULL AS object_id, NULL AS index_id, NULL AS column_id, NULL AS key_ordinal WHERE 0;
CREATE TEMP VIEW IF NOT EXISTS sys_columns AS SELECT m.rootpage AS object_id, p.name AS name, p.cid + 1 AS column_id, p.type AS type_name, 0 AS user_type_id, 0 AS system_type_id,
  CASE p.""notnull"" WHEN 0 THEN 1 ELSE 0 END AS is_nullable, 0 AS is_identity, 0 AS default_object_id
  FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type = 'table';
CREATE TEMP VIEW IF NOT EXISTS sys_indexes AS SELECT i.name AS name, t.rootpage AS object_id, i.rootpage AS index_id, 2 AS type, 0 AS is_primary_key
  FROM main.sqlite_master i JOIN main.sqlite_master t ON t.name = i.tbl_name AND t.type = 'table' WHERE i.type = 'index';
CREATE TEMP VIEW IF NOT EXISTS sys_default_constraints AS SELECT NULL AS name, NULL AS object_id, NULL AS parent_object_id, NULL AS parent_column_id, NULL AS definition WHERE 0;
CREATE TEMP VIEW IF NOT EXISTS sys_foreign_keys AS SELECT NULL AS name, NULL AS object_id, NULL AS parent_object_id, NULL AS referenced_object_id WHERE 0;
CREATE TEMP VIEW IF NOT EXISTS sys_database_principals AS SELECT 'dbo' AS name, 1 AS principal_id, 'S' AS type;
CREATE TEMP VIEW IF NOT EXISTS sys_server_principals AS SELECT 'sa' AS name, 1 AS principal_id, 'S' AS type;
CREATE TEMP VIEW IF NOT EXISTS sys_sysprocesses AS SELECT NULL AS spid, NULL AS dbid WHERE 0;
CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_TABLES AS SELECT DB_NAME() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME,
  CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE
  FROM main.sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name NOT LIKE '\_\_tds\_%' ESCAPE '\';
CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_COLUMNS AS SELECT DB_NAME() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME,
  p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE p.""notnull"" WHEN 0 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE,
  lower(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END) AS DATA_TYPE,
  NULL AS CHARACTER_MAXIMUM_LENGTH
  FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type = 'table' AND m.name NOT LIKE '\_\_tds\_%' ESCAPE '\';
");
        }

        /// <summary>Fills sys.databases from the data folder, before a statement reads it.</summary>
        public void RefreshDatabases()
        {
            Exec("DELETE FROM sys_databases");
            var names = DatabaseNames();
            for (int i = 0; i < names.Count; i++)
                RunSqlite("INSERT INTO sys_databases (name, database_id, state, state_desc, user_access, user_access_desc, snapshot_isolation_state, is_read_committed_snapshot_on, collation_name, compatibility_level, recovery_model, is_read_only) VALUES (@n, @i, 0, 'ONLINE', 0, 'MULTI_USER', 0, 1, 'SQL_Latin1_General_CP1_CI_AS', 110, 3, 0)",
                    new Dictionary<string, object> { ["@n"] = names[i], ["@i"] = (long)(i + 1) });
        }

        public void SetBulkTarget(string table, bool keepIdentity)
        {
            pendingBulkTable = table;
            pendingBulkKeepIdentity = keepIdentity;
        }
    }
}
