// Part of the SQL Server stand-in: one TDS 7.4 client session (PRELOGIN, LOGIN7, SQL batches,
// sp_executesql RPCs, transaction requests), each backed by its own PostgreSQL connection.
using System.Data;
using System.Globalization;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

/// <summary>
/// Serves one client connection. Run reads each whole TDS message, dispatches on its packet type,
/// and collects reply tokens in the buffer o; Flush cuts that buffer into packets after every
/// request. SQL batches and sp_executesql calls go through Exec, which splits and rewrites the
/// T-SQL with Sql and runs each statement on the session's PostgreSQL connection and transaction.
/// Exec then turns the results into COLMETADATA, ROW and DONE tokens shaped by Col. Every request
/// after login uses the connection that Login opened.
/// </summary>
sealed class Col
{
    public string Name, Table, Base;
    public uint Oid;
    public short AttNum;
    public char Kind; // i int, b bit, f float, d decimal, t datetime, g guid, x binary, s string
    public int Len;   // bytes (i, f); max bytes for s, -1 for (max)
    public byte Prec, Scale;
    public bool NotNull, Ident, Key, Hidden;
}

sealed class Session
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly DateTime Y1900 = new(1900, 1, 1), Y1 = new(1, 1, 1);
    readonly TcpClient client;
    readonly NetworkStream ns;
    readonly MemoryStream o = new();
    NpgsqlConnection pg;
    NpgsqlTransaction tx;
    int packetSize = 4096;
    string database;
    bool fmtOnly, browse;

    public Session(TcpClient c) { client = c; ns = c.GetStream(); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, d) = Read();
                if (d == null) break;
                if ((status & 0x18) != 0) Reset(); // RESETCONNECTION(SKIPTRAN) of a pooled connection
                switch (type)
                {
                    case 0x12: Prelogin(); break;
                    case 0x10: if (!Login(d)) { Flush(); return; } break;
                    case 0x01: Exec(Encoding.Unicode.GetString(d, Hdr(d), d.Length - Hdr(d)), null, false); break;
                    case 0x03: Rpc(d); break;
                    case 0x0E: Transaction(d); break;
                    case 0x06: Done(0xFD, 0x20, 0); break; // attention: the request already ran to its end
                    default: Error(50000, $"TDS packet type 0x{type:X2} is not supported", 16); Done(0xFD, 2, 0); break;
                }
                Flush();
            }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { tx?.Dispose(); pg?.Dispose(); client.Close(); }
    }

    // ---- packets ----
    (byte, byte, byte[]) Read()
    {
        var ms = new MemoryStream();
        byte type = 0, status = 0;
        var h = new byte[8];
        for (bool first = true; ; first = false)
        {
            if (!Fill(h)) return (0, 0, null);
            var b = new byte[(h[2] << 8 | h[3]) - 8];
            if (!Fill(b)) return (0, 0, null);
            if (first) { type = h[0]; status = h[1]; }
            ms.Write(b);
            if ((h[1] & 1) != 0) return (type, status, ms.ToArray());
        }
    }

    bool Fill(byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r)
            if ((r = ns.Read(b, n, b.Length - n)) <= 0) return false;
        return true;
    }

    void Flush() // the whole answer in one write: the client reads a non-blocking socket
    {
        if (o.Length == 0) return;
        var d = o.ToArray();
        o.SetLength(0);
        var w = new MemoryStream();
        int off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(packetSize - 8, d.Length - off);
            w.Write(new byte[] { 0x04, (byte)(off + n >= d.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0x33, id++, 0 });
            w.Write(d, off, n);
            off += n;
        } while (off < d.Length);
        ns.Write(w.GetBuffer(), 0, (int)w.Length);
    }

    static int Hdr(byte[] d) => BitConverter.ToInt32(d, 0); // ALL_HEADERS length
    void B(int v) => o.WriteByte((byte)v);
    void U16(int v) { B(v); B(v >> 8); }
    void U32(long v) { U16((int)(v & 0xFFFF)); U16((int)(v >> 16)); }
    void I64(long v) { U32(v & 0xFFFFFFFF); U32(v >> 32); }
    void Bytes(byte[] b) => o.Write(b);
    void BStr(string s) { B(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void UsStr(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    int Mark() { U16(0); return (int)o.Position; }
    void Patch(int m) { int n = (int)o.Position - m; var buf = o.GetBuffer(); buf[m - 2] = (byte)n; buf[m - 1] = (byte)(n >> 8); }
    long Done(int token, int status, long count, int cmd = 0) { B(token); long at = o.Position; U16(status); U16(cmd); I64(count); return at; }

    void Error(int number, string msg, int cls)
    {
        B(0xAA); int m = Mark();
        // Every error goes out with state 1 and line number 1, whereas SQL Server reports the line
        // within the batch where the error happened.
        U32(number); B(1); B(cls); UsStr(msg); BStr("SqlServerStandIn"); BStr(""); U32(1);
        Patch(m);
    }

    void EnvChange(int type, string nv, string ov) { B(0xE3); int m = Mark(); B(type); BStr(nv); BStr(ov); Patch(m); }

    // ---- login ----
    void Prelogin()
    {
        // VERSION, ENCRYPTION (NOT_SUP: the client then logs in without TLS), INSTOPT, THREADID, MARS
        int[][] opt = { new[] { 0, 6 }, new[] { 1, 1 }, new[] { 2, 1 }, new[] { 3, 4 }, new[] { 4, 1 } };
        int off = opt.Length * 5 + 1;
        foreach (var p in opt) { B(p[0]); B(off >> 8); B(off); B(0); B(p[1]); off += p[1]; }
        B(0xFF);
        Bytes(new byte[] { 15, 0, 0x07, 0xD0, 0, 0 });
        B(2); B(0); U32(0); B(0);
    }

    bool Login(byte[] d)
    {
        string Str(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
        // Only the database name is read from LOGIN7. The user name and password are never
        // checked, unlike in SQL Server.
        string db = Str(68);
        string pgdb = db == "" ? "postgres" : db.ToLowerInvariant();
        try { pg = Program.Open(database = pgdb); }
        catch (Exception e)
        {
            Error(4060, $"Cannot open database \"{db}\" requested by the login. The login failed. ({e.Message})", 11);
            Done(0xFD, 2, 0);
            return false;
        }
        EnvChange(1, db == "" ? "master" : db, "master");
        B(0xE3); U16(8); B(7); B(5); Bytes(Collation); B(0); // SQL collation
        B(0xAD); int m = Mark(); B(1); Bytes(new byte[] { 0x74, 0, 0, 4 }); BStr("Microsoft SQL Server"); Bytes(new byte[] { 15, 0, 7, 0xD0 }); Patch(m);
        int size = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        EnvChange(4, size.ToString(), "4096");
        Done(0xFD, 0, 0);
        Flush();
        packetSize = size;
        return true;
    }

    void Reset()
    {
        fmtOnly = browse = false;
        if (tx != null) { try { tx.Rollback(); } catch (Exception) { } tx = null; }
    }

    // ---- transactions (TM request: 5 begin, 7 commit, 8 rollback) ----
    void Transaction(byte[] d)
    {
        int req = BitConverter.ToUInt16(d, Hdr(d));
        try
        {
            // Each BEGIN reports transaction descriptor 1 in its ENVCHANGE, and the isolation
            // level in the request is not read. SQL Server hands out a distinct descriptor for
            // each transaction.
            if (req == 5) { tx = pg.BeginTransaction(); B(0xE3); U16(11); B(8); B(8); I64(1); B(0); }
            else if (req is 7 or 8)
            {
                if (req == 7) tx?.Commit(); else tx?.Rollback();
                tx = null;
                B(0xE3); U16(11); B(req == 7 ? 9 : 10); B(0); B(8); I64(1);
            }
            Done(0xFD, 0, 0);
        }
        catch (Exception e) { Error(3902, e.Message, 16); Done(0xFD, 2, 0); }
    }

    // ---- RPC: sp_executesql with typed parameters ----
    void Rpc(byte[] d)
    {
        int p = Hdr(d);
        int nl = BitConverter.ToUInt16(d, p); p += 2;
        string proc;
        if (nl == 0xFFFF) { int id = BitConverter.ToUInt16(d, p); p += 2; proc = id == 10 ? "sp_executesql" : "#" + id; }
        else { proc = Encoding.Unicode.GetString(d, p, nl * 2); p += nl * 2; }
        p += 2; // option flags
        var args = new List<(string, NpgsqlDbType, object)>();
        try
        {
            while (p < d.Length)
            {
                string name = Encoding.Unicode.GetString(d, p + 1, d[p] * 2);
                p += 1 + d[p] * 2 + 1;
                var (t, v) = Value(d, ref p);
                args.Add((name, t, v));
            }
        }
        catch (Exception e) { Error(8016, "The RPC request is incorrect: " + e.Message, 16); Done(0xFE, 2, 0); return; }
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || args.Count == 0 || args[0].Item3 is not string stmt)
        {
            Error(2812, $"Could not find stored procedure '{proc}'.", 16);
            Done(0xFE, 2, 0);
            return;
        }
        var prm = new Dictionary<string, (NpgsqlDbType, object)>(StringComparer.OrdinalIgnoreCase);
        // The first argument is the statement and the second, the parameter declaration string, is
        // skipped. Parameter types therefore come from each value's own TDS type, not from the
        // declaration as in SQL Server.
        foreach (var a in args.Skip(2)) prm[a.Item1] = (a.Item2, a.Item3);
        Exec(stmt, prm, true);
    }

    static (NpgsqlDbType, object) Value(byte[] d, ref int p)
    {
        byte ty = d[p++];
        object v;
        switch (ty)
        {
            case 0x30: return (NpgsqlDbType.Smallint, (short)d[p++]);
            case 0x32: return (NpgsqlDbType.Boolean, d[p++] != 0);
            case 0x34: p += 2; return (NpgsqlDbType.Smallint, BitConverter.ToInt16(d, p - 2));
            case 0x38: p += 4; return (NpgsqlDbType.Integer, BitConverter.ToInt32(d, p - 4));
            case 0x7F: p += 8; return (NpgsqlDbType.Bigint, BitConverter.ToInt64(d, p - 8));
            case 0x3B: p += 4; return (NpgsqlDbType.Real, BitConverter.ToSingle(d, p - 4));
            case 0x3E: p += 8; return (NpgsqlDbType.Double, BitConverter.ToDouble(d, p - 8));
            case 0x3D: p += 8; return (NpgsqlDbType.Timestamp, DateTime8(d, p - 8));
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    int max = d[p++], len = d[p++];
                    var t = ty switch
                    {
                        0x26 => max == 8 ? NpgsqlDbType.Bigint : max == 2 || max == 1 ? NpgsqlDbType.Smallint : NpgsqlDbType.Integer,
                        0x68 => NpgsqlDbType.Boolean, 0x6D => NpgsqlDbType.Double, 0x6E => NpgsqlDbType.Numeric,
                        0x6F => NpgsqlDbType.Timestamp, _ => NpgsqlDbType.Uuid
                    };
                    if (len == 0) return (t, DBNull.Value);
                    v = ty switch
                    {
                        0x26 => len == 8 ? BitConverter.ToInt64(d, p) : len == 4 ? BitConverter.ToInt32(d, p) : len == 2 ? BitConverter.ToInt16(d, p) : (short)d[p],
                        0x68 => d[p] != 0,
                        0x6D => len == 8 ? BitConverter.ToDouble(d, p) : BitConverter.ToSingle(d, p),
                        0x6E => (len == 8 ? (long)BitConverter.ToInt32(d, p) << 32 | BitConverter.ToUInt32(d, p + 4) : BitConverter.ToInt32(d, p)) / 10000m,
                        0x6F => len == 8 ? DateTime8(d, p) : Y1900.AddDays(BitConverter.ToUInt16(d, p)).AddMinutes(BitConverter.ToUInt16(d, p + 2)),
                        _ => new Guid(d.AsSpan(p, 16))
                    };
                    p += len;
                    return (t, v);
                }
            case 0x6A: case 0x6C:
                {
                    byte scale = d[p + 2];
                    p += 3;
                    int len = d[p++];
                    if (len == 0) return (NpgsqlDbType.Numeric, DBNull.Value);
                    var mag = new BigInteger(d.AsSpan(p + 1, len - 1), isUnsigned: true);
                    var m = (decimal)mag / (decimal)BigInteger.Pow(10, scale);
                    v = d[p] == 1 ? m : -m;
                    p += len;
                    return (NpgsqlDbType.Numeric, v);
                }
            case 0x28: case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = ty == 0x28 ? 0 : d[p++], len = d[p++];
                    var t = ty switch { 0x28 => NpgsqlDbType.Date, 0x29 => NpgsqlDbType.Time, 0x2A => NpgsqlDbType.Timestamp, _ => NpgsqlDbType.TimestampTz };
                    if (len == 0) return (t, DBNull.Value);
                    int tl = ty == 0x28 ? 0 : scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long time = 0;
                    for (int k = tl - 1; k >= 0; k--) time = time << 8 | d[p + k];
                    var ticks = TimeSpan.FromTicks(time * (long)Math.Pow(10, 7 - scale));
                    DateTime date = ty == 0x29 ? Y1 : Y1.AddDays(d[p + tl] | d[p + tl + 1] << 8 | d[p + tl + 2] << 16);
                    p += len;
                    if (ty == 0x29) return (t, ticks);
                    return (t, ty == 0x2B ? DateTime.SpecifyKind(date + ticks, DateTimeKind.Utc) : date + ticks);
                }
            case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF:
                {
                    int max = BitConverter.ToUInt16(d, p);
                    p += 2;
                    if (ty is 0xA7 or 0xAF or 0xE7 or 0xEF) p += 5;
                    byte[] raw = null;
                    if (max == 0xFFFF)
                    {
                        ulong total = BitConverter.ToUInt64(d, p);
                        p += 8;
                        if (total != ulong.MaxValue)
                        {
                            var ms = new MemoryStream();
                            for (int n; (n = BitConverter.ToInt32(d, p)) != 0; p += 4 + n) ms.Write(d, p + 4, n);
                            p += 4;
                            raw = ms.ToArray();
                        }
                    }
                    else
                    {
                        int len = BitConverter.ToUInt16(d, p);
                        p += 2;
                        if (len != 0xFFFF) { raw = d[p..(p + len)]; p += len; }
                    }
                    if (ty is 0xA5 or 0xAD) return (NpgsqlDbType.Bytea, raw ?? (object)DBNull.Value);
                    // strings go untyped, so PostgreSQL converts them to the column's type as SQL Server would
                    if (raw == null) return (NpgsqlDbType.Unknown, DBNull.Value);
                    return (NpgsqlDbType.Unknown, ty is 0xE7 or 0xEF ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw));
                }
            default: throw new NotSupportedException($"parameter type 0x{ty:X2}");
        }
    }

    // datetime: days since 1900 and 1/300-second ticks, kept to the microsecond so that it reads back equal
    static DateTime DateTime8(byte[] d, int p) =>
        Y1900.AddDays(BitConverter.ToInt32(d, p)).AddTicks((long)Math.Round(BitConverter.ToUInt32(d, p + 4) * 10000.0 / 3) * 10);

    // ---- statements ----
    void Exec(string sql, Dictionary<string, (NpgsqlDbType, object)> prm, bool rpc)
    {
        if (pg.State != ConnectionState.Open) { pg.Dispose(); tx = null; pg = Program.Open(database); } // cut off (PostgreSQL restarted, database re-loaded)
        bool fmt0 = fmtOnly, browse0 = browse, error = false;
        long last = -1;
        int done = rpc ? 0xFF : 0xFD;
        foreach (var st in Sql.Split(Sql.Lex(sql), false))
        {
            string w = Sql.FirstWord(st);
            if (w == "set")
            {
                var ws = st.Where(k => k.K != ' ').Select(k => k.T.ToLowerInvariant()).ToList();
                if (ws.Count == 3 && ws[1] == "fmtonly") fmtOnly = ws[2] == "on";
                if (ws.Count == 3 && ws[1] == "no_browsetable") browse = ws[2] == "on";
                continue;
            }
            var used = new List<NpgsqlParameter>();
            string text = Sql.Rewrite(st, prm, used, false);
            long start = o.Position;
            try { last = Statement(text, used, w, done); }
            catch (Exception e) when (e is not IOException and not SocketException)
            {
                o.SetLength(start);
                var pe = e as PostgresException;
                // PostgreSQL states with no entry here are reported as 50000, the number SQL
                // Server uses for RAISERROR with a message text, rather than a real engine error
                // number.
                int number = pe?.SqlState switch
                {
                    "42P01" => 208, "42703" => 207, "42601" => 102, "23505" => 2627, "23502" => 515,
                    "22001" => 8152, "23503" => 547, "42883" => 195, _ => 50000
                };
                Error(number, pe?.MessageText ?? e.Message, 16);
                Console.Error.WriteLine($"{number} {pe?.MessageText ?? e.Message} :: {text}");
                error = true;
                // The first failing statement ends the whole batch, and its partial output is
                // dropped. SQL Server instead goes on to the next statement after statement-level
                // errors such as a key violation.
                break;
            }
        }
        if (rpc)
        {
            fmtOnly = fmt0; browse = browse0;
            B(0x79); U32(0);
            Done(0xFE, error ? 2 : 0, 0);
        }
        else if (error || last < 0) Done(0xFD, error ? 2 : 0, 0);
        else o.GetBuffer()[last] &= 0xFE; // the last DONE ends the batch
    }

    long Statement(string text, List<NpgsqlParameter> prm, string first, int done)
    {
        using var cmd = new NpgsqlCommand(text, pg, tx);
        cmd.Parameters.AddRange(prm.ToArray());
        bool query = first is "select" or "with";
        int cur = first switch { "insert" => 0xC3, "delete" => 0xC4, "update" => 0xC5, _ => query ? 0xC1 : 0 };
        if (fmtOnly)
        {
            if (!query) return -1;
            List<Col> sc;
            using (var sr = cmd.ExecuteReader(CommandBehavior.SchemaOnly)) sc = Describe(sr);
            Complete(sc, text);
            Meta(sc);
            return Done(done, 0x01, 0, cur);
        }
        if (cur is 0xC3 or 0xC4 or 0xC5) return Done(done, 0x11, cmd.ExecuteNonQuery(), cur);
        int hidden = browse && query ? AddKeys(cmd) : 0;
        List<Col> cols = null;
        var rows = new List<object[]>();
        using (var r = cmd.ExecuteReader())
        {
            if (r.FieldCount > 0)
            {
                cols = Describe(r);
                while (r.Read())
                {
                    var row = new object[cols.Count];
                    for (int i = 0; i < row.Length; i++) row[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                    rows.Add(row);
                }
            }
        }
        if (cols == null) return Done(done, 0x01, 0, cur);
        Complete(cols, text);
        for (int i = cols.Count - hidden; i < cols.Count; i++) cols[i].Hidden = true;
        foreach (var row in rows)
            for (int i = 0; i < row.Length; i++) if (row[i] == null) cols[i].NotNull = false;
        Meta(cols);
        foreach (var row in rows) Row(cols, row);
        return Done(done, 0x11, rows.Count, cur);
    }

    static List<Col> Describe(NpgsqlDataReader r)
    {
        var list = new List<Col>();
        foreach (var c in r.GetColumnSchema())
        {
            var col = new Col { Name = c.ColumnName == "?column?" ? "" : c.ColumnName, Oid = c.TableOID, AttNum = c.ColumnAttributeNumber ?? 0 };
            switch (c.TypeOID)
            {
                case 23: col.Kind = 'i'; col.Len = 4; break;
                case 20: col.Kind = 'i'; col.Len = 8; break;
                case 21: col.Kind = 'i'; col.Len = 2; break;
                case 16: col.Kind = 'b'; break;
                case 700: col.Kind = 'f'; col.Len = 4; break;
                case 701: col.Kind = 'f'; col.Len = 8; break;
                case 1700:
                    col.Kind = 'd';
                    col.Prec = (byte)Math.Min(38, c.NumericPrecision ?? 38);
                    col.Scale = (byte)(c.NumericPrecision == null ? 10 : c.NumericScale ?? 0);
                    break;
                // PostgreSQL date and timestamptz columns are also described as datetime, where
                // SQL Server would describe a date column with the date type.
                case 1114: case 1184: case 1082: col.Kind = 't'; break;
                case 2950: col.Kind = 'g'; break;
                case 17: col.Kind = 'x'; break;
                default:
                    col.Kind = 's';
                    col.Len = c.TypeOID is 1043 or 1042 && c.ColumnSize is > 0 and <= 4000 ? 2 * c.ColumnSize.Value : -1;
                    break;
            }
            list.Add(col);
        }
        return list;
    }

    // Browse mode, as SQL Server does it: key columns of the result's base tables that the select list
    // lacks are added at its end, to be sent as hidden columns. Returns how many were added.
    int AddKeys(NpgsqlCommand cmd)
    {
        List<Col> cols;
        using (var r = cmd.ExecuteReader(CommandBehavior.SchemaOnly)) cols = Describe(r);
        var oids = cols.Where(c => c.Oid != 0).Select(c => c.Oid).Distinct().ToArray();
        var toks = Sql.Lex(cmd.CommandText);
        var refs = new Dictionary<string, string>();
        int from = oids.Length == 0 ? -1 : Sql.FromClause(toks, refs);
        if (from < 0) return 0;
        var extra = new List<string>();
        using (var q = new NpgsqlCommand(@"select k.conrelid, c.relname, a.attname, a.attnum from pg_constraint k join pg_class c on c.oid = k.conrelid
            join pg_attribute a on a.attrelid = k.conrelid and a.attnum = any(k.conkey) where k.contype = 'p' and k.conrelid = any($1)", pg, tx))
        {
            q.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Array | NpgsqlDbType.Oid, Value = oids });
            using var r = q.ExecuteReader();
            while (r.Read())
                if (!cols.Any(c => c.Oid == r.GetFieldValue<uint>(0) && c.AttNum == r.GetInt16(3)) && refs.GetValueOrDefault(r.GetString(1)) is string rf)
                    extra.Add(rf + "." + Sql.Quote(r.GetString(2)));
        }
        if (extra.Count == 0) return 0;
        int at = toks[from].P;
        cmd.CommandText = cmd.CommandText.Insert(at, ", " + string.Join(", ", extra) + " ");
        return extra.Count;
    }

    // Base table, column name, NOT NULL (not after an outer join), identity and primary-key membership of the columns that come
    // straight from a table, from the catalogue (the reader is closed by now).
    void Complete(List<Col> cols, string text)
    {
        bool outer = Regex.IsMatch(text, @"\b(left|right|full)\s+(outer\s+)?join\b", RegexOptions.IgnoreCase); // may give NULL anywhere
        var oids = cols.Where(c => c.Oid != 0).Select(c => c.Oid).Distinct().ToArray();
        if (oids.Length == 0) return;
        using var cmd = new NpgsqlCommand(@"select a.attrelid, a.attnum, c.relname, a.attname, a.attnotnull, a.attidentity <> '' or coalesce(pg_get_expr(d.adbin, d.adrelid), '') like 'nextval(%',
            exists (select 1 from pg_constraint k where k.conrelid = a.attrelid and k.contype = 'p' and a.attnum = any(k.conkey))
            from pg_attribute a join pg_class c on c.oid = a.attrelid left join pg_attrdef d on d.adrelid = a.attrelid and d.adnum = a.attnum
            where a.attrelid = any($1) and a.attnum > 0", pg, tx);
        cmd.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Array | NpgsqlDbType.Oid, Value = oids });
        using var r = cmd.ExecuteReader();
        while (r.Read())
            foreach (var c in cols.Where(c => c.Oid == r.GetFieldValue<uint>(0) && c.AttNum == r.GetInt16(1)))
            {
                c.Table = r.GetString(2); c.Base = r.GetString(3);
                c.NotNull = r.GetBoolean(4) && !outer;
                c.Ident = r.GetBoolean(5); c.Key = r.GetBoolean(6);
            }
    }

    void Meta(List<Col> cols)
    {
        B(0x81); U16(cols.Count);
        foreach (var c in cols)
        {
            U32(0);
            U16((c.NotNull ? 0 : 1) | (c.Ident ? 0x10 : 0x08) | (c.Hidden ? 0x2000 : 0));
            bool n = !c.NotNull;
            switch (c.Kind)
            {
                case 'i': if (n) { B(0x26); B(c.Len); } else B(c.Len == 8 ? 0x7F : c.Len == 4 ? 0x38 : 0x34); break;
                case 'b': if (n) { B(0x68); B(1); } else B(0x32); break;
                case 'f': if (n) { B(0x6D); B(c.Len); } else B(c.Len == 8 ? 0x3E : 0x3B); break;
                case 't': if (n) { B(0x6F); B(8); } else B(0x3D); break;
                case 'd': B(0x6C); B(17); B(c.Prec); B(c.Scale); break;
                case 'g': B(0x24); B(16); break;
                case 'x': B(0xA5); U16(0xFFFF); break;
                default: B(0xE7); U16(c.Len < 0 ? 0xFFFF : c.Len); Bytes(Collation); break;
            }
            BStr(c.Name);
        }
        if (!browse) return;
        // browse mode (NO_BROWSETABLE ON): base tables and per column its table and KEY status
        var tables = cols.Where(c => c.Table != null).Select(c => c.Table).Distinct().ToList();
        B(0xA4); int m = Mark();
        foreach (var t in tables) { B(1); UsStr(t); }
        Patch(m);
        B(0xA5); m = Mark();
        for (int i = 0; i < cols.Count; i++)
        {
            var c = cols[i];
            bool renamed = c.Table != null && c.Base != null && c.Base != c.Name;
            B(i + 1); B(tables.IndexOf(c.Table) + 1);
            B((c.Table == null ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (c.Hidden ? 0x10 : 0) | (renamed ? 0x20 : 0));
            if (renamed) BStr(c.Base);
        }
        Patch(m);
    }

    void Row(List<Col> cols, object[] row)
    {
        B(0xD1);
        for (int i = 0; i < cols.Count; i++)
        {
            var c = cols[i];
            object v = row[i];
            if (v == null)
            {
                if (c.Kind is 'x' || c.Kind == 's' && c.Len < 0) I64(-1);
                else if (c.Kind == 's') U16(0xFFFF);
                else B(0);
                continue;
            }
            bool n = !c.NotNull;
            switch (c.Kind)
            {
                case 'i':
                    if (n) B(c.Len);
                    long x = Convert.ToInt64(v);
                    for (int k = 0; k < c.Len; k++) B((int)(x >> (8 * k)));
                    break;
                case 'b': if (n) B(1); B(Convert.ToBoolean(v) ? 1 : 0); break;
                case 'f': if (n) B(c.Len); Bytes(c.Len == 8 ? BitConverter.GetBytes(Convert.ToDouble(v)) : BitConverter.GetBytes(Convert.ToSingle(v))); break;
                case 't':
                    {
                        if (n) B(8);
                        var dt = v switch { DateTime t => t.Kind == DateTimeKind.Utc ? t.ToLocalTime() : t, DateOnly t => t.ToDateTime(default), _ => ((DateTimeOffset)v).LocalDateTime };
                        long days = (long)(dt.Date - Y1900).TotalDays, ticks = (long)Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0);
                        if (ticks >= 300L * 86400) { days++; ticks = 0; }
                        U32(days & 0xFFFFFFFF); U32(ticks);
                        break;
                    }
                case 'd':
                    {
                        decimal m = Convert.ToDecimal(v);
                        int[] bits = decimal.GetBits(m);
                        var mag = new BigInteger((uint)bits[0]) | new BigInteger((uint)bits[1]) << 32 | new BigInteger((uint)bits[2]) << 64;
                        int sc = (bits[3] >> 16) & 0xFF;
                        mag = sc <= c.Scale ? mag * BigInteger.Pow(10, c.Scale - sc) : BigInteger.Divide(mag + BigInteger.Pow(10, sc - c.Scale) / 2, BigInteger.Pow(10, sc - c.Scale));
                        B(17); B(m < 0 ? 0 : 1);
                        var bytes = mag.ToByteArray(isUnsigned: true);
                        Bytes(bytes); Bytes(new byte[16 - bytes.Length]);
                        break;
                    }
                case 'g': B(16); Bytes(((Guid)v).ToByteArray()); break;
                case 'x': Plp((byte[])v); break;
                default:
                    var s = Encoding.Unicode.GetBytes(v as string ?? Convert.ToString(v, CultureInfo.InvariantCulture));
                    if (c.Len < 0) Plp(s); else { U16(s.Length); Bytes(s); }
                    break;
            }
        }
    }

    void Plp(byte[] b)
    {
        I64(b.Length);
        if (b.Length > 0) { U32(b.Length); Bytes(b); }
        U32(0);
    }
}
