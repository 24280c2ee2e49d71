// Stand-in for SQL Server (see README): the TDS 7.x front end for one client connection. It answers PRELOGIN,
// LOGIN7, SQL batches, sp_executesql RPCs and ATTENTION as System.Data.SqlClient sends them, and hands the SQL
// to the Engine. No encryption, no MARS, any login.
using System.Globalization;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

sealed class TdsConnection(Engine engine, TcpClient client)
{
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // SQL_Latin1_General_CP1_CI_AS
    static readonly DateTime Epoch = new(1900, 1, 1);
    readonly Stream _net = client.GetStream();
    readonly MemoryStream _out = new();
    BinaryWriter W => field ??= new BinaryWriter(_out);
    int _packetSize = 4096;
    Session? _session;
    string _loginDb = "master";

    public void Run()
    {
        try
        {
            while (Read() is (byte type, byte status, byte[] data))
            {
                try
                {
                    if ((status & 0x18) != 0 && _session != null) { engine.ResetSession(_session); _session.Database = _loginDb; }
                    switch (type)
                    {
                        case 18: PreLogin(); break;
                        case 16: Login(data); break;
                        case 1: Batch(data); break;
                        case 3: Rpc(data); break;
                        // ATTENTION is answered with a DONE carrying the attention bit and cancels
                        // nothing; SQL Server stops the running batch, but here each batch has
                        // already finished before the next message is read.
                        case 6: Done(0xFD, 0x20, 0, 0); break;
                        // Other message types, such as bulk load or transaction manager requests,
                        // end in an error here, while SQL Server handles them.
                        default: throw new NotSupportedException($"TDS message type {type} is not supported by the stand-in.");
                    }
                }
                catch (Exception e) when (e is not IOException)
                {
                    _out.SetLength(0);
                    Error(new SqlFailure(50000, 16, 1, e.Message, 1));
                    Done(0xFD, 0x02, 0, 0);
                }
                if (_out.Length > 0) Send(); // Login sent its own answer
            }
        }
        catch (IOException) { }
        finally
        {
            if (_session != null) engine.CloseSession(_session);
            client.Close();
        }
    }

    /// <summary>One message (all its packets up to EOM): type, status of its first packet, data.</summary>
    (byte, byte, byte[])? Read()
    {
        var head = new byte[8];
        var body = new MemoryStream();
        byte type = 0, status = 0;
        for (int n = 0; ; n++)
        {
            if (_net.ReadAtLeast(head, 8, false) < 8) return null;
            if (n == 0) (type, status) = (head[0], head[1]);
            var part = new byte[(head[2] << 8 | head[3]) - 8];
            _net.ReadExactly(part);
            body.Write(part);
            if ((head[1] & 1) != 0) return (type, status, body.ToArray());
        }
    }

    void Send()
    {
        var msg = _out.ToArray();
        _out.SetLength(0);
        byte id = 1;
        for (int at = 0; ; at += _packetSize - 8)
        {
            int n = Math.Min(_packetSize - 8, msg.Length - at);
            bool last = at + n >= msg.Length;
            var p = new byte[n + 8];
            (p[0], p[1], p[2], p[3], p[5], p[6]) = (4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 51, id++);
            Array.Copy(msg, at, p, 8, n);
            _net.Write(p);
            if (last) break;
        }
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS (off); then their data.
        B(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, 0xFF);
        B(16, 0, 0x03, 0xE8, 0, 0, 2, 0, 0, 0, 0, 0, 0);
    }

    void Login(byte[] d)
    {
        string Str(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
        _loginDb = Str(68) is { Length: > 0 } db ? db : "master";
        _session = engine.OpenSession(_loginDb);
        int size = BitConverter.ToInt32(d, 8);
        EnvChange(1, _loginDb, "master");
        Token(0xE3, () => { B(7, 5); B(Collation); B(0); });
        // The server version sent is fixed, and the TDS version only echoes the one in the
        // client's LOGIN7, where SQL Server answers with its own.
        Token(0xAD, () => { B(1, d[7], d[6], d[5], d[4]); BVar("Microsoft SQL Server"); B(16, 0, 0x03, 0xE8); });
        EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096");
        Done(0xFD, 0, 0, 0);
        Send();
        _packetSize = size;
    }

    void Batch(byte[] d)
    {
        int h = BitConverter.ToInt32(d, 0); // ALL_HEADERS
        var res = Execute(Encoding.Unicode.GetString(d, h, d.Length - h), [], 0xFD);
        Done(0xFD, res.Error == null ? 0 : 0x02, 0, 0);
    }

    void Rpc(byte[] d)
    {
        var r = new BinaryReader(new MemoryStream(d));
        r.BaseStream.Position = BitConverter.ToInt32(d, 0); // ALL_HEADERS
        int n = r.ReadUInt16();
        string name = n == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "") : Ucs2(r, n);
        r.ReadUInt16(); // option flags
        var ps = new List<BatchParameter>();
        while (r.BaseStream.Position < d.Length)
        {
            var pname = Ucs2(r, r.ReadByte());
            bool output = (r.ReadByte() & 1) != 0;
            var (type, value) = TypeAndValue(r);
            ps.Add(new BatchParameter(pname, type, value, output));
        }
        // Only sp_executesql runs; any other procedure gets error 2812 here, whereas SQL Server
        // runs a stored procedure that exists.
        if (!name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) || ps.Count == 0)
        {
            Error(new SqlFailure(2812, 16, 62, $"Could not find stored procedure '{name}'.", 1));
            Done(0xFE, 0x02, 0, 0);
            return;
        }
        var res = Execute((string)ps[0].Value!, ps.Skip(2).ToList(), 0xFF);
        // The return status is always 0 here, not one the procedure set.
        B(0x79); W.Write(0); // RETURNSTATUS
        for (int i = 2; i < ps.Count; i++)
        {
            if (!ps[i].IsOutput) continue;
            res.OutputValues.TryGetValue(ps[i].Name, out var v);
            bool max = IsMax(ps[i].Type, [v]);
            B(0xAC); W.Write((ushort)i); BVar(ps[i].Name); B(1); W.Write(0); W.Write((ushort)1);
            TypeInfo(ps[i].Type, max);
            Value(ps[i].Type, max, v);
        }
        Done(0xFE, res.Error == null ? 0 : 0x02, 0, 0);
    }

    /// <summary>Runs the SQL and writes its result sets, counts, database change and error; the caller ends with DONE(PROC).</summary>
    BatchResult Execute(string sql, IReadOnlyList<BatchParameter> ps, byte done)
    {
        var old = _session!.Database;
        var res = engine.Execute(_session, sql, ps);
        foreach (var item in res.Items)
        {
            if (item is RowsAffected ra) { Done(done, 0x11, 0, ra.Count); continue; }
            var rs = (ResultSet)item;
            var max = rs.Columns.Select((c, i) => IsMax(c.Type, rs.Rows.Select(row => row[i]))).ToArray();
            B(0x81); W.Write((ushort)rs.Columns.Count);
            for (int i = 0; i < rs.Columns.Count; i++)
            {
                W.Write(0); W.Write((ushort)1); // user type, flags: nullable
                TypeInfo(rs.Columns[i].Type, max[i]);
                BVar(rs.Columns[i].Name);
            }
            foreach (var row in rs.Rows)
            {
                B(0xD1);
                for (int i = 0; i < row.Length; i++) Value(rs.Columns[i].Type, max[i], row[i]);
            }
            Done(done, 0x11, 0xC1, rs.Rows.Count);
        }
        if (res.NewDatabase != null) EnvChange(1, res.NewDatabase, old);
        if (res.Error != null) Error(res.Error);
        return res;
    }

    /// <summary>A string goes as nvarchar(max) when its type says max or over 4000, or a value is longer than the type.</summary>
    static bool IsMax(SqlType t, IEnumerable<object?> values) =>
        t.Kind == SqlKind.NVarChar && (t.Length is 0 or > 4000 || values.Any(v => v != null && Str(v).Length > t.Length));

    static string Str(object v) => Convert.ToString(v, CultureInfo.InvariantCulture)!;

    void TypeInfo(SqlType t, bool max)
    {
        switch (t.Kind)
        {
            case SqlKind.Int: B(0x26, 4); break;
            case SqlKind.BigInt: B(0x26, 8); break;
            case SqlKind.Decimal: B(0x6A, 17, t.Precision, t.Scale); break;
            case SqlKind.Float: B(0x6D, 8); break;
            case SqlKind.Bit: B(0x68, 1); break;
            case SqlKind.DateTime: B(0x6F, 8); break;
            default: B(0xE7); W.Write((ushort)(max ? 0xFFFF : t.Length * 2)); B(Collation); break;
        }
    }

    void Value(SqlType t, bool max, object? v)
    {
        if (t.Kind == SqlKind.NVarChar)
        {
            var s = v == null ? null : Encoding.Unicode.GetBytes(Str(v));
            if (!max) { W.Write((ushort)(s?.Length ?? 0xFFFF)); B(s ?? []); return; }
            W.Write(s == null ? ulong.MaxValue : (ulong)s.Length); // PLP: total length, one chunk, terminator
            if (s == null) return;
            if (s.Length > 0) { W.Write(s.Length); B(s); }
            W.Write(0);
            return;
        }
        if (v == null) { B(0); return; }
        switch (t.Kind)
        {
            case SqlKind.Int: B(4); W.Write(Convert.ToInt32(v)); break;
            case SqlKind.BigInt: B(8); W.Write(Convert.ToInt64(v)); break;
            case SqlKind.Float: B(8); W.Write(Convert.ToDouble(v)); break;
            case SqlKind.Bit: B(1, (byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
            case SqlKind.DateTime:
                var dt = Convert.ToDateTime(v);
                int days = (dt.Date - Epoch).Days, ticks = (int)(dt.TimeOfDay.Ticks / 1e4 * 0.3 + 0.5); // 1/300 s
                if (ticks == 300 * 86400) (days, ticks) = (days + 1, 0);
                B(8); W.Write(days); W.Write(ticks);
                break;
            case SqlKind.Decimal:
                // rounded to the scale, then carried at exactly that scale
                var bits = decimal.GetBits(Math.Round(Convert.ToDecimal(v), t.Scale, MidpointRounding.AwayFromZero) + new decimal(0, 0, 0, false, t.Scale));
                B(17, (byte)(bits[3] < 0 ? 0 : 1)); W.Write(bits[0]); W.Write(bits[1]); W.Write(bits[2]); W.Write(0);
                break;
        }
    }

    /// <summary>A parameter's TYPE_INFO and value as SqlClient sends them.</summary>
    static (SqlType, object?) TypeAndValue(BinaryReader r)
    {
        byte t = r.ReadByte();
        if (t is 0xE7 or 0xEF or 0xA7 or 0xAF) // nvarchar, nchar, varchar, char
        {
            int size = r.ReadUInt16();
            r.ReadBytes(5); // collation
            bool wide = t is 0xE7 or 0xEF;
            var enc = wide ? Encoding.Unicode : Encoding.Latin1;
            // varchar and char parameters become nvarchar here, with the length counted in
            // characters; SQL Server keeps their declared type.
            var type = new SqlType(SqlKind.NVarChar, Length: size == 0xFFFF ? 0 : wide ? size / 2 : size);
            if (size != 0xFFFF) { int len = r.ReadUInt16(); return (type, len == 0xFFFF ? null : enc.GetString(r.ReadBytes(len))); }
            if (r.ReadUInt64() == ulong.MaxValue) return (type, null);
            var b = new MemoryStream();
            for (int len; (len = r.ReadInt32()) > 0;) b.Write(r.ReadBytes(len));
            return (type, enc.GetString(b.ToArray()));
        }
        byte a = t == 0x28 ? (byte)0 : r.ReadByte(); // max length, or scale for datetime2; date has none
        byte p = 0, s = 0;
        if (t is 0x6A or 0x6C) (p, s) = (r.ReadByte(), r.ReadByte());
        // datetime2 and date parameters are typed as datetime here, unlike SQL Server, which keeps
        // those types and their precision.
        SqlType st = t switch
        {
            0x26 => new(a == 8 ? SqlKind.BigInt : SqlKind.Int),
            0x6A or 0x6C => new(SqlKind.Decimal, p, s),
            0x6D => new(SqlKind.Float),
            0x68 => new(SqlKind.Bit),
            0x6F or 0x2A or 0x28 => new(SqlKind.DateTime),
            _ => throw new NotSupportedException($"Parameter type 0x{t:X2} is not supported by the stand-in."),
        };
        int n = r.ReadByte();
        if (n == 0) return (st, null);
        object v = t switch
        {
            0x26 => n switch { 1 => (int)r.ReadByte(), 2 => (int)r.ReadInt16(), 4 => r.ReadInt32(), _ => (object)r.ReadInt64() },
            0x6A or 0x6C => Dec(r.ReadByte() == 1, r.ReadBytes(n - 1), s),
            0x6D => n == 4 ? r.ReadSingle() : r.ReadDouble(),
            0x68 => r.ReadByte() != 0,
            0x6F when n == 4 => Epoch.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()),
            0x6F => Epoch.AddDays(r.ReadInt32()).AddMilliseconds((long)(r.ReadUInt32() / 0.3 + 0.5)),
            _ => Dt2(r.ReadBytes(n), t == 0x2A ? a : 7), // datetime2: time (scaled) then date; date: 3 bytes of days
        };
        return (st, v);
    }

    static decimal Dec(bool positive, byte[] m, byte scale)
    {
        Array.Resize(ref m, 16);
        return new decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), !positive, scale);
    }

    static DateTime Dt2(byte[] b, int scale)
    {
        long time = 0;
        for (int i = b.Length - 4; i >= 0; i--) time = time << 8 | b[i];
        int days = b[^3] | b[^2] << 8 | b[^1] << 16;
        return DateTime.MinValue.AddDays(days).AddTicks(time * (long)Math.Pow(10, 7 - scale));
    }

    static string Ucs2(BinaryReader r, int chars) => Encoding.Unicode.GetString(r.ReadBytes(chars * 2));

    void B(params byte[] b) => W.Write(b);

    void BVar(string s) { B((byte)s.Length); B(Encoding.Unicode.GetBytes(s)); }

    void Token(byte token, Action body)
    {
        B(token);
        long at = _out.Position;
        W.Write((ushort)0);
        body();
        long end = _out.Position;
        _out.Position = at;
        W.Write((ushort)(end - at - 2));
        _out.Position = end;
    }

    void EnvChange(byte type, string value, string old) => Token(0xE3, () => { B(type); BVar(value); BVar(old); });

    void Error(SqlFailure e) => Token(0xAA, () =>
    {
        W.Write(e.Number); B(e.State, e.Class);
        W.Write((ushort)e.Message.Length); B(Encoding.Unicode.GetBytes(e.Message));
        // The server name is always STANDIN and the procedure name is empty, where SQL Server
        // reports its own names.
        BVar("STANDIN"); BVar(""); W.Write(e.Line);
    });

    void Done(byte token, int status, int cmd, long count) { B(token); W.Write((ushort)status); W.Write((ushort)cmd); W.Write(count); }
}
