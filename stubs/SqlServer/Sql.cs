// Stand-in for SQL Server: the T-SQL side. Splits a batch into statements (no semicolons needed),
// runs IF/ELSE/BEGIN/END itself and hands each plain statement to SQLite after translating the
// T-SQL subset the suite sends (brackets, dbo., TOP n, WITH (NOLOCK), + on strings, GETDATE(),
// SCOPE_IDENTITY(), IDENT_CURRENT, @@spid, CONVERT/ISNULL/LEN/DATALENGTH, IDENTITY columns).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public class SqlError : Exception
    {
        public int Number;
        public byte Class;
        public SqlError(int number, string message, byte cls = 16) : base(message) { Number = number; Class = cls; }
    }

    public enum ColType { Int1, Int2, Int4, Int8, Bit, Float, DateTime, Numeric, NVarChar, VarBinary }

    public class Col
    {
        public string Name; public ColType Type;
        public Col(string name, ColType type) { Name = name; Type = type; }
    }

    /// <summary>What a statement hands back to the protocol side.</summary>
    public interface IResults
    {
        void Rows(List<Col> cols, List<object[]> rows);
        void Count(ushort curCmd, long rows);
        void DatabaseChanged(string newDb, string oldDb);
    }

    public enum TokKind { Word, QIdent, Str, Num, Param, Var, Sym }

    public class Tok
    {
        public TokKind Kind; public string Text; public string Val;
        public string U { get { return Kind == TokKind.Word ? Text.ToUpperInvariant() : ""; } }
        public bool Is(string word) { return Kind == TokKind.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase); }
        public bool IsSym(string s) { return Kind == TokKind.Sym && Text == s; }
        /// <summary>A name: a plain word or a [bracketed]/"quoted" identifier.</summary>
        public bool IsName { get { return Kind == TokKind.Word || Kind == TokKind.QIdent; } }
        public string Name { get { return Kind == TokKind.QIdent ? Val : Text; } }
        public override string ToString() { return Text; }
    }

    public abstract class Stmt { }
    public class SimpleStmt : Stmt { public List<Tok> Toks; }
    public class BlockStmt : Stmt { public List<Stmt> Body = new List<Stmt>(); }
    public class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }

    public static class TSql
    {
        public static List<Tok> Tokenize(string s)
        {
            var r = new List<Tok>();
            int i = 0, n = s.Length;
            while (i < n)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
                int st = i;
                if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder(); i++;
                    while (i < n) { if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    r.Add(new Tok { Kind = TokKind.Str, Text = s.Substring(st, i - st), Val = sb.ToString() }); continue;
                }
                if (c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : '"'; var sb = new StringBuilder(); i++;
                    while (i < n) { if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    r.Add(new Tok { Kind = TokKind.QIdent, Text = s.Substring(st, i - st), Val = sb.ToString() }); continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    r.Add(new Tok { Kind = TokKind.Num, Text = s.Substring(st, i - st) }); continue;
                }
                if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    i++;
                    if (c == '@' && i < n && s[i] == '@') i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$')) i++;
                    string t = s.Substring(st, i - st);
                    // Names starting with # are plain words, so a #temp table is an ordinary table
                    // in the current database and stays after the session ends, unlike SQL
                    // Server's tempdb tables.
                    var k = t.StartsWith("@@") ? TokKind.Var : t.StartsWith("@") ? TokKind.Param : TokKind.Word;
                    r.Add(new Tok { Kind = k, Text = t }); continue;
                }
                if (i + 1 < n)
                {
                    string two = s.Substring(i, 2);
                    if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||") { r.Add(new Tok { Kind = TokKind.Sym, Text = two }); i += 2; continue; }
                }
                r.Add(new Tok { Kind = TokKind.Sym, Text = c.ToString() }); i++;
            }
            return r;
        }

        static readonly HashSet<string> StmtWords = new HashSet<string> {
            "SELECT","INSERT","UPDATE","DELETE","IF","ELSE","BEGIN","END","USE","EXEC","EXECUTE","CREATE","DROP",
            "GRANT","DENY","REVOKE","SET","KILL","DECLARE","PRINT","RETURN","WHILE","COMMIT","ROLLBACK","ALTER" };

        public static List<Stmt> Parse(List<Tok> t)
        {
            int p = 0; var list = new List<Stmt>();
            while (p < t.Count) { if (t[p].IsSym(";")) { p++; continue; } list.Add(ParseStmt(t, ref p)); }
            return list;
        }

        static Stmt ParseStmt(List<Tok> t, ref int p)
        {
            Tok k = t[p];
            if (k.Is("IF"))
            {
                p++;
                var s = new IfStmt { Cond = ReadUntilStmt(t, ref p, null) };
                if (p >= t.Count) throw new SqlError(102, "Incorrect syntax near the end of the batch.", 15);
                s.Then = ParseStmt(t, ref p);
                if (p < t.Count && t[p].Is("ELSE")) { p++; s.Else = ParseStmt(t, ref p); }
                return s;
            }
            if (k.Is("BEGIN") && !(p + 1 < t.Count && (t[p + 1].Is("TRAN") || t[p + 1].Is("TRANSACTION"))))
            {
                p++; var b = new BlockStmt();
                while (p < t.Count && !t[p].Is("END")) { if (t[p].IsSym(";")) { p++; continue; } b.Body.Add(ParseStmt(t, ref p)); }
                if (p >= t.Count) throw new SqlError(102, "Incorrect syntax near the end of the batch.", 15);
                p++;
                return b;
            }
            if (k.Is("ELSE") || k.Is("END")) throw new SqlError(156, "Incorrect syntax near the keyword '" + k.Text.ToUpperInvariant() + "'.", 15);
            int start = p; p++;
            var rest = ReadUntilStmt(t, ref p, k);
            rest.Insert(0, t[start]);
            return new SimpleStmt { Toks = rest };
        }

        /// <summary>Tokens up to the next statement start at parenthesis depth 0.</summary>
        static List<Tok> ReadUntilStmt(List<Tok> t, ref int p, Tok first)
        {
            var r = new List<Tok>(); int depth = 0;
            string kind = first == null ? "" : first.U;
            bool setSeen = false, valuesSeen = false;
            if (kind == "GRANT" || kind == "DENY" || kind == "REVOKE")
            {
                while (p < t.Count && !t[p].Is("TO") && !t[p].Is("FROM")) r.Add(t[p++]);
                if (p < t.Count) r.Add(t[p++]);
                if (p < t.Count) r.Add(t[p++]);
                return r;
            }
            if (kind == "BEGIN" || kind == "COMMIT" || kind == "ROLLBACK")
            {
                if (p < t.Count && (t[p].Is("TRAN") || t[p].Is("TRANSACTION"))) r.Add(t[p++]);
                return r;
            }
            while (p < t.Count)
            {
                Tok x = t[p];
                if (x.IsSym("(")) depth++;
                else if (x.IsSym(")")) depth--;
                else if (depth == 0 && x.IsSym(";")) { p++; break; }
                else if (depth == 0 && x.Kind == TokKind.Word && StmtWords.Contains(x.U))
                {
                    bool belongs = false;
                    if (kind == "UPDATE" && x.U == "SET" && !setSeen) { setSeen = true; belongs = true; }
                    if (kind == "INSERT" && x.U == "SELECT" && !valuesSeen) belongs = true;
                    if (x.U == "SELECT" && r.Count > 0 && (r[r.Count - 1].Is("UNION") || r[r.Count - 1].Is("ALL") || r[r.Count - 1].Is("EXCEPT") || r[r.Count - 1].Is("INTERSECT"))) belongs = true;
                    if (kind == "CREATE" && x.U != "CREATE" && r.Count > 0 && (r[0].Is("FUNCTION") || r[0].Is("VIEW") || r[0].Is("PROCEDURE") || r[0].Is("PROC") || r[0].Is("TRIGGER"))) belongs = true;
                    if (!belongs) break;
                }
                if (x.Is("VALUES")) valuesSeen = true;
                r.Add(x); p++;
            }
            return r;
        }
    }

    /// <summary>Runs one batch for one session.</summary>
    public class Executor
    {
        readonly Session s; readonly IResults o; readonly Dictionary<string, object> prm;
        public Executor(Session session, IResults output, Dictionary<string, object> parameters)
        { s = session; o = output; prm = parameters ?? new Dictionary<string, object>(); }

        public void Run(string sql)
        {
            var toks = TSql.Tokenize(sql);
            if (toks.Count == 0) return;
            // CREATE FUNCTION/VIEW/PROCEDURE batches are accepted; nothing in the suite calls them.
            if (toks[0].Is("CREATE") && toks.Count > 1 && (toks[1].Is("FUNCTION") || toks[1].Is("VIEW") || toks[1].Is("PROCEDURE") || toks[1].Is("PROC") || toks[1].Is("TRIGGER")))
                return;
            foreach (var st in TSql.Parse(toks)) Exec(st);
        }

        void Exec(Stmt st)
        {
            if (st is BlockStmt) { foreach (var b in ((BlockStmt)st).Body) Exec(b); return; }
            var ifs = st as IfStmt;
            if (ifs != null)
            {
                var v = Scalar("SELECT CASE WHEN " + Translate(ifs.Cond) + " THEN 1 ELSE 0 END", ifs.Cond);
                if (Convert.ToInt64(v) == 1) Exec(ifs.Then); else if (ifs.Else != null) Exec(ifs.Else);
                return;
            }
            var t = ((SimpleStmt)st).Toks;
            switch (t[0].U)
            {
                case "SELECT": Select(t); break;
                case "INSERT": Insert(t); break;
                case "UPDATE": Dml(t, 0xC5); break;
                case "DELETE":
                    if (t.Count > 1 && !t[1].Is("FROM")) t.Insert(1, new Tok { Kind = TokKind.Word, Text = "FROM" });
                    Dml(t, 0xC4); break;
                case "USE": Use(t); break;
                case "EXEC": case "EXECUTE": Procs.Run(s, o, t, prm); break;
                case "CREATE": Create(t); break;
                case "DROP": Drop(t); break;
                case "KILL": Procs.Kill(s, t); break;
                case "BEGIN": s.BeginTran(); break;
                case "COMMIT": s.EndTran(true); break;
                case "ROLLBACK": s.EndTran(false); break;
                // SET NOCOUNT ON still leaves row counts reported, DECLARE creates no variable,
                // PRINT sends no message, and RETURN does not stop the rest of the batch. A later
                // @name that was not supplied as a parameter fails with 137.
                case "GRANT": case "DENY": case "REVOKE": case "SET": case "DECLARE": case "PRINT": case "RETURN": break;
                // WHILE and ALTER are recognised as statement starts but land here as syntax error
                // 102.
                default: throw new SqlError(102, "Incorrect syntax near '" + t[0].Text + "'.", 15);
            }
        }

        void Use(List<Tok> t)
        {
            if (t.Count < 2) throw new SqlError(102, "Incorrect syntax near 'USE'.", 15);
            var db = Catalog.Find(t[1].Name);
            if (db == null) throw new SqlError(911, "Database '" + t[1].Name + "' does not exist. Make sure that the name is entered correctly.");
            string old = s.Db.Name; s.Db = db;
            o.DatabaseChanged(db.Name, old);
        }

        void Create(List<Tok> t)
        {
            // Only the name is read, so ON and LOG ON file clauses are ignored and the files go
            // into the data folder under default names.
            if (t.Count > 2 && t[1].Is("DATABASE")) { Catalog.Create(t[2].Name); o.Count(0, 0); return; }
            if (t.Count > 2 && t[1].Is("TABLE")) { CreateTable(t); return; }
            int i = 1; bool unique = false;
            while (i < t.Count && (t[i].Is("UNIQUE") || t[i].Is("CLUSTERED") || t[i].Is("NONCLUSTERED"))) { if (t[i].Is("UNIQUE")) unique = true; i++; }
            if (i < t.Count && t[i].Is("INDEX"))
            {
                var rest = t.Skip(i + 1).Where(x => !x.Is("CLUSTERED") && !x.Is("NONCLUSTERED")).ToList();
                int on = rest.FindIndex(x => x.Is("ON"));
                string table = on >= 0 && on + 1 < rest.Count ? rest[on + 1 + (rest.Count > on + 2 && rest[on + 2].IsSym(".") ? 2 : 0)].Name : "";
                // SQLite index names are per database, T-SQL ones per table.
                string name = table + "_" + rest[0].Name;
                NonQuery("CREATE " + (unique ? "UNIQUE " : "") + "INDEX " + Q(name) + " " + Translate(rest.Skip(1).ToList()), t);
                return;
            }
            // CREATE FUNCTION/VIEW/PROCEDURE: accepted, nothing calls them.
        }

        void Drop(List<Tok> t)
        {
            if (t.Count > 2 && t[1].Is("DATABASE")) { Catalog.Drop(s, t[2].Name); return; }
            if (t.Count > 2 && t[1].Is("TABLE"))
            {
                string name = TableName(t, 2);
                NonQuery("DROP TABLE " + Q(name), t);
                NonQuery("DELETE FROM __identity WHERE tbl=" + Lit(name), t);
                return;
            }
            throw new SqlError(102, "Incorrect syntax near '" + (t.Count > 1 ? t[1].Text : "DROP") + "'.", 15);
        }

        static string TableName(List<Tok> t, int i)
        {
            // [dbo].[x], dbo.x, x
            while (i + 2 < t.Count && t[i + 1].IsSym(".")) i += 2;
            return t[i].Name;
        }

        void CreateTable(List<Tok> t)
        {
            int i = 2;
            string table = TableName(t, i);
            while (i < t.Count && !t[i].IsSym("(")) i++;
            int close = Match(t, i);
            var items = SplitTop(t.GetRange(i + 1, close - i - 1));
            var defs = new List<string>();
            string identCol = null; long seed = 1, incr = 1;
            foreach (var it in items)
            {
                if (it.Count == 0) continue;
                if (it[0].Is("CONSTRAINT") || it[0].Is("PRIMARY") || it[0].Is("UNIQUE") || it[0].Is("FOREIGN") || it[0].Is("CHECK"))
                {
                    defs.Add(Translate(it.Where(x => !x.Is("CLUSTERED") && !x.Is("NONCLUSTERED")).ToList()));
                    continue;
                }
                string col = it[0].Name;
                if (it.Count > 1 && it[1].Is("AS"))
                {
                    defs.Add(Q(col) + " GENERATED ALWAYS AS " + Translate(it.Skip(2).ToList()) + " VIRTUAL");
                    continue;
                }
                int j = 1;
                // Lengths like nvarchar(50) are only part of the declared type text. SQLite does
                // not enforce them, so a longer string is stored whole where SQL Server raises
                // truncation error 8152.
                string type = it[j].Name; j++;
                if (j < it.Count && it[j].IsSym("("))
                {
                    int m = Match(it, j);
                    type += "(" + string.Join("", it.GetRange(j + 1, m - j - 1).Select(x => x.Text)) + ")";
                    j = m + 1;
                }
                var rest = new List<Tok>();
                for (; j < it.Count; j++)
                {
                    if (it[j].Is("IDENTITY"))
                    {
                        identCol = col;
                        if (j + 1 < it.Count && it[j + 1].IsSym("("))
                        {
                            int m = Match(it, j + 1);
                            var args = SplitTop(it.GetRange(j + 2, m - j - 2));
                            seed = long.Parse(args[0][0].Text); if (args.Count > 1) incr = long.Parse(args[1][0].Text);
                            j = m;
                        }
                        continue;
                    }
                    if (it[j].Is("CLUSTERED") || it[j].Is("NONCLUSTERED")) continue;
                    if (it[j].Is("COLLATE")) { j++; continue; }
                    rest.Add(it[j]);
                }
                string baseType = type.Split('(')[0].ToLowerInvariant();
                // NOCASE ignores case only for ASCII letters; accented and other non-ASCII letters
                // compare by exact code, unlike a case-insensitive SQL Server collation.
                bool text = baseType.Contains("char") || baseType == "text" || baseType == "ntext" || baseType == "sysname";
                defs.Add(Q(col) + " " + type + (text ? " COLLATE NOCASE" : "") + (rest.Count > 0 ? " " + Translate(rest) : ""));
            }
            NonQuery("CREATE TABLE " + Q(table) + " (" + string.Join(", ", defs) + ")", t);
            if (identCol != null)
                NonQuery("INSERT OR REPLACE INTO __identity(tbl, col, seed, incr, cur) VALUES(" + Lit(table) + "," + Lit(identCol) + "," + seed + "," + incr + ", NULL)", t);
        }

        void Insert(List<Tok> t)
        {
            int i = 1;
            if (i < t.Count && t[i].Is("INTO")) i++;
            int nameStart = i;
            string table = TableName(t, i);
            while (i + 2 < t.Count && t[i + 1].IsSym(".")) i += 2;
            i++;
            var conn = s.Conn();
            // The identity is read and advanced inside one write transaction, so concurrent inserts get distinct values.
            bool own = !s.InTran;
            if (own) Raw("BEGIN IMMEDIATE", conn);
            try
            {
            object[] ident = null;
            using (var c = new SqliteCommand("SELECT col, seed, incr, cur FROM __identity WHERE tbl=" + Lit(table), conn))
            using (var r = c.ExecuteReader())
                if (r.Read()) ident = new object[] { r.GetString(0), r.GetInt64(1), r.GetInt64(2), r.IsDBNull(3) ? (object)null : r.GetInt64(3) };
            var body = t.Skip(i).ToList();
            var cols = new List<string>();
            if (body.Count > 0 && body[0].IsSym("("))
            {
                int m = Match(body, 0);
                foreach (var it in SplitTop(body.GetRange(1, m - 1))) cols.Add(it[it.Count - 1].Name);
                body = body.Skip(m + 1).ToList();
            }
            else
            {
                using (var c = new SqliteCommand("PRAGMA table_info(" + Q(table) + ")", conn))
                using (var r = c.ExecuteReader())
                    while (r.Read()) if (ident == null || !string.Equals(r.GetString(1), (string)ident[0], StringComparison.OrdinalIgnoreCase)) cols.Add(r.GetString(1));
                if (cols.Count == 0) throw new SqlError(208, "Invalid object name '" + table + "'.");
            }
            long next = 0;
            string sql;
            // An explicit value for the identity column is accepted without SET IDENTITY_INSERT
            // ON, where SQL Server raises 544, and the counter is not moved past that value.
            if (ident != null && !cols.Any(x => string.Equals(x, (string)ident[0], StringComparison.OrdinalIgnoreCase)))
            {
                next = ident[3] == null ? (long)ident[1] : (long)ident[3] + (long)ident[2];
                if (body.Count > 1 && body[0].Is("VALUES") && body[1].IsSym("("))
                {
                    int m = Match(body, 1);
                    sql = "INSERT INTO " + Q(table) + " (" + Q((string)ident[0]) + ", " + string.Join(", ", cols.Select(Q)) + ") VALUES (" + next + ", " + Translate(body.GetRange(2, m - 2)) + ")";
                }
                else
                    sql = "INSERT INTO " + Q(table) + " (" + string.Join(", ", cols.Select(Q)) + ") " + Translate(body);
            }
            else { ident = null; sql = "INSERT INTO " + Q(table) + " (" + string.Join(", ", cols.Select(Q)) + ") " + Translate(body); }
                long n = NonQuery(sql, t);
                if (ident != null)
                {
                    // The counter moves only after a successful insert, so a failed insert leaves
                    // no gap and its value goes to the next insert, whereas SQL Server consumes
                    // it. Example: IDENTITY(1,1) with cur 3; a failing insert tries 4, and the
                    // next good insert gets 4 again.
                    Raw("UPDATE __identity SET cur=" + next + " WHERE tbl=" + Lit(table), conn);
                    // @@IDENTITY and SCOPE_IDENTITY() both read this one value.
                    s.ScopeIdentity = next;
                }
                if (own) Raw("COMMIT", conn);
                s.RowCount = n;
                o.Count(0xC3, n);
            }
            catch { if (own) { try { Raw("ROLLBACK", conn); } catch { } } throw; }
        }

        void Dml(List<Tok> t, ushort cmd)
        {
            long n = NonQuery(Translate(t), t);
            s.RowCount = n;
            o.Count(cmd, n);
        }

        void Select(List<Tok> t)
        {
            // Type hints for the select list items: SCOPE_IDENTITY is numeric, @@spid smallint, COUNT int...
            var items = SelectItems(t);
            var hints = items.Select(it =>
            {
                if (it.Any(x => x.Is("SCOPE_IDENTITY") || x.Is("IDENT_CURRENT") || (x.Kind == TokKind.Var && x.Text.ToUpperInvariant() == "@@IDENTITY"))) return (ColType?)ColType.Numeric;
                if (it.Any(x => x.Kind == TokKind.Var && x.Text.ToUpperInvariant() == "@@SPID")) return ColType.Int2;
                if (it.Count > 0 && it[0].Is("GETDATE")) return ColType.DateTime;
                if (it.Count > 0 && it[0].Is("COUNT")) return ColType.Int4;
                return (ColType?)null;
            }).ToList();
            string sql = Translate(t);
            var cols = new List<Col>(); var rows = new List<object[]>();
            using (var c = Cmd(sql, t))
            using (var r = Wrap(() => c.ExecuteReader()))
            {
                int n = r.FieldCount;
                var decl = new string[n];
                for (int i = 0; i < n; i++) { decl[i] = r.GetDataTypeName(i); cols.Add(new Col(ColName(r.GetName(i)), ColType.NVarChar)); }
                while (Wrap(() => r.Read()))
                {
                    var row = new object[n];
                    for (int i = 0; i < n; i++)
                    {
                        object v;
                        try { v = r.GetValue(i); } catch { v = Wrap(() => r.GetString(i)); }
                        row[i] = v is DBNull ? null : v;
                    }
                    rows.Add(row);
                }
                for (int i = 0; i < n; i++)
                {
                    ColType? h = hints.Count == n ? hints[i] : null;
                    cols[i].Type = h ?? TypeOf(decl[i], rows.Select(x => x[i]));
                }
            }
            s.RowCount = rows.Count;
            o.Rows(cols, rows);
        }

        static string ColName(string n)
        {
            if (n == null || n.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return "";
            // Aliases containing a space or one of these characters also come back with an empty
            // name, where SQL Server returns the alias as written.
            if (n.IndexOfAny(new[] { '(', ' ', '\'', '@', '+', '*' }) >= 0 || (n.Length > 0 && char.IsDigit(n[0]))) return "";
            return n;
        }

        static ColType TypeOf(string decl, IEnumerable<object> vals)
        {
            string d = (decl ?? "").Split('(')[0].Trim();
            if (d != "INTEGER" && d != "TEXT" && d != "REAL" && d != "BLOB" && d != "NUMERIC")
            {
                switch (d.ToLowerInvariant())
                {
                    case "bigint": return ColType.Int8;
                    case "int": return ColType.Int4;
                    case "smallint": return ColType.Int2;
                    case "tinyint": return ColType.Int1;
                    case "bit": return ColType.Bit;
                    case "datetime": case "smalldatetime": case "date": case "datetime2": return ColType.DateTime;
                    case "float": case "real": return ColType.Float;
                    case "decimal": case "numeric": case "money": return ColType.Numeric;
                    case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname": return ColType.NVarChar;
                    case "binary": case "varbinary": case "image": return ColType.VarBinary;
                }
            }
            var nn = vals.Where(v => v != null).ToList();
            // An expression column with no non-null value is reported as int, whatever type SQL
            // Server would give it.
            if (nn.Count == 0) return ColType.Int4;
            if (nn.All(v => v is long || v is int || v is short || v is byte))
                return nn.All(v => Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue) ? ColType.Int4 : ColType.Int8;
            if (nn.All(v => v is double || v is float || v is long || v is int)) return ColType.Float;
            if (nn.All(v => v is decimal)) return ColType.Numeric;
            if (nn.All(v => v is DateTime)) return ColType.DateTime;
            if (nn.All(v => v is byte[])) return ColType.VarBinary;
            return ColType.NVarChar;
        }

        static List<List<Tok>> SelectItems(List<Tok> t)
        {
            int i = 1;
            if (i < t.Count && (t[i].Is("ALL") || t[i].Is("DISTINCT"))) i++;
            if (i < t.Count && t[i].Is("TOP")) { i++; if (i < t.Count && t[i].IsSym("(")) i = Match(t, i) + 1; else i++; }
            int depth = 0; var cur = new List<Tok>(); var r = new List<List<Tok>> { cur };
            for (; i < t.Count; i++)
            {
                var x = t[i];
                if (x.IsSym("(")) depth++; else if (x.IsSym(")")) depth--;
                if (depth == 0 && (x.Is("FROM") || x.Is("INTO") || x.Is("WHERE") || x.Is("ORDER") || x.Is("GROUP"))) break;
                if (depth == 0 && x.IsSym(",")) { cur = new List<Tok>(); r.Add(cur); continue; }
                cur.Add(x);
            }
            return r;
        }

        // ---- translation to SQLite ----

        static readonly HashSet<string> Hints = new HashSet<string> { "NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READUNCOMMITTED", "TABLOCK", "TABLOCKX", "PAGLOCK", "READPAST", "XLOCK", "NOWAIT" };

        public string Translate(List<Tok> t)
        {
            var sb = new StringBuilder();
            var limits = new Dictionary<int, string>();
            int depth = 0;
            for (int i = 0; i < t.Count; i++)
            {
                Tok x = t[i];
                Tok nx = i + 1 < t.Count ? t[i + 1] : null;
                if (x.IsSym("(")) { depth++; sb.Append("("); continue; }
                if (x.IsSym(")"))
                {
                    string lim;
                    if (limits.TryGetValue(depth, out lim)) { sb.Append(" LIMIT " + lim); limits.Remove(depth); }
                    depth--; sb.Append(")"); continue;
                }
                if (x.Is("SELECT"))
                {
                    sb.Append(" SELECT");
                    if (nx != null && (nx.Is("ALL") || nx.Is("DISTINCT"))) { sb.Append(" " + nx.Text.ToUpperInvariant()); i++; nx = i + 1 < t.Count ? t[i + 1] : null; }
                    if (nx != null && nx.Is("TOP"))
                    {
                        i += 2;
                        if (i < t.Count && t[i].IsSym("(")) { int m = Match(t, i); limits[depth] = Translate(t.GetRange(i + 1, m - i - 1)); i = m; }
                        else limits[depth] = Translate(new List<Tok> { t[i] });
                    }
                    continue;
                }
                if (x.Is("WITH") && nx != null && nx.IsSym("(") && i + 2 < t.Count && Hints.Contains(t[i + 2].U)) { i = Match(t, i + 1); continue; }
                if (x.IsName && x.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) && nx != null && nx.IsSym(".")) { i++; continue; }
                if (x.Kind == TokKind.Word && nx != null && nx.IsSym("("))
                {
                    int m = Match(t, i + 1);
                    var args = SplitTop(t.GetRange(i + 2, m - i - 2));
                    switch (x.U)
                    {
                        // The date comes back as text in local time with milliseconds, so it is
                        // compared and sorted as a string.
                        case "GETDATE": sb.Append(" strftime('%Y-%m-%d %H:%M:%f','now','localtime')"); i = m; continue;
                        case "SCOPE_IDENTITY": sb.Append(" " + (s.ScopeIdentity == null ? "NULL" : s.ScopeIdentity.ToString())); i = m; continue;
                        case "IDENT_CURRENT": sb.Append(" " + IdentCurrent(args.Count > 0 && args[0].Count > 0 ? args[0][0].Val : "")); i = m; continue;
                        case "ISNULL": sb.Append(" IFNULL"); continue;
                        // Both become character counts that include trailing spaces. SQL Server's
                        // LEN drops trailing spaces, and DATALENGTH counts bytes, two per nvarchar
                        // character.
                        case "LEN": case "DATALENGTH": sb.Append(" LENGTH"); continue;
                        case "SUBSTRING": sb.Append(" SUBSTR"); continue;
                        case "CONVERT":
                            if (args.Count >= 2)
                            {
                                // A third style argument is dropped, and the cast follows SQLite
                                // type affinity, so CONVERT(varchar(8), d, 112) returns the date
                                // text unchanged rather than formatted.
                                sb.Append(" CAST(" + Translate(args[1]) + " AS " + string.Join(" ", args[0].Select(a => a.Name)) + ")");
                                i = m; continue;
                            }
                            break;
                    }
                }
                if (x.Kind == TokKind.Var)
                {
                    switch (x.Text.ToUpperInvariant())
                    {
                        case "@@SPID": sb.Append(" " + s.Spid); continue;
                        case "@@IDENTITY": sb.Append(" " + (s.ScopeIdentity == null ? "NULL" : s.ScopeIdentity.ToString())); continue;
                        case "@@ROWCOUNT": sb.Append(" " + s.RowCount); continue;
                        // The value is never more than 1, since nesting is not counted.
                        case "@@TRANCOUNT": sb.Append(" " + (s.InTran ? 1 : 0)); continue;
                        case "@@VERSION": sb.Append(" 'Microsoft SQL Server stand-in (SQLite)'"); continue;
                        default: throw new SqlError(137, "Must declare the scalar variable \"" + x.Text + "\".", 15);
                    }
                }
                if (x.Kind == TokKind.Param)
                {
                    string key = x.Text.Substring(1).ToLowerInvariant();
                    if (!prm.ContainsKey(key)) throw new SqlError(137, "Must declare the scalar variable \"" + x.Text + "\".", 15);
                    sb.Append(" @p_" + key); continue;
                }
                // + becomes || only beside a string literal or a string parameter. Between two
                // text columns it stays +, which SQLite evaluates as numeric addition rather than
                // concatenation.
                if (x.IsSym("+") && (IsStringy(i > 0 ? t[i - 1] : null) || IsStringy(nx))) { sb.Append(" ||"); continue; }
                if (x.Kind == TokKind.QIdent) { sb.Append(" " + Q(x.Val)); continue; }
                if (x.Kind == TokKind.Str) { sb.Append(" " + Lit(x.Val)); continue; }
                if (x.IsSym(".")) { sb.Append("."); if (nx != null) { sb.Append(nx.Kind == TokKind.QIdent ? Q(nx.Val) : nx.Text); i++; } continue; }
                if (x.IsSym(",")) { sb.Append(","); continue; }
                sb.Append(" " + x.Text);
            }
            string last;
            if (limits.TryGetValue(0, out last)) sb.Append(" LIMIT " + last);
            return sb.ToString().Trim();
        }

        bool IsStringy(Tok x)
        {
            if (x == null) return false;
            if (x.Kind == TokKind.Str) return true;
            object v;
            return x.Kind == TokKind.Param && prm.TryGetValue(x.Text.Substring(1).ToLowerInvariant(), out v) && v is string;
        }

        string IdentCurrent(string table)
        {
            if (table.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) table = table.Substring(4);
            table = table.Trim('[', ']');
            using (var c = new SqliteCommand("SELECT cur, seed FROM __identity WHERE tbl=" + Lit(table), s.Conn()))
            using (var r = c.ExecuteReader())
                if (r.Read()) return r.IsDBNull(0) ? r.GetInt64(1).ToString() : r.GetInt64(0).ToString();
            return "NULL";
        }

        public static int Match(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].IsSym("(")) d++;
                else if (t[i].IsSym(")")) { d--; if (d == 0) return i; }
            }
            throw new SqlError(102, "Incorrect syntax near '('.", 15);
        }

        public static List<List<Tok>> SplitTop(List<Tok> t)
        {
            var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
            foreach (var x in t)
            {
                if (x.IsSym("(")) d++; else if (x.IsSym(")")) d--;
                if (d == 0 && x.IsSym(",")) { r.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(x);
            }
            r.Add(cur);
            return r;
        }

        public static string Q(string name) { return "\"" + name.Replace("\"", "\"\"") + "\""; }
        public static string Lit(string v) { return "'" + v.Replace("'", "''") + "'"; }

        // ---- SQLite calls ----

        SqliteCommand Cmd(string sql, List<Tok> src)
        {
            var conn = s.Conn();
            var c = new SqliteCommand(sql, conn);
            foreach (var x in src)
            {
                if (x.Kind != TokKind.Param) continue;
                string key = x.Text.Substring(1).ToLowerInvariant();
                if (c.Parameters.Contains("@p_" + key)) continue;
                object v; prm.TryGetValue(key, out v);
                c.Parameters.Add(new SqliteParameter("@p_" + key, ToSqlite(v)));
            }
            return c;
        }

        static object ToSqlite(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is byte || v is short || v is int || v is long || v is sbyte || v is ushort || v is uint) return Convert.ToInt64(v);
            // Whole decimals become integers and all others doubles, so fractional values lose
            // decimal exactness.
            if (v is decimal) { var d = (decimal)v; return d == Math.Floor(d) && Math.Abs(d) < long.MaxValue ? (object)(long)d : (double)d; }
            if (v is float || v is double) return Convert.ToDouble(v);
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
            if (v is Guid) return v.ToString().ToUpperInvariant();
            return v;
        }

        object Scalar(string sql, List<Tok> src)
        {
            using (var c = Cmd(sql, src)) return Wrap(() => c.ExecuteScalar());
        }

        long NonQuery(string sql, List<Tok> src)
        {
            using (var c = Cmd(sql, src)) return Wrap(() => (long)c.ExecuteNonQuery());
        }

        static void Raw(string sql, SqliteConnection conn)
        {
            using (var c = new SqliteCommand(sql, conn)) Wrap(() => c.ExecuteNonQuery());
        }

        /// <summary>Maps SQLite's errors to the SQL Server numbers and texts callers see.</summary>
        public static T Wrap<T>(Func<T> f)
        {
            try { return f(); }
            catch (SqliteException e)
            {
                string m = e.Message.Replace("SQLite error", "").Trim();
                int nl = m.LastIndexOf('\n'); if (nl >= 0) m = m.Substring(nl + 1).Trim();
                if (m.StartsWith("no such table: ")) throw new SqlError(208, "Invalid object name '" + m.Substring(15) + "'.");
                if (m.StartsWith("no such column: ")) throw new SqlError(207, "Invalid column name '" + m.Substring(16) + "'.");
                if (m.StartsWith("UNIQUE constraint failed") || m.Contains("PRIMARY KEY must be unique")) throw new SqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" + m + ")", 14);
                if (m.StartsWith("NOT NULL constraint failed: ")) throw new SqlError(515, "Cannot insert the value NULL into column '" + m.Substring(m.LastIndexOf('.') + 1) + "'; column does not allow nulls. INSERT fails.");
                if (m.Contains("already exists")) throw new SqlError(2714, "There is already an object named '" + m.Split(' ').Skip(1).FirstOrDefault() + "' in the database.");
                if (m.Contains("syntax error")) throw new SqlError(102, "Incorrect syntax: " + m, 15);
                if (m.Contains("locked") || m.Contains("busy")) throw new SqlError(1222, "Lock request time out period exceeded.");
                // Any SQLite error not matched above comes back as 50000 with SQLite's own text.
                throw new SqlError(50000, m);
            }
        }
        static void Wrap(Action f) { Wrap<int>(() => { f(); return 0; }); }
    }
}
