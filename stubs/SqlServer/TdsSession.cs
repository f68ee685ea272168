// Stands in for SQL Server: one client connection. It answers PRELOGIN and LOGIN7, runs SQL
// batches and sp_executesql calls on the engine, handles transaction requests and attention, and
// encodes the results as TDS tokens typed from the columns' T-SQL types.
using System.Globalization;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

sealed class TdsSession
{
    // The server's collation: Chinese (Taiwan), case-insensitive; its code page (950) encodes varchar values.
    static readonly byte[] Collation = { 0x04, 0x04, 0xD0, 0x00, 0x00 };
    static int _lastId;

    readonly TcpClient _client;
    readonly Engine _engine;
    readonly TdsStream _tds;
    readonly Session _s;
    readonly Action _stop;

    public TdsSession(TcpClient client, Engine engine, Action stop)
    {
        _client = client; _engine = engine; _stop = stop;
        _tds = new TdsStream(client.GetStream());
        _s = new Session { Id = Interlocked.Increment(ref _lastId) };
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var msg = _tds.ReadMessage();
                if (msg == null) break;
                var (type, status, body) = msg.Value;
                if ((status & 0x08) != 0 && _s.LoginDatabase != null) _engine.EndSession(_s);
                switch (type)
                {
                    case TdsStream.PreLogin: PreLogin(); break;
                    case TdsStream.Login7: Login(body); break;
                    case TdsStream.SqlBatch: Batch(body); break;
                    case TdsStream.Rpc: Rpc(body); break;
                    case TdsStream.TransactionManager: Transaction(body); break;
                    case TdsStream.Attention:
                    {
                        var w = new TdsWriter();
                        w.Done(0xFD, TdsWriter.DoneAttn, 0, 0);
                        _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
                        break;
                    }
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            if (_s.LoginDatabase != null) _engine.EndSession(_s);
            _client.Close();
        }
    }

    void PreLogin()
    {
        // The client's PRELOGIN options are not read, and MARS (option 4) is always answered as
        // off, whereas SQL Server can turn MARS on when the client asks for it.
        var data = new List<(byte Token, byte[] Value)>
        {
            (0, new byte[] { 12, 0, 0x07, 0xD0, 0, 0 }),  // version 12.0.2000
            (1, new byte[] { 0x02 }),                      // encryption not supported
            (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()),
            (4, new byte[] { 0 }),
        };
        var w = new TdsWriter();
        int offset = data.Count * 5 + 1;
        foreach (var (token, value) in data)
        {
            w.Byte(token);
            w.Byte((byte)(offset >> 8)); w.Byte((byte)offset);
            w.Byte((byte)(value.Length >> 8)); w.Byte((byte)value.Length);
            offset += value.Length;
        }
        w.Byte(0xFF);
        foreach (var (_, value) in data) w.Bytes(value);
        _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
    }

    void Login(byte[] body)
    {
        var r = new TdsReader(body);
        int packetSize = BitConverter.ToInt32(body, 8);
        string Field(int at)
        {
            int off = BitConverter.ToUInt16(body, at), len = BitConverter.ToUInt16(body, at + 2);
            return len == 0 ? "" : Encoding.Unicode.GetString(body, off, len * 2);
        }
        // Only the user and database names are read, and the password is never checked, so any
        // login succeeds; SQL Server authenticates it. An empty user name becomes dbo.
        string user = Field(40), database = Field(68);
        if (database.Length == 0) database = "master";
        var w = new TdsWriter();
        lock (_engine.Lock)
        {
            _s.LoginDatabase = _s.Database = _engine.CatalogName(database);
            _s.User = user.Length > 0 ? user : "dbo";
        }
        if (packetSize >= 512 && packetSize <= 32767) _tds.PacketSize = packetSize;
        w.EnvChange(1, _s.Database, "master");
        w.Token(0xE3, x => { x.Byte(7); x.Byte((byte)Collation.Length); x.Bytes(Collation); x.Byte(0); });
        w.EnvChange(2, "us_english", "");
        w.Token(0xAD, x =>
        {
            x.Byte(1);
            x.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            x.BVarChar("Microsoft SQL Server");
            x.Bytes(new byte[] { 12, 0, 0x07, 0xD0 });
        });
        w.EnvChange(4, _tds.PacketSize.ToString(CultureInfo.InvariantCulture), "4096");
        w.Done(0xFD, TdsWriter.DoneFinal, 0, 0);
        _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
    }

    void Batch(byte[] body)
    {
        var r = new TdsReader(body);
        r.SkipAllHeaders();
        string sql = r.Unicode((body.Length - r.Pos) / 2);
        if (sql.Trim().Equals("SHUTDOWN", StringComparison.OrdinalIgnoreCase) || sql.Trim().StartsWith("SHUTDOWN ", StringComparison.OrdinalIgnoreCase))
        {
            var w = new TdsWriter();
            w.Done(0xFD, TdsWriter.DoneFinal, 0, 0);
            _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
            // No permission is checked before stopping, whereas SQL Server lets only members of
            // the sysadmin and serveradmin roles run SHUTDOWN.
            _stop();
            return;
        }
        Respond(sql, null, false);
    }

    void Rpc(byte[] body)
    {
        var r = new TdsReader(body);
        r.SkipAllHeaders();
        ushort nameLen = r.UShort();
        string proc;
        if (nameLen == 0xFFFF)
        {
            ushort id = r.UShort();
            // Only sp_executesql is run as such. sp_prepare, sp_execute, sp_prepexec and the
            // others become an EXEC of that name, whereas SQL Server handles them itself; for
            // example, sp_prepare returns a prepared-statement handle.
            proc = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc#" + id };
        }
        else proc = r.Unicode(nameLen);
        r.UShort(); // option flags
        var pars = new List<(string Name, SqlType Type, object Value, bool Output)>();
        while (!r.AtEnd)
        {
            byte peek = 0;
            if (r.Pos < body.Length) peek = body[r.Pos];
            if (peek == 0x80 || peek == 0xFF) break;   // another RPC in the same request: not used by the client here
            string name = r.BVarChar();
            byte status = r.Byte();   // 0x01: by reference (an OUTPUT parameter)
            var ti = TypeInfo.Read(r);
            pars.Add((name, ti.SqlType, ti.ReadValue(r), (status & 0x01) != 0));
        }
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || proc.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            string sql = pars.Count > 0 ? pars[0].Value as string ?? "" : "";
            var values = new Dictionary<string, (SqlType, object)>(StringComparer.OrdinalIgnoreCase);
            string twice = null;
            for (int i = 2; i < pars.Count; i++)
            {
                if (values.ContainsKey(pars[i].Name)) twice ??= pars[i].Name;
                values[pars[i].Name] = (pars[i].Type, pars[i].Value);
            }
            var outputs = Enumerable.Range(2, Math.Max(0, pars.Count - 2)).Where(i => pars[i].Output).Select(i => (i, pars[i].Name, pars[i].Type)).ToList();
            // As SQL Server does, a parameter name given twice is refused before the batch runs.
            Respond(sql, values, true, outputs, twice == null ? null : new SqlError(134, $"The variable name '{twice}' has already been declared. Variable names must be unique within a query batch or stored procedure.", 15));
        }
        else
        {
            // A stored procedure called by name: run it as EXEC with its named parameters.
            var values = new Dictionary<string, (SqlType, object)>(StringComparer.OrdinalIgnoreCase);
            var args = new List<string>();
            for (int i = 0; i < pars.Count; i++)
            {
                string v = "@__p" + i;
                values[v] = (pars[i].Type, pars[i].Value);
                args.Add(pars[i].Name.Length > 0 ? pars[i].Name + " = " + v : v);
            }
            Respond("EXEC " + proc + " " + string.Join(", ", args), values, true);
        }
    }

    /// <summary>Runs the batch and writes its results; an RPC's OUTPUT parameters come back with their final values (RETURNVALUE).</summary>
    void Respond(string sql, Dictionary<string, (SqlType, object)> values, bool rpc, List<(int Ordinal, string Name, SqlType Type)> outputs = null, SqlError error = null)
    {
        var results = new List<ExecResult>();
        Dictionary<string, Variable> vars = null;
        if (error == null)
        lock (_engine.Lock)
        {
            try { vars = _engine.Execute(_s, sql, values, results, scoped: rpc); }
            catch (Exception ex) when (ex is SqlError or Microsoft.Data.Sqlite.SqliteException)
            {
                error = Engine.ToSqlError(ex);
            }
            catch (Exception ex)
            {
                error = new SqlError(50000, "SQL Server stand-in: " + ex.Message);
            }
        }
        var w = new TdsWriter();
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        foreach (var res in results)
        {
            if (res.Set != null && res.Set.Columns.Count > 0) WriteSet(w, res.Set);
            w.Done(done, TdsWriter.DoneMore | TdsWriter.DoneCount, res.CurCmd, Math.Max(0, res.RowCount));
        }
        if (error != null)
        {
            // The state and line are always 1 and the server name is always localhost, whereas SQL
            // Server reports the error's real state, server name and line.
            w.Error(error.Number, 1, error.Class, error.Message, "localhost", 1);
            if (rpc) w.Done(0xFF, TdsWriter.DoneMore | TdsWriter.DoneError, 0, 0);
        }
        if (rpc)
        {
            w.Byte(0x79); w.Int(error == null ? 0 : -6);
            if (vars != null && outputs != null)
                foreach (var (ordinal, name, type) in outputs)
                {
                    var ti = TypeInfo.For(type);
                    w.Byte(0xAC); w.UShort((ushort)ordinal); w.BVarChar(name); w.Byte(0x01); w.UInt(0); w.UShort(0);
                    ti.WriteInfo(w);
                    ti.WriteValue(w, vars.TryGetValue(name, out var v) ? v.Value : null);
                }
            w.Done(0xFE, error == null ? TdsWriter.DoneFinal : TdsWriter.DoneError, 0, 0);
        }
        else w.Done(0xFD, error == null ? TdsWriter.DoneFinal : TdsWriter.DoneError, 0, 0);
        _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
    }

    void Transaction(byte[] body)
    {
        var r = new TdsReader(body);
        r.SkipAllHeaders();
        ushort request = r.UShort();
        var w = new TdsWriter();
        SqlError error = null;
        byte[] descriptor = BitConverter.GetBytes((long)_s.Id);
        lock (_engine.Lock)
        {
            try
            {
                switch (request)
                {
                    // The isolation level and transaction name in the begin request are not read,
                    // whereas SQL Server applies and records them. The descriptor sent back is the
                    // session id, not a value for each transaction.
                    case 5: // begin
                        _engine.BeginTran(_s);
                        w.Token(0xE3, x => { x.Byte(8); x.Byte(8); x.Bytes(descriptor); x.Byte(0); });
                        break;
                    // The transaction name and the flag to begin a new transaction at once are
                    // ignored for commit and rollback, unlike in SQL Server.
                    case 7: // commit
                        _engine.CommitTran(_s);
                        w.Token(0xE3, x => { x.Byte(9); x.Byte(0); x.Byte(8); x.Bytes(descriptor); });
                        break;
                    case 8: // rollback
                        _engine.RollbackTran(_s);
                        w.Token(0xE3, x => { x.Byte(10); x.Byte(0); x.Byte(8); x.Bytes(descriptor); });
                        break;
                    // A save point request succeeds but creates no save point, whereas SQL Server
                    // records one that a later rollback can return to.
                    case 9: // save point
                        break;
                    default:
                        throw new SqlError(50000, "Transaction request " + request + " is not supported.");
                }
            }
            catch (SqlError e) { error = e; }
        }
        if (error != null) w.Error(error.Number, 1, error.Class, error.Message, "localhost", 1);
        w.Done(0xFD, error == null ? TdsWriter.DoneFinal : TdsWriter.DoneError, 0, 0);
        _tds.WriteMessage(TdsStream.TabularResult, w.ToArray());
    }

    // ---------- results ----------

    static void WriteSet(TdsWriter w, ResultSet set)
    {
        var types = set.Columns.Select(c => TypeInfo.For(c.Type)).ToList();
        w.Byte(0x81);
        w.UShort((ushort)set.Columns.Count);
        for (int i = 0; i < set.Columns.Count; i++)
        {
            w.UInt(0);
            // Every column is reported nullable whatever its definition, whereas SQL Server sends
            // each column's real nullability.
            w.UShort(0x0001 | 0x0008);   // nullable, updateable unknown
            types[i].WriteInfo(w);
            w.BVarChar(set.Columns[i].Name);
        }
        foreach (var row in set.Rows)
        {
            w.Byte(0xD1);
            for (int i = 0; i < types.Count; i++) types[i].WriteValue(w, row[i]);
        }
    }
}

/// <summary>A TDS TYPE_INFO: how a value is written or read on the wire.</summary>
sealed class TypeInfo
{
    public byte Type;
    public int MaxLen;
    public byte Precision, Scale;
    public byte[] Collation;
    public SqlType SqlType;

    const byte IntN = 0x26, BitN = 0x68, FltN = 0x6D, MoneyN = 0x6E, DecimalN = 0x6A, NumericN = 0x6C, DateTimeN = 0x6F, Guid = 0x24,
        Date = 0x28, Time = 0x29, DateTime2 = 0x2A, DateTimeOffset = 0x2B, BigVarChar = 0xA7, BigChar = 0xAF, NVarChar = 0xE7, NChar = 0xEF,
        BigVarBinary = 0xA5, BigBinary = 0xAD, Text = 0x23, NText = 0x63, Image = 0x22, Xml = 0xF1;

    static readonly DateTime Epoch1900 = new(1900, 1, 1);
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    /// <summary>The wire type a result column of this T-SQL type is sent as.</summary>
    public static TypeInfo For(SqlType t)
    {
        t ??= SqlType.NVarChar;
        switch (t.Name)
        {
            case "bit": return new TypeInfo { Type = BitN, MaxLen = 1, SqlType = t };
            case "tinyint": return new TypeInfo { Type = IntN, MaxLen = 1, SqlType = t };
            case "smallint": return new TypeInfo { Type = IntN, MaxLen = 2, SqlType = t };
            case "int": return new TypeInfo { Type = IntN, MaxLen = 4, SqlType = t };
            case "bigint": return new TypeInfo { Type = IntN, MaxLen = 8, SqlType = t };
            case "float": return new TypeInfo { Type = FltN, MaxLen = 8, SqlType = t };
            case "real": return new TypeInfo { Type = FltN, MaxLen = 4, SqlType = t };
            // smallmoney goes out as 8-byte money, whereas SQL Server sends it as 4-byte MONEYN.
            case "money": case "smallmoney": return new TypeInfo { Type = MoneyN, MaxLen = 8, SqlType = t };
            case "decimal": case "numeric":
                return new TypeInfo { Type = DecimalN, MaxLen = 17, Precision = (byte)Math.Clamp(t.Precision == 0 ? 18 : t.Precision, 1, 38), Scale = (byte)Math.Clamp(t.Scale, 0, 38), SqlType = t };
            // date, datetime2, datetimeoffset and smalldatetime all go out as 8-byte datetime, so
            // a client reads them as DateTime with datetime precision and no offset. SQL Server
            // sends each of them as its own wire type.
            case "datetime": case "smalldatetime": case "date": case "datetime2": case "datetimeoffset":
                return new TypeInfo { Type = DateTimeN, MaxLen = 8, SqlType = t };
            // All binary types go out as varbinary(max), so timestamp and rowversion are no longer
            // the fixed 8-byte binary that SQL Server sends.
            case "binary": case "varbinary": case "image": case "timestamp": case "rowversion":
                return new TypeInfo { Type = BigVarBinary, MaxLen = 0xFFFF, SqlType = t };
            // Every other type, including varchar, char, uniqueidentifier, time and xml, goes out
            // as nvarchar(max) text, so a client reads strings where SQL Server would send those
            // types natively.
            default:
                return new TypeInfo { Type = NVarChar, MaxLen = 0xFFFF, Collation = new byte[] { 0x04, 0x04, 0xD0, 0x00, 0x00 }, SqlType = t };
        }
    }

    public void WriteInfo(TdsWriter w)
    {
        w.Byte(Type);
        switch (Type)
        {
            case IntN: case BitN: case FltN: case MoneyN: case DateTimeN: w.Byte((byte)MaxLen); break;
            case DecimalN: w.Byte((byte)MaxLen); w.Byte(Precision); w.Byte(Scale); break;
            case BigVarBinary: w.UShort((ushort)MaxLen); break;
            case NVarChar: w.UShort((ushort)MaxLen); w.Bytes(Collation); break;
        }
    }

    public void WriteValue(TdsWriter w, object v)
    {
        switch (Type)
        {
            case IntN:
            {
                if (v == null) { w.Byte(0); return; }
                long n = v is long l ? l : v is double d ? (long)Math.Truncate(d) : long.Parse(SqlConvert.ToText(v).Trim(), Inv);
                w.Byte((byte)MaxLen);
                if (MaxLen == 1) w.Byte((byte)n); else if (MaxLen == 2) w.Short((short)n); else if (MaxLen == 4) w.Int((int)n); else w.Long(n);
                return;
            }
            case BitN:
                if (v == null) { w.Byte(0); return; }
                w.Byte(1); w.Byte((byte)(Number(v) != 0 ? 1 : 0));
                return;
            case FltN:
                if (v == null) { w.Byte(0); return; }
                w.Byte((byte)MaxLen);
                if (MaxLen == 4) w.Bytes(BitConverter.GetBytes((float)Number(v))); else w.Bytes(BitConverter.GetBytes(Number(v)));
                return;
            case MoneyN:
            {
                if (v == null) { w.Byte(0); return; }
                long m = (long)Math.Round((decimal)Number(v) * 10000m, MidpointRounding.AwayFromZero);
                w.Byte(8); w.Int((int)(m >> 32)); w.UInt((uint)m);
                return;
            }
            case DecimalN:
            {
                if (v == null) { w.Byte(0); return; }
                decimal dec = v is long l2 ? l2 : v is double d2 ? (decimal)d2 : decimal.Parse(SqlConvert.ToText(v).Trim(), NumberStyles.Float, Inv);
                var scaled = new BigInteger(Math.Round(dec * (decimal)Math.Pow(10, Scale), MidpointRounding.AwayFromZero));
                var mag = BigInteger.Abs(scaled).ToByteArray(isUnsigned: true, isBigEndian: false);
                var bytes = new byte[16];
                Array.Copy(mag, bytes, Math.Min(16, mag.Length));
                w.Byte(17); w.Byte((byte)(scaled.Sign < 0 ? 0 : 1)); w.Bytes(bytes);
                return;
            }
            case DateTimeN:
            {
                var d = SqlConvert.AsDate(v);
                if (d == null) { w.Byte(0); return; }
                var x = d.Value;
                int days = (x.Date - Epoch1900).Days;
                uint ticks = (uint)Math.Round(x.TimeOfDay.TotalMilliseconds * 0.3);
                w.Byte(8); w.Int(days); w.UInt(ticks);
                return;
            }
            case BigVarBinary:
                Plp(w, v == null ? null : v is byte[] b ? b : Encoding.Unicode.GetBytes(SqlConvert.ToText(v)));
                return;
            default:
                Plp(w, v == null ? null : Encoding.Unicode.GetBytes(SqlConvert.ToText(v)));
                return;
        }
    }

    static double Number(object v) => v is long l ? l : v is double d ? d : double.Parse(SqlConvert.ToText(v).Trim(), NumberStyles.Float, Inv);

    static void Plp(TdsWriter w, byte[] data)
    {
        if (data == null) { w.ULong(ulong.MaxValue); return; }
        w.ULong((ulong)data.Length);
        if (data.Length > 0) { w.UInt((uint)data.Length); w.Bytes(data); }
        w.UInt(0);
    }

    // ---------- parameters ----------

    public static TypeInfo Read(TdsReader r)
    {
        var t = new TypeInfo { Type = r.Byte() };
        switch (t.Type)
        {
            case 0x30: t.MaxLen = 1; t.SqlType = new SqlType("tinyint"); break;
            case 0x32: t.MaxLen = 1; t.SqlType = SqlType.Bit; break;
            case 0x34: t.MaxLen = 2; t.SqlType = new SqlType("smallint"); break;
            case 0x38: t.MaxLen = 4; t.SqlType = SqlType.Int; break;
            case 0x7F: t.MaxLen = 8; t.SqlType = SqlType.BigInt; break;
            case 0x3B: t.MaxLen = 4; t.SqlType = new SqlType("real"); break;
            case 0x3E: t.MaxLen = 8; t.SqlType = SqlType.Float; break;
            case 0x3C: t.MaxLen = 8; t.SqlType = SqlType.Money; break;
            case 0x7A: t.MaxLen = 4; t.SqlType = new SqlType("smallmoney"); break;
            case 0x3D: t.MaxLen = 8; t.SqlType = SqlType.DateTime; break;
            case 0x3A: t.MaxLen = 4; t.SqlType = new SqlType("smalldatetime"); break;
            case IntN:
                t.MaxLen = r.Byte();
                t.SqlType = new SqlType(t.MaxLen switch { 1 => "tinyint", 2 => "smallint", 4 => "int", _ => "bigint" });
                break;
            case BitN: t.MaxLen = r.Byte(); t.SqlType = SqlType.Bit; break;
            case FltN: t.MaxLen = r.Byte(); t.SqlType = t.MaxLen == 4 ? new SqlType("real") : SqlType.Float; break;
            case MoneyN: t.MaxLen = r.Byte(); t.SqlType = t.MaxLen == 4 ? new SqlType("smallmoney") : SqlType.Money; break;
            case DateTimeN: t.MaxLen = r.Byte(); t.SqlType = t.MaxLen == 4 ? new SqlType("smalldatetime") : SqlType.DateTime; break;
            case Guid: t.MaxLen = r.Byte(); t.SqlType = new SqlType("uniqueidentifier"); break;
            case DecimalN: case NumericN:
                t.MaxLen = r.Byte(); t.Precision = r.Byte(); t.Scale = r.Byte();
                t.SqlType = new SqlType("decimal", 0, t.Precision, t.Scale);
                break;
            case Date: t.SqlType = new SqlType("date"); break;
            case Time: t.Scale = r.Byte(); t.SqlType = new SqlType("time"); break;
            case DateTime2: t.Scale = r.Byte(); t.SqlType = new SqlType("datetime2"); break;
            case DateTimeOffset: t.Scale = r.Byte(); t.SqlType = new SqlType("datetimeoffset"); break;
            case BigVarChar: case BigChar: case NVarChar: case NChar:
                t.MaxLen = r.UShort(); t.Collation = r.Bytes(5);
                bool unicode = t.Type is NVarChar or NChar;
                int chars = t.MaxLen == 0xFFFF ? -1 : unicode ? t.MaxLen / 2 : t.MaxLen;
                t.SqlType = new SqlType(t.Type switch { NVarChar => "nvarchar", NChar => "nchar", BigChar => "char", _ => "varchar" }, chars);
                break;
            case BigVarBinary: case BigBinary:
                t.MaxLen = r.UShort(); t.SqlType = new SqlType(t.Type == BigBinary ? "binary" : "varbinary", t.MaxLen == 0xFFFF ? -1 : t.MaxLen);
                break;
            case Text: case NText:
                t.MaxLen = r.Int(); t.Collation = r.Bytes(5); t.SqlType = new SqlType(t.Type == Text ? "text" : "ntext");
                break;
            case Image: t.MaxLen = r.Int(); t.SqlType = new SqlType("image"); break;
            case Xml: r.Byte(); t.MaxLen = 0xFFFF; t.SqlType = new SqlType("xml"); break;
            default: throw new SqlError(8016, $"The incoming RPC request has a parameter of type 0x{t.Type:X2} that the stand-in does not read.");
        }
        return t;
    }

    Encoding VarCharEncoding()
    {
        int lcid = Collation == null ? 0x0404 : (Collation[0] | Collation[1] << 8 | (Collation[2] & 0x0F) << 16);
        try { return Encoding.GetEncoding(new CultureInfo(lcid).TextInfo.ANSICodePage); }
        catch { return Encoding.GetEncoding(950); }
    }

    public object ReadValue(TdsReader r)
    {
        switch (Type)
        {
            case 0x30: return (long)r.Byte();
            case 0x32: return (long)r.Byte();
            case 0x34: return (long)r.Short();
            case 0x38: return (long)r.Int();
            case 0x7F: return r.Long();
            case 0x3B: return (double)BitConverter.ToSingle(r.Bytes(4));
            case 0x3E: return BitConverter.ToDouble(r.Bytes(8));
            case 0x3C: { int hi = r.Int(); uint lo = r.UInt(); return Money(((long)hi << 32) | lo); }
            case 0x7A: return Money(r.Int());
            case 0x3D: return DateTimeValue(r.Int(), r.UInt());
            case 0x3A: return SqlConvert.DateText(Epoch1900.AddDays(r.UShort()).AddMinutes(r.UShort()));
            case IntN:
            {
                int len = r.Byte();
                return len switch { 0 => null, 1 => (long)r.Byte(), 2 => (long)r.Short(), 4 => (long)r.Int(), _ => r.Long() };
            }
            case BitN: { int len = r.Byte(); return len == 0 ? null : (long)r.Byte(); }
            case FltN:
            {
                int len = r.Byte();
                return len == 0 ? null : len == 4 ? (double)BitConverter.ToSingle(r.Bytes(4)) : BitConverter.ToDouble(r.Bytes(8));
            }
            case MoneyN:
            {
                int len = r.Byte();
                if (len == 0) return null;
                if (len == 4) return Money(r.Int());
                int hi = r.Int(); uint lo = r.UInt();
                return Money(((long)hi << 32) | lo);
            }
            case DateTimeN:
            {
                int len = r.Byte();
                if (len == 0) return null;
                if (len == 4) return SqlConvert.DateText(Epoch1900.AddDays(r.UShort()).AddMinutes(r.UShort()));
                return DateTimeValue(r.Int(), r.UInt());
            }
            case Guid: { int len = r.Byte(); return len == 0 ? null : new System.Guid(r.Bytes(16)).ToString().ToUpperInvariant(); }
            case DecimalN: case NumericN:
            {
                int len = r.Byte();
                if (len == 0) return null;
                bool positive = r.Byte() == 1;
                var mag = new BigInteger(r.Bytes(len - 1), isUnsigned: true, isBigEndian: false);
                decimal d = (decimal)mag / (decimal)Math.Pow(10, Scale);
                if (!positive) d = -d;
                return Engine.Store(d);
            }
            case Date:
            {
                int len = r.Byte();
                if (len == 0) return null;
                var b = r.Bytes(3);
                return SqlConvert.DateText(new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16));
            }
            case Time: case DateTime2: case DateTimeOffset:
            {
                int len = r.Byte();
                if (len == 0) return null;
                var b = r.Bytes(len);
                int timeLen = Scale <= 2 ? 3 : Scale <= 4 ? 4 : 5;
                long units = 0;
                for (int i = 0; i < timeLen; i++) units |= (long)b[i] << (8 * i);
                var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - Scale));
                if (Type == Time) return SqlConvert.DateText(Epoch1900 + time);
                int days = b[timeLen] | b[timeLen + 1] << 8 | b[timeLen + 2] << 16;
                return SqlConvert.DateText(new DateTime(1, 1, 1).AddDays(days) + time);
            }
            case BigVarChar: case BigChar: case NVarChar: case NChar:
            {
                byte[] data = MaxLen == 0xFFFF ? ReadPlp(r) : ReadShortLen(r);
                if (data == null) return null;
                return Type is NVarChar or NChar ? Encoding.Unicode.GetString(data) : VarCharEncoding().GetString(data);
            }
            case BigVarBinary: case BigBinary:
                return MaxLen == 0xFFFF ? ReadPlp(r) : ReadShortLen(r);
            case Text: case NText: case Image:
            {
                int len = r.Int();
                if (len == -1) return null;
                var data = r.Bytes(len);
                return Type == Image ? data : Type == NText ? Encoding.Unicode.GetString(data) : VarCharEncoding().GetString(data);
            }
            case Xml:
            {
                var data = ReadPlp(r);
                return data == null ? null : Encoding.Unicode.GetString(data);
            }
            default: throw new SqlError(8016, "Unsupported parameter type.");
        }
    }

    static object Money(long m) => Engine.Store(m / 10000m);

    static string DateTimeValue(int days, uint ticks) => SqlConvert.DateText(Epoch1900.AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3)));

    static byte[] ReadShortLen(TdsReader r)
    {
        ushort len = r.UShort();
        return len == 0xFFFF ? null : r.Bytes(len);
    }

    static byte[] ReadPlp(TdsReader r)
    {
        ulong total = r.ULong();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            uint chunk = r.UInt();
            if (chunk == 0) break;
            ms.Write(r.Bytes((int)chunk));
        }
        return ms.ToArray();
    }
}
