// Stand-in for Microsoft SQL Server: one client connection. Handles pre-login, login, SQL batches,
// RPC (sp_executesql and procedures), transaction requests, bulk load and attention, and runs the
// translated statements on MariaDB through MySqlConnector.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn
{
    class Session
    {
        public static int DbPort = 13306;
        public static string DefaultDb = "AGE";
        public static bool Trace; // AGE_SQL_TRACE=1: log each translated statement
        static readonly HashSet<string> HelpersReady = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        readonly TcpClient client; Stream s; int packetSize = 4096;
        MySqlConnection my; string user, pass, db;
        bool nocount, fmtonly; int tran; long tranId;
        string bulkTable, lastSql;

        public Session(TcpClient c) { client = c; }

        public void Run()
        {
            try
            {
                s = client.GetStream();
                while (true)
                {
                    var msg = TdsWriter.Receive(s, out byte type, out byte status);
                    if (msg == null) break;
                    var w = new TdsWriter();
                    if (Trace) Console.Error.WriteLine($"MSG {type:X2} {status:X2} {msg.Length}");
                    // The reset reopens the database the session last switched to, where SQL
                    // Server's connection reset returns to the login's database. It resets only
                    // nocount, fmtonly, the transaction count and bulkTable.
                    if ((status & 0x08) != 0 && my != null) Reconnect();
                    switch (type)
                    {
                        case 0x12: Prelogin(w); break;
                        case 0x10: if (!Login(msg, w)) { w.Send(s, packetSize); return; } break;
                        case 0x01:
                            var r = new TdsReader(msg); r.SkipAllHeaders();
                            bool ok = Batch(Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos), NewTranslator(), w, 0xFD);
                            w.Done(0xFD, ok ? 0 : 2, 0, 0); break;
                        case 0x03: Rpc(msg, w); break;
                        case 0x0E: Tm(msg, w); break;
                        case 0x07: Bulk(msg, w); break;
                        case 0x06: w.Done(0xFD, 0x20, 0, 0); break; // attention: statements run to their end, then it is acknowledged
                        default: w.Message(true, 4002, 16, "Unsupported TDS message type " + type); w.Done(0xFD, 2, 0, 0); break;
                    }
                    if (type == 0x10) { var size = packetSize; packetSize = 4096; w.Send(s, packetSize); packetSize = size; }
                    else w.Send(s, packetSize);
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine(ex); }
            finally { my?.Dispose(); client.Close(); }
        }

        void Prelogin(TdsWriter w)
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
            var opts = new (byte, byte[])[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[0]), (4, new byte[] { 0 }) };
            int off = opts.Length * 5 + 1;
            foreach (var (t, d) in opts) { w.Byte(t); w.Byte(off >> 8); w.Byte(off); w.Byte(d.Length >> 8); w.Byte(d.Length); off += d.Length; }
            w.Byte(0xFF);
            foreach (var (_, d) in opts) w.Bytes(d);
        }

        string ConnStr(string database) => new MySqlConnectionStringBuilder
        {
            Server = "127.0.0.1", Port = (uint)DbPort, UserID = user, Password = pass, Database = database, SslMode = MySqlSslMode.None, AllowUserVariables = true,
            UseAffectedRows = false, Pooling = false, DefaultCommandTimeout = 0, ConvertZeroDateTime = true, AllowPublicKeyRetrieval = true
        }.ConnectionString;

        void Open(string database)
        {
            my = new MySqlConnection(ConnStr(database)); my.Open();
            Exec("SET NAMES utf8mb4 COLLATE utf8mb4_uca1400_as_ci");
            Helpers(database);
        }

        // Functions the translation relies on (CAST(x AS BIT) → tsql_bit(x), typed as bit; CAST(x AS INT) → tsql_int(x),
        // typed as int, an empty string 0 as in SQL Server), created once per database.
        void Helpers(string database)
        {
            if (HelpersReady.Add(database))
                try
                {
                    Exec("CREATE FUNCTION IF NOT EXISTS tsql_bit(v VARCHAR(64)) RETURNS BOOLEAN DETERMINISTIC " +
                         "RETURN CASE WHEN v IS NULL THEN NULL WHEN v = 'true' THEN 1 WHEN v = 'false' THEN 0 ELSE v + 0 <> 0 END");
                    Exec("CREATE FUNCTION IF NOT EXISTS tsql_int(v VARCHAR(64)) RETURNS INT DETERMINISTIC " +
                         "RETURN CASE WHEN v = '' THEN 0 ELSE TRUNCATE(CAST(v AS DECIMAL(38,10)), 0) END");
                }
                catch (MySqlException) { HelpersReady.Remove(database); }
        }

        void Reconnect() { my.Dispose(); Open(db); nocount = fmtonly = false; tran = 0; bulkTable = null; }

        bool Login(byte[] m, TdsWriter w)
        {
            string Str(int at) => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
            user = Str(40);
            var pw = new byte[BitConverter.ToUInt16(m, 46) * 2];
            for (int i = 0; i < pw.Length; i++) { int b = m[BitConverter.ToUInt16(m, 44) + i] ^ 0xA5; pw[i] = (byte)((b >> 4) | ((b << 4) & 0xF0)); }
            pass = Encoding.Unicode.GetString(pw);
            // An empty database name falls back to DefaultDb, where SQL Server would use the
            // login's own default database.
            db = Str(68); if (db == "") db = DefaultDb;
            try { Open(db); }
            catch (MySqlException ex)
            {
                if (ex.Number == 1049 || ex.Number == 1044) w.Message(true, 4060, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.");
                w.Message(true, 18456, 14, $"Login failed for user '{user}'.");
                w.Done(0xFD, 2, 0, 0);
                return false;
            }
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            w.EnvChange(1, db, "master");
            w.EnvChangeBin(7, TdsType.DefCollation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            // Reports a fixed SQL Server product name and version, whatever MariaDB runs behind
            // it.
            w.Sized(0xAD, () => { w.Byte(1); w.Bytes(new byte[] { 0x74, 0, 0, 4 }); w.BVarChar("Microsoft SQL Server"); w.Bytes(new byte[] { 15, 0, 0x07, 0xD0 }); });
            w.EnvChange(4, packetSize.ToString(), "4096");
            w.Done(0xFD, 0, 0, 0);
            return true;
        }

        Translator NewTranslator() => new Translator { TranCount = tran, ColumnsOf = Columns };

        List<string> Columns(string sql)
        {
            using (var c = new MySqlCommand(sql, my))
            using (var r = c.ExecuteReader()) return Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToList();
        }

        int Exec(string sql) { using (var c = new MySqlCommand(sql, my)) return c.ExecuteNonQuery(); }

        static string Lit(object v, TdsType t = null)
        {
            var ic = CultureInfo.InvariantCulture;
            switch (v)
            {
                case null: case DBNull _: return "NULL";
                case bool b: return b ? "1" : "0";
                case string str: return "'" + Translator.IsoDate(str).Replace("'", "''") + "'";
                case DateTime dt: return t?.Type == 0x28 ? $"CAST('{dt:yyyy-MM-dd}' AS DATE)" : $"CAST('{dt.ToString("yyyy-MM-dd HH:mm:ss.ffffff", ic)}' AS DATETIME(6))";
                // The offset is dropped and only the local date and time are kept, unlike SQL
                // Server's datetimeoffset.
                case DateTimeOffset dto: return Lit(dto.DateTime);
                case TimeSpan ts: return $"CAST('{(int)ts.TotalHours}:{ts.Minutes:00}:{ts.Seconds:00}.{ts.Ticks % 10000000 / 10:000000}' AS TIME(6))";
                case Guid g: return "'" + g + "'";
                case byte[] bytes: return "X'" + BitConverter.ToString(bytes).Replace("-", "") + "'";
                // NaN and infinities go in as NULL, where SQL Server rejects such float values.
                case double d: return double.IsNaN(d) || double.IsInfinity(d) ? "NULL" : d.ToString("E16", ic);
                case float f: return Lit((double)f);
                default: return Convert.ToString(v, ic);
            }
        }

        /// <summary>Runs a T-SQL batch; false after an error (already written as an ERROR token).</summary>
        bool Batch(string text, Translator tr, TdsWriter w, int doneTok, IEnumerable<string> outputs = null)
        {
            try
            {
                lastSql = null;
                var toks = Translator.Lex(text);
                var stmts = tr.Parse(toks);
                var undeclared = tr.Undeclared(stmts, new HashSet<string>(tr.Params.Keys, StringComparer.OrdinalIgnoreCase));
                if (undeclared != null) throw new TsqlError(137, 15, $"Must declare the scalar variable \"{undeclared}\".");
                var vars = new HashSet<string>(StringComparer.OrdinalIgnoreCase); Translator.Vars(toks, vars);
                var assigned = new HashSet<string>(outputs ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase); Translator.Assigned(toks, assigned);
                var sets = vars.Where(v => !tr.Params.ContainsKey(v)).Select(v => v + " = NULL").ToList();
                foreach (var k in tr.Inline.Keys.Where(assigned.Contains).ToList())  // parameters go in as typed literals unless the batch assigns them
                { sets.Add(k + " = " + tr.Inline[k]); tr.Inline.Remove(k); }
                if (sets.Count > 0) Exec("SET " + string.Join(", ", sets));
                foreach (var st in stmts)
                    foreach (var u in tr.Units(st))
                    {
                        switch (u.Dir)
                        {
                            case null: RunSql(u.Sql, u.Cmd, w, doneTok); break;
                            case "nocount": nocount = (bool)u.Arg; break;
                            case "fmtonly": fmtonly = (bool)u.Arg; break;
                            case "use":
                                my.ChangeDatabase((string)u.Arg); Helpers((string)u.Arg);
                                w.EnvChange(1, (string)u.Arg, db); db = (string)u.Arg; break;
                            // A nested BEGIN TRAN runs START TRANSACTION again, which in MariaDB
                            // commits the open transaction first, where SQL Server only raises
                            // @@TRANCOUNT.
                            case "begin": Exec("START TRANSACTION"); tr.TranCount = ++tran; break;
                            // One COMMIT or ROLLBACK ends the transaction and zeroes the count,
                            // where SQL Server's COMMIT lowers @@TRANCOUNT by one and commits only
                            // at the outermost level.
                            case "commit": case "rollback": Exec(u.Dir.ToUpper()); tr.TranCount = tran = 0; break;
                            case "dyn":
                                string sql; using (var c = new MySqlCommand((string)u.Arg, my)) sql = Convert.ToString(c.ExecuteScalar());
                                if (!Batch(sql, NewTranslator(), w, doneTok)) return false;
                                break;
                            case "proc": var p = ((string, List<ProcArg>))u.Arg; Call(p.Item1, p.Item2, w, doneTok); break;
                            case "coll": Collations((string)u.Arg, w, doneTok); break;
                            case "bulk": bulkTable = (string)u.Arg; break;
                            case "return": return true;
                        }
                    }
                return true;
            }
            catch (Exception ex)
            {
                // Any error other than a MariaDB or translation error is reported as number 102,
                // the syntax-error number, whatever its cause.
                int num = ex is MySqlException me ? Map(me.Number) : ex is TsqlError te ? te.Number : 102;
                w.Message(true, num, (ex as TsqlError)?.Class ?? 16, ex.Message);
                w.Done(doneTok, 0x03, 0, 0);
                Console.Error.WriteLine($"[{num}] {ex.Message}\n  T-SQL: {text}\n  ran: {lastSql}");
                return false;
            }
        }

        /// <summary>
        /// MariaDB numbers with no entry here come out as 50000 plus their own number, which SQL
        /// Server would not raise for those failures.
        /// </summary>
        static int Map(int n) => n == 1062 ? 2627 : n == 1451 || n == 1452 ? 547 : n == 1146 ? 208 : n == 1054 ? 207 : n == 1064 ? 102 : n == 1213 ? 1205 : n == 1205 ? 1222 : n == 1048 ? 515 : n == 1406 ? 8152 : 50000 + n;

        void RunSql(string sql, int cmd, TdsWriter w, int doneTok)
        {
            lastSql = sql;
            if (Trace) Console.Error.WriteLine("SQL " + sql);
            using (var c = new MySqlCommand(sql, my))
            using (var r = c.ExecuteReader())
            {
                bool rows = false;
                do if (r.FieldCount > 0) { Send(r, w, doneTok); rows = true; } while (r.NextResult());
                r.Close();
                // A block's own count is the rows its INSERT/UPDATE/DELETEs touched (@tsql_dml), also
                // beside the rows it returned, as SQL Server counts a batch's DML for ExecuteNonQuery.
                long n = r.RecordsAffected;
                if (sql.StartsWith("BEGIN NOT ATOMIC")) using (var d = new MySqlCommand("SELECT @tsql_dml", my)) { var v = d.ExecuteScalar(); n = v is DBNull || v == null ? 0 : Convert.ToInt64(v); }
                if ((!rows || sql.StartsWith("BEGIN NOT ATOMIC")) && cmd != 0 && !(sql.StartsWith("BEGIN NOT ATOMIC") && n <= 0))
                    w.Done(doneTok, nocount ? 1 : 0x11, cmd, Math.Max(0, n));
            }
        }

        void Send(MySqlDataReader r, TdsWriter w, int doneTok)
        {
            var cols = r.GetColumnSchema().Select(c =>
            {
                var t = TdsType.Of(c.DataType, c.DataTypeName, c.ColumnSize ?? 0, c.NumericPrecision ?? 0, c.NumericScale ?? 0);
                return (c.ColumnName, c.AllowDBNull == false ? t.NotNull() : t, (c.AllowDBNull != false ? 1 : 0) | (c.IsAutoIncrement == true ? 0x10 : string.IsNullOrEmpty(c.BaseTableName) ? 0 : 8));
            }).ToList();
            w.ColMetadata(cols);
            long n = 0;
            while (r.Read())
            {
                // With FMTONLY on, the statement has still run and its rows are counted and
                // dropped, whereas SQL Server returns metadata only without running it.
                n++; if (fmtonly) continue;
                w.Byte(0xD1);
                for (int i = 0; i < cols.Count; i++) w.Value(cols[i].Item2, r.IsDBNull(i) ? null : r.GetValue(i));
            }
            w.Done(doneTok, nocount ? 1 : 0x11, 0xC1, n);
        }

        void SendTable(TdsWriter w, int doneTok, List<(string, TdsType, int)> cols, List<object[]> rows)
        {
            w.ColMetadata(cols);
            foreach (var row in rows) { w.Byte(0xD1); for (int i = 0; i < cols.Count; i++) w.Value(cols[i].Item2, row[i]); }
            w.Done(doneTok, nocount ? 1 : 0x11, 0xC1, rows.Count);
        }

        // sp_tablecollations_100: one row per column with the collation of its text columns (SqlBulkCopy).
        void Collations(string table, TdsWriter w, int doneTok)
        {
            // Schema and database parts of the name are dropped, so the table is looked up in the
            // current database only.
            string name = table.Split('.').Last().Trim('[', ']');
            var rows = new List<object[]>();
            using (var c = new MySqlCommand($"SELECT * FROM `{name.Replace("`", "``")}` LIMIT 0", my))
            using (var r = c.ExecuteReader())
                foreach (var col in r.GetColumnSchema())
                {
                    bool text = col.DataType == typeof(string);
                    // Every text column gets the same default collation, where SQL Server reports
                    // each column's own.
                    rows.Add(new object[] { rows.Count + 1, col.ColumnName, text ? TdsType.DefCollation : null, text ? TdsType.DefCollationName : null });
                }
            SendTable(w, doneTok, new List<(string, TdsType, int)> { ("colid", TdsType.Int(4), 1), ("name", TdsType.NVarChar(128), 0),
                ("tds_collation", new TdsType { Type = 0xA5, Len = 5 }, 1), ("collation_name", TdsType.NVarChar(128), 1) }, rows);
        }

        /// <summary>Calls a stored procedure; INOUT parameters go through session variables. Returns the output values.</summary>
        Dictionary<string, object> Call(string name, List<ProcArg> args, TdsWriter w, int doneTok)
        {
            var pars = new List<(string Name, string Mode)>();
            using (var c = new MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @n AND ROUTINE_TYPE = 'PROCEDURE' AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", my))
            {
                c.Parameters.AddWithValue("@n", name);
                using (var r = c.ExecuteReader()) while (r.Read()) pars.Add((r.GetString(0), r.GetString(1)));
            }
            var call = new List<string>(); var sets = new List<string>(); var outs = new Dictionary<string, string>();
            for (int k = 0; k < pars.Count; k++)
            {
                var a = args.FirstOrDefault(x => string.Equals(x.Name, pars[k].Name, StringComparison.OrdinalIgnoreCase)) ?? (k < args.Count && args[k].Name == null ? args[k] : null);
                if (pars[k].Mode == "IN") { call.Add(a?.Expr ?? "NULL"); continue; }
                string v = a?.OutVar ?? "@__p" + k;
                if (a?.OutVar == null) sets.Add($"{v} = {a?.Expr ?? "NULL"}");
                call.Add(v); if (a != null) outs[a.Name ?? a.OutVar] = v;
            }
            if (sets.Count > 0) Exec("SET " + string.Join(", ", sets));
            RunSql($"CALL `{name.Replace("`", "``")}`({string.Join(", ", call)})", 0xC5, w, doneTok);
            var res = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (outs.Count > 0)
                using (var c = new MySqlCommand("SELECT " + string.Join(", ", outs.Values), my))
                using (var r = c.ExecuteReader())
                {
                    r.Read(); int i = 0;
                    foreach (var k in outs.Keys) { res[k] = r.IsDBNull(i) ? null : r.GetValue(i); i++; }
                }
            return res;
        }

        void Rpc(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg); r.SkipAllHeaders();
            // Procedure ids other than 10 become "?", so sp_prepare, sp_execute and the other
            // special procedures SQL Server accepts by id are not recognised.
            int nl = r.UShort(); string proc = nl == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "?") : r.Ucs2(nl);
            r.UShort();
            var ps = new List<(string Name, byte Status, TdsType Type, object Value)>();
            while (r.More && msg[r.Pos] != 0x80 && msg[r.Pos] != 0xFF)
            {
                string name = r.BVarChar(); byte st = r.Byte(); var t = r.TypeInfo();
                ps.Add((name, st, t, r.Value(t)));
            }
            var tr = NewTranslator(); bool ok; Dictionary<string, object> outVals;
            // SET NOCOUNT inside sp_executesql or a procedure lasts until it ends, as on SQL Server.
            bool keepNocount = nocount;
            var outputs = ps.Select((p, i) => (p, i)).Where(x => (x.p.Status & 1) != 0).ToList();
            try
            {
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    var args = ps.Skip(ps.Count > 1 && (ps[1].Name == "" || ps[1].Name.Equals("@params", StringComparison.OrdinalIgnoreCase)) ? 2 : 1).ToList();
                    foreach (var p in args) { tr.Params[p.Name] = p.Value; tr.Inline[p.Name] = Lit(p.Value, p.Type); if (p.Type.IsString) tr.StrVars.Add(p.Name); }
                    // Its SET NOCOUNT lasts for the call only, as a procedure's SET options do.
                    bool nc = nocount;
                    ok = Batch(Convert.ToString(ps[0].Value), tr, w, 0xFF, outputs.Select(o => o.p.Name));
                    nocount = nc;
                    outVals = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    if (ok && outputs.Count > 0)
                        using (var c = new MySqlCommand("SELECT " + string.Join(", ", outputs.Select(o => o.p.Name)), my))
                        using (var rd = c.ExecuteReader()) { rd.Read(); for (int i = 0; i < outputs.Count; i++) outVals[outputs[i].p.Name] = rd.IsDBNull(i) ? null : rd.GetValue(i); }
                }
                else
                {
                    // Only the last part of a multi-part name is kept, so the procedure is looked
                    // up in the current database only.
                    string name = proc.Split('.').Last().Trim('[', ']');
                    outVals = Call(name, ps.Select((p, i) => new ProcArg { Name = p.Name == "" ? null : p.Name, Expr = Lit(p.Value, p.Type) }).ToList(), w, 0xFF);
                    ok = true;
                }
            }
            catch (Exception ex)
            {
                w.Message(true, ex is MySqlException me ? Map(me.Number) : 2812, 16, ex.Message, proc); w.Done(0xFF, 3, 0, 0);
                ok = false; outVals = null;
            }
            // The return status is 0 on success and -6 after an error, never the procedure's own
            // RETURN value as on SQL Server.
            w.Byte(0x79); w.Int(ok ? 0 : -6);
            if (ok)
                foreach (var (p, i) in outputs)
                {
                    w.Byte(0xAC); w.UShort(i); w.BVarChar(p.Name); w.Byte(1); w.Int(0); w.UShort(1); w.TypeInfo(p.Type);
                    outVals.TryGetValue(p.Name, out var v);
                    w.Value(p.Type, v);
                }
            nocount = keepNocount;
            w.Done(0xFE, ok ? 0 : 2, 0, 0);
        }

        void Tm(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg); r.SkipAllHeaders();
            int req = r.UShort(); var none = new byte[0];
            try
            {
                if (req == 5) { Exec("START TRANSACTION"); tran = 1; w.EnvChangeBin(8, BitConverter.GetBytes(++tranId), none); }
                else if (req == 7 || req == 8)
                {
                    Exec(req == 7 ? "COMMIT" : "ROLLBACK"); tran = 0;
                    w.EnvChangeBin(req == 7 ? 9 : 10, none, BitConverter.GetBytes(tranId));
                }
                else { w.Message(true, 4002, 16, "Unsupported transaction request " + req); w.Done(0xFD, 2, 0, 0); return; }
                w.Done(0xFD, 0, 0, 0);
            }
            catch (MySqlException ex) { w.Message(true, Map(ex.Number), 16, ex.Message); w.Done(0xFD, 2, 0, 0); }
        }

        // BulkLoad: COLMETADATA + ROWs after "insert bulk T (…)"; the rows are inserted in chunks.
        void Bulk(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg); var cols = new List<(string Name, TdsType Type)>(); var rows = new List<string>(); long count = 0;
            void Flush()
            {
                if (rows.Count == 0) return;
                count += Exec($"INSERT INTO {bulkTable} ({string.Join(", ", cols.Select(c => "`" + c.Name + "`"))}) VALUES {string.Join(", ", rows)}");
                rows.Clear();
            }
            try
            {
                while (r.More)
                {
                    int tok = r.Byte();
                    if (tok == 0x81)
                    {
                        int n = r.UShort();
                        for (int i = 0; i < n; i++)
                        {
                            r.Int(); r.UShort(); var t = r.TypeInfo();
                            if (t.Type == 0x22 || t.Type == 0x23 || t.Type == 0x63) { int parts = r.Byte(); for (int p = 0; p < parts; p++) r.UsVarChar(); }
                            cols.Add((r.BVarChar(), t));
                        }
                    }
                    else if (tok == 0xD1) { rows.Add("(" + string.Join(", ", cols.Select(c => Lit(r.Value(c.Type, false)))) + ")"); if (rows.Count >= 200) Flush(); }
                    else break;
                }
                Flush();
                w.Done(0xFD, 0x10, 0xC3, count);
            }
            catch (MySqlException ex) { w.Message(true, Map(ex.Number), 16, ex.Message); w.Done(0xFD, 2, 0, 0); }
            bulkTable = null;
        }
    }
}
