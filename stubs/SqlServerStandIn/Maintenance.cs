// Stand-in for Microsoft SQL Server for tries and tests: BACKUP DATABASE and RESTORE of disk files (a backup file
// is a copy of the SQLite store), msdb's backup history, DBCC SHRINKDATABASE/SHRINKFILE (VACUUM), ALTER INDEX …
// REBUILD and REORGANIZE (REINDEX), and the catalog views sys.tables, sys.partitions, sys.allocation_units and
// sys.database_files with the store's own figures.
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed partial class Session
{
    /// <summary>The SQLite application_id that marks a file as a backup of the stand-in.</summary>
    const long BackupMark = 0x53514253;

    /// <summary>BACKUP DATABASE … TO DISK: a copy of the store in the file (a name without a folder goes into the backup
    /// folder), which then holds this one backup set, as WITH INIT writes it; msdb keeps the history.</summary>
    void Backup(BackupDatabaseStatement b, Scope sc)
    {
        if (TranCount > 0) throw new SqlError(3021, "Cannot perform a backup or restore operation within a transaction.");
        var path = DiskFile(b.Devices, sc);
        var database = b.DatabaseName.Identifier?.Value ?? Convert.ToString(Eval(b.DatabaseName.ValueExpression, sc, out _));
        var name = b.Options.FirstOrDefault(o => o.OptionKind == BackupOptionKind.Name) is { } o ? Eval(o.Value, sc, out _) : DBNull.Value;
        var start = DateTime.Now;
        try
        {
            File.Delete(path);
            using var file = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false }.ToString());
            file.Open();
            Db.Conn.BackupDatabase(file);
            using var mark = file.CreateCommand();
            mark.CommandText = $"PRAGMA application_id = {BackupMark}";
            mark.ExecuteNonQuery();
        }
        catch (Exception e) when (e is IOException or UnauthorizedAccessException or SqliteException)
        {
            throw new SqlError(3201, $"Cannot open backup device '{path}'. Operating system error ({e.Message}).");
        }
        var history = Db.Conn.CreateCommand();
        history.CommandText = "INSERT INTO msdb.backupmediafamily (media_set_id, physical_device_name, device_type) SELECT IFNULL(MAX(media_set_id), 0) + 1, @path, 2 FROM msdb.backupmediafamily; " +
            "INSERT INTO msdb.backupset (media_set_id, name, database_name, type, backup_start_date, backup_finish_date) SELECT MAX(media_set_id), @name, @database, 'D', @start, GETDATE() FROM msdb.backupmediafamily";
        history.Parameters.AddWithValue("@path", path);
        history.Parameters.AddWithValue("@name", name);
        history.Parameters.AddWithValue("@database", database);
        history.Parameters.AddWithValue("@start", SqlType.ToStore(start));
        using (history) history.ExecuteNonQuery();
        Info($"BACKUP DATABASE successfully processed {Db.FilePages().Used} pages in {(DateTime.Now - start).TotalSeconds:0.000} seconds.", sc);
    }

    /// <summary>RESTORE VERIFYONLY checks that the file is an intact backup; RESTORE DATABASE puts its copy in place of the
    /// store, after ending another session's open transaction (as WITH ROLLBACK IMMEDIATE does). The catalog stays: the
    /// backup must hold the tables the database has.</summary>
    void Restore(RestoreStatement r, Scope sc)
    {
        if (r.Kind is not (RestoreStatementKind.Database or RestoreStatementKind.VerifyOnly))
            throw new SqlError(40000, $"The SQL Server stand-in does not support RESTORE {r.Kind}.");
        var path = DiskFile(r.Devices, sc);
        if (!File.Exists(path)) throw new SqlError(3201, $"Cannot open backup device '{path}'. Operating system error 2(The system cannot find the file specified.).");
        using var file = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, Mode = SqliteOpenMode.ReadOnly }.ToString());
        HashSet<string> tables;
        try
        {
            file.Open();
            using var check = file.CreateCommand();
            check.CommandText = "PRAGMA application_id";
            bool valid = (long)check.ExecuteScalar() == BackupMark;
            check.CommandText = "PRAGMA quick_check";
            valid &= (string)check.ExecuteScalar() == "ok";
            if (!valid) throw new SqlError(3241, $"The media family on device '{path}' is incorrectly formed. SQL Server cannot process this media family.");
            tables = TableNames(file);
        }
        catch (SqliteException)
        {
            throw new SqlError(3241, $"The media family on device '{path}' is incorrectly formed. SQL Server cannot process this media family.");
        }
        if (r.Kind == RestoreStatementKind.VerifyOnly) { Info("The backup set on file 1 is valid.", sc); return; }
        if (TranCount > 0) throw new SqlError(3021, "Cannot perform a backup or restore operation within a transaction.");
        if (!tables.SetEquals(TableNames(Db.Conn)))
            throw new SqlError(3013, "RESTORE DATABASE is terminating abnormally: the backup holds other tables than the database.");
        Db.TransactionOwner?.Rollback();
        file.BackupDatabase(Db.Conn);
        Info($"RESTORE DATABASE successfully processed {Db.FilePages().Used} pages.", sc);
    }

    static HashSet<string> TableNames(SqliteConnection c)
    {
        var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        using var cmd = c.CreateCommand();
        cmd.CommandText = "SELECT name FROM main.sqlite_schema WHERE type = 'table' AND name NOT LIKE 'sqlite%'";
        using var r = cmd.ExecuteReader();
        while (r.Read()) names.Add(r.GetString(0));
        return names;
    }

    /// <summary>ALTER INDEX ALL (or one index) ON a table REBUILD or REORGANIZE: SQLite builds the table's indexes, or
    /// that one, anew (REINDEX).</summary>
    void AlterIndex(AlterIndexStatement a)
    {
        var name = a.OnName.BaseIdentifier.Value;
        var t = Db.Find(name) ?? throw new SqlError(1088, $"Cannot find the object \"{name}\" because it does not exist or you do not have permissions.");
        if (a.AlterIndexType is not (AlterIndexType.Rebuild or AlterIndexType.Reorganize))
            throw new SqlError(40000, $"The SQL Server stand-in does not support ALTER INDEX … {a.AlterIndexType}.");
        var index = a.All ? t.SqliteName
            : t.Indexes.Where(x => x.Name.Equals(a.Name.Value, StringComparison.OrdinalIgnoreCase)).Select(x => t.SqliteName + "__" + x.Name).FirstOrDefault()
              ?? throw new SqlError(2727, $"Cannot find index '{a.Name.Value}'.");
        NonQuery("REINDEX " + Translator.Q(index));
    }

    /// <summary>The full path of the first DISK device.</summary>
    string DiskFile(IList<DeviceInfo> devices, Scope sc)
    {
        var device = devices.FirstOrDefault(d => d.DeviceType == DeviceType.Disk && d.PhysicalDevice != null)
            ?? throw new SqlError(40000, "The SQL Server stand-in backs up to and restores from DISK files only.");
        var file = Convert.ToString(Eval(device.PhysicalDevice, sc, out _));
        return Path.GetFullPath(Path.IsPathRooted(file) ? file : Path.Combine(Db.BackupFolder, file));
    }

    /// <summary>A catalog view as a derived table, built when the query names it: one data file, and per table its rows and
    /// the pages its b-tree takes in the store, in SQL Server's 8 KB pages.</summary>
    public string CatalogView(string view)
    {
        var tables = Db.Tables.Values.Where(t => !t.Temp).ToList();
        string[] cols;
        IEnumerable<object[]> rows;
        switch (view.ToLowerInvariant())
        {
            case "tables":
                cols = new[] { "name", "object_id", "schema_id", "type", "type_desc" };
                rows = tables.Select(t => new object[] { t.Name, Database.IdOf(t.Name), 1L, "U", "USER_TABLE" });
                break;
            case "partitions":
                cols = new[] { "partition_id", "object_id", "index_id", "partition_number", "rows" };
                rows = tables.Select(t => new object[] { Database.IdOf(t.Name), Database.IdOf(t.Name), t.PrimaryKey.Count > 0 ? 1L : 0L, 1L,
                    Db.Scalar($"SELECT COUNT(*) FROM {Translator.Q(t.SqliteName)}") });
                break;
            case "allocation_units":
                {
                    var pages = Db.TablePages();
                    cols = new[] { "allocation_unit_id", "type", "type_desc", "container_id", "total_pages", "used_pages", "data_pages" };
                    rows = tables.Select(t => pages.GetValueOrDefault(t.SqliteName)).Zip(tables, (p, t) => new object[] { Database.IdOf(t.Name), 1L, "IN_ROW_DATA", Database.IdOf(t.Name), p, p, p });
                    break;
                }
            case "database_files":
                cols = new[] { "file_id", "type", "type_desc", "name", "physical_name", "state", "size", "max_size" };
                rows = new[] { new object[] { 1L, 0L, "ROWS", DatabaseName, ":memory:", 0L, Db.FilePages().Size, -1L } };
                break;
            default: throw new SqlError(208, $"Invalid object name 'sys.{view}'.");
        }
        var values = rows.Select(r => "(" + string.Join(", ", r.Select(Translator.LitOf)) + ")").ToList();
        var select = "SELECT " + string.Join(", ", cols.Select((c, i) => (values.Count > 0 ? $"column{i + 1}" : "NULL") + " AS " + Translator.Q(c)));
        return "(" + select + (values.Count > 0 ? " FROM (VALUES " + string.Join(", ", values) + ")" : " LIMIT 0") + ")";
    }
}

sealed partial class Database
{
    /// <summary>Where a backup file named without a folder goes.</summary>
    public string BackupFolder;

    public static long IdOf(string name) => StringComparer.OrdinalIgnoreCase.GetHashCode(name) & 0x7FFFFFFF;

    /// <summary>msdb's backup history, beside the database: a restore leaves it as it is.</summary>
    void CreateMsdb()
    {
        Run("ATTACH DATABASE ':memory:' AS msdb");
        Run("CREATE TABLE msdb.backupmediafamily (media_set_id INT, physical_device_name NVARCHAR(260) COLLATE NOCASE, device_type TINYINT)");
        Run("CREATE TABLE msdb.backupset (backup_set_id INTEGER PRIMARY KEY, media_set_id INT, name NVARCHAR(128) COLLATE NOCASE, " +
            "database_name NVARCHAR(128) COLLATE NOCASE, type CHAR(1), backup_start_date DATETIME, backup_finish_date DATETIME)");
        Conn.CreateFunction("FILEPROPERTY", (string file, string property) =>
            string.Equals(file, Current?.DatabaseName, StringComparison.OrdinalIgnoreCase) && string.Equals(property, "SpaceUsed", StringComparison.OrdinalIgnoreCase)
                ? FilePages().Used : (object)DBNull.Value);
    }

    /// <summary>The store's size and the part in use, in SQL Server's 8 KB pages.</summary>
    public (long Size, long Used) FilePages()
    {
        long size = (long)Scalar("PRAGMA main.page_size"), count = (long)Scalar("PRAGMA main.page_count"), free = (long)Scalar("PRAGMA main.freelist_count");
        return ((count * size + 8191) / 8192, ((count - free) * size + 8191) / 8192);
    }

    /// <summary>The pages of each table's b-tree with its overflow pages, in 8 KB pages, walked in a copy of the store
    /// (SQLite's file format; this SQLite lacks the dbstat table).</summary>
    public Dictionary<string, long> TablePages()
    {
        var handle = SQLitePCL.raw.sqlite3_serialize(Conn.Handle, "main", out long length, 0);
        var image = new byte[length];
        System.Runtime.InteropServices.Marshal.Copy(handle, image, 0, (int)length);
        SQLitePCL.raw.sqlite3_free(handle);
        int pageSize = image[16] << 8 | image[17];
        if (pageSize == 1) pageSize = 65536;
        int usable = pageSize - image[20];
        long Walk(long page)
        {
            int at = (int)((page - 1) * pageSize), hdr = at + (page == 1 ? 100 : 0);
            byte kind = image[hdr];
            bool interior = kind is 2 or 5;
            int cells = image[hdr + 3] << 8 | image[hdr + 4], pointers = hdr + (interior ? 12 : 8);
            long pages = 1;
            for (int i = 0; i < cells; i++)
            {
                int cell = at + (image[pointers + 2 * i] << 8 | image[pointers + 2 * i + 1]);
                if (interior) { pages += Walk(UInt32(cell)); cell += 4; }
                if (kind == 5) continue;   // an interior table cell holds no payload
                long payload = Varint(ref cell);
                long max = kind == 13 ? usable - 35 : (usable - 12) * 64 / 255 - 23, min = (usable - 12) * 32 / 255 - 23;
                if (payload <= max) continue;
                long local = min + (payload - min) % (usable - 4);
                if (local > max) local = min;
                pages += (payload - local + usable - 5) / (usable - 4);
            }
            return interior ? pages + Walk(UInt32(hdr + 8)) : pages;
        }
        long UInt32(int at) => (long)image[at] << 24 | (long)image[at + 1] << 16 | (long)image[at + 2] << 8 | image[at + 3];
        long Varint(ref int at)
        {
            long v = 0;
            for (int i = 0; i < 9; i++)
            {
                byte b = image[at++];
                if (i == 8) return v << 8 | b;
                v = v << 7 | (long)(b & 0x7F);
                if (b < 0x80) break;
            }
            return v;
        }
        var result = new Dictionary<string, long>(StringComparer.OrdinalIgnoreCase);
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = "SELECT name, rootpage FROM main.sqlite_schema WHERE type = 'table' AND rootpage > 0";
        using var r = cmd.ExecuteReader();
        while (r.Read()) result[r.GetString(0)] = (Walk(r.GetInt64(1)) * pageSize + 8191) / 8192;
        return result;
    }
}
