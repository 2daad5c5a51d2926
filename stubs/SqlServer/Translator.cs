// Stand-in for Microsoft SQL Server: translates T-SQL batches into MariaDB SQL by rules (tokens,
// statement splitting, per-construct rewrites). No statement text is recognised as a whole.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Xml.XPath;

namespace SqlServerStandIn
{
    enum K { Word, Var, Str, Num, QId, Op, Group }

    /// <summary>A token; a parenthesised group holds its tokens in Sub.</summary>
    class N
    {
        public K Kind; public string S; public List<N> Sub;
        public N(K k, string s, List<N> sub = null) { Kind = k; S = s; Sub = sub; }
        public bool Is(params string[] w) => Kind == K.Word && w.Any(x => string.Equals(S, x, StringComparison.OrdinalIgnoreCase));
        public bool IsOp(string o) => Kind == K.Op && S == o;
        public bool IsName => Kind == K.Word || Kind == K.QId;
        public string U => S.ToUpperInvariant();
        public static N W(string s) => new N(K.Word, s);
        public static N O(string s) => new N(K.Op, s);
        public static N Q(string s) => new N(K.QId, s);
        public static N Lit(string s) => new N(K.Str, s);
        public static N G(IEnumerable<N> l) => new N(K.Group, "(", l.ToList());
    }

    /// <summary>One statement of a batch: simple (tokens), if/while (condition and bodies) or block.</summary>
    class Stmt { public string Kind = "simple"; public List<N> T, Cond; public Stmt Then, Else; public List<Stmt> Body; }

    /// <summary>What the session runs for a statement: MariaDB SQL, or a directive it handles itself.</summary>
    class Unit { public string Sql, Dir; public object Arg; public int Cmd; }

    class ProcArg { public string Name, Expr, OutVar; }

    /// <summary>An error SQL Server raises itself on a batch: its number, severity and message.</summary>
    class TsqlError : Exception { public int Number, Class; public TsqlError(int number, int cls, string msg) : base(msg) { Number = number; Class = cls; } }

    class Translator
    {
        public Dictionary<string, object> Params = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, string> Inline = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase); // parameter → typed literal
        public HashSet<string> StrVars = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        public Func<string, List<string>> ColumnsOf = s => new List<string>();
        public int TranCount;
        bool routine, routineProc, forUpdate;
        List<string> declares = new List<string>();

        // ---------------------------------------------------------------- lexer and emitter
        public static List<N> Lex(string s)
        {
            var stack = new Stack<List<N>>(); var cur = new List<N>(); int i = 0;
            bool IdChar(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '#' || c == '$' || c == '@';
            while (i < s.Length)
            {
                char c = s[i], nx = i + 1 < s.Length ? s[i + 1] : '\0';
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && nx == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
                if (c == '/' && nx == '*')
                {
                    int depth = 0;
                    do { if (s[i] == '/' && i + 1 < s.Length && s[i + 1] == '*') { depth++; i += 2; } else if (s[i] == '*' && i + 1 < s.Length && s[i + 1] == '/') { depth--; i += 2; } else i++; }
                    while (depth > 0 && i < s.Length);
                    continue;
                }
                if (c == '\'' || ((c == 'N' || c == 'n') && nx == '\'') || c == '[' || c == '"')
                {
                    if (c != '\'' && c != '[' && c != '"') i++;
                    char close = s[i] == '[' ? ']' : s[i]; var sb = new StringBuilder(); i++;
                    while (i < s.Length)
                    {
                        if (s[i] == close) { if (i + 1 < s.Length && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    cur.Add(new N(close == '\'' ? K.Str : K.QId, sb.ToString()));
                    continue;
                }
                int st = i;
                if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    i++; while (i < s.Length && IdChar(s[i])) i++;
                    cur.Add(new N(c == '@' ? K.Var : K.Word, s.Substring(st, i - st)));
                    continue;
                }
                if (char.IsDigit(c) || (c == '.' && char.IsDigit(nx)))
                {
                    if (c == '0' && (nx == 'x' || nx == 'X')) { i += 2; while (i < s.Length && Uri.IsHexDigit(s[i])) i++; }
                    else
                    {
                        while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                        if (i < s.Length && (s[i] == 'e' || s[i] == 'E') && i + 1 < s.Length && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < s.Length && char.IsDigit(s[i])) i++; }
                    }
                    cur.Add(new N(K.Num, s.Substring(st, i - st)));
                    continue;
                }
                if (c == '(') { stack.Push(cur); cur = new List<N>(); i++; continue; }
                if (c == ')')
                {
                    if (stack.Count == 0) throw new FormatException("Incorrect syntax near ')'.");
                    var g = N.G(cur); cur = stack.Pop(); cur.Add(g); i++; continue;
                }
                string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                if (two == "<>" || two == "!=" || two == "<=" || two == ">=" || two == "!<" || two == "!>") { cur.Add(N.O(two)); i += 2; continue; }
                cur.Add(N.O(c.ToString())); i++;
            }
            if (stack.Count > 0) throw new FormatException("Incorrect syntax: missing ')'.");
            return cur;
        }

        public static string Emit(IEnumerable<N> l) { var sb = new StringBuilder(); EmitTo(sb, l.ToList()); return sb.ToString(); }
        static void EmitTo(StringBuilder sb, List<N> l)
        {
            for (int i = 0; i < l.Count; i++)
            {
                var n = l[i];
                if (i > 0 && !(n.IsOp(",") || n.IsOp(".") || l[i - 1].IsOp(".") || (n.Kind == K.Group && l[i - 1].IsName))) sb.Append(' ');
                switch (n.Kind)
                {
                    case K.Group: sb.Append('('); EmitTo(sb, n.Sub); sb.Append(')'); break;
                    case K.Str: sb.Append('\'').Append(n.S.Replace("'", "''")).Append('\''); break;
                    case K.QId: sb.Append('`').Append(n.S.Replace("`", "``")).Append('`'); break;
                    default: sb.Append(n.Kind == K.Word && n.S.StartsWith("#") ? "`" + n.S + "`" : n.S); break;
                }
            }
        }

        // ---------------------------------------------------------------- statements
        static readonly HashSet<string> Starts = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "SELECT","INSERT","UPDATE","DELETE","DECLARE","SET","IF","ELSE","BEGIN","END","WHILE","WITH","MERGE","CREATE","ALTER","DROP",
            "EXEC","EXECUTE","TRUNCATE","USE","PRINT","RETURN","COMMIT","ROLLBACK","BREAK","CONTINUE","GRANT","RAISERROR","THROW" };

        public List<Stmt> Parse(List<N> t) { int i = 0; return ParseList(t, ref i, false); }

        List<Stmt> ParseList(List<N> t, ref int i, bool untilEnd)
        {
            var list = new List<Stmt>();
            while (i < t.Count)
            {
                if (t[i].IsOp(";")) { i++; continue; }
                if (untilEnd && t[i].Is("END")) { i++; return list; }
                list.Add(ParseStmt(t, ref i));
            }
            if (untilEnd) throw new FormatException("Incorrect syntax: BEGIN without END.");
            return list;
        }

        Stmt ParseStmt(List<N> t, ref int i)
        {
            var w = t[i]; var nx = i + 1 < t.Count ? t[i + 1] : null;
            if (w.Is("BEGIN") && !(nx != null && nx.Is("TRAN", "TRANSACTION", "DISTRIBUTED")))
            {
                i++; return new Stmt { Kind = "block", Body = ParseList(t, ref i, true) };
            }
            if (w.Is("IF", "WHILE"))
            {
                int s = ++i;
                while (i < t.Count && !(t[i].Kind == K.Word && Starts.Contains(t[i].S))) i++;
                var st = new Stmt { Kind = w.U.ToLower(), Cond = t.GetRange(s, i - s) };
                if (i >= t.Count) throw new FormatException("Incorrect syntax near '" + w.S + "'.");
                st.Then = ParseStmt(t, ref i);
                int j = i; while (j < t.Count && t[j].IsOp(";")) j++;
                if (w.Is("IF") && j < t.Count && t[j].Is("ELSE")) { i = j + 1; st.Else = ParseStmt(t, ref i); }
                return st;
            }
            int start = i; string kind = w.U; bool body = false, setSeen = false, withMain = false; int caseD = 0;
            if ((w.Is("CREATE", "ALTER") && t.Skip(i + 1).Take(3).Any(x => x.Is("PROC", "PROCEDURE", "FUNCTION", "TRIGGER", "VIEW"))) || w.Is("MERGE"))
            {
                while (i < t.Count && !(w.Is("MERGE") && t[i].IsOp(";"))) i++;
                return new Stmt { T = t.GetRange(start, i - start) };
            }
            for (i++; i < t.Count; i++)
            {
                var n = t[i]; if (n.IsOp(";")) break;
                if (n.Kind != K.Word) continue;
                string u = n.U; var prev = t[i - 1]; var next = i + 1 < t.Count ? t[i + 1] : null;
                if (u == "CASE") { caseD++; continue; }
                if (u == "END" && caseD > 0) { caseD--; continue; }
                if (u == "ELSE" && caseD > 0) continue;
                if (u == "VALUES" && kind == "INSERT") { body = true; continue; }
                if (!Starts.Contains(u)) continue;
                bool cont = false;
                switch (u)
                {
                    case "SELECT": cont = prev.Is("UNION", "ALL", "EXCEPT", "INTERSECT") || (kind == "INSERT" && !body) || (kind == "WITH" && !withMain); break;
                    case "INSERT": case "UPDATE": case "DELETE": cont = prev.Is("ON") || (kind == "WITH" && !withMain); break;
                    case "SET": cont = (kind == "UPDATE" && !setSeen) || prev.Is("DELETE", "UPDATE"); if (kind == "UPDATE") setSeen = true; break;
                    case "WITH": cont = (next != null && next.Kind == K.Group) || start < t.Count && t[start].Is("CREATE", "ALTER"); break;
                    case "ALTER": case "DROP": cont = next != null && next.Is("COLUMN", "CONSTRAINT"); break;
                    case "EXEC": case "EXECUTE": cont = kind == "INSERT" && !body; break;
                    case "IF": cont = prev.Is("TABLE", "PROC", "PROCEDURE", "FUNCTION", "VIEW", "INDEX", "DATABASE", "TRIGGER", "COLUMN", "CONSTRAINT"); break;
                }
                if (!cont) break;
                if (kind == "INSERT" && u != "SET") body = true;
                if (kind == "WITH" && !withMain && u != "WITH") { withMain = true; kind = u; }
            }
            return new Stmt { T = t.GetRange(start, i - start) };
        }

        /// <summary>Names of all @variables in the tokens (for the per-batch reset).</summary>
        public static void Vars(List<N> t, HashSet<string> into)
        {
            foreach (var n in t)
                if (n.Kind == K.Var && !n.S.StartsWith("@@")) into.Add(n.S);
                else if (n.Kind == K.Group) Vars(n.Sub, into);
        }

        /// <summary>Variables the batch assigns (SET/SELECT @v =, @v OUTPUT): these stay session variables.</summary>
        public static void Assigned(List<N> t, HashSet<string> into)
        {
            for (int i = 0; i < t.Count; i++)
                if (t[i].Kind == K.Group) Assigned(t[i].Sub, into);
                else if (t[i].Kind == K.Var && i + 1 < t.Count && ((t[i + 1].IsOp("=") && i > 0 && (t[i - 1].Is("SET", "SELECT", "DECLARE") || t[i - 1].IsOp(","))) || t[i + 1].Is("OUTPUT", "OUT")))
                    into.Add(t[i].S);
        }

        /// <summary>The first @variable the statements use that no DECLARE or routine parameter before it
        /// declares and that is no parameter of the call (known): SQL Server refuses such a batch.</summary>
        public string Undeclared(List<Stmt> stmts, HashSet<string> known)
        {
            foreach (var s in stmts)
            {
                string u = null;
                if (s.Kind == "block") u = Undeclared(s.Body, known);
                else if (s.Kind != "simple") u = Uses(s.Cond, known, false) ?? Undeclared(new[] { s.Then, s.Else }.Where(x => x != null).ToList(), known);
                else if (s.T[0].Is("DECLARE"))
                    foreach (var d in Split(s.T.Skip(1).ToList())) { if ((u = Uses(d.Skip(1).ToList(), known, false)) != null) break; known.Add(d[0].S); }
                else if (s.T[0].Is("CREATE", "ALTER") && s.T.Skip(1).Take(3).Any(x => x.Is("PROC", "PROCEDURE", "FUNCTION", "TRIGGER", "VIEW")))
                {   // a routine's parameters are the @names before its AS
                    int i = Find(s.T, 1, "AS"); Vars(s.T.Take(i++).ToList(), known);
                    u = Undeclared(ParseList(s.T, ref i, false), known);
                }
                else u = Uses(s.T, known, s.T[0].Is("EXEC", "EXECUTE"));
                if (u != null) return u;
            }
            return null;
        }
        // In EXEC (exec) an @name followed by = after the procedure's name names one of its parameters.
        static string Uses(List<N> t, HashSet<string> known, bool exec)
        {
            for (int i = 0; i < t.Count; i++)
                if (t[i].Kind == K.Group) { var u = Uses(t[i].Sub, known, false); if (u != null) return u; }
                else if (t[i].Kind == K.Var && !t[i].S.StartsWith("@@") && !known.Contains(t[i].S) && !(exec && i > 1 && i + 1 < t.Count && t[i + 1].IsOp("="))) return t[i].S;
            return null;
        }

        /// <summary>Translates one top-level statement; control flow runs as a MariaDB compound block.</summary>
        public List<Unit> Units(Stmt s)
        {
            if (s.Kind == "simple") return Simple(s.T);
            // Inside a block @@ROWCOUNT is @tsql_rc, kept after each statement, and @tsql_dml sums the
            // rows its INSERT/UPDATE/DELETEs touched: the block's own row count (RunSql).
            inBlock = true;
            try { return new List<Unit> { new Unit { Sql = "BEGIN NOT ATOMIC blk: BEGIN SET " + RowCount + ", @tsql_dml = 0; " + Block(s) + " END; END", Cmd = 0xC5 } }; }
            finally { inBlock = false; }
        }
        bool inBlock;
        const string RowCount = "@tsql_rc = (CASE WHEN ROW_COUNT() < 0 THEN FOUND_ROWS() ELSE ROW_COUNT() END)";

        string Block(Stmt s)
        {
            switch (s.Kind)
            {
                case "block": return string.Concat(s.Body.Select(Block));
                case "if": return "IF " + Emit(Expr(s.Cond)) + " THEN " + Nz(Block(s.Then)) + (s.Else != null ? " ELSE " + Nz(Block(s.Else)) : "") + " END IF; ";
                case "while": return "WHILE " + Emit(Expr(s.Cond)) + " DO " + Nz(Block(s.Then)) + " END WHILE; ";
                default:
                    // Inside IF, WHILE or BEGIN…END, an EXEC, USE, BULK INSERT or
                    // sp_tablecollations call throws NotSupportedException, whereas SQL Server
                    // runs them there; PRINT and SET NOCOUNT/FMTONLY inside a block vanish.
                    return string.Concat(Simple(s.T).Select(u => u.Sql != null ? u.Sql + "; " + (!inBlock ? "" : "SET " + RowCount + "; " + (u.Cmd >= 0xC3 && u.Cmd <= 0xC5 ? "SET @tsql_dml = @tsql_dml + GREATEST(@tsql_rc, 0); " : "")) : u.Dir == "return" ? "LEAVE blk; "
                        : u.Dir == "begin" || u.Dir == "commit" || u.Dir == "rollback" ? (u.Dir == "begin" ? "START TRANSACTION; " : u.Dir.ToUpper() + "; ")
                        : u.Dir == "nocount" || u.Dir == "fmtonly" || u.Dir == "none" ? "" : throw new NotSupportedException(u.Dir + " inside IF/BEGIN blocks is not supported")));
            }
        }
        static string Nz(string s) => s == "" ? "DO 0; " : s;

        static Unit Sql(string sql, int cmd = 0) => new Unit { Sql = sql, Cmd = cmd };
        static Unit Dir(string d, object a = null) => new Unit { Dir = d, Arg = a };

        List<Unit> Simple(List<N> t)
        {
            var u = new List<Unit>();
            if (t.Count == 0) return u;
            switch (t[0].U)
            {
                case "SELECT": case "WITH":
                    var q = Query(t, true);
                    u.Add(Sql(Emit(q), q.Count > 0 && q[0].Is("CREATE") ? 0xC3 : 0xC1)); break;
                case "INSERT": u.AddRange(Insert(t)); break;
                case "UPDATE": u.AddRange(Update(t)); break;
                case "DELETE": u.AddRange(Delete(t)); break;
                case "MERGE": u.AddRange(Merge(t)); break;
                case "DECLARE": u.AddRange(Declare(t)); break;
                case "SET": u.Add(Set(t)); break;
                case "EXEC": case "EXECUTE": u.Add(Exec(t)); break;
                case "USE": u.Add(Dir("use", t[1].S)); break;
                case "BEGIN": u.Add(Dir("begin")); break;
                case "COMMIT": u.Add(Dir("commit")); break;
                case "ROLLBACK": u.Add(Dir("rollback")); break;
                // PRINT becomes a directive that outputs nothing and sends no text back, unlike
                // SQL Server, which returns the PRINT text to the client as an informational
                // message.
                case "PRINT": u.Add(Dir("none")); break;
                case "RETURN":
                    // A RETURN inside a procedure becomes LEAVE main_blk and drops any value,
                    // unlike SQL Server, where RETURN n sets the procedure's return status.
                    if (routine && !routineProc) u.Add(Sql("RETURN " + Emit(Expr(t.Skip(1).ToList()))));
                    else u.Add(routine ? Sql("LEAVE main_blk") : Dir("return"));
                    break;
                case "RAISERROR": case "THROW":
                    // RAISERROR and THROW keep only the message literal: the error number,
                    // severity, state and any RAISERROR format arguments are dropped, and the
                    // result always signals SQLSTATE 45000. In SQL Server, a RAISERROR with
                    // severity 10 or lower is only informational and does not raise an error, and
                    // a THROW with no arguments rethrows the caught error; here the message text
                    // falls back to 'Error'.
                    var msg = t[0].Is("THROW") ? t.Skip(1).Where(x => x.Kind == K.Str).FirstOrDefault() : t[1].Sub?.FirstOrDefault();
                    u.Add(Sql("SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = " + Emit(new[] { msg ?? N.Lit("Error") }))); break;
                case "CREATE": case "ALTER": u.Add(Create(t)); break;
                case "DROP":
                    // A DROP of a #table always gets IF EXISTS, so a missing temporary table is
                    // ignored, unlike SQL Server, where DROP TABLE #t fails if #t does not exist.
                    if (t.Any(x => x.Kind == K.Word && x.S.StartsWith("#")))
                        u.Add(Sql("DROP TEMPORARY TABLE IF EXISTS " + Emit(Expr(t.SkipWhile(x => !x.S.StartsWith("#")).ToList()))));
                    else u.Add(Sql(Emit(Expr(t))));
                    break;
                default: u.Add(Sql(Emit(Expr(t)))); break;
            }
            return u;
        }

        // ---------------------------------------------------------------- helpers on token lists
        static int Find(List<N> t, int from, params string[] words)
        {
            for (int i = from; i < t.Count; i++) if (t[i].Is(words)) return i;
            return -1;
        }
        static List<List<N>> Split(List<N> t, string sep = ",")
        {
            var r = new List<List<N>> { new List<N>() };
            foreach (var n in t) if (n.IsOp(sep)) r.Add(new List<N>()); else r[r.Count - 1].Add(n);
            return r;
        }
        static List<N> Join(IEnumerable<List<N>> parts, string sep = ",")
        {
            var r = new List<N>();
            foreach (var p in parts) { if (r.Count > 0) r.Add(N.O(sep)); r.AddRange(p); }
            return r;
        }
        static List<N> Call(string f, params List<N>[] args) => new List<N> { N.W(f), N.G(Join(args)) };
        static List<N> L(params N[] n) => n.ToList();
        static List<N> Raw(string sql) => new List<N> { N.W(sql) };
        /// <summary>Concatenates tokens: N, string (a word) or token lists.</summary>
        static List<N> Seq(params object[] parts)
        {
            var r = new List<N>();
            foreach (var p in parts) if (p is N n) r.Add(n); else if (p is string w) r.Add(N.W(w)); else r.AddRange((IEnumerable<N>)p);
            return r;
        }

        /// <summary>Splits a select-list item into expression and name (alias or column).</summary>
        static (List<N> Expr, string Name) Alias(List<N> item)
        {
            int c = item.Count; var last = item[c - 1];
            if (c >= 2 && (last.IsName || last.Kind == K.Str) && !last.Is("END") && !item[c - 2].IsOp("."))
            {
                if (item[c - 2].Is("AS")) return (item.Take(c - 2).ToList(), last.S);
                if (item[c - 2].Kind != K.Op) return (item.Take(c - 1).ToList(), last.S);
            }
            return (item, last.IsName ? last.S : null);
        }

        // ---------------------------------------------------------------- expressions
        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "NOLOCK","UPDLOCK","ROWLOCK","HOLDLOCK","READPAST","XLOCK","TABLOCK","TABLOCKX","PAGLOCK","NOWAIT","READUNCOMMITTED",
            "READCOMMITTED","REPEATABLEREAD","SERIALIZABLE","NOEXPAND","FORCESEEK","FORCESCAN","INDEX" };
        static bool IsHint(N g) => g.Kind == K.Group && g.Sub.Count > 0 && g.Sub[0].Kind == K.Word && Hints.Contains(g.Sub[0].S)
            && g.Sub.All(x => x.IsOp(",") || x.IsOp("=") || x.Kind == K.Group || x.Kind == K.Num || (x.Kind == K.Word && Hints.Contains(x.S)));

        static readonly Regex DateLit = new Regex(@"^(\d{4})(\d{2})(\d{2})[ T](\d{1,2}):(\d{2})(?::(\d{2})(\.\d{1,7})?)?$");
        /// <summary>SQL Server's unseparated date and time text ('20240131 13:45:00.123') as MariaDB reads it; other text unchanged.</summary>
        internal static string IsoDate(string s)
        {
            var m = DateLit.Match(s);
            return m.Success ? $"{m.Groups[1]}-{m.Groups[2]}-{m.Groups[3]} {m.Groups[4]}:{m.Groups[5]}:{(m.Groups[6].Success ? m.Groups[6].Value : "00")}{m.Groups[7]}" : s;
        }

        List<N> Expr(List<N> t)
        {
            t = Plus(t);
            var o = new List<N>();
            for (int i = 0; i < t.Count; i++)
            {
                var n = t[i]; var nx = i + 1 < t.Count ? t[i + 1] : null;
                switch (n.Kind)
                {
                    case K.Group:
                        if (n.Sub.Count > 0 && n.Sub[0].Is("SELECT", "WITH"))
                        {
                            o.Add(N.G(Query(n.Sub, false)));
                            if (nx != null && nx.IsOp(".") && i + 3 < t.Count && t[i + 2].Is("value", "query") && t[i + 3].Kind == K.Group) i += 3;
                        }
                        else o.Add(N.G(Expr(n.Sub)));
                        break;
                    case K.Word:
                        if (nx != null && IsHint(nx))
                        {
                            if (nx.Sub.Any(x => x.Is("UPDLOCK", "XLOCK", "HOLDLOCK"))) forUpdate = true;
                            if (!n.Is("WITH")) o.Add(n);
                            i++;
                        }
                        else if (nx != null && nx.Kind == K.Group) { o.AddRange(Func(n, nx.Sub)); i++; }
                        else if (nx != null && nx.IsOp(".") && n.S.Equals("dbo", StringComparison.OrdinalIgnoreCase)) i++;
                        else if (nx != null && nx.IsOp(".") && i + 2 < t.Count && t[i + 2].IsOp(".")) { o.Add(n); o.Add(nx); i += 2; }
                        else if (n.Is("CURRENT_TIMESTAMP")) o.AddRange(Raw("NOW(3)"));
                        else o.Add(n);
                        break;
                    case K.QId:
                        if (nx != null && nx.IsOp(".") && n.S.Equals("dbo", StringComparison.OrdinalIgnoreCase)) i++;
                        else o.Add(n);
                        break;
                    case K.Var:
                        if (n.S.StartsWith("@@")) o.AddRange(SysVar(n.S));
                        else if (!routine && Inline.TryGetValue(n.S, out var lit)) o.AddRange(Raw(lit));
                        else o.Add(routine ? N.Q(n.S) : n);
                        break;
                    case K.Str:
                        o.Add(N.Lit(IsoDate(n.S)));
                        break;
                    default: o.Add(n); break;
                }
            }
            return o;
        }

        List<N> SysVar(string v)
        {
            switch (v.ToUpperInvariant())
            {
                case "@@ROWCOUNT": return Raw(inBlock ? "@tsql_rc" : "(CASE WHEN ROW_COUNT() < 0 THEN FOUND_ROWS() ELSE ROW_COUNT() END)");
                case "@@IDENTITY": return Raw("CAST(LAST_INSERT_ID() AS DECIMAL(38,0))");
                // @@TRANCOUNT is the TranCount field, fixed as a number when the statement is
                // translated, whereas SQL Server reads the live transaction count each time the
                // statement runs.
                case "@@TRANCOUNT": return Raw(TranCount.ToString());
                case "@@SPID": return Raw("CONNECTION_ID()");
                case "@@VERSION": return Raw("VERSION()");
                // @@ERROR is always 0, unlike SQL Server, where it holds the number of the last
                // statement's error.
                case "@@ERROR": return Raw("0");
                case "@@SERVERNAME": return Raw("@@hostname");
                default: return Raw(v);
            }
        }

        // String concatenation with '+': a chain with a text operand and no number becomes CONCAT (NULL stays NULL, as in T-SQL).
        static readonly HashSet<string> SepWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "SELECT","FROM","WHERE","AND","OR","NOT","ON","WHEN","THEN","ELSE","END","AS","SET","IN","LIKE","IS","BETWEEN","ORDER","GROUP","BY",
            "HAVING","UNION","ALL","DISTINCT","TOP","JOIN","INNER","OUTER","CASE","VALUES","INTO","RETURN","IF","WHILE","BEGIN",
            "DECLARE","PRINT","EXEC","EXECUTE","UPDATE","INSERT","DELETE","ASC","DESC","SEPARATOR","OUTPUT" };
        static readonly HashSet<string> StrFuncs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "CONCAT","QUOTENAME","LEFT","RIGHT","SUBSTRING","LTRIM","RTRIM","TRIM","REPLACE","UPPER","LOWER","FORMAT","STR","REPLICATE","STUFF",
            "REVERSE","CHAR","NCHAR","SPACE","DB_NAME","__CONCAT" };
        static readonly Regex CharType = new Regex("^N?(VAR)?CHAR$|^N?TEXT$|^SYSNAME$", RegexOptions.IgnoreCase);

        List<N> Plus(List<N> t)
        {
            if (!t.Any(x => x.IsOp("+"))) return t;
            var o = new List<N>(); int s = 0;
            for (int i = 0; i <= t.Count; i++)
            {
                if (i < t.Count && !(t[i].Kind == K.Op && t[i].S != "+" && t[i].S != "-" && t[i].S != "*" && t[i].S != "/" && t[i].S != "%" && t[i].S != ".") && !(t[i].Kind == K.Word && SepWords.Contains(t[i].S))) continue;
                var seg = t.GetRange(s, i - s); var parts = Split(seg, "+"); var last = parts[parts.Count - 1];
                N alias = last.Count > 1 && last[last.Count - 1].IsName && last[last.Count - 2].Kind != K.Op ? last[last.Count - 1] : null;
                if (alias != null) last.RemoveAt(last.Count - 1);
                if (parts.Count > 1 && parts.All(p => p.Count > 0) && parts.Any(Stringy) && !parts.Any(p => p.Count == 1 && (p[0].Kind == K.Num || NumParam(p[0])))) { o.AddRange(L(N.W("__CONCAT"), N.G(Join(parts)))); if (alias != null) o.Add(alias); }
                else o.AddRange(seg);
                if (i < t.Count) o.Add(t[i]);
                s = i + 1;
            }
            return o;
        }
        // A parameter sent as a number: text + number adds in T-SQL (int outranks nvarchar).
        bool NumParam(N n) => n.Kind == K.Var && Params.TryGetValue(n.S, out var v) && (v is int || v is long || v is short || v is byte || v is decimal || v is double || v is float);
        bool Stringy(List<N> p)
        {
            if (p.Count == 1) return p[0].Kind == K.Str || (p[0].Kind == K.Var && StrVars.Contains(p[0].S)) || (p[0].Kind == K.Group && Split(p[0].Sub, "+").Count > 1 && Split(p[0].Sub, "+").Any(Stringy));
            if (p.Count != 2 || p[0].Kind != K.Word || p[1].Kind != K.Group) return false;
            var a = Split(p[1].Sub);
            if (StrFuncs.Contains(p[0].S)) return true;
            if (p[0].Is("CONVERT", "TRY_CONVERT")) return a[0].Count > 0 && CharType.IsMatch(a[0][0].S);
            if (p[0].Is("CAST", "TRY_CAST")) { int k = p[1].Sub.FindLastIndex(x => x.Is("AS")); return k >= 0 && k + 1 < p[1].Sub.Count && CharType.IsMatch(p[1].Sub[k + 1].S); }
            if (p[0].Is("ISNULL", "COALESCE", "IIF")) return a.Any(Stringy);
            return false;
        }

        static readonly Dictionary<string, string> Renames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) {
            { "ISNULL", "IFNULL" }, { "IIF", "IF" }, { "CHARINDEX", "LOCATE" }, { "REPLICATE", "REPEAT" }, { "STUFF", "INSERT" }, { "NEWID", "UUID" },
            { "DATALENGTH", "OCTET_LENGTH" }, { "CHOOSE", "ELT" }, { "__CONCAT", "CONCAT" }, { "DB_NAME", "DATABASE" } };
        static readonly Dictionary<string, string> DateParts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) {
            { "year", "YEAR" }, { "yy", "YEAR" }, { "yyyy", "YEAR" }, { "quarter", "QUARTER" }, { "qq", "QUARTER" }, { "q", "QUARTER" },
            { "month", "MONTH" }, { "mm", "MONTH" }, { "m", "MONTH" }, { "day", "DAY" }, { "dd", "DAY" }, { "d", "DAY" }, { "dayofyear", "DAY" },
            { "dy", "DAY" }, { "y", "DAY" }, { "weekday", "DAY" }, { "dw", "DAY" }, { "w", "DAY" }, { "week", "WEEK" }, { "wk", "WEEK" }, { "ww", "WEEK" },
            { "hour", "HOUR" }, { "hh", "HOUR" }, { "minute", "MINUTE" }, { "mi", "MINUTE" }, { "n", "MINUTE" }, { "second", "SECOND" }, { "ss", "SECOND" }, { "s", "SECOND" } };
        static readonly Dictionary<string, string> Styles = new Dictionary<string, string> {
            { "103", "%d/%m/%Y" }, { "3", "%d/%m/%y" }, { "104", "%d.%m.%Y" }, { "112", "%Y%m%d" }, { "120", "%Y-%m-%d %H:%i:%s" }, { "121", "%Y-%m-%d %H:%i:%s.%f" },
            { "23", "%Y-%m-%d" }, { "108", "%H:%i:%s" }, { "126", "%Y-%m-%dT%H:%i:%s" }, { "101", "%m/%d/%Y" } };

        /// <summary>A function call (or any name followed by a parenthesised list) in T-SQL form.</summary>
        List<N> Func(N name, List<N> sub)
        {
            if (sub.Count > 0 && sub[0].Is("SELECT", "WITH")) return L(name, N.G(Query(sub, false)));
            var raw = Split(sub); var a = sub.Count == 0 ? new List<List<N>>() : raw.Select(Expr).ToList();
            string f = name.U;
            switch (f)
            {
                case "CONCAT": return Call("CONCAT_WS", new[] { L(N.Lit("")) }.Concat(a).ToArray());
                case "LEN": return Call("CHAR_LENGTH", Call("RTRIM", a[0]));
                case "GETDATE": return Raw("NOW(3)");
                case "SYSDATETIME": return Raw("NOW(6)");
                case "GETUTCDATE": return Raw("UTC_TIMESTAMP(3)");
                // IDENT_CURRENT ignores its table argument and gives the connection's last
                // inserted id, unlike SQL Server, which gives the last identity generated for that
                // table by any session.
                case "SCOPE_IDENTITY": case "IDENT_CURRENT": return Raw("CAST(LAST_INSERT_ID() AS DECIMAL(38,0))");
                // SERVERPROPERTY ignores which property is asked for and always gives
                // @@version_comment, unlike SQL Server, which returns the named property.
                case "SERVERPROPERTY": return Raw("@@version_comment");
                // QUOTENAME always quotes with brackets and ignores a second argument, unlike SQL
                // Server, where QUOTENAME('x', '''') gives 'x' in single quotes.
                case "QUOTENAME": return Call("CONCAT", L(N.Lit("[")), Call("REPLACE", a[0], L(N.Lit("]")), L(N.Lit("]]"))), L(N.Lit("]")));
                case "SQUARE": return Call("POW", a[0], L(new N(K.Num, "2")));
                case "CHAR": case "NCHAR": return Call("CHAR", a[0].Concat(L(N.W("USING"), N.W("utf8mb4"))).ToList());
                case "STRING_AGG": return Call("GROUP_CONCAT", a[0].Concat(L(N.W("SEPARATOR"))).Concat(a[1]).ToList());
                case "ROUND": return a.Count > 2 && Emit(a[2]) != "0" ? Call("TRUNCATE", a[0], a[1]) : Call("ROUND", a.ToArray());
                case "EOMONTH": return a.Count > 1 ? Call("LAST_DAY", Call("TIMESTAMPADD", Raw("MONTH"), a[1], a[0])) : Call("LAST_DAY", a[0]);
                case "CAST": case "TRY_CAST":
                    int k = sub.FindLastIndex(x => x.Is("AS"));
                    return CastTo(Expr(sub.Take(k).ToList()), sub.Skip(k + 1).ToList());
                case "CONVERT": case "TRY_CONVERT":
                    if (raw.Count > 2 && Styles.TryGetValue(Emit(raw[2]), out var style))
                        return CharType.IsMatch(raw[0][0].S) ? Call("DATE_FORMAT", a[1], L(N.Lit(style))) : Call("STR_TO_DATE", a[1], L(N.Lit(style)));
                    return CastTo(a[1], raw[0]);
                case "FORMAT": return Format(a[0], raw[1], raw.Count > 2 ? raw[2] : null);
                case "DATEADD": return Call("TIMESTAMPADD", Raw(Unit(raw[0])), a[1], CastTo(a[2], Raw("DATETIME")));
                case "DATEDIFF":
                    string un = Unit(raw[0]);
                    if (un == "DAY") return Call("DATEDIFF", a[2], a[1]);
                    if (un == "YEAR") return Raw($"(YEAR({Emit(a[2])})-YEAR({Emit(a[1])}))");
                    if (un == "MONTH") return Raw($"((YEAR({Emit(a[2])})*12+MONTH({Emit(a[2])}))-(YEAR({Emit(a[1])})*12+MONTH({Emit(a[1])})))");
                    // For units other than DAY, YEAR and MONTH, TIMESTAMPDIFF counts whole elapsed
                    // units, whereas SQL Server's DATEDIFF counts boundaries crossed. For example,
                    // DATEDIFF(hour, '10:59', '11:00') gives 1 in SQL Server but 0 here.
                    return Call("TIMESTAMPDIFF", Raw(un), a[1], a[2]);
                case "DATEPART": case "DATENAME":
                    // DATENAME is treated like DATEPART and yields a number, unlike SQL Server,
                    // where DATENAME(month, d) gives a name such as 'January'.
                    string pu = raw[0][0].S.ToLowerInvariant();
                    string pf = pu == "dw" || pu == "weekday" ? "DAYOFWEEK" : pu == "dy" || pu == "dayofyear" ? "DAYOFYEAR" : Unit(raw[0]);
                    // T-SQL's week 1 holds 1 January; MariaDB's WEEK(d,0) starts at the first Sunday (week 0 before it).
                    if (pf == "WEEK") return Raw($"(WEEK({Emit(a[1])},0)+(DAYOFWEEK(MAKEDATE(YEAR({Emit(a[1])}),1))<>1))");
                    return Call(pf, a[1]);
            }
            if (Renames.TryGetValue(f, out var rn)) return Call(rn, a.ToArray());
            return L(name, N.G(sub.Count == 0 ? new List<N>() : Join(a)));
        }
        static string Unit(List<N> u) => DateParts.TryGetValue(u[0].S, out var r) ? r : u[0].U;

        List<N> CastTo(List<N> e, List<N> type)
        {
            string tn = type[0].U;
            if (tn == "BIT") return Call("tsql_bit", e);
            if (tn == "INT" || tn == "INTEGER") return Call("tsql_int", e);
            if (tn == "BIGINT" || tn == "SMALLINT" || tn == "TINYINT")
                return L(N.W("CAST"), N.G(Call("TRUNCATE", e, Raw("0")).Concat(Raw("AS SIGNED"))));
            return L(N.W("CAST"), N.G(e.Concat(L(N.W("AS"), N.W(MType(type, true))))));
        }

        /// <summary>MariaDB type for a T-SQL type (cast: the CAST target form).</summary>
        public static string MType(List<N> type, bool cast)
        {
            string tn = type[0].U; var args = type.Count > 1 && type[1].Kind == K.Group ? Split(type[1].Sub).Select(x => Emit(x)).ToList() : null;
            bool max = args != null && args[0].Equals("MAX", StringComparison.OrdinalIgnoreCase);
            string n = args != null && !max ? args[0] : null;
            switch (tn)
            {
                case "VARCHAR": case "NVARCHAR": case "CHAR": case "NCHAR": case "SYSNAME": case "TEXT": case "NTEXT": case "XML": case "SQL_VARIANT":
                    if (cast) return n != null ? $"CHAR({n})" : "CHAR";
                    if (tn == "SYSNAME") return "VARCHAR(128)";
                    if (max || tn.EndsWith("TEXT") || tn == "XML" || tn == "SQL_VARIANT") return "LONGTEXT";
                    return (tn.Contains("VAR") ? "VARCHAR" : "CHAR") + $"({n ?? "1"})";
                case "DECIMAL": case "NUMERIC": return args != null ? $"DECIMAL({args[0]},{(args.Count > 1 ? args[1] : "0")})" : "DECIMAL(18,0)";
                case "MONEY": return "DECIMAL(19,4)";
                case "SMALLMONEY": return "DECIMAL(10,4)";
                case "FLOAT": return "DOUBLE";
                case "REAL": return "FLOAT";
                case "INT": case "INTEGER": case "BIGINT": case "SMALLINT": return cast ? "SIGNED" : tn;
                case "TINYINT": return cast ? "UNSIGNED" : "TINYINT UNSIGNED";
                // A BIT column becomes BOOLEAN, which is a tiny integer and stores values such as
                // 5 as given, unlike SQL Server's bit, which stores any nonzero value as 1.
                case "BIT": return cast ? "SIGNED" : "BOOLEAN";
                // DATETIME keeps exact milliseconds here, unlike SQL Server's datetime, which
                // rounds to .000, .003 or .007 seconds; on the lines below, DATETIME2 and TIME
                // precision is capped at 6 digits, whereas SQL Server allows 7.
                case "DATETIME": return "DATETIME(3)";
                case "SMALLDATETIME": return "DATETIME";
                case "DATETIME2": case "DATETIMEOFFSET": return $"DATETIME({Math.Min(int.Parse(n ?? "6"), 6)})";
                case "TIME": return $"TIME({Math.Min(int.Parse(n ?? "6"), 6)})";
                case "UNIQUEIDENTIFIER": return "CHAR(36)";
                // ROWVERSION and TIMESTAMP become a plain BINARY(8) column that nothing fills in,
                // unlike SQL Server, which sets a new row version automatically on every insert
                // and update.
                case "VARBINARY": case "BINARY": case "IMAGE": case "ROWVERSION": case "TIMESTAMP":
                    if (cast) return "BINARY";
                    return tn == "IMAGE" || max ? "LONGBLOB" : tn == "VARBINARY" || tn == "BINARY" ? $"{tn}({n ?? "1"})" : "BINARY(8)";
                default: return tn;
            }
        }

        List<N> Format(List<N> v, List<N> fmt, List<N> culture)
        {
            if (fmt.Count != 1 || fmt[0].Kind != K.Str) return L(N.W("CAST"), N.G(v.Concat(Raw("AS CHAR"))));
            string f = fmt[0].S, loc = culture != null && culture[0].Kind == K.Str ? culture[0].S.Replace('-', '_') : null;
            var locArg = loc != null ? new[] { L(N.Lit(loc)) } : new List<N>[0];
            string x = $"CAST(ROUND({Emit(v)},0) AS CHAR)";
            // The sign goes before the zeros, as .NET formats -1 with "000": "-001".
            string ax = $"CAST(ROUND(ABS({Emit(v)}),0) AS CHAR)";
            if (Regex.IsMatch(f, "^[0#]+$")) return Raw($"CONCAT(IF({Emit(v)}<0,'-',''),LPAD({ax},GREATEST({f.Length},CHAR_LENGTH({ax})),'0'))");
            var num = Regex.Match(f, @"^[#,]*0*(\.([0#]+))?$|^[NnFf](\d*)$");
            if (num.Success && f != "")
            {
                int dec = num.Groups[2].Success ? num.Groups[2].Length : num.Groups[3].Success ? int.Parse(num.Groups[3].Value == "" ? "2" : num.Groups[3].Value) : 0;
                if (f.Contains(",") || f.StartsWith("N", StringComparison.OrdinalIgnoreCase)) return Call("FORMAT", new[] { v, Raw(dec.ToString()) }.Concat(locArg).ToArray());
                return Raw($"CAST(CAST({Emit(v)} AS DECIMAL(38,{dec})) AS CHAR)");
            }
            if (Regex.IsMatch(f, @"^[0#][0#\-/.() ]*$"))
            {
                int digits = f.Count(c => c == '0' || c == '#'), pos = 1; string d = $"LPAD({x},{digits},'0')";
                var parts = Regex.Matches(f, "[0#]+|[^0#]+").Cast<Match>().Select(m =>
                {
                    if (m.Value[0] != '0' && m.Value[0] != '#') return N.Lit(m.Value);
                    var s = N.W($"SUBSTRING({d},{pos},{m.Length})"); pos += m.Length; return s;
                }).Select(p => L(p)).ToArray();
                return Call("CONCAT", parts);
            }
            var sb = new StringBuilder();
            foreach (Match m in Regex.Matches(f, @"'[^']*'|\\.|([yMdHhmsft])\1*|."))
            {
                string s = m.Value; int l = s.Length;
                switch (s[0])
                {
                    case '\'': sb.Append(s.Trim('\'')); break;
                    case '\\': sb.Append(s[1]); break;
                    case 'y': sb.Append(l >= 4 ? "%Y" : "%y"); break;
                    case 'M': sb.Append(l >= 4 ? "%M" : l == 3 ? "%b" : l == 2 ? "%m" : "%c"); break;
                    case 'd': sb.Append(l >= 4 ? "%W" : l == 3 ? "%a" : l == 2 ? "%d" : "%e"); break;
                    case 'H': sb.Append(l >= 2 ? "%H" : "%k"); break;
                    case 'h': sb.Append(l >= 2 ? "%h" : "%l"); break;
                    case 'm': sb.Append("%i"); break;
                    case 's': sb.Append("%s"); break;
                    // Any run of f gives MariaDB's six microsecond digits, whereas .NET's FORMAT
                    // gives one digit per f ("fff" gives three); likewise a single t gives AM/PM
                    // instead of just A/P.
                    case 'f': sb.Append("%f"); break;
                    case 't': sb.Append("%p"); break;
                    case '%': sb.Append("%%"); break;
                    default: sb.Append(s); break;
                }
            }
            return Call("DATE_FORMAT", new[] { v, L(N.Lit(sb.ToString())) }.Concat(locArg).ToArray());
        }

        // ---------------------------------------------------------------- queries
        /// <summary>A SELECT (or WITH … SELECT); top: a statement of its own (may assign variables, SELECT INTO, lock).</summary>
        List<N> Query(List<N> t, bool top)
        {
            t = new List<N>(t);
            if (t[0].Is("WITH"))
            {
                var o = L(N.W("WITH"), N.W("RECURSIVE")); int j = 1;
                while (j < t.Count)
                {
                    o.Add(t[j++]);
                    if (t[j].Kind == K.Group) o.Add(t[j++]);
                    o.Add(t[j++]); o.Add(N.G(Query(t[j++].Sub, false)));
                    if (j < t.Count && t[j].IsOp(",")) { o.Add(t[j++]); continue; }
                    break;
                }
                var rest = t.Skip(j).ToList();
                o.AddRange(rest.Count > 0 && rest[0].Is("SELECT") ? Query(rest, top) : Expr(rest));
                return o;
            }
            // SELECT … UNION [ALL] SELECT …: each branch on its own; one with TOP goes in parentheses,
            // as MariaDB takes a LIMIT only on a whole union or on a parenthesized branch.
            if (t[0].Is("SELECT") && Find(t, 1, "UNION", "EXCEPT", "INTERSECT") > 0)
            {
                var o = new List<N>(); int s = 0;
                for (int k = 1; k <= t.Count; k++)
                {
                    if (k < t.Count && !t[k].Is("UNION", "EXCEPT", "INTERSECT")) continue;
                    var b = t.GetRange(s, k - s); int w = b.Count > 1 && b[1].Is("DISTINCT", "ALL") ? 2 : 1;
                    // The last branch's ORDER BY orders the whole union.
                    int ob = k == t.Count ? Find(b, 1, "ORDER") : -1;
                    var order = ob > 0 && ob + 1 < b.Count && b[ob + 1].Is("BY") ? b.Skip(ob).ToList() : new List<N>();
                    if (order.Count > 0) b = b.Take(ob).ToList();
                    var q = Query(b, false);
                    o.AddRange(w < b.Count && b[w].Is("TOP") ? L(N.G(q)) : q);
                    if (k == t.Count) { o.AddRange(Expr(order)); break; }
                    o.Add(t[k]); s = k + 1;
                    if (s < t.Count && t[s].Is("ALL", "DISTINCT")) o.Add(t[s++]);
                    k = s;
                }
                return o;
            }
            int i = 1; bool distinct = false; string limit = null;
            if (i < t.Count && t[i].Is("DISTINCT", "ALL")) { distinct = t[i].Is("DISTINCT"); i++; }
            if (i + 1 < t.Count && t[i].Is("TOP"))
            {
                limit = t[i + 1].Kind == K.Group ? Emit(Expr(t[i + 1].Sub)) : t[i + 1].S; t.RemoveRange(i, 2);
                // TOP n PERCENT loses PERCENT, so n is taken as a row count, and on the next line
                // WITH TIES is dropped; SQL Server returns n percent of the rows and, with WITH
                // TIES, the tied rows after the last row.
                if (i < t.Count && t[i].Is("PERCENT")) t.RemoveAt(i);
                if (i + 1 < t.Count && t[i].Is("WITH") && t[i + 1].Is("TIES")) t.RemoveRange(i, 2);
            }
            int fx = Find(t, i, "FOR");
            // Every FOR XML form (RAW, AUTO or a PATH with any element name) becomes plain string
            // concatenation with no tags, unlike SQL Server, which wraps rows and columns in XML
            // elements unless PATH('') is given and the columns are unnamed.
            if (fx >= 0 && fx + 1 < t.Count && t[fx + 1].Is("XML")) t = XmlPath(t, i, fx, distinct);
            Apply(t, i); Pivot(t); Nodes(t);
            int from = Find(t, i, "FROM"), end = from < 0 ? t.Count : from;
            bool assign = false; List<N> intoTable = null;
            if (top && i + 1 < t.Count && t[i].Kind == K.Var && t[i + 1].IsOp("="))
            {
                var items = Split(t.GetRange(i, end - i));
                var sel = Join(items.Select(x => x.Skip(2).ToList())).Concat(L(N.W("INTO"))).Concat(Join(items.Select(x => L(x[0])))).ToList();
                t.RemoveRange(i, end - i); t.InsertRange(i, sel); assign = from >= 0;
            }
            else if (top)
            {
                int ix = Find(t, i, "INTO");
                if (ix >= 0 && ix < end) { int e = ix + 1; while (e < t.Count && !t[e].Is("FROM", "WHERE")) e++; intoTable = t.GetRange(ix + 1, e - ix - 1); t.RemoveRange(ix, e - ix); }
            }
            if (top) forUpdate = false;
            var r = Expr(t);
            // An assigning SELECT with a FROM clause is limited to one row, so the variable takes
            // the first row MariaDB returns, unlike SQL Server, which goes through every row and
            // leaves the value from the last row.
            if (limit == null && assign && Find(t, 0, "LIMIT", "FETCH") < 0) limit = "1";
            if (limit != null) r.AddRange(L(N.W("LIMIT"), N.W(limit)));
            if (top && forUpdate) r.AddRange(L(N.W("FOR"), N.W("UPDATE")));
            if (intoTable != null)
                r.InsertRange(0, L(N.W(intoTable[0].S.StartsWith("#") ? "CREATE TEMPORARY TABLE" : "CREATE TABLE")).Concat(Expr(intoTable)).Concat(L(N.W("AS"))));
            return r;
        }

        // SELECT expr FROM … FOR XML PATH('') → SELECT GROUP_CONCAT(expr ORDER BY … SEPARATOR '') FROM …
        static List<N> XmlPath(List<N> t, int i, int fx, bool distinct)
        {
            var body = t.Take(fx).ToList();
            int from = Find(body, i, "FROM"); if (from < 0) from = body.Count;
            int ob = -1; for (int k = from; k + 1 < body.Count; k++) if (body[k].Is("ORDER") && body[k + 1].Is("BY")) ob = k;
            var order = ob >= 0 ? body.Skip(ob).ToList() : new List<N>();
            var rest = body.Skip(from).Take((ob >= 0 ? ob : body.Count) - from);
            var agg = (distinct ? L(N.W("DISTINCT")) : new List<N>()).Concat(Alias(body.GetRange(i, from - i)).Expr).Concat(order).Concat(L(N.W("SEPARATOR"), N.Lit("")));
            return L(N.W("SELECT"), N.W("GROUP_CONCAT"), N.G(agg)).Concat(rest).ToList();
        }

        // OUTER/CROSS APPLY (SELECT …) a → each a.col becomes a scalar subquery (SELECT TOP 1 expr FROM …).
        static void Apply(List<N> t, int i)
        {
            for (int k = 0; k + 2 < t.Count; k++)
            {
                if (!(t[k].Is("OUTER", "CROSS") && t[k + 1].Is("APPLY") && t[k + 2].Kind == K.Group)) continue;
                var sub = t[k + 2].Sub; int e = k + 3; if (e < t.Count && t[e].Is("AS")) e++;
                string alias = t[e].S; t.RemoveRange(k, e + 1 - k);
                for (int j = i, f = Find(t, i, "FROM"); j + 2 < f; j++)  // a bare alias.col in the select list keeps its name
                    if (t[j].S == alias && t[j + 1].IsOp(".") && (j + 3 == f || t[j + 3].IsOp(",")) && (j == i || t[j - 1].IsOp(",")))
                    { t.InsertRange(j + 3, L(N.W("AS"), N.Q(t[j + 2].S))); f += 2; }
                int s = 1; if (sub[s].Is("TOP")) s += 2;
                int from = Find(sub, s, "FROM");
                var rest = sub.Skip(from).ToList();
                var map = Split(sub.GetRange(s, from - s)).Select(Alias).ToDictionary(x => x.Name, x => x.Expr, StringComparer.OrdinalIgnoreCase);
                var repl = ReplaceRefs(t, alias, map, rest); t.Clear(); t.AddRange(repl); k--;
            }
        }
        static List<N> ReplaceRefs(List<N> t, string alias, Dictionary<string, List<N>> map, List<N> rest)
        {
            var o = new List<N>();
            for (int i = 0; i < t.Count; i++)
            {
                if (i + 2 < t.Count && t[i].IsName && string.Equals(t[i].S, alias, StringComparison.OrdinalIgnoreCase) && t[i + 1].IsOp(".") && map.TryGetValue(t[i + 2].S, out var e))
                { o.Add(N.G(L(N.W("SELECT"), N.W("TOP"), new N(K.Num, "1")).Concat(e).Concat(rest))); i += 2; }
                else o.Add(t[i].Kind == K.Group ? N.G(ReplaceRefs(t[i].Sub, alias, map, rest)) : t[i]);
            }
            return o;
        }

        // src PIVOT (AGG(v) FOR col IN ([a],[b])) p → (SELECT other cols, AGG(CASE WHEN col='a' THEN v END) [a], … GROUP BY other cols) p
        void Pivot(List<N> t)
        {
            int p = Find(t, 0, "PIVOT"); if (p < 0 || p + 1 >= t.Count || t[p + 1].Kind != K.Group) return;
            var g = t[p + 1].Sub; int e = p + 2; if (e < t.Count && t[e].Is("AS")) e++;
            var alias = t[e];
            int s = p - 1; while (s > 0 && !(t[s - 1].Is("FROM", "JOIN") || t[s - 1].IsOp(","))) s--;
            var src = t.GetRange(s, p - s);
            int f = Find(g, 0, "FOR"); var val = g[f - 1].Sub; var pcol = g[f + 1]; var vals = Split(g[f + 3].Sub);
            var cols = ColumnsOf("SELECT * FROM " + Emit(Expr(src)) + " LIMIT 0");
            var keep = cols.Where(c => !c.Equals(pcol.S, StringComparison.OrdinalIgnoreCase) && !c.Equals(Alias(val).Name, StringComparison.OrdinalIgnoreCase)).Select(c => L(N.Q(c))).ToList();
            var items = keep.Concat(vals.Select(v => L(g[0], N.G(L(N.W("CASE"), N.W("WHEN"), pcol, N.O("="), N.Lit(v[0].S), N.W("THEN")).Concat(val).Concat(L(N.W("END")))), N.W("AS"), N.Q(v[0].S))));
            var q = L(N.W("SELECT")).Concat(Join(items)).Concat(L(N.W("FROM"))).Concat(src).ToList();
            if (keep.Count > 0) q.AddRange(L(N.W("GROUP"), N.W("BY")).Concat(Join(keep)));
            t.RemoveRange(s, e + 1 - s); t.InsertRange(s, L(N.G(q), N.W("AS"), alias));
        }

        // @xml.nodes('/T/row') AS T(x) with x.value('@c','type') → a derived table of the rows of the XML parameter.
        void Nodes(List<N> t)
        {
            for (int k = 0; k + 3 < t.Count; k++)
            {
                if (!(t[k].Kind == K.Var && t[k + 1].IsOp(".") && t[k + 2].Is("nodes") && t[k + 3].Kind == K.Group)) continue;
                int e = k + 4; if (t[e].Is("AS")) e++;
                var alias = t[e]; string x = t[e + 1].Sub[0].S;
                Params.TryGetValue(t[k].S, out var xml);
                // The XML comes from the call's parameter value at translation time, parsed in
                // .NET, rather than from the variable's value when the statement runs; a variable
                // that is not a call parameter reads as an empty <x/> document.
                var doc = XDocument.Parse(Convert.ToString(xml) ?? "<x/>");
                var paths = new List<string>(); Refs(t, x, paths);
                var rows = doc.XPathSelectElements(t[k + 3].Sub[0].S).ToList();
                var sel = new List<N>();
                foreach (var row in rows.Count > 0 ? rows : new List<XElement> { null })
                {
                    if (sel.Count > 0) sel.AddRange(L(N.W("UNION"), N.W("ALL")));
                    sel.Add(N.W("SELECT"));
                    sel.AddRange(Join(paths.Select((pth, c) => L(row == null ? N.W("NULL") : XValue(row, pth), N.W("AS"), N.Q("c" + c)))
                        .DefaultIfEmpty(L(N.W("NULL"), N.W("AS"), N.Q("c")))));
                    if (row == null) sel.AddRange(Raw("FROM DUAL WHERE 1=0"));
                }
                t.RemoveRange(k, e + 2 - k); t.InsertRange(k, L(N.G(sel), N.W("AS"), alias));
                var repl = ValueRefs(t, x, alias, paths); t.Clear(); t.AddRange(repl);
            }
        }
        static N XValue(XElement row, string path)
        {
            var r = row.XPathEvaluate(path);
            var o = r is IEnumerable en ? en.Cast<object>().FirstOrDefault() : r;
            string s = o is XAttribute a ? a.Value : o is XElement el ? el.Value : o?.ToString();
            return s == null ? N.W("NULL") : N.Lit(s);
        }
        static bool IsValueRef(List<N> t, int i, string x) => i + 3 < t.Count && t[i].Is(x) && t[i + 1].IsOp(".") && t[i + 2].Is("value") && t[i + 3].Kind == K.Group;
        static void Refs(List<N> t, string x, List<string> into)
        {
            for (int i = 0; i < t.Count; i++)
                if (IsValueRef(t, i, x)) { var p = t[i + 3].Sub[0].S; if (!into.Contains(p)) into.Add(p); }
                else if (t[i].Kind == K.Group) Refs(t[i].Sub, x, into);
        }
        static List<N> ValueRefs(List<N> t, string x, N alias, List<string> paths)
        {
            var o = new List<N>();
            for (int i = 0; i < t.Count; i++)
                if (IsValueRef(t, i, x))
                {
                    var a = Split(t[i + 3].Sub);
                    // The column is read as text from the row and then CAST in MariaDB to the type
                    // literal from .value(), whereas SQL Server converts directly from XML to that
                    // SQL type.
                    o.AddRange(L(N.W("CAST"), N.G(L(alias, N.O("."), N.Q("c" + paths.IndexOf(a[0][0].S)), N.W("AS")).Concat(Lex(a[1][0].S)))));
                    i += 3;
                }
                else o.Add(t[i].Kind == K.Group ? N.G(ValueRefs(t[i].Sub, x, alias, paths)) : t[i]);
            return o;
        }

        // ---------------------------------------------------------------- data changes
        static List<N> Output(List<N> t, int at, out List<N> cols, params string[] until)
        {
            cols = null; int o = Find(t, at, "OUTPUT"); if (o < 0) return t;
            int e = o + 1; while (e < t.Count && !t[e].Is(until)) e++;
            cols = t.GetRange(o + 1, e - o - 1); t = new List<N>(t); t.RemoveRange(o, e - o);
            return t;
        }
        static List<N> Strip(List<N> t, string alias) =>
            t.Select((n, i) => n.Is("INSERTED", "DELETED") ? (alias == null ? null : N.W(alias)) : (alias == null && n.IsOp(".") && i > 0 && t[i - 1].Is("INSERTED", "DELETED") ? null : n)).Where(n => n != null).ToList();

        List<Unit> Insert(List<N> t)
        {
            if (t.Count > 1 && t[1].Is("BULK"))
            {
                int g = t.FindIndex(x => x.Kind == K.Group);
                return new List<Unit> { Dir("bulk", Emit(Expr(t.GetRange(2, g - 2)))) };
            }
            t = new List<N>(t); if (!t[1].Is("INTO")) t.Insert(1, N.W("INTO"));
            t = Output(t, 2, out var outCols, "VALUES", "SELECT", "DEFAULT", "EXEC", "EXECUTE");
            int d = Find(t, 2, "DEFAULT"); if (d >= 0 && d + 1 < t.Count && t[d + 1].Is("VALUES")) { t.RemoveRange(d, 2); t.AddRange(L(N.W("VALUES"), N.G(new List<N>()))); }
            int sel = Find(t, 2, "SELECT", "WITH");
            var o = sel < 0 ? Expr(t) : Expr(t.Take(sel).ToList()).Concat(Query(t.Skip(sel).ToList(), false)).ToList();
            if (outCols != null) o.AddRange(L(N.W("RETURNING")).Concat(Expr(Strip(outCols, null))));
            return new List<Unit> { Sql(Emit(o), 0xC3) };
        }

        List<Unit> Update(List<N> t)
        {
            t = new List<N>(t); string limit = null;
            if (t[1].Is("TOP")) { limit = Emit(Expr(t[2].Kind == K.Group ? t[2].Sub : L(t[2]))); t.RemoveRange(1, 2); }
            int set = Find(t, 1, "SET");
            t = Output(t, set, out var outCols, "FROM", "WHERE", "OPTION");
            int from = Find(t, set, "FROM"), where = Find(t, set, "WHERE");
            var target = t.GetRange(1, set - 1);
            var setList = t.GetRange(set + 1, (from >= 0 ? from : where >= 0 ? where : t.Count) - set - 1);
            var wh = where >= 0 ? t.Skip(where).ToList() : new List<N>();
            var tables = target;
            if (from >= 0)
            {
                var fromItems = t.GetRange(from + 1, (where >= 0 ? where : t.Count) - from - 1);
                string tn = target.Last(x => x.IsName).S;
                tables = fromItems.Any(x => x.IsName && x.S.Equals(tn, StringComparison.OrdinalIgnoreCase)) ? fromItems : target.Concat(L(N.O(","))).Concat(fromItems).ToList();
            }
            var o = Expr(L(N.W("UPDATE")).Concat(tables).Concat(L(N.W("SET"))).Concat(setList).Concat(wh).ToList());
            if (limit != null) o.AddRange(L(N.W("LIMIT"), N.W(limit)));
            var u = new List<Unit> { Sql(Emit(o), 0xC5) };
            if (outCols != null)
            {
                string tn = target.First(x => x.IsName).S;
                // The OUTPUT rows of an UPDATE are selected after the update with the same WHERE,
                // and both INSERTED and DELETED map to the table itself. So DELETED.col gives the
                // new value, unlike SQL Server, which gives the value before the update; rows
                // whose WHERE columns were changed may also be missed.
                u.Add(Sql(Emit(Expr(L(N.W("SELECT")).Concat(Strip(outCols, tn)).Concat(L(N.W("FROM"))).Concat(target).Concat(wh).ToList())), 0xC1));
            }
            return u;
        }

        List<Unit> Delete(List<N> t)
        {
            t = new List<N>(t); string limit = null;
            if (t[1].Is("TOP")) { limit = Emit(Expr(t[2].Kind == K.Group ? t[2].Sub : L(t[2]))); t.RemoveRange(1, 2); }
            t = Output(t, 1, out var outCols, "FROM", "WHERE");
            bool from1 = t[1].Is("FROM"); int from2 = Find(t, from1 ? 2 : 1, "FROM");
            if (from1 && from2 >= 0) t.RemoveAt(1);
            else if (!from1 && from2 < 0) t.Insert(1, N.W("FROM"));
            var o = Expr(t);
            if (limit != null) o.AddRange(L(N.W("LIMIT"), N.W(limit)));
            if (outCols != null) o.AddRange(L(N.W("RETURNING")).Concat(Expr(Strip(outCols, null))));
            return new List<Unit> { Sql(Emit(o), 0xC4) };
        }

        // MERGE → UPDATE … JOIN source, INSERT … SELECT … WHERE NOT EXISTS, DELETE … WHERE NOT EXISTS.
        List<Unit> Merge(List<N> t)
        {
            int j = t[1].Is("INTO") ? 2 : 1, us = Find(t, j, "USING"), on = Find(t, us, "ON"), w1 = Find(t, on, "WHEN");
            var target = t.GetRange(j, us - j); var tname = target.Where(x => !x.Is("AS")).ToList();
            var tAlias = tname.Count > 1 && tname[tname.Count - 2].IsName ? tname.Last() : null;
            var tableOnly = tAlias != null ? tname.Take(tname.Count - 1).ToList() : tname;
            var source = t.GetRange(us + 1, on - us - 1); var cond = t.GetRange(on + 1, w1 - on - 1);
            var tgt = tAlias != null ? tableOnly.Concat(L(N.W("AS"), tAlias)).ToList() : tableOnly;
            var u = new List<Unit>();
            int w = w1;
            // The WHEN clauses run as separate statements in the order they are written, each
            // seeing the rows earlier clauses changed, unlike SQL Server's MERGE, which matches
            // source and target once before applying any action.
            while (w >= 0 && w < t.Count)
            {
                int next = Find(t, w + 1, "WHEN"); var cl = t.GetRange(w, (next < 0 ? t.Count : next) - w); w = next;
                int th = Find(cl, 0, "THEN"); var head = cl.Take(th).ToList(); var act = cl.Skip(th + 1).ToList();
                bool matched = !head.Any(x => x.Is("NOT")), bySource = head.Any(x => x.Is("SOURCE"));
                int and = Find(head, 0, "AND"); var extra = and >= 0 ? L(N.W("AND")).Concat(head.Skip(and + 1)).ToList() : new List<N>();
                N exists(List<N> from) => N.G(Seq("SELECT", new N(K.Num, "1"), "FROM", from, "WHERE", cond));
                if (matched && act[0].Is("UPDATE"))
                    u.AddRange(Update(Seq("UPDATE", tgt, "JOIN", source, "ON", cond, extra, act.Skip(1))));
                else if (matched && act[0].Is("DELETE"))
                    u.AddRange(Delete(Seq("DELETE", tAlias ?? tableOnly.Last(), "FROM", tgt, "JOIN", source, "ON", cond, extra)));
                else if (!bySource && act[0].Is("INSERT"))
                {
                    int v = Find(act, 1, "VALUES");
                    u.AddRange(Insert(Seq("INSERT", "INTO", tableOnly, act.Skip(1).Take(v - 1), "SELECT", act[v + 1].Sub, "FROM", source, "WHERE", "NOT", "EXISTS", exists(tgt), extra)));
                }
                else if (bySource && act[0].Is("DELETE"))
                    u.AddRange(Delete(Seq("DELETE", tAlias ?? tableOnly.Last(), "FROM", tgt, "WHERE", "NOT", "EXISTS", exists(source), extra)));
                else throw new NotSupportedException("MERGE clause not supported: " + Emit(head));
            }
            return u;
        }

        // ---------------------------------------------------------------- variables, SET, EXEC
        List<Unit> Declare(List<N> t)
        {
            var u = new List<Unit>();
            foreach (var item in Split(t.Skip(1).ToList()))
            {
                string v = item[0].S; int k = item[1].Is("AS") ? 2 : 1;
                // Table variables and cursors are refused with NotSupportedException, whereas SQL
                // Server supports both.
                if (item[k].Is("TABLE", "CURSOR")) throw new NotSupportedException("DECLARE " + item[k].S + " is not supported");
                int eq = item.FindIndex(x => x.IsOp("="));
                var type = item.GetRange(k, (eq < 0 ? item.Count : eq) - k);
                if (CharType.IsMatch(type[0].S)) StrVars.Add(v);
                if (routine) declares.Add($"DECLARE `{v}` {MType(type, false)}; ");
                if (eq >= 0) u.Add(Sql("SET " + Emit(Expr(L(item[0]))) + " = " + Emit(CastTo(Expr(item.Skip(eq + 1).ToList()), type))));
            }
            return u;
        }

        Unit Set(List<N> t)
        {
            if (t[1].Kind == K.Var)
            {
                int eq = t.FindIndex(x => x.IsOp("="));
                var rhs = t.Skip(eq + 1).ToList();
                if (eq > 2) rhs = L(t[1], t[2], N.G(rhs)); // SET @x += 1
                return Sql("SET " + Emit(Expr(L(t[1]))) + " = " + Emit(Expr(rhs)));
            }
            // Of the SET options, only NOCOUNT, FMTONLY and TRANSACTION have any effect; all
            // others (DATEFIRST, ANSI_NULLS, XACT_ABORT and the like) become a no-op, whereas SQL
            // Server applies them to the session.
            if (t[1].Is("NOCOUNT", "FMTONLY")) return Dir(t[1].S.ToLower(), t[2].Is("ON"));
            if (t[1].Is("TRANSACTION")) return Sql(Emit(t));
            return Dir("none");
        }

        Unit Exec(List<N> t)
        {
            int j = 1;
            if (t[j].Kind == K.Var && j + 1 < t.Count && t[j + 1].IsOp("=")) j += 2;
            if (t[j].Kind == K.Group) return Dir("dyn", "SELECT " + Emit(Expr(t[j].Sub)));
            int e = j; while (e < t.Count && (t[e].IsName || t[e].IsOp("."))) e++;
            string name = t.GetRange(j, e - j).Last(x => x.IsName).S;
            var args = e < t.Count ? Split(t.Skip(e).ToList()) : new List<List<N>>();
            if (name.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase)) return Dir("coll", args[0][0].S);
            return Dir("proc", (name, args.Select(a =>
            {
                bool named = a.Count > 2 && a[0].Kind == K.Var && a[1].IsOp("=");
                var ex = named ? a.Skip(2).ToList() : a; bool output = ex.Count > 1 && ex.Last().Is("OUTPUT", "OUT");
                if (output) ex = ex.Take(ex.Count - 1).ToList();
                return new ProcArg { Name = named ? a[0].S : null, Expr = Emit(Expr(ex)), OutVar = output && ex.Count == 1 && ex[0].Kind == K.Var ? ex[0].S : null };
            }).ToList()));
        }

        // ---------------------------------------------------------------- DDL
        Unit Create(List<N> t)
        {
            int j = 1; if (t[1].Is("OR")) j = 3;
            string what = t[j].U;
            if (t[0].Is("ALTER") && what == "TABLE") return AlterTable(t);
            switch (what)
            {
                case "TABLE": return CreateTable(t, j + 1);
                case "PROC": case "PROCEDURE": case "FUNCTION": return Routine(t, j);
                case "VIEW":
                    int a = Find(t, j, "AS");
                    // CREATE VIEW becomes CREATE OR REPLACE, so an existing view is silently
                    // replaced, unlike SQL Server, where CREATE VIEW fails if the view already
                    // exists. The same holds for procedures and functions in Routine.
                    return Sql("CREATE OR REPLACE VIEW " + Emit(Expr(t.GetRange(j + 1, a - j - 1))) + " AS " + Emit(Query(t.Skip(a + 1).ToList(), false)));
                // CREATE SCHEMA creates nothing.
                case "SCHEMA": return Dir("none");
                case "UNIQUE": case "CLUSTERED": case "NONCLUSTERED": case "INDEX":
                    // A filtered index loses its WHERE clause and covers all rows, so a filtered
                    // unique index becomes unique over the whole table.
                    var ix = Clean(t).ToList(); int w = Find(ix, 0, "WHERE"); if (w >= 0) ix = ix.Take(w).ToList();
                    return Sql(Emit(Expr(ix)));
                default: return Sql(Emit(Expr(t)));
            }
        }

        static List<N> Clean(List<N> t)
        {
            var o = new List<N>();
            for (int i = 0; i < t.Count; i++)
            {
                var n = t[i]; var nx = i + 1 < t.Count ? t[i + 1] : null;
                if (n.Is("CLUSTERED", "NONCLUSTERED")) continue;
                // WITH (…) options, INCLUDE columns, ON PRIMARY and TEXTIMAGE_ON are dropped, as
                // are CLUSTERED and NONCLUSTERED, so the physical layout and included columns of
                // SQL Server are not kept.
                if ((n.Is("WITH", "INCLUDE") && nx?.Kind == K.Group) || (n.Is("ON") && nx != null && nx.IsName && nx.S.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase)) || n.Is("TEXTIMAGE_ON")) { i++; continue; }
                o.Add(n);
            }
            return o;
        }

        Unit CreateTable(List<N> t, int j)
        {
            int g = t.FindIndex(j, x => x.Kind == K.Group);
            // A ##global temporary table becomes a MariaDB TEMPORARY table too, visible only to
            // its own session, unlike SQL Server, where ## tables are shared by all sessions.
            var name = t.GetRange(j, g - j); bool temp = name[0].S.StartsWith("#");
            var items = new List<string>(); string ident = null; bool keyed = false;
            foreach (var it in Split(t[g].Sub))
            {
                if (it[0].Is("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"))
                {
                    var c = Clean(it);
                    if (ident != null && c.Any(x => x.Is("PRIMARY", "UNIQUE")) && string.Equals(c.Last(x => x.Kind == K.Group).Sub.FirstOrDefault()?.S, ident, StringComparison.OrdinalIgnoreCase)) keyed = true;
                    items.Add(Emit(Expr(c)));
                }
                else items.Add(Column(it, ref ident, ref keyed));
            }
            if (ident != null && !keyed) items.Add($"KEY (`{ident}`)");
            return Sql($"CREATE {(temp ? "TEMPORARY " : "")}TABLE {Emit(Expr(name))} ({string.Join(", ", items)})");
        }

        string Column(List<N> it, ref string ident, ref bool keyed)
        {
            // Column-level CHECK and REFERENCES clauses match no branch in the loop below, so they
            // are silently dropped and are not enforced, unlike SQL Server.
            int k = 2; var type = L(it[1]); if (k < it.Count && it[k].Kind == K.Group) type.Add(it[k++]);
            string mt = MType(type, false), def = null; bool notNull = false, id = false, pk = false, uq = false;
            for (; k < it.Count; k++)
            {
                var n = it[k];
                // The IDENTITY(seed, increment) arguments are skipped, so the column counts from
                // MariaDB's AUTO_INCREMENT start and step rather than the given seed and
                // increment.
                if (n.Is("IDENTITY")) { id = true; if (k + 1 < it.Count && it[k + 1].Kind == K.Group) k++; if (mt.StartsWith("DECIMAL")) mt = "BIGINT"; }
                else if (n.Is("NOT")) { notNull = true; k++; }
                else if (n.Is("CONSTRAINT", "COLLATE")) k++;
                else if (n.Is("DEFAULT")) { var d = L(it[++k]); while (it[k].IsOp("-") || it[k].IsOp("+")) d.Add(it[++k]); if (k + 1 < it.Count && it[k + 1].Kind == K.Group) d.Add(it[++k]); def = Emit(Expr(d)); }
                else if (n.Is("PRIMARY")) { pk = true; k++; }
                else if (n.Is("UNIQUE")) uq = true;
            }
            if (id) { ident = it[0].S; keyed |= pk || uq; }
            return $"{Emit(L(it[0]))} {mt}{(notNull ? " NOT NULL" : "")}{(id ? " AUTO_INCREMENT" : "")}{(def != null ? " DEFAULT " + def : "")}{(pk ? " PRIMARY KEY" : "")}{(uq ? " UNIQUE" : "")}";
        }

        Unit AlterTable(List<N> t)
        {
            int a = 3; while (a < t.Count && !(t[a].Is("ADD", "ALTER", "DROP", "CHECK", "NOCHECK") && !t[a - 1].Is("WITH"))) a++;
            var name = t.GetRange(2, a - 2).Where(x => !x.Is("WITH", "CHECK", "NOCHECK")).ToList();
            var rest = t.Skip(a + 1).ToList(); var acts = new List<string>();
            if (t[a].Is("ADD"))
                foreach (var it in Split(rest))
                {
                    int df = Find(it, 0, "DEFAULT"), f = Find(it, 0, "FOR");
                    if (it[0].Is("CONSTRAINT") && df >= 0 && f > df)
                        acts.Add($"ALTER COLUMN {Emit(L(it[f + 1]))} SET DEFAULT {Emit(Expr(it.GetRange(df + 1, f - df - 1)))}");
                    else if (it[0].Is("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK")) acts.Add("ADD " + Emit(Expr(Clean(it))));
                    else { string id = null; bool keyed = false; acts.Add("ADD COLUMN " + Column(it, ref id, ref keyed) + (id != null && !keyed ? $", ADD KEY (`{id}`)" : "")); }
                }
            else if (t[a].Is("ALTER")) { string id = null; bool keyed = true; acts.Add("MODIFY COLUMN " + Column(rest.Skip(1).ToList(), ref id, ref keyed)); }
            else if (t[a].Is("DROP")) acts.AddRange(Split(rest.Skip(1).ToList()).Select(x => "DROP " + rest[0].U + " " + Emit(Expr(x))));
            // ALTER TABLE actions other than ADD, ALTER COLUMN and DROP (for example NOCHECK
            // CONSTRAINT or CHECK CONSTRAINT) yield no statement, whereas SQL Server disables or
            // re-enables the constraint.
            return acts.Count == 0 ? Dir("none") : Sql("ALTER TABLE " + Emit(Expr(name)) + " " + string.Join(", ", acts));
        }

        // CREATE PROCEDURE/FUNCTION: @params and @locals become routine variables (`@name`), DECLAREs are hoisted.
        Unit Routine(List<N> t, int j)
        {
            bool proc = !t[j].Is("FUNCTION"); int e = j + 1;
            while (e < t.Count && (t[e].IsName || t[e].IsOp(".")) && !t[e].Is("AS")) e++;
            string name = Emit(Expr(t.GetRange(j + 1, e - j - 1)));
            int asAt = Find(t, e, "AS");
            var ptoks = t[e].Kind == K.Group ? t[e].Sub : t.GetRange(e, asAt - e);
            string returns = "";
            if (!proc) { int r = Find(t, e, "RETURNS"); var rt = L(t[r + 1]); if (t[r + 2].Kind == K.Group) rt.Add(t[r + 2]); returns = " RETURNS " + MType(rt, false); }
            var pars = new List<string>(); var defaults = new List<string>();
            if (ptoks.Count > 0)
                foreach (var p in Split(ptoks))
                {
                    int k = p[1].Is("AS") ? 2 : 1; var type = L(p[k]); if (k + 1 < p.Count && p[k + 1].Kind == K.Group) type.Add(p[k + 1]);
                    bool output = p.Any(x => x.Is("OUTPUT", "OUT")); int eq = p.FindIndex(x => x.IsOp("="));
                    pars.Add($"{(proc ? (output ? "INOUT " : "IN ") : "")}`{p[0].S}` {MType(type, false)}");
                    if (CharType.IsMatch(type[0].S)) StrVars.Add(p[0].S);
                    // A parameter default is applied whenever the parameter is NULL, including an
                    // explicitly passed NULL, unlike SQL Server, which uses the default only when
                    // the argument is omitted.
                    if (eq >= 0) defaults.Add($"IF `{p[0].S}` IS NULL THEN SET `{p[0].S}` = {Emit(Expr(p.Skip(eq + 1).Where(x => !x.Is("OUTPUT", "OUT")).ToList()))}; END IF; ");
                }
            var saved = (routine, routineProc, declares); routine = true; routineProc = proc; declares = new List<string>();
            try
            {
                int i = 0; var stmts = ParseList(t.Skip(asAt + 1).ToList(), ref i, false);
                if (stmts.Count == 1 && stmts[0].Kind == "block") stmts = stmts[0].Body;
                string body = string.Concat(stmts.Select(Block));
                return Sql($"CREATE OR REPLACE {(proc ? "PROCEDURE" : "FUNCTION")} {name}({string.Join(", ", pars)}){returns} main_blk: BEGIN {string.Concat(declares)}{string.Concat(defaults)}{body} END");
            }
            finally { (routine, routineProc, declares) = saved; }
        }
    }
}
