// Statement executor of the SQL Server stand-in: runs each parsed T-SQL statement on SQLite and answers
// with result sets, DONE row counts and errors.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed partial class Session
{
    string lastSql;
    long ret;

    void Open()
    {
        var path = Path.Combine(Program.Dir, string.Concat(Db.Split(Path.GetInvalidFileNameChars())) + ".db");
        lock (CreateLock)
        {
            bool fresh = !File.Exists(path);
            con = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, DefaultTimeout = 60 }.ToString());
            con.Open();
            Funcs.Register(con);
            Run1("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=60000;");
            if (fresh)
            {
                try
                {
                    Run1("CREATE TABLE IF NOT EXISTS __tsql_types(tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, type TEXT, PRIMARY KEY(tbl, col))");
                    Run1("CREATE TABLE IF NOT EXISTS __tsql_procs(name TEXT COLLATE NOCASE PRIMARY KEY, body TEXT)");
                    foreach (var f in Program.Dbs.TryGetValue(Db, out var own) ? new[] { own } : new[] { Program.Schema, Program.Seed })
                        if (f != null && File.Exists(f)) Script(File.ReadAllText(f), f); else if (f != null) Console.Error.WriteLine("missing " + f);
                }
                catch { con.Dispose(); SqliteConnection.ClearAllPools(); foreach (var x in new[] { "", "-wal", "-shm" }) File.Delete(path + x); throw; }
            }
            Run1($@"CREATE TEMP VIEW ""INFORMATION_SCHEMA.TABLES"" AS SELECT '{Db.Replace("'", "''")}' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME,
  CASE type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM main.sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND substr(name, 1, 7) <> '__tsql_';
CREATE TEMP VIEW ""INFORMATION_SCHEMA.COLUMNS"" AS SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION,
  CASE p.""notnull"" WHEN 1 THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, CASE WHEN instr(p.type, '_') > 0 THEN substr(p.type, 1, instr(p.type, '_') - 1) ELSE lower(p.type) END AS DATA_TYPE
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type IN ('table','view');
CREATE TEMP VIEW ""sys.tables"" AS SELECT rowid AS object_id, name COLLATE NOCASE AS name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND substr(name, 1, 7) <> '__tsql_';
CREATE TEMP VIEW ""sys.indexes"" AS SELECT t.rowid AS object_id, i.rowid AS index_id, i.name COLLATE NOCASE AS name FROM main.sqlite_master i JOIN main.sqlite_master t ON t.type = 'table' AND t.name = i.tbl_name WHERE i.type = 'index' AND i.name NOT LIKE 'sqlite%';
-- SQLite keeps no fragmentation per index: every index reports the share of free pages in the database file.
CREATE TEMP VIEW ""sys.dm_db_index_physical_stats"" AS SELECT object_id, index_id, (SELECT freelist_count FROM pragma_freelist_count) * 100.0 / (SELECT page_count FROM pragma_page_count) AS avg_fragmentation_in_percent FROM ""sys.indexes"";");
        }
    }

    // A schema or seed file: every statement in one transaction; a statement that fails is reported and skipped.
    void Script(string sql, string file)
    {
        var script = Parse(sql);
        Run1("BEGIN");
        foreach (var b in script.Batches)
            foreach (var st in b.Statements)
            {
                try { Stmt(st); }
                catch (Exception e) when (e is SqlErr or SqliteException) { Console.Error.WriteLine($"{Path.GetFileName(file)} line {st.StartLine}: {e.Message}"); }
                o.SetLength(0);
            }
        Run1("COMMIT");
    }

    static TSqlScript Parse(string sql)
    {
        var script = (TSqlScript)new TSql160Parser(true).Parse(new StringReader(sql), out var errs);
        if (errs.Count > 0) throw new SqlErr(102, $"Incorrect syntax (line {errs[0].Line}): {errs[0].Message}");
        return script;
    }

    void Exec(string sql, Func<long> call = null)
    {
        bool failed = false;
        long mark = o.Length;
        try
        {
            if (call != null) ret = call();
            else foreach (var b in Parse(sql).Batches)
                foreach (var st in b.Statements) { mark = o.Length; if (!Stmt(st)) goto end; }
        }
        catch (Exception e)
        {
            // Any error ends the whole batch here, and the statements after it never run. SQL
            // Server continues a batch after many statement-level errors, such as a key violation,
            // when XACT_ABORT is off.
            o.SetLength(mark); failed = true;
            // Only a few SQLite messages map to real SQL Server error numbers. Every other SQLite
            // error reaches the client as 50000, with the SQLite text and the last SQL sent.
            var (n, msg) = e switch
            {
                SqlErr s => (s.Number, s.Message),
                SqliteException q when q.Message.Contains("UNIQUE") => (2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. " + q.Message),
                SqliteException q when q.Message.Contains("NOT NULL") => (515, "Cannot insert the value NULL into column; column does not allow nulls. " + q.Message),
                SqliteException q when q.Message.Contains("no such table") => (208, "Invalid object name. " + q.Message),
                SqliteException q when q.Message.Contains("no such column") => (207, "Invalid column name. " + q.Message),
                SqliteException q when q.Message.Contains("already exists") => (2714, "There is already an object with that name in the database. " + q.Message),
                SqliteException q => (50000, q.Message + " [SQLite: " + lastSql + "]"),
                _ => (50000, e.Message)
            };
            if (e is not SqlErr and not SqliteException) Console.Error.WriteLine(e);
            Error(n, msg);
        }
    end:
        if (rpc) { w.Write((byte)0x79); w.Write(call != null ? (int)ret : 0); Done(0xFE, failed ? 2 : 0, 0xE0, 0); }
        else Done(0xFD, failed ? 2 : 0, 0, 0);
    }

    bool Stmt(TSqlStatement st)
    {
        var tr = new Tr(this, st);
        TargetType = null;
        switch (st)
        {
            case SelectStatement sel:
                {
                    var sql = tr.Select(sel);
                    if (sel.Into != null) { rowcount = Run1("CREATE TABLE " + Tr.Name(sel.Into) + " AS " + sql); schema.Clear(); StmtDone(0xC1, rowcount); break; }
                    var spec = Tr.First(sel.QueryExpression);
                    var rows = Rows(sql, out var names, out var decl);
                    rowcount = rows.Count;
                    var sets = spec.SelectElements.OfType<SelectSetVariable>().ToList();
                    if (sets.Count > 0)
                    {
                        if (rows.Count > 0) for (int i = 0; i < sets.Count; i++) vars[sets[i].Variable.Name.ToLowerInvariant()] = rows[^1][i];
                    }
                    else Send(tr, tr.Columns(spec.SelectElements), names, decl, rows);
                    StmtDone(0xC1, rows.Count);
                    break;
                }
            case InsertStatement or UpdateStatement or DeleteStatement:
                {
                    var spec = (st as InsertStatement)?.InsertSpecification ?? (st as UpdateStatement)?.UpdateSpecification ?? (DataModificationSpecification)((DeleteStatement)st).DeleteSpecification;
                    var tname = (spec.Target as NamedTableReference)?.SchemaObject.BaseIdentifier.Value ?? (spec.Target as VariableTableReference)?.Variable.Name.ToLowerInvariant();
                    TargetType = c => ColumnType(tname, c);
                    var sql = tr.Dml(st, out var output);
                    long n;
                    if (output != null)
                    {
                        var rows = Rows(sql, out var names, out var decl);
                        n = rows.Count;
                        if (spec.OutputIntoClause is { } into)
                        {
                            var cols = into.IntoTableColumns.Count > 0 ? "(" + string.Join(", ", into.IntoTableColumns.Select(c => Tr.Q(c.MultiPartIdentifier.Identifiers[^1].Value))) + ")" : "";
                            var ins = "INSERT INTO " + tr.Gen(into.IntoTable) + cols + " VALUES (" + string.Join(", ", names.Select((_, i) => "@__o" + i)) + ")";
                            foreach (var r in rows)
                            {
                                for (int i = 0; i < r.Length; i++) vars["@__o" + i] = r[i];
                                Run1(ins);
                            }
                        }
                        else Send(tr, tr.Columns(output), names, decl, rows);
                    }
                    else n = Run1(sql);
                    if (st is InsertStatement && n > 0) identity = Scalar("SELECT last_insert_rowid()");
                    rowcount = n;
                    StmtDone(st is InsertStatement ? 0xC3 : st is UpdateStatement ? 0xC5 : 0xC4, n);
                    break;
                }
            case DeclareVariableStatement d:
                foreach (var e in d.Declarations)
                {
                    var n = e.VariableName.Value.ToLowerInvariant();
                    vtypes[n] = Tr.TypeText(e.DataType);
                    vars[n] = e.Value == null ? null : Scalar("SELECT " + tr.Gen(e.Value));
                }
                break;
            case DeclareTableVariableStatement d:
                {
                    var n = d.Body.VariableName.Value.ToLowerInvariant();
                    Run1("DROP TABLE IF EXISTS temp." + Tr.Q(n));
                    Run1(tr.Table(n, d.Body.Definition, true));
                    schema.Remove(n);
                    break;
                }
            case SetVariableStatement s:
                {
                    var n = s.Variable.Name.ToLowerInvariant();
                    var v = Scalar("SELECT " + tr.Gen(s.Expression));
                    vars[n] = s.AssignmentKind switch
                    {
                        AssignmentKind.AddEquals => Scalar("SELECT tsql_add(@__a, @__b)", vars.GetValueOrDefault(n), v),
                        AssignmentKind.SubtractEquals => Scalar("SELECT @__a - @__b", vars.GetValueOrDefault(n), v),
                        _ => v
                    };
                    break;
                }
            case PredicateSetStatement p:
                if ((p.Options & SetOptions.NoCount) != 0) nocount = p.IsOn;
                break;
            case SetCommandStatement sc:
                foreach (var g in sc.Commands.OfType<GeneralSetCommand>())
                    if (g.CommandType == GeneralSetCommandType.DateFirst) DateFirst = int.Parse(((Literal)g.Parameter).Value);
                    else if (g.CommandType == GeneralSetCommandType.Language) DateFirst = (Language = ((Literal)g.Parameter).Value.Trim('\'').ToLowerInvariant()) is "us_english" or "english" ? 7 : 1;
                break;
            // SQL Server acts on these statements (USE switches database, PRINT sends a message,
            // SET ROWCOUNT caps rows, SET IDENTITY_INSERT gates explicit identity values), but
            // here each one is accepted and does nothing.
            case SetIdentityInsertStatement or SetTransactionIsolationLevelStatement or UseStatement or PrintStatement or SetRowCountStatement
                or GrantStatement or AlterTableSetStatement or DropIndexStatement or AlterTableConstraintModificationStatement or CreateSchemaStatement or SetOnOffStatement:
                break;
            case BeginTransactionStatement: Begin(); break;
            case CommitTransactionStatement: Commit(); break;
            case RollbackTransactionStatement: Rollback(true); break;
            case CreateTableStatement c:
                Run1(tr.Table(c.SchemaObjectName.BaseIdentifier.Value, c.Definition, false));
                schema.Clear();
                break;
            case ViewStatementBody v:
                if (st is not CreateViewStatement) Run1("DROP VIEW IF EXISTS " + Tr.Name(v.SchemaObjectName));
                Run1("CREATE VIEW " + Tr.Name(v.SchemaObjectName) + (v.Columns.Count > 0 ? "(" + string.Join(", ", v.Columns.Select(c => Tr.Q(c.Value))) + ")" : "") + " AS " + tr.Select(v.SelectStatement));
                var vc = tr.Columns(Tr.First(v.SelectStatement.QueryExpression).SelectElements);
                for (int i = 0; vc != null && i < vc.Count; i++)
                    if (vc[i].type != null) Run1($"INSERT OR REPLACE INTO __tsql_types VALUES ('{v.SchemaObjectName.BaseIdentifier.Value.Replace("'", "''")}', '{(i < v.Columns.Count ? v.Columns[i].Value : vc[i].name).Replace("'", "''")}', '{vc[i].type}')");
                schema.Clear();
                break;
            case CreateIndexStatement i:
                // IF NOT EXISTS means that creating an index under a name already in use does
                // nothing, where SQL Server raises an error. INCLUDE columns are not carried over.
                Run1("CREATE " + (i.Unique ? "UNIQUE " : "") + "INDEX IF NOT EXISTS " + Tr.Q(i.Name.Value) + " ON " + Tr.Name(i.OnName) + " ("
                     + string.Join(", ", i.Columns.Select(c => Tr.Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value) + (c.SortOrder == SortOrder.Descending ? " DESC" : "")))
                     + ")" + (i.FilterPredicate != null ? " WHERE " + tr.Gen(i.FilterPredicate) : ""));
                break;
            case AlterTableAddTableElementStatement a:
                foreach (var c in a.Definition.ColumnDefinitions)
                {
                    var one = new TableDefinition(); one.ColumnDefinitions.Add(c);
                    var def = tr.Table("x", one, false);
                    // NOT NULL is dropped from each added column, so these columns take nulls. SQL
                    // Server enforces NOT NULL on an added column.
                    Run1("ALTER TABLE " + Tr.Name(a.SchemaObjectName) + " ADD COLUMN " + def[(def.IndexOf('(') + 1)..^1].Replace(" NOT NULL", ""));
                }
                schema.Clear();
                break;
            case DropObjectsStatement d when d is DropTableStatement or DropViewStatement:
                // Each drop runs as IF EXISTS, so dropping a table or view that isn't there
                // succeeds silently. SQL Server raises an error unless the statement itself says
                // IF EXISTS.
                foreach (var n in d.Objects) Run1("DROP " + (d is DropTableStatement ? "TABLE" : "VIEW") + " IF EXISTS " + Tr.Name(n));
                schema.Clear();
                break;
            case TruncateTableStatement t:
                Run1("DELETE FROM " + Tr.Name(t.TableName));
                break;
            case IfStatement i:
                return Convert.ToInt64(Scalar("SELECT CASE WHEN " + tr.Gen(i.Predicate) + " THEN 1 ELSE 0 END")) == 1 ? Stmt(i.ThenStatement) : i.ElseStatement == null || Stmt(i.ElseStatement);
            case ExecuteStatement { ExecuteSpecification.ExecutableEntity: ExecutableProcedureReference pr }
                when pr.ProcedureReference?.ProcedureReference?.Name.BaseIdentifier.Value.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) == true:
                {
                    var vals = pr.Parameters.Select(x => Scalar("SELECT " + tr.Gen(x.ParameterValue))).ToList();
                    var decl = Regex.Matches(vals.Count > 1 ? vals[1] as string ?? "" : "", @"(@\w+)\s+(\w+(?:\s*\([^)]*\))?)");
                    var (ov, ot) = (new Dictionary<string, object>(vars), new Dictionary<string, string>(vtypes));
                    vars.Clear(); vtypes.Clear();
                    for (int i = 0; i < decl.Count; i++)
                    {
                        var n = decl[i].Groups[1].Value.ToLowerInvariant();
                        vtypes[n] = Regex.Replace(decl[i].Groups[2].Value.Trim().ToLowerInvariant(), @"[(), ]+", "_").TrimEnd('_');
                        int at = pr.Parameters.Skip(2).ToList().FindIndex(x => x.Variable?.Name.Equals(n, StringComparison.OrdinalIgnoreCase) == true);
                        vars[n] = at >= 0 ? vals[at + 2] : i + 2 < vals.Count && pr.Parameters[i + 2].Variable == null ? vals[i + 2] : null;
                    }
                    // When the statements finish, the caller's variables come back unchanged.
                    // Parameters marked OUTPUT are not copied back to the caller, as SQL Server
                    // would do.
                    try { foreach (var b in Parse(vals[0] as string ?? "").Batches) foreach (var x in b.Statements) if (!Stmt(x)) break; }
                    finally { vars.Clear(); vtypes.Clear(); foreach (var kv in ov) vars[kv.Key] = kv.Value; foreach (var kv in ot) vtypes[kv.Key] = kv.Value; }
                    break;
                }
            case ExecuteStatement { ExecuteSpecification.ExecutableEntity: ExecutableStringList sl }:
                Nested(new(), Parse(string.Concat(sl.Strings.Select(x => Scalar("SELECT " + tr.Gen(x))))).Batches.SelectMany(b => b.Statements));
                break;
            case ExecuteStatement { ExecuteSpecification: { ExecutableEntity: ExecutableProcedureReference pr } es }:
                {
                    var r = Call(pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value, pr.Parameters.Select(x => (x.Variable?.Name, Scalar("SELECT " + tr.Gen(x.ParameterValue)))).ToList());
                    if (es.Variable != null) vars[es.Variable.Name.ToLowerInvariant()] = r;
                    break;
                }
            case ProcedureStatementBodyBase p:
                // INSERT OR REPLACE means a CREATE for a procedure or function name that already
                // exists overwrites the stored text. SQL Server rejects such a CREATE with an
                // error.
                Scalar("INSERT OR REPLACE INTO __tsql_procs VALUES (@__a, @__b)", ((p as ProcedureStatementBody)?.ProcedureReference.Name ?? ((FunctionStatementBody)p).Name).BaseIdentifier.Value,
                    string.Concat(st.ScriptTokenStream.Skip(st.FirstTokenIndex).Take(st.LastTokenIndex - st.FirstTokenIndex + 1).Select(t => t.Text)));
                break;
            case AlterIndexStatement ai:
                // Every ALTER INDEX form becomes a SQLite REINDEX of the named index or of all
                // indexes on the table. REBUILD, REORGANIZE and DISABLE options are not told
                // apart.
                Run1("REINDEX " + (ai.All ? Tr.Name(ai.OnName) : Tr.Q(ai.Name.Value)));
                break;
            case WhileStatement wh:
                while (Convert.ToInt64(Scalar("SELECT CASE WHEN " + tr.Gen(wh.Predicate) + " THEN 1 ELSE 0 END")) == 1)
                    if (!Stmt(wh.Statement)) return false;
                break;
            case BeginEndBlockStatement b:
                foreach (var s in b.StatementList.Statements) if (!Stmt(s)) return false;
                break;
            case ReturnStatement r:
                ret = r.Expression == null ? 0 : Convert.ToInt64(Scalar("SELECT " + tr.Gen(r.Expression)) ?? 0L);
                return false;
            default:
                // Any statement kind not matched above fails with error 50000, which is a number
                // SQL Server itself does not use for these statements.
                throw new SqlErr(50000, $"{st.GetType().Name} is not supported by the SQL Server stand-in.");
        }
        return true;
    }

    void Send(Tr tr, List<(string name, string type)> ast, string[] names, string[] decl, List<object[]> rows)
    {
        if (ast != null && ast.Count != names.Length) ast = null;
        var types = new string[names.Length];
        for (int i = 0; i < types.Length; i++)
        {
            if (ast != null) names[i] = ast[i].name;
            if (Tr.Known(decl[i])) { types[i] = decl[i].ToLowerInvariant(); continue; }
            if ((ast != null ? ast[i].type : tr.TypeByName(names[i])) is { } t) { types[i] = t; continue; }
            var v = rows.Select(r => r[i]).FirstOrDefault(x => x is not DBNull and not null);
            types[i] = v switch
            {
                long => rows.All(r => r[i] is not long l || l is >= int.MinValue and <= int.MaxValue) ? "int" : "bigint",
                double => "float", byte[] => "varbinary_max", string => "nvarchar_max", _ => "int"
            };
        }
        Result(names, types, rows);
    }

    // A procedure or function made by CREATE PROCEDURE/FUNCTION, parsed from its text; null when there is none.
    public TSqlStatement Routine(string name) =>
        Scalar("SELECT body FROM __tsql_procs WHERE name = @__a", name) is string t ? Parse(t).Batches[0].Statements[0] : null;

    // Runs a stored procedure in a scope of its own, with its arguments by name or in order (else the parameters'
    // defaults), and gives its RETURN value.
    long Call(string name, List<(string name, object v)> args)
    {
        if (Routine(name) is not ProcedureStatementBody p) throw new SqlErr(2812, $"Could not find stored procedure '{name}'.");
        var bound = new Dictionary<string, (object, string)>();
        for (int i = 0; i < p.Parameters.Count; i++)
        {
            var x = p.Parameters[i];
            int at = args.FindIndex(a => string.Equals(a.name, x.VariableName.Value, StringComparison.OrdinalIgnoreCase));
            if (at < 0 && i < args.Count && args[i].name == null) at = i;
            bound[x.VariableName.Value.ToLowerInvariant()] = (at >= 0 ? args[at].v : x.Value == null ? null : Scalar("SELECT " + new Tr(this, p).Gen(x.Value)), Tr.TypeText(x.DataType));
        }
        ret = 0;
        // Nested restores the caller's variables afterwards. The procedure's OUTPUT parameters
        // therefore never reach the caller's arguments, and only the RETURN value comes back.
        Nested(bound, p.StatementList.Statements);
        return ret;
    }

    // Statements run with only the given variables, as EXEC runs a procedure or a string; the caller's come back after.
    void Nested(Dictionary<string, (object v, string t)> args, IEnumerable<TSqlStatement> body)
    {
        var (ov, ot) = (new Dictionary<string, object>(vars), new Dictionary<string, string>(vtypes));
        vars.Clear(); vtypes.Clear();
        foreach (var a in args) { vars[a.Key] = a.Value.v; vtypes[a.Key] = a.Value.t; }
        try { foreach (var x in body) if (!Stmt(x)) break; }
        finally { vars.Clear(); vtypes.Clear(); foreach (var kv in ov) vars[kv.Key] = kv.Value; foreach (var kv in ot) vtypes[kv.Key] = kv.Value; }
    }

    public string VarType(string name) => vtypes.TryGetValue(name.ToLowerInvariant(), out var t) ? t : null;

    public string ColumnType(string table, string col)
    {
        if (table == null) return null;
        if (!schema.TryGetValue(table, out var cols))
        {
            schema[table] = cols = new(StringComparer.OrdinalIgnoreCase);
            foreach (var r in Rows("SELECT name, type FROM pragma_table_info(@__t)", out _, out _, ("@__t", table)))
                cols[(string)r[0]] = (string)r[1] is "INTEGER" or "" ? (Scalar("SELECT type FROM __tsql_types WHERE tbl = @__a AND col = @__b", table, r[0]) as string ?? ((string)r[1] == "" ? null : "int")) : ((string)r[1]).ToLowerInvariant();
        }
        return cols.TryGetValue(col, out var t) ? t : null;
    }

    SqliteCommand Cmd(string sql, params (string, object)[] extra)
    {
        var c = con.CreateCommand();
        c.CommandText = lastSql = sql;
        if (Program.Trace) Console.Error.WriteLine("sqlite: " + sql);
        foreach (var (n, v) in extra) c.Parameters.AddWithValue(n, v ?? DBNull.Value);
        foreach (Match m in Regex.Matches(sql, @"@[\w@#$]+"))
        {
            var n = m.Value;
            if (c.Parameters.Contains(n)) continue;
            object v = n switch { "@__rowcount" => rowcount, "@__identity" => identity, "@__trancount" => trancount, _ => vars.GetValueOrDefault(n) };
            c.Parameters.AddWithValue(n, v ?? DBNull.Value);
        }
        return c;
    }

    public long Run1(string sql) { using var c = Cmd(sql); return c.ExecuteNonQuery(); }

    object Scalar(string sql, params object[] ab)
    {
        using var c = Cmd(sql, ab.Select((v, i) => (i == 0 ? "@__a" : "@__b", v)).ToArray());
        var v = c.ExecuteScalar();
        return v is DBNull ? null : v;
    }

    List<object[]> Rows(string sql, out string[] names, out string[] decl, params (string, object)[] extra)
    {
        using var c = Cmd(sql, extra);
        using var r = c.ExecuteReader();
        var rows = new List<object[]>();
        int n = r.FieldCount;
        names = new string[n]; decl = new string[n];
        for (int i = 0; i < n; i++) names[i] = r.GetName(i);
        while (r.Read())
        {
            if (rows.Count == 0) for (int i = 0; i < n; i++) decl[i] = r.GetDataTypeName(i);
            var a = new object[n]; r.GetValues(a); rows.Add(a);
        }
        if (rows.Count == 0) for (int i = 0; i < n; i++) try { decl[i] = r.GetDataTypeName(i); } catch { }
        return rows;
    }
}

// SQL functions that SQLite lacks, registered on every connection.
static class Funcs
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly string[] Formats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm", "HH:mm:ss.FFFFFFF", "yyyy.MM.dd", "yyyy/MM/dd" };

    public static DateTime? ParseDate(object v, long style)
    {
        switch (v)
        {
            case null or DBNull: return null;
            case long or double: return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v));
            case byte[]: return null;
        }
        var s = v.ToString().Trim();
        if (style is 103 or 104 or 105 && DateTime.TryParseExact(s, new[] { "dd/MM/yyyy", "dd.MM.yyyy", "dd-MM-yyyy", "dd/MM/yyyy HH:mm:ss", "dd.MM.yyyy HH:mm:ss" }, Inv, DateTimeStyles.None, out var e)) return e;
        if (DateTime.TryParseExact(s, Formats, Inv, DateTimeStyles.None, out var d)) return d;
        if (DateTime.TryParse(s, Inv, DateTimeStyles.None, out d)) return d;
        return null;
    }

    static bool Num(object v, out double d)
    {
        d = 0;
        return v is long or double ? (d = Convert.ToDouble(v)) == d : v is string s && double.TryParse(s, NumberStyles.Float, Inv, out d);
    }

    public static void Register(SqliteConnection c)
    {
        c.CreateFunction("tsql_dt", (object x) => ParseDate(x, -1) is { } d ? Session.Fmt(d) : x is DBNull ? null : x);
        c.CreateFunction("tsql_dt", (object x, object st) => ParseDate(x, st is long l ? l : -1) is { } d ? Session.Fmt(d) : x is DBNull ? null : x);
        c.CreateFunction("tsql_add", (object a, object b) =>
        {
            if (a is null or DBNull || b is null or DBNull) return null;
            if (a is string sa && b is string sb) return sa + sb;
            if (Num(a, out var x) && Num(b, out var y)) return a is long && b is long ? (long)a + (long)b : (object)(x + y);
            // When the two values mix a number and text that isn't numeric, they are joined as
            // text, so 'a' + 1 gives "a1". SQL Server would fail to convert the text to a number.
            return Convert.ToString(a, Inv) + Convert.ToString(b, Inv);
        });
        c.CreateFunction("tsql_dtsub", (object a, object b) => ParseDate(a, -1) is not { } d || b is null or DBNull ? null : Session.Fmt(d - (Num(b, out var n) ? TimeSpan.FromDays(n)
            : TimeSpan.TryParse(b.ToString(), Inv, out var t) ? t : ParseDate(b, -1) is { } e ? e - new DateTime(1900, 1, 1) : TimeSpan.Zero)));
        c.CreateFunction("tsql_format", (object v, string f) =>
            v is null or DBNull ? null : v is long l ? l.ToString(f, Inv) : v is double d ? d.ToString(f, Inv) : ParseDate(v, -1) is { } dt ? dt.ToString(f, Inv)
            : double.TryParse(v.ToString(), NumberStyles.Float, Inv, out var n) ? n.ToString(f, Inv) : v.ToString());
        // A negative count gives an empty string here. SQL Server's REPLICATE returns NULL when
        // the count is negative.
        c.CreateFunction("tsql_replicate", (string s, long n) => s == null ? null : string.Concat(Enumerable.Repeat(s, (int)Math.Max(0, n))));
        // A value counts as numeric only when it parses as a double in invariant culture. SQL
        // Server's ISNUMERIC also accepts some other strings, such as currency symbols.
        c.CreateFunction("tsql_isnumeric", (object v) => Num(v, out _) ? 1L : 0L);
        c.CreateFunction("newid", () => Guid.NewGuid().ToString().ToUpperInvariant());
        // LIKE with [...] sets, which SQLite's LIKE lacks: the pattern as a regular expression, without case.
        c.CreateFunction("tsql_like", (string v, string p) => v == null || p == null ? null : (object)(Regex.IsMatch(v, "^" + Regex.Replace(p, @"\[[^\]]*\]|%|_|[^\[%_]+",
            m => m.Value == "%" ? ".*" : m.Value == "_" ? "." : m.Value[0] == '[' ? "[" + m.Value[1..^1].Replace("\\", "\\\\") + "]" : Regex.Escape(m.Value)) + "$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline) ? 1L : 0L));
        Geography.Register(c);
    }
}
