// Stand-in for the WebApi server: its store, one SQLite database in the data folder.
// Generic tables are created (and widened) on demand by the generic Data calls; documents
// (notes, work orders, ...) are JSON texts in tables with an Id column (see schema.sql).
using System.Data;
using System.Globalization;
using System.Text.Json.Nodes;
using Microsoft.Data.Sqlite;

namespace WebApiStandIn;

/// <summary>One field of a generic row, as the client's Data/DataField models carry it.</summary>
public record Field(string Name, object Value, bool IsKey);

public sealed class Store
{
    private readonly string connectionString;

    public Store(string dataFolder)
    {
        Directory.CreateDirectory(dataFolder);
        var file = Path.Combine(dataFolder, "webapi.db");
        var isNew = !File.Exists(file);
        connectionString = new SqliteConnectionStringBuilder { DataSource = file, DefaultTimeout = 30 }.ToString();

        using var connection = Open();
        Execute(connection, "PRAGMA journal_mode=WAL");
        Execute(connection, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")));
        if (isNew) { Execute(connection, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.sql"))); }
    }

    public SqliteConnection Open()
    {
        var connection = new SqliteConnection(connectionString);
        connection.Open();
        return connection;
    }

    #region Commands
    public static SqliteCommand Command(SqliteConnection connection, string sql, params object[] values)
    {
        var command = connection.CreateCommand();
        command.CommandText = sql;
        for (int i = 0; i < values.Length; i++) { command.Parameters.AddWithValue($"@p{i}", ToDb(values[i])); }
        return command;
    }

    public static int Execute(SqliteConnection connection, string sql, params object[] values)
    {
        using var command = Command(connection, sql, values);
        return command.ExecuteNonQuery();
    }

    public static object Scalar(SqliteConnection connection, string sql, params object[] values)
    {
        using var command = Command(connection, sql, values);
        var value = command.ExecuteScalar();
        return value is DBNull ? null : value;
    }

    /// <summary>Runs a statement and returns its rows as a DataTable with a column type worked out from the values.</summary>
    public static DataTable Query(SqliteConnection connection, string sql, string tableName, params object[] values)
    {
        using var command = Command(connection, sql, values);
        using var reader = command.ExecuteReader();
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            rows.Add(row);
        }

        var table = new DataTable(string.IsNullOrWhiteSpace(tableName) ? "Table" : tableName);
        for (int i = 0; i < reader.FieldCount; i++)
        {
            var types = rows.Select(r => r[i]).Where(v => v is not DBNull).Select(v => v.GetType()).Distinct().ToList();
            var type = types.Count switch
            {
                0 => DeclaredType(reader.GetDataTypeName(i)),
                1 => types[0],
                _ => types.All(t => t == typeof(long) || t == typeof(double)) ? typeof(double) : typeof(string)
            };
            var name = reader.GetName(i);
            while (table.Columns.Contains(name)) { name += "1"; }
            table.Columns.Add(name, type);
        }
        foreach (var row in rows)
        {
            table.Rows.Add(row.Select((v, i) => v is DBNull ? v : System.Convert.ChangeType(v, table.Columns[i].DataType, CultureInfo.InvariantCulture)).ToArray());
        }
        return table;
    }

    private static Type DeclaredType(string declared)
    {
        declared = (declared ?? string.Empty).ToUpperInvariant();
        if (declared.Contains("INT")) { return typeof(long); }
        if (declared.Contains("REAL") || declared.Contains("FLOA") || declared.Contains("DOUB") || declared.Contains("NUM") || declared.Contains("DEC")) { return typeof(double); }
        if (declared.Contains("BLOB")) { return typeof(byte[]); }
        return typeof(string);
    }

    public static object ToDb(object value) => value switch
    {
        null => DBNull.Value,
        bool b => b ? 1L : 0L,
        JsonNode node => FromJson(node) ?? DBNull.Value,
        _ => value
    };

    /// <summary>A JSON value as the CLR value SQLite stores: string, long, double, bool or the JSON text of an object/array.</summary>
    public static object FromJson(JsonNode node)
    {
        if (node is not JsonValue value) { return node?.ToJsonString(Json.WriteOptions); }
        if (value.TryGetValue(out string s)) { return s; }
        if (value.TryGetValue(out bool b)) { return b; }
        if (value.TryGetValue(out long l)) { return l; }
        if (value.TryGetValue(out double d)) { return d; }
        return value.ToJsonString();
    }

    public static string Quote(string name)
    {
        if (string.IsNullOrWhiteSpace(name)) { throw new ApiError(400, "A table or field name is missing."); }
        return "\"" + name.Trim().Replace("\"", "\"\"") + "\"";
    }
    #endregion Commands

    #region Generic tables
    public static bool TableExists(SqliteConnection connection, string table) =>
        Scalar(connection, "SELECT count(*) FROM sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", table) is long n && n > 0;

    /// <summary>Columns of a table with their primary-key flag (empty when the table does not exist).</summary>
    public static Dictionary<string, bool> Columns(SqliteConnection connection, string table)
    {
        var columns = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        using var command = Command(connection, $"PRAGMA table_info({Quote(table)})");
        using var reader = command.ExecuteReader();
        while (reader.Read()) { columns[reader.GetString(1)] = reader.GetInt64(5) > 0; }
        return columns;
    }

    /// <summary>Creates the table, or adds the columns it lacks, so that it can hold the given fields.</summary>
    public static void EnsureTable(SqliteConnection connection, string table, IReadOnlyList<Field> fields)
    {
        var columns = Columns(connection, table);
        if (columns.Count == 0)
        {
            var keys = fields.Where(f => f.IsKey).ToList();
            var definitions = new List<string>();
            if (keys.Count == 0) { definitions.Add("\"Id\" INTEGER PRIMARY KEY AUTOINCREMENT"); }
            foreach (var field in fields)
            {
                var autoKey = keys.Count == 1 && field.IsKey && (field.Value is null or long);
                definitions.Add(Quote(field.Name) + (autoKey ? " INTEGER PRIMARY KEY AUTOINCREMENT" : ""));
            }
            if (keys.Count > 1 || (keys.Count == 1 && keys[0].Value is not (null or long)))
            {
                definitions.Add($"PRIMARY KEY ({string.Join(", ", keys.Select(k => Quote(k.Name)))})");
            }
            Execute(connection, $"CREATE TABLE {Quote(table)} ({string.Join(", ", definitions)})");
            return;
        }
        foreach (var field in fields.Where(f => !columns.ContainsKey(f.Name.Trim())))
        {
            Execute(connection, $"ALTER TABLE {Quote(table)} ADD COLUMN {Quote(field.Name)}");
        }
    }

    /// <summary>Inserts a row (a key left empty is generated) and returns the new row.</summary>
    public static DataTable Insert(SqliteConnection connection, string table, IReadOnlyList<Field> fields)
    {
        EnsureTable(connection, table, fields);
        var values = fields.Where(f => !(f.IsKey && f.Value is null)).ToList();
        var sql = values.Count == 0
            ? $"INSERT INTO {Quote(table)} DEFAULT VALUES"
            : $"INSERT INTO {Quote(table)} ({string.Join(", ", values.Select(f => Quote(f.Name)))}) VALUES ({string.Join(", ", values.Select((f, i) => $"@p{i}"))})";
        Execute(connection, sql, values.Select(f => f.Value).ToArray());
        return Query(connection, $"SELECT * FROM {Quote(table)} WHERE rowid = last_insert_rowid()", table);
    }

    /// <summary>Key fields of a row: those flagged IsKey, else the table's primary-key columns among the fields.</summary>
    public static List<Field> Keys(SqliteConnection connection, string table, IReadOnlyList<Field> fields)
    {
        var keys = fields.Where(f => f.IsKey).ToList();
        if (keys.Count == 0)
        {
            var columns = Columns(connection, table);
            keys = fields.Where(f => columns.TryGetValue(f.Name.Trim(), out var isKey) && isKey).ToList();
        }
        if (keys.Count == 0) { throw new ApiError(400, $"No key field given for table {table}."); }
        return keys;
    }

    private static string Where(List<Field> keys, int first) =>
        string.Join(" AND ", keys.Select((k, i) => $"{Quote(k.Name)} = @p{first + i}"));

    /// <summary>Updates the row found by its key fields and returns it; NotFound when no row has that key.</summary>
    public static DataTable Update(SqliteConnection connection, string table, IReadOnlyList<Field> fields)
    {
        if (!TableExists(connection, table)) { throw new ApiError(404, $"Table {table} does not exist."); }
        var keys = Keys(connection, table, fields);
        var values = fields.Except(keys).ToList();
        EnsureTable(connection, table, values);
        if (values.Count > 0)
        {
            var set = string.Join(", ", values.Select((f, i) => $"{Quote(f.Name)} = @p{i}"));
            var count = Execute(connection, $"UPDATE {Quote(table)} SET {set} WHERE {Where(keys, values.Count)}",
                values.Concat(keys).Select(f => f.Value).ToArray());
            if (count == 0) { throw new ApiError(404, $"No row of {table} has that key."); }
        }
        var row = Query(connection, $"SELECT * FROM {Quote(table)} WHERE {Where(keys, 0)}", table, keys.Select(k => k.Value).ToArray());
        if (row.Rows.Count == 0) { throw new ApiError(404, $"No row of {table} has that key."); }
        return row;
    }

    public static void Delete(SqliteConnection connection, string table, IReadOnlyList<Field> fields)
    {
        if (!TableExists(connection, table)) { throw new ApiError(404, $"Table {table} does not exist."); }
        var keys = Keys(connection, table, fields);
        if (Execute(connection, $"DELETE FROM {Quote(table)} WHERE {Where(keys, 0)}", keys.Select(k => k.Value).ToArray()) == 0)
        {
            throw new ApiError(404, $"No row of {table} has that key.");
        }
    }
    #endregion Generic tables

    #region Documents
    /// <summary>Reads the JSON document of a row of a document table, with its Id set; NotFound when missing.</summary>
    public static JsonObject Document(SqliteConnection connection, string table, long id, string what)
    {
        var text = Scalar(connection, $"SELECT Document FROM {Quote(table)} WHERE Id = @p0", id) as string
            ?? throw new ApiError(404, $"{what} {id} does not exist.");
        var document = JsonNode.Parse(text, Json.NodeOptions).AsObject();
        document["Id"] = id;
        return document;
    }

    /// <summary>Stores a document under a new Id (written into the document too) and returns that Id.</summary>
    public static long AddDocument(SqliteConnection connection, string table, JsonObject document, params (string Column, object Value)[] columns)
    {
        var names = string.Concat(columns.Select(c => ", " + Quote(c.Column)));
        var values = string.Concat(columns.Select((c, i) => $", @p{i + 1}"));
        Execute(connection, $"INSERT INTO {Quote(table)} (Document{names}) VALUES (@p0{values})",
            new object[] { "{}" }.Concat(columns.Select(c => c.Value)).ToArray());
        var id = (long)Scalar(connection, "SELECT last_insert_rowid()");
        SaveDocument(connection, table, id, document);
        return id;
    }

    public static void SaveDocument(SqliteConnection connection, string table, long id, JsonObject document)
    {
        document["Id"] = id;
        if (Execute(connection, $"UPDATE {Quote(table)} SET Document = @p0 WHERE Id = @p1", document.ToJsonString(Json.WriteOptions), id) == 0)
        {
            throw new ApiError(404, $"{table} {id} does not exist.");
        }
    }
    #endregion Documents
}
