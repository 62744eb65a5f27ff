// Stand-in for Microsoft SQL Server: a session runs T-SQL statements on the SQLite file of its database
// (USE, transactions, BACKUP/RESTORE, sp_attach_db, sp_rename, DBCC, CREATE DATABASE, ALTER COLUMN, SELECT INTO)
// and turns SQLite's errors into SQL Server's numbers and messages.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

sealed class SqlError : Exception
{
    public readonly int Number; public readonly byte Class;
    public SqlError(int number, string message, byte cls = 16) : base(message) { Number = number; Class = cls; }
}

enum TdsKind { Int, Bit, Decimal, Float, NVarChar, VarBinary, DateTime, DateTime2, Date, Time, DateTimeOffset, Guid }

/// <summary>Size: bytes for Int; characters for NVarChar and bytes for VarBinary, -1 for (max).</summary>
sealed record SqlType(TdsKind Kind, int Size = 0, byte Precision = 0, byte Scale = 0);

sealed class Column
{
    public string Name, BaseTable, BaseColumn; public SqlType Type;
    public bool Nullable = true, Identity, Key, ReadOnly;
}

sealed class Result
{
    public List<Column> Columns; public List<object[]> Rows;
    public long Count = -1; public byte Command;   // 0xC1 select, 0xC3 insert, 0xC4 delete, 0xC5 update
}

static class Types
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static SqlType FromDecl(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        var m = Regex.Match(decl.Trim().ToLowerInvariant(), @"^([a-z][a-z0-9_ ]*?)\s*(\(\s*(-?\d+|max)\s*(,\s*(\d+)\s*)?\))?$");
        if (!m.Success) return null;
        string b = m.Groups[1].Value.Trim(), a = m.Groups[3].Value, s = m.Groups[5].Value;
        int len = a == "" ? -1 : a == "max" ? -1 : int.Parse(a);
        // Every character type becomes NVarChar and a length above 4000 becomes (max), so
        // varchar(5000) is (max) here, where SQL Server keeps it a sized single-byte type. real
        // becomes an 8-byte float and smalldatetime plain datetime; SQL Server uses 4-byte types
        // for both, with minute precision for smalldatetime.
        return b switch
        {
            "int" or "integer" => new(TdsKind.Int, 4), "bigint" => new(TdsKind.Int, 8), "smallint" => new(TdsKind.Int, 2), "tinyint" => new(TdsKind.Int, 1),
            "bit" or "boolean" => new(TdsKind.Bit, 1),
            "decimal" or "numeric" or "dec" => new(TdsKind.Decimal, 17, (byte)(a == "" ? 18 : Math.Clamp(len, 1, 38)), (byte)(s == "" ? 0 : int.Parse(s))),
            "money" => new(TdsKind.Decimal, 17, 19, 4), "smallmoney" => new(TdsKind.Decimal, 17, 10, 4),
            "float" or "real" or "double" or "double precision" => new(TdsKind.Float, 8),
            "datetime" or "smalldatetime" => new(TdsKind.DateTime, 8), "datetime2" => new(TdsKind.DateTime2), "date" => new(TdsKind.Date),
            "time" => new(TdsKind.Time), "datetimeoffset" => new(TdsKind.DateTimeOffset), "uniqueidentifier" => new(TdsKind.Guid, 16),
            "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml" or "clob" or "character" =>
                new(TdsKind.NVarChar, b == "sysname" ? 128 : len <= 0 || len > 4000 || b is "text" or "ntext" ? -1 : len),
            "binary" or "varbinary" or "image" or "blob" => new(TdsKind.VarBinary, len <= 0 || len > 8000 || b is "image" or "blob" ? -1 : len),
            _ => null
        };
    }

    /// <summary>The type of an expression column, from its values.</summary>
    public static SqlType Infer(List<object[]> rows, int i)
    {
        var vals = rows.Select(r => r[i]).Where(v => v is not DBNull && v != null).ToList();
        if (vals.Count == 0) return new(TdsKind.Int, 4);
        if (vals.All(v => v is long)) return new(TdsKind.Int, vals.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? 4 : 8);
        if (vals.All(v => v is long or double)) return new(TdsKind.Float, 8);
        if (vals.All(v => v is byte[])) return new(TdsKind.VarBinary, vals.Max(v => ((byte[])v).Length) > 8000 ? -1 : 8000);
        return new(TdsKind.NVarChar, vals.Max(v => Text(v).Length) > 4000 ? -1 : 4000);
    }

    static string Text(object v) => v switch { double d => d.ToString("R", Inv), byte[] b => System.Convert.ToHexString(b), _ => System.Convert.ToString(v, Inv) };

    /// <summary>A SQLite value as the CLR value TDS writes for the type; throws FormatException when it does not fit.</summary>
    public static object Convert(object v, SqlType t)
    {
        if (v is DBNull || v == null) return DBNull.Value;
        switch (t.Kind)
        {
            case TdsKind.Int:
                long l = v switch { long x => x, double d when d == Math.Floor(d) => (long)d, string s => long.Parse(s, Inv), _ => throw new FormatException() };
                return t.Size switch { 1 => checked((byte)l), 2 => checked((short)l), 4 => checked((int)l), _ => (object)l };
            case TdsKind.Bit: return v switch { long x => x != 0, double d => d != 0, string s when bool.TryParse(s, out var b) => b, string s => long.Parse(s, Inv) != 0, _ => throw new FormatException() };
            case TdsKind.Decimal: return Math.Round(v switch { long x => x, double d => (decimal)d, string s => decimal.Parse(s, NumberStyles.Float, Inv), _ => throw new FormatException() }, t.Scale);
            case TdsKind.Float: return v switch { long x => (double)x, double d => d, string s => double.Parse(s, Inv), _ => throw new FormatException() };
            case TdsKind.NVarChar: return Text(v);
            case TdsKind.VarBinary: return v is byte[] bytes ? bytes : throw new FormatException();
            case TdsKind.DateTime: case TdsKind.DateTime2: case TdsKind.Date:
                var dt = v is string ds ? DateTime.Parse(ds, Inv, DateTimeStyles.AllowWhiteSpaces) : throw new FormatException();
                return t.Kind == TdsKind.Date ? dt.Date : dt;
            case TdsKind.Time: return v is string ts ? (ts.Contains(' ') ? DateTime.Parse(ts, Inv).TimeOfDay : TimeSpan.Parse(ts, Inv)) : throw new FormatException();
            case TdsKind.DateTimeOffset: return v is string os ? DateTimeOffset.Parse(os, Inv, DateTimeStyles.AssumeUniversal) : throw new FormatException();
            case TdsKind.Guid: return v is byte[] g && g.Length == 16 ? new Guid(g) : Guid.Parse(Text(v));
        }
        throw new FormatException();
    }

    /// <summary>A parameter value as SQLite stores it (dates as text in one sortable form).</summary>
    public static object ToSqlite(object v) => v switch
    {
        null => DBNull.Value,
        bool b => b ? 1L : 0L,
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        DateTimeOffset o => o.ToString("yyyy-MM-dd HH:mm:ss.fffffff zzz", Inv),
        TimeSpan s => s.ToString("c", Inv),
        Guid g => g.ToString().ToUpperInvariant(),
        decimal m => (double)m,
        _ => v
    };
}

sealed class Session : ITranslationContext, IDisposable
{
    readonly Catalog catalog;
    SqliteConnection conn;
    readonly Dictionary<string, string> attached = new(StringComparer.OrdinalIgnoreCase);
    long transactionId;
    public int Spid { get; }
    public string Database { get; private set; }
    public long? LastIdentity { get; private set; }
    public bool InTransaction { get; private set; }
    /// <summary>
    /// Only 0 or 1 here. A nested BEGIN TRANSACTION does nothing and the first COMMIT ends the
    /// transaction, where SQL Server counts each BEGIN and commits only when the count returns to
    /// zero.
    /// </summary>
    public int TranCount => InTransaction ? 1 : 0;
    public bool FmtOnly, BrowseMode;
    public string Version => $"Microsoft SQL Server stand-in 16.0 over SQLite {conn?.ServerVersion} (Welvitia test stand-in, TDS 7.4)";
    /// <summary>Environment changes for the client: (type, new value, old value); 1 database, 8/9/10 transaction begin/commit/rollback.</summary>
    public readonly List<(byte type, object newValue, object oldValue)> Changes = new();

    public Session(Catalog catalog, int spid, string database)
    {
        this.catalog = catalog; Spid = spid;
        Open(string.IsNullOrEmpty(database) ? "master" : database);
    }

    public byte[] TransactionDescriptor => BitConverter.GetBytes(InTransaction ? transactionId : 0L);

    void Open(string database)
    {
        var entry = catalog.Find(database) ?? throw new SqlError(4060, $"Cannot open database \"{database}\" requested by the login. The login failed.", 11);
        if (!File.Exists(entry.File)) throw new SqlError(5120, $"Unable to open the physical file \"{entry.File}\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
        conn?.Dispose();
        attached.Clear();
        conn = Catalog.Open(entry.File);
        Catalog.Exec(conn, "PRAGMA foreign_keys = ON");
        // Any name gets an id, so object_id returns a number even for objects that do not exist;
        // SQL Server returns NULL for them.
        conn.CreateFunction("object_id", (string name) => name == null ? (int?)null : Catalog.ObjectId(name.Replace("dbo.", "", StringComparison.OrdinalIgnoreCase).Trim('[', ']')));
        conn.CreateFunction("newid", () => Guid.NewGuid().ToString().ToUpperInvariant(), isDeterministic: false);
        // CONVERT(datetime|date|time|datetimeoffset, text[, style]): dates are stored as sortable text
        conn.CreateFunction("tsql_datetime", (object v) => DateTime.TryParse(v?.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var d) ? d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) : null);
        conn.CreateFunction("tsql_date", (object v) => DateTime.TryParse(v?.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var d) ? d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : null);
        conn.CreateFunction("tsql_time", (object v) => TimeSpan.TryParse(v?.ToString(), CultureInfo.InvariantCulture, out var t) ? t.ToString("c", CultureInfo.InvariantCulture) : null);
        conn.CreateFunction("tsql_datetimeoffset", (object v) => DateTimeOffset.TryParse(v?.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out var o) ? o.ToString("yyyy-MM-dd HH:mm:ss.fffffff zzz", CultureInfo.InvariantCulture) : null);
        Database = entry.Name;
    }

    public void Dispose() { conn?.Dispose(); conn = null; }

    /// <summary>Back to the login's state when a pooled client connection is reused.</summary>
    public void Reset(string database)
    {
        if (InTransaction) { Catalog.Exec(conn, "ROLLBACK"); InTransaction = false; }
        FmtOnly = BrowseMode = false; LastIdentity = null;
        if (!Database.Equals(database, StringComparison.OrdinalIgnoreCase)) Use(database);
    }

    public string SchemaFor(string database)
    {
        if (database.Equals(Database, StringComparison.OrdinalIgnoreCase)) return "main";
        if (!attached.ContainsKey(database))
        {
            var entry = catalog.Find(database) ?? throw new SqlError(911, $"Database '{database}' does not exist. Make sure that the name is entered correctly.");
            // SQL Server lets a transaction reach other databases; here a database not attached
            // before the transaction began cannot be reached until it ends.
            if (InTransaction) throw new SqlError(3902, "Cannot reach another database inside a transaction in this stand-in.");
            Catalog.Exec(conn, "ATTACH DATABASE @f AS \"" + entry.Name.Replace("\"", "\"\"") + "\"", ("@f", entry.File));
            attached[database] = entry.Name;
        }
        return attached[database];
    }

    // ---------- batches ----------

    /// <summary>Runs a batch statement by statement; after an error only the SET options SqlClient appends still run.</summary>
    public IEnumerable<Result> Execute(string sql, Dictionary<string, object> parameters)
    {
        SqlError failed = null;
        foreach (var st in TSql.Split(TSql.Tokenize(sql)))
        {
            // Any error ends the batch here except for the SET statements after it. In SQL Server
            // many errors, such as a constraint violation, end only their own statement and the
            // batch goes on.
            if (failed != null) { if (st[0].Is("SET")) Set(TSql.Words(st)); continue; }
            Result r = null;
            try { r = Statement(st, parameters ?? new()); }
            catch (Exception e) when (e is not SqlError) { failed = new SqlError(50000, e.Message); Console.Error.WriteLine($"spid {Spid}: {e}"); }
            catch (SqlError e) { failed = e; }
            if (failed == null) yield return r;
        }
        if (failed != null) throw failed;
    }

    Result Statement(List<Tok> st, Dictionary<string, object> p)
    {
        var w = TSql.Words(st);
        string verb = w[0].Text.ToUpperInvariant(), target = w.Count > 1 ? w[1].Text.ToUpperInvariant() : "";
        string text = TSql.Render(st);
        if (FmtOnly && verb is not ("SET" or "SELECT")) return null;   // SET FMTONLY ON: metadata only, no effects
        switch (verb)
        {
            case "USE": Use(w[1].Text); return null;
            // A bare BEGIN starts a transaction here, while in T-SQL it opens a BEGIN ... END
            // block.
            case "BEGIN" when target is "TRAN" or "TRANSACTION" or "": Begin(); return null;
            case "COMMIT": Commit(); return null;
            case "ROLLBACK": Rollback(); return null;
            case "SET": Set(w); return null;
            case "EXEC" or "EXECUTE": Exec(w, p); return null;
            case "BACKUP": Backup(text); return null;
            case "RESTORE" when target == "FILELISTONLY": return FileList(text);
            case "RESTORE": Restore(text); return null;
            case "DBCC": Dbcc(w); return null;
            case "CREATE" when target == "DATABASE": CreateDatabase(w, text); return null;
            case "CREATE" when target == "TABLE": st = TSql.CreateTable(st); break;
            case "CREATE": st = st.Where(x => !x.Is("CLUSTERED") && !x.Is("NONCLUSTERED")).ToList(); break;
            case "ALTER" when target == "TABLE": if (AlterTable(w)) return null; st = AlterTableForm(w); break;
            case "DROP" when target == "INDEX" && w.Count > 4 && w[3].Is("ON"): st = TSql.Tokenize("DROP INDEX " + w[2].Sql); break;
            case "INSERT" when target != "INTO": st = TSql.Tokenize("INSERT INTO " + TSql.Render(st.Skip(1))); break;
            case "DELETE" when target != "FROM": st = DeleteFrom(w); break;
            case "UPDATE": st = UpdateFrom(w) ?? st; break;
            case "SELECT":
                int into = TopLevel(w, "INTO");
                if (into > 0) return FmtOnly ? null : SelectInto(w, into, p);
                break;
        }
        return Run(st, p, verb);
    }

    static int TopLevel(List<Tok> w, string word)
    {
        int depth = 0;
        for (int i = 0; i < w.Count; i++)
        {
            if (w[i].Is("(")) depth++; else if (w[i].Is(")")) depth--;
            else if (depth == 0 && w[i].Is(word)) return i;
        }
        return -1;
    }

    Result Run(List<Tok> st, Dictionary<string, object> p, string kind)
    {
        var tr = TSql.Translate(st, this);
        if (Regex.IsMatch(tr.Sql, @"\b(sys_\w+|INFORMATION_SCHEMA_\w+|sysdatabases)\b", RegexOptions.IgnoreCase)) catalog.Refresh(conn, Database);
        using var cmd = Command(tr.Sql, p);
        try
        {
            using var r = cmd.ExecuteReader();
            if (r.FieldCount > 0) return Read(r, tr.Hints);
            int changes = r.RecordsAffected;
            r.Close();
            if (kind is not ("INSERT" or "UPDATE" or "DELETE")) return null;
            if (kind == "INSERT" && changes > 0 && Target(st) is string table && IsIdentityTable(table))
                LastIdentity = Convert.ToInt64(Scalar("SELECT last_insert_rowid()"));
            return new Result { Count = changes, Command = kind switch { "INSERT" => 0xC3, "DELETE" => 0xC4, _ => 0xC5 } };
        }
        catch (SqliteException ex) { throw Map(ex, st, kind, tr.Sql, p); }
    }

    SqliteCommand Command(string sql, Dictionary<string, object> p)
    {
        var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        cmd.CommandTimeout = 300;
        foreach (var (name, v) in p)
            if (Regex.IsMatch(sql, Regex.Escape(name) + @"(?![\w@#$])", RegexOptions.IgnoreCase)) cmd.Parameters.AddWithValue(name, Types.ToSqlite(v));
        return cmd;
    }

    object Scalar(string sql, params (string, object)[] p) => Catalog.Query(conn, sql, p).FirstOrDefault()?[0];

    bool IsIdentityTable(string table) =>
        Scalar("SELECT sql FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", table)) is string s && s.Contains("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase);

    /// <summary>The table an INSERT/UPDATE/DELETE writes to.</summary>
    static string Target(List<Tok> st)
    {
        var w = TSql.Words(st);
        int i = w[0].Is("UPDATE") ? 1 : 2;
        if (i < w.Count && w[i].Is("TOP")) i += w[i + 1].Is("(") ? 4 : 2;
        while (i + 2 < w.Count && w[i + 1].Is(".")) i += 2;
        return i < w.Count ? w[i].Text : null;
    }

    Result Read(SqliteDataReader r, Dictionary<string, string> hints)
    {
        var schema = r.GetSchemaTable();
        var rows = new List<object[]>();
        while (r.Read()) { var a = new object[r.FieldCount]; r.GetValues(a); rows.Add(a); }
        var cols = new List<Column>();
        for (int i = 0; i < r.FieldCount; i++)
        {
            var s = schema.Rows[i];
            string table = s["BaseTableName"] as string, column = s["BaseColumnName"] as string, schemaName = s["BaseCatalogName"] as string;
            var info = string.IsNullOrEmpty(table) ? null : Catalog.Query(conn, "SELECT type, \"notnull\", pk, (SELECT count(*) FROM pragma_table_info(@t, @s) WHERE pk > 0) FROM pragma_table_info(@t, @s) WHERE name = @c",
                ("@t", table), ("@s", schemaName ?? "main"), ("@c", column)).FirstOrDefault();
            string decl = info?[0] as string;
            bool key = info != null && Convert.ToInt64(info[2]) > 0, notNull = info != null && Convert.ToInt64(info[1]) != 0;
            bool identity = key && Convert.ToInt64(info[3]) == 1 && "INTEGER".Equals(decl, StringComparison.OrdinalIgnoreCase)
                && Scalar($"SELECT sql FROM \"{schemaName ?? "main"}\".sqlite_master WHERE type='table' AND name=@t", ("@t", table)) is string create && create.Contains("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase);
            if (identity) decl = "int";
            if (decl == null && hints.TryGetValue(r.GetName(i), out var hint)) decl = hint;
            var type = Types.FromDecl(decl) ?? Types.Infer(rows, i);
            if (type.Kind == TdsKind.Int && rows.Any(x => x[i] is long l && (l > int.MaxValue || l < int.MinValue))) type = type with { Size = 8 };
            if (!rows.All(x => Fits(x[i], type))) type = Types.Infer(rows, i);
            bool baseColumn = !string.IsNullOrEmpty(table) && schemaName != "temp";
            cols.Add(new Column
            {
                Name = baseColumn || Regex.IsMatch(r.GetName(i), @"^[A-Za-z_#][\w@#$]*$") ? r.GetName(i) : "", Type = type, Identity = identity, Key = key && baseColumn,
                Nullable = !identity && !notNull && !(key && "INTEGER".Equals(decl, StringComparison.OrdinalIgnoreCase)), ReadOnly = identity || !baseColumn,
                BaseTable = baseColumn ? table : null, BaseColumn = column
            });
        }
        foreach (var row in rows) for (int i = 0; i < row.Length; i++) row[i] = row[i] is DBNull ? DBNull.Value : Types.Convert(row[i], cols[i].Type);
        return new Result { Columns = cols, Rows = FmtOnly ? new() : rows, Count = FmtOnly ? -1 : rows.Count, Command = 0xC1 };
    }

    static bool Fits(object v, SqlType t) { try { Types.Convert(v, t); return true; } catch (Exception e) when (e is FormatException or OverflowException or ArgumentException) { return false; } }

    // ---------- session statements ----------

    void Use(string database)
    {
        // SQL Server allows USE inside a transaction; here it fails with 3902.
        if (InTransaction) throw new SqlError(3902, "USE cannot run inside a transaction in this stand-in.");
        string old = Database;
        Open(database);
        Changes.Add((1, Database, old));
    }

    public void Begin()
    {
        if (InTransaction) return;
        Catalog.Exec(conn, "BEGIN");
        InTransaction = true; transactionId++;
        Changes.Add((8, TransactionDescriptor, null));
    }

    public void Commit()
    {
        if (!InTransaction) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        var d = TransactionDescriptor;
        Catalog.Exec(conn, "COMMIT"); InTransaction = false;
        Changes.Add((9, null, d));
    }

    public void Rollback()
    {
        if (!InTransaction) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        var d = TransactionDescriptor;
        Catalog.Exec(conn, "ROLLBACK"); InTransaction = false;
        Changes.Add((10, null, d));
    }

    void Set(List<Tok> w)
    {
        bool on = w.Count > 2 && w[2].Is("ON");
        // Only FMTONLY and NO_BROWSETABLE take effect; every other SET option, such as XACT_ABORT
        // or IDENTITY_INSERT, is accepted and ignored, where SQL Server applies it.
        if (w[1].Is("FMTONLY")) FmtOnly = on;
        else if (w[1].Is("NO_BROWSETABLE")) BrowseMode = on;
    }


    void Exec(List<Tok> w, Dictionary<string, object> p)
    {
        string proc = w[1].Text;
        var rest = w.Skip(2).ToList();   // values: literals, or parameters that are not a "@name =" label
        var args = rest.Where((x, i) => x.Kind == TokenKind.Str || x.Kind == TokenKind.Param && !(i + 1 < rest.Count && rest[i + 1].Is("=")))
            .Select(x => x.Kind == TokenKind.Str ? x.Text : p[x.Text] as string).ToList();
        // Only these two procedures exist here; any other name, system procedures included, fails
        // with 2812.
        switch (proc.ToLowerInvariant())
        {
            case "sp_attach_db":
                {
                    string name = args[0], data = Catalog.LocalPath(args[1]), log = args.Count > 2 ? Catalog.LocalPath(args[2]) : null;
                    if (catalog.Find(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
                    if (!File.Exists(data)) throw new SqlError(5120, $"Unable to open the physical file \"{args[1]}\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
                    if (!Catalog.IsDatabaseFile(data)) throw new SqlError(5172, $"The header for file '{args[1]}' is not a valid database file header. The FILE SIZE property is incorrect.");
                    // The logical file name recorded is the database name, where SQL Server reads
                    // it from the attached file.
                    catalog.Add(name, Path.GetFullPath(data), log == null ? null : Path.GetFullPath(log), name);
                    return;
                }
            case "sp_rename":
                {
                    if (args.Count > 2 && args[2].Equals("COLUMN", StringComparison.OrdinalIgnoreCase))
                    {
                        var parts = args[0].Split('.');
                        Run(TSql.Tokenize($"ALTER TABLE \"{parts[0]}\" RENAME COLUMN \"{parts[^1]}\" TO \"{args[1]}\""), new(), "ALTER");
                    }
                    else
                    {
                        if (Scalar("SELECT name FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", args[0])) == null)
                            throw new SqlError(15248, $"Either the parameter @objname is ambiguous or the claimed @objtype (object) is wrong.");
                        Run(TSql.Tokenize($"ALTER TABLE \"{args[0]}\" RENAME TO \"{args[1]}\""), new(), "ALTER");
                    }
                    return;
                }
        }
        throw new SqlError(2812, $"Could not find stored procedure '{proc}'.");
    }

    static string Quoted(string text, string pattern)
    {
        var m = Regex.Match(text, pattern + @"\s*=?\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase);
        return m.Success ? m.Groups[1].Value.Replace("''", "'") : null;
    }

    static string DatabaseName(string text, string after)
    {
        var m = Regex.Match(text, after + @"\s+(?:\[((?:[^\]]|\]\])+)\]|""([^""]+)""|(\w+))", RegexOptions.IgnoreCase);
        return m.Groups[1].Success ? m.Groups[1].Value.Replace("]]", "]") : m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
    }

    DatabaseEntry Existing(string name) => catalog.Find(name) ?? throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");

    void Backup(string text)
    {
        var db = Existing(DatabaseName(text, "DATABASE"));
        string target = Catalog.LocalPath(Quoted(text, "DISK"));
        if (Path.GetDirectoryName(Path.GetFullPath(target)) is string dir && !Directory.Exists(dir))
            throw new SqlError(3201, $"Cannot open backup device '{target}'. Operating system error 3(The system cannot find the path specified.).");
        // An existing backup file is replaced; SQL Server by default appends a new backup set to
        // existing media.
        if (File.Exists(target)) File.Delete(target);
        // The backup is a SQLite copy of the database plus a __backup_files table, not SQL Server
        // backup media, so RESTORE here accepts only files that carry that table.
        using (var c = Catalog.Open(db.File)) Catalog.Exec(c, "VACUUM INTO @f", ("@f", target));
        using var b = Catalog.Open(target);
        Catalog.Exec(b, "CREATE TABLE __backup_files (LogicalName TEXT, PhysicalName TEXT, Type TEXT, FileId INTEGER, DatabaseName TEXT)");
        Catalog.Exec(b, "INSERT INTO __backup_files VALUES (@l, @f, 'D', 1, @d)", ("@l", db.LogicalName), ("@f", db.File), ("@d", db.Name));
        Catalog.Exec(b, "INSERT INTO __backup_files VALUES (@l, @f, 'L', 2, @d)", ("@l", db.LogicalName + "_log"), ("@f", db.LogFile ?? Path.ChangeExtension(db.File, ".ldf")), ("@d", db.Name));
    }

    List<object[]> BackupFiles(string file)
    {
        string path = Catalog.LocalPath(file);
        if (!File.Exists(path)) throw new SqlError(3201, $"Cannot open backup device '{file}'. Operating system error 2(The system cannot find the file specified.).");
        try { using var b = Catalog.Open(path); return Catalog.Query(b, "SELECT LogicalName, PhysicalName, Type, FileId, DatabaseName FROM __backup_files ORDER BY FileId"); }
        catch (SqliteException) { throw new SqlError(3241, $"The media family on device '{file}' is incorrectly formed. SQL Server cannot process this media family."); }
    }

    Result FileList(string text)
    {
        var files = BackupFiles(Quoted(text, "DISK"));
        var cols = new[] { ("LogicalName", new SqlType(TdsKind.NVarChar, 128)), ("PhysicalName", new SqlType(TdsKind.NVarChar, 260)), ("Type", new SqlType(TdsKind.NVarChar, 1)),
            ("FileGroupName", new SqlType(TdsKind.NVarChar, 128)), ("Size", new SqlType(TdsKind.Decimal, 17, 20, 0)), ("FileId", new SqlType(TdsKind.Int, 8)) };
        // Size is the backup file's length on every row, not each file's own size as SQL Server
        // reports, and only six of SQL Server's FILELISTONLY columns are returned.
        var rows = files.Select(f => new object[] { f[0], f[1], f[2], (string)f[2] == "D" ? "PRIMARY" : DBNull.Value, (decimal)new FileInfo(Catalog.LocalPath(Quoted(text, "DISK"))).Length, Convert.ToInt64(f[3]) }).ToList();
        return new Result { Columns = cols.Select(c => new Column { Name = c.Item1, Type = c.Item2, ReadOnly = true }).ToList(), Rows = FmtOnly ? new() : rows, Count = rows.Count, Command = 0xC1 };
    }

    void Restore(string text)
    {
        string name = DatabaseName(text, "DATABASE"), source = Quoted(text, "DISK");
        var files = BackupFiles(source);
        var moves = Regex.Matches(text, @"MOVE\s+N?'((?:[^']|'')*)'\s+TO\s+N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            .ToDictionary(m => m.Groups[1].Value.Replace("''", "'"), m => Catalog.LocalPath(m.Groups[2].Value.Replace("''", "'")), StringComparer.OrdinalIgnoreCase);
        var existing = catalog.Find(name);
        if (existing != null && !Regex.IsMatch(text, @"\bREPLACE\b", RegexOptions.IgnoreCase) && !files.Any(f => name.Equals(f[4] as string, StringComparison.OrdinalIgnoreCase)))
            throw new SqlError(3154, $"The backup set holds a backup of a database other than the existing '{name}' database.");
        string logical = (string)files.First(f => (string)f[2] == "D")[0], logLogical = files.FirstOrDefault(f => (string)f[2] == "L")?[0] as string;
        string data = moves.GetValueOrDefault(logical) ?? existing?.File ?? Path.Combine(catalog.Folder, name + ".mdf");
        string log = (logLogical == null ? null : moves.GetValueOrDefault(logLogical)) ?? existing?.LogFile ?? Path.Combine(catalog.Folder, name + "_log.ldf");
        data = Path.GetFullPath(data); log = Path.GetFullPath(log);
        if (Database.Equals(name, StringComparison.OrdinalIgnoreCase)) throw new SqlError(3102, $"RESTORE cannot process database '{name}' because it is in use by this session. It is recommended that the master database be used when performing this operation.");
        Directory.CreateDirectory(Path.GetDirectoryName(data));
        string temp = data + ".restoring";
        File.Copy(Catalog.LocalPath(source), temp, true);
        using (var c = Catalog.Open(temp)) Catalog.Exec(c, "DROP TABLE __backup_files");
        File.Move(temp, data, true);
        if (!File.Exists(log)) { Directory.CreateDirectory(Path.GetDirectoryName(log)); File.WriteAllBytes(log, Array.Empty<byte>()); }
        catalog.Replace(name, data, log, logical);
    }

    void Dbcc(List<Tok> w)
    {
        var args = TSql.Items(w, 3, w.Count - 1).Select(a => a.Count > 0 ? a[0].Text : "").ToList();
        if (w[1].Is("SHRINKDATABASE"))
        {
            var db = Existing(args[0]);
            if (InTransaction) throw new SqlError(3902, "DBCC SHRINKDATABASE cannot run inside a transaction in this stand-in.");
            // The shrink is a VACUUM of the file and returns no result set, where SQL Server
            // returns a row for each file; any target percent is ignored.
            if (db.Name.Equals(Database, StringComparison.OrdinalIgnoreCase)) Catalog.Exec(conn, "VACUUM");
            else using (var c = Catalog.Open(db.File)) Catalog.Exec(c, "VACUUM");
        }
        else if (w[1].Is("CHECKIDENT"))
        {
            string table = args[0];
            if (Scalar("SELECT name FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", table)) is not string real)
                throw new SqlError(2501, $"Cannot find a table or object with the name \"{table}\". Check the system catalog.");
            if (!IsIdentityTable(real)) throw new SqlError(7997, $"'{real}' does not contain an identity column.");
            // Without RESEED nothing is checked or reported, where SQL Server reports the current
            // identity value and may correct it.
            if (args.Count > 2 && args[1].Equals("RESEED", StringComparison.OrdinalIgnoreCase))
            {
                long seed = long.Parse(args[2], CultureInfo.InvariantCulture);
                // SQLite gives the next row one more than the larger of seq and the highest id. So
                // RESEED 10 makes the next id 11 even on a table that never had rows, where SQL
                // Server would use 10. A seed below existing ids is passed over here.
                if (Convert.ToInt64(Scalar("SELECT count(*) FROM sqlite_sequence WHERE name=@t", ("@t", real))) == 0) Catalog.Exec(conn, "INSERT INTO sqlite_sequence (name, seq) VALUES (@t, @s)", ("@t", real), ("@s", seed));
                else Catalog.Exec(conn, "UPDATE sqlite_sequence SET seq=@s WHERE name=@t", ("@t", real), ("@s", seed));
            }
        }
        else throw new SqlError(2526, $"Incorrect DBCC statement. Check the documentation for the correct DBCC syntax and options.");
    }

    void CreateDatabase(List<Tok> w, string text)
    {
        string name = w[2].Text;
        if (catalog.Find(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        var files = Regex.Matches(text, @"FILENAME\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase).Select(m => Catalog.LocalPath(m.Groups[1].Value.Replace("''", "'"))).ToList();
        string logical = Regex.Match(text, @"\(\s*NAME\s*=\s*N?'?([^,'\s]+)", RegexOptions.IgnoreCase) is { Success: true } lm ? lm.Groups[1].Value : name;
        string data = Path.GetFullPath(files.Count > 0 ? files[0] : Path.Combine(catalog.Folder, name + ".mdf"));
        string log = Path.GetFullPath(files.Count > 1 ? files[1] : Path.Combine(catalog.Folder, name + "_log.ldf"));
        foreach (var f in new[] { data, log })
            if (File.Exists(f)) throw new SqlError(5170, $"Cannot create file '{f}' because it already exists. Change the file path or the file name, and retry the operation.");
        if (!Directory.Exists(Path.GetDirectoryName(data))) throw new SqlError(5133, $"Directory lookup for the file \"{data}\" failed with the operating system error 2(The system cannot find the file specified.).");
        Catalog.CreateFile(data);
        // The log is an empty file and the data file a SQLite database; neither is in SQL Server's
        // format.
        File.WriteAllBytes(log, Array.Empty<byte>());
        catalog.Add(name, data, log, logical);
    }

    /// <summary>ALTER TABLE t ALTER COLUMN c type: rebuilds the table (SQLite cannot change a column's type).</summary>
    bool AlterTable(List<Tok> w)
    {
        if (w.Count < 6 || !w[3].Is("ALTER") || !w[4].Is("COLUMN")) return false;
        string table = w[2].Text, column = w[5].Text;
        var sql = Scalar("SELECT sql FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", table)) as string
            ?? throw new SqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
        string real = (string)Scalar("SELECT name FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", table));
        string temp = "__alter_" + real;
        string create = TSql.AlterColumn(sql, temp, column, w.Skip(6).ToList());
        var others = Catalog.Query(conn, "SELECT sql FROM sqlite_master WHERE tbl_name=@t AND type IN ('index','trigger') AND sql IS NOT NULL", ("@t", real)).Select(r => (string)r[0]).ToList();
        bool outside = !InTransaction;
        if (outside) Catalog.Exec(conn, "PRAGMA foreign_keys = OFF");
        Catalog.Exec(conn, "SAVEPOINT alter_column");
        try
        {
            if (!outside) Catalog.Exec(conn, "PRAGMA defer_foreign_keys = ON");
            Catalog.Exec(conn, create);
            Catalog.Exec(conn, $"INSERT INTO \"{temp}\" SELECT * FROM \"{real}\"");
            Catalog.Exec(conn, $"DROP TABLE \"{real}\"");
            Catalog.Exec(conn, $"ALTER TABLE \"{temp}\" RENAME TO \"{real}\"");
            foreach (var o in others) Catalog.Exec(conn, o);
            Catalog.Exec(conn, "RELEASE alter_column");
        }
        catch (SqliteException ex)
        {
            Catalog.Exec(conn, "ROLLBACK TO alter_column"); Catalog.Exec(conn, "RELEASE alter_column");
            throw Map(ex, w, "ALTER", create, new());
        }
        finally { if (outside) Catalog.Exec(conn, "PRAGMA foreign_keys = ON"); }
        return true;
    }

    /// <summary>ALTER TABLE t ADD c type / DROP c as SQLite writes them.</summary>
    static List<Tok> AlterTableForm(List<Tok> w)
    {
        if (w.Count > 4 && (w[3].Is("ADD") || w[3].Is("DROP")) && !w[4].Is("COLUMN") && !w[4].Is("CONSTRAINT"))
        {
            string head = $"ALTER TABLE {w[2].Sql} {w[3].Text} COLUMN ";
            if (w[3].Is("DROP")) return TSql.Tokenize(head + w[4].Sql);
            var (name, type, rest) = TSql.Column(w.Skip(4).ToList());
            string ts = TSql.TypeSql(type);
            return TSql.Tokenize($"{head}{name.Sql} {ts}{(TSql.IsTextType(ts) ? " COLLATE NOCASE" : "")} {TSql.Render(TSql.Spaced(TSql.WrapDefaults(rest)))}");
        }
        return TSql.Spaced(w);
    }

    /// <summary>DELETE t FROM tables WHERE c -> DELETE FROM t WHERE rowid IN (SELECT t.rowid FROM tables WHERE c).</summary>
    static List<Tok> DeleteFrom(List<Tok> w)
    {
        int from = TopLevel(w, "FROM");
        if (from < 0) return TSql.Tokenize("DELETE FROM " + TSql.Render(TSql.Spaced(w.Skip(1).ToList())));
        var target = w.GetRange(1, from - 1);
        string t = TSql.Render(target);
        return TSql.Tokenize($"DELETE FROM {t} WHERE rowid IN (SELECT {t}.rowid FROM {TSql.Render(TSql.Spaced(w.Skip(from + 1).ToList()))})");
    }

    /// <summary>UPDATE t SET s FROM t [INNER] JOIN x ON c1 ... [WHERE c] -> UPDATE t SET s FROM x ... WHERE (c1) AND (c):
    /// in SQLite the target table must not appear again in FROM.</summary>
    static List<Tok> UpdateFrom(List<Tok> w)
    {
        int from = TopLevel(w, "FROM");
        if (from < 0 || from + 1 >= w.Count || !w[from + 1].Text.Equals(w[1].Text, StringComparison.OrdinalIgnoreCase)) return null;
        int j = from + 2;
        if (j < w.Count && w[j].Is("INNER")) j++;
        if (j >= w.Count || !w[j].Is("JOIN"))   // FROM t alone: drop it
            return j >= w.Count || w[j].Is("WHERE") ? TSql.Spaced(w.Take(from).Concat(w.Skip(from + 2)).ToList()) : null;
        int on = TopLevel(w.Skip(j).ToList(), "ON") + j, end = w.Count, depth = 0;
        for (int k = on + 1; k < w.Count && end == w.Count; k++)
        {
            if (w[k].Is("(")) depth++; else if (w[k].Is(")")) depth--;
            else if (depth == 0 && w[k].Kind == TokenKind.Word && w[k].Text.ToUpperInvariant() is "JOIN" or "INNER" or "LEFT" or "RIGHT" or "CROSS" or "FULL" or "WHERE") end = k;
        }
        var result = w.Take(from + 1).Concat(w.GetRange(j + 1, on - j - 1)).Concat(w.GetRange(end, w.Count - end)).ToList();
        var cond = new List<Tok> { new(TokenKind.Sym, "(") }.Concat(w.GetRange(on + 1, end - on - 1)).Append(new Tok(TokenKind.Sym, ")")).ToList();
        int where = TopLevel(result, "WHERE");
        if (where < 0) return TSql.Spaced(result.Append(new Tok(TokenKind.Word, "WHERE")).Concat(cond).ToList());
        var filter = result.Skip(where + 1).Prepend(new Tok(TokenKind.Sym, "(")).Append(new Tok(TokenKind.Sym, ")"));
        return TSql.Spaced(result.Take(where + 1).Concat(cond).Append(new Tok(TokenKind.Word, "AND")).Concat(filter).ToList());
    }

    /// <summary>SELECT ... INTO target FROM ...: a new table with the source's column types, then its rows.</summary>
    Result SelectInto(List<Tok> w, int into, Dictionary<string, object> p)
    {
        int from = TopLevel(w, "FROM");
        int end = from < 0 ? w.Count : from;
        var target = w.GetRange(into + 1, end - into - 1);
        var select = w.Take(into).Concat(w.Skip(end)).ToList();
        var tr = TSql.Translate(TSql.Spaced(target), this);
        var sel = TSql.Translate(TSql.Spaced(select), this);
        string targetSql = tr.Sql.Trim();
        try
        {
            var src = w.Skip(from + 1).ToList();
            bool star = into == 2 && w[1].Is("*") && src.Count(x => x.Is(",") || x.Is("JOIN") || x.Is("WHERE")) == 0;
            // When the source is not a single table read with *, the new table comes from SQLite's
            // CREATE TABLE AS. Its columns then get only affinity types such as TEXT, NUM or INT
            // and no NOT NULL, where SQL Server's SELECT INTO keeps the source types and
            // nullability.
            if (star)
            {
                string srcSql = TSql.Translate(TSql.Spaced(src), this).Sql.Trim();
                int dot = srcSql.LastIndexOf('.');
                string schema = dot > 0 ? srcSql[..dot] : "main", name = dot > 0 ? srcSql[(dot + 1)..] : srcSql;
                string create = Scalar($"SELECT sql FROM {schema}.sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", ("@t", name.Trim('"'))) as string
                    ?? throw new SqlError(208, $"Invalid object name '{TSql.Render(src)}'.");
                var toks = TSql.Tokenize(create);
                int open = toks.FindIndex(x => x.Is("("));
                var cols = TSql.Items(toks, open + 1, TSql.Close(toks, open)).Where(it => it.Count > 0 && !(it[0].Kind == TokenKind.Word && it[0].Text.ToUpperInvariant() is "CONSTRAINT" or "PRIMARY" or "UNIQUE" or "FOREIGN" or "CHECK"))
                    .Select(it => { var (n, ty, rest) = TSql.Column(TSql.Words(it)); bool auto = rest.Any(x => x.Is("AUTOINCREMENT")); return $"{n.Sql} {TSql.Render(ty)}{(auto ? " PRIMARY KEY AUTOINCREMENT" : "")}"; });
                Catalog.Exec(conn, $"CREATE TABLE {targetSql} ({string.Join(", ", cols)})");
            }
            else Catalog.Exec(conn, $"CREATE TABLE {targetSql} AS {sel.Sql} LIMIT 0");
            using var cmd = Command($"INSERT INTO {targetSql} {sel.Sql}", p);
            return new Result { Count = cmd.ExecuteNonQuery(), Command = 0xC3 };
        }
        catch (SqliteException ex) { throw Map(ex, w, "INSERT", sel.Sql, p); }
    }

    // ---------- errors ----------

    SqlError Map(SqliteException ex, List<Tok> st, string kind, string sql, Dictionary<string, object> p)
    {
        string m = Regex.Match(ex.Message, @"SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline) is { Success: true } mm ? mm.Groups[1].Value : ex.Message;
        string Grab(string pattern) => Regex.Match(m, pattern) is { Success: true } g ? g.Groups[1].Value : "";
        switch (ex.SqliteExtendedErrorCode)
        {
            case 787: return ForeignKey(st, kind, sql, p);
            case 1555: case 2067: return Unique(Grab(@"failed: (.*)$"));
            case 1299:
                var parts = Grab(@"failed: (.*)$").Split('.');
                return new SqlError(515, $"Cannot insert the value NULL into column '{parts[^1]}', table '{Database}.dbo.{parts[0]}'; column does not allow nulls. {kind} fails.");
            case 275: return new SqlError(547, $"The {kind} statement conflicted with the CHECK constraint \"{Grab(@"failed: (.*)$")}\". The conflict occurred in database \"{Database}\", table \"dbo.{Target(st)}\".");
        }
        // SQLite busy or locked errors become 1222; SQL Server waits without limit by default and
        // raises 1222 only when LOCK_TIMEOUT is set.
        if (ex.SqliteErrorCode is 5 or 6) return new SqlError(1222, "Lock request time out period exceeded.");
        if (m.StartsWith("no such table: ")) return new SqlError(208, $"Invalid object name '{Grab(@"no such table: (?:\w+\.)?(.*)$")}'.");
        if (Regex.IsMatch(m, @"has \d+ columns but \d+ values were supplied|\d+ values for \d+ columns")) return new SqlError(213, "Column name or number of supplied values does not match table definition.");
        if (m.StartsWith("no such column: ")) return new SqlError(207, $"Invalid column name '{Grab(@"no such column: (.*)$")}'.");
        if (m.StartsWith("ambiguous column name: ")) return new SqlError(209, $"Ambiguous column name '{Grab(@": (.*)$")}'.");
        if (m.StartsWith("no such function: ")) return new SqlError(195, $"'{Grab(@": (.*)$")}' is not a recognized built-in function name.");
        if (m.StartsWith("no such index: ")) return new SqlError(3701, $"Cannot drop the index '{Grab(@": (.*)$")}', because it does not exist or you do not have permission.");
        if (Regex.IsMatch(m, "^(table|index|view) .* already exists")) return new SqlError(2714, $"There is already an object named '{Grab(@"^\w+ ""?(.*?)""? already exists")}' in the database.");
        if (m.Contains("syntax error")) return new SqlError(102, $"Incorrect syntax near '{Grab(@"near ""(.*)"": syntax error")}'.");
        if (m.StartsWith("incomplete input")) return new SqlError(102, $"Incorrect syntax near '{TSql.Words(st).Last().Text}'.");
        return new SqlError(50000, m);
    }

    /// <summary>Finds the foreign key a statement breaks: runs it again with deferred checks, reads foreign_key_check, undoes it.</summary>
    SqlError ForeignKey(List<Tok> st, string kind, string sql, Dictionary<string, object> p)
    {
        string child = null, parent = null, from = null, to = null;
        Catalog.Exec(conn, "SAVEPOINT fk_check");
        try
        {
            Catalog.Exec(conn, "PRAGMA defer_foreign_keys = ON");
            using (var cmd = Command(sql, p)) cmd.ExecuteNonQuery();
            var v = Catalog.Query(conn, "PRAGMA foreign_key_check").FirstOrDefault();
            if (v != null)
            {
                child = (string)v[0]; parent = (string)v[2];
                var fk = Catalog.Query(conn, "SELECT \"from\", \"to\" FROM pragma_foreign_key_list(@t) WHERE id = @i", ("@t", child), ("@i", v[3])).First();
                from = (string)fk[0]; to = fk[1] as string ?? Scalar("SELECT name FROM pragma_table_info(@t) WHERE pk = 1", ("@t", parent)) as string;
            }
        }
        catch (SqliteException) { }
        finally { Catalog.Exec(conn, "ROLLBACK TO fk_check"); Catalog.Exec(conn, "RELEASE fk_check"); Catalog.Exec(conn, "PRAGMA defer_foreign_keys = OFF"); }
        if (child == null) return new SqlError(547, $"The {kind} statement conflicted with a FOREIGN KEY constraint in database \"{Database}\".");
        string name = Catalog.Tables(conn).First(t => t.Name.Equals(child, StringComparison.OrdinalIgnoreCase)).FkName(parent, from);
        bool reference = !child.Equals(Target(st), StringComparison.OrdinalIgnoreCase);
        return reference
            ? new SqlError(547, $"The {kind} statement conflicted with the REFERENCE constraint \"{name}\". The conflict occurred in database \"{Database}\", table \"dbo.{child}\", column '{from}'.")
            : new SqlError(547, $"The {kind} statement conflicted with the FOREIGN KEY constraint \"{name}\". The conflict occurred in database \"{Database}\", table \"dbo.{parent}\", column '{to}'.");
    }

    SqlError Unique(string failed)
    {
        var cols = failed.Split(',').Select(x => x.Trim().Split('.')).ToList();
        string table = cols[0][0];
        var names = cols.Select(x => x[^1]).ToList();
        var t = Catalog.Tables(conn).FirstOrDefault(x => x.Name.Equals(table, StringComparison.OrdinalIgnoreCase));
        if (t != null)
        {
            bool Same(List<int> cids) => cids.Count == names.Count && cids.Select(c => t.Columns.First(x => x.cid == c).name).Zip(names).All(z => z.First.Equals(z.Second, StringComparison.OrdinalIgnoreCase));
            var pk = t.Columns.Where(x => x.pk > 0).OrderBy(x => x.pk).Select(x => x.cid).ToList();
            var ix = t.Indexes.FirstOrDefault(x => x.unique && x.origin != "pk" && Same(x.cids));
            if (ix.name != null && ix.origin == "c")
                return new SqlError(2601, $"Cannot insert duplicate key row in object 'dbo.{t.Name}' with unique index '{ix.name}'.");
            if (ix.name != null)
                return new SqlError(2627, $"Violation of UNIQUE KEY constraint '{t.UniqueName(ix.name, names)}'. Cannot insert duplicate key in object 'dbo.{t.Name}'.");
            if (Same(pk))
                return new SqlError(2627, $"Violation of PRIMARY KEY constraint '{t.PkName}'. Cannot insert duplicate key in object 'dbo.{t.Name}'.");
        }
        return new SqlError(2627, $"Violation of UNIQUE KEY constraint 'UQ_{table}'. Cannot insert duplicate key in object 'dbo.{table}'.");
    }
}
