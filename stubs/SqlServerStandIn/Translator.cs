// Stand-in for Microsoft SQL Server for tries and tests: turns parsed T-SQL queries and expressions
// into SQLite SQL. Variables become SQLite parameters; session values (@@ROWCOUNT and the like) are
// written in as literals, since every statement is translated right before it runs.
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Translator
{
    readonly Session _s;
    readonly Scope _scope;
    public readonly Dictionary<string, object> Parameters = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>Column types of the table that INSERTED and DELETED stand for in an OUTPUT clause.</summary>
    public TableInfo OutputTable;

    public Translator(Session s, Scope scope) { _s = s; _scope = scope; }

    /// <summary>Quotes an identifier with backticks, which SQLite never reads as a string when the name is unknown.</summary>
    public static string Q(string name) => "`" + name.Replace("`", "``") + "`";
    static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    static SqlError Unsupported(TSqlFragment f) =>
        new(40000, $"The SQL Server stand-in does not support {f.GetType().Name} (line {f.StartLine}).");

    // ---------------------------------------------------------------- queries

    public string Select(SelectStatement st) => Ctes(st.WithCtesAndXmlNamespaces) + Query(st.QueryExpression);

    public string Ctes(WithCtesAndXmlNamespaces w)
    {
        if (w == null || w.CommonTableExpressions.Count == 0) return "";
        return "WITH " + string.Join(", ", w.CommonTableExpressions.Select(c =>
            Q(c.ExpressionName.Value) + (c.Columns.Count > 0 ? "(" + string.Join(", ", c.Columns.Select(x => Q(x.Value))) + ")" : "")
            + " AS (" + Query(c.QueryExpression) + ")")) + " ";
    }

    public string Query(QueryExpression q, bool operand = false)
    {
        switch (q)
        {
            case QuerySpecification qs:
                {
                    var sql = Spec(qs);
                    return operand && (qs.OrderByClause != null || qs.TopRowFilter != null) ? "SELECT * FROM (" + sql + ")" : sql;
                }
            case QueryParenthesisExpression p:
                return operand ? "SELECT * FROM (" + Query(p.QueryExpression) + ")" : Query(p.QueryExpression);
            case BinaryQueryExpression b:
                {
                    string op = b.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => b.All ? " UNION ALL " : " UNION ",
                        BinaryQueryExpressionType.Except => " EXCEPT ",
                        _ => " INTERSECT "
                    };
                    var sql = Query(b.FirstQueryExpression, true) + op + Query(b.SecondQueryExpression, true);
                    return sql + OrderBy(b.OrderByClause) + Offset(b.OffsetClause, null);
                }
        }
        throw Unsupported(q);
    }

    string Spec(QuerySpecification q)
    {
        var sb = new StringBuilder("SELECT ");
        if (q.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
        sb.Append(string.Join(", ", q.SelectElements.Select(SelectElement)));
        if (q.FromClause != null) sb.Append(" FROM ").Append(string.Join(", ", q.FromClause.TableReferences.Select(Table)));
        if (q.WhereClause != null) sb.Append(" WHERE ").Append(Bool(q.WhereClause.SearchCondition));
        if (q.GroupByClause != null)
            sb.Append(" GROUP BY ").Append(string.Join(", ", q.GroupByClause.GroupingSpecifications.Select(g =>
                g is ExpressionGroupingSpecification e ? Expr(e.Expression) : throw Unsupported(g))));
        if (q.HavingClause != null) sb.Append(" HAVING ").Append(Bool(q.HavingClause.SearchCondition));
        sb.Append(OrderBy(q.OrderByClause));
        sb.Append(Offset(q.OffsetClause, q.TopRowFilter));
        return sb.ToString();
    }

    string OrderBy(OrderByClause o) => o == null ? "" :
        " ORDER BY " + string.Join(", ", o.OrderByElements.Select(e => Expr(e.Expression) + (e.SortOrder == SortOrder.Descending ? " DESC" : "")));

    string Offset(OffsetClause o, TopRowFilter top)
    {
        if (o != null) return " LIMIT " + (o.FetchExpression != null ? Expr(o.FetchExpression) : "-1") + " OFFSET " + Expr(o.OffsetExpression);
        // TOP PERCENT and WITH TIES are never read, so TOP 10 PERCENT keeps ten rows here, unlike
        // SQL Server, which keeps ten percent of them and, with WITH TIES, also keeps rows that
        // tie with the last one.
        return top != null ? " LIMIT " + Expr(top.Expression) : "";
    }

    public string Top(TopRowFilter top) => top == null ? "" : " LIMIT " + Expr(top.Expression);

    string SelectElement(SelectElement e) => e switch
    {
        SelectStarExpression s => s.Qualifier == null ? "*" : Q(s.Qualifier.Identifiers.Last().Value) + ".*",
        SelectScalarExpression s => Expr(s.Expression) + (s.ColumnName != null ? " AS " + Q(s.ColumnName.Value) : AliasOf(s.Expression)),
        SelectSetVariable v => Expr(v.Expression),
        _ => throw Unsupported(e)
    };

    /// <summary>SQL Server names a plain column result after the column; SQLite would too, but not through a function.</summary>
    static string AliasOf(ScalarExpression e) =>
        e is ColumnReferenceExpression c && c.MultiPartIdentifier != null ? " AS " + Q(c.MultiPartIdentifier.Identifiers.Last().Value) : "";

    public string Table(TableReference t)
    {
        switch (t)
        {
            case NamedTableReference n:
                {
                    var name = _s.TableName(n.SchemaObject, _scope);
                    return name + (n.Alias != null ? " AS " + Q(n.Alias.Value) : " AS " + Q(n.SchemaObject.BaseIdentifier.Value));
                }
            case VariableTableReference v:
                return Q(_s.TableVariable(v.Variable.Name, _scope).SqliteName) + " AS " + Q(v.Alias?.Value ?? v.Variable.Name);
            case QualifiedJoin j:
                {
                    string kind = j.QualifiedJoinType switch
                    {
                        QualifiedJoinType.LeftOuter => " LEFT JOIN ",
                        QualifiedJoinType.RightOuter => " RIGHT JOIN ",
                        QualifiedJoinType.FullOuter => " FULL JOIN ",
                        _ => " INNER JOIN "
                    };
                    return Table(j.FirstTableReference) + kind + Table(j.SecondTableReference) + " ON " + Bool(j.SearchCondition);
                }
            // CROSS APPLY and OUTER APPLY, which SQL Server runs, fall through to the throw below.
            case UnqualifiedJoin u when u.UnqualifiedJoinType == UnqualifiedJoinType.CrossJoin:
                return Table(u.FirstTableReference) + " CROSS JOIN " + Table(u.SecondTableReference);
            case JoinParenthesisTableReference p:
                return "(" + Table(p.Join) + ")";
            case QueryDerivedTable d:
                return "(" + Query(d.QueryExpression) + ") AS " + Q(d.Alias.Value);
            case InlineDerivedTable i:
                {
                    var cols = i.Columns.Select(c => c.Value).ToList();
                    var rows = i.RowValues.Select(r => "SELECT " + string.Join(", ", r.ColumnValues.Select((v, k) => Expr(v) + " AS " + Q(cols[k]))));
                    return "(" + string.Join(" UNION ALL ", rows) + ") AS " + Q(i.Alias.Value);
                }
        }
        throw Unsupported(t);
    }

    // ---------------------------------------------------------------- expressions

    public string Expr(ScalarExpression e)
    {
        switch (e)
        {
            case null: return "NULL";
            case ColumnReferenceExpression c:
                if (c.ColumnType == ColumnType.Wildcard) return "*";
                if (c.MultiPartIdentifier == null) throw Unsupported(c);
                {
                    var ids = c.MultiPartIdentifier.Identifiers;
                    return ids.Count == 1 ? Q(ids[0].Value) : Q(ids[^2].Value) + "." + Q(ids[^1].Value);
                }
            case IntegerLiteral i: return i.Value;
            case NumericLiteral n: return n.Value.StartsWith('.') ? "0" + n.Value : n.Value;
            case RealLiteral r: return r.Value;
            case MoneyLiteral m: return m.Value.TrimStart('$');
            case StringLiteral s: return Lit(s.Value);
            case NullLiteral: return "NULL";
            case BinaryLiteral b: return "X'" + (b.Value.Length > 2 ? b.Value[2..] : "") + (b.Value.Length % 2 == 1 ? "0" : "") + "'";
            case DefaultLiteral: return "DEFAULT";
            case VariableReference v: return Param(v.Name);
            case GlobalVariableExpression g: return Global(g.Name);
            case ParenthesisExpression p: return "(" + Expr(p.Expression) + ")";
            case UnaryExpression u:
                return (u.UnaryExpressionType switch { UnaryExpressionType.Negative => "-", UnaryExpressionType.BitwiseNot => "~", _ => "" }) + Expr(u.Expression);
            case BinaryExpression b:
                {
                    string l = Expr(b.FirstExpression), r = Expr(b.SecondExpression);
                    switch (b.BinaryExpressionType)
                    {
                        case BinaryExpressionType.Add:
                            {
                                var lt = StaticType(b.FirstExpression); var rt = StaticType(b.SecondExpression);
                                if (lt?.IsString == true || rt?.IsString == true) return "(" + l + " || " + r + ")";
                                if (IsNumber(lt) && IsNumber(rt)) return "(" + l + " + " + r + ")";
                                return "TADD(" + l + ", " + r + ")";
                            }
                        case BinaryExpressionType.Subtract: return "(" + l + " - " + r + ")";
                        case BinaryExpressionType.Multiply: return "(" + l + " * " + r + ")";
                        case BinaryExpressionType.Divide: return "TDIV(" + l + ", " + r + ")";
                        case BinaryExpressionType.Modulo: return "(" + l + " % " + r + ")";
                        case BinaryExpressionType.BitwiseAnd: return "(" + l + " & " + r + ")";
                        case BinaryExpressionType.BitwiseOr: return "(" + l + " | " + r + ")";
                        default: return "((" + l + " | " + r + ") - (" + l + " & " + r + "))";
                    }
                }
            case SearchedCaseExpression c:
                return "CASE" + string.Concat(c.WhenClauses.Select(w => " WHEN " + Bool(w.WhenExpression) + " THEN " + Expr(w.ThenExpression)))
                    + (c.ElseExpression != null ? " ELSE " + Expr(c.ElseExpression) : "") + " END";
            case SimpleCaseExpression c:
                return "CASE " + Expr(c.InputExpression) + string.Concat(c.WhenClauses.Select(w => " WHEN " + Expr(w.WhenExpression) + " THEN " + Expr(w.ThenExpression)))
                    + (c.ElseExpression != null ? " ELSE " + Expr(c.ElseExpression) : "") + " END";
            case CoalesceExpression c: return "COALESCE(" + string.Join(", ", c.Expressions.Select(Expr)) + ")";
            case NullIfExpression n: return "NULLIF(" + Expr(n.FirstExpression) + ", " + Expr(n.SecondExpression) + ")";
            case IIfCall i: return "CASE WHEN " + Bool(i.Predicate) + " THEN " + Expr(i.ThenExpression) + " ELSE " + Expr(i.ElseExpression) + " END";
            case ScalarSubquery s: return "(" + Query(s.QueryExpression) + ")";
            case CastCall c: return "TCONVERT(" + Lit(TypeOf(c.DataType).Declaration) + ", " + Expr(c.Parameter) + ", NULL)";
            case TryCastCall c: return "TRYCONVERT(" + Lit(TypeOf(c.DataType).Declaration) + ", " + Expr(c.Parameter) + ", NULL)";
            case ConvertCall c: return "TCONVERT(" + Lit(TypeOf(c.DataType).Declaration) + ", " + Expr(c.Parameter) + ", " + (c.Style != null ? Expr(c.Style) : "NULL") + ")";
            case TryConvertCall c: return "TRYCONVERT(" + Lit(TypeOf(c.DataType).Declaration) + ", " + Expr(c.Parameter) + ", " + (c.Style != null ? Expr(c.Style) : "NULL") + ")";
            case LeftFunctionCall f: return "TLEFT(" + string.Join(", ", f.Parameters.Select(Expr)) + ")";
            case RightFunctionCall f: return "TRIGHT(" + string.Join(", ", f.Parameters.Select(Expr)) + ")";
            case ParameterlessCall p:
                // CURRENT_USER, SESSION_USER, SYSTEM_USER and USER all give the fixed 'dbo' here,
                // whereas SQL Server gives the name of the caller.
                return p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "GETDATE()" : Lit("dbo");
            case FunctionCall f: return Function(f);
        }
        throw Unsupported(e);
    }

    static bool IsNumber(SqlType t) => t != null && (t.IsInteger || t.Name is "bit" or "float" or "real" or "decimal" or "numeric" or "money" or "smallmoney");

    public string Param(string name)
    {
        var v = _s.Variable(name, _scope);
        string p = "@v_" + name.TrimStart('@').ToLowerInvariant();
        Parameters[p] = v.Value ?? DBNull.Value;
        return p;
    }

    string Global(string name)
    {
        // @@FETCH_STATUS is always -1 here, while SQL Server gives 0 after a fetch that returned a
        // row. @@VERSION and @@SERVERNAME are fixed text. Any other global, such as @@LANGUAGE,
        // which SQL Server knows, is reported as an undeclared variable.
        object v = name.ToUpperInvariant() switch
        {
            "@@ROWCOUNT" => _s.RowCount,
            "@@IDENTITY" => _s.Identity,
            "@@ERROR" => _s.ErrorNumber,
            "@@TRANCOUNT" => _s.TranCount,
            "@@SPID" => _s.Spid,
            "@@FETCH_STATUS" => -1,
            "@@VERSION" => "Microsoft SQL Server stand-in",
            "@@SERVERNAME" => "STANDIN",
            _ => throw new SqlError(137, $"Must declare the scalar variable \"{name}\".", 15)
        };
        return LitOf(v);
    }

    public static string LitOf(object v) => v switch
    {
        null or DBNull => "NULL",
        string s => Lit(s),
        double d => d.ToString("R", CultureInfo.InvariantCulture),
        byte[] b => "X'" + Convert.ToHexString(b) + "'",
        _ => Convert.ToString(SqlType.ToStore(v), CultureInfo.InvariantCulture)
    };

    string Function(FunctionCall f)
    {
        string name = f.FunctionName.Value.ToUpperInvariant();
        var args = f.Parameters;
        string A(int i) => Expr(args[i]);
        string All() => string.Join(", ", args.Select(Expr));
        string Part() => Lit(args[0] is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers.Last().Value.ToLowerInvariant() : ((Literal)args[0]).Value.ToLowerInvariant());
        if (f.CallTarget != null && name is not ("NEWID" or "GETDATE"))
        {
            if (_s.Db.Functions.ContainsKey(name)) return _s.Db.ScalarFunctionCall(name, All());
        }
        string over = f.OverClause == null ? "" : " OVER (" +
            (f.OverClause.Partitions.Count > 0 ? "PARTITION BY " + string.Join(", ", f.OverClause.Partitions.Select(Expr)) : "") +
            OrderBy(f.OverClause.OrderByClause) + ")";
        string distinct = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
        switch (name)
        {
            case "ISNULL": return "IFNULL(" + All() + ")";
            case "SUBSTRING": return "SUBSTR(" + All() + ")";
            case "COUNT_BIG": return "COUNT(" + distinct + All() + ")" + over;
            case "STRING_AGG": return "GROUP_CONCAT(" + All() + ")";
            case "DATEADD": return "DATEADD(" + Part() + ", " + A(1) + ", " + A(2) + ")";
            case "DATEDIFF": return "DATEDIFF(" + Part() + ", " + A(1) + ", " + A(2) + ")";
            case "DATEPART": return "DATEPART(" + Part() + ", " + A(1) + ")";
            case "DATENAME": return "DATENAME(" + Part() + ", " + A(1) + ")";
            case "YEAR": case "MONTH": case "DAY": return "DATEPART(" + Lit(name.ToLowerInvariant()) + ", " + A(0) + ")";
            case "SCOPE_IDENTITY": return LitOf(_s.ScopeIdentity(_scope));
            case "NEWSEQUENTIALID": return "NEWID()";
            case "SYSDATETIME": case "CURRENT_TIMESTAMP": return "GETDATE()";
            case "SYSUTCDATETIME": return "GETUTCDATE()";
            case "ERROR_MESSAGE": return LitOf(_s.CaughtError?.Message);
            case "ERROR_NUMBER": return LitOf(_s.CaughtError?.Number);
            case "ERROR_SEVERITY": return LitOf(_s.CaughtError?.Class);
            case "ERROR_STATE": return LitOf(_s.CaughtError?.State);
            case "ERROR_LINE": return LitOf(_s.CaughtError?.Line);
            case "ERROR_PROCEDURE": return LitOf(_s.CaughtError?.Procedure);
            // The argument of DB_NAME is ignored, so DB_NAME(id) gives the session's database name
            // for any id, unlike SQL Server.
            case "DB_NAME": return Lit(_s.DatabaseName);
            // Schema ids other than 1 to 4 give NULL here, while SQL Server gives the name of the
            // user schema with that id.
            case "SCHEMA_NAME": return args.Count == 0 ? Lit("dbo") : "(CASE " + A(0) + " WHEN 1 THEN 'dbo' WHEN 2 THEN 'guest' WHEN 3 THEN 'INFORMATION_SCHEMA' WHEN 4 THEN 'sys' END)";
            // Any argument is ignored, so USER_NAME(id) or SUSER_SNAME(sid) gives the session's
            // user name rather than the name for that id.
            case "SUSER_SNAME": case "SUSER_NAME": case "USER_NAME": case "SYSTEM_USER": return Lit(_s.UserName);
            case "HOST_NAME": return Lit(Environment.MachineName);
            // SQL Server gives the application name that the connection set; this always gives an
            // empty string.
            case "APP_NAME": return Lit("");
        }
        return name + "(" + distinct + All() + ")" + over;
    }

    // ---------------------------------------------------------------- conditions

    public string Bool(BooleanExpression b)
    {
        switch (b)
        {
            case BooleanComparisonExpression c:
                {
                    string op = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => " = ",
                        BooleanComparisonType.GreaterThan => " > ",
                        BooleanComparisonType.LessThan => " < ",
                        BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => " >= ",
                        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => " <= ",
                        _ => " <> "
                    };
                    return Expr(c.FirstExpression) + op + Expr(c.SecondExpression);
                }
            case BooleanBinaryExpression bb:
                return "(" + Bool(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression) + ")";
            case BooleanNotExpression n: return "NOT (" + Bool(n.Expression) + ")";
            case BooleanParenthesisExpression p: return "(" + Bool(p.Expression) + ")";
            case BooleanIsNullExpression n: return Expr(n.Expression) + (n.IsNot ? " IS NOT NULL" : " IS NULL");
            case InPredicate i:
                return Expr(i.Expression) + (i.NotDefined ? " NOT IN (" : " IN (") +
                    (i.Subquery != null ? Query(i.Subquery.QueryExpression) : string.Join(", ", i.Values.Select(Expr))) + ")";
            case LikePredicate l:
                return Expr(l.FirstExpression) + (l.NotDefined ? " NOT LIKE " : " LIKE ") + Expr(l.SecondExpression)
                    + (l.EscapeExpression != null ? " ESCAPE " + Expr(l.EscapeExpression) : "");
            case ExistsPredicate x: return "EXISTS (" + Query(x.Subquery.QueryExpression) + ")";
            case BooleanTernaryExpression t:
                return Expr(t.FirstExpression) + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
                    + Expr(t.SecondExpression) + " AND " + Expr(t.ThirdExpression);
        }
        throw Unsupported(b);
    }

    // ---------------------------------------------------------------- types

    public static SqlType TypeOf(DataTypeReference d)
    {
        if (d is SqlDataTypeReference s)
        {
            var name = s.SqlDataTypeOption.ToString().ToLowerInvariant();
            if (name == "timestamp" || name == "rowversion") return SqlType.Of("timestamp", 8);
            var t = SqlType.Parse(name);
            var ps = s.Parameters;
            // A character type written with no length gets 30 here. SQL Server uses 30 only in
            // CAST and CONVERT, and gives a length of 1 to a declaration such as DECLARE @x
            // varchar.
            if (ps.Count > 0)
            {
                if (ps[0] is MaxLiteral) t.Length = -1;
                else if (name is "decimal" or "numeric")
                {
                    t.Precision = byte.Parse(ps[0].Value);
                    t.Scale = ps.Count > 1 ? byte.Parse(ps[1].Value) : (byte)0;
                }
                else if (name is not ("datetime2" or "time" or "datetimeoffset" or "float")) t.Length = int.Parse(ps[0].Value);
            }
            else if (name is "varchar" or "nvarchar" or "char" or "nchar") t.Length = 30;
            return t;
        }
        if (d is XmlDataTypeReference) return SqlType.Of("nvarchar", -1);
        var n = d.Name.BaseIdentifier.Value.ToLowerInvariant();
        return n switch
        {
            "sysname" => SqlType.Of("nvarchar", 128),
            "rowversion" or "timestamp" => SqlType.Of("timestamp", 8),
            _ => new SqlType { Name = "table", TableTypeName = n }
        };
    }

    /// <summary>What the result of an expression is known to be before it runs, when that can be told.</summary>
    public SqlType StaticType(ScalarExpression e)
    {
        switch (e)
        {
            case StringLiteral s: return SqlType.Of(s.IsNational ? "nvarchar" : "varchar", Math.Max(1, s.Value.Length));
            case IntegerLiteral: return SqlType.Of("int");
            // Every numeric literal is typed decimal(18,4) here. SQL Server sizes the type to the
            // digits written, so 1.5 is numeric(2,1) there.
            case NumericLiteral: return SqlType.Of("decimal", 0, 18, 4);
            case VariableReference v: return _s.Variable(v.Name, _scope).Type;
            case ParenthesisExpression p: return StaticType(p.Expression);
            case CastCall c: return TypeOf(c.DataType);
            case ConvertCall c: return TypeOf(c.DataType);
            case TryCastCall c: return TypeOf(c.DataType);
            case TryConvertCall c: return TypeOf(c.DataType);
            case LeftFunctionCall or RightFunctionCall: return SqlType.Of("nvarchar", 4000);
            case ScalarSubquery sq when sq.QueryExpression is QuerySpecification qs && qs.SelectElements.Count == 1 && qs.SelectElements[0] is SelectScalarExpression se:
                return StaticType(se.Expression);
            case SearchedCaseExpression c: return c.WhenClauses.Select(w => StaticType(w.ThenExpression)).FirstOrDefault(t => t != null) ?? StaticType(c.ElseExpression);
            case SimpleCaseExpression c: return c.WhenClauses.Select(w => StaticType(w.ThenExpression)).FirstOrDefault(t => t != null) ?? StaticType(c.ElseExpression);
            case CoalesceExpression c: return c.Expressions.Select(StaticType).FirstOrDefault(t => t != null);
            case IIfCall i: return StaticType(i.ThenExpression) ?? StaticType(i.ElseExpression);
            case ColumnReferenceExpression c when OutputTable != null && c.MultiPartIdentifier?.Identifiers.Count == 2
                && c.MultiPartIdentifier.Identifiers[0].Value.ToLowerInvariant() is "inserted" or "deleted":
                return OutputTable.Col(c.MultiPartIdentifier.Identifiers[1].Value)?.Type;
            case BinaryExpression b:
                {
                    var l = StaticType(b.FirstExpression); var r = StaticType(b.SecondExpression);
                    if (b.BinaryExpressionType == BinaryExpressionType.Add && (l?.IsString == true || r?.IsString == true)) return SqlType.Of("nvarchar", 4000);
                    if (l?.IsInteger == true && r?.IsInteger == true) return SqlType.Of(l.Name == "bigint" || r.Name == "bigint" ? "bigint" : "int");
                    return null;
                }
            case FunctionCall f:
                switch (f.FunctionName.Value.ToUpperInvariant())
                {
                    case "GETDATE": case "GETUTCDATE": case "SYSDATETIME": case "SYSUTCDATETIME": case "DATEADD": return SqlType.Of("datetime");
                    case "NEWID": case "NEWSEQUENTIALID": return SqlType.Of("uniqueidentifier");
                    case "COUNT": case "DATEDIFF": case "DATEPART": case "LEN": case "CHARINDEX": case "YEAR": case "MONTH": case "DAY":
                    case "RANK": case "DENSE_RANK": case "ERROR_NUMBER": case "DATALENGTH": case "ISNUMERIC": return SqlType.Of("int");
                    case "COUNT_BIG": case "ROW_NUMBER": return SqlType.Of("bigint");
                    case "ISNULL": case "MAX": case "MIN": case "ABS": case "SUM": return f.Parameters.Count > 0 ? StaticType(f.Parameters[0]) : null;
                    case "SCOPE_IDENTITY": case "IDENT_CURRENT": return SqlType.Of("decimal", 0, 38, 0);
                    case "UPPER": case "LOWER": case "LTRIM": case "RTRIM": case "TRIM": case "SUBSTRING": case "REPLACE": case "STUFF":
                    case "CONCAT": case "DATENAME": case "ERROR_MESSAGE": case "REPLICATE": case "SPACE": case "STR": case "DB_NAME":
                    case "SUSER_SNAME": case "STRING_AGG": return SqlType.Of("nvarchar", 4000);
                    case "SCHEMA_NAME": return SqlType.Of("nvarchar", 128);
                }
                if (_s.Db.Functions.TryGetValue(f.FunctionName.Value.ToUpperInvariant(), out var fn)) return fn.ReturnType;
                return null;
            case GlobalVariableExpression g:
                return g.Name.ToUpperInvariant() is "@@IDENTITY" ? SqlType.Of("decimal", 0, 38, 0) : g.Name.ToUpperInvariant() is "@@VERSION" or "@@SERVERNAME" ? SqlType.Of("nvarchar", 128) : SqlType.Of("int");
        }
        return null;
    }
}
