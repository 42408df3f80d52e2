// Stand-in for SQL Server over MariaDB, for this project's tests and start: runs each T-SQL statement on MariaDB
// and answers in TDS (COLMETADATA/ROW/DONE, ERROR), with the column types SqlClient callers expect.
// Table-valued functions: CREATE FUNCTION f(@a ..) RETURNS TABLE AS RETURN (SELECT ..) is kept as T-SQL text in the
// database's table standin_routines; a call in FROM (ep_requestOwnTasks) becomes a derived table of that SELECT with
// the arguments in place of the parameters. A procedure (CREATE PROCEDURE p [@a ..] AS <statements>) is kept there
// too and a call runs its statements as a batch. sp_dbcmptlevel and sp_configure are answered here; another procedure
// is CALLed when MariaDB has it, else answered as a no-op.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn
{
    enum CT { Int, BigInt, Bit, Dec, Float, DateTime, NVar, NVarMax, VarBinMax, Guid }
    sealed class Col { public string Name; public CT T; public byte Prec = 38, Scale; }

    sealed partial class Session
    {
        static bool Eq(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        static string Bare(string n) { n = n.Trim(); var parts = n.Split('.'); return parts[^1].Trim('[', ']', '`', '"'); }

        bool Fail(int number, string text) { Msg(true, number, text); return false; }

        bool Batch(string text, List<Param> ps, bool inProc)
        {
            var toks = TSql.Lex(text);
            if (Program.Log) Console.Error.WriteLine($"[{spid}:{curDb}] {text.Trim()}" + (ps == null ? "" : " | " + string.Join(", ", ps.Select(p => p.Name + "=" + p.Value))));
            if (toks.Count > 2 && toks[0].Is("CREATE", "ALTER") && (toks[1].Is("FUNCTION") && toks.Any(t => t.Is("RETURNS")) || toks[1].Is("PROCEDURE", "PROC"))) return DefineRoutine(toks, text, inProc);
            try { toks = TSql.ExpandTvfs(toks, FindRoutine); } catch (MySqlException e) { return Fail(e.Number, e.Message); }
            var stmts = TSql.Split(toks);
            var known = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (ps != null) foreach (var p in ps) known.Add(p.Name);
            foreach (var s in stmts)
                for (int i = 0; i < s.Count; i++)
                {
                    var t = s[i];
                    if (t.Kind == K.Word && t.Text.StartsWith("@") && !t.Text.StartsWith("@@") && !known.Contains(t.Text) && !(s[0].Is("EXEC", "EXECUTE") && i + 1 < s.Count && s[i + 1].IsOp("=")))
                        return Fail(137, $"Must declare the scalar variable \"{t.Text}\".");
                }
            foreach (var s in stmts) if (!Stmt(s, ps, inProc)) return false;
            return true;
        }

        bool Stmt(List<Tok> s, List<Param> ps, bool inProc)
        {
            string k0 = s[0].U ?? "", k1 = s.Count > 1 ? s[1].U ?? "" : "";
            try
            {
                switch (k0)
                {
                    case "USE": return Use(s[1].Text, inProc);
                    case "SET" when k1 == "NOCOUNT": nocount = s.Count > 2 && s[2].Is("ON"); return true;
                    case "RECONFIGURE": return true;
                    case "EXEC": case "EXECUTE": return ExecText(s, ps, inProc);
                    case "CREATE" when k1 == "DATABASE":
                        try { Exec($"CREATE DATABASE `{Bare(s[2].Text)}`"); StmtDone(inProc, 0, 0, false); return true; }
                        catch (MySqlException e) when (e.Number == 1007) { return Fail(1801, $"Database '{s[2].Text}' already exists. Choose a different database name."); }
                    case "CREATE": return RunSql(TSql.Rewrite(s, k1 == "TABLE", Prop), ps, inProc, false);
                    case "ALTER" when k1 == "TABLE": return AlterTable(s, ps, inProc);
                    case "UPDATE": return RunSql(UpdateFrom(s), ps, inProc);
                    default: return RunSql(s, ps, inProc);
                }
            }
            catch (MySqlException e) { return Fail(e.Number, e.Message); }
        }

        static int DepthZero(List<Tok> s, int from, string word)
        {
            int d = 0;
            for (int i = from; i < s.Count; i++) { if (s[i].IsOp("(")) d++; else if (s[i].IsOp(")")) d--; else if (d == 0 && s[i].Is(word)) return i; }
            return -1;
        }

        // UPDATE t SET .. FROM <joins> WHERE ..  ->  UPDATE <joins> SET .. WHERE .. (MariaDB multi-table UPDATE)
        static List<Tok> UpdateFrom(List<Tok> s)
        {
            int set = DepthZero(s, 1, "SET"), from = set < 0 ? -1 : DepthZero(s, set, "FROM");
            if (from < 0) return s;
            int where = DepthZero(s, from, "WHERE"); if (where < 0) where = s.Count;
            var target = s.GetRange(1, set - 1); var joins = s.GetRange(from + 1, where - from - 1);
            var r = new List<Tok> { s[0] };
            if (!joins.Any(t => t.IsName && Eq(t.Text, target[^1].Text))) { r.AddRange(target); r.Add(new Tok(K.Op, ",", false)); }
            r.AddRange(joins); r.AddRange(s.GetRange(set, from - set)); r.AddRange(s.Skip(where));
            return r;
        }

        bool AlterTable(List<Tok> s, List<Param> ps, bool inProc)
        {
            // ALTER TABLE t DROP CONSTRAINT x: MariaDB names unique keys and foreign keys apart
            if (s.Count == 6 && s[3].Is("DROP") && s[4].Is("CONSTRAINT"))
            {
                foreach (var form in new[] { "DROP CONSTRAINT", "DROP INDEX", "DROP FOREIGN KEY" })
                    try { Exec($"ALTER TABLE `{Bare(s[2].Text)}` {form} `{Bare(s[5].Text)}`"); StmtDone(inProc, 0, 0, false); return true; } catch (MySqlException) { }
                return Fail(3728, $"'{s[5].Text}' is not a constraint.");
            }
            return RunSql(TSql.Rewrite(s, true, Prop), ps, inProc, false);
        }

        bool Use(string db, bool inProc)
        {
            db = Bare(db);
            if (!Eq(db, "master"))
            {
                if (!DbExists(db)) return Fail(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.");
                my.ChangeDatabase(db);
            }
            EnvChange(1, db, curDb); curDb = db;
            Msg(false, 5701, $"Changed database context to '{db}'.");
            StmtDone(inProc, 0, 0, false);
            return true;
        }

        static string Prop(string name) => name.ToLowerInvariant() switch { "productversion" => "11.0.2100.60", "edition" => "Developer Edition (64-bit)", _ => null };

        // ---------------- statements on MariaDB ----------------
        bool RunSql(List<Tok> s, List<Param> ps, bool inProc, bool rewrite = true)
        {
            if (rewrite) s = TSql.Rewrite(s, false, Prop);
            var like = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i + 1 < s.Count; i++)
                if (s[i].Is("LIKE")) { var n = s[i + 1]; if (n.Kind == K.Str) n.Text = TSql.LikePattern(n.Text); else if (n.Kind == K.Word) like.Add(n.Text); }
            string sql = TSql.Text(s);
            string k0 = s[0].U;
            ushort cmd = k0 switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
            bool ddl = k0 is "CREATE" or "ALTER" or "DROP";
            if (Program.Log) Console.Error.WriteLine($"  -> {sql}");
            try
            {
                using var c = new MySqlCommand(sql, my);
                if (ps != null)
                    foreach (var p in ps)
                        if (!c.Parameters.Contains(p.Name))
                            c.Parameters.AddWithValue(p.Name, p.Value is string str && like.Contains(p.Name) ? TSql.LikePattern(str) : p.Value ?? DBNull.Value);
                using var r = c.ExecuteReader();
                bool any = false;
                do
                {
                    if (r.FieldCount == 0) continue;
                    any = true; var cols = Columns(r); var rows = new List<object[]>();
                    while (r.Read())
                    {
                        var vals = new object[cols.Count];
                        for (int i = 0; i < vals.Length; i++) vals[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                        rows.Add(vals);
                    }
                    // an expression narrowed to int stays wider when a value does not fit
                    for (int i = 0; i < cols.Count; i++)
                        if (cols[i].T == CT.Int && rows.Any(v => v[i] != null && (v[i] is ulong u ? u > int.MaxValue : Convert.ToDecimal(v[i]) is var x && (x > int.MaxValue || x < int.MinValue || x != decimal.Truncate(x)))))
                            cols[i].T = rows.Any(v => v[i] is decimal) ? CT.Dec : CT.BigInt;
                    ColMeta(cols); foreach (var v in rows) Row(cols, v);
                    StmtDone(inProc, 0xC1, rows.Count, true);
                } while (r.NextResult());
                if (!any) StmtDone(inProc, cmd, Math.Max(r.RecordsAffected, 0), cmd != 0);
                return true;
            }
            catch (MySqlException e) { return Fail(MapError(e.Number), e.Message); }
            finally { if (ddl) lock (CacheLock) BigintCols.Clear(); }
        }

        static int MapError(int n) => n switch
        {
            1146 => 208, 1054 => 207, 1062 => 2627, 1451 or 1452 => 547, 1064 => 102, 1049 => 911, 1050 => 2714, 1048 => 515, _ => n
        };

        List<Col> Columns(MySqlDataReader r)
        {
            var res = new List<Col>();
            foreach (MySqlDbColumn c in r.GetColumnSchema())
            {
                var col = new Col { Name = c.ColumnName }; var ft = c.DataType;
                bool expr = string.IsNullOrEmpty(c.BaseTableName);
                if (ft == typeof(bool)) col.T = CT.Bit;
                else if (ft == typeof(long) || ft == typeof(ulong)) col.T = !expr && IsBigint(c) ? CT.BigInt : CT.Int;
                else if (ft == typeof(int) || ft == typeof(uint) || ft == typeof(short) || ft == typeof(ushort) || ft == typeof(sbyte) || ft == typeof(byte)) col.T = CT.Int;
                else if (ft == typeof(decimal))
                {
                    col.Prec = (byte)Math.Min(c.NumericPrecision ?? 38, 38); col.Scale = (byte)Math.Min(c.NumericScale ?? 0, 28);
                    col.T = expr && col.Scale == 0 && col.Prec < 38 ? CT.Int : CT.Dec;
                    if (col.T == CT.Dec) col.Prec = Math.Max(col.Prec, (byte)(col.Scale + 1));
                }
                else if (ft == typeof(double) || ft == typeof(float)) col.T = CT.Float;
                else if (ft == typeof(DateTime) || ft == typeof(DateOnly)) col.T = CT.DateTime;
                else if (ft == typeof(byte[])) col.T = CT.VarBinMax;
                else if (ft == typeof(Guid)) col.T = CT.Guid;
                else col.T = (c.ColumnSize ?? int.MaxValue) <= 4000 ? CT.NVar : CT.NVarMax;
                res.Add(col);
            }
            return res;
        }

        static bool IsBigint(MySqlDbColumn c)
        {
            string key = $"{c.BaseSchemaName}.{c.BaseTableName}.{c.BaseColumnName}".ToLowerInvariant();
            lock (CacheLock) if (BigintCols.TryGetValue(key, out var b)) return b;
            using var m = new MySqlConnection(Program.MyConn); m.Open();
            using var q = new MySqlCommand("SELECT COUNT(*) FROM information_schema.COLUMNS c JOIN information_schema.TABLES t ON t.TABLE_SCHEMA=c.TABLE_SCHEMA AND t.TABLE_NAME=c.TABLE_NAME " +
                "WHERE t.TABLE_TYPE='BASE TABLE' AND c.DATA_TYPE='bigint' AND c.TABLE_SCHEMA=@s AND c.TABLE_NAME=@t AND c.COLUMN_NAME=@c", m);
            q.Parameters.AddWithValue("@s", c.BaseSchemaName); q.Parameters.AddWithValue("@t", c.BaseTableName); q.Parameters.AddWithValue("@c", c.BaseColumnName);
            bool res = Convert.ToInt32(q.ExecuteScalar()) > 0;
            lock (CacheLock) BigintCols[key] = res;
            return res;
        }

        void ColMeta(List<Col> cols)
        {
            w.Write((byte)0x81); w.Write((ushort)cols.Count);
            foreach (var c in cols)
            {
                w.Write(0); w.Write((ushort)(c.T == CT.NVar || c.T == CT.NVarMax ? 0x09 : 0x01));
                switch (c.T)
                {
                    case CT.Int: w.Write((byte)0x26); w.Write((byte)4); break;
                    case CT.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
                    case CT.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                    case CT.Dec: w.Write((byte)0x6A); w.Write((byte)17); w.Write(c.Prec); w.Write(c.Scale); break;
                    case CT.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                    case CT.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                    case CT.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
                    case CT.NVar: w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(Collation); break;
                    case CT.NVarMax: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break;
                    case CT.VarBinMax: w.Write((byte)0xA5); w.Write((ushort)0xFFFF); break;
                }
                BVar(c.Name);
            }
        }

        void Row(List<Col> cols, object[] vals)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < cols.Count; i++)
            {
                var v = vals[i]; var t = cols[i].T;
                if (v is DateTime dt0 && dt0.Year < 1753 || v is DateOnly d0 && d0.Year < 1753) v = null;
                if (v == null)
                {
                    if (t == CT.NVar) w.Write((ushort)0xFFFF);
                    else if (t == CT.NVarMax || t == CT.VarBinMax) w.Write(ulong.MaxValue);
                    else w.Write((byte)0);
                    continue;
                }
                switch (t)
                {
                    case CT.Int: w.Write((byte)4); w.Write(unchecked((int)Convert.ToInt64(v is ulong u ? (long)u : v))); break;
                    case CT.BigInt: w.Write((byte)8); w.Write(v is ulong u2 ? (long)u2 : Convert.ToInt64(v)); break;
                    case CT.Bit: w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                    case CT.Dec:
                        {
                            var m = Tds.Unscaled(Convert.ToDecimal(v), cols[i].Scale);
                            w.Write((byte)17); w.Write((byte)(m.Sign < 0 ? 0 : 1));
                            var bytes = BigInteger.Abs(m).ToByteArray(); var buf = new byte[16]; Array.Copy(bytes, buf, Math.Min(16, bytes.Length)); w.Write(buf);
                            break;
                        }
                    case CT.Float: w.Write((byte)8); w.Write(Convert.ToDouble(v)); break;
                    case CT.DateTime: { var (days, ticks) = Tds.ToSqlDateTime(v is DateOnly d ? d.ToDateTime(TimeOnly.MinValue) : (DateTime)v); w.Write((byte)8); w.Write(days); w.Write(ticks); break; }
                    case CT.Guid: w.Write((byte)16); w.Write(v is Guid g ? g.ToByteArray() : Guid.Parse(v.ToString()).ToByteArray()); break;
                    case CT.NVar: { var b = Encoding.Unicode.GetBytes(Str(v)); w.Write((ushort)b.Length); w.Write(b); break; }
                    case CT.NVarMax: Plp(Encoding.Unicode.GetBytes(Str(v))); break;
                    case CT.VarBinMax: Plp(v as byte[] ?? Encoding.UTF8.GetBytes(v.ToString())); break;
                }
            }
        }
        static string Str(object v) => v switch { byte[] b => Encoding.UTF8.GetString(b), IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture), _ => v.ToString() };
        void Plp(byte[] b) { w.Write((ulong)b.Length); if (b.Length > 0) { w.Write(b.Length); w.Write(b); } w.Write(0); }

        void Table(string[] names, CT[] types, params object[][] rows)
        {
            var cols = names.Select((n, i) => new Col { Name = n, T = types[i] }).ToList();
            ColMeta(cols); foreach (var r in rows) Row(cols, r);
            StmtDone(true, 0xC1, rows.Length, true);
        }

        // ---------------- procedures ----------------
        bool ExecText(List<Tok> s, List<Param> ps, bool inProc)
        {
            int i = 1; if (s.Count > 3 && s[1].Text.StartsWith("@") && s[2].IsOp("=")) i = 3;
            string name = s[i].Text; int j = i + 1;
            while (j + 1 < s.Count && s[j].IsOp(".")) { name += "." + s[j + 1].Text; j += 2; }
            var args = new List<Param>();
            foreach (var a in TSql.Args(s, j, s.Count))
            {
                if (a.Count == 0) continue;
                string pn = null; var v = a;
                if (a.Count > 2 && a[0].Text.StartsWith("@") && a[1].IsOp("=")) { pn = a[0].Text; v = a.Skip(2).ToList(); }
                object val = v.Count == 1 ? v[0].Kind switch
                {
                    K.Str => v[0].Text,
                    K.Num => v[0].Text.Contains('.') ? decimal.Parse(v[0].Text, System.Globalization.CultureInfo.InvariantCulture) : long.Parse(v[0].Text),
                    _ => v[0].Text.StartsWith("@") ? ps?.FirstOrDefault(p => Eq(p.Name, v[0].Text))?.Value : v[0].Is("NULL") ? null : v[0].Text
                } : TSql.Text(v);
                args.Add(new Param { Name = pn, Value = val });
            }
            return Call(name, args, inProc);
        }

        bool Call(string proc, List<Param> args, bool inProc)
        {
            string n = Bare(proc).ToLowerInvariant();
            object Arg(string name, int pos) => (args.FirstOrDefault(a => Eq(a.Name, name)) ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null))?.Value;
            switch (n)
            {
                case "sp_dbcmptlevel":
                    {
                        string db = Arg("@dbname", 0)?.ToString() ?? curDb;
                        if (!DbExists(db)) return Fail(15010, $"The database '{db}' does not exist. Supply a valid database name. To see available databases, use sys.databases.");
                        if (Arg("@new_cmptlevel", 1) == null) Msg(false, 15055, "The current compatibility level is 90.");
                        return true;
                    }
                case "sp_configure":
                    {
                        string opt = Arg("@configname", 0)?.ToString() ?? "";
                        if (Arg("@configvalue", 1) != null) { Msg(false, 15457, $"Configuration option '{opt}' changed from 1 to 1. Run the RECONFIGURE statement to install."); return true; }
                        Table(new[] { "name", "minimum", "maximum", "config_value", "run_value" }, new[] { CT.NVar, CT.Int, CT.Int, CT.Int, CT.Int }, new object[] { opt, 0, 1, 1, 1 });
                        return true;
                    }
            }
            var kept = FindRoutine(n);
            if (kept != null) return Batch(kept.Body, args.Select((a, i) => new Param { Name = a.Name ?? kept.Params.ElementAtOrDefault(i), Value = a.Value }).ToList(), inProc);
            try
            {
                using (var c = new MySqlCommand("SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA=DATABASE() AND ROUTINE_NAME=@n AND ROUTINE_TYPE='PROCEDURE'", my))
                {
                    c.Parameters.AddWithValue("@n", n);
                    if (Convert.ToInt32(c.ExecuteScalar()) == 0) return true; // a system or missing procedure: answered as a no-op
                }
                var ps = args.Select((a, i) => new Param { Name = "@a" + i, Value = a.Value }).ToList();
                return RunSql(TSql.Lex($"CALL `{n}`({string.Join(",", ps.Select(p => p.Name))})"), ps, inProc, false);
            }
            catch (MySqlException e) { return Fail(e.Number, e.Message); }
        }

        Routine FindRoutine(string name)
        {
            string db = curDb.ToLowerInvariant(); Dictionary<string, Routine> map;
            lock (CacheLock) Routines.TryGetValue(db, out map);
            if (map == null)
            {
                map = new Dictionary<string, Routine>(StringComparer.OrdinalIgnoreCase);
                if (!Eq(curDb, "master"))
                {
                    using var c = new MySqlCommand("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='standin_routines'", my);
                    if (Convert.ToInt32(c.ExecuteScalar()) > 0)
                    {
                        using var q = new MySqlCommand("SELECT name, params, body FROM standin_routines", my);
                        using var r = q.ExecuteReader();
                        while (r.Read()) map[r.GetString(0)] = new Routine { Name = r.GetString(0), Params = r.GetString(1).Split(',', StringSplitOptions.RemoveEmptyEntries), Body = r.GetString(2) };
                    }
                }
                lock (CacheLock) Routines[db] = map;
            }
            return map.TryGetValue(Bare(name), out var rt) ? rt : null;
        }

        // CREATE FUNCTION name (@a type, ...) RETURNS TABLE AS RETURN ( SELECT ... ); CREATE PROCEDURE name [@a type, ...] AS ...
        bool DefineRoutine(List<Tok> t, string text, bool inProc)
        {
            bool proc = t[1].Is("PROCEDURE", "PROC");
            int i = 2; string name = t[i].Text; while (i + 2 < t.Count && t[i + 1].IsOp(".")) { i += 2; name = t[i].Text; }
            var pars = new List<string>(); int asAt = -1, first = i + 1;
            for (i++; i < t.Count; i++)
            {
                if (t[i].Text.StartsWith("@") && (t[i - 1].IsOp("(") || t[i - 1].IsOp(",") || i == first)) pars.Add(t[i].Text);
                else if (t[i].Is("AS")) { asAt = i; break; }
            }
            int b = asAt + 1, end = t.Count - 1; while (end > b && t[end].IsOp(";")) end--;
            if (proc && (asAt < 0 || b >= t.Count))
                return Fail(40000, "The SQL Server stand-in keeps only procedures written CREATE PROCEDURE name [@a type, ...] AS <statements>.");
            if (!proc && (asAt < 0 || b + 2 > end || !t[b].Is("RETURN") || !t[b + 1].IsOp("(") || !t[end].IsOp(")")))
                return Fail(40000, "The SQL Server stand-in keeps only inline table-valued functions (RETURNS TABLE AS RETURN (SELECT ...)).");
            string body = proc ? text.Substring(t[b].Pos) : text.Substring(t[b + 2].Pos, t[end].Pos - t[b + 2].Pos);
            try
            {
                Exec("CREATE TABLE IF NOT EXISTS standin_routines (name VARCHAR(128) PRIMARY KEY, params TEXT, body LONGTEXT)");
                using var c = new MySqlCommand("REPLACE INTO standin_routines VALUES (@n, @p, @b)", my);
                c.Parameters.AddWithValue("@n", Bare(name)); c.Parameters.AddWithValue("@p", string.Join(",", pars)); c.Parameters.AddWithValue("@b", body);
                c.ExecuteNonQuery();
                lock (CacheLock) Routines.Remove(curDb.ToLowerInvariant());
                StmtDone(inProc, 0, 0, false);
                return true;
            }
            catch (MySqlException e) { return Fail(e.Number, e.Message); }
        }
    }

    static class Tds
    {
        static readonly DateTime Base = new(1900, 1, 1);
        public static (int, uint) ToSqlDateTime(DateTime v)
        {
            int days = (int)(v.Date - Base).TotalDays; uint ticks = (uint)Math.Round((v - v.Date).TotalMilliseconds * 0.3);
            if (ticks >= 25920000) { days++; ticks = 0; }
            return (days, ticks);
        }
        public static BigInteger Unscaled(decimal v, int scale)
        {
            int[] bits = decimal.GetBits(v); int e = (bits[3] >> 16) & 0xFF;
            var m = (new BigInteger((uint)bits[2]) << 64) + (new BigInteger((uint)bits[1]) << 32) + (uint)bits[0];
            if (scale >= e) m *= BigInteger.Pow(10, scale - e);
            else { var div = BigInteger.Pow(10, e - scale); m = BigInteger.Divide(m + div / 2, div); }
            return v < 0 ? -m : m;
        }

        // one RPC parameter value: TYPE_INFO then the value
        public static object ReadValue(BinaryReader r)
        {
            byte t = r.ReadByte();
            switch (t)
            {
                case 0x1F: return null;
                case 0x30: return (int)r.ReadByte();
                case 0x32: return r.ReadByte() != 0;
                case 0x34: return (int)r.ReadInt16();
                case 0x38: return r.ReadInt32();
                case 0x7F: return r.ReadInt64();
                case 0x3B: return (double)r.ReadSingle();
                case 0x3E: return r.ReadDouble();
                case 0x3C: return Money(r, 8);
                case 0x7A: return Money(r, 4);
                case 0x3D: return DateTimeOf(r, 8);
                case 0x3A: return DateTimeOf(r, 4);
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    {
                        r.ReadByte(); int len = r.ReadByte(); if (len == 0) return null;
                        return t switch
                        {
                            0x26 => len switch { 1 => (int)r.ReadByte(), 2 => (int)r.ReadInt16(), 4 => r.ReadInt32(), _ => r.ReadInt64() },
                            0x68 => r.ReadByte() != 0,
                            0x6D => len == 4 ? (double)r.ReadSingle() : r.ReadDouble(),
                            0x6E => Money(r, len),
                            0x6F => DateTimeOf(r, len),
                            _ => new Guid(r.ReadBytes(16))
                        };
                    }
                case 0x6A: case 0x6C:
                    {
                        r.ReadByte(); r.ReadByte(); int scale = r.ReadByte(); int len = r.ReadByte(); if (len == 0) return null;
                        bool pos = r.ReadByte() == 1; var mag = new BigInteger(r.ReadBytes(len - 1), isUnsigned: true);
                        var v = (decimal)mag; for (int i = 0; i < scale; i++) v /= 10m;
                        return pos ? v : -v;
                    }
                case 0x28: { int len = r.ReadByte(); if (len == 0) return null; var b = r.ReadBytes(3); return DateTime.MinValue.AddDays(b[0] | b[1] << 8 | b[2] << 16); }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        int scale = r.ReadByte(), len = r.ReadByte(); if (len == 0) return null;
                        var b = r.ReadBytes(len); int tl = t == 0x29 ? len : len - (t == 0x2B ? 5 : 3);
                        long units = 0; for (int i = tl - 1; i >= 0; i--) units = units << 8 | b[i];
                        var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - scale));
                        if (t == 0x29) return time;
                        int days = b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16;
                        return DateTime.MinValue.AddDays(days).Add(time);
                    }
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                    {
                        int max = r.ReadUInt16(); bool text = t != 0xA5 && t != 0xAD; if (text) r.ReadBytes(5);
                        byte[] b;
                        if (max == 0xFFFF) b = ReadPlp(r);
                        else { int len = r.ReadUInt16(); b = len == 0xFFFF ? null : r.ReadBytes(len); }
                        if (b == null) return null;
                        return !text ? b : t == 0xE7 || t == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                    }
                case 0x22: case 0x23: case 0x63:
                    {
                        r.ReadInt32(); if (t != 0x22) r.ReadBytes(5);
                        int len = r.ReadInt32(); if (len < 0) return null; var b = r.ReadBytes(len);
                        return t == 0x22 ? b : t == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                    }
                case 0xF1: { if (r.ReadByte() != 0) throw new NotSupportedException("xml schema"); var b = ReadPlp(r); return b == null ? null : Encoding.Unicode.GetString(b); }
                default: throw new NotSupportedException("TDS type 0x" + t.ToString("X2"));
            }
        }
        static byte[] ReadPlp(BinaryReader r)
        {
            ulong total = r.ReadUInt64(); if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream(); int n;
            while ((n = r.ReadInt32()) > 0) ms.Write(r.ReadBytes(n));
            return ms.ToArray();
        }
        static decimal Money(BinaryReader r, int len) => (len == 4 ? r.ReadInt32() : ((long)r.ReadInt32() << 32) | r.ReadUInt32()) / 10000m;
        static DateTime DateTimeOf(BinaryReader r, int len) => len == 4
            ? Base.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
            : Base.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0));
    }
}
