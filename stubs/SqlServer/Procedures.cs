// Stored procedures and functions for the SQL Server stand-in (see Program.cs). CREATE PROCEDURE keeps the T-SQL text in
// sqlserver_procedures; EXEC binds the arguments (positional, named, defaults, OUTPUT) and runs the body statement by
// statement: DECLARE, SET @v, SELECT @v = ..., IF/ELSE, WHILE, BEGIN/END, BEGIN TRY/CATCH, RETURN, BREAK, CONTINUE,
// RAISERROR/THROW, and any other statement as a batch statement (results go to the client; INSERT ... EXEC inserts them).
// Variables are held as literals and put in place of @name, as sp_executesql's parameters are. CREATE FUNCTION makes a
// PostgreSQL function: an inline table function (RETURNS TABLE AS RETURN SELECT) a LANGUAGE sql one, a scalar function
// (RETURNS type AS BEGIN ... END) a plpgsql one; CREATE TRIGGER ... AFTER INSERT a statement trigger running its body as
// one, over the inserted rows as the transition table inserted. EXEC (@sql) and sp_executesql run their text. Not SQL
// Server: no cursors, temporary tables or table variables.
using System.Text;
using Npgsql;

abstract record Node;
sealed record Block(List<Node> Items) : Node;
sealed record IfNode(List<Tok> Condition, Node Then, Node Else) : Node;
sealed record WhileNode(List<Tok> Condition, Node Body) : Node;
sealed record DeclareNode(List<(string Name, string Type, List<Tok> Value)> Variables) : Node;
sealed record SetNode(string Name, List<Tok> Value) : Node;
sealed record ReturnNode(List<Tok> Value) : Node;
sealed record TryNode(Node Body, Node Catch) : Node;
sealed record RaiseNode(List<Tok> Arguments) : Node;
sealed record JumpNode(bool Break) : Node;
sealed record SimpleNode(List<Tok> Tokens) : Node;

// A routine's definition: CREATE [OR ALTER] PROCEDURE|FUNCTION name [(] @p type [= default] [OUTPUT], ... [)] [RETURNS ...] AS body
sealed class Routine
{
    public string Name, Kind, Returns;
    public List<(string Name, string Type, List<Tok> Default, bool Output)> Parameters = new();
    public List<Tok> Body;

    public static bool Defines(List<Tok> t, out string kind)
    {
        var words = t.Where(x => x.Kind != K.Space).Take(4).Select(x => x.Text.ToLowerInvariant()).ToList();
        int at = words.Count > 0 && words[0] == "create" && words.Count > 2 && words[1] == "or" ? 3 : 1;
        kind = words.Count > at && (words[0] is "create" or "alter") ? words[at] switch { "proc" or "procedure" => "procedure", "function" => "function", "trigger" => "trigger", _ => null } : null;
        return kind != null;
    }

    public static Routine Parse(List<Tok> tokens)
    {
        var t = tokens.Where(x => x.Kind != K.Space).ToList();
        Defines(tokens, out string kind);
        int i = t.FindIndex(x => x.IsAny("proc", "procedure", "function")) + 1;
        var r = new Routine { Kind = kind };
        var name = new StringBuilder();
        for (; i < t.Count && (t[i].Kind is K.Word or K.Quoted || t[i].IsSym(".")) && !t[i].Text.StartsWith('@') && !t[i].IsAny("as", "returns"); i++) name.Append(t[i].Text);
        // Only the last part of a dotted name is kept, lowercased, so dbo.p and sales.p are one
        // procedure here, while SQL Server keeps a separate procedure for each schema.
        r.Name = name.ToString().Split('.')[^1].Trim('"').ToLowerInvariant();
        int depth = 0;
        while (i < t.Count && !(depth == 0 && t[i].IsAny("as", "returns")))
        {
            if (t[i].IsSym("(")) { depth++; i++; continue; }
            if (t[i].IsSym(")")) { depth--; i++; continue; }
            if (t[i].IsSym(",")) { i++; continue; }
            if (!t[i].Text.StartsWith('@')) { i++; continue; }
            string p = t[i++].Text.ToLowerInvariant();
            if (i < t.Count && t[i].Is("as")) i++;
            int start = i, d = 0;
            var type = new List<Tok>();
            for (; i < t.Count; i++)
            {
                if (t[i].IsSym("(")) d++;
                if (t[i].IsSym(")")) { if (d == 0) break; d--; }
                if (d == 0 && (t[i].IsSym(",") || t[i].IsSym("=") || t[i].IsAny("output", "out", "readonly", "as", "returns") || (i > start && t[i].Kind == K.Word && t[i].Text.StartsWith('@')))) break;
                type.Add(t[i]);
            }
            List<Tok> value = null;
            if (i < t.Count && t[i].IsSym("="))
            {
                value = new List<Tok>();
                for (i++; i < t.Count && !(t[i].IsSym(",") || t[i].IsSym(")") || t[i].IsAny("output", "out", "as", "readonly")); i++) value.Add(t[i]);
            }
            bool output = false;
            while (i < t.Count && t[i].IsAny("output", "out", "readonly")) { output |= !t[i].Is("readonly"); i++; }
            r.Parameters.Add((p, Translator.Text(Spaced(type)), value, output));
        }
        if (i < t.Count && t[i].Is("returns"))
        {
            int start = ++i, d = 0;
            for (; i < t.Count && !(d == 0 && t[i].Is("as")); i++) { if (t[i].IsSym("(")) d++; if (t[i].IsSym(")")) d--; }
            r.Returns = Translator.Text(Spaced(t.GetRange(start, i - start)));
        }
        // the body keeps the original spacing: the tokens after the first top-level AS that follows no @parameter
        int asIndex = tokens.Count - 1;
        for (int k = 0, d = 0; k < tokens.Count; k++)
        {
            if (tokens[k].IsSym("(")) d++;
            else if (tokens[k].IsSym(")")) d--;
            else if (d == 0 && tokens[k].Is("as") && tokens.Take(k).LastOrDefault(x => x.Kind != K.Space).Text?.StartsWith('@') != true) { asIndex = k; break; }
        }
        r.Body = tokens.Skip(asIndex + 1).ToList();
        while (r.Body.Count > 0 && r.Body[^1].Kind == K.Space) r.Body.RemoveAt(r.Body.Count - 1);
        return r;
    }

    static List<Tok> Spaced(List<Tok> t)
    {
        var list = new List<Tok>();
        foreach (var x in t) { if (list.Count > 0 && x.Kind == K.Word && list[^1].Kind == K.Word) list.Add(new Tok(K.Space, " ")); list.Add(x); }
        return list;
    }
}

// The statements of a body, as a tree.
static class BodyParser
{
    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase)
    {
        "select", "insert", "update", "delete", "exec", "execute", "if", "while", "begin", "end", "else", "declare", "return", "break",
        "continue", "raiserror", "throw", "print", "create", "drop", "truncate", "commit", "rollback", "set", "with", "alter", "merge",
    };

    public static Block Parse(List<Tok> tokens)
    {
        int i = 0;
        var items = new List<Node>();
        while (Skip(tokens, ref i)) items.Add(Statement(tokens, ref i));
        return new Block(items);
    }

    // skips spaces and ';'; false at the end
    static bool Skip(List<Tok> t, ref int i)
    {
        while (i < t.Count && (t[i].Kind == K.Space || t[i].IsSym(";"))) i++;
        return i < t.Count;
    }

    static Tok Peek(List<Tok> t, int i, int ahead = 0)
    {
        for (; i < t.Count; i++) if (t[i].Kind != K.Space && ahead-- == 0) return t[i];
        return default;
    }

    static void Expect(List<Tok> t, ref int i, string word)
    {
        Skip(t, ref i);
        if (i < t.Count && t[i].Is(word)) i++;
    }

    static Node Statement(List<Tok> t, ref int i)
    {
        Skip(t, ref i);
        var tok = t[i];
        if (tok.Is("begin"))
        {
            var next = Peek(t, i + 1);
            if (next.IsAny("tran", "transaction", "distributed")) return new SimpleNode(Until(t, ref i, false));
            if (next.Is("try"))
            {
                i++; Expect(t, ref i, "try");
                var body = BlockUntilEnd(t, ref i); Expect(t, ref i, "try");
                Node catchBlock = new Block(new());
                if (Peek(t, i).Is("begin") && Peek(t, i, 1).Is("catch"))
                {
                    Expect(t, ref i, "begin"); Expect(t, ref i, "catch");
                    catchBlock = BlockUntilEnd(t, ref i); Expect(t, ref i, "catch");
                }
                return new TryNode(body, catchBlock);
            }
            i++;
            return BlockUntilEnd(t, ref i);
        }
        if (tok.IsAny("if", "while"))
        {
            i++;
            var condition = Until(t, ref i, true);
            var body = Statement(t, ref i);
            if (tok.Is("while")) return new WhileNode(condition, body);
            Node otherwise = null;
            if (Peek(t, i).Is("else")) { Expect(t, ref i, "else"); otherwise = Statement(t, ref i); }
            return new IfNode(condition, body, otherwise);
        }
        if (tok.Is("declare"))
        {
            i++;
            var all = Until(t, ref i, false).Where(x => x.Kind != K.Space).ToList();
            var list = new List<(string, string, List<Tok>)>();
            for (int k = 0; k < all.Count;)
            {
                string name = all[k++].Text.ToLowerInvariant();
                if (k < all.Count && all[k].Is("as")) k++;
                var type = new List<Tok>();
                int d = 0;
                for (; k < all.Count && !(d == 0 && (all[k].IsSym(",") || all[k].IsSym("="))); k++)
                { if (all[k].IsSym("(")) d++; if (all[k].IsSym(")")) d--; type.Add(all[k]); }
                var value = new List<Tok>();
                if (k < all.Count && all[k].IsSym("="))
                    for (k++, d = 0; k < all.Count && !(d == 0 && all[k].IsSym(",")); k++)
                    { if (all[k].IsSym("(")) d++; if (all[k].IsSym(")")) d--; value.Add(all[k]); value.Add(new Tok(K.Space, " ")); }
                if (k < all.Count && all[k].IsSym(",")) k++;
                list.Add((name, string.Join(" ", type.Select(x => x.Text)).Replace(" (", "(").Replace("( ", "(").Replace(" )", ")").Replace(" ,", ","), value.Count > 0 ? value : null));
            }
            return new DeclareNode(list);
        }
        if (tok.Is("set") && Peek(t, i + 1).Kind == K.Word && Peek(t, i + 1).Text.StartsWith('@') && !Peek(t, i + 1).Text.StartsWith("@@"))
        {
            i++; Skip(t, ref i);
            string name = t[i++].Text.ToLowerInvariant();
            Skip(t, ref i);
            string op = t[i].Text;
            i++;
            if (op != "=" && Peek(t, i).IsSym("=")) { Skip(t, ref i); i++; }
            var value = Until(t, ref i, false);
            if (op != "=") value = [new Tok(K.Word, name), new Tok(K.Sym, " " + op + " "), new Tok(K.Sym, "("), .. value, new Tok(K.Sym, ")")];
            return new SetNode(name, value);
        }
        if (tok.Is("return"))
        {
            i++;
            // RETURN before another statement returns no value
            var next = Peek(t, i);
            return new ReturnNode(next.Kind == K.Word && Starts.Contains(next.Text) ? new List<Tok>() : Until(t, ref i, false));
        }
        if (tok.IsAny("break", "continue")) { i++; return new JumpNode(tok.Is("break")); }
        if (tok.IsAny("raiserror", "throw")) { i++; return new RaiseNode(Until(t, ref i, false)); }
        return new SimpleNode(Until(t, ref i, false));
    }

    static Block BlockUntilEnd(List<Tok> t, ref int i)
    {
        var items = new List<Node>();
        while (Skip(t, ref i) && !t[i].Is("end")) items.Add(Statement(t, ref i));
        if (i < t.Count) i++;
        return new Block(items);
    }

    // The tokens of one statement (or of a condition: it ends where a statement begins); stops before the next statement.
    static List<Tok> Until(List<Tok> t, ref int i, bool condition)
    {
        var list = new List<Tok>();
        int depth = 0, cases = 0;
        Tok first = default;
        bool values = false;
        for (; i < t.Count; i++)
        {
            var tok = t[i];
            if (tok.IsSym("(")) depth++;
            else if (tok.IsSym(")")) depth--;
            else if (depth == 0 && tok.IsSym(";")) { i++; break; }
            else if (tok.Is("case")) cases++;
            else if (tok.Is("end") && cases > 0) { cases--; list.Add(tok); continue; }
            else if (tok.Is("values")) values = true;
            if (depth == 0 && cases == 0 && tok.Kind == K.Word && Starts.Contains(tok.Text) && (list.Any(x => x.Kind != K.Space) || condition))
            {
                var prev = list.LastOrDefault(x => x.Kind != K.Space);
                bool starts = tok.Text.ToLowerInvariant() switch
                {
                    "select" => !prev.IsAny("union", "all", "except", "intersect") && !prev.IsSym("(") && !(first.Is("insert") && !values && !list.Any(x => x.Is("select"))) && !first.IsAny("with", "create", "alter", "declare"),
                    "insert" or "update" or "delete" => first.Is("set") || !prev.IsAny("on", "for", "after", "of") && !prev.IsSym(","),
                    "exec" or "execute" => !first.Is("insert"),
                    "set" => Peek(t, i + 1).Text?.StartsWith('@') == true && !first.Is("update") || SetOption(Peek(t, i + 1).Text),
                    "with" => Peek(t, i + 1).Kind == K.Word && !Peek(t, i + 1).Text.StartsWith('@') && (Peek(t, i + 2).Is("as") || Peek(t, i + 2).IsSym("(")) && !prev.IsSym(")"),
                    "begin" => !first.Is("begin"),
                    "create" or "alter" or "drop" or "truncate" => true,
                    _ => true,
                };
                if (starts) break;
            }
            if (first.Kind == default(Tok).Kind && first.Text == null && tok.Kind != K.Space) first = tok;
            list.Add(tok);
        }
        return list;
    }

    static bool SetOption(string word) => word != null && new[] { "nocount", "rowcount", "xact_abort", "ansi_nulls", "quoted_identifier", "ansi_warnings",
        "arithabort", "dateformat", "datefirst", "language", "transaction", "identity_insert", "lock_timeout", "deadlock_priority", "fmtonly", "concat_null_yields_null", "ansi_padding", "textsize" }
        .Contains(word, StringComparer.OrdinalIgnoreCase);
}

sealed class ReturnSignal(string value) : Exception { public string Value { get; } = value; }
sealed class JumpSignal(bool isBreak) : Exception { public bool IsBreak { get; } = isBreak; }

sealed partial class Session
{
    static readonly Dictionary<string, (string Text, Routine Routine, Block Body)> Parsed = new();
    string captureInto;
    byte innerDone = 0xFF;

    // CREATE/ALTER PROCEDURE|FUNCTION: keeps the procedure, makes the function in PostgreSQL
    void CreateRoutine(List<Tok> t, TdsWriter w, byte doneToken)
    {
        if (Routine.Defines(t, out string kind) && kind == "trigger") { CreateTrigger(t); Tds.WriteDone(w, doneToken, 0x01, 0); return; }
        var routine = Routine.Parse(t);
        string text = Translator.Text(t);
        if (routine.Kind == "function") CreateFunction(routine);
        // ON CONFLICT lets CREATE silently replace a procedure that is already kept and lets ALTER
        // create one that is not, whereas SQL Server refuses both with an error.
        using (var command = new NpgsqlCommand("INSERT INTO sqlserver_procedures VALUES (@n, @k, @d) ON CONFLICT (name) DO UPDATE SET kind = excluded.kind, definition = excluded.definition", pg))
        {
            command.Parameters.AddWithValue("n", routine.Name);
            command.Parameters.AddWithValue("k", routine.Kind);
            command.Parameters.AddWithValue("d", text);
            command.ExecuteNonQuery();
        }
        Tds.WriteDone(w, doneToken, 0x01, 0);
    }

    void DropRoutine(List<Tok> t, TdsWriter w, byte doneToken)
    {
        var words = t.Where(x => x.Kind != K.Space).ToList();
        string name = words.Last(x => x.Kind is K.Word or K.Quoted).Text.Trim('"').ToLowerInvariant();
        // Dropping a name that is not kept deletes nothing and raises no error, even without IF
        // EXISTS, where SQL Server reports that the object does not exist.
        using (var command = new NpgsqlCommand("DELETE FROM sqlserver_procedures WHERE name = @n", pg))
        {
            command.Parameters.AddWithValue("n", name);
            command.ExecuteNonQuery();
        }
        if (words[1].Is("function")) using (var drop = new NpgsqlCommand($"DROP FUNCTION IF EXISTS {name}", pg)) drop.ExecuteNonQuery();
        Tds.WriteDone(w, doneToken, 0x01, 0);
    }

    (Routine Routine, Block Body) Find(string name)
    {
        string text;
        using (var command = new NpgsqlCommand("SELECT definition FROM sqlserver_procedures WHERE name = lower(@n) AND kind = 'procedure'", pg))
        {
            command.Parameters.AddWithValue("n", name);
            text = command.ExecuteScalar() as string;
        }
        if (text == null) return (null, null);
        lock (Parsed)
        {
            if (Parsed.TryGetValue(name.ToLowerInvariant(), out var cached) && cached.Text == text) return (cached.Routine, cached.Body);
            var routine = Routine.Parse(Translator.Tokenize(text));
            var body = BodyParser.Parse(routine.Body);
            Parsed[name.ToLowerInvariant()] = (text, routine, body);
            return (routine, body);
        }
    }

    // EXEC of a kept procedure: binds the arguments, runs the body, hands OUTPUT values back to the caller's variables.
    bool RunProcedure(string name, List<Tok> arguments, TdsWriter w, byte doneToken)
    {
        var (routine, body) = Find(name);
        if (routine == null) return false;
        var values = new Dictionary<string, string>();
        var outputs = new Dictionary<string, string>();
        int position = 0;
        foreach (var (from, to) in SplitTop(arguments))
        {
            var arg = arguments.GetRange(from, to - from).Where(x => x.Kind != K.Space).ToList();
            if (arg.Count == 0) continue;
            string parameter;
            // A named argument may also be written @p => value, which SQL Server's EXEC does not
            // accept; there only @p = value names a parameter.
            if (arg.Count > 2 && arg[0].Text.StartsWith('@') && (arg[1].IsSym("=") || arg[1].IsSym("=>")))
            { parameter = arg[0].Text.ToLowerInvariant(); arg = arg.Skip(2).ToList(); }
            else parameter = position < routine.Parameters.Count ? routine.Parameters[position].Name : null;
            position++;
            if (parameter == null) throw new SqlServerError(8144, $"Procedure or function {name} has too many arguments specified.");
            bool output = arg.Count > 1 && arg[^1].IsAny("output", "out");
            if (output) { arg.RemoveAt(arg.Count - 1); if (arg[0].Text.StartsWith('@')) outputs[parameter] = arg[0].Text; }
            values[parameter] = arg.Count == 1 && arg[0].Is("default") ? null : Translator.Translate(Spaced(arg), context);
        }
        var saved = new Dictionary<string, string>(context.Parameters, StringComparer.OrdinalIgnoreCase);
        bool savedNoCount = noCount;
        var local = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var p in routine.Parameters)
        {
            string raw = values.TryGetValue(p.Name, out var v) && v != null ? v : p.Default != null ? Translator.Translate(p.Default, context) : null;
            if (raw == null && !values.ContainsKey(p.Name) && p.Default == null)
                throw new SqlServerError(201, $"Procedure or function '{name}' expects parameter '{p.Name}', which was not supplied.");
            local[p.Name] = Value(raw ?? "NULL", p.Type);
        }
        context.Parameters.Clear();
        foreach (var (k, v) in local) context.Parameters[k] = v;
        var types = routine.Parameters.ToDictionary(p => p.Name, p => p.Type, StringComparer.OrdinalIgnoreCase);
        try { Run(body, types, w); }
        catch (ReturnSignal) { }
        finally
        {
            var after = new Dictionary<string, string>(context.Parameters, StringComparer.OrdinalIgnoreCase);
            context.Parameters.Clear();
            foreach (var (k, v) in saved) context.Parameters[k] = v;
            foreach (var (parameter, variable) in outputs) context.Parameters[variable] = after[parameter];
            noCount = savedNoCount;
        }
        // Token 0x79 is the TDS RETURNSTATUS, always sent as 0 here; SQL Server sends the value
        // given to the procedure's RETURN, which ReturnSignal carries but the catch above drops.
        if (doneToken == 0xFD) { w.U8(0x79); w.I32(0); Tds.WriteDone(w, 0xFE, 0, 0); }
        return true;
    }

    static List<(int From, int To)> SplitTop(List<Tok> t)
    {
        var list = new List<(int, int)>();
        int from = 0, depth = 0;
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) depth++;
            else if (t[i].IsSym(")")) depth--;
            else if (t[i].IsSym(",") && depth == 0) { list.Add((from, i)); from = i + 1; }
        }
        if (t.Skip(from).Any(x => x.Kind != K.Space)) list.Add((from, t.Count));
        return list;
    }

    static List<Tok> Spaced(IEnumerable<Tok> t)
    {
        var list = new List<Tok>();
        foreach (var x in t) { if (list.Count > 0) list.Add(new Tok(K.Space, " ")); list.Add(x); }
        return list;
    }

    // The value of a PostgreSQL expression, cast to a declared SQL Server type, as a literal.
    string Value(string expression, string type)
    {
        string pgType = type == null ? null : Translator.MapType(type, false);
        // A type that maps to varchar without a length is cast as text, with no limit; SQL Server
        // reads varchar or nvarchar without a length as length 1 in a DECLARE or parameter and
        // cuts longer values to one character.
        if (pgType != null && pgType.StartsWith("varchar") && !pgType.Contains('(')) pgType = "text";
        string sql = pgType == null ? $"SELECT {expression}" : $"SELECT CAST(({expression}) AS {pgType})";
        using var command = new NpgsqlCommand(sql, pg);
        object value = command.ExecuteScalar();
        if (value is DBNull) return pgType == null ? "NULL" : $"CAST(NULL AS {pgType})";
        return Translator.Literal(value is DateOnly d ? d.ToDateTime(TimeOnly.MinValue) : value);
    }

    string Expression(List<Tok> t) => Translator.Translate(t, context);

    bool Condition(List<Tok> t)
    {
        using var command = new NpgsqlCommand($"SELECT CASE WHEN {Expression(t)} THEN 1 ELSE 0 END", pg);
        return Convert.ToInt32(command.ExecuteScalar()) == 1;
    }

    void Run(Node node, Dictionary<string, string> types, TdsWriter w)
    {
        switch (node)
        {
            case Block b:
                foreach (var item in b.Items) Run(item, types, w);
                break;
            case IfNode n:
                if (Condition(n.Condition)) Run(n.Then, types, w);
                else if (n.Else != null) Run(n.Else, types, w);
                break;
            case WhileNode n:
                for (int guard = 0; Condition(n.Condition); guard++)
                {
                    // The loop stops with error 50000 after a million passes; SQL Server sets no
                    // such limit and keeps looping.
                    if (guard > 1_000_000) throw new SqlServerError(50000, "WHILE loop did not end.");
                    try { Run(n.Body, types, w); }
                    catch (JumpSignal j) { if (j.IsBreak) break; }
                }
                break;
            case DeclareNode n:
                foreach (var (name, type, value) in n.Variables)
                {
                    types[name] = type;
                    // A DECLARE without a value sets the variable to NULL each time it runs, so
                    // one inside a WHILE body is reset on every pass; in SQL Server a declaration
                    // is not run again and the variable keeps its value, and only DECLARE with =
                    // value assigns on each pass.
                    context.Parameters[name] = Value(value == null ? "NULL" : Expression(value), type);
                }
                break;
            case SetNode n:
                context.Parameters[n.Name] = Value(Expression(n.Value), types.GetValueOrDefault(n.Name));
                break;
            case ReturnNode n:
                throw new ReturnSignal(n.Value.Any(x => x.Kind != K.Space) ? Value(Expression(n.Value), "int") : "0");
            case JumpNode n:
                throw new JumpSignal(n.Break);
            case RaiseNode n:
                {
                    // RAISERROR('msg', 16, 1) or RAISERROR 'msg'; THROW 50000, 'msg', 1
                    var arguments = n.Arguments.Where(x => x.Kind != K.Space).ToList();
                    if (arguments.Count > 1 && arguments[0].IsSym("(") && arguments[^1].IsSym(")")) arguments = arguments.GetRange(1, arguments.Count - 2);
                    arguments = Spaced(arguments);
                    var list = SplitTop(arguments).Select(a => Translator.Text(arguments, a.From, a.To)).ToList();
                    // Every RAISERROR and THROW ends as error 50000 with only its message
                    // evaluated. THROW's own number and RAISERROR's severity, state and %s or %d
                    // arguments are ignored. SQL Server uses THROW's number and fills the
                    // placeholders. It also treats RAISERROR with severity 10 or lower as an
                    // informational message that does not jump to CATCH.
                    bool raiserror = list.Count != 3 || !int.TryParse(list[0], out _);
                    string message = raiserror ? list[0] : list[1];
                    using var command = new NpgsqlCommand("SELECT " + Translator.Translate(Translator.Tokenize(message), context), pg);
                    throw new SqlServerError(50000, command.ExecuteScalar()?.ToString());
                }
            case TryNode n:
                try { Run(n.Body, types, w); }
                catch (SqlServerError) { Run(n.Catch, types, w); }
                catch (PostgresException) { Run(n.Catch, types, w); }
                break;
            case SimpleNode n:
                Simple(n.Tokens, types, w);
                break;
        }
    }

    void Simple(List<Tok> t, Dictionary<string, string> types, TdsWriter w)
    {
        var words = t.Where(x => x.Kind != K.Space).ToList();
        if (words.Count == 0) return;
        if (words[0].Is("select") && Assignments(t, types)) return;
        if (captureInto != null && words[0].Is("select") && !words.Any(x => x.Is("into")))
        {
            var insert = Translator.Tokenize("INSERT INTO " + captureInto + " ");
            insert.AddRange(t);
            Statement(insert, w, innerDone);
            return;
        }
        Statement(t, w, innerDone);
    }

    // SELECT @a = expr, @b = expr [FROM ...]: runs the query and keeps the last row's values.
    bool Assignments(List<Tok> t, Dictionary<string, string> types)
    {
        int select = t.FindIndex(x => x.Is("select"));
        int i = select + 1;
        while (i < t.Count && t[i].Kind == K.Space) i++;
        if (i + 2 >= t.Count || !(t[i].Kind == K.Word && t[i].Text.StartsWith('@') && !t[i].Text.StartsWith("@@"))) return false;
        int eq = i + 1;
        while (eq < t.Count && t[eq].Kind == K.Space) eq++;
        if (eq >= t.Count || !t[eq].IsSym("=")) return false;
        var names = new List<string>();
        var rewritten = new List<Tok>(t.Take(select + 1));
        int depth = 0;
        bool inList = true;
        for (int k = select + 1; k < t.Count; k++)
        {
            var tok = t[k];
            if (tok.IsSym("(")) depth++;
            if (tok.IsSym(")")) depth--;
            if (inList && depth == 0 && tok.IsAny("from", "where", "group", "order", "having", "union")) inList = false;
            if (inList && depth == 0 && tok.Kind == K.Word && tok.Text.StartsWith('@') && !tok.Text.StartsWith("@@"))
            {
                int n = k + 1;
                while (n < t.Count && t[n].Kind == K.Space) n++;
                var prev = rewritten.LastOrDefault(x => x.Kind != K.Space);
                if (n < t.Count && t[n].IsSym("=") && (prev.Is("select") || prev.IsSym(",")))
                {
                    names.Add(tok.Text.ToLowerInvariant());
                    k = n;
                    continue;
                }
            }
            rewritten.Add(tok);
        }
        using var command = new NpgsqlCommand(Translator.Translate(rewritten, context), pg);
        using var reader = command.ExecuteReader();
        object[] last = null;
        long rows = 0;
        while (reader.Read()) { last = new object[reader.FieldCount]; reader.GetValues(last); rows++; }
        reader.Close();
        context.LastRowCount = rows;
        if (last != null)
            for (int k = 0; k < names.Count && k < last.Length; k++)
            {
                object v = last[k] is DBNull ? null : last[k] is DateOnly d ? d.ToDateTime(TimeOnly.MinValue) : last[k];
                context.Parameters[names[k]] = Value(Translator.Literal(v), types.GetValueOrDefault(names[k]));
            }
        return true;
    }

    // EXEC (@sql) / EXEC ('...'): the text the expression gives runs as a batch.
    void Dynamic(List<Tok> t, TdsWriter w, byte doneToken)
    {
        string sql;
        using (var command = new NpgsqlCommand("SELECT CAST(" + Translator.Translate(t, context) + " AS text)", pg)) sql = command.ExecuteScalar() as string;
        // The text runs with the caller's variables still visible; SQL Server runs EXEC (...) in
        // its own scope, where the caller's variables are unknown.
        if (!string.IsNullOrWhiteSpace(sql)) Batch(sql, w, 0xFF);
        if (doneToken == 0xFD) Tds.WriteDone(w, doneToken, 0x01, 0);
    }

    // EXEC sp_executesql @sql [, N'@p int, ...', @p = value, ...]: the text runs with its own parameters.
    void ExecuteSql(List<Tok> arguments, TdsWriter w, byte doneToken)
    {
        var parts = SplitTop(arguments).Select(a => arguments.GetRange(a.From, a.To - a.From)).ToList();
        string Text(List<Tok> x)
        {
            using var command = new NpgsqlCommand("SELECT CAST(" + Translator.Translate(x, context) + " AS text)", pg);
            return command.ExecuteScalar() as string;
        }
        string sql = Text(parts[0]);
        var declared = parts.Count > 1 ? Translator.Tokenize(Text(parts[1]) ?? "").Where(x => x.Kind != K.Space).ToList() : new();
        var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        for (int i = 2; i < parts.Count; i++)
        {
            var arg = parts[i].Where(x => x.Kind != K.Space).ToList();
            string name = arg.Count > 2 && arg[1].IsSym("=") ? arg[0].Text : declared.Where(x => x.Text.StartsWith('@')).ElementAtOrDefault(i - 2).Text;
            var value = arg.Count > 2 && arg[1].IsSym("=") ? arg.Skip(2).ToList() : arg;
            if (name != null) values[name] = Value(Translator.Translate(Spaced(value), context), null);
        }
        var saved = new Dictionary<string, string>(context.Parameters, StringComparer.OrdinalIgnoreCase);
        // The parameters are laid over the caller's variables instead of replacing them, so the
        // text can still read the caller's @variables, which SQL Server's separate scope hides.
        // Everything is restored afterwards, so an OUTPUT parameter never hands a value back,
        // unlike in SQL Server.
        foreach (var (k, v) in values) context.Parameters[k] = v;
        try { if (!string.IsNullOrWhiteSpace(sql)) Batch(sql, w, 0xFF); }
        finally { context.Parameters.Clear(); foreach (var (k, v) in saved) context.Parameters[k] = v; }
        if (doneToken == 0xFD) Tds.WriteDone(w, doneToken, 0x01, 0);
    }

    // INSERT INTO T [(columns)] EXEC proc ...: the result sets of the procedure go into T.
    void InsertExec(List<Tok> t, TdsWriter w, byte doneToken)
    {
        int exec = t.FindIndex(x => x.IsAny("exec", "execute"));
        var head = t.Take(exec).ToList();
        int into = head.FindIndex(x => x.Is("into"));
        int insert = head.FindIndex(x => x.Is("insert"));
        string target = Translator.Text(head, (into >= 0 ? into : insert) + 1);
        string saved = captureInto;
        captureInto = target;
        var inner = new TdsWriter();
        try { Exec(t.Skip(exec).ToList(), inner, 0xFF); }
        finally { captureInto = saved; }
        Tds.WriteDone(w, doneToken, 0x01 | (noCount ? 0 : 0x10), context.LastRowCount);
    }

    // CREATE FUNCTION: an inline table function becomes a LANGUAGE sql function, a scalar one a plpgsql function.
    void CreateFunction(Routine r)
    {
        var parameters = string.Join(", ", r.Parameters.Select(p => "v_" + p.Name[1..] + " " + PgType(p.Type)
            + (p.Default != null ? " DEFAULT " + Translator.Translate(p.Default, context) : "")));
        string sql;
        if (Regex("^table$", r.Returns))
        {
            var body = new List<Tok>(r.Body);
            int ret = body.FindIndex(x => x.Is("return"));
            body = body.Skip(ret + 1).ToList();
            string select = Translator.Translate(Variables(body), context).Trim();
            while (select.StartsWith('(') && select.EndsWith(')') && Balanced(select[1..^1])) select = select[1..^1].Trim();
            // the result columns, from the query itself with NULL arguments
            var columns = new List<string>();
            string probe = r.Parameters.Aggregate(select, (s, p) => System.Text.RegularExpressions.Regex.Replace(s, @"\bv_" + System.Text.RegularExpressions.Regex.Escape(p.Name[1..]) + @"\b", $"CAST(NULL AS {PgType(p.Type)})", System.Text.RegularExpressions.RegexOptions.IgnoreCase));
            // the result columns and their types, as PostgreSQL names them, from a view of the query
            using (var view = new NpgsqlCommand($"CREATE TEMP VIEW sqlstandin_probe AS SELECT * FROM ({probe}) q", pg)) view.ExecuteNonQuery();
            using (var command = new NpgsqlCommand("SELECT attname, format_type(atttypid, atttypmod) FROM pg_attribute WHERE attrelid = 'sqlstandin_probe'::regclass AND attnum > 0 ORDER BY attnum", pg))
            using (var reader = command.ExecuteReader())
                while (reader.Read()) columns.Add("\"" + reader.GetString(0) + "\" " + reader.GetString(1));
            using (var drop = new NpgsqlCommand("DROP VIEW sqlstandin_probe", pg)) drop.ExecuteNonQuery();
            sql = $"CREATE OR REPLACE FUNCTION {r.Name}({parameters}) RETURNS TABLE ({string.Join(", ", columns)}) LANGUAGE sql STABLE AS $fn$ SELECT * FROM ({select}) q $fn$";
        }
        else
        {
            var declarations = new StringBuilder();
            var code = new StringBuilder();
            Plpgsql(BodyParser.Parse(r.Body), declarations, code);
            // The appended RETURN NULL means a scalar function whose code can finish without
            // RETURN yields NULL; SQL Server refuses to create a function whose last statement is
            // not RETURN.
            sql = $"CREATE OR REPLACE FUNCTION {r.Name}({parameters}) RETURNS {PgType(r.Returns)} LANGUAGE plpgsql AS $fn$\nDECLARE {declarations}\nBEGIN\n{code}\nRETURN NULL;\nEND $fn$";
        }
        using (var drop = new NpgsqlCommand($"DROP FUNCTION IF EXISTS {r.Name}", pg)) drop.ExecuteNonQuery();
        using var create = new NpgsqlCommand(sql, pg);
        create.ExecuteNonQuery();
    }

    // CREATE TRIGGER name ON table AFTER INSERT AS body: a statement trigger whose transition table is named inserted, running
    // the body as a plpgsql function
    void CreateTrigger(List<Tok> t)
    {
        var words = t.Where(x => x.Kind != K.Space).ToList();
        int on = words.FindIndex(x => x.Is("on")), asAt = words.FindIndex(x => x.Is("as"));
        if (on < 0 || asAt != on + 4 || !words[on + 2].IsAny("after", "for") || !words[on + 3].Is("insert"))
            throw new SqlServerError(50000, "Only CREATE TRIGGER name ON table AFTER INSERT AS ... is supported.");
        string name = words[on - 1].Text.Trim('"').ToLowerInvariant(), table = words[on + 1].Text.Trim('"').ToLowerInvariant();
        var declarations = new StringBuilder();
        var code = new StringBuilder();
        Plpgsql(BodyParser.Parse(t.Skip(t.IndexOf(words[asAt]) + 1).ToList()), declarations, code);
        using var create = new NpgsqlCommand($"CREATE OR REPLACE FUNCTION {name}() RETURNS trigger LANGUAGE plpgsql AS $fn$\nDECLARE {declarations}\nBEGIN\n{code}\nRETURN NULL;\nEND $fn$;\n"
            + $"DROP TRIGGER IF EXISTS {name} ON {table};\nCREATE TRIGGER {name} AFTER INSERT ON {table} REFERENCING NEW TABLE AS inserted FOR EACH STATEMENT EXECUTE FUNCTION {name}()", pg);
        create.ExecuteNonQuery();
    }

    static bool Regex(string pattern, string text) => text != null && System.Text.RegularExpressions.Regex.IsMatch(text.Trim(), pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase);

    static bool Balanced(string s)
    {
        int depth = 0;
        foreach (char c in s) { if (c == '(') depth++; if (c == ')' && --depth < 0) return false; }
        return depth == 0;
    }

    static string PgType(string type)
    {
        // text of any length; bit as integer, since callers pass 1/0
        string pgType = Translator.MapType(type, false);
        // Parameters and results typed varchar(n) or char(n) become text and keep no length, where
        // SQL Server silently cuts a longer argument to n characters. bit becomes integer, so a
        // value such as 5 stays 5 instead of being folded to 1 as SQL Server's bit does.
        return pgType.StartsWith("varchar") || pgType.StartsWith("char") ? "text" : pgType == "boolean" ? "integer" : pgType;
    }

    // @name as the plpgsql/SQL function's v_name
    static List<Tok> Variables(List<Tok> t) =>
        t.Select(x => x.Kind == K.Word && x.Text.StartsWith('@') && !x.Text.StartsWith("@@") ? new Tok(K.Sym, "v_" + x.Text[1..].ToLowerInvariant()) : x).ToList();

    void Plpgsql(Node node, StringBuilder declarations, StringBuilder code)
    {
        string Sql(List<Tok> t) => Translator.Translate(Variables(t), context);
        switch (node)
        {
            case Block b: foreach (var item in b.Items) Plpgsql(item, declarations, code); break;
            case IfNode n:
                code.Append($"IF {Sql(n.Condition)} THEN\n");
                Plpgsql(n.Then, declarations, code);
                if (n.Else != null) { code.Append("ELSE\n"); Plpgsql(n.Else, declarations, code); }
                code.Append("END IF;\n");
                break;
            case WhileNode n:
                code.Append($"WHILE {Sql(n.Condition)} LOOP\n");
                Plpgsql(n.Body, declarations, code);
                code.Append("END LOOP;\n");
                break;
            case DeclareNode n:
                foreach (var (name, type, value) in n.Variables)
                {
                    declarations.Append($"v_{name[1..]} {PgType(type)};");
                    if (value != null) code.Append($"v_{name[1..]} := ({Sql(value)});\n");
                }
                break;
            case SetNode n: code.Append($"v_{n.Name[1..]} := ({Sql(n.Value)});\n"); break;
            case ReturnNode n: code.Append($"RETURN ({Sql(n.Value)});\n"); break;
            case JumpNode n: code.Append(n.Break ? "EXIT;\n" : "CONTINUE;\n"); break;
            case SimpleNode n:
                {
                    var words = n.Tokens.Where(x => x.Kind != K.Space).ToList();
                    if (words.Count > 2 && words[0].Is("select") && words[1].Text.StartsWith('@') && words[2].IsSym("="))
                    {
                        // SELECT @a = x, @b = y FROM ...: SELECT x, y INTO v_a, v_b FROM ...
                        var targets = new List<string>();
                        var rest = new List<Tok>();
                        int depth = 0;
                        bool inList = true;
                        for (int k = 0; k < n.Tokens.Count; k++)
                        {
                            var tok = n.Tokens[k];
                            if (tok.IsSym("(")) depth++;
                            if (tok.IsSym(")")) depth--;
                            if (inList && depth == 0 && tok.IsAny("from", "where")) { rest.Add(new Tok(K.Sym, " INTO " + string.Join(", ", targets) + " ")); inList = false; }
                            int next = k + 1;
                            while (next < n.Tokens.Count && n.Tokens[next].Kind == K.Space) next++;
                            if (inList && depth == 0 && tok.Kind == K.Word && tok.Text.StartsWith('@') && next < n.Tokens.Count && n.Tokens[next].IsSym("="))
                            { targets.Add("v_" + tok.Text[1..].ToLowerInvariant()); k = next; continue; }
                            rest.Add(tok);
                        }
                        if (inList) rest.Add(new Tok(K.Sym, " INTO " + string.Join(", ", targets)));
                        code.Append(Sql(rest)).Append(";\n");
                    }
                    else if (!words[0].IsAny("set", "print")) code.Append(Sql(n.Tokens)).Append(";\n");
                    break;
                }
            default: throw new SqlServerError(50000, "Statement not supported in a function: " + node.GetType().Name);
        }
    }
}
