// Stand-in for Microsoft SQL Server: one client connection. Answers PRELOGIN (no encryption,
// no MARS), LOGIN7 (the Initial Catalog becomes the PostgreSQL database of that name, opened with
// the login's user and password, so PostgreSQL checks them), SQL
// batches, RPC sp_executesql, transaction requests and SqlBulkCopy's bulk load, and runs every
// statement on PostgreSQL.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn
{
    internal sealed class TdsSession
    {
        private readonly TcpClient _client;
        private readonly NetworkStream _net;
        private readonly string _pgBase;
        private int _packetSize = 4096;
        private NpgsqlConnection _pg;
        private NpgsqlTransaction _tx;
        private long _txId;
        private string _database = "master";
        private string _bulkTable;
        private string _user, _password;

        public TdsSession(TcpClient client, string pgBase)
        {
            _client = client; _net = client.GetStream(); _pgBase = pgBase;
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte[] msg = ReadMessage(out byte type, out byte status);
                    if (msg == null) break;
                    // Only an open transaction is rolled back on a reset request. SQL Server's
                    // connection reset also restores the session's SET options and database and
                    // drops its temporary objects.
                    if ((status & 0x08) != 0 && _tx != null) { _tx.Rollback(); _tx = null; } // reset connection from the pool
                    var r = new BinaryReader(new MemoryStream(msg), Encoding.Unicode);
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(msg); break;
                        case 0x01: SkipHeaders(r); Batch(Encoding.Unicode.GetString(r.ReadBytes(msg.Length - (int)r.BaseStream.Position)), null, false); break;
                        case 0x03: SkipHeaders(r); Rpc(r, msg.Length); break;
                        case 0x0E: SkipHeaders(r); TransactionRequest(r); break;
                        case 0x07: BulkLoad(r, msg.Length); break;
                        case 0x06: Send(w => Tds.Done(w, 0xFD, 0x20, 0, 0)); break;
                        default: throw new InvalidDataException("TDS message type " + type);
                    }
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine(ex); }
            finally
            {
                try { _pg?.Dispose(); } catch { }
                _client.Close();
            }
        }

        // ---- framing ----
        private byte[] ReadMessage(out byte type, out byte status)
        {
            type = 0; status = 0;
            var ms = new MemoryStream();
            var h = new byte[8];
            bool first = true;
            while (true)
            {
                if (!ReadFull(h, 8)) return null;
                if (first) { type = h[0]; status = h[1]; first = false; }
                int len = (h[2] << 8) | h[3];
                var body = new byte[len - 8];
                if (!ReadFull(body, body.Length)) return null;
                ms.Write(body, 0, body.Length);
                if ((h[1] & 0x01) != 0) return ms.ToArray();
            }
        }

        private bool ReadFull(byte[] b, int n)
        {
            int got = 0;
            while (got < n)
            {
                int k = _net.Read(b, got, n - got);
                if (k <= 0) return false;
                got += k;
            }
            return true;
        }

        private void Send(Action<BinaryWriter> write)
        {
            var ms = new MemoryStream();
            write(new BinaryWriter(ms, Encoding.Unicode));
            SendPayload(0x04, ms.ToArray());
        }

        private void SendPayload(byte type, byte[] payload)
        {
            int chunk = _packetSize - 8, pos = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(chunk, payload.Length - pos);
                bool last = pos + n >= payload.Length;
                var p = new byte[n + 8];
                // Bytes 4 and 5 of the header (the SPID) and byte 7 stay zero in this stub. SQL
                // Server puts the session's id in the SPID bytes of the packets it sends.
                p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
                Buffer.BlockCopy(payload, pos, p, 8, n);
                _net.Write(p, 0, p.Length);
                pos += n;
            } while (pos < payload.Length);
        }

        private static void SkipHeaders(BinaryReader r)
        {
            uint total = r.ReadUInt32();
            r.BaseStream.Position = total;
        }

        // ---- login ----
        private void PreLogin()
        {
            // options VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off); 4 * 5 + 1 bytes of header
            var p = new List<byte>();
            void Opt(byte o, int off, int len) { p.Add(o); p.Add((byte)(off >> 8)); p.Add((byte)off); p.Add((byte)(len >> 8)); p.Add((byte)len); }
            Opt(0, 21, 6); Opt(1, 27, 1); Opt(2, 28, 1); Opt(4, 29, 1); p.Add(0xFF);
            p.AddRange(new byte[] { 11, 0, 0x0C, 0x38, 0, 0 }); // 11.0.3128
            p.Add(2); p.Add(0); p.Add(0);
            SendPayload(0x04, p.ToArray());
        }

        private void Login(byte[] m)
        {
            int requested = BitConverter.ToInt32(m, 8);
            string Field(int at) { int off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2); return Encoding.Unicode.GetString(m, off, len * 2); }
            string user = Field(40), db = Field(68);
            // TDS scrambles the password: each byte nibble-swapped and XORed with 0xA5
            byte[] pw = m.Skip(BitConverter.ToUInt16(m, 44)).Take(BitConverter.ToUInt16(m, 46) * 2).Select(c => (byte)(((c ^ 0xA5) << 4 | (c ^ 0xA5) >> 4) & 0xFF)).ToArray();
            _user = user; _password = Encoding.Unicode.GetString(pw);
            // An empty Initial Catalog opens master here. SQL Server opens the login's default
            // database in that case.
            if (string.IsNullOrEmpty(db)) db = "master";
            try
            {
                Connect(db);
            }
            catch (Exception ex)
            {
                Send(w =>
                {
                    // PostgreSQL refused the user or password (SQLSTATE class 28): SQL Server names no database then
                    if (!(ex is PostgresException pe && pe.SqlState.StartsWith("28")))
                        Tds.Error(w, 4060, 11, "Cannot open database \"" + db + "\" requested by the login. The login failed. (" + ex.Message + ")");
                    Tds.Error(w, 18456, 14, "Login failed for user '" + user + "'.");
                    Tds.Done(w, 0xFD, 0x02, 0, 0);
                });
                _client.Client.Shutdown(SocketShutdown.Both); // SQL Server closes a failed login
                return;
            }
            int size = requested >= 512 && requested <= 32767 ? requested : 4096;
            Send(w =>
            {
                Tds.EnvChange(w, 1, Tds.EnvString(db, "master"));
                var coll = new List<byte> { 5 }; coll.AddRange(Tds.Collation); coll.Add(0);
                Tds.EnvChange(w, 7, coll.ToArray());
                Tds.EnvChange(w, 2, Tds.EnvString("us_english", ""));
                var ack = new MemoryStream(); var a = new BinaryWriter(ack, Encoding.Unicode);
                a.Write((byte)1); a.Write(new byte[] { 0x74, 0, 0, 4 }); Tds.BVarchar(a, "Microsoft SQL Server"); a.Write(new byte[] { 11, 0, 0x0C, 0x38 });
                w.Write((byte)0xAD); w.Write((ushort)ack.Length); w.Write(ack.ToArray());
                Tds.EnvChange(w, 4, Tds.EnvString(size.ToString(CultureInfo.InvariantCulture), "4096"));
                Tds.Done(w, 0xFD, 0, 0, 0);
            });
            _packetSize = size;
        }

        private void Connect(string db)
        {
            var b = new NpgsqlConnectionStringBuilder(_pgBase) { Username = _user, Password = _password, Pooling = false }; // the PostgreSQL connection ends with the session
            if (!db.Equals("master", StringComparison.OrdinalIgnoreCase)) b.Database = db.ToLowerInvariant();
            var pg = new NpgsqlConnection(b.ConnectionString);
            pg.Open();
            PgHelpers.Install(pg);
            Names.Ensure(pg, db);
            _pg?.Dispose();
            _pg = pg;
            _database = db;
        }

        // ---- transactions ----
        private void TransactionRequest(BinaryReader r)
        {
            ushort req = r.ReadUInt16();
            byte[] Desc(long id) { var d = new List<byte> { 8 }; d.AddRange(BitConverter.GetBytes(id)); return d.ToArray(); }
            Send(w =>
            {
                // Only begin (5), commit (7) and rollback (8) act here, and every other request
                // type, such as a savepoint request, gets just a DONE token. Begin also ignores
                // the isolation level carried in the request, and rollback always ends the whole
                // transaction. SQL Server acts on those other request types and applies the
                // requested isolation level.
                switch (req)
                {
                    case 5: // begin
                        _tx = _pg.BeginTransaction();
                        var body = new List<byte>(Desc(++_txId)); body.Add(0);
                        Tds.EnvChange(w, 8, body.ToArray());
                        break;
                    case 7: // commit
                    case 8: // rollback
                        if (_tx != null) { if (req == 7) _tx.Commit(); else _tx.Rollback(); _tx = null; }
                        var end = new List<byte> { 0 }; end.AddRange(Desc(_txId));
                        Tds.EnvChange(w, req == 7 ? (byte)9 : (byte)10, end.ToArray());
                        break;
                }
                Tds.Done(w, 0xFD, 0, 0, 0);
            });
        }

        // ---- RPC ----
        private void Rpc(BinaryReader r, int end)
        {
            ushort nameLen = r.ReadUInt16();
            string proc = nameLen == 0xFFFF ? "#" + r.ReadUInt16() : Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
            r.ReadUInt16(); // option flags
            var values = new List<KeyValuePair<string, object>>();
            string missing = null;
            while (r.BaseStream.Position < end)
            {
                string name = Tds.ReadBVarchar(r);
                byte status = r.ReadByte();
                var t = Tds.ReadTypeInfo(r);
                values.Add(new KeyValuePair<string, object>(name, Tds.ReadValue(r, t)));
                if ((status & 0x02) != 0 && missing == null) missing = name; // default value: a parameter whose Value is null
            }
            if (proc == "#10" || proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                string sql = values[0].Value as string ?? "";
                var prms = values.Skip(2).ToList();
                if (missing != null)
                {
                    string query = "(" + values[1].Value + ")" + sql;
                    Send(w =>
                    {
                        Tds.Error(w, 8178, 16, "The parameterized query '" + (query.Length > 100 ? query.Substring(0, 100) : query) + "' expects the parameter '" + missing + "', which was not supplied.");
                        w.Write((byte)0x79); w.Write(0);
                        Tds.Done(w, 0xFE, 0x02, 0, 0);
                    });
                    return;
                }
                Batch(sql, prms, true);
            }
            else
            {
                // a stored procedure called by name (CommandType.StoredProcedure)
                Batch("EXEC " + proc + " " + string.Join(", ", values.Select(v => v.Key + " = " + v.Key)), values, true);
            }
        }

        // ---- batches ----
        private void Batch(string sql, List<KeyValuePair<string, object>> prms, bool rpc)
        {
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms, Encoding.Unicode);
            byte doneToken = rpc ? (byte)0xFF : (byte)0xFD;
            bool failed = false;
            List<TSql.Statement> stmts;
            try { stmts = TSql.Split(sql); }
            catch (Exception ex) { stmts = new List<TSql.Statement>(); Tds.Error(w, 102, 15, ex.Message); failed = true; }
            for (int i = 0; i < stmts.Count && !failed; i++)
            {
                try
                {
                    // each statement's tokens go out only whole, so a failure leaves no partial result
                    var part = new MemoryStream();
                    var pw = new BinaryWriter(part, Encoding.Unicode);
                    Execute(stmts[i], prms, pw, doneToken);
                    pw.Flush();
                    w.Write(part.ToArray());
                }
                catch (Exception ex)
                {
                    Tds.Error(w, ErrorNumber(ex), 16, Message(ex));
                    Tds.Done(w, doneToken, 0x02, 0, 0);
                    failed = true;
                }
            }
            if (rpc)
            {
                w.Write((byte)0x79); w.Write(0);
                Tds.Done(w, 0xFE, failed ? (ushort)0x02 : (ushort)0, 0, 0);
            }
            else
            {
                Tds.Done(w, 0xFD, failed ? (ushort)0x02 : (ushort)0, 0, 0);
            }
            SendPayload(0x04, ms.ToArray());
        }

        private static string Message(Exception ex) => ex is PostgresException pe ? pe.MessageText : ex.Message;

        private static int ErrorNumber(Exception ex)
        {
            // Any exception that is not a PostgresException, and any SQLSTATE outside the list
            // below, becomes 50000. 50000 is the number SQL Server gives user-raised messages, not
            // the number SQL Server would report for that failure.
            if (!(ex is PostgresException pe)) return 50000;
            switch (pe.SqlState)
            {
                case "42P01": return 208;   // invalid object name
                case "42703": return 207;   // invalid column name
                case "23505": return 2627;  // duplicate key
                case "23503": return 547;   // foreign key
                case "22001": return 8152;  // string or binary data would be truncated
                case "42P07": return 2714;  // object exists
                default: return 50000;
            }
        }

        /// <summary>Runs one statement; writes its result set (if any) and a DONE(MORE) token.</summary>
        private void Execute(TSql.Statement st, List<KeyValuePair<string, object>> prms, BinaryWriter w, byte doneToken)
        {
            if (Trace) Console.Error.WriteLine(st.Kind + ": " + st.Text);
            switch (st.Kind)
            {
                case TSql.Kind.Skip:
                    Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
                case TSql.Kind.Use:
                    Connect(st.Text);
                    Tds.EnvChange(w, 1, Tds.EnvString(st.Text, _database));
                    Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
                case TSql.Kind.TranCount:
                    WriteResult(w, new[] { new TdsColumn { Type = Tds.INTN, Length = 4, Name = "" } }, new List<object[]> { new object[] { _tx != null ? 1 : 0 } });
                    Tds.Done(w, doneToken, 0x11, 0xC1, 1);
                    return;
                case TSql.Kind.FmtOnly:
                    using (var cmd = Command("SELECT * FROM " + st.Text + " WHERE false", null))
                    using (var rd = cmd.ExecuteReader())
                    {
                        var cols = Columns(rd, new List<object[]>(), true);
                        foreach (var c in cols) c.Name = Names.Restore(c.Name, new List<string>(), _database, st.Text);
                        _bulkColumns = cols;
                        WriteResult(w, cols, new List<object[]>());
                    }
                    Tds.Done(w, doneToken, 0x11, 0xC1, 0);
                    return;
                case TSql.Kind.TableCollations:
                {
                    var cols = new[]
                    {
                        new TdsColumn { Type = Tds.INTN, Length = 4, Name = "colid" }, new TdsColumn { Type = Tds.NVARCHAR, Length = 256, Name = "name" },
                        new TdsColumn { Type = Tds.BIGVARBIN, Length = 5, Name = "tds_collation_100" }, new TdsColumn { Type = Tds.NVARCHAR, Length = 256, Name = "collation_name" },
                    };
                    var rows = new List<object[]>();
                    int id = 1;
                    foreach (var c in _bulkColumns ?? new List<TdsColumn>())
                    {
                        bool text = c.Type == Tds.NVARCHAR;
                        rows.Add(new object[] { id++, c.Name, text ? Tds.Collation : (object)DBNull.Value, text ? "SQL_Latin1_General_CP1_CI_AS" : (object)DBNull.Value });
                    }
                    WriteResult(w, cols, rows);
                    Tds.Done(w, doneToken, 0x11, 0xC1, rows.Count);
                    return;
                }
                case TSql.Kind.InsertBulk:
                    _bulkTable = st.Text;
                    Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
                case TSql.Kind.If:
                {
                    bool yes;
                    using (var cmd = Command("SELECT CASE WHEN " + st.Text + " THEN 1 ELSE 0 END", prms))
                        yes = Convert.ToInt32(cmd.ExecuteScalar()) == 1;
                    if (yes) foreach (var inner in st.Body) Execute(inner, prms, w, doneToken);
                    else Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
                }
                case TSql.Kind.Exec:
                    ExecProcedure(st, prms, w, doneToken);
                    return;
                case TSql.Kind.CreateProcedure:
                    using (var cmd = Command("INSERT INTO standin_procedures (name, params, body) VALUES (@n, @p, @b)", null))
                    {
                        cmd.Parameters.AddWithValue("n", st.Text.ToLowerInvariant());
                        cmd.Parameters.AddWithValue("p", st.Params);
                        cmd.Parameters.AddWithValue("b", st.Body0);
                        Savepointed(() => cmd.ExecuteNonQuery());
                    }
                    Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
                case TSql.Kind.DropProcedure:
                    int gone;
                    using (var cmd = Command("DELETE FROM standin_procedures WHERE name = @n", null))
                    {
                        cmd.Parameters.AddWithValue("n", st.Text.ToLowerInvariant());
                        gone = Savepointed(() => cmd.ExecuteNonQuery());
                    }
                    if (gone == 0) throw new InvalidOperationException("Cannot drop the procedure '" + st.Text + "', because it does not exist or you do not have permission.");
                    Tds.Done(w, doneToken, 0x01, 0, 0);
                    return;
            }

            // plain SQL
            if (st.NoTransaction && _tx == null)
            {
                using (var cmd = Command(st.Text, prms)) cmd.ExecuteNonQuery();
                Tds.Done(w, doneToken, 0x01, 0, 0);
                return;
            }
            Savepointed(() =>
            {
                using (var cmd = Command(st.Text, prms))
                using (var rd = cmd.ExecuteReader())
                {
                    bool any = false;
                    do
                    {
                        if (rd.FieldCount > 0)
                        {
                            var rows = new List<object[]>();
                            while (rd.Read()) { var v = new object[rd.FieldCount]; rd.GetValues(v); rows.Add(v); }
                            var cols = Columns(rd, rows, false);
                            for (int i = 0; i < cols.Count; i++) cols[i].Name = Names.Restore(cols[i].Name, st.Identifiers, _database);
                            WriteResult(w, cols, rows);
                            Tds.Done(w, doneToken, 0x11, 0xC1, rows.Count);
                            any = true;
                        }
                    } while (rd.NextResult());
                    if (!any)
                    {
                        int n = rd.RecordsAffected;
                        Tds.Done(w, doneToken, (ushort)(n >= 0 && st.Counts ? 0x11 : 0x01), 0, Math.Max(n, 0));
                    }
                }
                if (st.IsDdl) Names.Learn(_pg, _database, st.Identifiers, st.Columns);
                return 0;
            });
        }

        private List<TdsColumn> _bulkColumns;
        private static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") == "1";

        private T Savepointed<T>(Func<T> f)
        {
            if (_tx == null) return f();
            _tx.Save("standin");
            try { T r = f(); _tx.Release("standin"); return r; }
            catch { _tx.Rollback("standin"); throw; }
        }

        private NpgsqlCommand Command(string sql, List<KeyValuePair<string, object>> prms)
        {
            var cmd = new NpgsqlCommand(sql, _pg, _tx) { CommandTimeout = 0 };
            if (prms != null)
                foreach (var p in prms)
                {
                    string name = p.Key.TrimStart('@');
                    if (sql.IndexOf("@" + name, StringComparison.OrdinalIgnoreCase) < 0) continue;
                    cmd.Parameters.Add(PgHelpers.Parameter(name, p.Value));
                }
            return cmd;
        }

        private void ExecProcedure(TSql.Statement st, List<KeyValuePair<string, object>> prms, BinaryWriter w, byte doneToken)
        {
            string pars, body;
            using (var cmd = Command("SELECT params, body FROM standin_procedures WHERE name = @n", null))
            {
                cmd.Parameters.AddWithValue("n", st.Text.ToLowerInvariant());
                using (var rd = cmd.ExecuteReader())
                {
                    if (!rd.Read()) throw new InvalidOperationException("Could not find stored procedure '" + st.Text + "'.");
                    pars = rd.GetString(0); body = rd.GetString(1);
                }
            }
            // arguments: positional or @name = value, literals or the caller's parameters
            var declared = TSql.ProcedureParams(pars);
            var args = new List<KeyValuePair<string, object>>();
            for (int i = 0; i < st.Args.Count; i++)
            {
                string target = st.Args[i].Key ?? (i < declared.Count ? declared[i] : null);
                if (target == null) continue;
                string a = st.Args[i].Value;
                object v = a.StartsWith("@") ? prms?.FirstOrDefault(p => p.Key.Equals(a, StringComparison.OrdinalIgnoreCase)).Value : TSql.Literal(a);
                args.Add(new KeyValuePair<string, object>(target, v ?? DBNull.Value));
            }
            foreach (var inner in TSql.Split(body)) Execute(inner, args, w, doneToken);
        }

        private static void WriteResult(BinaryWriter w, IList<TdsColumn> cols, List<object[]> rows)
        {
            Tds.ColMetadata(w, cols);
            foreach (var row in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < cols.Count; i++) Tds.Value(w, cols[i], row[i]);
            }
        }

        /// <summary>The TDS column of each PostgreSQL result column.</summary>
        private static List<TdsColumn> Columns(NpgsqlDataReader rd, List<object[]> rows, bool table)
        {
            // a table's columns (SqlBulkCopy's FMTONLY query) with their nullability; else the
            // row description alone, which needs no catalog query
            var schema = table ? rd.GetColumnSchema() : null;
            var list = new List<TdsColumn>();
            for (int i = 0; i < rd.FieldCount; i++)
            {
                var c = new TdsColumn { Name = rd.GetName(i), Nullable = schema?[i].AllowDBNull ?? true };
                string full = rd.GetDataTypeName(i);
                var mod = Regex.Match(full, @"\(([0-9]+)(?:,\s*([0-9]+))?\)");
                int size = mod.Success ? int.Parse(mod.Groups[1].Value) : -1;
                int scale2 = mod.Success && mod.Groups[2].Success ? int.Parse(mod.Groups[2].Value) : 0;
                string t = Regex.Replace(full, @"\([^)]*\)", "").Trim();
                switch (t)
                {
                    case "smallint": c.Type = Tds.INTN; c.Length = 2; break;
                    case "integer": c.Type = Tds.INTN; c.Length = 4; break;
                    case "bigint": c.Type = Tds.INTN; c.Length = 8; break;
                    case "boolean": c.Type = Tds.BITN; c.Length = 1; break;
                    case "real": c.Type = Tds.FLTN; c.Length = 4; break;
                    case "double precision": c.Type = Tds.FLTN; c.Length = 8; break;
                    case "numeric":
                        c.Type = Tds.DECIMALN;
                        if (size > 0) { c.Precision = (byte)size; c.Scale = (byte)scale2; }
                        else
                        {
                            int scale = rows.Select(r => r[i]).OfType<decimal>().Select(d => (int)((decimal.GetBits(d)[3] >> 16) & 0xFF)).DefaultIfEmpty(0).Max();
                            c.Precision = 38; c.Scale = (byte)Math.Min(scale, 18);
                        }
                        break;
                    case "timestamp without time zone": case "timestamp with time zone": c.Type = Tds.DATETIMEN; c.Length = 8; break;
                    case "date": c.Type = Tds.DATEN; break;
                    case "uuid": c.Type = Tds.GUID; c.Length = 16; break;
                    case "bytea":
                        c.Type = Tds.BIGVARBIN;
                        c.Length = rows.Any(r => r[i] is byte[] b && b.Length > 8000) || table ? 0xFFFF : 8000;
                        break;
                    default:
                        c.Type = Tds.NVARCHAR;
                        if (size > 0 && size <= 4000) c.Length = size * 2;
                        else if (!table && rows.All(r => !(r[i] is string x) || x.Length <= 4000)) c.Length = 8000;
                        else c.Length = 0xFFFF;
                        for (int k = 0; k < rows.Count; k++)
                            if (!(rows[k][i] is string) && !(rows[k][i] is DBNull)) rows[k][i] = Convert.ToString(rows[k][i], CultureInfo.InvariantCulture);
                        break;
                }
                list.Add(c);
            }
            return list;
        }

        // ---- bulk load (SqlBulkCopy) ----
        private void BulkLoad(BinaryReader r, int end)
        {
            var cols = new List<TdsColumn>();
            long rows = 0;
            string error = null;
            try
            {
                if (r.ReadByte() != 0x81) throw new InvalidDataException("bulk load without COLMETADATA");
                int n = r.ReadUInt16();
                for (int i = 0; i < n; i++)
                {
                    r.ReadUInt32(); r.ReadUInt16();
                    var c = Tds.ReadTypeInfo(r);
                    c.Name = Tds.ReadBVarchar(r);
                    cols.Add(c);
                }
                var data = new List<object[]>();
                while (r.BaseStream.Position < end)
                {
                    byte tok = r.ReadByte();
                    if (tok != 0xD1) break;
                    var row = new object[n];
                    for (int i = 0; i < n; i++) row[i] = Tds.ReadValue(r, cols[i]);
                    data.Add(row);
                }
                if (data.Count > 0)
                    Savepointed(() =>
                    {
                        string copy = "COPY " + _bulkTable + " (" + string.Join(", ", cols.Select(c => TSql.Ident(c.Name))) + ") FROM STDIN";
                        using (var wr = _pg.BeginTextImport(copy))
                            foreach (var row in data)
                                wr.Write(string.Join("\t", row.Select(PgHelpers.CopyText)) + "\n");
                        return 0;
                    });
                rows = data.Count;
            }
            catch (Exception ex) { error = Message(ex); }
            Send(w =>
            {
                if (error != null) { Tds.Error(w, error.Contains("too long") ? 8152 : 4815, 16, error); Tds.Done(w, 0xFD, 0x02, 0, 0); }
                else Tds.Done(w, 0xFD, 0x10, 0, rows);
            });
        }
    }
}
