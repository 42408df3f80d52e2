// Stand-in for SQL Server over MariaDB, for this project's tests and start: the T-SQL lexer, the statement
// splitter and the rewrites of the T-SQL forms the project's SQL and database script use that MariaDB does not take.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    enum K { Word, QId, Str, Num, Op }

    sealed class Tok
    {
        public K Kind; public string Text; public bool Sp = true; public int Pos;
        public Tok(K k, string t, bool sp = true) { Kind = k; Text = t; Sp = sp; }
        public string U => Kind == K.Word ? Text.ToUpperInvariant() : null;
        public bool Is(params string[] w) => Kind == K.Word && w.Contains(U);
        public bool IsOp(string o) => Kind == K.Op && Text == o;
        public bool IsName => Kind == K.Word || Kind == K.QId;
        public override string ToString() => Kind switch
        {
            K.QId => "`" + Text.Replace("`", "``") + "`",
            K.Str => "'" + Text.Replace("\\", "\\\\").Replace("'", "''") + "'",
            _ => Text
        };
    }

    static class TSql
    {
        public static List<Tok> Lex(string s)
        {
            var r = new List<Tok>(); int i = 0, n = s.Length; bool sp = false;
            while (i < n)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { sp = true; i++; continue; }
                if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; sp = true; continue; }
                if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; sp = true; continue; }
                Tok t; int b0 = i;
                // The N of N'...' is skipped, so a Unicode literal lexes as a plain string, unlike
                // SQL Server, where N'...' is an nvarchar constant.
                if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; continue; }
                if (c == '\'') t = new Tok(K.Str, Quoted(s, ref i, '\''));
                else if (c == '[') t = new Tok(K.QId, Quoted(s, ref i, ']'));
                else if (c == '"') t = new Tok(K.QId, Quoted(s, ref i, '"'));
                else if (c == '`') t = new Tok(K.QId, Quoted(s, ref i, '`'));
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    int b = i; i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    t = new Tok(K.Word, s.Substring(b, i - b));
                }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    int b = i; i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '.')) i++;
                    // "1GROUP BY": T-SQL ends a number where a keyword starts, MariaDB does not
                    var m = System.Text.RegularExpressions.Regex.Match(s.Substring(b, i - b), @"^[0-9.]+(?=[A-DF-WYZa-df-wyz_][A-Za-z_]+$)");
                    if (m.Success) { i = b + m.Length; r.Add(new Tok(K.Num, s.Substring(b, i - b), sp) { Pos = b0 }); sp = true; continue; }
                    t = new Tok(K.Num, s.Substring(b, i - b));
                }
                else
                {
                    string two = i + 1 < n ? s.Substring(i, 2) : "";
                    if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||") { t = new Tok(K.Op, two); i += 2; }
                    else { t = new Tok(K.Op, c.ToString()); i++; }
                }
                t.Sp = sp; sp = false; t.Pos = b0;
                // '< =' with a space (T-SQL takes it, MariaDB does not)
                if (t.IsOp("=") && r.Count > 0 && r[^1].Kind == K.Op && (r[^1].Text == "<" || r[^1].Text == ">" || r[^1].Text == "!")) { r[^1].Text += "="; continue; }
                r.Add(t);
            }
            return r;
        }

        /// <summary>
        /// A literal or quoted name with no closing character quietly runs to the end of the text,
        /// where SQL Server reports an unclosed quotation mark.
        /// </summary>
        static string Quoted(string s, ref int i, char close)
        {
            var sb = new StringBuilder(); i++;
            while (i < s.Length)
            {
                if (s[i] == close) { if (i + 1 < s.Length && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                sb.Append(s[i++]);
            }
            return sb.ToString();
        }

        public static string Text(IEnumerable<Tok> ts)
        {
            var sb = new StringBuilder();
            foreach (var t in ts) { if (t.Sp && sb.Length > 0) sb.Append(' '); sb.Append(t); }
            return sb.ToString();
        }

        static readonly string[] Starters = { "INSERT", "DELETE", "UPDATE", "CREATE", "ALTER", "DROP", "EXEC", "EXECUTE", "USE", "DECLARE",
            "TRUNCATE", "SET", "SELECT", "RECONFIGURE" };

        // Splits a batch into statements: at ';' and, as T-SQL allows, before a statement keyword at depth 0.
        public static List<List<Tok>> Split(List<Tok> ts)
        {
            var res = new List<List<Tok>>(); var cur = new List<Tok>(); int depth = 0; bool values = false;
            void Flush() { if (cur.Count > 0) res.Add(cur); cur = new List<Tok>(); values = false; }
            string[] objects = { "TABLE", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "INDEX", "TRIGGER", "DATABASE" };
            for (int i = 0; i < ts.Count; i++)
            {
                var t = ts[i]; var nx = i + 1 < ts.Count ? ts[i + 1] : null;
                if (t.IsOp("(")) depth++;
                else if (t.IsOp(")")) depth--;
                else if (t.IsOp(";") && depth == 0) { Flush(); continue; }
                if (depth == 0 && t.Is(Starters) && cur.Count > 0)
                {
                    string first = cur[0].U, prev = cur[^1].U;
                    bool split = t.U switch
                    {
                        "SELECT" => prev != "UNION" && prev != "ALL" && prev != "AS" && prev != "EXCEPT" && prev != "INTERSECT" && first != "WITH" && (first != "INSERT" || values),
                        "SET" => first != "UPDATE" && first != "ALTER" && prev != "DELETE" && prev != "UPDATE",
                        "UPDATE" or "DELETE" or "INSERT" => prev != "ON" && prev != "FOR" && first != "WITH",
                        "ALTER" or "DROP" => !(nx != null && (nx.Is("COLUMN", "CONSTRAINT", "DEFAULT") || first == "ALTER" && nx.IsName && !nx.Is(objects))),
                        _ => true
                    };
                    if (split) Flush();
                }
                if (t.Is("VALUES")) values = true;
                cur.Add(t);
            }
            Flush();
            return res;
        }

        static int Match(List<Tok> ts, int open)
        {
            int d = 0;
            for (int i = open; i < ts.Count; i++) { if (ts[i].IsOp("(")) d++; else if (ts[i].IsOp(")") && --d == 0) return i; }
            return ts.Count - 1;
        }

        public static List<List<Tok>> Args(List<Tok> ts, int from, int to)
        {
            var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
            for (int i = from; i < to; i++)
            {
                var t = ts[i];
                if (t.IsOp("(")) d++; else if (t.IsOp(")")) d--;
                if (t.IsOp(",") && d == 0) { r.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(t);
            }
            if (cur.Count > 0 || r.Count > 0) r.Add(cur);
            return r;
        }

        static List<Tok> L(string s) => Lex(s);
        static readonly string[] NotAlias = { "WHERE", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "ON", "ORDER", "GROUP", "UNION", "HAVING", "AS" };

        // Table-valued functions kept by the stand-in (see Session.DefineRoutine): a call in FROM becomes a derived table
        // of the function's SELECT with each parameter replaced by its argument.
        public static List<Tok> ExpandTvfs(List<Tok> ts, Func<string, Routine> find)
        {
            for (int i = 0; i + 1 < ts.Count; i++)
            {
                if (!ts[i].IsName || !ts[i + 1].IsOp("(") || i == 0 || !(ts[i - 1].Is("FROM", "JOIN") || ts[i - 1].IsOp(".") || ts[i - 1].IsOp(","))) continue;
                var rt = find(ts[i].Text);
                if (rt == null) continue;
                int start = i; if (i >= 2 && ts[i - 1].IsOp(".")) start = i - 2;
                int close = Match(ts, i + 1);
                var args = Args(ts, i + 2, close);
                var body = Lex(rt.Body); var outT = new List<Tok> { new Tok(K.Op, "(", ts[start].Sp) };
                foreach (var b in body)
                {
                    int pi = b.Kind == K.Word ? Array.FindIndex(rt.Params, p => p.Equals(b.Text, StringComparison.OrdinalIgnoreCase)) : -1;
                    if (pi >= 0 && pi < args.Count) { outT.Add(new Tok(K.Op, "(", b.Sp)); outT.AddRange(args[pi]); outT.Add(new Tok(K.Op, ")", false)); }
                    else outT.Add(b);
                }
                outT.Add(new Tok(K.Op, ")", false));
                bool aliased = close + 1 < ts.Count && (ts[close + 1].Is("AS") || ts[close + 1].IsName && !ts[close + 1].Is(NotAlias));
                if (!aliased) { outT.Add(new Tok(K.Word, "AS")); outT.Add(new Tok(K.QId, rt.Name)); }
                ts.RemoveRange(start, close - start + 1); ts.InsertRange(start, outT);
                i = start + outT.Count - 1;
            }
            return ts;
        }

        static readonly Dictionary<string, string> DdlTypes = new()
        {
            ["NTEXT"] = "LONGTEXT", ["IMAGE"] = "LONGBLOB", ["MONEY"] = "DECIMAL(19,4)", ["BIT"] = "TINYINT(1)", ["UNIQUEIDENTIFIER"] = "CHAR(36)",
            ["DATETIME"] = "DATETIME(3)", ["NVARCHAR"] = "VARCHAR",
        };

        // Rewrites that hold for any statement; ddl = CREATE/ALTER TABLE (column types, IDENTITY).
        public static List<Tok> Rewrite(List<Tok> ts, bool ddl, Func<string, string> serverProperty)
        {
            var o = new List<Tok>(); var identCols = new List<Tok>();
            for (int i = 0; i < ts.Count; i++)
            {
                var t = ts[i]; Tok Nx(int k = 1) => i + k < ts.Count ? ts[i + k] : null;
                if (ddl && t.Kind == K.QId && o.Count >= 2 && o[^1].IsName && (o[^2].IsOp("(") || o[^2].IsOp(",") || o[^2].Is("ADD"))) t = new Tok(K.Word, t.Text, t.Sp);
                if (t.IsName && t.Text.Equals("master", StringComparison.OrdinalIgnoreCase) && Nx()?.IsOp(".") == true && Nx(2)?.Is("DBO") == true && Nx(4)?.Is("SYSDATABASES") == true)
                {
                    var d = L("(SELECT SCHEMA_NAME AS name FROM information_schema.SCHEMATA WHERE SCHEMA_NAME NOT IN ('mysql','performance_schema','information_schema','sys') UNION SELECT 'master') AS sysdatabases");
                    d[0].Sp = t.Sp; o.AddRange(d); i += 4; continue;
                }
                if (t.IsName && t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && Nx()?.IsOp(".") == true && Nx(2)?.IsName == true) { ts[i + 2].Sp = t.Sp; i++; continue; }
                if (t.Kind == K.Word)
                {
                    string u = t.U;
                    if (u == "@@IDENTITY") { var x = L("CAST(LAST_INSERT_ID() AS DECIMAL(38,0))"); x[0].Sp = t.Sp; o.AddRange(x); continue; }
                    if (u == "SERVERPROPERTY" && Nx()?.IsOp("(") == true && Nx(2)?.Kind == K.Str)
                    { var pv = serverProperty(Nx(2).Text); o.Add(pv == null ? new Tok(K.Word, "NULL", t.Sp) : new Tok(K.Str, pv, t.Sp)); i = Match(ts, i + 1); continue; }
                    // NOW without a precision gives whole seconds in MariaDB, whereas GETDATE in
                    // SQL Server returns fractions of a second.
                    if (u == "GETDATE" && Nx()?.IsOp("(") == true) { o.Add(new Tok(K.Word, "NOW", t.Sp)); continue; }
                    if (ddl)
                    {
                        if (u == "IDENTITY")
                        {
                            int j = i; if (Nx()?.IsOp("(") == true) j = Match(ts, i + 1);
                            o.Add(new Tok(K.Word, "AUTO_INCREMENT", t.Sp));
                            for (int b = o.Count - 2; b > 0; b--) if (o[b - 1].IsOp("(") || o[b - 1].IsOp(",")) { identCols.Add(o[b]); break; }
                            i = j; continue;
                        }
                        if (o.Count >= 2 && o[^1].IsName && (o[^2].IsOp("(") || o[^2].IsOp(",") || o[^2].Is("ADD")))
                        {
                            bool paren = Nx()?.IsOp("(") == true, max = paren && Nx(2)?.Is("MAX") == true;
                            int len = paren && Nx(2)?.Kind == K.Num && int.TryParse(Nx(2).Text, out var l) ? l : 0;
                            string m = u switch
                            {
                                "NVARCHAR" when max || len > 2000 => "LONGTEXT",
                                _ => DdlTypes.TryGetValue(u, out var dt) ? dt : null
                            };
                            if (m != null) { var x = L(m); x[0].Sp = t.Sp; o.AddRange(x); if (paren && m == "LONGTEXT") i += 3; continue; }
                        }
                    }
                }
                o.Add(t);
            }
            // an AUTO_INCREMENT column must be a key in MariaDB; the T-SQL script may add its primary key later
            if (identCols.Count > 0 && o.Count > 0 && o[0].Is("CREATE"))
            {
                int last = o.FindLastIndex(x => x.IsOp(")"));
                if (last > 0) foreach (var c in identCols) o.InsertRange(last, new[] { new Tok(K.Op, ",", false), new Tok(K.Word, "KEY"), new Tok(K.Op, "("), c, new Tok(K.Op, ")", false) });
            }
            SelectAlias(o);
            // ORDER BY t.col after a UNION: MariaDB takes only the result's column names
            int un = -1, ob = -1;
            for (int i = 0, d = 0; i < o.Count; i++)
            {
                if (o[i].IsOp("(")) d++; else if (o[i].IsOp(")")) d--;
                else if (d == 0 && o[i].Is("UNION")) un = i; else if (d == 0 && un >= 0 && o[i].Is("ORDER")) ob = i;
            }
            for (int j = ob; un >= 0 && ob > un && j + 2 < o.Count; j++)
                if (o[j].IsName && o[j + 1].IsOp(".") && o[j + 2].IsName) { o[j + 2].Sp = o[j].Sp; o.RemoveRange(j, 2); }
            return o;
        }

        // SELECT alias = expr  ->  SELECT expr AS alias (in every select list)
        static void SelectAlias(List<Tok> ts)
        {
            for (int s = 0; s < ts.Count; s++)
            {
                if (!ts[s].Is("SELECT")) continue;
                int i = s + 1, d = 0;
                if (i < ts.Count && ts[i].Is("DISTINCT", "ALL")) i++;
                int itemStart = i;
                for (; i <= ts.Count; i++)
                {
                    bool end = i == ts.Count || d == 0 && (ts[i].Is("FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING") || ts[i].IsOp(")") || ts[i].IsOp(";"));
                    if (end || d == 0 && ts[i].IsOp(","))
                    {
                        if (i - itemStart >= 3 && ts[itemStart].IsName && !ts[itemStart].Text.StartsWith("@") && ts[itemStart + 1].IsOp("="))
                        {
                            var alias = ts[itemStart]; bool sp = alias.Sp;
                            var expr = ts.GetRange(itemStart + 2, i - itemStart - 2); expr[0].Sp = sp;
                            alias.Sp = true;
                            ts.RemoveRange(itemStart, i - itemStart);
                            var nw = new List<Tok>(expr) { new Tok(K.Word, "AS"), alias };
                            ts.InsertRange(itemStart, nw); i = itemStart + nw.Count;
                        }
                        if (end) break;
                        itemStart = i + 1;
                    }
                    else if (ts[i].IsOp("(")) d++;
                    else if (ts[i].IsOp(")")) d--;
                }
            }
        }

        // T-SQL LIKE pattern -> MariaDB LIKE pattern with '\' escapes: [x] is the literal x, '\' is literal in T-SQL.
        public static string LikePattern(string p)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                // Only a bracket holding exactly one character is read as a literal. Ranges and
                // sets such as [a-f] or [^x], which SQL Server LIKE matches as character classes,
                // pass through unchanged, and MariaDB then matches '[' literally.
                if (c == '[' && i + 2 < p.Length && p[i + 2] == ']') { char x = p[i + 1]; if (x == '%' || x == '_' || x == '\\') sb.Append('\\'); sb.Append(x); i += 2; }
                else if (c == '\\') sb.Append("\\\\");
                else sb.Append(c);
            }
            return sb.ToString();
        }
    }

    sealed class Routine { public string Name, Body; public string[] Params; }
}
