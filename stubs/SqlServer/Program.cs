// A stand-in for SQL Server, for runs and tests of WELVAVEX on machines where SQL Server can't be had. It is NOT SQL Server.
// It speaks enough of the TDS protocol for System.Data.SqlClient (pre-login answers that encryption is not supported, so
// no TLS; login; SQL batches; RPC requests such as sp_executesql; transaction requests; SqlBulkCopy's bulk load) and runs
// each statement on a local PostgreSQL database named after the login's database, rewritten by Translator.cs.
// Listens on 127.0.0.1, port 1433 or $SQLSTANDIN_PORT; PostgreSQL is reached with $SQLSTANDIN_PG (an Npgsql connection string).
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Npgsql;

static class Program
{
    public static string PostgreSql = Environment.GetEnvironmentVariable("SQLSTANDIN_PG")
        ?? "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres";

    // "apply DATABASE FILE..." runs SQL Server scripts through the same rewriting and stops at the first error.
    static int Main(string[] args)
    {
        if (args.Length > 1 && args[0] == "apply")
        {
            var session = new Session(null);
            session.Open(args[1]);
            foreach (var file in args.Skip(2))
            {
                string error = session.Apply(File.ReadAllText(file));
                if (error == null) continue;
                Console.Error.WriteLine($"{file}: {error}");
                return 1;
            }
            return 0;
        }
        int port = int.Parse(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "1433");
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
        }
    }
}

// The original names and SQL Server types of the columns, as the CREATE TABLE statements gave them, per PostgreSQL table oid and column number.
sealed class ColumnCatalog
{
    static readonly Dictionary<string, ColumnCatalog> Databases = new();
    Dictionary<(uint, short), (string Name, string Type, bool Identity)> columns = new();

    public static ColumnCatalog For(NpgsqlConnection pg)
    {
        lock (Databases)
        {
            if (Databases.TryGetValue(pg.Database, out var catalog)) return catalog;
            using (var exists = new NpgsqlCommand("SELECT to_regclass('sqlserver_columns') IS NOT NULL", pg))
                if (!(bool)exists.ExecuteScalar())
                {
                    using (var setup = new NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "setup.sql")), pg)) setup.ExecuteNonQuery();
                    // the types setup.sql made (citext) are unknown to the connections' type cache until it is read again
                    pg.ReloadTypes();
                }
            catalog = new ColumnCatalog();
            catalog.Load(pg);
            return Databases[pg.Database] = catalog;
        }
    }

    public void Load(NpgsqlConnection pg)
    {
        var loaded = new Dictionary<(uint, short), (string, string, bool)>();
        using var command = new NpgsqlCommand(@"SELECT c.oid, a.attnum, coalesce(s.name, a.attname), coalesce(s.type, ''), a.attidentity <> ''
            FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
            LEFT JOIN sqlserver_columns s ON s.tbl = c.relname AND s.col = a.attname
            WHERE n.nspname IN ('public', 'sys', 'sql_information_schema', 'msdb') AND a.attnum > 0 AND NOT a.attisdropped AND c.relkind IN ('r', 'v')", pg);
        using (var reader = command.ExecuteReader())
            while (reader.Read()) loaded[(reader.GetFieldValue<uint>(0), reader.GetInt16(1))] = (reader.GetString(2), reader.GetString(3), reader.GetBoolean(4));
        columns = loaded;
    }

    public bool TryGet(uint table, int column, out (string Name, string Type, bool Identity) info) => columns.TryGetValue((table, (short)column), out info);
}

sealed partial class Session(TcpClient client)
{
    readonly TdsStream tds = client == null ? null : new(client.GetStream());
    readonly Translator.Context context = new();
    NpgsqlConnection pg;
    ColumnCatalog catalog;
    int rowCountLimit;
    bool noCount, formatOnly;
    long transaction;
    static long lastTransaction;
    string bulkTable, lastError;

    public void Run()
    {
        try
        {
            using (client)
                while (true)
                {
                    var data = tds.ReadMessage(out byte type, out bool reset);
                    if (data == null) break;
                    if (reset) Reset();
                    var w = new TdsWriter();
                    switch (type)
                    {
                        case 0x12: PreLogin(w); break;
                        case 0x10: Login(data, w); break;
                        case 0x01: { var r = new TdsReader(data); r.SkipAllHeaders(); Batch(r.RestAsText(), w, 0xFD); Tds.WriteDone(w, 0xFD, 0, 0); break; }
                        case 0x03: Rpc(data, w); break;
                        case 0x0E: TransactionRequest(data, w); break;
                        case 0x07: BulkLoad(data, w); break;
                        // An attention request only gets a DONE with the attention bit set.
                        // Requests are handled one at a time on this thread, so nothing is running
                        // that could be cancelled, as SQL Server would cancel it.
                        case 0x06: Tds.WriteDone(w, 0xFD, 0x20, 0); break;
                    }
                    tds.Send(0x04, w.ToArray());
                }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { pg?.Dispose(); }
    }

    void Reset()
    {
        rowCountLimit = 0; noCount = formatOnly = false;
        if (transaction != 0) { Run("ROLLBACK"); transaction = 0; context.InTransaction = false; }
    }

    static void PreLogin(TdsWriter w)
    {
        // VERSION, ENCRYPTION = not supported, INSTOPT, MARS = off
        byte[][] options = [[12, 0, 0x07, 0xD0, 0, 0], [2], [0], [0]];
        byte[] tokens = [0, 1, 2, 4];
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.U8(tokens[i]); w.U8((byte)(offset >> 8)); w.U8((byte)offset); w.U8(0); w.U8((byte)options[i].Length);
            offset += options[i].Length;
        }
        w.U8(0xFF);
        foreach (var option in options) w.Bytes(option);
    }

    void Login(byte[] data, TdsWriter w)
    {
        // The user name and password in the login record are never read, so any login succeeds.
        // SQL Server checks them and refuses a bad login.
        var r = new TdsReader(data, 8);
        tds.PacketSize = Math.Clamp(r.I32(), 512, 32767);
        r.Position = 68;
        int databaseOffset = r.U16(), databaseLength = r.U16();
        string database = Encoding.Unicode.GetString(data, databaseOffset, databaseLength * 2);
        // An empty database name always means master here. SQL Server uses the login's default
        // database instead.
        if (database == "") database = "master";
        try { Open(database); }
        catch (Exception e)
        {
            Console.Error.WriteLine(e.Message);
            Tds.WriteError(w, 4060, $"Cannot open database \"{database}\" requested by the login. The login failed.");
            Tds.WriteDone(w, 0xFD, 0x02, 0);
            return;
        }
        Tds.WriteEnvChange(w, 1, Encoding.Unicode.GetBytes(database), []);
        Tds.WriteEnvChange(w, 7, Tds.Collation, []);
        var ack = new TdsWriter();
        // The LOGINACK always reports the same fixed TDS version and server version, whatever the
        // client's login asked for.
        ack.U8(1); ack.Bytes([0x74, 0x00, 0x00, 0x04]); ack.BVarChar("Microsoft SQL Server"); ack.Bytes([12, 0, 0x07, 0xD0]);
        w.U8(0xAD); w.U16(ack.Length); w.Bytes(ack.ToArray());
        Tds.WriteEnvChange(w, 4, Encoding.Unicode.GetBytes(tds.PacketSize.ToString()), Encoding.Unicode.GetBytes(tds.PacketSize.ToString()));
        Tds.WriteDone(w, 0xFD, 0, 0);
    }

    public void Open(string database)
    {
        pg = new NpgsqlConnection(Program.PostgreSql + ";Database=" + database.ToLowerInvariant());
        pg.Open();
        catalog = ColumnCatalog.For(pg);
    }

    public string Apply(string sql)
    {
        lastError = null;
        Batch(sql, new TdsWriter(), 0xFD);
        return lastError;
    }

    void Rpc(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        int nameLength = r.U16();
        // Only procedure id 10 (sp_executesql) is known by number. Every other numbered special
        // procedure becomes "?" and fails, where SQL Server would run it.
        string procedure = nameLength == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.Bytes(nameLength * 2));
        r.U16();
        var parameters = new List<(string Name, object Value)>();
        while (!r.AtEnd && r.Position < data.Length)
        {
            string name = r.BVarChar();
            r.U8();
            var type = Tds.ReadTypeInfo(r, false);
            parameters.Add((name, Tds.ReadValue(r, type, false)));
        }
        context.Parameters.Clear();
        if (procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            foreach (var (name, value) in parameters.Skip(2)) context.Parameters[name] = Translator.Literal(value);
            Batch((string)parameters[0].Value, w, 0xFF);
        }
        else
        {
            string arguments = string.Join(", ", parameters.Select(p => (p.Name == "" ? "" : p.Name + " = ") + Translator.Literal(p.Value)));
            Batch("EXEC " + procedure + " " + arguments, w, 0xFF);
        }
        context.Parameters.Clear();
        w.U8(0x79); w.I32(0);
        Tds.WriteDone(w, 0xFE, 0, 0);
    }

    void TransactionRequest(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        int request = r.U16();
        try
        {
            // Only the transaction name is read, and only for a savepoint. The isolation level in
            // a begin request is ignored. A rollback request always ends the whole transaction,
            // even one naming a savepoint. Request types other than these four only get a DONE.
            if (request == 5) Begin(w);
            else if (request == 7) End(w, "COMMIT", 9);
            else if (request == 8) End(w, "ROLLBACK", 10);
            else if (request == 9) Run("SAVEPOINT " + Name(r.BVarChar()));
            Tds.WriteDone(w, 0xFD, 0, 0);
        }
        catch (Exception e) { Error(w, e); Tds.WriteDone(w, 0xFD, 0x02, 0); }
    }

    static string Name(string name) => "\"" + name.Replace("\"", "") + "\"";

    void Begin(TdsWriter w)
    {
        Run("BEGIN");
        transaction = Interlocked.Increment(ref lastTransaction);
        context.InTransaction = true;
        Tds.WriteEnvChange(w, 8, BitConverter.GetBytes(transaction), []);
    }

    void End(TdsWriter w, string command, byte envChange)
    {
        // The error reaches the client as number 50000 through Error, not as SQL Server's own
        // error number for this case.
        if (transaction == 0) throw new InvalidOperationException($"The {command} TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        Run(command);
        Tds.WriteEnvChange(w, envChange, [], BitConverter.GetBytes(transaction));
        transaction = 0;
        context.InTransaction = false;
    }

    void Run(string sql)
    {
        using var command = new NpgsqlCommand(sql, pg);
        command.ExecuteNonQuery();
    }

    // Runs the statements of a batch; doneToken is DONE for a batch and DONEINPROC inside an RPC. Stops at the first error.
    void Batch(string sql, TdsWriter w, byte doneToken)
    {
        // PostgreSQL takes no NUL character in a text (an empty Char parameter sends one)
        sql = sql.Replace("\0", "");
        // GO ends a batch: each part runs on its own, and the first error stops the rest
        var parts = System.Text.RegularExpressions.Regex.Split(sql, @"^[ \t]*GO[ \t]*\r?$", System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        if (parts.Length > 1)
        {
            foreach (var part in parts)
            {
                string before = lastError;
                lastError = null;
                Batch(part, w, doneToken);
                if (lastError != null) return;
                lastError = before;
            }
            return;
        }
        var statements = Translator.Split(sql);
        if (statements.Count > 0 && !Routine.Defines(statements[0], out _) && statements.Any(Control))
        {
            // DECLARE, IF, WHILE or a BEGIN block: the batch runs as a procedure body does, with its own variables
            var saved = new Dictionary<string, string>(context.Parameters, StringComparer.OrdinalIgnoreCase);
            byte inner = innerDone;
            innerDone = doneToken;
            try { Run(BodyParser.Parse(Translator.Tokenize(sql)), new(StringComparer.OrdinalIgnoreCase), w); }
            catch (ReturnSignal) { }
            catch (Exception e)
            {
                Error(w, e);
                Tds.WriteDone(w, doneToken, 0x02 | 0x01, 0);
            }
            finally
            {
                innerDone = inner;
                context.Parameters.Clear();
                foreach (var (k, v) in saved) context.Parameters[k] = v;
            }
            return;
        }
        foreach (var statement in statements)
        {
            try { Statement(statement, w, doneToken); }
            catch (Exception e)
            {
                if (tds == null) Console.Error.WriteLine("in: " + Translator.Text(statement));
                Error(w, e);
                Tds.WriteDone(w, doneToken, 0x02 | 0x01, 0);
                return;
            }
        }
    }

    static bool Control(List<Tok> t)
    {
        var words = t.Where(x => x.Kind != K.Space).Take(2).ToList();
        return words[0].IsAny("declare", "if", "while") || words[0].Is("begin") && !(words.Count > 1 && words[1].IsAny("tran", "transaction", "distributed"));
    }

    void Error(TdsWriter w, Exception e)
    {
        var (number, message) = e switch
        {
            SqlServerError s => (s.Number, s.Message),
            PostgresException p when p.SqlState == "42P01" => (208, "Invalid object name " + Regex(p.MessageText) + "."),
            PostgresException p when p.SqlState == "42703" => (207, "Invalid column name " + Regex(p.MessageText) + "."),
            PostgresException p when p.SqlState == "23505" => (2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. " + p.MessageText + ". " + p.Detail),
            PostgresException p => (50000, p.MessageText),
            _ => (50000, e.Message),
        };
        Tds.WriteError(w, number, lastError = message);
    }

    static string Regex(string text) => System.Text.RegularExpressions.Regex.Match(text, "\"([^\"]*)\"") is { Success: true } m ? "'" + m.Groups[1].Value + "'" : text;

    void Statement(List<Tok> t, TdsWriter w, byte doneToken)
    {
        var words = t.Where(x => x.Kind != K.Space).Take(3).Select(x => x.Text.ToLowerInvariant()).ToArray();
        string first = words[0], second = words.Length > 1 ? words[1] : "", third = words.Length > 2 ? words[2] : "";
        int more = 0x01;
        if (first == "set")
        {
            // Only ROWCOUNT, NOCOUNT and FMTONLY take effect. Every other SET option is accepted
            // and ignored.
            if (second == "rowcount") rowCountLimit = int.Parse(Translator.Translate(t.SkipWhile(x => !x.Is("rowcount")).Skip(1).ToList(), context));
            if (second == "nocount") noCount = third == "on";
            if (second == "fmtonly") formatOnly = third == "on";
            Tds.WriteDone(w, doneToken, more, 0);
            return;
        }
        // USE does not change the database: the session stays on the PostgreSQL database it opened
        // at login. PRINT sends no informational message.
        if (first is "use" or "print") { Tds.WriteDone(w, doneToken, more, 0); return; }
        // Nested BEGIN TRAN is not counted. Begin overwrites the transaction id, and one COMMIT or
        // ROLLBACK ends everything. SQL Server instead raises @@TRANCOUNT and needs a matching
        // COMMIT for each BEGIN.
        if (first == "begin" && second.StartsWith("tran")) { Begin(w); Tds.WriteDone(w, doneToken, more, 0); return; }
        if (first is "commit" or "rollback" && (second == "" || second.StartsWith("tran") || second == "work"))
        {
            End(w, first.ToUpperInvariant(), (byte)(first == "commit" ? 9 : 10));
            Tds.WriteDone(w, doneToken, more, 0);
            return;
        }
        if (first == "insert" && second == "bulk") { InsertBulk(t); Tds.WriteDone(w, doneToken, more, 0); return; }
        if (Routine.Defines(t, out _)) { CreateRoutine(t, w, doneToken); return; }
        if (first == "drop" && second is "proc" or "procedure" or "function") { DropRoutine(t, w, doneToken); return; }
        if (first == "insert" && t.Any(x => x.IsAny("exec", "execute"))) { InsertExec(t, w, doneToken); return; }
        if (first is "exec" or "execute") { Exec(t, w, doneToken); return; }
        // With FMTONLY on, statements other than SELECT are skipped entirely, and a SELECT gets
        // its metadata with no rows.
        if (formatOnly && first != "select") { Tds.WriteDone(w, doneToken, more, 0); return; }
        if (first is "insert" or "update") Translator.EmptyNumbers(t, NumberColumns);
        string sql = Translator.Translate(t, context);
        Execute(sql, t, w, doneToken, first is "insert" or "update" or "delete" or "select" or "merge");
        if (first is "create" or "alter" or "drop") Ddl(t);
    }

    void Execute(string sql, List<Tok> original, TdsWriter w, byte doneToken, bool counts)
    {
        if (transaction != 0) Run("SAVEPOINT sqlstandin");
        long count = 0;
        try
        {
            using var command = new NpgsqlCommand(sql, pg);
            using var reader = command.ExecuteReader(formatOnly ? CommandBehavior.SchemaOnly : CommandBehavior.Default);
            do
            {
                if (reader.FieldCount > 0) count = Result(reader, original, w);
            } while (reader.NextResult());
            if (reader.FieldCount == 0 || !counts) count = Math.Max(reader.RecordsAffected, 0);
        }
        catch
        {
            Console.Error.WriteLine("failed: " + sql);
            if (transaction != 0) Run("ROLLBACK TO SAVEPOINT sqlstandin");
            throw;
        }
        if (transaction != 0) Run("RELEASE SAVEPOINT sqlstandin");
        context.LastRowCount = count;
        Tds.WriteDone(w, doneToken, 0x01 | (counts && !noCount ? 0x10 : 0), count);
    }

    // Writes one result set; returns the number of rows sent.
    long Result(NpgsqlDataReader reader, List<Tok> original, TdsWriter w)
    {
        var schema = reader.GetColumnSchema();
        var aliases = SelectListNames(original, schema.Count);
        var columns = new List<Column>();
        string text = Translator.Text(original);
        bool reloaded = false;
        for (int i = 0; i < schema.Count; i++)
        {
            var s = schema[i];
            var c = new Column();
            (string Name, string Type, bool Identity) info = default;
            bool known = s.TableOID is uint oid && oid != 0 && catalog.TryGet(oid, s.ColumnAttributeNumber ?? 0, out info);
            if (!known && s.TableOID is uint missing && missing != 0 && !reloaded)
            {
                // a table made since (SELECT INTO): the reader holds this connection, so read the catalog on another
                using (var other = new NpgsqlConnection(Program.PostgreSql + ";Database=" + pg.Database)) { other.Open(); catalog.Load(other); }
                reloaded = true;
                known = catalog.TryGet(missing, s.ColumnAttributeNumber ?? 0, out info);
            }
            c.Name = aliases?[i] ?? (known ? info.Name : "");
            if (aliases == null) c.Name = Spelling(text, s.ColumnName, known ? info.Name : null);
            c.Identity = known && info.Identity;
            SetType(c, reader.GetFieldType(i), reader.GetDataTypeName(i), known ? info.Type : "", s.NumericScale);
            columns.Add(c);
        }
        var rows = new List<object[]>();
        // The ROWCOUNT limit only caps the rows sent for each result set. SQL Server also limits
        // the rows that INSERT, UPDATE and DELETE affect, but those statements here are
        // unaffected.
        while ((rowCountLimit == 0 || rows.Count < rowCountLimit) && reader.Read())
        {
            var row = new object[columns.Count];
            for (int i = 0; i < row.Length; i++)
                row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i) switch
                {
                    DateOnly d => d.ToDateTime(TimeOnly.MinValue),
                    TimeOnly t => t.ToTimeSpan(),
                    var v => v,
                };
            rows.Add(row);
        }
        WriteResult(w, columns, rows);
        return rows.Count;
    }

    public static void WriteResult(TdsWriter w, List<Column> columns, List<object[]> rows)
    {
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            if (c.Type == Tds.DecimalN && c.Scale == 255)
                c.Scale = (byte)Math.Min(12, rows.Select(r => r[i] is decimal d ? (decimal.GetBits(d)[3] >> 16) & 0xFF : 0).DefaultIfEmpty(0).Max());
            if (c.Type == Tds.NVarChar && rows.Any(r => r[i] is string s && s.Length > 4000)) c.Length = Tds.Max;
            if (c.Type == Tds.VarBinary && rows.Any(r => r[i] is byte[] b && b.Length > 8000)) c.Length = Tds.Max;
            if (c.Type == Tds.NVarChar && c.Length != Tds.Max && rows.Any(r => r[i] is string s && s.Length * 2 > c.Length)) c.Length = 8000;
        }
        Tds.WriteColumnMetadata(w, columns);
        foreach (var row in rows)
        {
            w.U8(0xD1);
            for (int i = 0; i < columns.Count; i++) Tds.WriteValue(w, columns[i], row[i] is string || row[i] is null || columns[i].Type != Tds.NVarChar ? row[i] : row[i].ToString());
        }
    }

    static void SetType(Column c, Type type, string typeName, string declared, int? scale)
    {
        var match = System.Text.RegularExpressions.Regex.Match(declared, @"^(\w+)(?:\((\w+)(?:,\s*(\d+))?\))?");
        string baseType = match.Groups[1].Value;
        string length = match.Groups[2].Value;
        (c.Type, c.Length) = type switch
        {
            _ when type == typeof(int) => (Tds.IntN, 4),
            _ when type == typeof(short) => (Tds.IntN, baseType == "tinyint" ? 1 : 2),
            _ when type == typeof(long) => (Tds.IntN, 8),
            _ when type == typeof(bool) => (Tds.BitN, 1),
            _ when type == typeof(decimal) => baseType is "money" or "smallmoney" ? (Tds.MoneyN, 8) : (Tds.DecimalN, 17),
            _ when type == typeof(double) => (Tds.FloatN, 8),
            _ when type == typeof(float) => (Tds.FloatN, 4),
            _ when type == typeof(DateTime) => (Tds.DateTimeN, 8),
            _ when type == typeof(DateOnly) => (Tds.Date, 3),
            _ when type == typeof(TimeOnly) => (Tds.Time, 5),
            _ when type == typeof(Guid) => (Tds.Guid, 16),
            _ when type == typeof(byte[]) => (Tds.VarBinary, baseType == "varbinary" && int.TryParse(length, out int n) ? n : baseType == "binary" ? 8000 : Tds.Max),
            _ => (Tds.NVarChar, int.TryParse(length, out int n) && n <= 4000 ? n * 2 : baseType is "" or "char" or "nchar" or "varchar" or "nvarchar" ? 8000 : Tds.Max),
        };
        if (c.Type == Tds.DecimalN)
        {
            c.Precision = (byte)(int.TryParse(length, out int p) ? p : 38);
            c.Scale = (byte)(scale is int s && s >= 0 && match.Success ? s : scale is int s2 && s2 > 0 && s2 < 100 ? s2 : 255);
        }
    }

    // The names of a plain select list (no *), as SQL Server names them: the alias, the column, or "" for an expression.
    static string[] SelectListNames(List<Tok> t, int count)
    {
        int select = t.FindIndex(x => x.Is("select"));
        if (select < 0) return null;
        var names = new List<string>();
        int depth = 0, itemStart = select + 1;
        for (int i = select + 1; i <= t.Count; i++)
        {
            bool end = i == t.Count || depth == 0 && (t[i].IsAny("from", "into", "where", "union", "group", "order") || t[i].IsSym(","));
            if (i < t.Count && t[i].IsSym("(")) depth++;
            if (i < t.Count && t[i].IsSym(")")) depth--;
            if (!end) continue;
            var item = t.Skip(itemStart).Take(i - itemStart).Where(x => x.Kind != K.Space).ToList();
            while (item.Count > 0 && item[0].IsAny("distinct", "all", "top")) item.RemoveRange(0, item[0].Is("top") ? (item.Count > 1 && item[1].IsSym("(") ? item.FindIndex(x => x.IsSym(")")) + 1 : 2) : 1);
            if (item.Count == 0 || item[^1].IsSym("*")) return null;
            var last = item[^1];
            bool column = (item.Count == 1 || item.Count == 3 && item[1].IsSym(".")) && !last.Text.StartsWith("@");
            bool alias = item.Count >= 2 && last.Kind is K.Word or K.Quoted && !item[^2].IsSym(".") && !last.IsAny("end", "null");
            // a 'Name' alias, with AS or without
            bool named = item.Count >= 2 && last.Kind == K.Str && (item[^2].IsAny("as", "end") || item[^2].Kind is K.Word or K.Quoted or K.Num or K.Str || item[^2].IsSym(")"))
                && !item[^2].IsAny("like", "when", "then", "else", "select", "in", "and", "or");
            names.Add(named ? last.Text.TrimStart('N', 'n').Trim('\'').Replace("''", "'")
                : column || alias ? (last.Kind == K.Quoted ? last.Text.Trim('"') : last.Kind == K.Word ? last.Text : "") : "");
            if (i == t.Count || !t[i].IsSym(",")) break;
            itemStart = i + 1;
        }
        return names.Count == count ? names.ToArray() : null;
    }

    // A column name as the statement spells it, else as the table declares it.
    static string Spelling(string text, string name, string declared)
    {
        if (name == "?column?") return declared ?? "";
        var m = System.Text.RegularExpressions.Regex.Match(text, @"(?<![\w@])" + System.Text.RegularExpressions.Regex.Escape(name) + @"(?!\w|\s*\()", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        return m.Success ? m.Value : declared ?? "";
    }

    void Exec(List<Tok> t, TdsWriter w, byte doneToken)
    {
        var rest = t.SkipWhile(x => x.Kind == K.Space).Skip(1).SkipWhile(x => x.Kind == K.Space).ToList();
        if (rest.Count > 0 && rest[0].IsSym("(")) { Dynamic(rest, w, doneToken); return; }
        int nameEnd = rest.FindIndex(x => !(x.Kind is K.Word or K.Quoted || x.IsSym(".")));
        if (nameEnd < 0) nameEnd = rest.Count;
        string written = string.Concat(rest.Take(nameEnd).Select(x => x.Text)).TrimStart('.');
        string name = written.Split('.')[^1].Trim('"');
        var arguments = rest.Skip(nameEnd).ToList();
        if (name.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase))
        {
            string table = arguments.First(x => x.Kind == K.Str).Text.Trim('\'').Split('.')[^1].Trim('[', ']', '"');
            TableCollations(table, w, doneToken);
            return;
        }
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) { ExecuteSql(arguments, w, doneToken); return; }
        if (RunProcedure(name, arguments, w, doneToken)) return;
        using (var exists = new NpgsqlCommand("SELECT count(*) FROM pg_proc WHERE proname = lower(@name)", pg))
        {
            exists.Parameters.AddWithValue("name", name);
            if ((long)exists.ExecuteScalar() == 0) throw new SqlServerError(2812, $"Could not find stored procedure '{written}'.");
        }
        for (int i = 0; i < arguments.Count; i++)
            if (arguments[i].Kind == K.Word && arguments[i].Text.StartsWith('@') && !arguments[i].Text.StartsWith("@@")
                && i + 2 < arguments.Count && arguments.Skip(i + 1).First(x => x.Kind != K.Space).IsSym("="))
            {
                int equals = arguments.FindIndex(i + 1, x => x.IsSym("="));
                arguments[equals] = new Tok(K.Sym, "=>");
                arguments[i] = new Tok(K.Word, arguments[i].Text[1..]);
            }
        var call = Translator.Tokenize("SELECT * FROM " + name + "(");
        call.AddRange(arguments);
        call.Add(new Tok(K.Sym, ")"));
        Execute(Translator.Translate(call, context), call, w, doneToken, true);
    }

    void TableCollations(string table, TdsWriter w, byte doneToken)
    {
        var rows = new List<object[]>();
        using (var command = new NpgsqlCommand(@"SELECT a.attnum::int, a.attname::text FROM pg_attribute a
            WHERE a.attrelid = to_regclass(lower(@table)) AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum", pg))
        {
            command.Parameters.AddWithValue("table", table);
            using var reader = command.ExecuteReader();
            while (reader.Read()) rows.Add([reader.GetInt32(0), reader.GetString(1), null, null]);
        }
        var columns = new List<Column>
        {
            new() { Name = "colid", Type = Tds.IntN, Length = 4 }, new() { Name = "name", Type = Tds.NVarChar, Length = 256 },
            new() { Name = "tds_collation", Type = Tds.VarBinary, Length = 5 }, new() { Name = "collation", Type = Tds.NVarChar, Length = 256 },
        };
        WriteResult(w, columns, rows);
        Tds.WriteDone(w, doneToken, 0x11, rows.Count);
    }

    HashSet<string> NumberColumns(string table)
    {
        var columns = new HashSet<string>();
        using var command = new NpgsqlCommand("SELECT col FROM sqlserver_columns WHERE tbl = @t AND type IN ('int', 'bigint', 'smallint', 'tinyint', 'bit', 'float', 'real', 'money', 'smallmoney')", pg);
        command.Parameters.AddWithValue("t", table);
        using (var reader = command.ExecuteReader()) while (reader.Read()) columns.Add(reader.GetString(0));
        return columns;
    }

    // After CREATE/ALTER/DROP TABLE: keep the SQL Server names and types of the columns.
    void Ddl(List<Tok> t)
    {
        var words = t.Where(x => x.Kind != K.Space).ToList();
        if (words.Count < 3 || !words[1].Is("table")) return;
        var nameTokens = words.Skip(2).TakeWhile(x => x.Kind is K.Word or K.Quoted || x.IsSym(".")).ToList();
        string table = nameTokens.Last(x => !x.IsSym(".")).Text.Trim('"').ToLowerInvariant();
        var sql = new StringBuilder();
        if (words[0].Is("drop") || words[0].Is("create")) sql.Append("DELETE FROM sqlserver_columns WHERE tbl = @t;");
        var definitions = words[0].Is("drop") ? [] : Translator.ColumnDefinitions(t);
        using var command = new NpgsqlCommand { Connection = pg };
        command.Parameters.AddWithValue("t", table);
        for (int i = 0; i < definitions.Count; i++)
        {
            var (name, from, to) = definitions[i];
            sql.Append($"INSERT INTO sqlserver_columns VALUES (@t, lower(@n{i}), @n{i}, lower(@y{i})) ON CONFLICT (tbl, col) DO UPDATE SET name = excluded.name, type = excluded.type;");
            command.Parameters.AddWithValue("n" + i, name);
            command.Parameters.AddWithValue("y" + i, System.Text.RegularExpressions.Regex.Replace(Translator.Text(t, from, to), @"\s+", ""));
        }
        command.CommandText = sql.ToString();
        if (sql.Length > 0) command.ExecuteNonQuery();
        catalog.Load(pg);
    }

    // INSERT BULK T ([a] Int, ...): the table the next bulk load packet fills.
    void InsertBulk(List<Tok> t)
    {
        var words = t.Where(x => x.Kind != K.Space).ToList();
        int open = words.FindIndex(x => x.IsSym("("));
        bulkTable = string.Concat(words.Skip(2).Take(open - 2).Select(x => x.Text));
        bulkTable = Translator.Translate(Translator.Tokenize(bulkTable), context);
    }

    void BulkLoad(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data);
        var columns = new List<Column>();
        long count = 0;
        try
        {
            if (transaction != 0) Run("SAVEPOINT sqlstandin");
            NpgsqlCommand insert = null;
            while (!r.AtEnd)
            {
                byte token = r.U8();
                if (token == 0x81)
                {
                    int n = r.U16();
                    for (int i = 0; i < n; i++)
                    {
                        r.I32(); r.U16();
                        var c = Tds.ReadTypeInfo(r, true);
                        c.Name = r.BVarChar();
                        columns.Add(c);
                    }
                    string names = string.Join(", ", columns.Select(c => Translator.Translate(Translator.Tokenize("[" + c.Name + "]"), context)));
                    insert = new NpgsqlCommand($"INSERT INTO {bulkTable} ({names}) VALUES ({string.Join(", ", columns.Select((c, i) => "$" + (i + 1)))})", pg);
                }
                else if (token == 0xD1)
                {
                    insert.Parameters.Clear();
                    foreach (var c in columns)
                    {
                        var value = Tds.ReadValue(r, c, true);
                        // Each bulk row becomes its own INSERT statement. A byte value is widened
                        // to a short before it is sent.
                        insert.Parameters.Add(new NpgsqlParameter { Value = value is byte b ? (short)b : value ?? DBNull.Value });
                    }
                    count += insert.ExecuteNonQuery();
                }
                else break;
            }
            if (transaction != 0) Run("RELEASE SAVEPOINT sqlstandin");
            Tds.WriteDone(w, 0xFD, 0x10, count);
        }
        catch (Exception e)
        {
            if (transaction != 0) Run("ROLLBACK TO SAVEPOINT sqlstandin");
            Error(w, e);
            Tds.WriteDone(w, 0xFD, 0x02, 0);
        }
    }
}

sealed class SqlServerError(int number, string message) : Exception(message)
{
    public int Number { get; } = number;
}
