// T-SQL -> SQLite translation for the SQL Server stand-in: parses with ScriptDom, rewrites the
// constructs SQLite lacks and keeps every other token as written. Types are carried as "name_p1_p2"
// (e.g. decimal_18_2, nvarchar_max): the SQLite column type of every table column, and what TypeOf gives.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Tr : TSqlFragmentVisitor
{
    readonly Session s;
    readonly IList<TSqlParserToken> toks;
    readonly Dictionary<int, List<TSqlFragment>> starts = new();
    readonly HashSet<TSqlFragment> rw = new();
    readonly Dictionary<string, TSqlFragment> aliases = new(StringComparer.OrdinalIgnoreCase);
    readonly List<QuerySpecification> specs = new();
    Dictionary<string, string> subst; // a user function's parameters -> the caller's arguments
    static readonly string[] Prec = { "datetimeoffset", "datetime2", "datetime", "smalldatetime", "date", "time", "float", "real", "decimal", "numeric", "money", "smallmoney", "bigint", "int", "smallint", "tinyint", "bit" };
    public const string Now = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";

    public Tr(Session session, TSqlFragment stmt)
    {
        s = session; toks = stmt.ScriptTokenStream; stmt.Accept(this);
    }

    public override void Visit(TSqlFragment f)
    {
        switch (f)
        {
            case NamedTableReference t:
                aliases[t.Alias?.Value ?? t.SchemaObject.BaseIdentifier.Value] = t; break;
            case QueryDerivedTable d when d.Alias != null: aliases[d.Alias.Value] = d; break;
            case VariableTableReference v: aliases[v.Alias?.Value ?? v.Variable.Name] = v; break;
            case QuerySpecification q: specs.Add(q); break;
            case Identifier i when i.Value != null && i.Value.EndsWith(" "): i.Value = i.Value.TrimEnd(' '); break; // as SQL Server does
        }
        if (f is NamedTableReference or VariableTableReference or QuerySpecification or FunctionCall or CastCall or ConvertCall
            or TryCastCall or TryConvertCall or LeftFunctionCall or RightFunctionCall or ParameterlessCall or GlobalVariableExpression
            or ColumnReferenceExpression or BinaryExpression { BinaryExpressionType: BinaryExpressionType.Add or BinaryExpressionType.Subtract } or SchemaObjectFunctionTableReference or InlineDerivedTable
            or BooleanComparisonExpression { FirstExpression: StringLiteral } or BooleanComparisonExpression { SecondExpression: StringLiteral }
            or LikePredicate { SecondExpression: StringLiteral } && f.FirstTokenIndex >= 0)
        {
            rw.Add(f);
            if (!starts.TryGetValue(f.FirstTokenIndex, out var l)) starts[f.FirstTokenIndex] = l = new();
            l.Add(f);
        }
    }

    public static string Q(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";
    static string Lit(string v) => "'" + v.Replace("'", "''") + "'";
    /// <summary>A quoted literal holding U+0000 (which ends SQLite's statement text) as a concatenation with char(0).</summary>
    static string Nul(string quoted) => quoted.Contains('\0') ? "(" + quoted.Replace("\0", "' || char(0) || '") + ")" : quoted;

    public string Gen(TSqlFragment f) => f == null ? "" : rw.Contains(f) ? Rewrite(f) : Raw(f);

    string Raw(TSqlFragment f)
    {
        var sb = new StringBuilder();
        int k = f.FirstTokenIndex - 1;
        while (k >= 0 && toks[k].TokenType == TSqlTokenType.WhiteSpace) k--;
        if (k >= 0 && toks[k].TokenType == TSqlTokenType.Exists && toks[f.FirstTokenIndex].TokenType == TSqlTokenType.LeftParenthesis) sb.Append("EXISTS ");
        for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++)
        {
            TSqlFragment g = null;
            if (starts.TryGetValue(i, out var l))
                foreach (var c in l)
                    if (c != f && c.LastTokenIndex <= f.LastTokenIndex && (g == null || c.LastTokenIndex > g.LastTokenIndex)) g = c;
            if (g != null) { sb.Append(Rewrite(g)); i = g.LastTokenIndex; continue; }
            var t = toks[i];
            sb.Append(t.TokenType switch
            {
                TSqlTokenType.QuotedIdentifier when t.Text.StartsWith('[') => Q(t.Text[1..^1].Replace("]]", "]")),
                TSqlTokenType.UnicodeStringLiteral => Nul(t.Text[1..].Replace("\\\r\n", "").Replace("\\\n", "")),
                TSqlTokenType.AsciiStringLiteral => Nul(t.Text.Replace("\\\r\n", "").Replace("\\\n", "")),
                TSqlTokenType.Variable => subst != null && subst.TryGetValue(t.Text.ToLowerInvariant(), out var a) ? a : t.Text.ToLowerInvariant(),
                TSqlTokenType.HexLiteral => "X'" + t.Text[2..] + "'",
                _ => t.Text
            });
        }
        return sb.ToString();
    }

    public static string Name(SchemaObjectName n)
    {
        var sch = n.SchemaIdentifier?.Value;
        if (string.Equals(sch, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) return Q("INFORMATION_SCHEMA." + n.BaseIdentifier.Value.ToUpperInvariant());
        if (string.Equals(sch, "sys", StringComparison.OrdinalIgnoreCase)) return Q("sys." + n.BaseIdentifier.Value.ToLowerInvariant());
        return Q(n.BaseIdentifier.Value);
    }

    string Rewrite(TSqlFragment f)
    {
        switch (f)
        {
            case NamedTableReference t: return Name(t.SchemaObject) + (t.Alias != null ? " AS " + Q(t.Alias.Value) : "");
            case VariableTableReference v: return Q(v.Variable.Name.ToLowerInvariant()) + (v.Alias != null ? " AS " + Q(v.Alias.Value) : "");
            case InlineDerivedTable d: // (VALUES ...) AS x(a, b): SQLite names the columns column1, column2, ...
                return "(SELECT " + string.Join(", ", d.Columns.Select((c, i) => "column" + (i + 1) + " AS " + Q(c.Value))) + " FROM (VALUES "
                    + string.Join(", ", d.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(Gen)) + ")")) + ")) AS " + Q(d.Alias.Value);
            case SchemaObjectFunctionTableReference t: return Name(t.SchemaObject) + (t.Alias != null ? " AS " + Q(t.Alias.Value) : ""); // the sys views of Session.Open
            case LikePredicate l when ((StringLiteral)l.SecondExpression).Value.Contains('['):
                return (l.NotDefined ? "NOT " : "") + "tsql_like(" + Gen(l.FirstExpression) + ", " + Gen(l.SecondExpression) + ")";
            case BooleanComparisonExpression b:
                {
                    // A datetime compares with a text as a date (the text is made one), not as text.
                    bool Dt(ScalarExpression x) => Split(TypeOf(x) ?? "").n is "datetime" or "datetime2" or "smalldatetime" or "datetimeoffset";
                    string l = Gen(b.FirstExpression), r = Gen(b.SecondExpression);
                    if (b.FirstExpression is StringLiteral && Dt(b.SecondExpression)) l = "tsql_dt(" + l + ")";
                    else if (b.SecondExpression is StringLiteral && Dt(b.FirstExpression)) r = "tsql_dt(" + r + ")";
                    else return Raw(f);
                    return l + " " + b.ComparisonType switch
                    {
                        BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<", BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
                        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=", BooleanComparisonType.NotEqualToBrackets or BooleanComparisonType.NotEqualToExclamation => "<>", _ => "="
                    } + " " + r;
                }
            case QuerySpecification q: return Query(q);
            case ColumnReferenceExpression c:
                if (c.ColumnType == ColumnType.Wildcard) return "*";
                if (c.ColumnType != ColumnType.Regular || c.MultiPartIdentifier == null) return Raw(f);
                var ids = c.MultiPartIdentifier.Identifiers;
                var col = Q(ids[^1].Value);
                if (ids.Count == 1) return col;
                var qual = ids[^2].Value;
                return qual.Equals("inserted", StringComparison.OrdinalIgnoreCase) || qual.Equals("deleted", StringComparison.OrdinalIgnoreCase) ? col : Q(qual) + "." + col;
            case GlobalVariableExpression g:
                // @@ERROR always gives 0 and @@SPID always 51 here, where SQL Server gives the
                // last statement's error number and the session's id. @@VERSION is a fixed text,
                // and any other @@ name gives NULL.
                return g.Name.ToUpperInvariant() switch
                {
                    "@@ROWCOUNT" => "@__rowcount", "@@IDENTITY" => "@__identity", "@@TRANCOUNT" => "@__trancount",
                    "@@VERSION" => "'Microsoft SQL Server 2012 (SQLite stand-in)'", "@@ERROR" => "0", "@@SPID" => "51", _ => "NULL"
                };
            // Every parameterless call but CURRENT_TIMESTAMP, such as CURRENT_USER or SYSTEM_USER,
            // becomes the fixed text 'dbo', while SQL Server gives the current user or login name.
            case ParameterlessCall p: return p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? Now : "'dbo'";
            case BinaryExpression b:
                {
                    string l = Gen(b.FirstExpression), r = Gen(b.SecondExpression), tl = TypeOf(b.FirstExpression), tr = TypeOf(b.SecondExpression);
                    // date - x: x as a datetime from 1900-01-01 (a number is days, '00:00:30' thirty seconds)
                    if (b.BinaryExpressionType == BinaryExpressionType.Subtract) return IsDate(tl) ? "tsql_dtsub(" + l + ", " + r + ")" : l + " - " + r;
                    if (IsStr(tl) || IsStr(tr)) return "(" + l + ") || (" + r + ")";
                    if (tl != null && tr != null) return l + " + " + r;
                    return "tsql_add(" + l + ", " + r + ")";
                }
            case CastCall c: return Cast(c.Parameter, c.DataType, null);
            case ConvertCall c: return Cast(c.Parameter, c.DataType, c.Style);
            // TRY_CAST and TRY_CONVERT take the same path as CAST and CONVERT, while SQL Server
            // gives NULL where the conversion fails. SQLite's CAST turns text that is not a number
            // into 0 instead of raising an error.
            case TryCastCall c: return Cast(c.Parameter, c.DataType, null);
            case TryConvertCall c: return Cast(c.Parameter, c.DataType, c.Style);
            case LeftFunctionCall l: return "substr(" + Gen(l.Parameters[0]) + ", 1, " + Gen(l.Parameters[1]) + ")";
            case RightFunctionCall r: return "(CASE WHEN " + Gen(r.Parameters[1]) + " <= 0 THEN '' ELSE substr(" + Gen(r.Parameters[0]) + ", -(" + Gen(r.Parameters[1]) + ")) END)";
            case FunctionCall fc: return Func(fc);
        }
        return Raw(f);
    }

    string Query(QuerySpecification q)
    {
        var sb = new StringBuilder("SELECT ");
        if (q.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
        sb.Append(string.Join(", ", q.SelectElements.Select(e => e switch
        {
            SelectScalarExpression x => Gen(x.Expression) + (x.ColumnName != null ? " AS " + Q(x.ColumnName.Value) : ""),
            SelectSetVariable v => Gen(v.Expression),
            _ => Gen(e)
        })));
        if (q.FromClause != null) sb.Append(" FROM ").Append(string.Join(", ", q.FromClause.TableReferences.Select(Gen)));
        if (q.WhereClause != null) sb.Append(" WHERE ").Append(Gen(q.WhereClause.SearchCondition));
        if (q.GroupByClause != null) sb.Append(' ').Append(Gen(q.GroupByClause));
        if (q.HavingClause != null) sb.Append(' ').Append(Gen(q.HavingClause));
        if (q.OrderByClause != null) sb.Append(' ').Append(Gen(q.OrderByClause));
        // PERCENT and WITH TIES on TOP are not looked at, so the number becomes a plain row LIMIT.
        // In SQL Server, TOP 10 PERCENT takes a tenth of the rows.
        if (q.TopRowFilter != null) sb.Append(" LIMIT ").Append(Gen(q.TopRowFilter.Expression));
        else if (q.OffsetClause != null)
            sb.Append(" LIMIT ").Append(q.OffsetClause.FetchExpression != null ? Gen(q.OffsetClause.FetchExpression) : "-1").Append(" OFFSET ").Append(Gen(q.OffsetClause.OffsetExpression));
        return sb.ToString();
    }

    public string Select(SelectStatement st) => With(st.WithCtesAndXmlNamespaces) + Gen(st.QueryExpression);

    string With(WithCtesAndXmlNamespaces w)
    {
        var with = w?.CommonTableExpressions;
        return with == null || with.Count == 0 ? "" : "WITH " + string.Join(", ", with.Select(c => Q(c.ExpressionName.Value)
            + (c.Columns.Count > 0 ? "(" + string.Join(", ", c.Columns.Select(x => Q(x.Value))) + ")" : "") + " AS (" + Gen(c.QueryExpression) + ")")) + " ";
    }

    /// <summary>
    /// iso_week folds into the ordinary week unit here, while SQL Server numbers ISO_WEEK by ISO
    /// 8601.
    /// </summary>
    static string Unit(ScalarExpression e) => (e is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers[0].Value : e is Literal l ? l.Value : "day").ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
        "wk" or "ww" or "week" or "isowk" or "isoww" or "iso_week" => "week", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
        "ss" or "s" or "second" => "second", "ms" or "millisecond" => "ms", "dw" or "w" or "weekday" => "weekday", "dy" or "y" or "dayofyear" => "dayofyear",
        _ => "day"
    };

    /// <summary>
    /// The week part starts weeks on Monday (strftime %W) whatever DateFirst is, while SQL Server
    /// starts them on the SET DATEFIRST day, Sunday by default.
    /// </summary>
    string Part(string u, string d) => u switch
    {
        "year" => $"CAST(strftime('%Y', {d}) AS INTEGER)", "month" => $"CAST(strftime('%m', {d}) AS INTEGER)",
        "quarter" => $"((CAST(strftime('%m', {d}) AS INTEGER) + 2) / 3)", "hour" => $"CAST(strftime('%H', {d}) AS INTEGER)",
        "minute" => $"CAST(strftime('%M', {d}) AS INTEGER)", "second" => $"CAST(strftime('%S', {d}) AS INTEGER)",
        "ms" => $"CAST(substr(strftime('%f', {d}), 4) AS INTEGER)", "weekday" => $"((CAST(strftime('%w', {d}) AS INTEGER) + 7 - {s.DateFirst % 7}) % 7 + 1)",
        "dayofyear" => $"CAST(strftime('%j', {d}) AS INTEGER)", "week" => $"(CAST(strftime('%W', {d}) AS INTEGER) + 1)",
        _ => $"CAST(strftime('%d', {d}) AS INTEGER)"
    };

    string Func(FunctionCall fc)
    {
        var p = fc.Parameters;
        string A(int i) => Gen(p[i]);
        string Str(int i) => p[i] is StringLiteral l ? Lit(l.Value.Split('.')[^1].Trim('[', ']')) : A(i);
        // dbo.f(...): a user function made by CREATE FUNCTION, its RETURN expression with the arguments in place of its
        // parameters; x.Method(...) and GEOGRAPHY::Method(...): the geography functions of Geography.cs.
        if (fc.CallTarget is MultiPartIdentifierCallTarget mt && s.Routine(fc.FunctionName.Value) is FunctionStatementBody fn)
        {
            // Only the expression of the first RETURN is inlined, so statements before it in the
            // function body never run, unlike a SQL Server scalar function.
            var ret = fn.StatementList.Statements.SelectMany(x => x is BeginEndBlockStatement b ? b.StatementList.Statements : new[] { x }).OfType<ReturnStatement>().First();
            var t = new Tr(s, fn) { subst = fn.Parameters.Select((x, i) => (x.VariableName.Value.ToLowerInvariant(), "(" + A(i) + ")")).ToDictionary(x => x.Item1, x => x.Item2) };
            return "(" + t.Gen(ret.Expression) + ")";
        }
        if (fc.CallTarget != null)
            return "geo_" + fc.FunctionName.Value.ToLowerInvariant() + "(" + string.Join(", ", (fc.CallTarget switch
            {
                MultiPartIdentifierCallTarget m => new[] { string.Join(".", m.MultiPartIdentifier.Identifiers.Select(i => Q(i.Value))) },
                ExpressionCallTarget e => new[] { Gen(e.Expression) },
                _ => Array.Empty<string>()
            }).Concat(p.Select(Gen))) + ")";
        switch (fc.FunctionName.Value.ToUpperInvariant())
        {
            case "ISNULL": return "ifnull(" + A(0) + ", " + A(1) + ")";
            case "GETDATE" or "SYSDATETIME" or "SYSDATETIMEOFFSET": return Now;
            case "GETUTCDATE" or "SYSUTCDATETIME": return "strftime('%Y-%m-%d %H:%M:%f','now')";
            case "DATEADD":
                {
                    var u = Unit(p[0]); string n = A(1), d = "tsql_dt(" + A(2) + ")";
                    // Month and year steps use SQLite date modifiers, which carry an overflowing
                    // day into the next month. January 31 plus one month gives March 2 or 3, while
                    // SQL Server's DATEADD clamps to February 28 or 29.
                    string m = u switch
                    {
                        "year" => $"({n}) || ' years'", "quarter" => $"(({n}) * 3) || ' months'", "month" => $"({n}) || ' months'",
                        "week" => $"(({n}) * 7) || ' days'", "hour" => $"({n}) || ' hours'", "minute" => $"({n}) || ' minutes'",
                        "second" => $"({n}) || ' seconds'", "ms" => $"(({n}) / 1000.0) || ' seconds'", _ => $"({n}) || ' days'"
                    };
                    return $"strftime('%Y-%m-%d %H:%M:%f', {d}, {m})";
                }
            case "DATEDIFF" or "DATEDIFF_BIG":
                {
                    var u = Unit(p[0]); string a = "tsql_dt(" + A(1) + ")", b = "tsql_dt(" + A(2) + ")";
                    string Sec(string x, int div) => $"(CAST(strftime('%s', {x}) AS INTEGER) / {div})";
                    // The week unit divides the day difference by 7 and truncates, while SQL
                    // Server's DATEDIFF counts the week boundaries crossed. From a Saturday to the
                    // next Sunday this gives 0, and SQL Server gives 1.
                    return "(" + u switch
                    {
                        "year" => $"{Part("year", b)} - {Part("year", a)}",
                        "quarter" => $"({Part("year", b)} * 4 + {Part("quarter", b)}) - ({Part("year", a)} * 4 + {Part("quarter", a)})",
                        "month" => $"({Part("year", b)} * 12 + {Part("month", b)}) - ({Part("year", a)} * 12 + {Part("month", a)})",
                        "week" => $"CAST((julianday(date({b})) - julianday(date({a}))) / 7 AS INTEGER)",
                        "hour" => $"{Sec(b, 3600)} - {Sec(a, 3600)}", "minute" => $"{Sec(b, 60)} - {Sec(a, 60)}", "second" => $"{Sec(b, 1)} - {Sec(a, 1)}",
                        "ms" => $"CAST(round((julianday({b}) - julianday({a})) * 86400000) AS INTEGER)",
                        _ => $"CAST(julianday(date({b})) - julianday(date({a})) AS INTEGER)"
                    } + ")";
                }
            case "DATEPART": return Part(Unit(p[0]), "tsql_dt(" + A(1) + ")");
            case "DATENAME" when Unit(p[0]) == "weekday":
                return "(CASE strftime('%w', tsql_dt(" + A(1) + ")) " + string.Concat((s.Language is "swedish" or "svenska" ? "söndag måndag tisdag onsdag torsdag fredag lördag"
                    : "Sunday Monday Tuesday Wednesday Thursday Friday Saturday").Split(' ').Select((n, i) => $"WHEN '{i}' THEN '{n}' ")) + "END)";
            // Every part but weekday comes back as its number in text, so DATENAME(month, ...)
            // gives '1' here where SQL Server gives 'January'.
            case "DATENAME": return "CAST(" + Part(Unit(p[0]), "tsql_dt(" + A(1) + ")") + " AS TEXT)";
            case "YEAR" or "MONTH" or "DAY": return Part(fc.FunctionName.Value.ToLowerInvariant(), "tsql_dt(" + A(0) + ")");
            // An optional second argument (months to add) is ignored, unlike SQL Server's EOMONTH.
            case "EOMONTH": return "date(tsql_dt(" + A(0) + "), 'start of month', '+1 month', '-1 day')";
            case "DATEFROMPARTS": return $"printf('%04d-%02d-%02d', {A(0)}, {A(1)}, {A(2)})";
            case "LEN": return "length(rtrim(" + A(0) + "))";
            case "DATALENGTH": return "length(CAST(" + A(0) + " AS BLOB))";
            case "CHARINDEX":
                if (p.Count < 3) return "instr(lower(" + A(1) + "), lower(" + A(0) + "))";
                return $"(CASE WHEN instr(lower(substr({A(1)}, {A(2)})), lower({A(0)})) > 0 THEN instr(lower(substr({A(1)}, {A(2)})), lower({A(0)})) + ({A(2)}) - 1 ELSE 0 END)";
            case "SUBSTRING": return "substr(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
            case "CONCAT": return "(" + string.Join(" || ", p.Select(x => "ifnull(" + Gen(x) + ", '')")) + ")";
            case "CONCAT_WS": return "concat_ws(" + string.Join(", ", p.Select(Gen)) + ")";
            case "FORMAT": return "tsql_format(" + A(0) + ", " + A(1) + ")";
            case "REPLICATE": return "tsql_replicate(" + A(0) + ", " + A(1) + ")";
            case "SPACE": return "tsql_replicate(' ', " + A(0) + ")";
            case "STRING_AGG": return "group_concat(" + A(0) + ", " + A(1) + ")";
            case "COUNT_BIG": return "count(" + (p.Count > 0 ? A(0) : "*") + ")";
            case "CEILING": return "ceil(" + A(0) + ")";
            case "POWER": return "pow(" + A(0) + ", " + A(1) + ")";
            // A third ROUND argument (truncate instead of round) is ignored, unlike SQL Server.
            case "ROUND": return "round(" + A(0) + ", " + A(1) + ")";
            case "NEWID": return "newid()";
            case "ISNUMERIC": return "tsql_isnumeric(" + A(0) + ")";
            case "CHAR" or "NCHAR": return "char(" + A(0) + ")";
            case "ASCII" or "UNICODE": return "unicode(" + A(0) + ")";
            case "SCOPE_IDENTITY": return "@__identity";
            case "IDENT_CURRENT": return "(SELECT seq FROM sqlite_sequence WHERE name = " + Str(0) + " COLLATE NOCASE)";
            // Gives 1 when the column exists, where SQL Server's COL_LENGTH gives the column's
            // defined length in bytes.
            case "COL_LENGTH": return "(SELECT CASE WHEN count(*) > 0 THEN 1 END FROM pragma_table_info(" + Str(0) + ") WHERE name = " + A(1) + " COLLATE NOCASE)";
            case "OBJECT_ID": return "(SELECT rowid FROM sqlite_master WHERE name = " + Str(0) + " COLLATE NOCASE)";
            // DB_NAME gives the session's database even when an id is passed, and DB_ID gives 1
            // for any name, while SQL Server looks the id or name up.
            case "DB_NAME": return Lit(s.Db);
            case "DB_ID": return "1";
            // A second QUOTENAME argument (the quote character) is ignored, so brackets are always
            // used.
            case "QUOTENAME": return "('[' || replace(" + A(0) + ", ']', ']]') || ']')";
            case "SERVERPROPERTY":
                // These are fixed values, not taken from any running server.
                return (p[0] is StringLiteral sp ? sp.Value.ToLowerInvariant() : "") switch
                {
                    "engineedition" => "3", "productversion" => "'11.0.7001.0'", "edition" => "'Developer Edition (64-bit)'", "productlevel" => "'SP4'", _ => "NULL"
                };
        }
        return Raw(fc);
    }

    string Cast(ScalarExpression e, DataTypeReference dt, ScalarExpression style)
    {
        var (n, a, _) = Split(TypeText(dt));
        string x = Gen(e);
        switch (n)
        {
            case "int" or "bigint" or "smallint" or "tinyint": return "CAST(" + x + " AS INTEGER)";
            case "bit": return "(CAST(" + x + " AS INTEGER) <> 0)";
            case "decimal" or "numeric": return "round(CAST(" + x + " AS REAL), " + (_scale(dt) ?? 0) + ")";
            case "money" or "smallmoney": return "round(CAST(" + x + " AS REAL), 4)";
            case "float" or "real": return "CAST(" + x + " AS REAL)";
            case "date": return "tsql_dt(date(tsql_dt(" + x + ")))"; // midnight, in the form datetimes are stored and compared in
            case "datetime" or "datetime2" or "smalldatetime" or "datetimeoffset": return "tsql_dt(" + x + (style != null ? ", " + Gen(style) : "") + ")";
            case "time": return "strftime('%H:%M:%f', tsql_dt(" + x + "))";
            case "varbinary" or "binary" or "image": return "CAST(" + x + " AS BLOB)";
            case "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname":
                {
                    var st = style is IntegerLiteral il ? int.Parse(il.Value) : -1;
                    var src = Split(TypeOf(e) ?? "").n;
                    if (src.StartsWith("date") || src == "smalldatetime" || st > 0 && src == "")
                    {
                        string d = "tsql_dt(" + x + ")";
                        x = st switch
                        {
                            23 => $"substr({d}, 1, 10)", 20 or 120 => $"substr({d}, 1, 19)", 126 or 127 => $"replace({d}, ' ', 'T')",
                            112 => $"strftime('%Y%m%d', {d})", 102 => $"strftime('%Y.%m.%d', {d})", 111 => $"strftime('%Y/%m/%d', {d})",
                            103 => $"strftime('%d/%m/%Y', {d})", 101 => $"strftime('%m/%d/%Y', {d})", 104 => $"strftime('%d.%m.%Y', {d})",
                            105 => $"strftime('%d-%m-%Y', {d})", 108 or 8 or 114 => $"strftime('%H:%M:%S', {d})", _ => d
                        };
                    }
                    else if (src is "int" or "bigint" or "smallint" or "tinyint" or "bit" or "decimal" or "numeric" or "money" or "float" or "real") return x;
                    x = "CAST(" + x + " AS TEXT)";
                    // With no length given, the text is not cut, while SQL Server's CAST and
                    // CONVERT to char types default to 30 characters.
                    return a != null && a != "max" ? "substr(" + x + ", 1, " + a + ")" : x;
                }
        }
        return x;
    }

    static int? _scale(DataTypeReference dt) => dt is SqlDataTypeReference s && s.Parameters.Count > 1 ? int.Parse(s.Parameters[1].Value) : null;

    public static string TypeText(DataTypeReference dt)
    {
        if (dt is SqlDataTypeReference s)
            return string.Join("_", new[] { s.SqlDataTypeOption.ToString().ToLowerInvariant() is "text" or "real" ? s.SqlDataTypeOption.ToString().ToLowerInvariant() + "_" : s.SqlDataTypeOption.ToString().ToLowerInvariant() }.Concat(s.Parameters.Select(p => p is MaxLiteral ? "max" : p.Value.ToLowerInvariant())));
        var n = dt.Name.BaseIdentifier.Value.ToLowerInvariant();
        return n == "sysname" ? "nvarchar_128" : n;
    }

    public static (string n, string a, string b) Split(string t)
    {
        if (t.StartsWith("sql_variant")) return ("sql_variant", null, null);
        var p = t.ToLowerInvariant().Split('_');
        return (p[0], p.Length > 1 && p[1] != "" ? p[1] : null, p.Length > 2 ? p[2] : null);
    }

    static bool IsDate(string t) => t != null && Split(t).n is "datetime" or "datetime2" or "smalldatetime" or "date";
    static bool IsStr(string t) => t != null && Split(t).n is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "xml" or "uniqueidentifier";

    public static bool Known(string t) => t != null && t is not ("INTEGER" or "REAL" or "TEXT" or "BLOB" or "NUMERIC") && t.Length > 0;

    // The T-SQL type of an expression, as far as it can be told from the statement.
    public string TypeOf(TSqlFragment e)
    {
        switch (e)
        {
            case ColumnReferenceExpression c: return ColType(c);
            case CastCall c: return TypeText(c.DataType);
            case ConvertCall c: return TypeText(c.DataType);
            case TryCastCall c: return TypeText(c.DataType);
            case TryConvertCall c: return TypeText(c.DataType);
            case IntegerLiteral l: return long.TryParse(l.Value, out var v) && v is >= int.MinValue and <= int.MaxValue ? "int" : "bigint";
            case StringLiteral l: return l.IsNational ? "nvarchar_max" : "varchar_max";
            case NumericLiteral l: return "decimal_38_" + (l.Value.Contains('.') ? l.Value.Length - l.Value.IndexOf('.') - 1 : 0);
            case RealLiteral: return "float";
            case MoneyLiteral: return "money";
            case BinaryLiteral: return "varbinary_max";
            case ParenthesisExpression p: return TypeOf(p.Expression);
            case UnaryExpression u: return TypeOf(u.Expression);
            case ScalarSubquery q: return OutType(q.QueryExpression, 0, null);
            case SearchedCaseExpression c: return Widest(c.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(c.ElseExpression)));
            case SimpleCaseExpression c: return Widest(c.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(c.ElseExpression)));
            case CoalesceExpression c: return Widest(c.Expressions.Select(TypeOf));
            case NullIfExpression n: return TypeOf(n.FirstExpression);
            case IIfCall i: return TypeOf(i.ThenExpression) ?? TypeOf(i.ElseExpression);
            case BinaryExpression b:
                {
                    string l = TypeOf(b.FirstExpression), r = TypeOf(b.SecondExpression);
                    if (b.BinaryExpressionType == BinaryExpressionType.Subtract && IsDate(l)) return l;
                    if (IsStr(l) || IsStr(r)) return "nvarchar_max";
                    if (l == null || r == null) return l ?? r;
                    int il = Array.IndexOf(Prec, Split(l).n), ir = Array.IndexOf(Prec, Split(r).n);
                    return il < 0 ? r : ir < 0 ? l : il <= ir ? l : r;
                }
            case VariableReference vr: return s.VarType(vr.Name);
            case GlobalVariableExpression g: return g.Name.ToUpperInvariant() == "@@IDENTITY" ? "decimal_38_0" : g.Name.ToUpperInvariant() == "@@VERSION" ? "nvarchar_max" : "int";
            case LeftFunctionCall or RightFunctionCall: return "nvarchar_max";
            case ParameterlessCall p: return p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "datetime" : "nvarchar_128";
            case FunctionCall { CallTarget: not null } f:
                return s.Routine(f.FunctionName.Value) is FunctionStatementBody fn ? (fn.ReturnType as ScalarFunctionReturnType)?.DataType is { } rt ? TypeText(rt) : null
                    : f.FunctionName.Value.ToUpperInvariant() switch { "STINTERSECTS" or "STISVALID" => "bit", "ENVELOPEANGLE" or "STDISTANCE" => "float", "STASTEXT" => "nvarchar_max", _ => "geography" };
            case FunctionCall f:
                {
                    var p = f.Parameters;
                    string P(int i) => p.Count > i ? TypeOf(p[i]) : null;
                    return f.FunctionName.Value.ToUpperInvariant() switch
                    {
                        "COUNT" or "LEN" or "CHARINDEX" or "DATEDIFF" or "DATEPART" or "YEAR" or "MONTH" or "DAY" or "DATALENGTH" or "ISNUMERIC" or "OBJECT_ID" or "ASCII" or "UNICODE" or "SIGN" => "int",
                        "COUNT_BIG" or "ROW_NUMBER" or "RANK" or "DENSE_RANK" or "DATEDIFF_BIG" => "bigint",
                        "SUM" or "MIN" or "MAX" or "AVG" or "ABS" or "ROUND" or "FLOOR" or "CEILING" => P(0),
                        "ISNULL" => P(0) ?? P(1),
                        "GETDATE" or "GETUTCDATE" or "SYSDATETIME" or "SYSUTCDATETIME" => "datetime",
                        "DATEADD" => P(2) is { } t && Split(t).n.StartsWith("date") ? t : "datetime",
                        "EOMONTH" or "DATEFROMPARTS" => "date",
                        "SCOPE_IDENTITY" or "IDENT_CURRENT" => "decimal_38_0",
                        "NEWID" => "uniqueidentifier",
                        "COL_LENGTH" => "smallint",
                        "POWER" or "SQRT" or "LOG" or "EXP" or "RAND" or "SIN" or "COS" or "TAN" or "ASIN" or "ACOS" or "ATAN" or "ATN2" or "RADIANS" or "DEGREES" or "PI" or "SQUARE" => "float",
                        "SERVERPROPERTY" => null,
                        _ => "nvarchar_max"
                    };
                }
        }
        return null;
    }

    // The type of CASE/COALESCE: decimals take the largest scale of their branches (CASE ... THEN CAST(0 AS decimal(18))
    // ELSE a decimal(18,2) column END keeps its decimals), else the first type known.
    static string Widest(IEnumerable<string> types)
    {
        var known = types.Where(t => t != null).ToList();
        var dec = known.Where(t => Split(t).n is "decimal" or "numeric").ToList();
        return dec.Count > 0 && known.All(t => Split(t).n is "decimal" or "numeric" or "int" or "bigint" or "smallint" or "tinyint" or "bit")
            ? "decimal_38_" + dec.Max(t => int.TryParse(Split(t).b, out var x) ? x : 0) : known.FirstOrDefault();
    }

    string ColType(ColumnReferenceExpression c)
    {
        if (c.MultiPartIdentifier == null) return null;
        var ids = c.MultiPartIdentifier.Identifiers;
        var col = ids[^1].Value;
        if (ids.Count >= 2)
            return aliases.TryGetValue(ids[^2].Value, out var t) ? SourceType(t, col) : s.TargetType?.Invoke(col);
        // the tables of the innermost query that holds the column first, then the statement's others
        var q = specs.Where(x => x.FromClause != null && x.FirstTokenIndex <= c.FirstTokenIndex && c.LastTokenIndex <= x.LastTokenIndex).OrderBy(x => x.LastTokenIndex - x.FirstTokenIndex).FirstOrDefault();
        var own = q == null ? aliases.Values : aliases.Values.Where(t => t.FirstTokenIndex >= q.FromClause.FirstTokenIndex && t.LastTokenIndex <= q.FromClause.LastTokenIndex);
        foreach (var t in own.Concat(aliases.Values)) if (SourceType(t, col) is { } r) return r;
        return s.TargetType?.Invoke(col);
    }

    public string TypeByName(string col) => aliases.Values.Select(t => SourceType(t, col)).FirstOrDefault(t => t != null) ?? s.TargetType?.Invoke(col);

    string SourceType(TSqlFragment t, string col) => t switch
    {
        NamedTableReference n => s.ColumnType(n.SchemaObject.BaseIdentifier.Value, col),
        VariableTableReference v => s.ColumnType(v.Variable.Name.ToLowerInvariant(), col),
        QueryDerivedTable d when resolving.Add(d) => Resolved(d, OutType(d.QueryExpression, -1, col)), // not again while its own columns are looked up
        _ => null
    };

    readonly HashSet<TSqlFragment> resolving = new();
    string Resolved(TSqlFragment d, string type) { resolving.Remove(d); return type; }

    // Type of the output column at position i (or named col) of a query.
    public string OutType(QueryExpression q, int i, string col)
    {
        while (q is QueryParenthesisExpression p) q = p.QueryExpression;
        if (q is BinaryQueryExpression b) return OutType(b.FirstQueryExpression, i, col);
        if (q is not QuerySpecification qs) return null;
        if (i >= 0) return i < qs.SelectElements.Count && qs.SelectElements[i] is SelectScalarExpression x ? TypeOf(x.Expression) : null;
        foreach (var e in qs.SelectElements)
            if (e is SelectScalarExpression x && string.Equals(x.ColumnName?.Value ?? (x.Expression as ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers[^1].Value, col, StringComparison.OrdinalIgnoreCase))
                return TypeOf(x.Expression);
        return null;
    }

    // Names and types of a select list, or null when it holds a star.
    public List<(string name, string type)> Columns(IList<SelectElement> els)
    {
        if (els.Any(e => e is not SelectScalarExpression)) return null;
        return els.Cast<SelectScalarExpression>().Select(x => (x.ColumnName?.Value ?? (x.Expression as ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers[^1].Value ?? "", TypeOf(x.Expression))).ToList();
    }

    public static QuerySpecification First(QueryExpression q)
    {
        while (q is not QuerySpecification)
            q = q is BinaryQueryExpression b ? b.FirstQueryExpression : q is QueryParenthesisExpression p ? p.QueryExpression : null;
        return (QuerySpecification)q;
    }

    static string Target(TableReference t, out string name) { name = t is NamedTableReference n ? n.SchemaObject.BaseIdentifier.Value : (t as VariableTableReference)?.Variable.Name.ToLowerInvariant(); return Q(name); }

    // DML: returns the SQLite statement; OUTPUT becomes RETURNING.
    public string Dml(TSqlStatement st, out IList<SelectElement> output)
    {
        DataModificationSpecification spec = st switch { InsertStatement i => i.InsertSpecification, UpdateStatement u => u.UpdateSpecification, DeleteStatement d => d.DeleteSpecification, _ => null };
        output = spec.OutputClause?.SelectColumns ?? spec.OutputIntoClause?.SelectColumns;
        var ret = output == null ? "" : " RETURNING " + string.Join(", ", output.Select(e => e is SelectScalarExpression x ? Gen(x.Expression) + (x.ColumnName != null ? " AS " + Q(x.ColumnName.Value) : "") : "*"));
        var tgt = Target(spec.Target, out var tname);
        if (spec is InsertSpecification ins)
        {
            var cols = ins.Columns.Count > 0 ? " (" + string.Join(", ", ins.Columns.Select(c => Q(c.MultiPartIdentifier.Identifiers[^1].Value))) + ")" : "";
            var src = ins.InsertSource switch
            {
                ValuesInsertSource { IsDefaultValues: true } => " DEFAULT VALUES",
                ValuesInsertSource v => " VALUES " + string.Join(", ", v.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select((e, i) => i < ins.Columns.Count ? Val(tname, ins.Columns[i].MultiPartIdentifier.Identifiers[^1].Value, e) : Gen(e))) + ")")),
                SelectInsertSource si => " " + Gen(si.Select),
                _ => throw new SqlErr(50000, "INSERT ... EXEC is not supported by the SQL Server stand-in.")
            };
            return With((st as DataModificationStatement)?.WithCtesAndXmlNamespaces) + "INSERT INTO " + tgt + cols + src + ret;
        }
        var from = (spec as UpdateSpecification)?.FromClause ?? (spec as DeleteSpecification)?.FromClause;
        var where = (spec as UpdateSpecification)?.WhereClause ?? (spec as DeleteSpecification)?.WhereClause;
        string real = tgt, refn = tgt;
        if (from != null)
        {
            var nt = from.TableReferences.SelectMany(Tables).FirstOrDefault(n => string.Equals(n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value, tname, StringComparison.OrdinalIgnoreCase));
            if (nt != null) { real = Q(nt.SchemaObject.BaseIdentifier.Value); refn = Q(nt.Alias?.Value ?? nt.SchemaObject.BaseIdentifier.Value); }
        }
        string cond = where == null ? "" : Gen(where.SearchCondition);
        string sub = from == null && spec.TopRowFilter == null ? null
            : "rowid IN (SELECT " + refn + ".rowid FROM " + (from != null ? string.Join(", ", from.TableReferences.Select(Gen)) : real)
              + (cond != "" ? " WHERE " + cond : "") + (spec.TopRowFilter != null ? " LIMIT " + Gen(spec.TopRowFilter.Expression) : "") + ")";
        var w = sub != null ? " WHERE " + sub : cond != "" ? " WHERE " + cond : "";
        if (spec is UpdateSpecification { FromClause: not null, TopRowFilter: null })
        {
            w = " FROM " + string.Join(", ", from.TableReferences.Select(Gen)) + " WHERE \"__u\".rowid = " + refn + ".rowid" + (cond != "" ? " AND (" + cond + ")" : "");
            real += " AS \"__u\"";
        }
        if (spec is UpdateSpecification up)
            return With((st as DataModificationStatement)?.WithCtesAndXmlNamespaces) + "UPDATE " + real + " SET " + string.Join(", ", up.SetClauses.Cast<AssignmentSetClause>().Select(a =>
                Q(a.Column.MultiPartIdentifier.Identifiers[^1].Value) + " = " + (a.AssignmentKind == AssignmentKind.Equals ? "" : Q(a.Column.MultiPartIdentifier.Identifiers[^1].Value) + (a.AssignmentKind == AssignmentKind.AddEquals ? " + " : " - ")) + Val(real == tgt ? tname : null, a.Column.MultiPartIdentifier.Identifiers[^1].Value, a.NewValue))) + w + ret;
        return With((st as DataModificationStatement)?.WithCtesAndXmlNamespaces) + "DELETE FROM " + real + w + ret;
    }

    // A date written as text is stored in the form parameters are, so both compare equal, as datetimes do.
    string Val(string table, string col, ScalarExpression e) =>
        e is StringLiteral && (s.ColumnType(table, col) ?? "") is var t && (t.StartsWith("date") || t == "smalldatetime") ? "tsql_dt(" + Gen(e) + ")" : Gen(e);

    static IEnumerable<NamedTableReference> Tables(TableReference t) => t switch
    {
        NamedTableReference n => new[] { n },
        JoinTableReference j => Tables(j.FirstTableReference).Concat(Tables(j.SecondTableReference)),
        JoinParenthesisTableReference p => Tables(p.Join),
        _ => Array.Empty<NamedTableReference>()
    };

    // CREATE TABLE / DECLARE @t TABLE: declared types kept as SQLite column types.
    public string Table(string name, TableDefinition def, bool temp)
    {
        var pk = def.TableConstraints.OfType<UniqueConstraintDefinition>().FirstOrDefault(u => u.IsPrimaryKey)?.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers[^1].Value).ToList()
            ?? def.ColumnDefinitions.Where(c => c.Constraints.OfType<UniqueConstraintDefinition>().Any(u => u.IsPrimaryKey)).Select(c => c.ColumnIdentifier.Value).ToList();
        bool pkDone = false;
        var parts = new List<string>();
        foreach (var c in def.ColumnDefinitions)
        {
            var n = c.ColumnIdentifier.Value;
            if (c.ComputedColumnExpression != null) { parts.Add(Q(n) + " GENERATED ALWAYS AS (" + Gen(c.ComputedColumnExpression) + ") VIRTUAL"); continue; }
            var t = TypeText(c.DataType);
            if (c.IdentityOptions != null && (pk.Count == 0 || pk.Count == 1 && pk[0].Equals(n, StringComparison.OrdinalIgnoreCase)))
            {
                // The IDENTITY seed and increment are not carried over, so AUTOINCREMENT numbers
                // from 1 in steps of 1.
                parts.Add(Q(n) + " INTEGER PRIMARY KEY AUTOINCREMENT"); pkDone = true;
                if (Split(t).n != "int") s.Run1($"INSERT OR REPLACE INTO __tsql_types VALUES ({Lit(name)}, {Lit(n)}, {Lit(t)})");
                continue;
            }
            var sb = new StringBuilder(Q(n) + " " + t);
            if (c.Constraints.OfType<NullableConstraintDefinition>().Any(x => !x.Nullable)) sb.Append(" NOT NULL");
            var dflt = c.DefaultConstraint?.Expression ?? c.Constraints.OfType<DefaultConstraintDefinition>().FirstOrDefault()?.Expression;
            if (dflt != null) sb.Append(" DEFAULT (" + Gen(dflt) + ")");
            if (IsStr(t)) sb.Append(" COLLATE NOCASE");
            parts.Add(sb.ToString());
        }
        // Only primary keys and table-level UNIQUE constraints are written. CHECK, FOREIGN KEY and
        // column-level UNIQUE constraints are dropped, so none of them is enforced.
        if (!pkDone && pk.Count > 0) parts.Add("PRIMARY KEY (" + string.Join(", ", pk.Select(Q)) + ")");
        foreach (var u in def.TableConstraints.OfType<UniqueConstraintDefinition>().Where(u => !u.IsPrimaryKey))
            parts.Add("UNIQUE (" + string.Join(", ", u.Columns.Select(c => Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value))) + ")");
        return "CREATE " + (temp ? "TEMP " : "") + "TABLE " + Q(name) + " (" + string.Join(", ", parts) + ")";
    }
}
