// The SQLite side of the SQL Server stand-in (see Program.cs): opens one SQLite file per database
// name, creates new ones from the T-SQL schema, translates the T-SQL the parts send, and gives
// SQLite SQL Server's rules where the code leans on them:
//  - text compares case-insensitively and ignoring trailing spaces: columns have the CI collation,
//    and so have the results of rtrim/ltrim/upper/lower/isnull (SQLite would compare those byte by
//    byte); other expressions, such as two literals, still compare byte by byte;
//  - datetime columns have the DT collation, which compares values as dates, so a datetime column
//    compared with 'MM/dd/yyyy' text or a datetime parameter, or ordered, behaves as a date;
//  - text stored into datetime and number columns is converted by triggers, as SQL Server converts
//    it: dates (US 'MM/dd/yyyy [hh:mm:ss AM]', ISO, or a time of day on 1900-01-01; '' is
//    1900-01-01) are stored as 'yyyy-MM-dd HH:mm:ss.fff', '' becomes 0 in number columns, and text
//    that does not convert is an error, as on SQL Server.
// T-SQL translated (only what the parts use): isnull -> ifnull, len() (trailing spaces ignored),
// N'..' literals, @@IDENTITY and SCOPE_IDENTITY() -> last_insert_rowid(), getdate(), TOP n -> LIMIT n
// (also in a sub-select), INSERT without INTO, DELETE without FROM, '+' next to a string literal ->
// '||', parameter names in any case, CREATE TABLE and ALTER TABLE ADD with T-SQL types, CREATE
// DATABASE (from the schema), USE db;
// SET options are ignored. [bracketed] names are SQLite syntax already.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

sealed partial class Sql : IDisposable
{
    public static string DataDir, SchemaOption;
    static readonly object CreateLock = new();
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly DateTime Base = new(1900, 1, 1);
    public readonly string Name;
    readonly SqliteConnection c;

    // The schema: --schema, else database/schema.sql in the current directory or the nearest folder
    // above it, else in the nearest folder above the executable.
    public static string SchemaFile => SchemaOption ?? FindUp(Directory.GetCurrentDirectory()) ?? FindUp(AppContext.BaseDirectory);

    static string FindUp(string dir)
    {
        for (var d = new DirectoryInfo(dir); d != null; d = d.Parent)
            if (Path.Combine(d.FullName, "database", "schema.sql") is var f && File.Exists(f)) return f;
        return null;
    }

    // As on SQL Server, a database must exist before a login or USE names it: CREATE DATABASE (or
    // the --create option) makes it from the schema. master always exists and holds no tables.
    public static Sql Open(string name, bool create = false) => new(name, create);

    Sql(string name, bool create)
    {
        if (!Regex.IsMatch(name, @"^\w[\w.-]*$")) throw new ArgumentException($"Database name '{name}' is not usable as a file name.");
        Name = name;
        string file = Path.Combine(DataDir, name.ToLowerInvariant() + ".db");
        lock (CreateLock)
        {
            Directory.CreateDirectory(DataDir);
            bool fresh = !File.Exists(file);
            if (fresh && !create && !name.Equals("master", StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException($"Database '{name}' does not exist.");
            c = new SqliteConnection($"Data Source={file};Pooling=False");
            c.Open();
            c.CreateCollation("CI", Ci);
            c.CreateCollation("DT", Dt);
            c.CreateFunction<object, object>("len", v => v is null or DBNull ? null : (long)Num.Str(v).TrimEnd(' ').Length, true);
            c.CreateFunction<object, string, object>("conv", Conv, true);
            c.CreateFunction("getdate", () => Canon(DateTime.Now));
            Exec("pragma foreign_keys=on; pragma synchronous=normal");
            if (fresh && create) CreateFromSchema();
        }
    }

    public void Dispose() => c.Dispose();

    static int Ci(string a, string b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);

    // Dates in order; text that is no date after them.
    static int Dt(string a, string b)
    {
        bool da = TryDate(a, out var x), db = TryDate(b, out var y);
        return da && db ? x.CompareTo(y) : da != db ? (da ? -1 : 1) : Ci(a, b);
    }

    void Exec(string sql) { using var cmd = c.CreateCommand(); cmd.CommandText = sql; cmd.ExecuteNonQuery(); }

    void CreateFromSchema()
    {
        Exec("pragma journal_mode=wal");
        string schema = SchemaFile;
        if (schema == null) { Console.Error.WriteLine($"no schema file: database {Name} starts empty"); return; }
        Exec("begin");
        foreach (var stmt in Split(File.ReadAllText(schema), true))
        {
            if (Verb(stmt) is "use" or "set") continue;
            try { Run(stmt, []); }
            catch (Exception e) { Console.Error.WriteLine($"schema {schema}: {e.Message} in: {string.Concat(stmt).Trim()}"); }
        }
        Exec("commit");
    }

    /// <summary>Runs one statement; returns its columns (names and declared types), rows and affected-row count.</summary>
    public (string[], string[], List<object[]>, int) Run(List<string> toks, List<(string, object)> pars)
    {
        string table = null;
        var x = toks.Where(t => !IsWs(t)).Select(t => t.ToLowerInvariant()).ToList();
        string sql = x is ["create", "table", ..] ? CreateTable(toks, out table)
            : x is ["alter", "table", _, "add", ..] ? AlterAdd(toks, out table)
            : Translate(toks);
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in pars)
            cmd.Parameters.AddWithValue(n.ToLowerInvariant(), v switch { null => DBNull.Value, DateTime d => Canon(d), _ => v });
        var rows = new List<object[]>();
        string[] names, decls;
        int affected;
        using (var r = cmd.ExecuteReader())
        {
            names = Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToArray();
            decls = Enumerable.Range(0, r.FieldCount).Select(i => { try { return r.GetDataTypeName(i); } catch { return ""; } }).ToArray();
            while (r.Read()) rows.Add(Enumerable.Range(0, names.Length).Select(i => r.IsDBNull(i) ? null : r.GetValue(i)).ToArray());
            affected = r.RecordsAffected;
        }
        if (table != null) Triggers(table);
        return (names, decls, rows, affected);
    }

    public static (int, string) Error(Exception e, string verb)
    {
        string m = Regex.Replace(e.Message, @"^SQLite Error \d+: '(.*)'\.?$", "$1", RegexOptions.Singleline);
        Match x;
        if ((x = Regex.Match(m, @"^no such table: (?:\w+\.)?(.+)$")).Success) return (208, $"Invalid object name '{x.Groups[1]}'.");
        if ((x = Regex.Match(m, @"^no such column: (.+)$")).Success) return (207, $"Invalid column name '{x.Groups[1]}'.");
        if ((x = Regex.Match(m, @"parameters: (@\w+)")).Success) return (137, $"Must declare the scalar variable \"{x.Groups[1]}\".");
        if (m.Contains("FOREIGN KEY constraint failed"))
            return (547, verb == "delete" ? "The DELETE statement conflicted with the REFERENCE constraint." : $"The {verb.ToUpperInvariant()} statement conflicted with the FOREIGN KEY constraint.");
        if (m.StartsWith("UNIQUE constraint failed")) return (2627, $"Violation of UNIQUE KEY constraint. Cannot insert duplicate key ({m}).");
        return (50000, m);
    }

    // ---- dates and conversions ----

    public static string Canon(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
    public static bool IsCanon(string s) => s.Length == 23 && Regex.IsMatch(s, @"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");

    public static bool TryDate(object v, out DateTime d)
    {
        d = Base;
        if (v is long or double) { d = Base.AddDays(Num.Double(v)); return true; } // as SQL Server casts numbers
        if (v is not string s) return false;
        s = s.Trim();
        if (s.Length == 0) return true;
        if (!DateTime.TryParse(s, Inv, DateTimeStyles.NoCurrentDateDefault | DateTimeStyles.AllowWhiteSpaces, out d)
            && !DateTime.TryParseExact(s, ["yyyyMMdd", "yyyyMMdd HH:mm:ss", "MMM d yyyy h:mmtt"], Inv, DateTimeStyles.AllowWhiteSpaces, out d))
            return false;
        if (d.Date == DateTime.MinValue) d = Base + d.TimeOfDay; // time of day only
        return true;
    }

    // Trigger function: converts text stored into a typed column ('dt', 'int', 'bit', 'num').
    static object Conv(object v, string kind)
    {
        if (v is not string s) return v;
        string t = s.Trim();
        if (kind == "dt") return TryDate(t, out var d) ? Canon(d) : throw new FormatException("Conversion failed when converting date and/or time from character string.");
        if (t == "") return 0L;
        if (kind == "bit" && bool.TryParse(t, out var b)) return b ? 1L : 0L;
        if (long.TryParse(t, NumberStyles.Integer, Inv, out var l)) return kind == "bit" ? (l != 0 ? 1L : 0L) : l;
        if (kind == "num" && double.TryParse(t, NumberStyles.Float, Inv, out var f)) return f;
        throw new FormatException($"Conversion failed when converting the varchar value '{s}' to data type {(kind == "num" ? "numeric" : kind)}.");
    }

    static string ConvKind(string decl) => decl.ToLowerInvariant().Split('_')[0] switch
    {
        "int" or "bigint" or "smallint" or "tinyint" => "int",
        "bit" => "bit",
        "float" or "real" or "money" or "smallmoney" or "decimal" or "numeric" => "num",
        "datetime" or "smalldatetime" or "date" or "datetime2" => "dt",
        _ => null,
    };

    // After each insert and update, text in the table's typed columns is converted in place.
    void Triggers(string table)
    {
        var cols = new List<(string, string)>();
        using (var cmd = c.CreateCommand())
        {
            cmd.CommandText = "select name, type from pragma_table_info($t)";
            cmd.Parameters.AddWithValue("$t", table);
            using var r = cmd.ExecuteReader();
            while (r.Read()) if (ConvKind(r.GetString(1)) is { } k) cols.Add(($"\"{r.GetString(0)}\"", k));
        }
        foreach (var ev in new[] { "insert", "update" })
        {
            Exec($"drop trigger if exists \"conv_{ev}_{table}\"");
            if (cols.Count > 0)
                Exec($"create trigger \"conv_{ev}_{table}\" after {ev} on \"{table}\" when {string.Join(" or ", cols.Select(x => $"typeof(new.{x.Item1})='text'"))} " +
                     $"begin update \"{table}\" set {string.Join(", ", cols.Select(x => $"{x.Item1}=conv({x.Item1},'{x.Item2}')"))} where rowid=new.rowid; end");
        }
    }

    // ---- T-SQL ----

    [GeneratedRegex(@"\s+|--[^\r\n]*|/\*[\s\S]*?\*/|[Nn]?'(?:[^']|'')*'?|\[[^\]]*\]?|""[^""]*""?|@@?[\w#$@]*|[\p{L}_#][\w#$@]*|\d+(?:\.\d*)?(?:[eE][-+]?\d+)?|\.\d+|<>|!=|<=|>=|\|\||[\s\S]")]
    private static partial Regex TokenRx();

    static bool IsWs(string t) => t.Length == 0 || char.IsWhiteSpace(t[0]);
    static bool IsStr(string t) => t.StartsWith('\'') || t.Length > 1 && t[0] is 'N' or 'n' && t[1] == '\'';
    public static string Unquote(string t) => t.Trim('[', ']', '"');
    public static string Verb(List<string> toks) => toks.FirstOrDefault(t => !IsWs(t))?.ToLowerInvariant() ?? "";

    /// <summary>Splits a batch into statements at ';' (and, for a schema file, at GO and before CREATE and INSERT).</summary>
    public static List<List<string>> Split(string sql, bool schema)
    {
        var all = new List<List<string>>();
        var cur = new List<string>();
        int depth = 0;
        void Flush() { if (cur.Any(t => !IsWs(t))) all.Add(cur); cur = []; }
        foreach (Match m in TokenRx().Matches(sql))
        {
            string t = m.Value.StartsWith("--") || m.Value.StartsWith("/*") ? " " : m.Value, l = t.ToLowerInvariant();
            depth += t == "(" ? 1 : t == ")" ? -1 : 0;
            if (t == ";" || depth == 0 && schema && l is "go" or "create" or "insert")
            {
                Flush();
                if (t == ";" || l == "go") continue;
            }
            cur.Add(t);
        }
        Flush();
        return all;
    }

    static string Translate(List<string> toks)
    {
        var t = toks.ToList();
        int n = t.Count;
        var pre = new string[n + 1];
        var post = new string[n];
        var match = new int[n];
        var open = new Stack<int>();
        for (int i = 0; i < n; i++)
            if (t[i] == "(") open.Push(i);
            else if (t[i] == ")" && open.Count > 0) match[open.Pop()] = i;
        int Next(int i) { do i++; while (i < n && IsWs(t[i])); return i; }
        int Prev(int i) { do i--; while (i >= 0 && IsWs(t[i])); return i; }
        string At(int i) => i >= 0 && i < n ? t[i].ToLowerInvariant() : "";

        for (int i = 0; i < n; i++)
        {
            string l = t[i].ToLowerInvariant();
            if (IsStr(t[i]) && t[i][0] != '\'') t[i] = t[i][1..];                     // N'..'
            else if (l is "@@identity") t[i] = "last_insert_rowid()";
            else if (l.StartsWith('@')) t[i] = l;                                      // parameter names ignore case
            else if (At(Next(i)) != "(") { }
            else if (l is "isnull" or "rtrim" or "ltrim" or "upper" or "lower")
            {
                if (l == "isnull") t[i] = "ifnull";
                post[match[Next(i)]] += " collate ci";
            }
            else if (l == "scope_identity") t[i] = "last_insert_rowid";
        }
        for (int i = 0; i < n; i++)
        {
            string l = t[i].ToLowerInvariant();
            if (l == "insert" && At(Next(i)) != "into") post[i] += " into";
            else if (l == "delete" && At(Next(i)) != "from") post[i] += " from";
            else if (l == "+" && (IsStr(t[Math.Max(Prev(i), 0)]) || Next(i) < n && IsStr(t[Next(i)]))) t[i] = "||";
            else if (l == "top" && At(Prev(i)) is "select" or "distinct")
            {
                int j = Next(i), k = j;
                string count = t[j];
                if (count == "(") { count = t[Next(j)]; k = match[j]; }
                for (int r = i; r <= k; r++) t[r] = "";
                int depth = 0, end = k + 1;
                for (; end < n; end++)
                    if (t[end] == "(") depth++;
                    else if (t[end] == ")" && depth-- == 0) break;
                    else if (depth == 0 && At(end) is "union" or "except" or "intersect") break;
                pre[end] += $" limit {count} ";
            }
        }
        return string.Concat(Enumerable.Range(0, n).Select(i => pre[i] + t[i] + post[i])) + pre[n];
    }

    // CREATE TABLE with T-SQL column types. Type names are kept, with arguments joined by '_'
    // ("varchar_50", "decimal_10_2", "nvarchar_max"; real is "float_24", text "ntext"), so SQLite's
    // affinity rules fit and the declared type of a result column tells which TDS type to send.
    // IDENTITY becomes INTEGER PRIMARY KEY AUTOINCREMENT (numbered from 1); another primary key
    // then becomes UNIQUE.
    static string CreateTable(List<string> toks, out string table)
    {
        var x = toks.Where(t => !IsWs(t)).ToList();
        int open = x.IndexOf("(");
        table = Unquote(x[open - 1]);
        var defs = new List<List<string>> { new() };
        for (int i = open + 1, depth = 0; i < x.Count && depth >= 0; i++)
        {
            depth += x[i] == "(" ? 1 : x[i] == ")" ? -1 : 0;
            if (depth == 0 && x[i] == ",") defs.Add([]);
            else if (depth >= 0) defs[^1].Add(x[i]);
        }
        string identity = defs.FirstOrDefault(d => d.Any(t => t.Equals("identity", StringComparison.OrdinalIgnoreCase)))?[0];
        var cols = new List<string>();
        foreach (var d in defs.Where(d => d.Count > 0))
        {
            string first = d[0].ToLowerInvariant();
            if (first is "constraint" or "primary" or "unique" or "foreign" or "check")
            {
                var keep = Clean(d, identity != null);
                if (identity != null && d.Any(t => t.Equals("primary", StringComparison.OrdinalIgnoreCase)) && d.Any(t => Unquote(t).Equals(Unquote(identity), StringComparison.OrdinalIgnoreCase)))
                    continue; // the identity column is the key already
                cols.Add(string.Join(" ", keep));
            }
            else if (first != "index") cols.Add(Column(d, identity != null));
        }
        return $"create table \"{table}\" ({string.Join(", ", cols)})";
    }

    static string AlterAdd(List<string> toks, out string table)
    {
        var x = toks.Where(t => !IsWs(t)).ToList();
        table = Unquote(x[2]);
        return $"alter table \"{table}\" add column {Column(x.Skip(x[4].Equals("column", StringComparison.OrdinalIgnoreCase) ? 5 : 4).ToList(), false)}";
    }

    static string Column(List<string> d, bool tableHasIdentity)
    {
        int i = 2;
        // SQLite reports "text" and "real" as TEXT and REAL, as it names values of expressions.
        string type = Unquote(d[1]).ToLowerInvariant() switch { "text" => "ntext", "real" => "float_24", var t => t };
        if (i < d.Count && d[i] == "(")
        {
            for (i++; i < d.Count && d[i] != ")"; i++) if (d[i] != ",") type += "_" + d[i].ToLowerInvariant();
            i++;
        }
        var rest = d.Skip(i).ToList();
        if (rest.Any(t => t.Equals("identity", StringComparison.OrdinalIgnoreCase))) return $"{d[0]} integer primary key autoincrement";
        var keep = Clean(rest, tableHasIdentity);
        keep.Add(ConvKind(type) == "dt" ? "collate dt" : "collate ci");
        return $"{d[0]} {type} {Translate(keep.SelectMany(t => new[] { t, " " }).ToList())}";
    }

    // Drops what SQLite lacks (CLUSTERED, COLLATE x, WITH (...), ON [PRIMARY]) and makes a second primary key UNIQUE.
    static List<string> Clean(List<string> d, bool tableHasIdentity)
    {
        var o = new List<string>();
        for (int i = 0; i < d.Count; i++)
        {
            string l = d[i].ToLowerInvariant(), next = i + 1 < d.Count ? d[i + 1].ToLowerInvariant() : "";
            if (l is "clustered" or "nonclustered" or "rowguidcol") continue;
            if (l == "collate" || l == "on" && next is not ("delete" or "update")) { i++; continue; }
            if (l == "with" && next == "(") { for (int depth = 0; i < d.Count; i++) if (d[i] == "(") depth++; else if (d[i] == ")" && --depth == 0) break; continue; }
            if (l == "primary" && tableHasIdentity) { o.Add("unique"); i++; continue; }
            o.Add(d[i]);
        }
        return o;
    }
}
