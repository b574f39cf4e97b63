// One client connection of the SQL Server stand-in: TDS 7.x framing and tokens, and the statement executor
// that runs translated T-SQL on this session's own SQLite connection.
using System.Globalization;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class SqlErr(int number, string message) : Exception(message) { public int Number = number; }

sealed partial class Session
{
    static readonly object CreateLock = new();
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static long tranIds;
    readonly Stream net;
    readonly MemoryStream o = new();
    readonly BinaryWriter w;
    int packetSize = 4096;
    byte packetId;
    public string Db = "master";
    public int DateFirst = 7; // SET DATEFIRST / SET LANGUAGE: the weekday DATEPART(dw) counts from
    public string Language = "us_english"; // SET LANGUAGE: the weekday names of DATENAME(dw)
    SqliteConnection con;
    readonly Dictionary<string, object> vars = new();
    readonly Dictionary<string, string> vtypes = new();
    readonly Dictionary<string, Dictionary<string, string>> schema = new(StringComparer.OrdinalIgnoreCase);
    bool nocount, rpc;
    long rowcount, trancount, tranId;
    object identity;
    public Func<string, string> TargetType;

    public Session(Stream stream) { net = stream; w = new BinaryWriter(o, Encoding.Unicode); }

    // ---------- TDS ----------
    public void Run()
    {
        try
        {
            var (t, st, m) = Read();
            if (t == 0x12) { Prelogin(); (t, st, m) = Read(); }
            if (t != 0x10 || !Login(m)) return;
            while (true)
            {
                (t, st, m) = Read();
                if (m == null) break;
                o.SetLength(0);
                // A reset here only rolls back the open transaction, and Db, DateFirst and
                // Language keep their values, whereas SQL Server's connection reset also returns
                // the session to its login database and default language.
                if ((st & 0x18) != 0) { if ((st & 0x10) == 0 && trancount > 0) Rollback(false); Env(18, Array.Empty<byte>(), Array.Empty<byte>()); }
                vars.Clear(); vtypes.Clear(); nocount = false; rowcount = 0;
                switch (t)
                {
                    case 1: rpc = false; Exec(Encoding.Unicode.GetString(m, Hdr(m), m.Length - Hdr(m))); break;
                    case 3: Rpc(m); break;
                    case 14: Tm(m); break;
                    case 6: Done(0xFD, 0x20, 0, 0); break;
                    default: Error(50000, "Unsupported TDS message " + t); Done(0xFD, 2, 0, 0); break;
                }
                Send();
            }
        }
        catch (Exception e) when (e is IOException or EndOfStreamException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine("session: " + e); }
        finally { try { if (trancount > 0) Run1("ROLLBACK"); } catch { } con?.Dispose(); net.Dispose(); }
    }

    (byte, byte, byte[]) Read()
    {
        var body = new MemoryStream(); var h = new byte[8]; byte type = 0, status = 0, first = 0xFF;
        do
        {
            if (!Fill(h)) return (0, 0, null);
            type = h[0]; status = h[1];
            if (first == 0xFF) first = status;
            var p = new byte[(h[2] << 8 | h[3]) - 8];
            if (!Fill(p)) return (0, 0, null);
            body.Write(p);
        } while ((status & 1) == 0);
        return (type, first, body.ToArray());
    }

    bool Fill(byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r) if ((r = net.Read(b, n, b.Length - n)) == 0) return false;
        return true;
    }

    void Send()
    {
        var d = o.ToArray(); int max = packetSize - 8, off = 0;
        do
        {
            int n = Math.Min(max, d.Length - off);
            // Every session reports 51 as its SPID in the packet header, where SQL Server gives
            // each session its own.
            var h = new byte[] { 4, (byte)(off + n >= d.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 51, ++packetId, 0 };
            net.Write(h); net.Write(d, off, n); off += n;
        } while (off < d.Length);
        net.Flush(); o.SetLength(0);
    }

    static int Hdr(byte[] m) => m.Length >= 4 && BitConverter.ToInt32(m, 0) is var n && n >= 4 && n <= m.Length && n < 1024 ? n : 0;

    void Prelogin()
    {
        // VERSION, ENCRYPTION (2 = ENCRYPT_NOT_SUP), INSTOPT, THREADID, MARS
        byte[] opts = { 0, 1, 2, 3, 4 }; byte[][] data = { new byte[] { 11, 0, 0x1B, 0x59, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++) { w.Write(opts[i]); w.Write((byte)(off >> 8)); w.Write((byte)off); w.Write((byte)0); w.Write((byte)data[i].Length); off += data[i].Length; }
        w.Write((byte)0xFF);
        foreach (var d in data) w.Write(d);
        Send();
    }

    /// <summary>
    /// The user name and password in LOGIN7 are never read, so any login succeeds, unlike SQL
    /// Server, which checks them.
    /// </summary>
    bool Login(byte[] m)
    {
        string Str(int at) => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
        packetSize = Math.Clamp(BitConverter.ToInt32(m, 8), 512, 32767);
        var db = Str(68);
        if (db != "") Db = db;
        try { Open(); }
        catch (Exception e)
        {
            Console.Error.WriteLine("open " + Db + ": " + e.Message);
            Error(4060, $"Cannot open database \"{Db}\" requested by the login. {e.Message}"); Done(0xFD, 2, 0, 0); Send(); return false;
        }
        Env(1, Db, "master");
        Env(7, Collation, Array.Empty<byte>());
        Tok(0xAD, b =>
        {
            b.Write((byte)1); b.Write(m[7]); b.Write(m[6]); b.Write(m[5]); b.Write(m[4]);
            BVar(b, "Microsoft SQL Server"); b.Write(new byte[] { 11, 0, 0x1B, 0x59 });
        });
        Env(4, packetSize.ToString(Inv), "4096");
        Done(0xFD, 0, 0, 0);
        Send();
        return true;
    }

    void Tok(byte token, Action<BinaryWriter> body)
    {
        var ms = new MemoryStream(); var b = new BinaryWriter(ms, Encoding.Unicode); body(b); b.Flush();
        w.Write(token); w.Write((ushort)ms.Length); w.Write(ms.ToArray());
    }

    static void BVar(BinaryWriter b, string s) { b.Write((byte)s.Length); b.Write(Encoding.Unicode.GetBytes(s)); }
    static void USVar(BinaryWriter b, string s) { b.Write((ushort)s.Length); b.Write(Encoding.Unicode.GetBytes(s)); }
    void Env(byte type, string nv, string ov) => Tok(0xE3, b => { b.Write(type); BVar(b, nv); BVar(b, ov); });
    void Env(byte type, byte[] nv, byte[] ov) => Tok(0xE3, b => { b.Write(type); b.Write((byte)nv.Length); b.Write(nv); b.Write((byte)ov.Length); b.Write(ov); });

    void Done(byte token, int status, int cmd, long count) { w.Write(token); w.Write((ushort)status); w.Write((ushort)cmd); w.Write(count); }

    void StmtDone(int cmd, long count) => Done(rpc ? (byte)0xFF : (byte)0xFD, nocount ? 1 : 0x11, cmd, count);

    void Error(int number, string msg) => Tok(0xAA, b =>
    {
        b.Write(number); b.Write((byte)1); b.Write((byte)16); USVar(b, msg); BVar(b, "SQLSTANDIN"); BVar(b, ""); b.Write(1);
    });

    void Rpc(byte[] m)
    {
        rpc = true;
        int p = Hdr(m);
        int nl = BitConverter.ToUInt16(m, p); p += 2;
        string proc;
        if (nl == 0xFFFF) { proc = BitConverter.ToUInt16(m, p) == 10 ? "sp_executesql" : "proc#" + BitConverter.ToUInt16(m, p); p += 2; }
        else { proc = Encoding.Unicode.GetString(m, p, nl * 2); p += nl * 2; }
        p += 2;
        var prms = new List<(string name, object v, string t)>();
        while (p < m.Length && m[p] != 0x80 && m[p] != 0xFF)
        {
            var name = Encoding.Unicode.GetString(m, p + 1, m[p] * 2); p += 1 + m[p] * 2 + 1;
            var (v, t) = Param(m, ref p);
            prms.Add((name, v, t));
        }
        if (!proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} {Db}: exec {proc} {string.Join(", ", prms.Select(x => x.name + " = " + x.v))}"); // a record of the procedure calls
            Exec(null, () => Call(proc.Split('.')[^1].Trim('[', ']'), prms.Select(x => ((string)x.name, x.v)).ToList())); return;
        }
        // The declaration list in the second parameter is not read, so each variable takes its
        // type from the TDS type info of its value.
        foreach (var x in prms.Skip(2)) { vars[x.name.ToLowerInvariant()] = x.v; vtypes[x.name.ToLowerInvariant()] = x.t; }
        Exec((string)prms[0].v);
    }

    void Tm(byte[] m)
    {
        int p = Hdr(m), req = BitConverter.ToUInt16(m, p);
        try
        {
            // The isolation level in a begin request is ignored, whereas SQL Server applies it.
            if (req == 5) Begin();
            else if (req is 7 or 8)
            {
                int at = p + 3 + m[p + 2] * 2, flags = at < m.Length ? m[at] : 0;
                // The transaction name is skipped, so a rollback always undoes the whole
                // transaction, where SQL Server can roll back to a named savepoint.
                if (req == 7) Commit(); else Rollback(true);
                if ((flags & 1) != 0) Begin();
            }
            else throw new SqlErr(50000, "Unsupported transaction request " + req);
            Done(0xFD, 0, 0, 0);
        }
        catch (Exception e) { Error(e is SqlErr s ? s.Number : 50000, e.Message); Done(0xFD, 2, 0, 0); }
    }

    void Begin()
    {
        if (trancount++ > 0) return;
        // BEGIN IMMEDIATE takes SQLite's write lock on the whole database file, so another
        // session's writes to it cannot go ahead until this transaction ends, unlike SQL Server's
        // row and page locks.
        Run1("BEGIN IMMEDIATE");
        tranId = Interlocked.Increment(ref tranIds);
        Env(8, BitConverter.GetBytes(tranId), Array.Empty<byte>());
    }

    void Commit()
    {
        if (trancount == 0) throw new SqlErr(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--trancount > 0) return;
        Run1("COMMIT");
        Env(9, Array.Empty<byte>(), BitConverter.GetBytes(tranId));
    }

    void Rollback(bool check)
    {
        if (trancount == 0) { if (check) throw new SqlErr(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION."); return; }
        trancount = 0;
        Run1("ROLLBACK");
        Env(10, Array.Empty<byte>(), BitConverter.GetBytes(tranId));
    }

    // ---------- RPC parameter values ----------
    static readonly Dictionary<byte, (int size, byte as_)> Fixed = new()
    {
        [0x30] = (1, 0x26), [0x32] = (1, 0x68), [0x34] = (2, 0x26), [0x38] = (4, 0x26), [0x7F] = (8, 0x26), [0x3A] = (4, 0x6F),
        [0x3B] = (4, 0x6D), [0x3C] = (8, 0x6E), [0x3D] = (8, 0x6F), [0x3E] = (8, 0x6D), [0x7A] = (4, 0x6E)
    };

    static (object, string) Param(byte[] m, ref int p)
    {
        byte ty = m[p++]; byte[] b; int scale = 0, prec = 0, max = 0;
        if (ty == 0x1F) return (null, "int");
        if (Fixed.TryGetValue(ty, out var f)) { b = m[p..(p += f.size)]; return Decode(f.as_, b, 0, 0); }
        switch (ty)
        {
            case 0x24 or 0x26 or 0x68 or 0x6D or 0x6E or 0x6F: p++; break;
            case 0x6A or 0x6C: p++; prec = m[p++]; scale = m[p++]; break;
            case 0x28: break;
            case 0x29 or 0x2A or 0x2B: scale = m[p++]; break;
            case 0xA5 or 0xAD or 0xA7 or 0xAF or 0xE7 or 0xEF:
                max = BitConverter.ToUInt16(m, p); p += 2;
                if (ty is 0xA7 or 0xAF or 0xE7 or 0xEF) p += 5;
                if (max == 0xFFFF) return Decode(ty, Plp(m, ref p), 0, 0);
                int l = BitConverter.ToUInt16(m, p); p += 2;
                if (l == 0xFFFF) return Decode(ty, null, 0, 0);
                b = m[p..(p += l)]; return Decode(ty, b, 0, 0);
            case 0x22 or 0x23 or 0x63:
                p += 4; if (ty != 0x22) p += 5;
                int ll = BitConverter.ToInt32(m, p); p += 4;
                return Decode(ty == 0x22 ? (byte)0xA5 : ty == 0x23 ? (byte)0xA7 : (byte)0xE7, ll < 0 ? null : m[p..(p += ll)], 0, 0);
            case 0xF1: p++; return Decode(0xE7, Plp(m, ref p), 0, 0);
            case 0xF0: for (int k = 0; k < 3; k++) p += 1 + m[p] * 2; return Decode(0xF0, Plp(m, ref p), 0, 0); // a UDT: database, schema, type name, value

            default: throw new SqlErr(50000, $"Parameter type 0x{ty:X2} is not supported by the SQL Server stand-in.");
        }
        int len = m[p++];
        b = len == 0 ? null : m[p..(p += len)];
        return Decode(ty, b, prec, scale);
    }

    static byte[] Plp(byte[] m, ref int p)
    {
        ulong total = BitConverter.ToUInt64(m, p); p += 8;
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (int c; (c = BitConverter.ToInt32(m, p)) != 0; p += c) { p += 4; ms.Write(m, p, c); }
        p += 4;
        return ms.ToArray();
    }

    static (object, string) Decode(byte ty, byte[] b, int prec, int scale)
    {
        long Le(int from, int n) { long v = 0; for (int i = n - 1; i >= 0; i--) v = v << 8 | b[from + i]; return v; }
        DateTime Time(DateTime d, int n) => d.AddTicks(Le(0, n) * (long)Math.Pow(10, 7 - scale));
        string t = ty switch
        {
            0x26 => b == null ? "int" : b.Length switch { 1 => "tinyint", 2 => "smallint", 8 => "bigint", _ => "int" },
            0x68 => "bit", 0x6D => b?.Length == 4 ? "real" : "float", 0x6E => "money", 0x6F => "datetime", 0x28 => "date", 0x29 => "time_7",
            0x2A => "datetime2_7", 0x2B => "datetimeoffset_7", 0x6A or 0x6C => $"decimal_{prec}_{scale}", 0x24 => "uniqueidentifier",
            0xA5 or 0xAD => "varbinary_max", 0xF0 => "geography", 0xA7 or 0xAF => "varchar_max", _ => "nvarchar_max"
        };
        if (b == null) return (null, t);
        // Decimal and money values become doubles, so digits beyond a double's precision are lost.
        // A datetimeoffset loses its offset and keeps only the UTC date and time. Varchar bytes
        // are read as Latin-1, which differs from the collation's code page 1252 in bytes 0x80 to
        // 0x9F. SQL Server keeps all three exactly.
        object v = ty switch
        {
            0x26 => b.Length switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
            0x68 => b[0] != 0 ? 1L : 0L,
            0x6D => b.Length == 4 ? (double)BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
            0x6E => (double)(b.Length == 4 ? BitConverter.ToInt32(b) / 10000m : ((long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m),
            0x6F => Fmt(b.Length == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * 10_000_000.0 / 300))),
            0x28 => DateTime.MinValue.AddDays(Le(0, 3)).ToString("yyyy-MM-dd", Inv),
            0x29 => Time(DateTime.MinValue, b.Length).ToString("HH:mm:ss.fffffff", Inv),
            0x2A => Fmt(Time(DateTime.MinValue.AddDays(Le(b.Length - 3, 3)), b.Length - 3)),
            0x2B => Fmt(Time(DateTime.MinValue.AddDays(Le(b.Length - 5, 3)), b.Length - 5)),
            0x6A or 0x6C => (double)((decimal)new BigInteger(b.AsSpan(1), true) / (decimal)Math.Pow(10, scale) * (b[0] == 1 ? 1 : -1)),
            0x24 => new Guid(b).ToString().ToUpperInvariant(),
            0xA5 or 0xAD or 0xF0 => b,
            0xA7 or 0xAF => Encoding.Latin1.GetString(b),
            _ => Encoding.Unicode.GetString(b)
        };
        return (v, t);
    }

    public static string Fmt(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    // ---------- results ----------
    void Result(string[] names, string[] types, List<object[]> rows)
    {
        w.Write((byte)0x81); w.Write((ushort)names.Length);
        for (int i = 0; i < names.Length; i++)
        {
            var (n, a, b) = Tr.Split(types[i]);
            // Every column is marked nullable, even where SQL Server would mark it NOT NULL.
            w.Write(0u); w.Write((ushort)1);
            switch (n)
            {
                case "int" or "bigint" or "smallint" or "tinyint": w.Write((byte)0x26); w.Write((byte)(n == "int" ? 4 : n == "bigint" ? 8 : n == "smallint" ? 2 : 1)); break;
                case "bit": w.Write((byte)0x68); w.Write((byte)1); break;
                // Money and smallmoney columns go out as decimal(19,4), smalldatetime as datetime
                // and, below, datetimeoffset as datetime2 without an offset, so clients read them
                // as those other types.
                case "decimal" or "numeric" or "money" or "smallmoney":
                    w.Write((byte)0x6A); w.Write((byte)17); w.Write((byte)(n.EndsWith("money") ? 19 : a != null ? int.Parse(a) : 18)); w.Write((byte)Scale(types[i])); break;
                case "float" or "real": w.Write((byte)0x6D); w.Write((byte)(n == "real" ? 4 : 8)); break;
                case "datetime" or "smalldatetime": w.Write((byte)0x6F); w.Write((byte)8); break;
                case "datetime2" or "datetimeoffset": w.Write((byte)0x2A); w.Write((byte)7); break;
                case "date": w.Write((byte)0x28); break;
                case "time": w.Write((byte)0x29); w.Write((byte)7); break;
                case "uniqueidentifier": w.Write((byte)0x24); w.Write((byte)16); break;
                case "varbinary" or "binary" or "image" or "timestamp" or "rowversion": w.Write((byte)0xA5); w.Write((ushort)0xFFFF); break;
                case "geography" or "geometry": // a UDT, as SQL Server names it: the value is its serialization (Geography.cs)
                    w.Write((byte)0xF0); w.Write((ushort)0xFFFF); BVar(w, Db); BVar(w, "sys"); BVar(w, n);
                    USVar(w, $"Microsoft.SqlServer.Types.Sql{char.ToUpperInvariant(n[0])}{n[4..]}, Microsoft.SqlServer.Types, Version=11.0.0.0, Culture=neutral, PublicKeyToken=89845dcd8080cc91"); break;
                // Every other type, char and varchar included, goes out as nvarchar(max).
                default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break;
            }
            BVar(w, names[i]);
        }
        foreach (var r in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < r.Length; i++) Value(Tr.Split(types[i]).n, types[i], r[i]);
        }
    }

    static int Scale(string t) { var (n, _, b) = Tr.Split(t); return n.EndsWith("money") ? 4 : b != null ? int.Parse(b) : 0; }

    void Value(string n, string type, object v)
    {
        if (v is DBNull) v = null;
        try
        {
            switch (n)
            {
                case "int" or "bigint" or "smallint" or "tinyint":
                    if (v == null) { w.Write((byte)0); return; }
                    long l = v is long x ? x : v is double d ? (long)d : long.Parse(v.ToString().Trim(), Inv);
                    if (n == "int") { w.Write((byte)4); w.Write(checked((int)l)); } else if (n == "bigint") { w.Write((byte)8); w.Write(l); }
                    else if (n == "smallint") { w.Write((byte)2); w.Write(checked((short)l)); } else { w.Write((byte)1); w.Write(checked((byte)l)); }
                    return;
                case "bit":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)1); w.Write((byte)(v is string s ? (s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1 : 0) : Convert.ToDouble(v, Inv) != 0 ? 1 : 0));
                    return;
                case "decimal" or "numeric" or "money" or "smallmoney":
                    {
                        if (v == null) { w.Write((byte)0); return; }
                        int sc = Scale(type);
                        decimal m = Math.Round(v is string ds ? decimal.Parse(ds, NumberStyles.Float, Inv) : Convert.ToDecimal(v, Inv), sc, MidpointRounding.AwayFromZero);
                        var bi = new BigInteger(Math.Abs(m) * (decimal)Math.Pow(10, sc));
                        var bytes = new byte[16]; bi.ToByteArray(true).CopyTo(bytes, 0);
                        w.Write((byte)17); w.Write((byte)(m < 0 ? 0 : 1)); w.Write(bytes);
                        return;
                    }
                case "float" or "real":
                    if (v == null) { w.Write((byte)0); return; }
                    double f = v is string fs ? double.Parse(fs, Inv) : Convert.ToDouble(v, Inv);
                    if (n == "real") { w.Write((byte)4); w.Write((float)f); } else { w.Write((byte)8); w.Write(f); }
                    return;
                case "datetime" or "smalldatetime" or "datetime2" or "datetimeoffset" or "date" or "time":
                    {
                        DateTime? dt = v == null ? null : Funcs.ParseDate(v, -1);
                        if (v != null && dt == null) throw new FormatException();
                        if (dt == null) { w.Write((byte)0); return; }
                        var dv = dt.Value;
                        long days = (long)(dv.Date - DateTime.MinValue).TotalDays, ticks = dv.TimeOfDay.Ticks;
                        void Le(long x, int c) { for (int i = 0; i < c; i++, x >>= 8) w.Write((byte)x); }
                        if (n is "datetime" or "smalldatetime")
                        {
                            w.Write((byte)8); w.Write((int)(dv.Date - new DateTime(1900, 1, 1)).TotalDays); w.Write((uint)Math.Round(ticks * 300.0 / 10_000_000));
                        }
                        else if (n == "date") { w.Write((byte)3); Le(days, 3); }
                        else if (n == "time") { w.Write((byte)5); Le(ticks, 5); }
                        else { w.Write((byte)8); Le(ticks, 5); Le(days, 3); }
                        return;
                    }
                case "uniqueidentifier":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)16); w.Write((v is byte[] g && g.Length == 16 ? new Guid(g) : Guid.Parse(v.ToString())).ToByteArray());
                    return;
                case "varbinary" or "binary" or "image" or "timestamp" or "rowversion" or "geography" or "geometry":
                    PlpOut(v == null ? null : v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v, Inv)));
                    return;
                default:
                    PlpOut(v == null ? null : Encoding.Unicode.GetBytes(v is byte[] bb ? Encoding.UTF8.GetString(bb) : v is double dd ? dd.ToString("R", Inv) : Convert.ToString(v, Inv)));
                    return;
            }
        }
        catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException)
        {
            throw new SqlErr(245, $"Conversion failed when converting the value '{v}' to data type {n}.");
        }
    }

    void PlpOut(byte[] b)
    {
        if (b == null) { w.Write(ulong.MaxValue); return; }
        w.Write((ulong)b.Length);
        if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
        w.Write(0);
    }
}
