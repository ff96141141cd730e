// Stand-in for Microsoft SQL Server for tries and tests. It listens for TDS on 127.0.0.1, takes the
// logins of System.Data.SqlClient without encryption (with MARS, over SMP, when asked), answers SQL batches,
// RPC calls (sp_executesql, stored procedures, table-valued parameters) and transaction requests, and keeps
// the data in SQLite.
// Start: dotnet run --project stubs/SqlServerStandIn -- --port 14330 --schema 004_Valvivio/Database/Schema.sql
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

static class Program
{
    public static bool Verbose;

    static int Main(string[] args)
    {
        int port = 14330;
        var schemas = new List<string>();
        string backup = null;
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[++i]); break;
                case "--schema": schemas.Add(args[++i]); break;
                case "--backup": backup = args[++i]; break;
                case "--verbose": Verbose = true; break;
                default:
                    Console.Error.WriteLine("usage: SqlServerStandIn [--port N] [--schema FILE.sql]... [--backup FOLDER] [--verbose]");
                    return 2;
            }
        }
        var db = new Database { BackupFolder = Path.GetFullPath(backup ?? Path.Combine(Path.GetTempPath(), $"SqlServerStandIn-{port}", "Backup")) };
        Directory.CreateDirectory(db.BackupFolder);
        foreach (var file in schemas) RunSchema(db, file);
        // It binds to the loopback address only, so unlike SQL Server no other machine can
        // connect.
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}; backups go to {db.BackupFolder}");
        // Session ids count up from 51 and are never reused, where SQL Server hands freed ids out
        // again.
        int spid = 51;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var id = spid++;
            new Thread(() => Session.Serve(db, client, id)) { IsBackground = true }.Start();
        }
    }

    /// <summary>Runs a T-SQL script batch by batch (split on GO); what fails is told and skipped.</summary>
    static void RunSchema(Database db, string file)
    {
        var text = File.ReadAllText(file);
        var session = new Session(db, 0, new TdsWriter(Stream.Null));
        var batches = Regex.Split(text, @"^\s*GO\s*(?:--.*)?$", RegexOptions.Multiline | RegexOptions.IgnoreCase);
        int line = 1, failed = 0;
        db.Enter(session);
        try
        {
            foreach (var batch in batches)
            {
                var sc = new Scope();
                session.HadError = false;
                try { session.RunText(batch, sc); }
                catch (SqlError e) { session.ReportSchema(e, line); }
                catch (BatchAborted) { }
                if (session.HadError) failed++;
                line += batch.Count(c => c == '\n');
            }
        }
        finally { db.Leave(); }
        Console.WriteLine($"Schema {file}: {batches.Length} batches, {failed} with errors; {db.Tables.Count} tables, {db.Views.Count} views, {db.Procs.Count} procedures, {db.TableTypes.Count} table types.");
    }
}

sealed partial class Session
{
    public void ReportSchema(SqlError e, int batchLine) =>
        Console.Error.WriteLine($"schema: batch at line {batchLine}: error {e.Number}: {e.Message}");

    public static void Serve(Database db, TcpClient client, int spid)
    {
        using var stream = client.GetStream();
        var session = new Session(db, spid, new TdsWriter(stream));
        try
        {
            while (true)
            {
                var (type, payload, reset) = session.ReadMessage(stream);
                if (payload == null) break;
                if (reset) session.Reset();
                session.Handle(type, payload);
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine($"[{spid}] {e}"); }
        finally
        {
            db.Enter(session);
            try { session.EndSession(); } finally { db.Leave(); }
            client.Dispose();
        }
    }

    readonly Dictionary<ushort, (MemoryStream Data, bool Reset)> _partial = new();

    /// <summary>One message; reset tells that SqlClient took the connection from its pool (RESETCONNECTION).
    /// Under MARS the packets come in SMP frames, and the message is answered on the session it came on.</summary>
    (byte, byte[], bool) ReadMessage(Stream s)
    {
        while (true)
        {
            var (sid, packet) = W.Smp ? ReadFrame(s) : ReadPacket(s);
            if (packet == null) return (0, null, false);
            if (packet.Length == 0) continue;
            var (data, reset) = _partial.TryGetValue(sid, out var part) ? part : (new MemoryStream(), false);
            data.Write(packet, 8, packet.Length - 8);
            reset |= (packet[1] & 0x18) != 0;
            if ((packet[1] & 1) == 0)
            {
                _partial[sid] = (data, reset);
                if (W.Smp) { W.SmpFrame(0x02, sid, Array.Empty<byte>(), 0, 0); s.Flush(); }   // ACK: room for the rest of the message
                continue;
            }
            _partial.Remove(sid);
            W.Sid = sid;
            return (packet[0], data.ToArray(), reset);
        }
    }

    static (ushort, byte[]) ReadPacket(Stream s)
    {
        var header = new byte[8];
        if (!ReadExactly(s, header)) return (0, null);
        var packet = new byte[(header[2] << 8) | header[3]];
        header.CopyTo(packet, 0);
        return (0, ReadExactly(s, packet, 8) ? packet : null);
    }

    /// <summary>One SMP frame: DATA gives its packet; SYN (a session opens), ACK (the client's window) and FIN (a session
    /// closes) give an empty one.</summary>
    (ushort, byte[]) ReadFrame(Stream s)
    {
        var header = new byte[16];
        if (!ReadExactly(s, header)) return (0, null);
        ushort sid = BitConverter.ToUInt16(header, 2);
        var body = new byte[BitConverter.ToInt32(header, 4) - 16];
        if (!ReadExactly(s, body)) return (0, null);
        if (header[1] == 0x08)
        {
            W.Sessions[sid] = (W.Sessions.GetValueOrDefault(sid).Sent, BitConverter.ToUInt32(header, 8));
            return (sid, body);
        }
        if (header[1] == 0x04) { W.Sessions.Remove(sid); _partial.Remove(sid); }
        return (sid, Array.Empty<byte>());
    }

    static bool ReadExactly(Stream s, byte[] buf, int pos = 0)
    {
        while (pos < buf.Length)
        {
            int n = s.Read(buf, pos, buf.Length - pos);
            if (n == 0) return false;
            pos += n;
        }
        return true;
    }

    void Handle(byte type, byte[] payload)
    {
        switch (type)
        {
            case 0x12: PreLogin(payload); break;
            case 0x10: Login(payload); break;
            case 0x01: Request(() => Batch(payload), true); break;
            case 0x03: Request(() => Rpc(payload), true); break;
            case 0x0E: Request(() => TransactionRequest(payload)); break;
            // Messages are read only after the previous request has finished, so an attention is
            // answered at once and cancels nothing, where SQL Server stops the running batch.
            case 0x06: W.Done(0xFD, TdsWriter.DoneAttn, 0, 0); W.Flush(); break;
            default: throw new IOException($"TDS message type 0x{type:X2} is not supported");
        }
    }

    bool _mars;

    void PreLogin(byte[] p)
    {
        // MARS as the client asks for it: its option 4.
        for (int i = 0; i + 4 < p.Length && p[i] != 0xFF; i += 5)
            if (p[i] == 4 && p[i + 4] > 0) _mars = p[(p[i + 1] << 8) | p[i + 2]] == 1;
        // VERSION, ENCRYPTION (not supported: no TLS at all), INSTOPT, THREADID, MARS, terminator.
        var opts = new (byte Token, byte[] Data)[]
        {
            (0, new byte[] { 11, 0, 0x17, 0x70, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[4]), (4, new byte[] { (byte)(_mars ? 1 : 0) })
        };
        int offset = opts.Length * 5 + 1;
        foreach (var o in opts)
        {
            W.Byte(o.Token); W.Byte((byte)(offset >> 8)); W.Byte((byte)offset); W.Byte(0); W.Byte((byte)o.Data.Length);
            offset += o.Data.Length;
        }
        W.Byte(0xFF);
        foreach (var o in opts) W.Bytes(o.Data);
        W.Flush(4);
    }

    void Login(byte[] p)
    {
        uint tds = BitConverter.ToUInt32(p, 4);
        int packetSize = BitConverter.ToInt32(p, 8);
        string Field(int at) => Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2);
        // Any user name is accepted and no password is checked, unlike SQL Server's login.
        UserName = Field(40);
        if (UserName.Length == 0) UserName = "sa";
        var db = Field(68);
        // The database named at login is taken as given, without SQL Server's error 4060 for one
        // that does not exist.
        if (db.Length > 0) DatabaseName = db;
        if (tds > 0x74000004 || tds < 0x72090002) tds = 0x74000004;
        if (Program.Verbose) Console.WriteLine($"[{Spid}] login {UserName} database {DatabaseName} TDS 0x{tds:X8} packet {packetSize}");
        W.EnvChange(1, DatabaseName, "master");
        W.CollationChange();
        W.EnvChange(2, "us_english", "");
        W.LoginAck(tds);
        if (packetSize >= 512 && packetSize <= 32767)
        {
            W.EnvChange(4, packetSize.ToString(), "4096");
        }
        W.Done(0xFD, 0, 0, 0);
        W.Flush();
        if (packetSize >= 512 && packetSize <= 32767) W.PacketSize = packetSize;
        W.Smp = _mars;   // with MARS, SMP frames from here on
    }

    /// <summary>One request under the database lock, then the transaction state the client must learn and the last DONE.
    /// A batch or RPC (mayRead) runs at once beside another session's open transaction as long as it only reads (Decide).</summary>
    void Request(Action run, bool mayRead = false)
    {
        Db.Enter(this, mayRead);
        _undecided = mayRead;
        HadError = false;
        _wasInTran = TranCount > 0;
        try
        {
            try { run(); }
            catch (BatchAborted) { FinalDone(0xFD, TdsWriter.DoneError, 0); }
            catch (SqlError e) { Report(e, new Scope()); FinalDone(0xFD, TdsWriter.DoneError, 0); }
        }
        finally { Db.Leave(); }
        W.Flush();
    }

    byte[] _descriptor = new byte[8];
    long _tranNumber;

    bool _wasInTran, _undecided;

    /// <summary>Before the first statement of a request entered as one that may only read: unless all its statements
    /// are SELECT without INTO or SET options (none given: it writes), it waits for another session's open transaction.</summary>
    void Decide(IEnumerable<TSqlStatement> statements)
    {
        if (!_undecided) return;
        _undecided = false;
        if (statements == null || !statements.All(st => st is SelectStatement { Into: null } or PredicateSetStatement))
            Db.AwaitTransaction(this);
    }

    /// <summary>The last DONE of a request (or of one RPC), after telling the client of a transaction begun or ended.</summary>
    void FinalDone(byte token, ushort status, ushort curCmd)
    {
        bool inTran = TranCount > 0;
        if (!_wasInTran && inTran)
        {
            _descriptor = BitConverter.GetBytes(((long)Spid << 32) | ++_tranNumber);
            W.EnvChangeBytes(8, _descriptor, Array.Empty<byte>());
        }
        else if (_wasInTran && !inTran)
            W.EnvChangeBytes(_lastEndWasCommit ? (byte)9 : (byte)10, Array.Empty<byte>(), _descriptor);
        _wasInTran = inTran;
        W.Done(token, status, curCmd, 0);
    }

    bool _lastEndWasCommit = true;

    void Batch(byte[] payload)
    {
        var r = new TdsReader(payload);
        r.SkipAllHeaders();
        var text = Encoding.Unicode.GetString(payload, r.Pos, payload.Length - r.Pos);
        if (Program.Verbose) Console.WriteLine($"[{Spid}] batch: {text}");
        var sc = new Scope();
        try { RunText(text, sc); }
        catch (SqlError e) { Report(e, sc); }
        catch (BatchAborted) { }
        finally { EndScope(sc); }
        FinalDone(0xFD, HadError ? TdsWriter.DoneError : (ushort)0, 0);
    }

    void Rpc(byte[] payload)
    {
        var r = new TdsReader(payload);
        r.SkipAllHeaders();
        while (!r.AtEnd)
        {
            int nameLen = r.UShort();
            // Of the procedures named by id, only sp_executesql (10) is known; others such as
            // sp_prepare or sp_execute end in error 2812 here.
            string name = nameLen == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "sp_unsupported") : r.Unicode(nameLen);
            r.UShort();
            var sc = new Scope { InProc = true, Proc = name };
            var args = new List<Arg>();
            while (!r.AtEnd && r.Peek() is not (0x80 or 0xFF))
            {
                var a = new Arg { Name = r.BVarChar() };
                if (a.Name.Length == 0) a.Name = null;
                byte status = r.Byte();
                a.Output = (status & 1) != 0;
                a.IsDefault = (status & 2) != 0;
                var ti = r.TypeInfo();
                a.Type = ti.ToSqlType();
                if (ti.Token == 0xF3) a.Table = TableValuedParameter(r, ti, a.Name ?? "@tvp", sc, name);
                else a.Value = SqlType.ToStore(r.Value(ti));
                args.Add(a);
            }
            bool more = !r.AtEnd;
            if (more) r.Byte();
            if (Program.Verbose)
                Console.WriteLine($"[{Spid}] rpc {name}: " + string.Join(", ", args.Select(a => $"{a.Name}={(a.Table != null ? "(table)" : a.Value)}{(a.Output ? " OUTPUT" : "")}")));
            int ret = 0;
            bool errorBefore = HadError;
            try
            {
                if (name == "sp_executesql") ret = ExecuteSql(args, sc);
                else if (Db.Procs.TryGetValue(name, out var proc)) ret = CallProc(proc, args);
                else throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
            }
            catch (SqlError e) { Report(e, sc); }
            catch (BatchAborted) { }
            finally { EndScope(sc); }
            W.ReturnStatus(ret);
            for (int i = 0; i < args.Count; i++)
                if (args[i].Output && args[i].Table == null)
                    W.ReturnValue(i, args[i].Name ?? "", args[i].Type, args[i].OutputValue);
            FinalDone(0xFE, (ushort)((more ? TdsWriter.DoneMore : 0) | (HadError && !errorBefore ? TdsWriter.DoneError : 0)), 0xE0);
        }
    }

    TableInfo TableValuedParameter(TdsReader r, TypeInfo ti, string name, Scope sc, string proc)
    {
        // A stored procedure call may leave the type name out; the procedure's parameter declares it.
        string typeName = ti.TypeName;
        if (string.IsNullOrEmpty(typeName) && Db.Procs.TryGetValue(proc, out var p))
            typeName = p.Parameters.FirstOrDefault(x => string.Equals(x.VariableName.Value, name, StringComparison.OrdinalIgnoreCase))?.DataType.Name.BaseIdentifier.Value;
        Decide(null);   // the table variable is written before the statements are known
        int count = r.UShort();
        var cols = new List<(TypeInfo Type, bool Default)>();
        if (count != 0xFFFF)
            for (int i = 0; i < count; i++)
            {
                r.UInt();
                int flags = r.UShort();
                var cti = r.TypeInfo();
                r.BVarChar();
                cols.Add((cti, (flags & 0x200) != 0));
            }
        while (true)
        {
            byte tok = r.Byte();
            if (tok == 0x10) { int n = r.UShort(); r.Bytes(n * 3); }
            else if (tok == 0x11) { int n = r.UShort(); r.Bytes(n * 2); }
            else break;
        }
        var rows = new List<object[]>();
        while (r.Byte() == 0x01)
            rows.Add(cols.Select(c => c.Default ? null : SqlType.ToStore(r.Value(c.Type))).ToArray());
        var t = NewTableVariable(name, TableType(typeName), sc);
        var names = t.Columns.Select(c => c.Name).ToList();
        // Columns beyond those the table type declares are dropped without error, where SQL Server
        // rejects such a table-valued parameter.
        var kept = Enumerable.Range(0, cols.Count).Where(i => !cols[i].Default && i < names.Count).ToList();
        InsertRows(t, kept.Select(i => names[i]).ToList(), rows.Select(row => kept.Select(i => row[i]).ToArray()).ToList());
        return t;
    }

    void TransactionRequest(byte[] payload)
    {
        var r = new TdsReader(payload);
        r.SkipAllHeaders();
        int kind = r.UShort();
        var sc = new Scope();
        switch (kind)
        {
            case 5:   // begin
                // The isolation level that a begin request carries is not read.
                if (TranCount++ == 0) { NonQuery("BEGIN"); Db.TransactionOwner = this; }
                break;
            case 7:   // commit
                if (TranCount > 0) { TranCount = 0; NonQuery("COMMIT"); Db.TransactionOwner = null; _lastEndWasCommit = true; }
                break;
            case 8:   // rollback
                // A rollback request undoes the whole transaction even when it names a save point,
                // and a save point request (9) does nothing.
                if (TranCount > 0) Rollback();
                break;
            case 9: break;   // save point: SqlTransaction.Save, not used by the callers
            default: throw new SqlError(40000, $"Transaction request {kind} is not supported by the SQL Server stand-in.");
        }
        if (Program.Verbose) Console.WriteLine($"[{Spid}] transaction request {kind}, @@TRANCOUNT {TranCount}");
        FinalDone(0xFD, 0, 0);
    }
}
