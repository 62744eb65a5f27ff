// Stand-in for Microsoft SQL Server: the master catalog of databases (catalog.db in the data folder) and the
// sys.* / INFORMATION_SCHEMA views, filled from SQLite's own schema into temp tables of a session.
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

sealed record DatabaseEntry(int Id, string Name, string File, string LogFile, string LogicalName, string Created);

sealed class Catalog
{
    public readonly string Folder;
    readonly string file;
    static readonly object Gate = new();

    public Catalog(string folder)
    {
        Folder = Path.GetFullPath(folder);
        Directory.CreateDirectory(Folder);
        file = Path.Combine(Folder, "catalog.db");
        Run("CREATE TABLE IF NOT EXISTS databases (database_id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT NOT NULL UNIQUE COLLATE NOCASE, file TEXT NOT NULL, log_file TEXT, logical_name TEXT, create_date TEXT)");
        if (Find("master") == null)
        {
            string master = Path.Combine(Folder, "master.mdf");
            CreateFile(master);
            Add("master", master, Path.Combine(Folder, "mastlog.ldf"), "master");
        }
    }

    public static SqliteConnection Open(string path)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, DefaultTimeout = 30 }.ToString());
        c.Open();
        return c;
    }

    public static void Exec(SqliteConnection c, string sql, params (string, object)[] p)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in p) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        cmd.ExecuteNonQuery();
    }

    public static List<object[]> Query(SqliteConnection c, string sql, params (string, object)[] p)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in p) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        using var r = cmd.ExecuteReader();
        var rows = new List<object[]>();
        while (r.Read()) { var a = new object[r.FieldCount]; r.GetValues(a); rows.Add(a); }
        return rows;
    }

    void Run(string sql, params (string, object)[] p) { lock (Gate) { using var c = Open(file); Exec(c, sql, p); } }

    public List<DatabaseEntry> List()
    {
        lock (Gate)
        {
            using var c = Open(file);
            return Query(c, "SELECT database_id, name, file, log_file, logical_name, create_date FROM databases ORDER BY database_id")
                .Select(r => new DatabaseEntry(Convert.ToInt32(r[0]), (string)r[1], (string)r[2], r[3] as string, r[4] as string, r[5] as string)).ToList();
        }
    }

    public DatabaseEntry Find(string name) => List().FirstOrDefault(d => d.Name.Equals(name, StringComparison.OrdinalIgnoreCase));

    public void Add(string name, string dataFile, string logFile, string logicalName)
    {
        if (Find(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        Run("INSERT INTO databases (name, file, log_file, logical_name, create_date) VALUES (@n, @f, @l, @g, @d)",
            ("@n", name), ("@f", dataFile), ("@l", logFile), ("@g", logicalName ?? name), ("@d", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")));
    }

    public void Replace(string name, string dataFile, string logFile, string logicalName)
    {
        if (Find(name) == null) Add(name, dataFile, logFile, logicalName);
        else Run("UPDATE databases SET file=@f, log_file=@l, logical_name=@g WHERE name=@n", ("@n", name), ("@f", dataFile), ("@l", logFile), ("@g", logicalName ?? name));
    }

    /// <summary>Paths a client gives in Windows form are taken with '/' on this machine.</summary>
    public static string LocalPath(string path) => Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;

    /// <summary>A new database file in this stand-in's format: an empty SQLite database.</summary>
    public static void CreateFile(string path)
    {
        if (Path.GetDirectoryName(path) is { Length: > 0 } dir) Directory.CreateDirectory(dir);
        using var c = Open(path);
        Exec(c, "PRAGMA user_version = 1");
    }

    public static bool IsDatabaseFile(string path)
    {
        using var f = File.OpenRead(path);
        // A zero-length file counts as a database file here, where SQL Server rejects a file
        // without a valid header.
        if (f.Length == 0) return true;
        var head = new byte[16];
        return f.Read(head, 0, 16) == 16 && System.Text.Encoding.ASCII.GetString(head) == "SQLite format 3\0";
    }

    /// <summary>
    /// An id is a hash of the lowercased name masked to 31 bits, so a name gets the same id in
    /// every database and after a drop and re-create, where SQL Server assigns object_id when the
    /// object is created.
    /// </summary>
    public static int ObjectId(string name) => name == null ? 0 : (int)(Fnv(name.ToLowerInvariant()) & 0x7FFFFFFF);
    static uint Fnv(string s) { uint h = 2166136261; foreach (char ch in s) { h ^= ch; h *= 16777619; } return h; }

    // ---------- sys.* and INFORMATION_SCHEMA ----------

    static readonly string[] Views =
    {
        "sys_databases (name nvarchar(128) COLLATE NOCASE, database_id int, create_date datetime, state_desc nvarchar(60), compatibility_level tinyint)",
        "sysdatabases (name nvarchar(128) COLLATE NOCASE, dbid smallint, filename nvarchar(260), crdate datetime)",
        "sys_master_files (database_id int, file_id int, type tinyint, type_desc nvarchar(60), name nvarchar(128) COLLATE NOCASE, physical_name nvarchar(260), size int)",
        "sys_objects (object_id int, name nvarchar(128) COLLATE NOCASE, schema_id int, parent_object_id int, type char(2), type_desc nvarchar(60), is_ms_shipped bit)",
        "sys_tables (object_id int, name nvarchar(128) COLLATE NOCASE, schema_id int, type char(2), type_desc nvarchar(60), is_ms_shipped bit)",
        "sys_columns (object_id int, name nvarchar(128) COLLATE NOCASE, column_id int, max_length smallint, is_nullable bit, is_identity bit)",
        "sys_indexes (object_id int, name nvarchar(128) COLLATE NOCASE, index_id int, type_desc nvarchar(60), is_unique bit, is_primary_key bit, is_unique_constraint bit)",
        "sys_index_columns (object_id int, index_id int, index_column_id int, column_id int, key_ordinal int)",
        "sys_foreign_keys (object_id int, name nvarchar(128) COLLATE NOCASE, parent_object_id int, referenced_object_id int, delete_referential_action tinyint, update_referential_action tinyint)",
        "sys_foreign_key_columns (constraint_object_id int, constraint_column_id int, parent_object_id int, parent_column_id int, referenced_object_id int, referenced_column_id int)",
        "sys_procedures (object_id int, name nvarchar(128) COLLATE NOCASE, is_ms_shipped bit)",
        "INFORMATION_SCHEMA_TABLES (TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128) COLLATE NOCASE, TABLE_TYPE varchar(10))",
        "INFORMATION_SCHEMA_COLUMNS (TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128) COLLATE NOCASE, COLUMN_NAME nvarchar(128) COLLATE NOCASE, ORDINAL_POSITION int, COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE varchar(3), DATA_TYPE nvarchar(128), CHARACTER_MAXIMUM_LENGTH int, NUMERIC_PRECISION tinyint, NUMERIC_SCALE int)",
        "INFORMATION_SCHEMA_CONSTRAINT_COLUMN_USAGE (TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128) COLLATE NOCASE, COLUMN_NAME nvarchar(128) COLLATE NOCASE, CONSTRAINT_CATALOG nvarchar(128), CONSTRAINT_SCHEMA nvarchar(128), CONSTRAINT_NAME nvarchar(128) COLLATE NOCASE)",
    };

    public sealed record Table(string Name, string Sql, bool IsView, List<(int cid, string name, string type, bool notNull, string dflt, int pk)> Columns,
        List<(string kind, string name, List<string> cols, string refTable)> Constraints, List<(int id, string table, string from, string to, string onUpdate, string onDelete)> Fks,
        List<(string name, bool unique, string origin, List<int> cids)> Indexes)
    {
        public bool Identity => Sql != null && Sql.Contains("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase);
        public string PkName => Constraints.FirstOrDefault(c => c.kind == "PK").name ?? $"PK_{Name}";
        public string FkName(string refTable, string from)
        {
            var fk = Constraints.FirstOrDefault(c => c.kind == "FK" && c.refTable != null && c.refTable.Equals(refTable, StringComparison.OrdinalIgnoreCase) && c.cols.Any(x => x.Equals(from, StringComparison.OrdinalIgnoreCase)));
            return fk.name ?? $"FK_{Name}_{refTable}_{from}";
        }
        public string UniqueName(string index, List<string> cols)
        {
            var uq = Constraints.FirstOrDefault(c => c.kind == "UQ" && c.cols.Count == cols.Count && c.cols.Zip(cols).All(p => p.First.Equals(p.Second, StringComparison.OrdinalIgnoreCase)));
            return uq.name ?? index;
        }
    }

    /// <summary>The tables of one schema of a connection, read from sqlite_master and the pragmas.</summary>
    public static List<Table> Tables(SqliteConnection c, string schema = "main")
    {
        var list = new List<Table>();
        foreach (var r in Query(c, $"SELECT name, sql, type FROM \"{schema}\".sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\\_\\_%' ESCAPE '\\' ORDER BY name"))
        {
            string name = (string)r[0], sql = r[1] as string;
            var cols = Query(c, "SELECT cid, name, type, \"notnull\", dflt_value, pk FROM pragma_table_info(@t, @s)", ("@t", name), ("@s", schema))
                .Select(x => (Convert.ToInt32(x[0]), (string)x[1], (string)x[2], Convert.ToInt64(x[3]) != 0, x[4] as string, Convert.ToInt32(x[5]))).ToList();
            var fks = Query(c, "SELECT id, \"table\", \"from\", \"to\", on_update, on_delete FROM pragma_foreign_key_list(@t, @s) ORDER BY id, seq", ("@t", name), ("@s", schema))
                .Select(x => (Convert.ToInt32(x[0]), (string)x[1], (string)x[2], x[3] as string, (string)x[4], (string)x[5])).ToList();
            var idx = Query(c, "SELECT name, \"unique\", origin FROM pragma_index_list(@t, @s) ORDER BY seq DESC", ("@t", name), ("@s", schema))
                .Select(x => ((string)x[0], Convert.ToInt64(x[1]) != 0, (string)x[2],
                    Query(c, "SELECT cid FROM pragma_index_info(@i, @s) ORDER BY seqno", ("@i", x[0]), ("@s", schema)).Select(y => Convert.ToInt32(y[0])).ToList())).ToList();
            list.Add(new Table(name, sql, (string)r[2] == "view", cols, TSql.Constraints(sql), fks, idx));
        }
        return list;
    }

    static string Default(string d)
    {
        if (d == null) return null;
        while (d.StartsWith('(') && TSql.Close(TSql.Tokenize(d), 0) == TSql.Tokenize(d).Count - 1) d = d[1..^1].Trim();
        return double.TryParse(d, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out _) ? $"(({d}))" : $"({d})";
    }

    /// <summary>Fills the session's temp tables behind sys.* and INFORMATION_SCHEMA from the current database and the catalog.</summary>
    public void Refresh(SqliteConnection c, string database)
    {
        foreach (var v in Views) { string n = v[..v.IndexOf(' ')]; Exec(c, $"DROP TABLE IF EXISTS temp.{n}"); Exec(c, $"CREATE TEMP TABLE {v}"); }
        void Ins(string table, params object[] values)
        {
            string ps = string.Join(",", values.Select((_, i) => "@p" + i));
            Exec(c, $"INSERT INTO temp.{table} VALUES ({ps})", values.Select((v, i) => ("@p" + i, v is bool b ? (b ? 1 : 0) : v)).ToArray());
        }
        foreach (var d in List())
        {
            // Every database is listed ONLINE at compatibility level 160 whatever its state, where
            // SQL Server reports each database's own state and level.
            Ins("sys_databases", d.Name, d.Id, d.Created, "ONLINE", 160);
            Ins("sysdatabases", d.Name, d.Id, d.File, d.Created);
            Ins("sys_master_files", d.Id, 1, 0, "ROWS", d.LogicalName, d.File, File.Exists(d.File) ? (int)((new FileInfo(d.File).Length + 8191) / 8192) : 0);
            if (d.LogFile != null) Ins("sys_master_files", d.Id, 2, 1, "LOG", d.LogicalName + "_log", d.LogFile, File.Exists(d.LogFile) ? (int)((new FileInfo(d.LogFile).Length + 8191) / 8192) : 0);
        }
        foreach (var t in Tables(c))
        {
            int oid = ObjectId(t.Name);
            Ins("sys_objects", oid, t.Name, 1, 0, t.IsView ? "V" : "U", t.IsView ? "VIEW" : "USER_TABLE", false);
            Ins("INFORMATION_SCHEMA_TABLES", database, "dbo", t.Name, t.IsView ? "VIEW" : "BASE TABLE");
            if (t.IsView) continue;
            Ins("sys_tables", oid, t.Name, 1, "U", "USER_TABLE", false);
            var pkCols = t.Columns.Where(x => x.pk > 0).OrderBy(x => x.pk).ToList();
            foreach (var col in t.Columns)
            {
                var ty = Types.FromDecl(col.type);
                bool identity = t.Identity && pkCols.Count == 1 && col.pk == 1;
                string dataType = identity ? "int" : col.type.Split('(')[0].Trim().ToLowerInvariant();
                int? len = ty?.Kind is TdsKind.NVarChar or TdsKind.VarBinary ? ty.Size : null;
                // max_length is doubled for every text type, char and varchar included, and is 8
                // for any type without a size such as int, bit or decimal; SQL Server gives
                // varchar(n) n bytes, int 4 and bit 1.
                Ins("sys_columns", oid, col.name, col.cid + 1, ty?.Kind == TdsKind.NVarChar && ty.Size > 0 ? ty.Size * 2 : len ?? 8, !col.notNull && !identity, identity);
                // NUMERIC_PRECISION is null here for float and real columns, where SQL Server
                // gives 53 and 24.
                Ins("INFORMATION_SCHEMA_COLUMNS", database, "dbo", t.Name, col.name, col.cid + 1, Default(col.dflt), col.notNull || col.pk > 0 ? "NO" : "YES", dataType, len,
                    ty?.Kind == TdsKind.Decimal ? ty.Precision : ty?.Kind == TdsKind.Int ? ty.Size switch { 1 => 3, 2 => 5, 4 => 10, _ => 19 } : null, ty?.Kind == TdsKind.Decimal ? ty.Scale : ty?.Kind == TdsKind.Int ? 0 : null);
            }
            int indexId = 1;
            if (pkCols.Count > 0)
            {
                // The primary key is always shown as CLUSTERED and each other index as
                // NONCLUSTERED, whatever was declared; SQL Server reports the kind each was
                // created with.
                Ins("sys_indexes", oid, t.PkName, 1, "CLUSTERED", true, true, false);
                Ins("sys_objects", ObjectId(t.PkName), t.PkName, 1, oid, "PK", "PRIMARY_KEY_CONSTRAINT", false);
                for (int k = 0; k < pkCols.Count; k++)
                {
                    Ins("sys_index_columns", oid, 1, k + 1, pkCols[k].cid + 1, k + 1);
                    Ins("INFORMATION_SCHEMA_CONSTRAINT_COLUMN_USAGE", database, "dbo", t.Name, pkCols[k].name, database, "dbo", t.PkName);
                }
            }
            foreach (var ix in t.Indexes.Where(x => x.origin != "pk"))
            {
                var names = ix.cids.Select(cid => t.Columns.First(x => x.cid == cid).name).ToList();
                string name = ix.origin == "u" ? t.UniqueName(ix.name, names) : ix.name;
                Ins("sys_indexes", oid, name, ++indexId, "NONCLUSTERED", ix.unique, false, ix.origin == "u");
                for (int k = 0; k < ix.cids.Count; k++) Ins("sys_index_columns", oid, indexId, k + 1, ix.cids[k] + 1, k + 1);
                if (ix.origin == "u")
                {
                    Ins("sys_objects", ObjectId(name), name, 1, oid, "UQ", "UNIQUE_CONSTRAINT", false);
                    foreach (var n in names) Ins("INFORMATION_SCHEMA_CONSTRAINT_COLUMN_USAGE", database, "dbo", t.Name, n, database, "dbo", name);
                }
            }
            foreach (var g in t.Fks.GroupBy(x => x.id))
            {
                var first = g.First();
                string name = t.FkName(first.table, first.from);
                int fid = ObjectId(name), rid = ObjectId(first.table);
                Ins("sys_objects", fid, name, 1, oid, "F", "FOREIGN_KEY_CONSTRAINT", false);
                Ins("sys_foreign_keys", fid, name, oid, rid, Action(first.onDelete), Action(first.onUpdate));
                int k = 0;
                foreach (var fk in g)
                {
                    int pcol = t.Columns.First(x => x.name.Equals(fk.from, StringComparison.OrdinalIgnoreCase)).cid + 1;
                    var rcol = Query(c, "SELECT cid + 1 FROM pragma_table_info(@t) WHERE name = @c OR (@c IS NULL AND pk = @k)", ("@t", fk.table), ("@c", fk.to), ("@k", k + 1)).FirstOrDefault();
                    Ins("sys_foreign_key_columns", fid, ++k, oid, pcol, rid, rcol?[0]);
                    Ins("INFORMATION_SCHEMA_CONSTRAINT_COLUMN_USAGE", database, "dbo", t.Name, fk.from, database, "dbo", name);
                }
            }
        }
    }

    static int Action(string a) => a switch { "CASCADE" => 1, "SET NULL" => 2, "SET DEFAULT" => 3, _ => 0 };
}
