// Stand-in for Microsoft SQL Server for tries and tests: the shared database. One SQLite connection in
// memory holds the data of every session; the catalog keeps what SQLite cannot (T-SQL column types,
// identity, rowversion, keys, procedures, table types), and tables are rebuilt from it when altered; SQLite
// checks the foreign keys and does their ON DELETE and ON UPDATE actions.
using System.Text;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class ColumnInfo
{
    public string Name;
    public SqlType Type;
    public bool Nullable = true, Identity;
    public long Seed = 1, Increment = 1;
    public string Default, Computed;   // SQLite expressions
    public bool ReadOnly => Identity || Type.IsRowVersion || Computed != null;
}

sealed class TableInfo
{
    public string Name, SqliteName;
    public bool Temp;
    public readonly List<ColumnInfo> Columns = new();
    public readonly List<string> PrimaryKey = new();
    public readonly List<List<string>> Uniques = new();
    public readonly List<(string Name, bool Unique, List<string> Columns)> Indexes = new();
    /// <summary>FOREIGN KEY constraints: the columns, the table and columns they reference, and the SQLite
    /// actions ON DELETE and ON UPDATE ("NO ACTION", "CASCADE", "SET NULL", "SET DEFAULT").</summary>
    public readonly List<(List<string> Columns, string Table, List<string> Referenced, string OnDelete, string OnUpdate)> ForeignKeys = new();

    public ColumnInfo Col(string name) => Columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    public ColumnInfo Identity => Columns.FirstOrDefault(c => c.Identity);

    /// <summary>A copy of this definition under another name, e.g. a table variable of a table type.</summary>
    public TableInfo CopyAs(string name, string sqliteName, bool temp)
    {
        var t = new TableInfo { Name = name, SqliteName = sqliteName, Temp = temp };
        t.Columns.AddRange(Columns);
        t.PrimaryKey.AddRange(PrimaryKey);
        t.Uniques.AddRange(Uniques);
        return t;
    }
}

sealed class ProcInfo
{
    public string Name;
    public IList<ProcedureParameter> Parameters;
    public StatementList Body;
    public SqlType ReturnType;          // scalar functions
}

sealed partial class Database
{
    public readonly SqliteConnection Conn;
    public readonly Dictionary<string, TableInfo> Tables = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, TableInfo> BySqlite = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, TableInfo> TableTypes = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, ProcInfo> Procs = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, ProcInfo> Functions = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, string> Views = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>The session whose request runs now; the SQLite functions that need one call back into it.</summary>
    public Session Current;
    readonly object _sync = new();
    bool _busy;
    public Session TransactionOwner;

    public Database()
    {
        Conn = new SqliteConnection("Data Source=:memory:");
        Conn.Open();
        Run("PRAGMA legacy_alter_table = ON");
        Run("PRAGMA foreign_keys = ON");   // FOREIGN KEY constraints are checked and their ON DELETE actions done, as SQL Server does
        SqlServerStandIn.Functions.Register(Conn);
        Conn.CreateFunction("OBJECT_ID", (object name) => ObjectId(name));
        Conn.CreateFunction("OBJECT_ID", (object name, object type) => ObjectId(name));
        Conn.CreateFunction("IDENT_CURRENT", (string name) =>
        {
            var t = Find(Unquote(name));
            var id = t?.Identity;
            return id == null ? DBNull.Value : Scalar($"SELECT MAX({Translator.Q(id.Name)}) FROM {Translator.Q(t.SqliteName)}") ?? DBNull.Value;
        });
        Conn.CreateFunction("UDF", (object[] args) => Current.CallFunction((string)args[0], args.Skip(1).ToArray()));
        CreateMsdb();
    }

    /// <summary>Waits for the database; a session holding an open transaction keeps it for a while, but not
    /// from a request that may only read (readOnly): that one reads the open transaction's rows, as NOLOCK does.</summary>
    public void Enter(Session s, bool readOnly = false)
    {
        lock (_sync)
        {
            var until = DateTime.UtcNow.AddSeconds(5);
            while (_busy || (!readOnly && TransactionOwner != null && TransactionOwner != s && DateTime.UtcNow < until))
                Monitor.Wait(_sync, 200);
            _busy = true;
            Current = s;
        }
    }

    /// <summary>A request entered as one that may only read and found to write gives the database up and waits as Enter does.</summary>
    public void AwaitTransaction(Session s)
    {
        if (TransactionOwner == null || TransactionOwner == s) return;
        Leave();
        Enter(s);
    }

    public void Leave()
    {
        lock (_sync) { _busy = false; Monitor.PulseAll(_sync); }
    }

    public int Run(string sql)
    {
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        return cmd.ExecuteNonQuery();
    }

    public object Scalar(string sql)
    {
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        var v = cmd.ExecuteScalar();
        return v is DBNull ? null : v;
    }

    public static string Unquote(string name)
    {
        var parts = name.Split('.');
        return parts[^1].Trim().Trim('[', ']', '"');
    }

    public TableInfo Find(string name) =>
        Tables.TryGetValue(name, out var t) ? t : name.StartsWith('#') ? Current?.TempTable(name) : null;

    object ObjectId(object name)
    {
        if (name is not string s) return DBNull.Value;
        var n = Unquote(s);
        bool exists = Find(n) != null || Views.ContainsKey(n) || Procs.ContainsKey(n) || Functions.ContainsKey(n) || TableTypes.ContainsKey(n);
        return exists ? IdOf(n) : DBNull.Value;
    }

    public string ScalarFunctionCall(string name, string args) =>
        "UDF(" + "'" + name + "'" + (args.Length > 0 ? ", " + args : "") + ")";

    // ---------------------------------------------------------------- tables

    /// <summary>Creates the SQLite table of a definition, with the triggers that keep identity and rowversion.</summary>
    public void CreateTable(TableInfo t)
    {
        var q = Translator.Q(t.SqliteName);
        var pk = t.PrimaryKey.Count == 1 ? t.Col(t.PrimaryKey[0]) : null;
        bool rowidKey = pk != null && pk.Identity;
        var parts = new List<string>();
        foreach (var c in t.Columns)
        {
            if (rowidKey && c == pk) { parts.Add(Translator.Q(c.Name) + " INTEGER PRIMARY KEY AUTOINCREMENT"); continue; }
            var sb = new StringBuilder(Translator.Q(c.Name)).Append(' ').Append(c.Type.Declaration);
            if (c.Type.IsString || c.Type.Name == "uniqueidentifier") sb.Append(" COLLATE NOCASE");
            if (c.Computed != null) sb.Append(" GENERATED ALWAYS AS (").Append(c.Computed).Append(") VIRTUAL");
            else
            {
                if (!c.Nullable && !c.Identity && !c.Type.IsRowVersion) sb.Append(" NOT NULL");
                if (c.Default != null) sb.Append(" DEFAULT (").Append(c.Default).Append(')');
            }
            parts.Add(sb.ToString());
        }
        if (t.PrimaryKey.Count > 0 && !rowidKey) parts.Add("PRIMARY KEY (" + string.Join(", ", t.PrimaryKey.Select(Translator.Q)) + ")");
        foreach (var u in t.Uniques) parts.Add("UNIQUE (" + string.Join(", ", u.Select(Translator.Q)) + ")");
        foreach (var f in t.ForeignKeys)
            parts.Add("FOREIGN KEY (" + string.Join(", ", f.Columns.Select(Translator.Q)) + ") REFERENCES " + Translator.Q(Find(f.Table)?.SqliteName ?? f.Table)
                + (f.Referenced.Count > 0 ? " (" + string.Join(", ", f.Referenced.Select(Translator.Q)) + ")" : "") + $" ON DELETE {f.OnDelete} ON UPDATE {f.OnUpdate}");
        string temp = t.Temp ? "TEMP " : "";
        Run($"CREATE {temp}TABLE {q} (" + string.Join(", ", parts) + ")");
        if (rowidKey && pk.Seed != 1)
            Run($"INSERT INTO sqlite_sequence (name, seq) VALUES ('{t.SqliteName.Replace("'", "''")}', {pk.Seed - 1})");
        var id = t.Identity;
        if (id != null && !rowidKey)
            Run($"CREATE {temp}TRIGGER {Translator.Q(t.SqliteName + "__id")} AFTER INSERT ON {q} WHEN NEW.{Translator.Q(id.Name)} IS NULL BEGIN " +
                $"UPDATE {q} SET {Translator.Q(id.Name)} = (SELECT IFNULL(MAX({Translator.Q(id.Name)}), {id.Seed - id.Increment}) + {id.Increment} FROM {q}) WHERE rowid = NEW.rowid; END");
        var rv = t.Columns.FirstOrDefault(c => c.Type.IsRowVersion);
        if (rv != null)
            foreach (var ev in new[] { "INSERT", "UPDATE" })
                Run($"CREATE {temp}TRIGGER {Translator.Q(t.SqliteName + "__rv_" + ev)} AFTER {ev} ON {q} BEGIN " +
                    $"UPDATE {q} SET {Translator.Q(rv.Name)} = RVNEXT() WHERE rowid = NEW.rowid; END");
        foreach (var ix in t.Indexes)
            Run($"CREATE {(ix.Unique ? "UNIQUE " : "")}INDEX {Translator.Q(t.SqliteName + "__" + ix.Name)} ON {q} (" + string.Join(", ", ix.Columns.Select(Translator.Q)) + ")");
        BySqlite[t.SqliteName] = t;
        if (!t.Temp) Tables[t.Name] = t;
    }

    /// <summary>Builds the table anew from its changed definition and keeps its rows. Foreign keys are off meanwhile
    /// (outside a transaction; SQLite ignores the switch within one), so that dropping the old table removes no rows
    /// that reference it.</summary>
    public void Rebuild(TableInfo t, IEnumerable<string> keptColumns)
    {
        var copy = Translator.Q(t.SqliteName + "__copy");
        var kept = string.Join(", ", keptColumns.Select(Translator.Q));
        Run("PRAGMA foreign_keys = OFF");
        try
        {
            Run($"CREATE TEMP TABLE {copy} AS SELECT * FROM {Translator.Q(t.SqliteName)}");
            Run($"DROP TABLE {Translator.Q(t.SqliteName)}");
            CreateTable(t);
            if (kept.Length > 0) Run($"INSERT INTO {Translator.Q(t.SqliteName)} ({kept}) SELECT {kept} FROM {copy}");
            Run($"DROP TABLE {copy}");
        }
        finally { Run("PRAGMA foreign_keys = ON"); }
    }

    public void DropTable(TableInfo t)
    {
        Run($"DROP TABLE IF EXISTS {Translator.Q(t.SqliteName)}");
        BySqlite.Remove(t.SqliteName);
        if (!t.Temp) Tables.Remove(t.Name);
    }
}
