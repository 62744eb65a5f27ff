// Stand-in for Microsoft SQL Server: T-SQL text -> SQLite text (tokens, names, functions, TOP, CONVERT, CREATE TABLE, ALTER COLUMN).
using System.Text;

namespace SqlServerStandIn;

enum TokenKind { Space, Word, Quoted, Str, Num, Param, Sym }

sealed record Tok(TokenKind Kind, string Text)
{
    public bool Is(string word) => (Kind == TokenKind.Word || Kind == TokenKind.Sym) && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
    public bool IsName => Kind == TokenKind.Word || Kind == TokenKind.Quoted;
    public string Sql => Kind switch
    {
        TokenKind.Str => "'" + Text.Replace("'", "''") + "'",
        TokenKind.Quoted => "\"" + Text.Replace("\"", "\"\"") + "\"",
        TokenKind.Space => " ",
        _ => Text
    };
}

/// <summary>What the translation needs from the session: names of other databases, identity and server values.</summary>
interface ITranslationContext
{
    string SchemaFor(string database);
    string Version { get; }
    int Spid { get; }
    long? LastIdentity { get; }
    int TranCount { get; }
}

static class TSql
{
    public static List<Tok> Tokenize(string sql)
    {
        var list = new List<Tok>();
        int i = 0, n = sql.Length;
        while (i < n)
        {
            char c = sql[i];
            int s = i;
            if (char.IsWhiteSpace(c)) { while (i < n && char.IsWhiteSpace(sql[i])) i++; list.Add(new Tok(TokenKind.Space, " ")); }
            else if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; list.Add(new Tok(TokenKind.Space, " ")); }
            else if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2; list.Add(new Tok(TokenKind.Space, " ")); }
            else if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\''))
            {
                if (c != '\'') i++;
                var b = new StringBuilder(); i++;
                while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { b.Append('\''); i += 2; continue; } i++; break; } b.Append(sql[i++]); }
                list.Add(new Tok(TokenKind.Str, b.ToString()));
            }
            else if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"'; var b = new StringBuilder(); i++;
                while (i < n) { if (sql[i] == close) { if (i + 1 < n && sql[i + 1] == close) { b.Append(close); i += 2; continue; } i++; break; } b.Append(sql[i++]); }
                list.Add(new Tok(TokenKind.Quoted, b.ToString()));
            }
            else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
            {
                while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(sql[i])) i++; }
                list.Add(new Tok(TokenKind.Num, sql[s..i]));
            }
            else if (c == '@') { i++; while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++; list.Add(new Tok(TokenKind.Param, sql[s..i])); }
            else if (char.IsLetter(c) || c == '_' || c == '#')
            {
                while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '#' || sql[i] == '$')) i++;
                list.Add(new Tok(TokenKind.Word, sql[s..i]));
            }
            else
            {
                string two = i + 1 < n ? sql.Substring(i, 2) : "";
                if (two is "<>" or "<=" or ">=" or "!=" or "||") { list.Add(new Tok(TokenKind.Sym, two)); i += 2; }
                else { list.Add(new Tok(TokenKind.Sym, c.ToString())); i++; }
            }
        }
        return list;
    }

    /// <summary>Splits a batch into statements at ';' and before the SET FMTONLY/NO_BROWSETABLE options SqlClient appends.</summary>
    public static List<List<Tok>> Split(List<Tok> toks)
    {
        var result = new List<List<Tok>>(); var cur = new List<Tok>();
        for (int i = 0; i < toks.Count; i++)
        {
            var t = toks[i];
            bool setOption = t.Is("SET") && Next(toks, i) is int j && j >= 0 && (toks[j].Is("FMTONLY") || toks[j].Is("NO_BROWSETABLE"));
            if (t.Is(";") || setOption)
            {
                if (cur.Any(x => x.Kind != TokenKind.Space)) result.Add(cur);
                cur = new List<Tok>();
                if (t.Is(";")) continue;
            }
            cur.Add(t);
        }
        if (cur.Any(x => x.Kind != TokenKind.Space)) result.Add(cur);
        return result.Select(Trim).ToList();
    }

    public static List<Tok> Trim(List<Tok> t)
    {
        int a = 0, b = t.Count;
        while (a < b && t[a].Kind == TokenKind.Space) a++;
        while (b > a && t[b - 1].Kind == TokenKind.Space) b--;
        return t.GetRange(a, b - a);
    }

    public static int Next(List<Tok> t, int i) { for (i++; i < t.Count; i++) if (t[i].Kind != TokenKind.Space) return i; return -1; }
    public static List<Tok> Words(List<Tok> t) => t.Where(x => x.Kind != TokenKind.Space).ToList();
    public static string Render(IEnumerable<Tok> t) => string.Concat(t.Select(x => x.Sql));

    /// <summary>Index of the ')' that closes the '(' at open.</summary>
    public static int Close(List<Tok> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Is("(")) depth++;
            else if (t[i].Is(")") && --depth == 0) return i;
        }
        return t.Count - 1;
    }

    /// <summary>Top-level comma-separated pieces between start and end (exclusive).</summary>
    public static List<List<Tok>> Items(List<Tok> t, int start, int end)
    {
        var items = new List<List<Tok>>(); var cur = new List<Tok>(); int depth = 0;
        for (int i = start; i < end; i++)
        {
            if (t[i].Is("(")) depth++;
            if (t[i].Is(")")) depth--;
            if (depth == 0 && t[i].Is(",")) { items.Add(Trim(cur)); cur = new List<Tok>(); continue; }
            cur.Add(t[i]);
        }
        items.Add(Trim(cur));
        return items;
    }

    // ---------- expression translation ----------

    public sealed class Translation { public string Sql; public Dictionary<string, string> Hints = new(StringComparer.OrdinalIgnoreCase); }

    public static Translation Translate(List<Tok> toks, ITranslationContext ctx)
    {
        var tr = new Translation();
        var sb = new StringBuilder();
        Emit(toks, 0, toks.Count, ctx, sb, tr);
        tr.Sql = sb.ToString();
        return tr;
    }

    static void Emit(List<Tok> t, int start, int end, ITranslationContext ctx, StringBuilder sb, Translation tr)
    {
        var limits = new List<(int at, string n)>();
        for (int i = start; i < end; i++)
        {
            foreach (var l in limits.Where(l => l.at == i)) sb.Append(" LIMIT ").Append(l.n).Append(' ');
            var tok = t[i];
            int nx = Next(t, i); bool call = nx >= 0 && nx < end && t[nx].Is("(");
            if (tok.Kind == TokenKind.Param && tok.Text.StartsWith("@@"))
            {
                sb.Append(tok.Text.ToUpperInvariant() switch
                {
                    "@@SPID" => ctx.Spid.ToString(),
                    "@@VERSION" => new Tok(TokenKind.Str, ctx.Version).Sql,
                    "@@IDENTITY" => ctx.LastIdentity?.ToString() ?? "NULL",
                    "@@ROWCOUNT" => "changes()",
                    "@@TRANCOUNT" => ctx.TranCount.ToString(),
                    _ => tok.Text
                });
            }
            else if (tok.Kind == TokenKind.Word && call && Function(t, i, nx, end, ctx, sb, tr) is int after && after > 0) i = after;
            else if (tok.Is("SELECT"))
            {
                sb.Append(tok.Text);
                int j = Next(t, i), used = i;
                if (j >= 0 && (t[j].Is("DISTINCT") || t[j].Is("ALL"))) { sb.Append(' ').Append(t[j].Text); used = j; j = Next(t, j); }
                if (j >= 0 && j < end && t[j].Is("TOP"))
                {
                    int k = Next(t, j); string n; int last;
                    if (t[k].Is("(")) { int c = Close(t, k); n = Render(t.GetRange(k + 1, c - k - 1)); last = c; }
                    else { n = t[k].Text; last = k; }
                    int depth = 0, scope = end;
                    for (int m = last + 1; m < end; m++)
                    {
                        if (t[m].Is("(")) depth++;
                        else if (t[m].Is(")") && depth-- == 0) { scope = m; break; }
                    }
                    limits.Add((scope, n));
                    i = last; sb.Append(' ');
                }
                else i = used;
            }
            else if (tok.IsName && nx >= 0 && nx < end && t[nx].Is(".")) i = Name(t, i, end, ctx, sb);
            else sb.Append(tok.Sql);
        }
        foreach (var l in limits.Where(l => l.at >= end)) sb.Append(" LIMIT ").Append(l.n);
    }

    /// <summary>Multi-part names: master.sys.x, sys.x, INFORMATION_SCHEMA.x, [db].[dbo].[t], dbo.t.</summary>
    static int Name(List<Tok> t, int i, int end, ITranslationContext ctx, StringBuilder sb)
    {
        var parts = new List<Tok> { t[i] }; int j = i;
        while (j + 1 < end && t[j + 1].Is("."))
        {
            if (j + 2 < end && t[j + 2].IsName) { parts.Add(t[j + 2]); j += 2; }
            else if (j + 2 < end && t[j + 2].Is(".")) { parts.Add(new Tok(TokenKind.Word, "")); j += 1; }
            else break;
        }
        string P(int k) => parts[k].Text;
        if (parts.Count >= 3 && P(0).Equals("master", StringComparison.OrdinalIgnoreCase) && P(1).Equals("sys", StringComparison.OrdinalIgnoreCase)) parts.RemoveAt(0);
        if (parts.Count >= 2 && (P(0).Equals("sys", StringComparison.OrdinalIgnoreCase) || P(0).Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)))
        { parts[0] = new Tok(TokenKind.Word, P(0) + "_" + P(1)); parts.RemoveAt(1); }
        else if (parts.Count >= 3 && (P(1).Equals("dbo", StringComparison.OrdinalIgnoreCase) || P(1) == ""))
        { parts[0] = new Tok(TokenKind.Quoted, ctx.SchemaFor(P(0))); parts.RemoveAt(1); }
        else if (parts.Count >= 2 && P(0).Equals("dbo", StringComparison.OrdinalIgnoreCase)) parts.RemoveAt(0);
        sb.Append(string.Join(".", parts.Select(p => p.Sql)));
        return j;
    }

    /// <summary>T-SQL functions; returns the index of the last token used, or -1 to emit the word as it is.</summary>
    static int Function(List<Tok> t, int i, int open, int end, ITranslationContext ctx, StringBuilder sb, Translation tr)
    {
        int close = Close(t, open);
        var args = Items(t, open + 1, close);
        string Arg(int k) { var b = new StringBuilder(); var a = args[k]; Emit(a, 0, a.Count, ctx, b, tr); return b.ToString(); }
        switch (t[i].Text.ToUpperInvariant())
        {
            case "GETDATE": case "SYSDATETIME": sb.Append("strftime('%Y-%m-%d %H:%M:%f','now','localtime')"); Hint(t, close, "datetime", tr); return close;
            case "GETUTCDATE": case "SYSUTCDATETIME": sb.Append("strftime('%Y-%m-%d %H:%M:%f','now')"); Hint(t, close, "datetime", tr); return close;
            // SCOPE_IDENTITY() and @@IDENTITY both become the same literal, taken from the context
            // when the text is translated. SQL Server keeps the two apart (for example across
            // triggers) and reads them when the statement runs.
            case "SCOPE_IDENTITY": sb.Append(ctx.LastIdentity?.ToString() ?? "NULL"); return close;
            case "ISNULL": sb.Append("ifnull"); return open - 1;
            // SQLite length counts trailing spaces, whereas SQL Server's LEN ignores them. For
            // example, 'ab  ' gives 4 here and 2 in SQL Server.
            case "LEN": sb.Append("length"); return open - 1;
            case "OBJECT_NAME": sb.Append($"(SELECT name FROM sys_objects WHERE object_id = ({Arg(0)}))"); return close;
            case "COL_NAME": sb.Append($"(SELECT name FROM sys_columns WHERE object_id = ({Arg(0)}) AND column_id = ({Arg(1)}))"); return close;
            case "CONVERT":
                {
                    // Only the target type and the expression are used. A third style argument is
                    // dropped, whereas SQL Server formats dates and numbers by it.
                    string type = Render(args[0]).Trim(); string expr = Arg(1);
                    string baseType = type.Split('(')[0].Trim().ToLowerInvariant();
                    sb.Append(baseType switch
                    {
                        "datetime" or "datetime2" or "smalldatetime" or "date" or "datetimeoffset" or "time" => $"tsql_{baseType.Replace("small", "").Replace("datetime2", "datetime")}({expr})",
                        "bit" => $"(CASE WHEN ({expr}) IS NULL THEN NULL WHEN ({expr}) <> 0 THEN 1 ELSE 0 END)",
                        "int" or "bigint" or "smallint" or "tinyint" => $"CAST({expr} AS INTEGER)",
                        "decimal" or "numeric" or "money" or "float" or "real" => $"CAST({expr} AS REAL)",
                        "varchar" or "nvarchar" or "char" or "nchar" => $"CAST({expr} AS TEXT)",
                        _ => $"CAST({expr} AS {type})"
                    });
                    Hint(t, close, type, tr);
                    return close;
                }
        }
        return -1;
    }

    /// <summary>The SQL Server type of an aliased select item that is a CONVERT or GETDATE: "f(..) [AS] alias".</summary>
    static void Hint(List<Tok> t, int close, string type, Translation tr)
    {
        int a = Next(t, close);
        if (a >= 0 && t[a].Is("AS")) a = Next(t, a);
        if (a >= 0 && t[a].IsName && !IsKeyword(t[a].Text)) tr.Hints[t[a].Text] = type;
    }

    static bool IsKeyword(string w) => w.ToUpperInvariant() is "FROM" or "WHERE" or "AND" or "OR" or "ORDER" or "GROUP" or "UNION" or "END" or "AS";

    // ---------- CREATE TABLE ----------

    static readonly string[] ConstraintWords = { "CONSTRAINT", "PRIMARY", "NOT", "NULL", "UNIQUE", "CHECK", "DEFAULT", "COLLATE", "REFERENCES", "IDENTITY", "GENERATED", "AS", "ROWGUIDCOL", "CLUSTERED", "NONCLUSTERED" };

    public static bool IsTextType(string type) { var b = type.Split('(')[0].Trim().ToLowerInvariant(); return b is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml"; }

    /// <summary>Column definition split as name, type text and the rest.</summary>
    public static (Tok name, List<Tok> type, List<Tok> rest) Column(List<Tok> item)
    {
        var w = Words(item);
        int k = 1; var type = new List<Tok>();
        if (k < w.Count && !ConstraintWords.Contains(w[k].Text.ToUpperInvariant()))
        {
            type.Add(w[k++]);
            if (k < w.Count && w[k].Is("(")) { int c = k; while (c < w.Count && !w[c].Is(")")) c++; type.AddRange(w.GetRange(k, c - k + 1)); k = c + 1; }
        }
        return (w[0], type, w.GetRange(k, w.Count - k));
    }

    public static string TypeSql(List<Tok> type) => Render(type.Select(x => x.Is("max") ? new Tok(TokenKind.Num, "-1") : x)).Replace(" ", "");

    /// <summary>CREATE TABLE t (...) in T-SQL -> SQLite: IDENTITY as INTEGER PRIMARY KEY AUTOINCREMENT, (max), CLUSTERED, ON [PRIMARY], case-insensitive text.</summary>
    public static List<Tok> CreateTable(List<Tok> toks)
    {
        int open = toks.FindIndex(x => x.Is("("));
        if (open < 0) return toks;
        int close = Close(toks, open);
        var items = Items(toks, open + 1, close);
        var cols = items.Where(it => it.Count > 0 && !(it[0].Kind == TokenKind.Word && it[0].Text.ToUpperInvariant() is "CONSTRAINT" or "PRIMARY" or "UNIQUE" or "FOREIGN" or "CHECK")).ToList();
        var identity = cols.FirstOrDefault(c => Words(c).Any(x => x.Is("IDENTITY")));
        string identityName = identity == null ? null : Column(identity).name.Text;
        bool inlinePk = identity != null && Words(identity).Any(x => x.Is("PRIMARY"));
        string pkName = null; bool movedPk = false;
        var outItems = new List<string>();
        foreach (var it in items)
        {
            if (it.Count == 0) continue;
            var w = Words(it).Where(x => !x.Is("CLUSTERED") && !x.Is("NONCLUSTERED")).ToList();
            if (!cols.Contains(it))
            {
                int p = w.FindIndex(x => x.Is("PRIMARY"));
                if (identity != null && !inlinePk && p >= 0)
                {
                    int o = w.FindIndex(p, x => x.Is("("));
                    var keyCols = Items(w, o + 1, Close(w, o)).Select(c => c[0].Text).ToList();
                    if (keyCols.Count == 1 && keyCols[0].Equals(identityName, StringComparison.OrdinalIgnoreCase))
                    { if (w[0].Is("CONSTRAINT")) pkName = w[1].Text; movedPk = true; continue; }
                }
                outItems.Add(Render(Spaced(w)));
                continue;
            }
            var (name, type, rest) = Column(w);
            var r = new List<Tok>();
            for (int k = 0; k < rest.Count; k++)
            {
                // IDENTITY(seed, increment) is skipped with its arguments, so AUTOINCREMENT starts
                // at 1 and steps by 1. SQL Server uses the declared seed and increment.
                if (rest[k].Is("IDENTITY")) { if (k + 1 < rest.Count && rest[k + 1].Is("(")) k = Close(rest, k + 1); continue; }
                if (rest[k].Is("ROWGUIDCOL")) continue;
                r.Add(rest[k]);
            }
            string def;
            if (it == identity)
            {
                string pk = Render(Spaced(r.Where(x => !x.Is("NULL") && !x.Is("NOT")).ToList()));
                def = $"{name.Sql} INTEGER NOT NULL " + (inlinePk ? pk.Replace("PRIMARY KEY", "PRIMARY KEY AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) : "{PK}" + pk);
            }
            else
            {
                string ts = TypeSql(type);
                // SQLite NOCASE folds only ASCII letters. Non-ASCII letters therefore still
                // compare case-sensitively, unlike in SQL Server's case-insensitive collations.
                bool collate = IsTextType(ts) && !r.Any(x => x.Is("COLLATE"));
                def = $"{name.Sql} {ts}{(collate ? " COLLATE NOCASE" : "")} {Render(Spaced(WrapDefaults(r)))}";
            }
            outItems.Add(def.Trim());
        }
        if (identity != null && !inlinePk)
        {
            bool otherPk = !movedPk && items.Any(it => Words(it).Any(x => x.Is("PRIMARY")));
            string pk = otherPk ? "" : (pkName != null ? $"CONSTRAINT \"{pkName}\" " : "") + "PRIMARY KEY AUTOINCREMENT ";
            outItems = outItems.Select(d => d.Replace("{PK}", pk)).ToList();
        }
        var head = Render(toks.GetRange(0, open));
        return Tokenize($"{head}({string.Join(", ", outItems)})");
    }

    /// <summary>DEFAULT f() -> DEFAULT (f()): SQLite takes a function default only in parentheses.</summary>
    public static List<Tok> WrapDefaults(List<Tok> w)
    {
        var r = new List<Tok>();
        for (int k = 0; k < w.Count; k++)
        {
            r.Add(w[k]);
            if (w[k].Is("DEFAULT") && k + 2 < w.Count && w[k + 1].Kind == TokenKind.Word && w[k + 2].Is("("))
            {
                int c = Close(w, k + 2);
                r.Add(new Tok(TokenKind.Sym, "(")); r.AddRange(w.GetRange(k + 1, c - k)); r.Add(new Tok(TokenKind.Sym, ")"));
                k = c;
            }
        }
        return r;
    }

    public static List<Tok> Spaced(List<Tok> w)
    {
        var r = new List<Tok>();
        foreach (var x in w) { if (r.Count > 0 && r[^1].Kind != TokenKind.Sym && x.Kind != TokenKind.Sym) r.Add(new Tok(TokenKind.Space, " ")); r.Add(x); }
        return r;
    }

    /// <summary>Rewrites one column of a stored CREATE TABLE text with a new type (ALTER COLUMN); returns the new CREATE TABLE text under newName.</summary>
    public static string AlterColumn(string createSql, string newName, string column, List<Tok> newSpec)
    {
        var toks = Tokenize(createSql);
        int open = toks.FindIndex(x => x.Is("("));
        var items = Items(toks, open + 1, Close(toks, open));
        var specWords = Words(newSpec);
        var (_, newType, newRest) = Column(new List<Tok> { new Tok(TokenKind.Word, column) }.Concat(specWords).ToList());
        bool found = false;
        var outItems = items.Select(it =>
        {
            var w = Words(it);
            if (w.Count == 0 || !w[0].IsName || !w[0].Text.Equals(column, StringComparison.OrdinalIgnoreCase)) return Render(it);
            found = true;
            var (name, _, rest) = Column(w);
            var keep = new List<Tok>();
            for (int k = 0; k < rest.Count; k++)
            {
                if (rest[k].Is("NOT") && k + 1 < rest.Count && rest[k + 1].Is("NULL")) { k++; continue; }
                if (rest[k].Is("NULL")) continue;
                if (rest[k].Is("COLLATE")) { k++; continue; }
                keep.Add(rest[k]);
            }
            string ts = TypeSql(newType);
            return $"{name.Sql} {ts}{(IsTextType(ts) ? " COLLATE NOCASE" : "")} {Render(Spaced(newRest))} {Render(Spaced(keep))}".Trim();
        }).ToList();
        if (!found) throw new SqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{column}' does not exist in table.");
        return $"CREATE TABLE \"{newName}\" ({string.Join(", ", outItems)})";
    }

    /// <summary>Constraints declared in a stored CREATE TABLE text: (kind PK/UQ/FK, name or null, columns, referenced table).</summary>
    public static List<(string kind, string name, List<string> cols, string refTable)> Constraints(string createSql)
    {
        var list = new List<(string, string, List<string>, string)>();
        if (string.IsNullOrEmpty(createSql)) return list;
        var toks = Tokenize(createSql);
        int open = toks.FindIndex(x => x.Is("("));
        if (open < 0) return list;
        foreach (var it in Items(toks, open + 1, Close(toks, open)))
        {
            var w = Words(it);
            if (w.Count == 0) continue;
            bool table = w[0].Kind == TokenKind.Word && w[0].Text.ToUpperInvariant() is "CONSTRAINT" or "PRIMARY" or "UNIQUE" or "FOREIGN" or "CHECK";
            string col = table ? null : w[0].Text;
            for (int k = table ? 0 : 1; k < w.Count; k++)
            {
                string name = null;
                if (w[k].Is("CONSTRAINT") && k + 1 < w.Count) { name = w[k + 1].Text; k += 2; if (k >= w.Count) break; }
                string kind = w[k].Is("PRIMARY") ? "PK" : w[k].Is("UNIQUE") ? "UQ" : w[k].Is("FOREIGN") || w[k].Is("REFERENCES") ? "FK" : null;
                if (kind == null) continue;
                var cols = new List<string>();
                int o = k + 1;
                while (o < w.Count && !w[o].Is("(") && !w[o].Is("REFERENCES") && !w[o].Is("CONSTRAINT")) o++;
                if (!w[k].Is("REFERENCES") && o < w.Count && w[o].Is("(") && (table || kind != "FK"))
                { cols = Items(w, o + 1, Close(w, o)).Where(c => c.Count > 0).Select(c => c[0].Text).ToList(); k = Close(w, o); }
                if (cols.Count == 0 && col != null) cols.Add(col);
                string refTable = null;
                if (kind == "FK") { int r = w.FindIndex(k, x => x.Is("REFERENCES")); if (r >= 0 && r + 1 < w.Count) { refTable = w[r + 1].Text; k = r + 1; } }
                list.Add((kind, name, cols, refTable));
            }
        }
        return list;
    }
}
