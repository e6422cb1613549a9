// SQL rewriting for the SQL Server stand-in (see Program.cs): splits a T-SQL batch into statements and rewrites
// only the SQL Server forms the program emits that PostgreSQL lacks. Functions with SQL Server's names
// (getdate, isnull, dateadd, ...) and the string '+' are defined in PostgreSQL by setup.sql instead.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

/// <summary>
/// Rewrites T-SQL text as PostgreSQL statements by working on a flat token list instead of a parse
/// tree. Tokenize turns the text into Tok values, reducing each comment to one space and handing
/// bracketed or double-quoted names to Identifier. Split uses it to cut a batch into token lists,
/// one per statement, and does not split at ';' while Routine.Defines accepts the statement so far.
/// Translate copies one statement, rewrites the copy in several passes and joins it back with Text.
/// The first pass works token by token; later passes handle string aliases, FOR XML PATH, UNION
/// items, ISNULL, COUNT, CONVERT/CAST, TOP, UNION ORDER BY, DELETE/UPDATE with FROM and
/// CREATE/ALTER, and each pass reads the token positions the earlier passes left. Context supplies
/// the parameter literals, transaction flag and last row count that Translate writes into the text.
/// </summary>
enum K { Space, Word, Quoted, Str, Num, Sym }

readonly record struct Tok(K Kind, string Text)
{
    public bool Is(string word) => Kind == K.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
    public bool IsAny(params string[] words) => Kind == K.Word && words.Any(Is);
    public bool IsSym(string s) => Kind == K.Sym && Text == s;
    public override string ToString() => Text;
}

static class Translator
{
    static readonly HashSet<string> Reserved = new(StringComparer.OrdinalIgnoreCase)
    {
        "all", "analyse", "analyze", "and", "any", "array", "as", "asc", "asymmetric", "both", "case", "cast", "check", "collate",
        "column", "constraint", "create", "current_date", "current_time", "current_timestamp", "current_user", "default", "deferrable",
        "desc", "distinct", "do", "else", "end", "except", "false", "fetch", "for", "foreign", "from", "grant", "group", "having", "in",
        "initially", "intersect", "into", "lateral", "leading", "limit", "localtime", "localtimestamp", "not", "null", "offset", "on",
        "only", "or", "order", "placing", "primary", "references", "returning", "select", "session_user", "some", "symmetric", "table",
        "then", "to", "trailing", "true", "union", "unique", "user", "using", "variadic", "when", "where", "window", "with",
        "authorization", "binary", "collation", "cross", "freeze", "full", "ilike", "inner", "is", "isnull", "join", "left", "like",
        "natural", "notnull", "outer", "overlaps", "right", "similar", "verbose",
    };

    static readonly HashSet<string> SetOptions = new(StringComparer.OrdinalIgnoreCase)
    {
        "rowcount", "nocount", "fmtonly", "ansi_nulls", "ansi_padding", "ansi_warnings", "arithabort", "concat_null_yields_null",
        "quoted_identifier", "numeric_roundabort", "xact_abort", "dateformat", "datefirst", "language", "transaction", "identity_insert",
        "lock_timeout", "deadlock_priority", "textsize", "implicit_transactions", "ansi_null_dflt_on", "cursor_close_on_commit",
        "ansi_defaults", "statistics", "noexec", "parseonly",
    };

    static readonly HashSet<string> TableHints = new(StringComparer.OrdinalIgnoreCase)
    {
        "nolock", "rowlock", "updlock", "holdlock", "readpast", "tablock", "tablockx", "paglock", "xlock", "readuncommitted",
        "readcommitted", "nowait", "serializable", "repeatableread", "index", "forceseek",
    };

    static readonly Dictionary<string, string> DateStyles = new()
    {
        ["112"] = "YYYYMMDD", ["103"] = "DD/MM/YYYY", ["101"] = "MM/DD/YYYY", ["108"] = "HH24:MI:SS", ["6"] = "DD Mon YY",
        ["106"] = "DD Mon YYYY", ["114"] = "HH24:MI:SS:MS", ["105"] = "DD-MM-YYYY", ["120"] = "YYYY-MM-DD HH24:MI:SS",
        ["121"] = "YYYY-MM-DD HH24:MI:SS.MS", ["23"] = "YYYY-MM-DD", ["104"] = "DD.MM.YYYY", ["102"] = "YYYY.MM.DD",
        ["111"] = "YYYY/MM/DD", ["110"] = "MM-DD-YYYY", ["126"] = "YYYY-MM-DD\"T\"HH24:MI:SS.MS",
    };

    static readonly Dictionary<string, string> DateParts = new(StringComparer.OrdinalIgnoreCase)
    {
        ["yy"] = "year", ["yyyy"] = "year", ["qq"] = "quarter", ["q"] = "quarter", ["mm"] = "month", ["m"] = "month",
        ["dy"] = "dayofyear", ["y"] = "dayofyear", ["dd"] = "day", ["d"] = "day", ["wk"] = "week", ["ww"] = "week",
        ["dw"] = "weekday", ["w"] = "weekday", ["hh"] = "hour", ["mi"] = "minute", ["n"] = "minute", ["ss"] = "second",
        ["s"] = "second", ["ms"] = "millisecond", ["isowk"] = "isoweek", ["isoww"] = "isoweek", ["iso_week"] = "isoweek",
    };

    public static List<Tok> Tokenize(string sql)
    {
        var tokens = new List<Tok>();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            int start = i;
            if (char.IsWhiteSpace(c)) { while (i < sql.Length && char.IsWhiteSpace(sql[i])) i++; tokens.Add(new(K.Space, sql[start..i])); }
            else if (c == '-' && At(sql, i + 1, '-')) { while (i < sql.Length && sql[i] != '\n') i++; tokens.Add(new(K.Space, " ")); }
            else if (c == '/' && At(sql, i + 1, '*')) { int end = sql.IndexOf("*/", i + 2); i = end < 0 ? sql.Length : end + 2; tokens.Add(new(K.Space, " ")); }
            else if (c == '\'' || ((c == 'N' || c == 'n') && At(sql, i + 1, '\'')))
            {
                if (c != '\'') i++;
                int open = i++;
                while (i < sql.Length && !(sql[i] == '\'' && !At(sql, i + 1, '\''))) i += sql[i] == '\'' ? 2 : 1;
                i++;
                tokens.Add(new(K.Str, sql[open..Math.Min(i, sql.Length)]));
            }
            else if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"';
                var name = new StringBuilder();
                for (i++; i < sql.Length; i++)
                {
                    if (sql[i] == close) { if (At(sql, i + 1, close)) { name.Append(close); i++; continue; } i++; break; }
                    name.Append(sql[i]);
                }
                tokens.Add(Identifier(name.ToString()));
            }
            else if (char.IsLetter(c) || c is '_' or '@' or '#' or '$')
            {
                while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] is '_' or '@' or '#' or '$')) i++;
                tokens.Add(new(K.Word, sql[start..i]));
            }
            else if (char.IsDigit(c) || (c == '.' && i + 1 < sql.Length && char.IsDigit(sql[i + 1])))
            {
                while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                if (i < sql.Length && sql[i] is 'e' or 'E' && i + 1 < sql.Length && (char.IsDigit(sql[i + 1]) || sql[i + 1] is '+' or '-'))
                    for (i += 2; i < sql.Length && char.IsDigit(sql[i]); i++) { }
                tokens.Add(new(K.Num, sql[start..i]));
            }
            else
            {
                string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
                i += two is "<>" or "<=" or ">=" or "!=" or "::" or "||" ? 2 : 1;
                tokens.Add(new(K.Sym, sql[start..i]));
            }
        }
        return tokens;
    }

    static bool At(string s, int i, char c) => i < s.Length && s[i] == c;

    // [name] and "name": a plain word when PostgreSQL can take it unquoted (so it folds to lower case like the rest).
    static Tok Identifier(string name) =>
        Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$") && !Reserved.Contains(name)
            ? new(K.Word, name) : new(K.Quoted, "\"" + name.ToLowerInvariant().Replace("\"", "\"\"") + "\"");

    static Tok Raw(string text) => new(K.Sym, text);

    static int Next(List<Tok> t, int i) { for (i++; i < t.Count; i++) if (t[i].Kind != K.Space) return i; return -1; }
    static int Prev(List<Tok> t, int i) { for (i--; i >= 0; i--) if (t[i].Kind != K.Space) return i; return -1; }
    static Tok NextTok(List<Tok> t, int i) { int n = Next(t, i); return n < 0 ? default : t[n]; }

    static int Close(List<Tok> t, int open)
    {
        for (int i = open, depth = 0; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")") && --depth == 0) return i;
        }
        return t.Count - 1;
    }

    // The comma-separated arguments between the parentheses at open and close, as token ranges.
    static List<(int From, int To)> Arguments(List<Tok> t, int open, int close)
    {
        var list = new List<(int, int)>();
        int from = open + 1, depth = 0;
        for (int i = open + 1; i < close; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) depth--;
            else if (t[i].IsSym(",") && depth == 0) { list.Add((from, i)); from = i + 1; }
        }
        list.Add((from, close));
        return list;
    }

    public static string Text(List<Tok> t, int from = 0, int to = -1) =>
        string.Concat(t.Skip(from).Take((to < 0 ? t.Count : to) - from).Select(x => x.Text)).Trim();

    // The statements of a batch: split at ';', GO lines and where a new statement plainly begins.
    public static List<List<Tok>> Split(string sql)
    {
        var statements = new List<List<Tok>>();
        var current = new List<Tok>();
        int depth = 0;
        var tokens = Tokenize(sql);
        void Flush() { if (current.Any(x => x.Kind != K.Space)) statements.Add(current); current = []; }
        for (int i = 0; i < tokens.Count; i++)
        {
            var tok = tokens[i];
            if (tok.IsSym("(")) depth++;
            if (tok.IsSym(")")) depth--;
            bool routine = current.Count > 0 && Routine.Defines(current, out _);
            if (tok.IsSym(";") && !routine) { Flush(); depth = 0; continue; }
            if (tok.Is("go") && (i == 0 || tokens[i - 1].Text.Contains('\n')) && (i + 1 == tokens.Count || tokens[i + 1].Text.Contains('\n')))
            { Flush(); depth = 0; continue; }
            if (tok.Kind == K.Word && depth == 0 && !routine && StartsStatement(current, tok, NextTok(tokens, i))) Flush();
            current.Add(tok);
        }
        Flush();
        return statements;
    }

    static bool StartsStatement(List<Tok> current, Tok tok, Tok next)
    {
        int last = Prev(current, current.Count);
        if (last < 0) return false;
        var first = current[Next(current, -1)];
        var prev = current[last];
        if (tok.Is("select"))
            return !prev.IsAny("union", "all", "except", "intersect", "as") && !prev.IsSym("(") && !first.IsAny("create", "alter", "with", "declare")
                && !(first.Is("insert") && !current.Any(x => x.IsAny("values", "select")));
        if (tok.IsAny("insert", "update", "delete")) return first.Is("set") || !prev.IsAny("on", "for", "after", "of") && !prev.IsSym(",");
        if (tok.IsAny("exec", "execute")) return !first.Is("insert");
        if (tok.Is("set")) return SetOptions.Contains(next.Text ?? "");
        if (tok.Is("drop")) return !first.Is("alter");
        return tok.IsAny("create", "alter", "truncate", "declare", "use", "begin", "commit", "rollback", "print");
    }

    public sealed class Context
    {
        public Dictionary<string, string> Parameters = new(StringComparer.OrdinalIgnoreCase);
        public bool InTransaction;
        public long LastRowCount;
    }

    // The statement as PostgreSQL takes it.
    public static string Translate(List<Tok> statement, Context context)
    {
        var t = new List<Tok>(statement);
        for (int i = 0; i < t.Count; i++)
        {
            var tok = t[i];
            int n = Next(t, i);
            // A table hint in parentheses after a table name is dropped here, and so is WITH
            // (hint) below. NOLOCK, UPDLOCK, HOLDLOCK and the rest therefore change no locking or
            // isolation, unlike SQL Server, where they do.
            if (tok.IsSym("(") && n > 0 && TableHints.Contains(t[n].Text) && NextTok(t, n).IsSym(")") && Prev(t, i) >= 0 && t[Prev(t, i)].Kind == K.Word)
            { Remove(t, i, Close(t, i)); i--; continue; }
            if (tok.Kind != K.Word) continue;
            // @@error always becomes 0, where SQL Server gives the error number of the last
            // statement. @@trancount becomes only 1 or 0, where SQL Server counts each nested
            // BEGIN TRANSACTION. @@rowcount becomes the count held in context at the moment this
            // statement is translated. @@version gives PostgreSQL's version text, not SQL
            // Server's.
            if (tok.Text.StartsWith("@@"))
                t[i] = Raw(tok.Text.ToLowerInvariant() switch
                {
                    "@@identity" => "sql_identity()", "@@trancount" => context.InTransaction ? "1" : "0",
                    "@@rowcount" => context.LastRowCount.ToString(), "@@error" => "0", "@@spid" => "pg_backend_pid()",
                    "@@version" => "version()", _ => tok.Text,
                });
            else if (tok.Text.StartsWith('@') && context.Parameters.TryGetValue(tok.Text, out var literal)) t[i] = Raw(literal);
            else if (tok.Is("with") && n > 0 && t[n].IsSym("(") && TableHints.Contains(NextTok(t, n).Text ?? ""))
            { Remove(t, i, Close(t, n)); i--; }
            else if (tok.Is("dbo") && n > 0 && t[n].IsSym("."))
            {
                // db.dbo.T and dbo.T: the table name alone; msdb.dbo.T: msdb.T
                int p = Prev(t, i);
                int from = p > 0 && t[p].IsSym(".") && Prev(t, p) >= 0 && t[Prev(t, p)].Kind == K.Word && !t[Prev(t, p)].Is("msdb") ? Prev(t, p) : i;
                Remove(t, from, n); i = from - 1;
            }
            else if (n > 0 && t[n].IsSym(".") && NextTok(t, n).IsSym(".") && tok.Kind == K.Word) { Remove(t, i, Next(t, n)); i--; }
            else if (tok.Is("isnull") && n > 0 && t[n].IsSym("(")) t[i] = Raw("sql_isnull");
            // COLLATE Latin1_General_CI_AS: text columns already compare without case
            else if (tok.Is("collate") && n > 0 && t[n].Kind == K.Word) { Remove(t, i, n); i--; }
            else if (tok.Is("information_schema") && n > 0 && t[n].IsSym(".")) t[i] = Raw("sql_information_schema");
            else if (tok.IsAny("dateadd", "datepart", "datediff", "datename") && n > 0 && t[n].IsSym("("))
            {
                int part = Next(t, n);
                if (part > 0 && t[part].Kind == K.Word)
                    t[part] = Raw("'" + (DateParts.TryGetValue(t[part].Text, out var name) ? name : t[part].Text.ToLowerInvariant()) + "'");
                // A date given as a number is that many days after 1900-01-01: DATEDIFF(wk, 0, d), DATEADD(wk, n, 0)
                int day = tok.Is("datediff") ? Next(t, Next(t, part)) : tok.Is("dateadd") ? Prev(t, Close(t, n)) : -1;
                if (day > 0 && t[day].Kind == K.Num && (Prev(t, day) is int c && c > part && t[c].IsSym(",")) && (NextTok(t, day).IsSym(",") || NextTok(t, day).IsSym(")")))
                    t[day] = Raw("(timestamp '1900-01-01' + " + t[day].Text + " * interval '1 day')");
            }
            else if (tok.Is("as") && n > 0 && t[n].Kind == K.Str) t[n] = Identifier(t[n].Text.Trim('\'').Replace("''", "'"));
            else if (tok.Is("format") && n > 0 && t[n].IsSym("(")) t[i] = Raw("sql_format");
            else if (tok.Is("apply") && Prev(t, i) >= 0 && t[Prev(t, i)].IsAny("cross", "outer"))
            {
                int p = Prev(t, i);
                bool outer = t[p].Is("outer");
                Remove(t, p, i);
                t.Insert(p, Raw(outer ? "LEFT JOIN LATERAL" : "CROSS JOIN LATERAL"));
                if (outer)
                {
                    int end = Next(t, p);
                    end = end > 0 && t[end].IsSym("(") ? Close(t, end) : Close(t, Next(t, end));
                    int alias = Next(t, end);
                    if (alias > 0 && t[alias].Is("as")) alias = Next(t, alias);
                    t.Insert(alias > 0 ? alias + 1 : t.Count, Raw(" ON TRUE"));
                }
            }
        }
        StringAliases(t);
        ForXmlPath(t);
        UnionDistinct(t);
        UnionNumbers(t);
        // ISNULL('a', 'b'): two literals are of unknown type to PostgreSQL, the first is text as in SQL Server
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("sql_isnull") && !t[i].IsSym("sql_isnull")) continue;
            int open = Next(t, i), close = Close(t, open);
            var a = Arguments(t, open, close);
            if (a.Count == 2 && a.All(x => Next(t, x.From - 1) is int f && f < x.To && t[f].Kind == K.Str && Next(t, f) == x.To))
                t[Next(t, a[0].From - 1)] = Raw("CAST(" + t[Next(t, a[0].From - 1)].Text + " AS text)");
        }
        // CONVERT and CAST, innermost first; COUNT gives int as in SQL Server
        for (int i = t.Count - 1; i >= 0; i--)
        {
            if (t[i].Is("count") && NextTok(t, i).IsSym("(") && !NextTok(t, Close(t, Next(t, i))).Is("over"))
            {
                t.Insert(Close(t, Next(t, i)) + 1, Raw(" AS integer)"));
                t.Insert(i, Raw("CAST("));
                continue;
            }
            if (!t[i].IsAny("convert", "cast") || NextTok(t, i).Kind != K.Sym || !NextTok(t, i).IsSym("(")) continue;
            int open = Next(t, i), close = Close(t, open);
            var args = Arguments(t, open, close);
            string replacement;
            if (t[i].Is("cast"))
            {
                int asAt = Enumerable.Range(open, close - open).Last(x => t[x].Is("as") || x == open);
                if (asAt == open) continue;
                replacement = "CAST(" + Text(t, open + 1, asAt) + " AS " + MapType(Text(t, asAt + 1, close), false) + ")";
            }
            else replacement = Convert(Text(t, args[0].From, args[0].To), Text(t, args[1].From, args[1].To), args.Count > 2 ? Text(t, args[2].From, args[2].To) : null);
            Remove(t, i, close);
            t.Insert(i, Raw(replacement));
        }
        // TOP n: LIMIT n at the end of that SELECT
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("select")) continue;
            int top = Next(t, i);
            if (top > 0 && t[top].IsAny("distinct", "all")) top = Next(t, top);
            if (top < 0 || !t[top].Is("top")) continue;
            int count = Next(t, top), last = t[count].IsSym("(") ? Close(t, count) : count;
            string limit = Text(t, count, last + 1);
            while (NextTok(t, last).IsAny("percent", "with", "ties")) last = Next(t, last);
            // PERCENT and WITH TIES are removed along with TOP, and only the number moves to
            // LIMIT. So TOP 10 PERCENT gives at most 10 rows, and rows tied with the last one are
            // left out. SQL Server instead gives that share of the rows and adds the tied ones.
            Remove(t, top, last);
            int end = i, depth = 0;
            for (; end < t.Count; end++)
            {
                if (t[end].IsSym("(")) depth++;
                if (t[end].IsSym(")") && --depth < 0) break;
            }
            t.Insert(end, Raw(" LIMIT " + limit + " "));
        }
        // ORDER BY of a UNION: SQL Server takes A.col for an output column, PostgreSQL only its output name (the
        // first SELECT's alias of A.col, else col)
        for (int i = 0, depth = 0, union = -1; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) depth--;
            else if (depth == 0 && t[i].IsAny("union", "except", "intersect")) union = i;
            else if (depth == 0 && union >= 0 && t[i].Is("order") && NextTok(t, i).Is("by"))
            {
                var aliases = OutputAliases(t);
                for (int j = t.Count - 1; j > i; j--)
                    if (t[j].IsSym(".") && t[j - 1].Kind is K.Word or K.Quoted && j + 1 < t.Count && t[j + 1].Kind is K.Word or K.Quoted)
                    {
                        if (aliases.TryGetValue(t[j - 1].Text + "." + t[j + 1].Text, out var alias)) t[j + 1] = alias;
                        Remove(t, j - 1, j);
                    }
            }
        }
        int firstWord = Next(t, -1);
        if (firstWord >= 0 && t[firstWord].Is("delete")) DeleteFrom(t, firstWord);
        if (firstWord >= 0 && t[firstWord].Is("update")) UpdateFrom(t, firstWord);
        if (firstWord >= 0 && t[firstWord].Is("insert") && !NextTok(t, firstWord).Is("into")) t.Insert(firstWord + 1, Raw(" INTO"));
        if (firstWord >= 0 && t[firstWord].Is("delete") && !NextTok(t, firstWord).Is("from")) t.Insert(firstWord + 1, Raw(" FROM"));
        if (firstWord >= 0 && t[firstWord].IsAny("create", "alter")) Ddl(t);
        return Text(t);
    }

    // SQL Server turns an empty text given to an integer, bit, float or money column into 0, where PostgreSQL refuses it:
    // INSERT INTO T (a, ...) VALUES ('', ...) and UPDATE T SET a = ''. numbers gives a table's columns of those types.
    public static void EmptyNumbers(List<Tok> t, Func<string, HashSet<string>> numbers)
    {
        if (!t.Any(EmptyText)) return;
        bool insert = t[Next(t, -1)].Is("insert");
        int stop = insert ? t.FindIndex(x => x.IsSym("(")) : t.FindIndex(x => x.Is("set"));
        if (stop <= 0) return;
        var columns = numbers(ColumnName(t[Prev(t, stop)]));
        if (columns.Count == 0) return;
        if (!insert)
        {
            for (int i = stop; i < t.Count && !t[i].IsAny("from", "where"); i++)
                if (EmptyText(t[i]) && t[Prev(t, i)].IsSym("=") && columns.Contains(ColumnName(t[Prev(t, Prev(t, i))]))) t[i] = Raw("0");
            return;
        }
        int values = t.FindIndex(stop, x => x.Is("values"));
        if (values < 0 || !NextTok(t, values).IsSym("(")) return;
        var names = Arguments(t, stop, Close(t, stop));
        var items = Arguments(t, Next(t, values), Close(t, Next(t, values)));
        for (int i = 0; i < Math.Min(names.Count, items.Count); i++)
        {
            int v = Next(t, items[i].From - 1);
            if (EmptyText(t[v]) && Next(t, v) == items[i].To && columns.Contains(ColumnName(t[Next(t, names[i].From - 1)]))) t[v] = Raw("0");
        }
    }

    static bool EmptyText(Tok x) => x.Kind == K.Str && x.Text.TrimStart('N', 'n') == "''";
    static string ColumnName(Tok x) => x.Text.Trim('"').ToLowerInvariant();

    static void Remove(List<Tok> t, int from, int to) => t.RemoveRange(from, to - from + 1);

    // The first SELECT's "A.col alias" / "A.col AS alias" items, by A.col.
    static Dictionary<string, Tok> OutputAliases(List<Tok> t)
    {
        var map = new Dictionary<string, Tok>(StringComparer.OrdinalIgnoreCase);
        int select = t.FindIndex(x => x.Is("select"));
        var item = new List<Tok>();
        for (int i = select + 1, depth = 0; select >= 0 && i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) depth--;
            bool end = depth == 0 && (t[i].IsSym(",") || t[i].IsAny("from", "union"));
            if (!end) { if (t[i].Kind != K.Space) item.Add(t[i]); continue; }
            if (item.Count >= 4 && item[1].IsSym(".") && item[^1].Kind is K.Word or K.Quoted && (item.Count == 4 || item.Count == 5 && item[3].Is("as")))
                map.TryAdd(item[0].Text + "." + item[2].Text, item[^1]);
            item.Clear();
            if (!t[i].IsSym(",")) break;
        }
        return map;
    }

    // DELETE [FROM] X FROM T A JOIN ... WHERE ...: the rows of X's table that the joined query gives
    static void DeleteFrom(List<Tok> t, int delete)
    {
        int k = Next(t, delete);
        if (k < 0) return;
        if (t[k].Is("from")) k = Next(t, k);
        int end = k;
        while (NextTok(t, end).IsSym(".")) end = Next(t, Next(t, end));
        int from = Next(t, end);
        if (k < 0 || from < 0 || !t[from].Is("from")) return;
        string target = Text(t, k, end + 1), table = target;
        for (int i = from + 1; i < t.Count; i++)
        {
            if (!(t[i].Kind is K.Word or K.Quoted) || !string.Equals(t[i].Text, target, StringComparison.OrdinalIgnoreCase)) continue;
            int p = Prev(t, i);
            if (p >= 0 && t[p].Is("as")) p = Prev(t, p);
            if (p >= 0 && t[p].Kind is K.Word or K.Quoted && !t[p].IsAny("from", "join", "on", "and", "or", "where")) { table = t[p].Text; break; }
            // the table named with an alias in the FROM: the target is that reference's row (DELETE T FROM T A ...)
            int a = Next(t, i);
            if (a > 0 && t[a].Is("as")) a = Next(t, a);
            if (p >= 0 && t[p].IsAny("from", "join") && a > 0 && t[a].Kind is K.Word or K.Quoted && !Reserved.Contains(t[a].Text))
            { target = t[a].Text; break; }
        }
        string rest = Text(t, from + 1);
        t.RemoveRange(delete, t.Count - delete);
        t.Add(Raw($"DELETE FROM {table} WHERE ctid IN (SELECT {target}.ctid FROM {rest})"));
    }

    // UPDATE X SET X.c = ... FROM T X [INNER] JOIN B ON cond ... WHERE w: PostgreSQL names the target once, so it becomes
    // UPDATE T AS X SET c = ... FROM B ... WHERE (cond) AND (w)
    static void UpdateFrom(List<Tok> t, int update)
    {
        int target = Next(t, update), set = Next(t, target);
        if (target < 0 || set < 0 || !t[set].Is("set")) return;
        int from = -1, where = -1;
        for (int i = set, depth = 0; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) depth--;
            else if (depth == 0 && from < 0 && t[i].Is("from")) from = i;
            else if (depth == 0 && from > 0 && t[i].Is("where")) { where = i; break; }
        }
        if (from < 0) return;
        string name = t[target].Text;
        int table = Next(t, from), alias = Next(t, table), end = table;
        if (alias > 0 && t[alias].Is("as")) alias = Next(t, alias);
        bool aliased = alias > 0 && t[alias].Kind is K.Word or K.Quoted && !t[alias].IsAny("inner", "join", "left", "right", "full", "cross", "where", "with");
        if (aliased) end = alias;
        string tableName = t[table].Text, aliasName = aliased ? t[alias].Text : tableName;
        if (!name.Equals(aliasName, StringComparison.OrdinalIgnoreCase) && !name.Equals(tableName, StringComparison.OrdinalIgnoreCase)) return;
        int after = Next(t, end);
        int removeTo;
        if (after < 0 || after == where) removeTo = (where < 0 ? t.Count : where) - 1;
        else if (t[after].IsSym(",")) removeTo = after;
        else if (t[after].Is("join") || t[after].Is("inner") && NextTok(t, after).Is("join"))
        {
            removeTo = t[after].Is("join") ? after : Next(t, after);
            // each inner join's ON goes to the WHERE (a join in PostgreSQL's FROM can't name the target); the later
            // inner joins become CROSS JOINs
            int stop = where < 0 ? t.Count : where;
            var joins = new List<(int From, int Join, int On, int To)>();
            for (int j = after; j >= 0;)
            {
                int join = t[j].Is("join") ? j : Next(t, j), on = -1, to = stop;
                for (int i = join, depth = 0; i < stop; i++)
                {
                    if (t[i].IsSym("(")) depth++;
                    else if (t[i].IsSym(")")) depth--;
                    else if (depth == 0 && on < 0 && t[i].Is("on")) on = i;
                    else if (depth == 0 && on > 0 && t[i].IsAny("inner", "join", "left", "right", "full", "cross")) { to = i; break; }
                }
                if (on < 0) return;
                joins.Add((j, join, on, to));
                j = to < stop && (t[to].Is("join") || t[to].Is("inner") && NextTok(t, to).Is("join")) ? to : -1;
            }
            string condition = string.Join(" AND ", joins.Select(x => "(" + Text(t, x.On + 1, x.To) + ")"));
            if (where >= 0) { t.Add(Raw(")")); t.Insert(Next(t, where), Raw(condition + " AND (")); }
            else t.Insert(stop, Raw(" WHERE " + condition + " "));
            for (int x = joins.Count - 1; x >= 0; x--)
            {
                Remove(t, joins[x].On, joins[x].To - 1);
                if (x > 0) { Remove(t, joins[x].From, joins[x].Join); t.Insert(joins[x].From, Raw("CROSS JOIN")); }
            }
        }
        else
        {
            // another join (LEFT ...): the target's rows that the joined query gives, by ctid
            var assignments = new List<Tok>();
            for (int i = set + 1, depth = 0, start = set + 1; i < from; i++)
            {
                if (t[i].IsSym("(")) depth++;
                else if (t[i].IsSym(")")) depth--;
                // a qualified column to set (A.col = ...) loses its qualifier
                if (i == start && t[i].Kind != K.Space && NextTok(t, i).IsSym(".")) { i = Next(t, i); start = -1; continue; }
                if (i == start && t[i].Kind == K.Space) start++;
                if (depth == 0 && t[i].IsSym(",")) start = i + 1;
                assignments.Add(t[i]);
            }
            string rest = Text(t, from + 1);
            t.RemoveRange(update, t.Count - update);
            t.Add(Raw($"UPDATE {tableName} AS {aliasName} SET {Text(assignments)} WHERE {aliasName}.ctid IN (SELECT {aliasName}.ctid FROM {rest})"));
            return;
        }
        // the target leaves the FROM list (the whole FROM when it was alone)
        if (after < 0 || after == where) Remove(t, from, removeTo);
        else Remove(t, table, removeTo);
        // SET X.c = ...: PostgreSQL names the column alone
        for (int i = from - 1; i > set; i--)
            if (t[i].IsSym(".") && NextTok(t, i).Kind is K.Word or K.Quoted && Prev(t, i) is int q && q > set && (t[q].Text.Equals(name, StringComparison.OrdinalIgnoreCase) || t[q].Text.Equals(aliasName, StringComparison.OrdinalIgnoreCase))
                && (t[Prev(t, q)].Is("set") || t[Prev(t, q)].IsSym(",")) && NextTok(t, Next(t, i)).IsSym("="))
                Remove(t, q, i);
        t[target] = Raw(aliased ? tableName + " AS " + aliasName : tableName);
    }

    // SELECT ... UNION [ALL] SELECT 0 AS x: a number alone as an item of a later SELECT takes the type of the first
    // SELECT's item (SQL Server unites a bit column with 0; PostgreSQL no boolean with an integer)
    static void UnionNumbers(List<Tok> t)
    {
        var depths = new Stack<int>();
        for (int i = 0, depth = 0; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) { depth--; while (depths.Count > 0 && depths.Peek() > depth) depths.Pop(); }
            else if (t[i].Is("select") && Prev(t, i) is int p && p >= 0 && t[p].IsAny("union", "all")) depths.Push(depth);
            else if (depths.Count > 0 && depths.Peek() == depth && t[i].IsAny("from", "where", "union", "group", "order", "having")) depths.Pop();
            else if (depths.Count > 0 && depths.Peek() == depth && t[i].Kind == K.Num && (t[Prev(t, i)].IsSym(",") || t[Prev(t, i)].Is("select"))
                     && Next(t, i) is int n && n >= 0 && (t[n].IsSym(",") || t[n].Kind == K.Word || t[n].Kind == K.Quoted))
                t[i] = Raw("'" + t[i].Text + "'");
        }
    }

    // SELECT ... UNION [ALL] SELECT DISTINCT ...: PostgreSQL types the literals of a DISTINCT SELECT as text before the union
    // gives them the first SELECT's types (SQL Server converts them), so that SELECT groups by its other items instead
    static void UnionDistinct(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            int p = Prev(t, i), d = Next(t, i), from = -1, end = t.Count;
            if (!t[i].Is("select") || p < 0 || !t[p].IsAny("union", "all") || d < 0 || !t[d].Is("distinct") || NextTok(t, d).Is("top")) continue;
            for (int j = d + 1, depth = 0; j < t.Count && end == t.Count; j++)
            {
                if (t[j].IsSym("(")) depth++;
                else if (t[j].IsSym(")") && --depth < 0) end = j;
                else if (depth == 0 && from < 0 && t[j].Is("from")) from = j;
                else if (depth == 0 && from > 0 && t[j].IsAny("union", "order", "group", "having")) end = j;
            }
            if (from < 0 || end < t.Count && t[end].IsAny("group", "having")) continue;
            bool Literal((int From, int To) a)
            {
                int f = Next(t, a.From - 1), n = Next(t, f);
                if (n >= 0 && n < a.To && t[n].Is("as")) n = Next(t, n);
                if (n >= 0 && n < a.To && t[n].Kind is K.Word or K.Quoted) n = Next(t, n);
                return t[f].Kind is K.Num or K.Str && (n < 0 || n >= a.To);
            }
            var keys = Arguments(t, d, from).Select((a, n) => Literal(a) ? 0 : n + 1).Where(n => n > 0).ToList();
            if (keys.Count == 0) continue;
            t.Insert(end, Raw(" GROUP BY " + string.Join(", ", keys) + " "));
            t.RemoveAt(d);
        }
    }

    // SELECT a 'Name': a string after an item of a select list is its alias, as 'AS Name' is
    static void StringAliases(List<Tok> t)
    {
        var inList = new Stack<bool>();
        bool list = false;
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) { inList.Push(list); list = false; }
            else if (t[i].IsSym(")")) list = inList.Count > 0 && inList.Pop();
            else if (t[i].Is("select")) list = true;
            else if (t[i].IsAny("from", "into", "where", "group", "order", "union", "having")) list = false;
            else if (list && t[i].Kind == K.Str)
            {
                int p = Prev(t, i), n = Next(t, i);
                if (p < 0 || !(t[p].Kind is K.Word or K.Quoted or K.Num or K.Str || t[p].IsSym(")"))) continue;
                if (t[p].IsAny("select", "distinct", "all", "like", "when", "then", "else", "and", "or", "not", "in", "is", "escape", "between", "top", "as")) continue;
                if (t[p].Kind == K.Num && Prev(t, p) >= 0 && t[Prev(t, p)].Is("top")) continue;
                if (n >= 0 && !t[n].IsSym(",") && !t[n].IsSym(")") && !t[n].IsAny("from", "into")) continue;
                t[i] = Identifier(t[i].Text.TrimStart('N', 'n').Trim('\'').Replace("''", "'"));
            }
        }
    }

    // (SELECT x FROM ... [ORDER BY o] FOR XML PATH('')[, TYPE])[.value(...)]: the rows' x joined into one text
    static void ForXmlPath(List<Tok> t)
    {
        for (int i = t.Count - 1; i >= 0; i--)
        {
            if (!t[i].Is("for") || !NextTok(t, i).Is("xml")) continue;
            int open = i;
            for (int depth = 0; open >= 0; open--)
            {
                if (t[open].IsSym(")")) depth++;
                else if (t[open].IsSym("(") && --depth < 0) break;
            }
            if (open < 0) continue;
            int close = Close(t, open), select = Next(t, open);
            if (!t[select].Is("select")) continue;
            int from = -1, order = -1;
            for (int j = select, depth = 0; j < i; j++)
            {
                if (t[j].IsSym("(")) depth++;
                else if (t[j].IsSym(")")) depth--;
                else if (depth == 0 && from < 0 && t[j].Is("from")) from = j;
                else if (depth == 0 && t[j].Is("order") && NextTok(t, j).Is("by")) order = j;
            }
            if (from < 0) continue;
            string orderBy = order < 0 ? "" : " " + Text(t, order, i);
            // .value('.[1]', 'nvarchar(max)') after the parenthesis
            int dot = Next(t, close);
            if (dot > 0 && t[dot].IsSym(".") && NextTok(t, dot).Is("value")) Remove(t, dot, Close(t, Next(t, Next(t, dot))));
            Remove(t, order < 0 ? i : order, close - 1);
            string items = string.Join(" || ", Arguments(t, select, from).Select(a => "CAST((" + Text(t, a.From, a.To) + ") AS text)"));
            Remove(t, select + 1, from - 1);
            t.Insert(select + 1, Raw($" string_agg({items}, ''{orderBy}) "));
        }
    }

    static string Convert(string type, string expression, string style)
    {
        string baseType = Regex.Match(type, @"^\w+").Value.ToLowerInvariant();
        // A style that is not in DateStyles is ignored and the value is only cast, unlike SQL
        // Server, which applies each of its own styles.
        if (style != null && DateStyles.TryGetValue(style.Trim(), out var format))
        {
            // text keeps its characters: SQL Server applies a style to dates only
            if (baseType is "varchar" or "nvarchar" or "char" or "nchar" && expression.StartsWith('\'')) return $"CAST({expression} AS {MapType(type, false)})";
            if (baseType is "varchar" or "nvarchar" or "char" or "nchar")
            {
                var length = Regex.Match(type, @"\((\d+)\)").Groups[1].Value;
                string text = $"to_char({expression}, '{format}')";
                return length == "" ? text : $"left({text}, {length})";
            }
            if (baseType is "datetime" or "smalldatetime" or "datetime2" or "date")
                return $"CAST(to_timestamp({expression}, '{format}') AS {MapType(type, false)})";
        }
        // a text of a time alone is a time of 1900-01-01 to SQL Server (setup.sql)
        if (style == null && baseType is "datetime" or "smalldatetime") return $"sql_datetime({expression})";
        return $"CAST({expression} AS {MapType(type, false)})";
    }

    // A SQL Server type as PostgreSQL names it; in a table definition text columns become citext (case-insensitive).
    public static string MapType(string type, bool column)
    {
        string baseType = Regex.Match(type, @"^\w+").Value.ToLowerInvariant();
        string args = type[Math.Min(type.Length, baseType.Length)..].Trim();
        bool maxLength = args.Contains("max", StringComparison.OrdinalIgnoreCase);
        // Every text column becomes citext and loses its declared length. A value longer than n is
        // stored whole in a char(n) or varchar(n) column, and char(n) values are not padded. SQL
        // Server pads char(n) and, with its default settings, refuses a value that does not fit.
        if (column && baseType is "char" or "nchar" or "varchar" or "nvarchar" or "text" or "ntext" or "sysname") return "citext";
        // tinyint becomes smallint, which also accepts negative numbers and numbers above 255 that
        // SQL Server's tinyint refuses.
        return baseType switch
        {
            "datetime" or "smalldatetime" => column ? "timestamp(3)" : "timestamp",
            "datetime2" => "timestamp",
            "bit" => "boolean",
            "money" => "numeric(19,4)",
            "smallmoney" => "numeric(10,4)",
            "tinyint" => "smallint",
            "float" => "double precision",
            "nvarchar" or "varchar" => maxLength ? "text" : "varchar" + args,
            "nchar" => "char" + args,
            "ntext" => "text",
            "sysname" => "varchar(128)",
            "image" or "varbinary" or "binary" => "bytea",
            "uniqueidentifier" => "uuid",
            _ => type,
        };
    }

    // CREATE TABLE / ALTER TABLE ... ADD: column types, IDENTITY and the storage options PostgreSQL has not.
    static void Ddl(List<Tok> t)
    {
        int table = Next(t, Next(t, -1));
        if (table < 0 || !t[table].Is("table"))
        {
            for (int i = t.Count - 1; i >= 0; i--) if (t[i].IsAny("clustered", "nonclustered")) t.RemoveAt(i);
            StorageOptions(t);
            return;
        }
        foreach (var (name, typeFrom, typeTo) in ColumnDefinitions(t).AsEnumerable().Reverse())
        {
            string type = Text(t, typeFrom, typeTo);
            Remove(t, typeFrom, typeTo - 1);
            t.Insert(typeFrom, Raw(MapType(type, true) + " "));
        }
        for (int i = t.Count - 1; i >= 0; i--)
        {
            if (t[i].Is("identity") && NextTok(t, i).IsSym("("))
            {
                var a = Arguments(t, Next(t, i), Close(t, Next(t, i)));
                string seed = Text(t, a[0].From, a[0].To), increment = a.Count > 1 ? Text(t, a[1].From, a[1].To) : "1";
                Remove(t, i, Close(t, Next(t, i)));
                // GENERATED BY DEFAULT accepts an explicit value in an INSERT at any time. SQL
                // Server refuses an explicit value for an identity column unless IDENTITY_INSERT
                // is on for that table.
                t.Insert(i, Raw($"GENERATED BY DEFAULT AS IDENTITY (START WITH {seed} INCREMENT BY {increment})"));
            }
            else if (t[i].Is("identity")) t[i] = Raw("GENERATED BY DEFAULT AS IDENTITY");
            else if (t[i].IsAny("clustered", "nonclustered", "asc", "desc")) t.RemoveAt(i);
            else if (t[i].Is("collate")) Remove(t, i, Next(t, i));
            else if (t[i].Is("not") && NextTok(t, i).Is("for")) Remove(t, i, Next(t, Next(t, i)));
        }
        StorageOptions(t);
    }

    static void StorageOptions(List<Tok> t)
    {
        for (int i = t.Count - 1; i >= 0; i--)
        {
            if (t[i].IsAny("on", "textimage_on") && NextTok(t, i).Text is "\"primary\"") Remove(t, i, Next(t, i));
            else if (t[i].Is("with") && NextTok(t, i).IsSym("(") && NextTok(t, Next(t, i)).IsAny("pad_index", "fillfactor", "statistics_norecompute",
                "ignore_dup_key", "allow_row_locks", "allow_page_locks", "optimize_for_sequential_key", "data_compression"))
                Remove(t, i, Close(t, Next(t, i)));
        }
    }

    // (column name, type start, type end) of each column a CREATE TABLE or ALTER TABLE ADD defines.
    public static List<(string Name, int From, int To)> ColumnDefinitions(List<Tok> t)
    {
        var list = new List<(string, int, int)>();
        int first = Next(t, -1);
        List<(int From, int To)> items;
        if (t[first].Is("create"))
        {
            int open = t.FindIndex(x => x.IsSym("("));
            if (open < 0) return list;
            items = Arguments(t, open, Close(t, open));
        }
        else
        {
            int add = t.FindIndex(x => x.Is("add"));
            if (add < 0) return list;
            items = Arguments(t, add, t.Count);
        }
        foreach (var (from, to) in items)
        {
            int name = Next(t, from - 1);
            if (name < 0 || name >= to || t[name].IsAny("constraint", "primary", "unique", "foreign", "check", "index") || t[name].Kind is not (K.Word or K.Quoted)) continue;
            int type = Next(t, name);
            if (type < 0 || type >= to || t[type].Kind != K.Word) continue;
            int end = type + 1;
            if (NextTok(t, type).IsSym("(")) end = Close(t, Next(t, type)) + 1;
            list.Add((t[name].Text.Trim('"'), type, end));
        }
        return list;
    }

    // A parameter value as a PostgreSQL literal.
    public static string Literal(object value) => value switch
    {
        null => "NULL",
        string s => "'" + s.Replace("'", "''") + "'",
        bool b => b ? "1" : "0",
        DateTime d => "timestamp '" + d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'",
        TimeSpan ts => "time '" + ts.ToString("c", CultureInfo.InvariantCulture) + "'",
        byte[] bytes => "'\\x" + System.Convert.ToHexString(bytes) + "'::bytea",
        Guid g => "'" + g + "'::uuid",
        double or float => "CAST('" + System.Convert.ToDouble(value).ToString("R", CultureInfo.InvariantCulture) + "' AS double precision)",
        _ => System.Convert.ToString(value, CultureInfo.InvariantCulture),
    };
}
