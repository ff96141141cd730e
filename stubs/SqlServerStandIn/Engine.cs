// Stand-in for Microsoft SQL Server for tries and tests: runs T-SQL batches, stored procedures and their
// bodies statement by statement (control flow, variables, transactions, errors here; queries and data
// changes translated to SQLite).
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Variable
{
    public SqlType Type;
    public object Value = DBNull.Value;   // stored form, as SQLite keeps it
    public TableInfo Table;               // table variables and table-valued parameters
}

sealed class Scope
{
    public readonly Dictionary<string, Variable> Vars = new(StringComparer.OrdinalIgnoreCase);
    public readonly List<TableInfo> Owned = new();
    public bool InProc;
    public string Proc = "";
    public object ScopeIdentity;
    public int Return;
    public object ReturnObject = DBNull.Value;   // what a scalar function returns
}

enum Flow { Next, Break, Continue, Return }

/// <summary>Ends the batch after an error that SQL Server treats so (THROW); already reported.</summary>
sealed class BatchAborted : Exception { }

/// <summary>A result set: its columns and rows in stored form.</summary>
sealed class Result
{
    public List<ResultColumn> Columns = new();
    public List<object[]> Rows = new();
}

sealed partial class Session
{
    public readonly Database Db;
    public readonly int Spid;
    public string DatabaseName = "master", UserName = "sa";
    public long RowCount;
    public object Identity;
    public int ErrorNumber, TranCount;
    public SqlError CaughtError;
    public bool NoCount, FmtOnly, Browse;
    public bool HadError;
    readonly Dictionary<string, TableInfo> _temps = new(StringComparer.OrdinalIgnoreCase);
    int _tryDepth, _names;
    List<Result> _capture;
    public readonly TdsWriter W;
    static readonly TSql160Parser Parser = new(true);

    public Session(Database db, int spid, TdsWriter w) { Db = db; Spid = spid; W = w; }

    // ---------------------------------------------------------------- names

    public TableInfo TempTable(string name) => _temps.TryGetValue(name, out var t) ? t : null;

    /// <summary>The quoted SQLite name of a table, view, #temp table or CTE named in a query.</summary>
    public string TableName(SchemaObjectName n, Scope sc)
    {
        var name = n.BaseIdentifier.Value;
        if (name.StartsWith('#'))
            return Translator.Q(TempTable(name)?.SqliteName ?? throw new SqlError(208, $"Invalid object name '{name}'."));
        if (n.DatabaseIdentifier?.Value.Equals("msdb", StringComparison.OrdinalIgnoreCase) == true)
            return "`msdb`." + Translator.Q(name);
        if (n.SchemaIdentifier?.Value.Equals("sys", StringComparison.OrdinalIgnoreCase) == true)
            return CatalogView(name);
        if (n.SchemaIdentifier?.Value.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) == true)
            throw new SqlError(40000, $"The SQL Server stand-in has no catalog view {n.SchemaIdentifier.Value}.{name}.");
        // The schema name is ignored, so dbo.T and other.T are the same table here, while SQL
        // Server keeps them apart.
        return Translator.Q(Db.Tables.TryGetValue(name, out var t) ? t.SqliteName : name);
    }

    public Variable Variable(string name, Scope sc) =>
        sc.Vars.TryGetValue(name, out var v) ? v : throw new SqlError(137, $"Must declare the scalar variable \"{name}\".", 15);

    public TableInfo TableVariable(string name, Scope sc) =>
        Variable(name, sc).Table ?? throw new SqlError(1087, $"Must declare the table variable \"{name}\".", 15);

    TableInfo Target(TableReference t, Scope sc)
    {
        switch (t)
        {
            case VariableTableReference v: return TableVariable(v.Variable.Name, sc);
            case NamedTableReference n:
                {
                    var name = n.SchemaObject.BaseIdentifier.Value;
                    return Db.Find(name) ?? throw new SqlError(208, $"Invalid object name '{name}'.");
                }
        }
        throw new SqlError(40000, $"The SQL Server stand-in does not support {t.GetType().Name} as a target.");
    }

    public object ScopeIdentity(Scope sc) => sc.ScopeIdentity;

    // ---------------------------------------------------------------- running SQLite

    SqliteCommand Command(string sql, Translator tr)
    {
        var cmd = Db.Conn.CreateCommand();
        cmd.CommandText = sql;
        if (tr != null)
            foreach (var p in tr.Parameters) cmd.Parameters.AddWithValue(p.Key, p.Value ?? DBNull.Value);
        if (Program.Verbose) Console.WriteLine($"  [{Spid}] sqlite: {sql}");
        return cmd;
    }

    int NonQuery(string sql, Translator tr = null)
    {
        using var cmd = Command(sql, tr);
        try { return cmd.ExecuteNonQuery(); }
        catch (SqliteException e) { throw Map(e); }
    }

    object Scalar(string sql, Translator tr = null)
    {
        using var cmd = Command(sql, tr);
        try { var v = cmd.ExecuteScalar(); return v ?? DBNull.Value; }
        catch (SqliteException e) { throw Map(e); }
    }

    /// <summary>SQLite's complaint as the SQL Server error that the callers expect.</summary>
    Exception Map(SqliteException e)
    {
        var m = e.Message;
        if (SqlError.Last != null && m.Contains(SqlError.Last.Message)) return SqlError.Last;   // thrown in a function SQLite called
        Match x;
        if ((x = Regex.Match(m, "no such table: (?:\\w+\\.)?([^\\s']+)")).Success) return new SqlError(208, $"Invalid object name '{x.Groups[1].Value}'.");
        if ((x = Regex.Match(m, "no such column: ([^\\s']+)")).Success) return new SqlError(207, $"Invalid column name '{x.Groups[1].Value.Split('.').Last().Trim('"', '`')}'.");
        if ((x = Regex.Match(m, "NOT NULL constraint failed: ([^.]+)\\.([^\\s']+)")).Success)
            return new SqlError(515, $"Cannot insert the value NULL into column '{x.Groups[2].Value}', table '{Display(x.Groups[1].Value)}'; column does not allow nulls. INSERT fails.");
        if ((x = Regex.Match(m, "UNIQUE constraint failed: ([^.]+)\\.")).Success)
        {
            var t = Display(x.Groups[1].Value);
            // The constraint name is made up as PK_ plus the table name, and the schema is always
            // given as dbo. SQL Server reports the key's real name and schema, and for a unique
            // index it names the index and the duplicate value.
            return m.Contains("PRIMARY KEY") || Db.BySqlite.TryGetValue(x.Groups[1].Value, out var ti) && ti.PrimaryKey.Any(k => m.Contains("." + k))
                ? new SqlError(2627, $"Violation of PRIMARY KEY constraint 'PK_{t}'. Cannot insert duplicate key in object 'dbo.{t}'.", 14)
                : new SqlError(2601, $"Cannot insert duplicate key row in object 'dbo.{t}' with unique index.", 14);
        }
        // This message names no constraint, table or column, unlike SQL Server's message for error
        // 547.
        if (m.Contains("FOREIGN KEY")) return new SqlError(547, "The statement conflicted with a FOREIGN KEY constraint.");
        if (m.Contains("syntax error")) return new SqlError(102, "Incorrect syntax: " + m, 15);
        return new SqlError(40001, m);
    }

    string Display(string sqliteName) => Db.BySqlite.TryGetValue(sqliteName, out var t) ? t.Name : sqliteName;

    static readonly HashSet<string> Generic = new(StringComparer.OrdinalIgnoreCase) { "", "BLOB", "INTEGER", "REAL", "TEXT", "NUMERIC" };
    static readonly Regex GuidText = new("^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}$");
    static readonly Regex DateText = new(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");

    /// <summary>Runs a query and works out the T-SQL type and key information of each column.</summary>
    Result Query(string sql, Translator tr, IList<SqlType> staticTypes)
    {
        var res = new Result();
        using var cmd = Command(sql, tr);
        try
        {
            using var r = cmd.ExecuteReader();
            var schema = r.GetSchemaTable();
            while (r.Read())
            {
                var vals = new object[r.FieldCount];
                r.GetValues(vals);
                res.Rows.Add(vals);
            }
            var baseTables = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < r.FieldCount; i++)
            {
                var row = schema.Rows[i];
                string bt = row["BaseTableName"] as string, bc = row["BaseColumnName"] as string;
                string decl = row["DataTypeName"] as string ?? "";
                var col = new ResultColumn { Name = r.GetName(i) };
                if (!string.IsNullOrEmpty(bt) && Db.BySqlite.TryGetValue(bt, out var ti) && ti.Col(bc) is { } ci)
                {
                    col.Type = ci.Type; col.Nullable = ci.Nullable; col.Identity = ci.Identity; col.ReadOnly = ci.ReadOnly;
                    col.BaseTable = ti.Temp ? null : ti.Name; col.BaseColumn = ci.Name;
                    baseTables.Add(ti.Name);
                }
                else
                {
                    col.ReadOnly = true;
                    col.Type = !Generic.Contains(decl) ? SqlType.Parse(decl)
                        : (staticTypes != null && i < staticTypes.Count ? staticTypes[i] : null) ?? Infer(res.Rows, i);
                }
                if (col.Type.Name == "table") col.Type = SqlType.Of("nvarchar", 4000);
                res.Columns.Add(col);
            }
            for (int i = 0; i < res.Columns.Count; i++)
                if (baseTables.Count != 1 || res.Rows.Any(v => v[i] is DBNull)) res.Columns[i].Nullable = true;
            if (baseTables.Count == 1 && Db.Tables.TryGetValue(baseTables.First(), out var only) && only.PrimaryKey.Count > 0
                && only.PrimaryKey.All(k => res.Columns.Any(c => k.Equals(c.BaseColumn, StringComparison.OrdinalIgnoreCase))))
                foreach (var c in res.Columns)
                    c.Key = c.BaseColumn != null && only.PrimaryKey.Contains(c.BaseColumn, StringComparer.OrdinalIgnoreCase);
        }
        catch (SqliteException e) { throw Map(e); }
        return res;
    }

    static SqlType Infer(List<object[]> rows, int i)
    {
        var vals = rows.Select(r => r[i]).Where(v => v is not DBNull).ToList();
        if (vals.Count == 0) return SqlType.Of("int");
        if (vals.All(v => v is long)) return SqlType.Of(vals.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? "int" : "bigint");
        if (vals.All(v => v is long or double)) return SqlType.Of("float");
        if (vals.All(v => v is byte[])) return SqlType.Of("varbinary", -1);
        var s = vals.Select(v => Convert.ToString(v, CultureInfo.InvariantCulture)).ToList();
        if (s.All(x => GuidText.IsMatch(x))) return SqlType.Of("uniqueidentifier");
        if (s.All(x => DateText.IsMatch(x))) return SqlType.Of("datetime");
        int max = s.Max(x => x.Length);
        return SqlType.Of("nvarchar", max > 4000 ? -1 : 4000);
    }

    // ---------------------------------------------------------------- output

    bool Capturing => _capture != null;

    void Send(Result r, Scope sc)
    {
        if (Capturing) { _capture.Add(r); return; }
        var values = r.Rows.Select(row => row.Select((v, i) => r.Columns[i].Type.FromStore(v)).ToArray()).ToList();
        W.ColMetadata(r.Columns, Browse);
        if (!FmtOnly) foreach (var v in values) W.Row(r.Columns, v);
        Done(sc, FmtOnly ? 0 : r.Rows.Count);
    }

    /// <summary>DONE or DONEINPROC of a statement; curCmd tells SqlClient whether the count is of rows changed.</summary>
    void Done(Scope sc, long count, ushort curCmd = 0xC1)
    {
        if (Capturing) return;
        W.Done(sc.InProc ? (byte)0xFF : (byte)0xFD, (ushort)(TdsWriter.DoneMore | (NoCount ? 0 : TdsWriter.DoneCount)), curCmd, count);
    }

    void Report(SqlError e, Scope sc)
    {
        HadError = true;
        ErrorNumber = e.Number;
        if (Program.Verbose || Spid == 0) Console.Error.WriteLine($"  [{Spid}] error {e.Number} at line {e.Line}{(sc.Proc.Length > 0 ? " of " + sc.Proc : "")}: {e.Message}");
        W.Message(true, e.Number, e.State, e.Class, e.Message, e.Procedure.Length > 0 ? e.Procedure : sc.Proc, e.Line);
        W.Done(sc.InProc ? (byte)0xFF : (byte)0xFD, TdsWriter.DoneMore | TdsWriter.DoneError, 0, 0);
    }

    void Info(string text, Scope sc, int number = 0, int cls = 0) =>
        W.Message(false, number, 1, cls, text, sc.Proc, 1);

    // ---------------------------------------------------------------- batches

    public static TSqlScript Parse(string text)
    {
        var script = (TSqlScript)Parser.Parse(new StringReader(text), out var errors);
        if (errors.Count > 0)
            throw new SqlError(102, $"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}", 15) { Line = errors[0].Line };
        return script;
    }

    /// <summary>Runs the text of a batch (or of sp_executesql) in the given scope.</summary>
    public void RunText(string text, Scope sc)
    {
        var script = Parse(text);
        Decide(script.Batches.SelectMany(b => b.Statements));
        foreach (var batch in script.Batches)
            foreach (var st in batch.Statements)
                if (Guarded(st, sc) == Flow.Return) return;
    }

    /// <summary>Runs a statement; an error ends the statement only, as in SQL Server, unless a TRY catches it.</summary>
    Flow Guarded(TSqlStatement st, Scope sc)
    {
        try
        {
            var f = Exec(st, sc);
            if (st is not (IfStatement or WhileStatement or BeginEndBlockStatement or TryCatchStatement)) ErrorNumber = 0;
            return f;
        }
        catch (Exception ex) when (_tryDepth == 0 && ex is SqlError or SqliteException or InvalidCastException or FormatException or OverflowException)
        {
            var e = ex as SqlError ?? (ex is SqliteException se ? (SqlError)Map(se) : new SqlError(245, ex.Message));
            if (e.Line <= 1) e.Line = st.StartLine;
            Report(e, sc);
            if (e.Class >= 20 || e.State == 255) throw new BatchAborted();
            return Flow.Next;
        }
    }

    Flow Exec(TSqlStatement st, Scope sc)
    {
        if (Program.Verbose) Console.WriteLine($"  [{Spid}] {st.GetType().Name} line {st.StartLine}");
        switch (st)
        {
            case BeginEndBlockStatement b:
                foreach (var s in b.StatementList.Statements)
                {
                    var f = Guarded(s, sc);
                    if (f != Flow.Next) return f;
                }
                return Flow.Next;
            case IfStatement i:
                if (Truth(i.Predicate, sc)) return Guarded(i.ThenStatement, sc);
                return i.ElseStatement != null ? Guarded(i.ElseStatement, sc) : Flow.Next;
            case WhileStatement w:
                while (Truth(w.Predicate, sc))
                {
                    var f = Guarded(w.Statement, sc);
                    if (f == Flow.Break) break;
                    if (f == Flow.Return) return f;
                }
                return Flow.Next;
            case BreakStatement: return Flow.Break;
            case ContinueStatement: return Flow.Continue;
            case ReturnStatement r:
                sc.ReturnObject = r.Expression == null ? DBNull.Value : Eval(r.Expression, sc, out _);
                sc.Return = sc.ReturnObject is long or double ? Convert.ToInt32(sc.ReturnObject) : 0;
                return Flow.Return;
            case TryCatchStatement t:
                {
                    _tryDepth++;
                    try
                    {
                        foreach (var s in t.TryStatements.Statements)
                        {
                            var f = Guarded(s, sc);
                            if (f != Flow.Next) return f;
                        }
                    }
                    catch (Exception ex) when (ex is SqlError or SqliteException)
                    {
                        _tryDepth--;
                        CaughtError = ex as SqlError ?? (SqlError)Map((SqliteException)ex);
                        ErrorNumber = CaughtError.Number;
                        try
                        {
                            foreach (var s in t.CatchStatements.Statements)
                            {
                                var f = Guarded(s, sc);
                                if (f != Flow.Next) return f;
                            }
                        }
                        finally { _tryDepth++; }
                    }
                    finally { _tryDepth--; }
                    return Flow.Next;
                }
            case SelectStatement s: SelectStatement(s, sc); return Flow.Next;
            case InsertStatement s: Insert(s.InsertSpecification, s.WithCtesAndXmlNamespaces, sc); return Flow.Next;
            case UpdateStatement s: Update(s.UpdateSpecification, s.WithCtesAndXmlNamespaces, sc); return Flow.Next;
            case DeleteStatement s: Delete(s.DeleteSpecification, s.WithCtesAndXmlNamespaces, sc); return Flow.Next;
            case DeclareVariableStatement d:
                foreach (var e in d.Declarations)
                {
                    var type = Translator.TypeOf(e.DataType);
                    var v = new Variable { Type = type };
                    if (type.Name == "table") v.Table = NewTableVariable(e.VariableName.Value, TableType(type.TableTypeName), sc);
                    sc.Vars[e.VariableName.Value] = v;
                    if (e.Value != null) v.Value = Coerce(Eval(e.Value, sc, out _), type);
                }
                return Flow.Next;
            case DeclareTableVariableStatement d:
                {
                    var def = Definition(d.Body.VariableName.Value, d.Body.Definition, sc, true);
                    sc.Vars[d.Body.VariableName.Value] = new Variable { Type = new SqlType { Name = "table" }, Table = NewTableVariable(d.Body.VariableName.Value, def, sc) };
                    return Flow.Next;
                }
            case SetVariableStatement s:
                {
                    if (s.CursorDefinition != null) throw new SqlError(40000, "The SQL Server stand-in does not support cursors.");
                    var v = Variable(s.Variable.Name, sc);
                    var val = Eval(s.Expression, sc, out _);
                    v.Value = Coerce(Compound(s.AssignmentKind, v.Value, val), v.Type);
                    return Flow.Next;
                }
            case PredicateSetStatement p:
                if (p.Options.HasFlag(SetOptions.NoCount)) NoCount = p.IsOn;
                if (p.Options.HasFlag(SetOptions.FmtOnly)) FmtOnly = p.IsOn;              // SqlClient: CommandBehavior.SchemaOnly
                if (p.Options.HasFlag(SetOptions.NoBrowsetable)) Browse = p.IsOn;         // SqlClient: CommandBehavior.KeyInfo
                return Flow.Next;
            case BeginTransactionStatement:
                if (TranCount++ == 0) { NonQuery("BEGIN"); Db.TransactionOwner = this; }
                return Flow.Next;
            case CommitTransactionStatement:
                if (TranCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                if (--TranCount == 0) { NonQuery("COMMIT"); Db.TransactionOwner = null; _lastEndWasCommit = true; }
                return Flow.Next;
            case RollbackTransactionStatement:
                if (TranCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                Rollback();
                return Flow.Next;
            case RaiseErrorStatement r: RaiseError(r, sc); return Flow.Next;
            case ThrowStatement t:
                if (t.ErrorNumber == null) throw CaughtError ?? new SqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
                // THROW with a number ends only its own statement here unless its state is 255,
                // because Guarded aborts only for class 20 and above or state 255. Outside a TRY,
                // SQL Server ends the whole batch.
                throw new SqlError(Convert.ToInt32(Eval(t.ErrorNumber, sc, out _)), Convert.ToString(Eval(t.Message, sc, out _)), 16, Convert.ToInt32(Eval(t.State, sc, out _)));
            case PrintStatement p:
                if (!Capturing) Info(Convert.ToString(Eval(p.Expression, sc, out _), CultureInfo.InvariantCulture), sc);
                return Flow.Next;
            case ExecuteStatement e: Execute(e.ExecuteSpecification, sc); return Flow.Next;
            case TruncateTableStatement t:
                NonQuery("DELETE FROM " + TableName(t.TableName, sc));
                return Flow.Next;
            // Only the name changes, and the session keeps the same Db catalog, where SQL Server
            // switches to that database's objects.
            case UseStatement u: DatabaseName = u.DatabaseName.Value; return Flow.Next;
            case BackupDatabaseStatement b: Backup(b, sc); return Flow.Next;
            case RestoreStatement r: Restore(r, sc); return Flow.Next;
            case DbccStatement { Command: DbccCommand.ShrinkDatabase or DbccCommand.ShrinkFile }: NonQuery("VACUUM main"); return Flow.Next;
            case AlterIndexStatement a: AlterIndex(a); return Flow.Next;
            // These SET statements change nothing here: SET ROWCOUNT limits no rows and the
            // isolation level stays as it is, while SQL Server applies both.
            case SetIdentityInsertStatement or SetTransactionIsolationLevelStatement or SetOnOffStatement
                or SetCommandStatement or SetErrorLevelStatement or SetRowCountStatement:
                return Flow.Next;
        }
        Ddl(st, sc);
        return Flow.Next;
    }

    public void Rollback()
    {
        TranCount = 0;
        _lastEndWasCommit = false;
        if (Db.Conn.State == System.Data.ConnectionState.Open)
            try { NonQuery("ROLLBACK"); } catch (SqlError) { }
        if (Db.TransactionOwner == this) Db.TransactionOwner = null;
    }

    // ---------------------------------------------------------------- values

    bool Truth(BooleanExpression b, Scope sc)
    {
        var tr = new Translator(this, sc);
        return Convert.ToInt64(Scalar("SELECT CASE WHEN " + tr.Bool(b) + " THEN 1 ELSE 0 END", tr)) == 1;
    }

    object Eval(ScalarExpression e, Scope sc, out SqlType type)
    {
        var tr = new Translator(this, sc);
        type = tr.StaticType(e);
        return Scalar("SELECT " + tr.Expr(e), tr);
    }

    /// <summary>A value as a variable or column of the given type keeps it.</summary>
    static object Coerce(object v, SqlType t)
    {
        if (v is null or DBNull) return DBNull.Value;
        if (t.Name == "table") return v;
        if (t.IsString)
        {
            var s = v is double d ? d.ToString(CultureInfo.InvariantCulture) : v is byte[] b ? System.Text.Encoding.Unicode.GetString(b) : Convert.ToString(v, CultureInfo.InvariantCulture);
            return t.Length > 0 && s.Length > t.Length ? s[..t.Length] : s;
        }
        if (v is string str && (t.IsInteger || t.Name == "bit") && str.Trim().Length > 0)
            return Functions.Convert(t.Declaration, str, DBNull.Value);
        return SqlType.ToStore(t.FromStore(v));
    }

    static object Compound(AssignmentKind k, object old, object val)
    {
        if (k == AssignmentKind.Equals) return val;
        if (old is DBNull || val is DBNull) return DBNull.Value;
        // If either value is a string, += joins the texts, so 10 and '5' make '105'. When the
        // variable is numeric, SQL Server converts '5' and adds it, giving 15.
        if (k == AssignmentKind.AddEquals && (old is string || val is string)) return Convert.ToString(old, CultureInfo.InvariantCulture) + Convert.ToString(val, CultureInfo.InvariantCulture);
        if (old is long a && val is long b)
            return k switch { AssignmentKind.AddEquals => a + b, AssignmentKind.SubtractEquals => a - b, AssignmentKind.MultiplyEquals => a * b, AssignmentKind.DivideEquals => a / b, _ => a % b };
        double x = Convert.ToDouble(old, CultureInfo.InvariantCulture), y = Convert.ToDouble(val, CultureInfo.InvariantCulture);
        return k switch { AssignmentKind.AddEquals => x + y, AssignmentKind.SubtractEquals => x - y, AssignmentKind.MultiplyEquals => x * y, AssignmentKind.DivideEquals => x / y, _ => x % y };
    }

    void RaiseError(RaiseErrorStatement r, Scope sc)
    {
        var first = Eval(r.FirstParameter, sc, out _);
        int severity = Convert.ToInt32(Eval(r.SecondParameter, sc, out _));
        int state = Convert.ToInt32(Eval(r.ThirdParameter, sc, out _));
        var args = r.OptionalParameters.Select(p => Eval(p, sc, out _)).ToList();
        // A numeric first argument becomes the text 'Error n' here, where SQL Server takes the
        // message for that number from sys.messages.
        int number = first is long n ? (int)n : 50000;
        string msg = first is long ? $"Error {number}" : Convert.ToString(first, CultureInfo.InvariantCulture);
        int k = 0;
        // Flags, width and precision are matched but not applied: each placeholder takes its
        // argument's plain text, so 'Id %5d' with 42 gives 'Id 42' here. SQL Server pads it to the
        // given width.
        msg = Regex.Replace(msg, @"%[-+ 0#]*\d*(?:\.\d+)?[hl]?([sdiuxXo%])", m =>
            m.Groups[1].Value == "%" ? "%" : k < args.Count ? Convert.ToString(args[k++], CultureInfo.InvariantCulture) : "(null)");
        if (severity <= 10) { if (!Capturing) Info(msg, sc, number, severity); return; }
        throw new SqlError(number, msg, severity, state) { Procedure = sc.Proc, Line = r.StartLine };
    }

    // ---------------------------------------------------------------- queries and data changes

    void SelectStatement(SelectStatement s, Scope sc)
    {
        var tr = new Translator(this, sc);
        var spec = s.QueryExpression as QuerySpecification;
        var elems = spec?.SelectElements;
        var restore = new List<Action>();
        var kinds = elems?.Select(e => e is SelectSetVariable sv ? Accumulation(sv, restore) : AssignmentKind.Equals).ToList();
        string sql;
        try { sql = tr.Select(s); }
        finally { foreach (var undo in restore) undo(); }
        var types = elems != null && elems.All(e => e is not SelectStarExpression)
            ? elems.Select(e => e switch { SelectScalarExpression x => tr.StaticType(x.Expression), SelectSetVariable v => Variable(v.Variable.Name, sc).Type, _ => null }).ToList()
            : null;
        var res = Query(sql, tr, types);
        RowCount = res.Rows.Count;
        if (elems != null && elems.Any(e => e is SelectSetVariable))
        {
            var vars = elems.Select(e => Variable(((SelectSetVariable)e).Variable.Name, sc)).ToList();
            foreach (var row in res.Rows)
                for (int i = 0; i < elems.Count; i++)
                    vars[i].Value = Coerce(Compound(kinds[i], vars[i].Value, row[i]), vars[i].Type);
            return;
        }
        if (s.Into != null)
        {
            var name = s.Into.BaseIdentifier.Value;
            var t = new TableInfo { Name = name };
            foreach (var c in res.Columns)
                t.Columns.Add(new ColumnInfo { Name = c.Name, Type = c.Type, Nullable = c.Nullable, Identity = c.Identity });
            // A temp table made by SELECT INTO inside a procedure is not added to sc.Owned, so it
            // outlives the procedure. SQL Server drops it when the procedure ends, as this code
            // does for CREATE TABLE #t.
            if (name.StartsWith('#')) { t.Temp = true; t.SqliteName = $"t{Spid}_{name.TrimStart('#')}"; _temps[name] = t; }
            else t.SqliteName = name;
            Db.CreateTable(t);
            InsertRows(t, t.Columns.Select(c => c.Name).ToList(), res.Rows);
            Done(sc, res.Rows.Count);
            return;
        }
        Send(res, sc);
    }

    /// <summary>SELECT @v = @v + x … FROM: SQL Server assigns row by row, so @v gathers every row's x (as with @v += x).
    /// The query is then to give x alone: the leading @v is taken out of the expression until restore runs.</summary>
    static AssignmentKind Accumulation(SelectSetVariable sv, List<Action> restore)
    {
        if (sv.AssignmentKind != AssignmentKind.Equals) return sv.AssignmentKind;
        if (sv.Expression is not BinaryExpression { BinaryExpressionType: BinaryExpressionType.Add } b) return AssignmentKind.Equals;
        BinaryExpression parent = null;
        while (b.FirstExpression is BinaryExpression { BinaryExpressionType: BinaryExpressionType.Add } inner) { parent = b; b = inner; }
        if (b.FirstExpression is not VariableReference v || !v.Name.Equals(sv.Variable.Name, StringComparison.OrdinalIgnoreCase))
            return AssignmentKind.Equals;
        var leading = b;
        if (parent == null) { sv.Expression = leading.SecondExpression; restore.Add(() => sv.Expression = leading); }
        else { parent.FirstExpression = leading.SecondExpression; restore.Add(() => parent.FirstExpression = leading); }
        return AssignmentKind.AddEquals;
    }

    void InsertRows(TableInfo t, List<string> cols, List<object[]> rows)
    {
        if (rows.Count == 0) return;
        using var cmd = Db.Conn.CreateCommand();
        cmd.CommandText = $"INSERT INTO {Translator.Q(t.SqliteName)} ({string.Join(", ", cols.Select(Translator.Q))}) VALUES ({string.Join(", ", cols.Select((_, i) => "@p" + i))})";
        var ps = cols.Select((_, i) => cmd.Parameters.Add(new SqliteParameter("@p" + i, null))).ToList();
        try
        {
            foreach (var row in rows)
            {
                // Coerce cuts strings that are too long down to the column's length, so OUTPUT
                // INTO and INSERT … EXEC truncate silently. With its default settings, SQL Server
                // fails with a truncation error.
                for (int i = 0; i < cols.Count; i++) ps[i].Value = Coerce(row[i], t.Col(cols[i])?.Type ?? SqlType.Of("sql_variant"));
                cmd.ExecuteNonQuery();
            }
        }
        catch (SqliteException e) { throw Map(e); }
    }

    void Insert(InsertSpecification ins, WithCtesAndXmlNamespaces ctes, Scope sc)
    {
        var t = Target(ins.Target, sc);
        var cols = ins.Columns.Count > 0
            ? ins.Columns.Select(c => c.MultiPartIdentifier.Identifiers.Last().Value).ToList()
            : t.Columns.Where(c => !c.ReadOnly).Select(c => c.Name).ToList();
        if (FmtOnly) return;
        var tr = new Translator(this, sc);
        var q = Translator.Q(t.SqliteName);
        long before = Convert.ToInt64(Scalar($"SELECT IFNULL(MAX(rowid), 0) FROM {q}"));
        long n;
        switch (ins.InsertSource)
        {
            case ExecuteInsertSource e:
                {
                    var saved = _capture;
                    _capture = new List<Result>();
                    try { Execute(e.Execute, sc); }
                    finally { (saved, _capture) = (_capture, saved); }
                    var rows = saved.SelectMany(r => r.Rows).ToList();
                    InsertRows(t, cols, rows);
                    n = rows.Count;
                    break;
                }
            case ValuesInsertSource v when v.IsDefaultValues:
                n = NonQuery($"INSERT INTO {q} DEFAULT VALUES", tr);
                break;
            case ValuesInsertSource v:
                n = NonQuery($"INSERT INTO {q} ({string.Join(", ", cols.Select(Translator.Q))}) VALUES " +
                    string.Join(", ", v.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(tr.Expr)) + ")")), tr);
                break;
            case SelectInsertSource s:
                n = NonQuery(tr.Ctes(ctes) + $"INSERT INTO {q} ({string.Join(", ", cols.Select(Translator.Q))}) " + tr.Query(s.Select), tr);
                break;
            default: throw new SqlError(40000, "The SQL Server stand-in does not support this INSERT.");
        }
        RowCount = n;
        var id = t.Identity;
        if (id != null && n > 0)
        {
            var val = Scalar($"SELECT {Translator.Q(id.Name)} FROM {q} WHERE rowid = (SELECT MAX(rowid) FROM {q})");
            sc.ScopeIdentity = Identity = val is DBNull ? null : Convert.ToDecimal(val);
        }
        Output(ins.OutputClause, ins.OutputIntoClause, t, $"FROM {q} AS \"inserted\" WHERE \"inserted\".rowid > {before}", sc);
        Done(sc, n, 0xC3);
    }

    /// <summary>The target of an UPDATE or DELETE: its table, and the alias by which its FROM clause names it.</summary>
    (TableInfo Table, string Alias) TargetOf(TableReference target, FromClause from, Scope sc)
    {
        if (from == null) return (Target(target, sc), target is NamedTableReference n ? n.SchemaObject.BaseIdentifier.Value : ((VariableTableReference)target).Variable.Name);
        string name = target is NamedTableReference nt ? nt.SchemaObject.BaseIdentifier.Value : ((VariableTableReference)target).Variable.Name;
        foreach (var r in Tables(from.TableReferences))
        {
            if (r is NamedTableReference x && (x.Alias?.Value.Equals(name, StringComparison.OrdinalIgnoreCase) == true
                || (x.Alias == null && x.SchemaObject.BaseIdentifier.Value.Equals(name, StringComparison.OrdinalIgnoreCase))))
                return (Target(x, sc), x.Alias?.Value ?? x.SchemaObject.BaseIdentifier.Value);
            if (r is VariableTableReference y && (y.Alias?.Value ?? y.Variable.Name).Equals(name, StringComparison.OrdinalIgnoreCase))
                return (Target(y, sc), y.Alias?.Value ?? y.Variable.Name);
        }
        // Named by its table while FROM gives it an alias: SQL Server takes the one reference to that table.
        var same = Tables(from.TableReferences).OfType<NamedTableReference>()
            .Where(x => x.SchemaObject.BaseIdentifier.Value.Equals(name, StringComparison.OrdinalIgnoreCase)).ToList();
        if (same.Count == 1) return (Target(same[0], sc), same[0].Alias?.Value ?? name);
        throw new SqlError(40000, $"The SQL Server stand-in needs the target '{name}' of an UPDATE or DELETE with FROM to be named in its FROM clause.");
    }

    static IEnumerable<TableReference> Tables(IEnumerable<TableReference> refs)
    {
        foreach (var r in refs)
        {
            if (r is JoinTableReference j)
            {
                foreach (var x in Tables(new[] { j.FirstTableReference, j.SecondTableReference })) yield return x;
            }
            else if (r is JoinParenthesisTableReference p)
            {
                foreach (var x in Tables(new[] { p.Join })) yield return x;
            }
            else yield return r;
        }
    }

    /// <summary>The rowid query of the rows an UPDATE or DELETE touches.</summary>
    string RowIds(TableInfo t, string alias, FromClause from, WhereClause where, TopRowFilter top, Translator tr)
    {
        string w = where?.SearchCondition != null ? " WHERE " + tr.Bool(where.SearchCondition) : "";
        if (from != null)
            return $"SELECT {Translator.Q(alias)}.rowid FROM {string.Join(", ", from.TableReferences.Select(tr.Table))}{w}{tr.Top(top)}";
        return $"SELECT {Translator.Q(alias)}.rowid FROM {Translator.Q(t.SqliteName)} AS {Translator.Q(alias)}{w}{tr.Top(top)}";
    }

    void Update(UpdateSpecification u, WithCtesAndXmlNamespaces ctes, Scope sc)
    {
        var (t, alias) = TargetOf(u.Target, u.FromClause, sc);
        if (FmtOnly) return;
        var tr = new Translator(this, sc);
        var q = Translator.Q(t.SqliteName);
        var sets = new List<(string Col, string Expr)>();
        foreach (var c in u.SetClauses)
        {
            if (c is not AssignmentSetClause a || a.Column == null || a.Variable != null)
                throw new SqlError(40000, "The SQL Server stand-in supports only SET column = value in UPDATE.");
            var col = a.Column.MultiPartIdentifier.Identifiers.Last().Value;
            var val = tr.Expr(a.NewValue);
            if (a.AssignmentKind != AssignmentKind.Equals)
            {
                string op = a.AssignmentKind switch { AssignmentKind.AddEquals => "+", AssignmentKind.SubtractEquals => "-", AssignmentKind.MultiplyEquals => "*", AssignmentKind.DivideEquals => "/", _ => "%" };
                val = $"({tr.Expr(a.Column)} {op} {val})";
            }
            sets.Add((col, val));
        }
        var idsSql = RowIds(t, alias, u.FromClause, u.WhereClause, u.TopRowFilter, tr);
        bool output = u.OutputClause != null || u.OutputIntoClause != null;
        List<long> ids = null;
        string snap = Translator.Q($"d{Spid}_deleted");
        if (output)
        {
            ids = RowIdList(tr.Ctes(ctes) + idsSql, tr);
            NonQuery($"DROP TABLE IF EXISTS {snap}");
            NonQuery($"CREATE TEMP TABLE {snap} AS SELECT rowid AS __rid, * FROM {q} WHERE rowid IN ({string.Join(",", ids)})");
        }
        string sql;
        if (u.FromClause != null)
        {
            string w = u.WhereClause?.SearchCondition != null ? " WHERE " + tr.Bool(u.WhereClause.SearchCondition) : "";
            sql = tr.Ctes(ctes) + $"UPDATE {q} AS \"__u\" SET " + string.Join(", ", sets.Select((s, i) => $"{Translator.Q(s.Col)} = \"__s\".\"v{i}\""))
                + $" FROM (SELECT {Translator.Q(alias)}.rowid AS \"__rid\", " + string.Join(", ", sets.Select((s, i) => $"{s.Expr} AS \"v{i}\""))
                + $" FROM {string.Join(", ", u.FromClause.TableReferences.Select(tr.Table))}{w}{tr.Top(u.TopRowFilter)}) AS \"__s\" WHERE \"__u\".rowid = \"__s\".\"__rid\"";
        }
        else
        {
            string w = u.TopRowFilter != null ? $" WHERE rowid IN ({idsSql})"
                : u.WhereClause?.SearchCondition != null ? " WHERE " + tr.Bool(u.WhereClause.SearchCondition) : "";
            sql = tr.Ctes(ctes) + $"UPDATE {q} AS {Translator.Q(alias)} SET " + string.Join(", ", sets.Select(s => $"{Translator.Q(s.Col)} = {s.Expr}")) + w;
        }
        long n = NonQuery(sql, tr);
        RowCount = n;
        if (output)
        {
            Output(u.OutputClause, u.OutputIntoClause, t, $"FROM {q} AS \"inserted\" LEFT JOIN {snap} AS \"deleted\" ON \"deleted\".\"__rid\" = \"inserted\".rowid WHERE \"inserted\".rowid IN ({string.Join(",", ids)})", sc);
            NonQuery($"DROP TABLE IF EXISTS {snap}");
        }
        Done(sc, n, 0xC5);
    }

    List<long> RowIdList(string sql, Translator tr)
    {
        var ids = new List<long>();
        using var cmd = Command(sql, tr);
        try
        {
            using var r = cmd.ExecuteReader();
            while (r.Read()) ids.Add(r.GetInt64(0));
        }
        catch (SqliteException e) { throw Map(e); }
        return ids;
    }

    void Delete(DeleteSpecification d, WithCtesAndXmlNamespaces ctes, Scope sc)
    {
        var (t, alias) = TargetOf(d.Target, d.FromClause, sc);
        if (FmtOnly) return;
        var tr = new Translator(this, sc);
        var q = Translator.Q(t.SqliteName);
        var idsSql = RowIds(t, alias, d.FromClause, d.WhereClause, d.TopRowFilter, tr);
        long n;
        if (d.OutputClause != null || d.OutputIntoClause != null)
        {
            var ids = string.Join(",", RowIdList(tr.Ctes(ctes) + idsSql, tr));
            Output(d.OutputClause, d.OutputIntoClause, t, $"FROM {q} AS \"deleted\" WHERE \"deleted\".rowid IN ({ids})", sc);
            n = NonQuery($"DELETE FROM {q} WHERE rowid IN ({ids})");
        }
        else if (d.FromClause == null && d.TopRowFilter == null)
            n = NonQuery(tr.Ctes(ctes) + $"DELETE FROM {q} AS {Translator.Q(alias)}" + (d.WhereClause?.SearchCondition != null ? " WHERE " + tr.Bool(d.WhereClause.SearchCondition) : ""), tr);
        else
            n = NonQuery(tr.Ctes(ctes) + $"DELETE FROM {q} WHERE rowid IN ({idsSql})", tr);
        RowCount = n;
        Done(sc, n, 0xC4);
    }

    /// <summary>OUTPUT and OUTPUT INTO: a query over the changed rows under the names INSERTED and DELETED.</summary>
    void Output(OutputClause o, OutputIntoClause into, TableInfo t, string fromWhere, Scope sc)
    {
        // When both OUTPUT and OUTPUT INTO are given, the OUTPUT column list is written into the
        // INTO table and nothing goes to the client. SQL Server fills the table from the INTO list
        // and also sends the OUTPUT rows.
        var cols = o?.SelectColumns ?? into?.SelectColumns;
        if (cols == null) return;
        var tr = new Translator(this, sc) { OutputTable = t };
        var parts = new List<string>();
        var types = new List<SqlType>();
        foreach (var e in cols)
        {
            if (e is SelectStarExpression star)
            {
                var who = Translator.Q(star.Qualifier.Identifiers.Last().Value.ToLowerInvariant());
                foreach (var c in t.Columns) { parts.Add($"{who}.{Translator.Q(c.Name)} AS {Translator.Q(c.Name)}"); types.Add(c.Type); }
                continue;
            }
            var s = (SelectScalarExpression)e;
            var expr = tr.Expr(s.Expression);
            parts.Add(expr + (s.ColumnName != null ? " AS " + Translator.Q(s.ColumnName.Value)
                : s.Expression is ColumnReferenceExpression cr ? " AS " + Translator.Q(cr.MultiPartIdentifier.Identifiers.Last().Value) : ""));
            types.Add(tr.StaticType(s.Expression));
        }
        var res = Query("SELECT " + string.Join(", ", parts) + " " + fromWhere, tr, types);
        foreach (var c in res.Columns) { c.Key = false; c.BaseTable = null; }
        if (into != null)
        {
            var target = Target(into.IntoTable, sc);
            var names = into.IntoTableColumns.Count > 0 ? into.IntoTableColumns.Select(c => c.MultiPartIdentifier.Identifiers.Last().Value).ToList()
                : target.Columns.Where(c => !c.ReadOnly).Select(c => c.Name).ToList();
            InsertRows(target, names, res.Rows);
        }
        else Send(res, sc);
    }

    // ---------------------------------------------------------------- procedures

    TableInfo TableType(string name) =>
        Db.TableTypes.TryGetValue(Database.Unquote(name), out var t) ? t : throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {name}.");

    /// <summary>Makes the SQLite table behind a table variable or table-valued parameter; it goes with the scope.</summary>
    public TableInfo NewTableVariable(string name, TableInfo def, Scope sc)
    {
        var t = def.CopyAs(name, $"v{Spid}_{++_names}_{name.TrimStart('@')}", true);
        Db.CreateTable(t);
        sc.Owned.Add(t);
        return t;
    }

    public void EndScope(Scope sc)
    {
        foreach (var t in sc.Owned)
        {
            Db.DropTable(t);
            if (_temps.TryGetValue(t.Name, out var x) && x == t) _temps.Remove(t.Name);
        }
        sc.Owned.Clear();
    }

    /// <summary>A pooled connection handed out again: the session starts as if new (with nothing to undo, at once).</summary>
    public void Reset()
    {
        Db.Enter(this, TranCount == 0 && _temps.Count == 0);
        try { EndSession(); } finally { Db.Leave(); }
        NoCount = FmtOnly = Browse = false;
    }

    public void EndSession()
    {
        if (TranCount > 0) Rollback();
        foreach (var t in _temps.Values.ToList()) Db.DropTable(t);
        _temps.Clear();
    }

    /// <summary>An argument of a procedure call: by name or position, its value, and where an OUTPUT value goes.</summary>
    public sealed class Arg
    {
        public string Name;
        public object Value;      // stored form
        public SqlType Type;
        public TableInfo Table;   // table-valued
        public bool Output, IsDefault;
        public Action<object> SetOutput;
        public object OutputValue;
    }

    void Execute(ExecuteSpecification spec, Scope sc)
    {
        if (spec.ExecutableEntity is ExecutableStringList list)
        {
            var text = string.Concat(list.Strings.Select(s => Convert.ToString(Eval(s, sc, out _), CultureInfo.InvariantCulture)));
            var inner = new Scope { InProc = true, Proc = sc.Proc };
            try { RunText(text, inner); } finally { EndScope(inner); }
            return;
        }
        var pr = (ExecutableProcedureReference)spec.ExecutableEntity;
        var name = pr.ProcedureReference.ProcedureReference?.Name.BaseIdentifier.Value
            ?? Convert.ToString(Variable(pr.ProcedureReference.ProcedureVariable.Name, sc).Value);
        var args = new List<Arg>();
        foreach (var p in pr.Parameters)
        {
            var a = new Arg { Name = p.Variable?.Name, Output = p.IsOutput };
            if (p.ParameterValue is VariableReference vr)
            {
                var v = Variable(vr.Name, sc);
                a.Value = v.Value; a.Type = v.Type; a.Table = v.Table;
                if (p.IsOutput) a.SetOutput = val => v.Value = Coerce(val, v.Type);
            }
            else if (p.ParameterValue is DefaultLiteral) a.IsDefault = true;
            else if (p.ParameterValue is ColumnReferenceExpression c && c.MultiPartIdentifier?.Identifiers.Count == 1)
                a.Value = c.MultiPartIdentifier.Identifiers[0].Value;   // EXEC p Word: a bare word is a string
            else { a.Value = Eval(p.ParameterValue, sc, out var t); a.Type = t; }
            args.Add(a);
        }
        int ret;
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            ret = ExecuteSql(args, sc);
        else if (Db.Procs.TryGetValue(name, out var proc)) ret = CallProc(proc, args);
        else if (IgnoredSystemProc(name)) ret = 0;
        else throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        foreach (var a in args) if (a.Output && a.SetOutput != null) a.SetOutput(a.OutputValue);
        if (spec.Variable != null) Variable(spec.Variable.Name, sc).Value = (long)ret;
    }

    /// <summary>
    /// These system procedures succeed and change nothing, so sp_rename leaves the name as it was,
    /// where SQL Server renames the object.
    /// </summary>
    static bool IgnoredSystemProc(string name) =>
        name.ToLowerInvariant() is "sp_addextendedproperty" or "sp_updateextendedproperty" or "sp_dropextendedproperty" or "sp_settriggerorder"
            or "sp_addrolemember" or "sp_changedbowner" or "sp_dboption" or "sp_fulltext_database" or "sp_rename" or "sp_configure" or "sp_refreshview";

    /// <summary>sp_executesql: the first argument is the text, the second declares the parameters, the rest are their values.</summary>
    public int ExecuteSql(List<Arg> args, Scope caller)
    {
        var text = Convert.ToString(args[0].Value, CultureInfo.InvariantCulture);
        var sc = new Scope { InProc = true };
        var declared = new Dictionary<string, (SqlType Type, bool Output)>(StringComparer.OrdinalIgnoreCase);
        if (args.Count > 1 && args[1].Value is string decl && decl.Trim().Length > 0)
            foreach (Match m in Regex.Matches(decl, @"(@\w+)\s+((?:\[?\w+\]?\.)?\[?\w+\]?(?:\s*\([^)]*\))?)(\s+(?:READONLY|OUT|OUTPUT))*", RegexOptions.IgnoreCase))
            {
                var type = SqlType.Parse(m.Groups[2].Value.Replace("[", "").Replace("]", ""));
                bool known = type.IsString || type.IsBinary || type.IsDate || type.IsInteger || type.IsRowVersion
                    || type.Name is "bit" or "float" or "real" or "decimal" or "numeric" or "money" or "smallmoney" or "uniqueidentifier";
                if (!known) type = new SqlType { Name = "table", TableTypeName = m.Groups[2].Value };
                declared[m.Groups[1].Value] = (type, Regex.IsMatch(m.Value, @"\bOUT(PUT)?\s*$", RegexOptions.IgnoreCase));
            }
        var values = args.Skip(2).ToList();
        for (int i = 0; i < values.Count; i++)
        {
            var a = values[i];
            var name = a.Name ?? declared.Keys.ElementAtOrDefault(i);
            if (name == null) continue;
            var type = declared.TryGetValue(name, out var d) ? d.Type : a.Type ?? SqlType.Of("nvarchar", -1);
            var v = new Variable { Type = type };
            if (a.Table != null) v.Table = a.Table;
            else v.Value = a.IsDefault ? DBNull.Value : Coerce(a.Value, type);
            sc.Vars[name] = v;
        }
        foreach (var d in declared.Where(d => !sc.Vars.ContainsKey(d.Key)))
            sc.Vars[d.Key] = new Variable { Type = d.Value.Type };
        var options = (NoCount, FmtOnly, Browse);
        try { RunText(text, sc); }
        finally { EndScope(sc); (NoCount, FmtOnly, Browse) = options; }
        foreach (var a in values.Where(a => a.Output))
            if (a.Name != null && sc.Vars.TryGetValue(a.Name, out var v)) a.OutputValue = v.Value;
        return 0;
    }

    public int CallProc(ProcInfo p, List<Arg> args)
    {
        Decide(p.Body.Statements);
        var sc = new Scope { InProc = true, Proc = p.Name };
        int pos = 0;
        foreach (var a in args.Where(a => a.Name != null))
            if (!p.Parameters.Any(x => x.VariableName.Value.Equals(a.Name, StringComparison.OrdinalIgnoreCase)))
                throw new SqlError(8145, $"{a.Name} is not a parameter for procedure {p.Name}.") { Procedure = p.Name };
        foreach (var prm in p.Parameters)
        {
            var name = prm.VariableName.Value;
            var type = Translator.TypeOf(prm.DataType);
            var a = args.FirstOrDefault(x => name.Equals(x.Name, StringComparison.OrdinalIgnoreCase))
                ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null);
            pos++;
            var v = new Variable { Type = type };
            if (type.Name == "table")
                v.Table = a?.Table ?? NewTableVariable(name, TableType(type.TableTypeName), sc);
            else if (a != null && !a.IsDefault) v.Value = Coerce(a.Value, type);
            else if (prm.Value != null) v.Value = Coerce(Eval(prm.Value, sc, out _), type);
            else if (a == null && prm.Modifier != ParameterModifier.Output)
                throw new SqlError(201, $"Procedure or function '{p.Name}' expects parameter '{name}', which was not supplied.") { Procedure = p.Name };
            sc.Vars[name] = v;
        }
        var options = (NoCount, FmtOnly, Browse);
        try
        {
            foreach (var st in p.Body.Statements)
                if (Guarded(st, sc) == Flow.Return) break;
        }
        finally { EndScope(sc); (NoCount, FmtOnly, Browse) = options; }
        pos = 0;
        foreach (var prm in p.Parameters)
        {
            var a = args.FirstOrDefault(x => prm.VariableName.Value.Equals(x.Name, StringComparison.OrdinalIgnoreCase))
                ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null);
            pos++;
            // The value is copied back whenever the caller wrote OUTPUT, even for a parameter not
            // declared OUTPUT. SQL Server rejects such a call with error 8162.
            if (a != null && a.Output) a.OutputValue = sc.Vars[prm.VariableName.Value].Value;
        }
        return sc.Return;
    }

    /// <summary>A scalar user function called from SQLite: runs its body in a scope of its own.</summary>
    public object CallFunction(string name, object[] args)
    {
        var f = Db.Functions[name];
        var sc = new Scope { InProc = true, Proc = f.Name };
        for (int i = 0; i < f.Parameters.Count; i++)
        {
            var type = Translator.TypeOf(f.Parameters[i].DataType);
            // Missing arguments become NULL, where SQL Server rejects a call with too few
            // arguments (error 313).
            sc.Vars[f.Parameters[i].VariableName.Value] = new Variable { Type = type, Value = Coerce(i < args.Length ? args[i] : DBNull.Value, type) };
        }
        var saved = _capture;
        _capture = new List<Result>();
        try
        {
            foreach (var st in f.Body.Statements)
                if (Exec(st, sc) == Flow.Return) break;
            return Coerce(sc.ReturnObject, f.ReturnType);
        }
        finally { _capture = saved; EndScope(sc); }
    }
}
