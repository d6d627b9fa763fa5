// Stand-in for SQL Server: runs T-SQL on PostgreSQL, one PostgreSQL database per SQL Server
// database, with schemas dbo and sys. It rewrites only the T-SQL that the project's own SQL and
// sql.txt use (bracketed names, N'' literals, TOP n, the NVARCHAR/DATETIME types, IDENTITY,
// EXEC, DECLARE/SET/SELECT @variable, @@ROWCOUNT, sp_executesql) and keeps CREATE PROCEDURE
// bodies in sys.tds_procedures, running them statement by statement when called.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

public class TSql : IDisposable
{
    private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    private const string Name = @"(?:\[[^\]]+\]|[\w#]+)(?:\.(?:\[[^\]]+\]|\w+))?";
    private readonly string server;
    private NpgsqlConnection pg;
    private long rowCount;

    public string Database { get; private set; }

    public TSql(string server, string database)
    {
        this.server = server;
        Open(database);
    }

    public void Dispose() => pg?.Dispose();

    private static string Connection(string server, string database) =>
        $"{server};Database={database.ToLowerInvariant()};Search Path=dbo,public";

    private void Open(string database)
    {
        var connection = new NpgsqlConnection(Connection(server, database));
        connection.Open();
        pg?.Dispose();
        pg = connection;
        Database = database;
    }

    public void Use(string database, TdsWriter w)
    {
        string old = Database;
        Open(database);
        w.Database(database, old);
    }

    /// <summary>Creates a database (master only when missing) with the objects every database of the stand-in holds.</summary>
    public static void Setup(string server, string database)
    {
        string pgName = database.ToLowerInvariant();
        using (var admin = new NpgsqlConnection(Connection(server, "postgres")))
        {
            admin.Open();
            using var exists = new NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", admin);
            exists.Parameters.AddWithValue("name", pgName);
            if (pgName != "master" || (long)exists.ExecuteScalar() == 0)
                new NpgsqlCommand($"CREATE DATABASE \"{pgName.Replace("\"", "\"\"")}\"", admin).ExecuteNonQuery();
            // sys.databases answers the name as it was created, kept as the database's comment.
            using var comment = new NpgsqlCommand("SELECT format('COMMENT ON DATABASE %I IS %L', @pgName, @name)", admin);
            comment.Parameters.AddWithValue("pgName", pgName);
            comment.Parameters.AddWithValue("name", database);
            new NpgsqlCommand((string)comment.ExecuteScalar(), admin).ExecuteNonQuery();
        }
        using var connection = new NpgsqlConnection(Connection(server, database));
        connection.Open();
        new NpgsqlCommand(@"
            CREATE SCHEMA IF NOT EXISTS dbo;
            CREATE SCHEMA IF NOT EXISTS sys;
            CREATE OR REPLACE VIEW sys.databases AS
                SELECT coalesce(shobj_description(oid, 'pg_database'), datname)::text AS name FROM pg_database WHERE NOT datistemplate AND datname <> 'postgres';
            CREATE TABLE IF NOT EXISTS sys.tds_procedures (name text PRIMARY KEY, params text NOT NULL, body text NOT NULL);
            CREATE OR REPLACE FUNCTION public.quotename(text) RETURNS text LANGUAGE sql IMMUTABLE
                AS $$ SELECT '[' || replace($1, ']', ']]') || ']' $$;
            DO $$ BEGIN
                CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
            EXCEPTION WHEN duplicate_function THEN NULL; END $$;", connection).ExecuteNonQuery();
    }

    public void RunBatch(string text, Dictionary<string, object> vars, TdsWriter w, byte token)
    {
        try
        {
            string batch = Split(text, '\0')[0].Trim();
            if (Regex.IsMatch(batch, @"^CREATE\s+(OR\s+ALTER\s+)?PROC", Options))
                CreateProcedure(batch);
            else
                RunStatements(batch, vars, w, token);
            w.DoneToken(token, 0, -1);
        }
        catch (Exception e)
        {
            // Every error is sent as number 50000, severity 16, in this stub, unlike SQL Server,
            // which sends each error's own number and severity.
            w.Error(50000, 16, e is PostgresException pe ? pe.MessageText : e.Message);
            w.DoneToken(token, 2, -1);
        }
    }

    public void RunRpc(string name, List<(string name, bool output, object value)> parameters, TdsWriter w)
    {
        try
        {
            if (name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var p in parameters.Skip(2)) vars[p.name.TrimStart('@')] = p.value;
                RunStatements(Convert.ToString(parameters[0].value), vars, w, TdsWriter.DoneInProc);
                w.ReturnStatus(0);
            }
            else
            {
                var args = parameters.Select(p => (p.name, p.value)).ToList();
                Dictionary<string, object> vars = CallProcedure(name, args, w);
                // The return status is always 0 in this stub, because RETURN in a procedure body
                // is not handled; SQL Server sends the value the procedure returns.
                w.ReturnStatus(0);
                for (int i = 0; i < parameters.Count; i++)
                    if (parameters[i].output)
                        w.ReturnValue(i, parameters[i].name, vars.GetValueOrDefault(parameters[i].name.TrimStart('@'), DBNull.Value));
            }
            w.DoneToken(TdsWriter.DoneProc, 0, -1);
        }
        catch (Exception e)
        {
            w.Error(50000, 16, e is PostgresException pe ? pe.MessageText : e.Message);
            w.DoneToken(TdsWriter.DoneProc, 2, -1);
        }
    }

    private static string ProcedureName(string name)
    {
        string plain = Regex.Replace(name, @"[\[\]]", "").ToLowerInvariant();
        return plain.Contains('.') ? plain : "dbo." + plain;
    }

    private void CreateProcedure(string batch)
    {
        Match m = Regex.Match(batch, $@"^CREATE\s+(?:OR\s+ALTER\s+)?PROC(?:EDURE)?\s+({Name})(.*?)\s+AS\s+(.*)$", Options);
        if (!m.Success) throw new InvalidOperationException("Incorrect syntax near 'PROCEDURE'.");
        string body = m.Groups[3].Value.Trim();
        Match block = Regex.Match(body, @"^BEGIN\b(.*)\bEND\s*;?$", Options);
        // An existing procedure is silently replaced even without OR ALTER, and the body is stored
        // unchecked, so syntax errors appear only when it is called; SQL Server refuses a CREATE
        // PROCEDURE whose name is taken and checks the body when it is created.
        using var command = new NpgsqlCommand(
            "INSERT INTO sys.tds_procedures (name, params, body) VALUES (@name, @params, @body) " +
            "ON CONFLICT (name) DO UPDATE SET params = EXCLUDED.params, body = EXCLUDED.body", pg);
        command.Parameters.AddWithValue("name", ProcedureName(m.Groups[1].Value));
        string parameters = m.Groups[2].Value.Trim();
        command.Parameters.AddWithValue("params", parameters.StartsWith('(') && parameters.EndsWith(')') ? parameters[1..^1] : parameters);
        command.Parameters.AddWithValue("body", block.Success ? block.Groups[1].Value : body);
        command.ExecuteNonQuery();
    }

    /// <summary>Runs a stored procedure with its parameters bound by name or position; returns them as they end.</summary>
    private Dictionary<string, object> CallProcedure(string name, List<(string name, object value)> args, TdsWriter w)
    {
        string declared, body;
        using (var command = new NpgsqlCommand("SELECT params, body FROM sys.tds_procedures WHERE name = @name", pg))
        {
            command.Parameters.AddWithValue("name", ProcedureName(name));
            using var reader = command.ExecuteReader();
            if (!reader.Read()) throw new InvalidOperationException($"Could not find stored procedure '{name}'.");
            declared = reader.GetString(0);
            body = reader.GetString(1);
        }
        var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        List<string> parameters = Split(declared, ',', true).Where(p => p.Trim().Length > 0).ToList();
        for (int i = 0; i < parameters.Count; i++)
        {
            Match p = Regex.Match(parameters[i].Trim(), @"^@(\w+)\s+(\w+)(?:\s*\([^)]*\))?(?:\s*=\s*(.+?))?(?:\s+OUT(?:PUT)?)?$", Options);
            int index = args.FindIndex(a => string.Equals(a.name?.TrimStart('@'), p.Groups[1].Value, StringComparison.OrdinalIgnoreCase));
            if (index < 0 && i < args.Count && string.IsNullOrEmpty(args[i].name)) index = i;
            // A parameter that is neither passed nor given a default becomes NULL in this stub,
            // unlike SQL Server, which refuses the call because the parameter was not supplied.
            object value = index >= 0 ? args[index].value : p.Groups[3].Success ? Scalar(p.Groups[3].Value, vars) : DBNull.Value;
            vars[p.Groups[1].Value] = Coerce(value, p.Groups[2].Value.ToUpperInvariant());
        }
        RunStatements(body, vars, w, TdsWriter.DoneInProc);
        return vars;
    }

    /// <summary>The conversion SQL Server makes when a value meets a parameter's declared type.</summary>
    private static object Coerce(object value, string type)
    {
        if (value is DBNull || value == null) return DBNull.Value;
        // Convert rounds to the nearest even number, so 3.7 becomes 4 and 2.5 becomes 2; SQL
        // Server truncates when a decimal or float becomes an int, giving 3 and 2.
        if (type.EndsWith("INT")) return type == "BIGINT" ? Convert.ToInt64(value, CultureInfo.InvariantCulture) : Convert.ToInt32(value, CultureInfo.InvariantCulture);
        if (type.Contains("DATE")) return Convert.ToDateTime(value, CultureInfo.GetCultureInfo("en-US"));
        if (type.Contains("CHAR")) return Convert.ToString(value, CultureInfo.InvariantCulture);
        return value;
    }

    private void RunStatements(string text, Dictionary<string, object> vars, TdsWriter w, byte token)
    {
        foreach (string statement in Split(text, ';'))
        {
            // @@ROWCOUNT holds the count from the last statement that went through Query; DECLARE,
            // SET @v, USE and EXEC leave it unchanged in this stub, whereas in SQL Server a simple
            // assignment sets it to 1 and USE sets it to 0.
            string s = Regex.Replace(statement.Trim(), "@@ROWCOUNT", rowCount.ToString(CultureInfo.InvariantCulture), RegexOptions.IgnoreCase);
            if (s.Length == 0) continue;
            Match m;
            // A SET of a session option, such as SET NOCOUNT ON, is skipped further down this
            // chain in this stub, unlike SQL Server, which applies it.
            if ((m = Regex.Match(s, $@"^USE\s+({Name})$", Options)).Success)
                Use(Regex.Replace(m.Groups[1].Value, @"[\[\]]", ""), w);
            else if ((m = Regex.Match(s, $@"^CREATE\s+DATABASE\s+({Name})$", Options)).Success)
                Setup(server, Regex.Replace(m.Groups[1].Value, @"[\[\]]", ""));
            else if ((m = Regex.Match(s, @"^DECLARE\s+@(\w+)\s+[\w\s(),]+?(?:=\s*(.+))?$", Options)).Success)
                vars[m.Groups[1].Value] = m.Groups[2].Success ? Scalar(m.Groups[2].Value, vars) : DBNull.Value;
            else if ((m = Regex.Match(s, @"^(?:SET|SELECT)\s+@(\w+)\s*=\s*(.+)$", Options)).Success)
                vars[m.Groups[1].Value] = Scalar(m.Groups[2].Value, vars);
            else if (Regex.IsMatch(s, @"^SET\s+\w+", Options))
                continue;
            else if ((m = Regex.Match(s, @"^EXEC(?:UTE)?\s+(?:(?:sys|dbo)\.)?sp_executesql\s+(.+)$", Options)).Success)
            {
                // Only the statement text is used, and it runs with no variables, so in EXEC
                // sp_executesql @sql, N'@p int', @p = 1 the @p binding is ignored in this stub;
                // SQL Server binds the parameters that follow the text.
                object dynamicSql = Argument(Split(m.Groups[1].Value, ',', true)[0], vars);
                if (dynamicSql is not DBNull) RunStatements(Convert.ToString(dynamicSql), new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), w, TdsWriter.DoneInProc);
            }
            else if ((m = Regex.Match(s, $@"^EXEC(?:UTE)?\s+({Name})\s*(.*)$", Options)).Success)
            {
                var args = new List<(string, object)>();
                foreach (string arg in Split(m.Groups[2].Value, ',', true).Where(a => a.Trim().Length > 0))
                {
                    Match named = Regex.Match(arg.Trim(), @"^@(\w+)\s*=\s*(.+)$", Options);
                    args.Add(named.Success ? (named.Groups[1].Value, Argument(named.Groups[2].Value, vars)) : (null, Argument(arg, vars)));
                }
                CallProcedure(m.Groups[1].Value, args, w);
                w.ReturnStatus(0);
                w.DoneToken(TdsWriter.DoneProc, 1, -1);
            }
            else
                Query(s, vars, w, token);
        }
    }

    private object Argument(string expression, Dictionary<string, object> vars)
    {
        Match variable = Regex.Match(expression.Trim(), @"^@(\w+)(\s+OUT(PUT)?)?$", Options);
        return variable.Success ? vars.GetValueOrDefault(variable.Groups[1].Value, DBNull.Value) : Scalar(expression, vars);
    }

    /// <summary>The first column of the last row of SELECT expression, as SELECT @v = ... assigns it.</summary>
    private object Scalar(string expression, Dictionary<string, object> vars)
    {
        // When the SELECT returns no rows, the result is NULL, so SELECT @v = col FROM t with an
        // empty t sets @v to NULL in this stub; SQL Server leaves @v with its previous value.
        object value = DBNull.Value;
        using var command = Command("SELECT " + expression, vars);
        using var reader = command.ExecuteReader();
        while (reader.Read()) value = reader.GetValue(0);
        return value;
    }

    private void Query(string statement, Dictionary<string, object> vars, TdsWriter w, byte token)
    {
        using var command = Command(statement, vars);
        using var reader = command.ExecuteReader();
        if (reader.FieldCount > 0)
        {
            var result = new Result { Names = new string[reader.FieldCount], Types = new Type[reader.FieldCount], Rows = new List<object[]>() };
            for (int i = 0; i < reader.FieldCount; i++)
            {
                result.Names[i] = reader.GetName(i);
                result.Types[i] = reader.GetFieldType(i);
            }
            while (reader.Read())
            {
                var row = new object[reader.FieldCount];
                reader.GetValues(row);
                result.Rows.Add(row);
            }
            w.ResultSet(result);
            rowCount = result.Rows.Count;
        }
        else
            rowCount = Math.Max(reader.RecordsAffected, 0);
        w.DoneToken(token, 1, rowCount);
    }

    private NpgsqlCommand Command(string statement, Dictionary<string, object> vars)
    {
        var (sql, names) = Translate(statement);
        var command = new NpgsqlCommand(sql, pg);
        foreach (string name in names.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            object value = vars.GetValueOrDefault(name, DBNull.Value) ?? DBNull.Value;
            var parameter = new NpgsqlParameter { ParameterName = name };
            // Text goes as PostgreSQL's unknown type, so it converts to the column it meets as in SQL Server.
            if (value is string || value is DBNull) parameter.NpgsqlDbType = NpgsqlDbType.Unknown;
            parameter.Value = value is DateTime d ? DateTime.SpecifyKind(d, DateTimeKind.Unspecified) : value;
            command.Parameters.Add(parameter);
        }
        return command;
    }

    private static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '#';

    private static int EndQuote(string s, int i, char quote)
    {
        int j = i + 1;
        while (j < s.Length && !(s[j] == quote && (j + 1 >= s.Length || s[j + 1] != quote))) j += s[j] == quote ? 2 : 1;
        return Math.Min(j + 1, s.Length);
    }

    /// <summary>Splits at sep outside literals, brackets, comments and (with parens) parentheses; drops comments.</summary>
    private static List<string> Split(string s, char sep, bool parens = false)
    {
        var parts = new List<string>();
        var current = new StringBuilder();
        int depth = 0;
        for (int i = 0; i < s.Length;)
        {
            char c = s[i];
            if (c == '\'' || c == '"' || c == '[')
            {
                int j = c == '[' ? EndQuote(s, i, ']') : EndQuote(s, i, c);
                current.Append(s, i, j - i);
                i = j;
            }
            else if (c == '-' && i + 1 < s.Length && s[i + 1] == '-')
                while (i < s.Length && s[i] != '\n') i++;
            else if (c == '/' && i + 1 < s.Length && s[i + 1] == '*')
            {
                int end = s.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? s.Length : end + 2;
                current.Append(' ');
            }
            else if (c == sep && depth == 0)
            {
                parts.Add(current.ToString());
                current.Clear();
                i++;
            }
            else
            {
                if (parens && c == '(') depth++;
                if (parens && c == ')') depth--;
                current.Append(c);
                i++;
            }
        }
        parts.Add(current.ToString());
        return parts;
    }

    /// <summary>Rewrites one T-SQL statement into PostgreSQL and lists the @variables it reads.</summary>
    public static (string sql, List<string> vars) Translate(string s)
    {
        var o = new StringBuilder();
        var vars = new List<string>();
        string limit = null;
        for (int i = 0; i < s.Length;)
        {
            char c = s[i];
            if (c == '\'')
            {
                int j = EndQuote(s, i, '\'');
                if (o.Length > 0 && char.ToUpperInvariant(o[^1]) == 'N' && (o.Length == 1 || !IsWord(o[^2]))) o.Length--;
                o.Append(s, i, j - i);
                i = j;
            }
            else if (c == '[' || c == '"')
            {
                int j = EndQuote(s, i, c == '[' ? ']' : '"');
                string name = s.Substring(i + 1, j - i - 2).Replace(c == '[' ? "]]" : "\"\"", c == '[' ? "]" : "\"");
                o.Append('"').Append(name.ToLowerInvariant().Replace("\"", "\"\"")).Append('"');
                i = j;
            }
            else if (c == '@' && i + 1 < s.Length && IsWord(s[i + 1]))
            {
                int j = i + 1;
                while (j < s.Length && IsWord(s[j])) j++;
                vars.Add(s.Substring(i + 1, j - i - 1));
                o.Append(s, i, j - i);
                i = j;
            }
            else if (char.IsLetter(c) || c == '_')
            {
                int j = i;
                while (j < s.Length && IsWord(s[j])) j++;
                string word = s.Substring(i, j - i), rest = s.Substring(j);
                Match m;
                switch (word.ToUpperInvariant())
                {
                    case "NVARCHAR":
                    case "VARCHAR":
                    case "NCHAR":
                        if ((m = Regex.Match(rest, @"^\s*\(\s*MAX\s*\)", RegexOptions.IgnoreCase)).Success) { o.Append("text"); j += m.Length; }
                        else o.Append(word.ToUpperInvariant() == "NCHAR" ? "char" : "varchar");
                        break;
                    case "DATETIME": o.Append("timestamp(3)"); break;
                    case "DATETIME2": o.Append("timestamp"); break;
                    case "SMALLDATETIME": o.Append("timestamp(0)"); break;
                    case "ISNULL": o.Append("COALESCE"); break;
                    case "IDENTITY":
                        // The seed and increment are dropped, so IDENTITY(100, 10) numbers rows 1,
                        // 2, 3 in this stub; SQL Server starts at 100 and steps by 10.
                        m = Regex.Match(rest, @"^\s*\(\s*\d+\s*,\s*\d+\s*\)");
                        o.Append("GENERATED BY DEFAULT AS IDENTITY");
                        j += m.Length;
                        break;
                    case "GETDATE":
                        m = Regex.Match(rest, @"^\s*\(\s*\)");
                        o.Append("LOCALTIMESTAMP");
                        j += m.Length;
                        break;
                    case "TOP":
                        m = Regex.Match(rest, @"^\s*\(?\s*(\d+)\s*\)?");
                        // Any TOP n in the statement becomes a single LIMIT n at the end of the
                        // whole statement in this stub, so a TOP inside a subquery limits the
                        // outer query instead; SQL Server applies TOP to the SELECT that contains
                        // it.
                        limit = m.Groups[1].Value;
                        j += m.Length;
                        break;
                    default: o.Append(word); break;
                }
                i = j;
            }
            else
            {
                o.Append(c);
                i++;
            }
        }
        string sql = o.ToString().Trim();
        return (limit == null ? sql : sql + " LIMIT " + limit, vars);
    }
}
