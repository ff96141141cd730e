// Stand-in for Microsoft SQL Server for tries and tests: the TDS wire format (packets, tokens, data types)
// as System.Data.SqlClient speaks it, without encryption.
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>A T-SQL data type as the stand-in keeps it: its name, length (-1 = max), precision and scale.</summary>
sealed class SqlType
{
    public string Name = "nvarchar";
    public int Length = 4000;
    public byte Precision = 18, Scale;
    public string TableTypeName;   // for table-valued parameters

    public static SqlType Of(string name, int length = 0, byte precision = 18, byte scale = 0) =>
        new() { Name = name.ToLowerInvariant(), Length = length, Precision = precision, Scale = scale };

    /// <summary>Reads a type name as SQLite gives it back from a column's declaration, e.g. "NVARCHAR(50)".</summary>
    public static SqlType Parse(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        decl = decl.Trim();
        int p = decl.IndexOf('(');
        string name = (p < 0 ? decl : decl[..p]).Trim().ToLowerInvariant();
        var t = Of(name, DefaultLength(name));
        if (p >= 0)
        {
            var args = decl[(p + 1)..].TrimEnd(')').Split(',');
            if (args[0].Trim().Equals("max", StringComparison.OrdinalIgnoreCase)) t.Length = -1;
            else if (name is "decimal" or "numeric")
            {
                t.Precision = byte.Parse(args[0]);
                if (args.Length > 1) t.Scale = byte.Parse(args[1]);
            }
            else if (int.TryParse(args[0], out var n)) t.Length = n;
        }
        return t;
    }

    static int DefaultLength(string name) => name switch
    {
        "char" or "varchar" or "nchar" or "nvarchar" or "binary" or "varbinary" => 1,
        "sysname" => 128,
        "text" or "ntext" or "image" or "xml" => -1,
        _ => 0
    };

    /// <summary>
    /// time and sql_variant count as strings here, so FromStore gives their text and TdsWriter
    /// sends them as nvarchar. SQL Server sends time with its own type token (0x29), which
    /// SqlClient reads as a TimeSpan, and sends sql_variant with its own variant type.
    /// </summary>
    public bool IsString => Name is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml" or "sql_variant" or "time";
    public bool IsBinary => Name is "binary" or "varbinary" or "image";
    public bool IsRowVersion => Name is "timestamp" or "rowversion";
    public bool IsDate => Name is "datetime" or "smalldatetime" or "datetime2" or "date" or "datetimeoffset";
    public bool IsInteger => Name is "int" or "bigint" or "smallint" or "tinyint";

    /// <summary>The declaration written into SQLite; SQLite hands it back as the column's declared type.</summary>
    public string Declaration => Name switch
    {
        "decimal" or "numeric" => $"{Name.ToUpperInvariant()}({Precision},{Scale})",
        _ when (IsString || IsBinary) && Length != 0 => $"{Name.ToUpperInvariant()}({(Length < 0 ? -1 : Length)})",   // (-1) is MAX: SQLite takes only numbers
        _ => Name.ToUpperInvariant()
    };

    public override string ToString() => Declaration;

    /// <summary>Turns a value from the client or from T-SQL into what SQLite stores for this type.</summary>
    public static object ToStore(object v)
    {
        switch (v)
        {
            case null or DBNull: return DBNull.Value;
            case bool b: return b ? 1L : 0L;
            case Guid g: return g.ToString("D").ToUpperInvariant();
            case DateTime d: return d.ToString("yyyy-MM-dd HH:mm:ss.fff");
            // Only the clock time is kept and the offset is dropped, so the value comes back as a
            // plain datetime. SQL Server keeps the offset with a datetimeoffset value.
            case DateTimeOffset d: return d.DateTime.ToString("yyyy-MM-dd HH:mm:ss.fff");
            case TimeSpan t: return t.ToString("c");
            // decimal and money values are stored as double, so any digits beyond what a double
            // holds are lost. SQL Server keeps these values exact.
            case decimal m: return (double)m;
            case float f: return (double)f;
            case byte or short or int or sbyte or ushort or uint: return Convert.ToInt64(v);
            default: return v;
        }
    }

    /// <summary>Turns a stored value into the .NET value of this type.</summary>
    public object FromStore(object v)
    {
        if (v is null or DBNull) return null;
        try
        {
            switch (Name)
            {
                case "int": return Convert.ToInt32(v);
                case "bigint": return Convert.ToInt64(v);
                case "smallint": return Convert.ToInt16(v);
                case "tinyint": return Convert.ToByte(v);
                case "bit": return v is string s ? (s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase)) : Convert.ToDouble(v) != 0;
                case "float": case "real": return Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture);
                case "decimal": case "numeric": case "money": case "smallmoney":
                    return Math.Round(Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture), Name.EndsWith("money") ? 4 : Scale);
                case "uniqueidentifier": return v is byte[] gb ? new Guid(gb) : Guid.Parse(v.ToString());
                case "datetime": case "smalldatetime": case "datetime2": case "date": case "datetimeoffset":
                    return Functions.ToDate(v);
            }
        }
        catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException)
        {
            throw new SqlError(245, $"Conversion failed when converting the value '{v}' to data type {Name}.");
        }
        if (IsRowVersion || IsBinary) return v is byte[] ? v : Encoding.Unicode.GetBytes(v.ToString());
        return v is byte[] b2 ? Encoding.Unicode.GetString(b2) : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
    }
}

/// <summary>An error the stand-in reports to the client as an ERROR token.</summary>
sealed class SqlError : Exception
{
    public readonly int Number, Class, State;
    public string Procedure = "";
    public int Line = 1;
    [ThreadStatic] public static SqlError Last;
    public SqlError(int number, string message, int cls = 16, int state = 1) : base(message) { Number = number; Class = cls; State = state; Last = this; }
}

/// <summary>Reads what the client sends: whole messages made of one or more packets.</summary>
sealed class TdsReader
{
    readonly byte[] _buf;
    public int Pos;
    public TdsReader(byte[] buf) { _buf = buf; }
    public bool AtEnd => Pos >= _buf.Length;
    public byte Byte() => _buf[Pos++];
    public byte Peek() => _buf[Pos];
    public ushort UShort() { var v = BitConverter.ToUInt16(_buf, Pos); Pos += 2; return v; }
    public int Int() { var v = BitConverter.ToInt32(_buf, Pos); Pos += 4; return v; }
    public uint UInt() { var v = BitConverter.ToUInt32(_buf, Pos); Pos += 4; return v; }
    public long Long() { var v = BitConverter.ToInt64(_buf, Pos); Pos += 8; return v; }
    public byte[] Bytes(int n) { var b = _buf.AsSpan(Pos, n).ToArray(); Pos += n; return b; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(_buf, Pos, chars * 2); Pos += chars * 2; return s; }
    public string BVarChar() => Unicode(Byte());
    public string USVarChar() => Unicode(UShort());

    /// <summary>Skips the ALL_HEADERS block at the start of a batch, an RPC or a transaction request.</summary>
    public void SkipAllHeaders()
    {
        int total = BitConverter.ToInt32(_buf, Pos);
        if (total >= 4 && total <= _buf.Length - Pos) Pos += total;
    }

    /// <summary>Reads a TYPE_INFO as RPC parameters and TVP columns carry it.</summary>
    public TypeInfo TypeInfo()
    {
        var ti = new TypeInfo { Token = Byte() };
        switch (ti.Token)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                ti.MaxLen = Byte(); break;
            case 0x6A: case 0x6C:
                ti.MaxLen = Byte(); ti.Precision = Byte(); ti.Scale = Byte(); break;
            case 0xE7: case 0xA7: case 0xEF: case 0xAF:
                ti.MaxLen = UShort(); Bytes(5); break;
            case 0xA5: case 0xAD:
                ti.MaxLen = UShort(); break;
            case 0x28: break;
            case 0x29: case 0x2A: case 0x2B: ti.Scale = Byte(); break;
            case 0xF1: if (Byte() != 0) { BVarChar(); BVarChar(); USVarChar(); } ti.MaxLen = 0xFFFF; break;
            case 0x63: case 0x23: ti.MaxLen = Int(); Bytes(5); break;
            case 0x22: ti.MaxLen = Int(); break;
            case 0x30: ti.MaxLen = 1; break;
            case 0x32: ti.MaxLen = 1; break;
            case 0x34: ti.MaxLen = 2; break;
            case 0x38: ti.MaxLen = 4; break;
            case 0x7F: ti.MaxLen = 8; break;
            case 0x3E: ti.MaxLen = 8; break;
            case 0x3B: ti.MaxLen = 4; break;
            case 0x3C: ti.MaxLen = 8; break;
            case 0x7A: ti.MaxLen = 4; break;
            case 0x3D: ti.MaxLen = 8; break;
            case 0x3A: ti.MaxLen = 4; break;
            case 0xF3:
                BVarChar(); ti.TypeSchema = BVarChar(); ti.TypeName = BVarChar(); break;
            default: throw new SqlError(8016, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Type 0x{ti.Token:X2} is not supported.");
        }
        return ti;
    }

    byte[] Plp()
    {
        ulong total = (ulong)Long();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (uint n; (n = UInt()) != 0;) ms.Write(Bytes((int)n));
        return ms.ToArray();
    }

    /// <summary>Reads one value of the given type; null for NULL.</summary>
    public object Value(TypeInfo ti)
    {
        switch (ti.Token)
        {
            case 0x30: return Byte();
            case 0x32: return Byte() != 0;
            case 0x34: return (short)UShort();
            case 0x38: return Int();
            case 0x7F: return Long();
            case 0x3E: return BitConverter.ToDouble(Bytes(8));
            case 0x3B: return (double)BitConverter.ToSingle(Bytes(4));
            case 0x3C: return Money(8);
            case 0x7A: return Money(4);
            case 0x3D: return DateTimeOf(8);
            case 0x3A: return DateTimeOf(4);
        }
        if (ti.Token is 0xE7 or 0xA7 or 0xEF or 0xAF or 0xA5 or 0xAD or 0xF1)
        {
            byte[] data;
            if (ti.MaxLen == 0xFFFF) data = Plp();
            else { int n = UShort(); data = n == 0xFFFF ? null : Bytes(n); }
            if (data == null) return null;
            return ti.Token switch
            {
                0xA5 or 0xAD => data,
                0xA7 or 0xAF => Encoding.Latin1.GetString(data),
                _ => Encoding.Unicode.GetString(data)
            };
        }
        if (ti.Token is 0x63 or 0x23 or 0x22)
        {
            int n = Int();
            if (n < 0) return null;
            var data = Bytes(n);
            return ti.Token == 0x22 ? data : ti.Token == 0x23 ? Encoding.Latin1.GetString(data) : Encoding.Unicode.GetString(data);
        }
        int len = Byte();
        if (len == 0) return null;
        switch (ti.Token)
        {
            case 0x26: return len switch { 1 => (object)Byte(), 2 => (short)UShort(), 4 => Int(), _ => Long() };
            case 0x68: return Byte() != 0;
            case 0x6D: return len == 4 ? BitConverter.ToSingle(Bytes(4)) : BitConverter.ToDouble(Bytes(8));
            case 0x6E: return Money(len);
            case 0x6F: return DateTimeOf(len);
            case 0x24: return new Guid(Bytes(16));
            case 0x6A: case 0x6C:
                {
                    bool positive = Byte() == 1;
                    var mag = new BigInteger(Bytes(len - 1), isUnsigned: true);
                    decimal d = (decimal)mag / (decimal)BigInteger.Pow(10, ti.Scale);
                    return positive ? d : -d;
                }
            case 0x28: return DateOf(Bytes(3));
            case 0x29: return new TimeSpan(TimeTicks(Bytes(len), ti.Scale));
            case 0x2A: case 0x2B:
                {
                    int tl = len - 3 - (ti.Token == 0x2B ? 2 : 0);
                    long ticks = TimeTicks(Bytes(tl), ti.Scale);
                    var date = DateOf(Bytes(3)).AddTicks(ticks);
                    if (ti.Token == 0x2B) { short off = (short)UShort(); return new DateTimeOffset(date.AddMinutes(off), TimeSpan.FromMinutes(off)); }
                    return date;
                }
        }
        throw new SqlError(8016, "Unsupported parameter type.");
    }

    static long TimeTicks(byte[] b, int scale)
    {
        long v = 0;
        for (int i = b.Length - 1; i >= 0; i--) v = (v << 8) | b[i];
        for (int i = scale; i < 7; i++) v *= 10;
        return v;
    }

    static DateTime DateOf(byte[] b) => new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16);

    decimal Money(int len)
    {
        if (len == 4) return Int() / 10000m;
        long hi = Int(); long lo = UInt();
        return ((hi << 32) | lo) / 10000m;
    }

    DateTime DateTimeOf(int len)
    {
        if (len == 4) { int days = UShort(); int mins = UShort(); return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins); }
        int d = Int(); uint t = UInt();
        return new DateTime(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(t * 10 / 3.0));
    }
}

/// <summary>The TYPE_INFO of an incoming parameter or TVP column.</summary>
sealed class TypeInfo
{
    public byte Token, Precision, Scale;
    public int MaxLen;
    public string TypeSchema, TypeName;

    public SqlType ToSqlType() => Token switch
    {
        0x26 => SqlType.Of(MaxLen switch { 1 => "tinyint", 2 => "smallint", 4 => "int", _ => "bigint" }),
        0x30 => SqlType.Of("tinyint"), 0x34 => SqlType.Of("smallint"), 0x38 => SqlType.Of("int"), 0x7F => SqlType.Of("bigint"),
        0x68 or 0x32 => SqlType.Of("bit"),
        0x6D or 0x3E or 0x3B => SqlType.Of(MaxLen == 4 ? "real" : "float"),
        0x6E or 0x3C or 0x7A => SqlType.Of("money"),
        0x6F or 0x3D or 0x3A => SqlType.Of("datetime"),
        0x24 => SqlType.Of("uniqueidentifier"),
        0x6A or 0x6C => SqlType.Of("decimal", 0, Precision, Scale),
        0xE7 or 0xEF or 0x63 or 0xF1 => SqlType.Of("nvarchar", MaxLen == 0xFFFF || MaxLen < 0 ? -1 : MaxLen / 2),
        0xA7 or 0xAF or 0x23 => SqlType.Of("varchar", MaxLen == 0xFFFF || MaxLen < 0 ? -1 : MaxLen),
        0xA5 or 0xAD or 0x22 => SqlType.Of("varbinary", MaxLen == 0xFFFF || MaxLen < 0 ? -1 : MaxLen),
        0x28 => SqlType.Of("date"),
        0x29 => SqlType.Of("time"),
        0x2A => SqlType.Of("datetime2"),
        0x2B => SqlType.Of("datetimeoffset"),
        0xF3 => new SqlType { Name = "table", TableTypeName = TypeName },
        _ => SqlType.Of("nvarchar", -1)
    };
}

/// <summary>A column of a result set as sent in COLMETADATA.</summary>
sealed class ResultColumn
{
    public string Name;
    public SqlType Type;
    public bool Nullable = true, Identity, ReadOnly, Key;
    public string BaseTable, BaseColumn;
}

/// <summary>Writes the server's tokens and sends them in packets of type 4 (tabular result).</summary>
sealed class TdsWriter
{
    readonly Stream _stream;
    readonly MemoryStream _buf = new();
    public int PacketSize = 4096;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // Latin1_General, case-insensitive, LCID 1033, sort 52

    public TdsWriter(Stream stream) { _stream = stream; }

    /// <summary>MARS: once the login asked for it, every packet travels in a frame of the Session Multiplex Protocol
    /// (SMP) of one session of the connection; Sid is the session whose request is answered.</summary>
    public bool Smp;
    public ushort Sid;
    /// <summary>Per session: DATA frames sent, and the sequence number of the last DATA frame received.</summary>
    public readonly Dictionary<ushort, (uint Sent, uint Received)> Sessions = new();

    /// <summary>Writes one SMP frame (0x08 DATA, 0x02 ACK); its window lets the client send four frames past the last one received.</summary>
    public void SmpFrame(byte flags, ushort sid, byte[] data, int offset, int count)
    {
        var (sent, received) = Sessions.GetValueOrDefault(sid);
        if (flags == 0x08) Sessions[sid] = (++sent, received);
        var h = new byte[16];
        h[0] = 0x53; h[1] = flags;
        BitConverter.TryWriteBytes(h.AsSpan(2), sid);
        BitConverter.TryWriteBytes(h.AsSpan(4), 16 + count);
        BitConverter.TryWriteBytes(h.AsSpan(8), sent);
        BitConverter.TryWriteBytes(h.AsSpan(12), received + 4);
        _stream.Write(h);
        _stream.Write(data, offset, count);
    }

    public void Byte(byte b) => _buf.WriteByte(b);
    public void Bytes(byte[] b) => _buf.Write(b);
    public void UShort(int v) => _buf.Write(BitConverter.GetBytes((ushort)v));
    public void Int(int v) => _buf.Write(BitConverter.GetBytes(v));
    public void Long(long v) => _buf.Write(BitConverter.GetBytes(v));
    public void BVarChar(string s) { s ??= ""; Byte((byte)s.Length); _buf.Write(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { s ??= ""; UShort(s.Length); _buf.Write(Encoding.Unicode.GetBytes(s)); }

    /// <summary>Sends what was written as one message of packets of the given type.</summary>
    public void Flush(byte type = 4)
    {
        var data = _buf.ToArray();
        _buf.SetLength(0);
        if (Program.Verbose) Console.WriteLine("  tds out: " + Convert.ToHexString(data));
        int pos = 0; byte id = 1;
        do
        {
            int n = Math.Min(PacketSize - 8, data.Length - pos);
            var header = new byte[8];
            header[0] = type;
            header[1] = (byte)(pos + n >= data.Length ? 1 : 0);
            header[2] = (byte)((n + 8) >> 8); header[3] = (byte)(n + 8);
            header[6] = id++;
            if (Smp)
            {
                var packet = new byte[n + 8];
                header.CopyTo(packet, 0);
                Array.Copy(data, pos, packet, 8, n);
                SmpFrame(0x08, Sid, packet, 0, packet.Length);
            }
            else
            {
                _stream.Write(header);
                _stream.Write(data, pos, n);
            }
            pos += n;
        } while (pos < data.Length);
        _stream.Flush();
    }

    /// <summary>Writes a token that starts with its own length: token byte, length, then the body.</summary>
    void Sized(byte token, Action body)
    {
        Byte(token);
        long at = _buf.Position; UShort(0);
        body();
        long end = _buf.Position;
        _buf.Position = at; UShort((int)(end - at - 2)); _buf.Position = end;
    }

    public void EnvChange(byte type, string newValue, string oldValue) =>
        Sized(0xE3, () => { Byte(type); BVarChar(newValue); BVarChar(oldValue); });

    public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue) =>
        Sized(0xE3, () => { Byte(type); Byte((byte)newValue.Length); Bytes(newValue); Byte((byte)oldValue.Length); Bytes(oldValue); });

    public void CollationChange() => EnvChangeBytes(7, Collation, Array.Empty<byte>());

    public void LoginAck(uint tdsVersion) => Sized(0xAD, () =>
    {
        Byte(1);
        Bytes(new[] { (byte)(tdsVersion >> 24), (byte)(tdsVersion >> 16), (byte)(tdsVersion >> 8), (byte)tdsVersion });
        BVarChar("Microsoft SQL Server");
        Bytes(new byte[] { 11, 0, 0x17, 0x70 });
    });

    public void Message(bool error, int number, int state, int cls, string text, string proc, int line) => Sized(error ? (byte)0xAA : (byte)0xAB, () =>
    {
        Int(number); Byte((byte)state); Byte((byte)cls);
        USVarChar(text); BVarChar("STANDIN"); BVarChar(proc); Int(line);
    });

    public const ushort DoneMore = 0x1, DoneError = 0x2, DoneCount = 0x10, DoneAttn = 0x20;

    public void Done(byte token, ushort status, ushort curCmd, long rows)
    {
        Byte(token); UShort(status); UShort(curCmd); Long(rows);
    }

    public void ReturnStatus(int value) { Byte(0x79); Int(value); }

    public void ReturnValue(int ordinal, string name, SqlType type, object value)
    {
        Byte(0xAC); UShort(ordinal); BVarChar(name); Byte(1);
        Int(0); UShort(0x1 | 0x8);
        TypeInfoOf(type);
        ValueOf(type, value);
    }

    /// <summary>COLMETADATA, then (for key information) TABNAME and COLINFO.</summary>
    public void ColMetadata(IList<ResultColumn> cols, bool browse)
    {
        Byte(0x81); UShort(cols.Count);
        foreach (var c in cols)
        {
            Int(c.Type.IsRowVersion ? 0x50 : 0);
            int flags = (c.Nullable ? 0x1 : 0) | (c.ReadOnly ? 0 : 0x8) | (c.Identity ? 0x10 : 0)
                | (c.Key ? 0x4000 : 0);
            UShort(flags);
            TypeInfoOf(c.Type, c.Nullable);
            BVarChar(c.Name);
        }
        if (!browse) return;
        var tables = cols.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        Sized(0xA4, () =>
        {
            foreach (var t in tables) { Byte(1); USVarChar(t); }
        });
        Sized(0xA5, () =>
        {
            for (int i = 0; i < cols.Count; i++)
            {
                var c = cols[i];
                int tableNum = c.BaseTable == null ? 0 : tables.FindIndex(t => t.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1;
                bool differentName = c.BaseColumn != null && c.BaseColumn != c.Name;
                byte status = (byte)((c.BaseTable == null ? 0x4 : 0) | (c.Key ? 0x8 : 0) | (differentName ? 0x20 : 0));
                Byte((byte)(i + 1)); Byte((byte)tableNum); Byte(status);
                if (differentName) BVarChar(c.BaseColumn);
            }
        });
    }

    public void Row(IList<ResultColumn> cols, object[] values)
    {
        Byte(0xD1);
        for (int i = 0; i < cols.Count; i++) ValueOf(cols[i].Type, values[i], cols[i].Nullable);
        if (_buf.Length > 64 * 1024) Flush();
    }

    /// <summary>The fixed-length token of a type that SqlClient reads without a length for a NOT NULL column.</summary>
    static byte Fixed(SqlType t) => t.Name switch
    {
        "int" => 0x38, "bigint" => 0x7F, "smallint" => 0x34, "tinyint" => 0x30, "bit" => 0x32,
        "float" => 0x3E, "real" => 0x3B, "money" or "smallmoney" => 0x3C,
        _ => t.IsDate ? (byte)0x3D : (byte)0
    };

    void TypeInfoOf(SqlType t, bool nullable = true)
    {
        if (!nullable && Fixed(t) != 0) { Byte(Fixed(t)); return; }
        switch (t.Name)
        {
            case "int": Byte(0x26); Byte(4); return;
            case "bigint": Byte(0x26); Byte(8); return;
            case "smallint": Byte(0x26); Byte(2); return;
            case "tinyint": Byte(0x26); Byte(1); return;
            case "bit": Byte(0x68); Byte(1); return;
            case "float": Byte(0x6D); Byte(8); return;
            case "real": Byte(0x6D); Byte(4); return;
            // decimal and numeric always go out with a 17-byte length, whatever their precision.
            // SQL Server sizes them as 5, 9, 13 or 17 bytes according to the precision.
            case "decimal": case "numeric": Byte(0x6A); Byte(17); Byte(t.Precision); Byte(t.Scale); return;
            // smallmoney goes out as 8-byte money, like money. SQL Server sends smallmoney with a
            // length of 4.
            case "money": case "smallmoney": Byte(0x6E); Byte(8); return;
            case "uniqueidentifier": Byte(0x24); Byte(16); return;
            case "timestamp": case "rowversion": Byte(0xAD); UShort(8); return;
        }
        // Every date type, including date, datetime2 and datetimeoffset, goes out as an 8-byte
        // datetime with 1/300-second ticks and no offset. SQL Server sends date, datetime2 and
        // datetimeoffset with their own tokens, precision and offset.
        if (t.IsDate) { Byte(0x6F); Byte(8); return; }
        if (t.IsBinary) { Byte(0xA5); UShort(t.Length < 0 || t.Length > 8000 ? 0xFFFF : Math.Max(t.Length, 1)); return; }
        Byte(0xE7); UShort(t.Length < 0 || t.Length > 4000 ? 0xFFFF : Math.Max(t.Length, 1) * 2); Bytes(Collation);
    }

    void ValueOf(SqlType t, object stored, bool nullable = true)
    {
        object v = t.FromStore(stored);
        if (!nullable && Fixed(t) != 0)
        {
            // NOT NULL: the value without its length byte (the column said it is never NULL).
            var at = _buf.Position;
            ValueOf(t, v ?? throw new SqlError(515, "NULL in a NOT NULL column."), true);
            var bytes = _buf.ToArray().AsSpan((int)at + 1).ToArray();
            _buf.SetLength(at); _buf.Position = at;
            Bytes(bytes);
            return;
        }
        switch (t.Name)
        {
            case "int": if (v == null) Byte(0); else { Byte(4); Int((int)v); } return;
            case "bigint": if (v == null) Byte(0); else { Byte(8); Long((long)v); } return;
            case "smallint": if (v == null) Byte(0); else { Byte(2); UShort((short)v); } return;
            case "tinyint": if (v == null) Byte(0); else { Byte(1); Byte((byte)v); } return;
            case "bit": if (v == null) Byte(0); else { Byte(1); Byte((bool)v ? (byte)1 : (byte)0); } return;
            case "float": if (v == null) Byte(0); else { Byte(8); Bytes(BitConverter.GetBytes((double)v)); } return;
            case "real": if (v == null) Byte(0); else { Byte(4); Bytes(BitConverter.GetBytes((float)(double)v)); } return;
            case "money": case "smallmoney":
                if (v == null) { Byte(0); return; }
                long m = (long)Math.Round((decimal)v * 10000m);
                Byte(8); Int((int)(m >> 32)); Int((int)(m & 0xFFFFFFFF)); return;
            case "decimal": case "numeric":
                if (v == null) { Byte(0); return; }
                {
                    decimal d = (decimal)v;
                    var mag = new BigInteger(Math.Round(Math.Abs(d) * (decimal)Math.Pow(10, t.Scale)));
                    var bytes = new byte[16];
                    mag.TryWriteBytes(bytes, out _, isUnsigned: true);
                    Byte(17); Byte(d < 0 ? (byte)0 : (byte)1); Bytes(bytes);
                }
                return;
            case "uniqueidentifier": if (v == null) Byte(0); else { Byte(16); Bytes(((Guid)v).ToByteArray()); } return;
            case "timestamp": case "rowversion":
                if (v == null) UShort(0xFFFF);
                else { var b = (byte[])v; var eight = new byte[8]; Array.Copy(b, 0, eight, 8 - Math.Min(8, b.Length), Math.Min(8, b.Length)); UShort(8); Bytes(eight); }
                return;
        }
        if (t.IsDate)
        {
            if (v == null) { Byte(0); return; }
            var dt = (DateTime)v;
            var baseDate = new DateTime(1900, 1, 1);
            int days = (int)Math.Floor((dt - baseDate).TotalDays);
            var rest = dt - baseDate.AddDays(days);
            Byte(8); Int(days); Int((int)Math.Round(rest.TotalMilliseconds * 0.3));
            return;
        }
        byte[] data = v == null ? null : t.IsBinary ? (byte[])v : Encoding.Unicode.GetBytes((string)v);
        bool plp = t.IsBinary ? (t.Length < 0 || t.Length > 8000) : (t.Length < 0 || t.Length > 4000);
        if (!plp)
        {
            if (data == null) UShort(0xFFFF);
            else if (data.Length > 8000) throw new SqlError(8152, "String or binary data would be truncated.");
            else { UShort(data.Length); Bytes(data); }
            return;
        }
        if (data == null) { Long(-1); return; }
        Long(data.Length);
        if (data.Length > 0) { Int(data.Length); Bytes(data); }
        Int(0);
    }
}
