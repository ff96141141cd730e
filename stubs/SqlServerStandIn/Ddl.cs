// Stand-in for Microsoft SQL Server for tries and tests: CREATE, ALTER and DROP of tables, views,
// procedures, functions, table types and indexes (ALTER TABLE … ADD of columns and of primary, unique and foreign
// keys), kept in the catalog and mirrored in SQLite.
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed partial class Session
{
    void Ddl(TSqlStatement st, Scope sc)
    {
        var tr = new Translator(this, sc);
        switch (st)
        {
            case CreateTableStatement c:
                {
                    var name = c.SchemaObjectName.BaseIdentifier.Value;
                    bool temp = name.StartsWith('#');
                    if (temp ? _temps.ContainsKey(name) : Db.Tables.ContainsKey(name))
                        throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
                    var t = Definition(name, c.Definition, sc, temp);
                    // Global ## tables get the same per-session SQLite name and catalog as local #
                    // tables, so other sessions cannot see them, unlike SQL Server, where a ##
                    // table is shared by all sessions.
                    t.SqliteName = temp ? $"t{Spid}_{name.TrimStart('#')}" : name;
                    Db.CreateTable(t);
                    if (temp) { _temps[name] = t; if (sc.InProc) sc.Owned.Add(t); }
                    return;
                }
            case AlterTableAddTableElementStatement a:
                {
                    var t = Db.Find(a.SchemaObjectName.BaseIdentifier.Value) ?? throw new SqlError(4902, $"Cannot find the object \"{a.SchemaObjectName.BaseIdentifier.Value}\".");
                    var kept = t.Columns.Where(c => c.Computed == null).Select(c => c.Name).ToList();
                    foreach (var cd in a.Definition.ColumnDefinitions) AddColumn(t, cd, tr);
                    foreach (var k in a.Definition.TableConstraints) AddConstraint(t, k, tr);
                    if (a.Definition.ColumnDefinitions.Count > 0 || a.Definition.TableConstraints.Any(k => k is UniqueConstraintDefinition or DefaultConstraintDefinition or ForeignKeyConstraintDefinition))
                        Db.Rebuild(t, kept);
                    return;
                }
            case AlterTableDropTableElementStatement d:
                {
                    var t = Db.Find(d.SchemaObjectName.BaseIdentifier.Value) ?? throw new SqlError(4902, $"Cannot find the object \"{d.SchemaObjectName.BaseIdentifier.Value}\".");
                    bool changed = false;
                    foreach (var e in d.AlterTableDropTableElements)
                        if (e.TableElementType == TableElementType.Column)
                        {
                            t.Columns.RemoveAll(c => c.Name.Equals(e.Name.Value, StringComparison.OrdinalIgnoreCase));
                            changed = true;
                        }
                    if (changed) Db.Rebuild(t, t.Columns.Where(c => c.Computed == null).Select(c => c.Name).ToList());
                    return;
                }
            case AlterTableAlterColumnStatement a:
                {
                    var t = Db.Find(a.SchemaObjectName.BaseIdentifier.Value) ?? throw new SqlError(4902, $"Cannot find the object \"{a.SchemaObjectName.BaseIdentifier.Value}\".");
                    var c = t.Col(a.ColumnIdentifier.Value) ?? throw new SqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{a.ColumnIdentifier.Value}' does not exist in table '{t.Name}'.");
                    if (a.DataType != null) c.Type = Translator.TypeOf(a.DataType);
                    if (a.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NoOptionDefined) c.Nullable = true;
                    if (a.AlterTableAlterColumnOption == AlterTableAlterColumnOption.Null) c.Nullable = true;
                    if (a.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NotNull) c.Nullable = false;
                    Db.Rebuild(t, t.Columns.Where(x => x.Computed == null).Select(x => x.Name).ToList());
                    return;
                }
            case CreateIndexStatement i:
                {
                    var t = Db.Find(i.OnName.BaseIdentifier.Value) ?? throw new SqlError(1088, $"Cannot find the object \"{i.OnName.BaseIdentifier.Value}\".");
                    // The index's WHERE filter and INCLUDE list are left out, so a filtered unique
                    // index checks every row here, where SQL Server checks only the rows the
                    // filter keeps.
                    var ix = (i.Name.Value, i.Unique, i.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList());
                    t.Indexes.Add(ix);
                    Db.Run($"CREATE {(ix.Unique ? "UNIQUE " : "")}INDEX {Translator.Q(t.SqliteName + "__" + ix.Value)} ON {Translator.Q(t.SqliteName)} ("
                        + string.Join(", ", ix.Item3.Select(Translator.Q)) + ")");
                    return;
                }
            case ViewStatementBody v:
                {
                    var name = v.SchemaObjectName.BaseIdentifier.Value;
                    if (v is CreateViewStatement && Db.Views.ContainsKey(name))
                        throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
                    var sql = tr.Select(v.SelectStatement);
                    var cols = v.Columns.Count > 0 ? " (" + string.Join(", ", v.Columns.Select(c => Translator.Q(c.Value))) + ")" : "";
                    Db.Run($"DROP VIEW IF EXISTS {Translator.Q(name)}");
                    Db.Run($"CREATE VIEW {Translator.Q(name)}{cols} AS {sql}");
                    Db.Views[name] = sql;
                    return;
                }
            case ProcedureStatementBody p:
                {
                    var name = p.ProcedureReference.Name.BaseIdentifier.Value;
                    if (p is CreateProcedureStatement && Db.Procs.ContainsKey(name))
                        throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
                    Db.Procs[name] = new ProcInfo { Name = name, Parameters = p.Parameters, Body = p.StatementList };
                    return;
                }
            case FunctionStatementBody f when f.ReturnType is ScalarFunctionReturnType r:
                {
                    var name = f.Name.BaseIdentifier.Value;
                    // Even CREATE replaces an existing function of that name, where SQL Server
                    // fails with error 2714.
                    Db.Functions[name] = new ProcInfo { Name = name, Parameters = f.Parameters, Body = f.StatementList, ReturnType = Translator.TypeOf(r.DataType) };
                    return;
                }
            case CreateTypeTableStatement t:
                {
                    var name = t.Name.BaseIdentifier.Value;
                    // Replaces a table type of the same name, where SQL Server's CREATE TYPE fails
                    // for an existing type.
                    Db.TableTypes[name] = Definition(name, t.Definition, sc, true);
                    return;
                }
            case DropObjectsStatement d:
                foreach (var o in d.Objects)
                {
                    var name = o.BaseIdentifier.Value;
                    bool found = d switch
                    {
                        DropTableStatement => DropTable(name),
                        DropViewStatement => Db.Views.Remove(name) && Db.Run($"DROP VIEW IF EXISTS {Translator.Q(name)}") >= 0,
                        DropProcedureStatement => Db.Procs.Remove(name),
                        DropFunctionStatement => Db.Functions.Remove(name),
                        _ => true
                    };
                    if (!found && !d.IsIfExists)
                        throw new SqlError(3701, $"Cannot drop the object '{name}', because it does not exist or you do not have permission.", 11);
                }
                return;
            case DropTypeStatement dt:
                if (!Db.TableTypes.Remove(dt.Name.BaseIdentifier.Value) && !dt.IsIfExists)
                    throw new SqlError(218, $"Could not find the type '{dt.Name.BaseIdentifier.Value}' because it does not exist or you do not have permission.");
                return;
            case DropIndexStatement di:
                foreach (var c in di.DropIndexClauses.OfType<DropIndexClause>())
                {
                    // A missing table or index is passed over even without IF EXISTS, unlike SQL
                    // Server, which fails with error 3701.
                    var t = Db.Find(c.Object.BaseIdentifier.Value);
                    if (t == null) continue;
                    t.Indexes.RemoveAll(x => x.Name.Equals(c.Index.Value, StringComparison.OrdinalIgnoreCase));
                    Db.Run($"DROP INDEX IF EXISTS {Translator.Q(t.SqliteName + "__" + c.Index.Value)}");
                }
                return;
            // Accepted and ignored: permissions, schemas, logins, statistics and constraint or
            // trigger switches change nothing here, while SQL Server applies them.
            case AlterTableConstraintModificationStatement or AlterTableSetStatement or AlterTableTriggerModificationStatement
                or CreateSchemaStatement or GrantStatement or DenyStatement or RevokeStatement or CreateUserStatement or CreateLoginStatement
                or CreateRoleStatement or AlterRoleStatement or AlterAuthorizationStatement or CreateDatabaseStatement or AlterDatabaseStatement
                or CreateStatisticsStatement or UpdateStatisticsStatement or CheckpointStatement or DbccStatement:
                return;
        }
        throw new SqlError(40000, $"The SQL Server stand-in does not support {st.GetType().Name} (line {st.StartLine}).");
    }

    bool DropTable(string name)
    {
        var t = Db.Find(name);
        if (t == null) return false;
        Db.DropTable(t);
        if (t.Temp) _temps.Remove(name);
        return true;
    }

    /// <summary>The catalog entry of a CREATE TABLE, DECLARE @t TABLE or CREATE TYPE … AS TABLE.</summary>
    TableInfo Definition(string name, TableDefinition def, Scope sc, bool temp)
    {
        var tr = new Translator(this, sc);
        var t = new TableInfo { Name = name, Temp = temp };
        foreach (var cd in def.ColumnDefinitions) AddColumn(t, cd, tr);
        foreach (var k in def.TableConstraints) AddConstraint(t, k, tr);
        foreach (var ix in def.Indexes)
            t.Indexes.Add((ix.Name.Value, ix.Unique, ix.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList()));
        return t;
    }

    static void AddColumn(TableInfo t, ColumnDefinition cd, Translator tr)
    {
        var c = new ColumnInfo { Name = cd.ColumnIdentifier.Value };
        if (cd.ComputedColumnExpression != null)
        {
            c.Computed = tr.Expr(cd.ComputedColumnExpression);
            c.Type = tr.StaticType(cd.ComputedColumnExpression) ?? SqlType.Of("nvarchar", 4000);
        }
        else c.Type = Translator.TypeOf(cd.DataType);
        if (cd.IdentityOptions != null)
        {
            c.Identity = true; c.Nullable = false;
            if (cd.IdentityOptions.IdentitySeed != null) c.Seed = long.Parse(tr.Expr(cd.IdentityOptions.IdentitySeed).Trim('(', ')'));
            if (cd.IdentityOptions.IdentityIncrement != null) c.Increment = long.Parse(tr.Expr(cd.IdentityOptions.IdentityIncrement).Trim('(', ')'));
        }
        if (cd.DefaultConstraint != null) c.Default = tr.Expr(cd.DefaultConstraint.Expression);
        foreach (var k in cd.Constraints)
            switch (k)
            {
                case NullableConstraintDefinition n: c.Nullable = n.Nullable; break;
                case UniqueConstraintDefinition u when u.IsPrimaryKey:
                    t.PrimaryKey.Clear(); t.PrimaryKey.Add(c.Name); c.Nullable = false; break;
                case UniqueConstraintDefinition: t.Uniques.Add(new List<string> { c.Name }); break;
            }
        if (c.Type.IsRowVersion) c.Nullable = false;
        t.Columns.Add(c);
    }

    static void AddConstraint(TableInfo t, ConstraintDefinition k, Translator tr)
    {
        // CHECK constraints fall through with no effect, where SQL Server enforces them.
        switch (k)
        {
            case UniqueConstraintDefinition u:
                {
                    var cols = u.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList();
                    if (u.IsPrimaryKey)
                    {
                        t.PrimaryKey.Clear(); t.PrimaryKey.AddRange(cols);
                        foreach (var c in cols) if (t.Col(c) is { } ci) ci.Nullable = false;
                    }
                    else t.Uniques.Add(cols);
                    break;
                }
            case DefaultConstraintDefinition d:
                if (t.Col(d.Column.Value) is { } col) col.Default = tr.Expr(d.Expression);
                break;
            case ForeignKeyConstraintDefinition f when !t.Temp:   // SQL Server does not enforce them on temporary tables
                t.ForeignKeys.Add((f.Columns.Select(c => c.Value).ToList(), f.ReferenceTableName.BaseIdentifier.Value,
                    f.ReferencedTableColumns.Select(c => c.Value).ToList(), Action(f.DeleteAction), Action(f.UpdateAction)));
                break;
        }
    }

    static string Action(DeleteUpdateAction a) => a switch
    {
        DeleteUpdateAction.Cascade => "CASCADE",
        DeleteUpdateAction.SetNull => "SET NULL",
        DeleteUpdateAction.SetDefault => "SET DEFAULT",
        _ => "NO ACTION"
    };
}
