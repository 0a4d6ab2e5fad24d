// Stand-in for Microsoft SQL Server: reads the T-SQL that the suite sends and rewrites it for
// PostgreSQL, only for the constructs the suite's statements hold: [names], dbo./db..
// prefixes, ISNULL, CONVERT(type, x[, style]), TOP (n), T-SQL type names, index and table
// options (CLUSTERED, WITH (...), ON [PRIMARY]), ALTER TABLE ... ADD a T, b T, NOCHECK
// CONSTRAINT, sp_rename, IF <condition> <statement>, CREATE/DROP PROCEDURE and EXEC, and the
// batches SqlBulkCopy sends. String "+", OBJECT_ID, GETDATE, LEN and the sys.* views are
// functions and operators that PgHelpers installs in PostgreSQL.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    internal static class TSql
    {
        public enum Kind { Sql, Skip, Use, TranCount, FmtOnly, TableCollations, InsertBulk, If, Exec, CreateProcedure, DropProcedure }

        public sealed class Statement
        {
            public Kind Kind = Kind.Sql;
            public string Text = "";
            public bool IsDdl, Counts, NoTransaction;
            public List<Statement> Body = new List<Statement>();
            public string Params = "", Body0 = "";
            public List<KeyValuePair<string, string>> Args = new List<KeyValuePair<string, string>>();
            public List<string> Identifiers = new List<string>();
            /// <summary>table.column names as a CREATE/ALTER TABLE or sp_rename writes them</summary>
            public List<string> Columns = new List<string>();
        }

        private enum T { Word, Quoted, Str, Num, Param, Sym, Space }

        private sealed class Tok
        {
            public T Type; public string Text;
            public Tok(T t, string s) { Type = t; Text = s; }
            public bool Is(string w) => Type == T.Word && Text.Equals(w, StringComparison.OrdinalIgnoreCase);
            public override string ToString() => Text;
        }

        // ---- tokens ----
        private static List<Tok> Tokens(string s)
        {
            var list = new List<Tok>();
            int i = 0;
            while (i < s.Length)
            {
                char c = s[i];
                int st = i;
                if (char.IsWhiteSpace(c)) { while (i < s.Length && char.IsWhiteSpace(s[i])) i++; list.Add(new Tok(T.Space, s.Substring(st, i - st))); }
                else if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; list.Add(new Tok(T.Space, " ")); }
                else if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? s.Length : e + 2; list.Add(new Tok(T.Space, " ")); }
                else if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\''))
                {
                    if (c != '\'') i++;
                    var sb = new StringBuilder();
                    i++;
                    while (i < s.Length) { if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    list.Add(new Tok(T.Str, sb.ToString()));
                }
                else if (c == '[') { int e = s.IndexOf(']', i); while (e >= 0 && e + 1 < s.Length && s[e + 1] == ']') e = s.IndexOf(']', e + 2); if (e < 0) e = s.Length - 1; list.Add(new Tok(T.Quoted, s.Substring(i + 1, e - i - 1).Replace("]]", "]"))); i = e + 1; }
                else if (c == '"') { int e = s.IndexOf('"', i + 1); if (e < 0) e = s.Length - 1; list.Add(new Tok(T.Quoted, s.Substring(i + 1, e - i - 1))); i = e + 1; }
                else if (c == '@') { i++; while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++; list.Add(new Tok(T.Param, s.Substring(st, i - st))); }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1]) && (list.Count == 0 || list[list.Count - 1].Type != T.Word && list[list.Count - 1].Type != T.Quoted)))
                {
                    while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '.' || s[i] == '_')) i++;
                    string n = s.Substring(st, i - st);
                    list.Add(Regex.IsMatch(n, "^[0-9.]+(e[0-9]+)?$", RegexOptions.IgnoreCase) ? new Tok(T.Num, n) : new Tok(T.Word, n));
                }
                else if (char.IsLetter(c) || c == '_' || c == '#') { while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$')) i++; list.Add(new Tok(T.Word, s.Substring(st, i - st))); }
                else if ((c == '<' || c == '>' || c == '!') && i + 1 < s.Length && (s[i + 1] == '=' || s[i + 1] == '>')) { list.Add(new Tok(T.Sym, s.Substring(i, 2))); i += 2; }
                else { list.Add(new Tok(T.Sym, c.ToString())); i++; }
            }
            return list;
        }

        private static readonly HashSet<string> Starters = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "CREATE", "ALTER", "DROP", "EXEC", "EXECUTE", "IF", "USE", "SET", "DECLARE", "INSERT", "DELETE", "UPDATE", "SELECT", "TRUNCATE", "PRINT", "GO", "COMMIT", "ROLLBACK" };

        /// <summary>Splits a batch into statements and rewrites each for PostgreSQL.</summary>
        public static List<Statement> Split(string sql)
        {
            var toks = Tokens(sql);
            var chunks = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0;
            Tok First() => cur.FirstOrDefault(t => t.Type != T.Space);
            Tok Prev() => cur.LastOrDefault(t => t.Type != T.Space);
            for (int ti = 0; ti < toks.Count; ti++)
            {
                var t = toks[ti];
                var next = toks.Skip(ti + 1).FirstOrDefault(x => x.Type != T.Space);
                if (t.Type == T.Sym && t.Text == "(") depth++;
                if (t.Type == T.Sym && t.Text == ")") depth--;
                if (t.Type == T.Sym && t.Text == ";" && depth == 0) { chunks.Add(cur); cur = new List<Tok>(); continue; }
                var f = First();
                bool opaque = f != null && f.Is("CREATE") && cur.Any(x => x.Is("PROCEDURE") || x.Is("PROC") || x.Is("FUNCTION") || x.Is("VIEW") || x.Is("TRIGGER"));
                if (depth == 0 && t.Type == T.Word && Starters.Contains(t.Text) && f != null && !opaque && !(t.Is("ALTER") && next != null && next.Is("COLUMN")) && StartsHere(t, f, Prev(), cur))
                {
                    chunks.Add(cur); cur = new List<Tok>();
                }
                cur.Add(t);
            }
            chunks.Add(cur);

            var result = new List<Statement>();
            bool fmtOnly = false;
            Statement pendingIf = null;
            foreach (var ch in chunks)
            {
                var c = ch.Where(x => x.Type != T.Space).ToList();
                if (c.Count == 0) continue;
                // GO chunks are dropped here. SQL Server itself does not accept GO: it is a batch
                // separator that client tools such as sqlcmd strip out, and the server gives a
                // syntax error if it reaches it.
                if (c[0].Is("GO") || c[0].Is("BEGIN") && c.Count == 1 || c[0].Is("END") || c[0].Is("ELSE")) continue;
                if (c[0].Is("SET") && c.Count > 2 && c[1].Is("FMTONLY")) { fmtOnly = c[2].Is("ON"); continue; }
                var st = Rewrite(ch, c, fmtOnly);
                if (pendingIf != null) { pendingIf.Body.Add(st); pendingIf = null; continue; }
                if (st.Kind == Kind.If) pendingIf = st;
                result.Add(st);
            }
            return result;
        }

        private static bool StartsHere(Tok t, Tok first, Tok prev, List<Tok> cur)
        {
            if (prev != null && (prev.Is("ON") && (t.Is("DELETE") || t.Is("UPDATE")) || prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("BEGIN") && !t.Is("END"))) return false;
            if (t.Is("SET") && (first.Is("UPDATE") || prev.Is("ALTER") || prev.Is("SET") || cur.Any(x => x.Is("ALTER")) && cur.Any(x => x.Is("COLUMN") || x.Is("DATABASE")))) return false;
            if (t.Is("SELECT") && (first.Is("INSERT") || first.Is("IF") || first.Is("CREATE") && cur.Any(x => x.Is("VIEW")))) return false;
            if (t.Is("DROP") && first.Is("ALTER")) return false;
            if (t.Is("IF") && prev != null && (prev.Is("TABLE") || prev.Is("DATABASE") || prev.Is("INDEX") || prev.Is("VIEW") || prev.Is("PROCEDURE") || prev.Is("PROC") || prev.Is("COLUMN") || prev.Is("CONSTRAINT"))) return false;
            if (t.Is("EXEC") && first.Is("INSERT")) return false;
            if (first.Is("BEGIN") && (t.Is("TRAN") || t.Is("TRANSACTION"))) return false;
            return true;
        }

        // ---- one statement ----
        private static Statement Rewrite(List<Tok> all, List<Tok> c, bool fmtOnly)
        {
            var st = new Statement();
            st.Identifiers = c.Where(x => x.Type == T.Word || x.Type == T.Quoted).Select(x => x.Text).ToList();
            string w0 = c[0].Text.ToUpperInvariant(), w1 = c.Count > 1 ? c[1].Text.ToUpperInvariant() : "";

            // SET, PRINT, DECLARE, BEGIN, COMMIT and ROLLBACK get Kind.Skip and no Text, so
            // nothing is rewritten for them. SQL Server acts on each one: it changes options,
            // sends a message, declares variables or starts and ends transactions.
            if (w0 == "SET" || w0 == "PRINT" || w0 == "DECLARE" || (w0 == "BEGIN" || w0 == "COMMIT" || w0 == "ROLLBACK")) { st.Kind = Kind.Skip; return st; }
            if (w0 == "USE") { st.Kind = Kind.Use; st.Text = c[1].Text; return st; }
            if (w0 == "SELECT" && c.Count == 2 && c[1].Text.Equals("@@trancount", StringComparison.OrdinalIgnoreCase)) { st.Kind = Kind.TranCount; return st; }
            // SQL Server under SET FMTONLY ON returns only the result's column metadata for the
            // real query. Here the statement is cut to its tokens from the fourth on, so SELECT *
            // FROM [T] yields just T.
            if (w0 == "SELECT" && fmtOnly) { st.Kind = Kind.FmtOnly; st.Text = Emit(Expressions(c.Skip(3).ToList())); return st; }
            if ((w0 == "EXEC" || w0 == "EXECUTE") && c.Any(x => x.Text.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase))) { st.Kind = Kind.TableCollations; return st; }
            if (w0 == "INSERT" && w1 == "BULK")
            {
                int open = c.FindIndex(x => x.Text == "(");
                st.Kind = Kind.InsertBulk; st.Text = Emit(Expressions(c.Skip(2).Take((open < 0 ? c.Count : open) - 2).ToList())); return st;
            }
            if (w0 == "IF")
            {
                st.Kind = Kind.If; st.Text = Emit(Expressions(c.Skip(1).ToList())); return st;
            }
            if (w0 == "EXEC" || w0 == "EXECUTE")
            {
                var name = c[1].Text;
                var args = SplitTop(c.Skip(2).ToList());
                if (name.Equals("sp_rename", StringComparison.OrdinalIgnoreCase))
                {
                    string from = args[0].Last().Text, to = args[1].Last().Text;
                    bool column = args.Count > 2 && args[2].Last().Text.Equals("COLUMN", StringComparison.OrdinalIgnoreCase);
                    var parts = from.Split('.').Select(p => p.Trim('[', ']')).ToList();
                    if (parts.Count > 1 && parts[0].Equals("dbo", StringComparison.OrdinalIgnoreCase) && (!column || parts.Count > 2)) parts.RemoveAt(0);
                    st.Text = column
                        ? "ALTER TABLE " + Ident(parts[0]) + " RENAME COLUMN " + Ident(parts[1]) + " TO " + Ident(to)
                        : "ALTER TABLE " + Ident(parts[0]) + " RENAME TO " + Ident(to);
                    st.IsDdl = true; st.Identifiers.Add(to);
                    if (column) st.Columns.Add(parts[0] + "." + to);
                    return st;
                }
                st.Kind = Kind.Exec; st.Text = LastPart(c.Skip(1).TakeWhile((x, i) => i == 0 || x.Text == "." || x.Type == T.Word || x.Type == T.Quoted).ToList());
                foreach (var a in args)
                {
                    if (a.Count == 0) continue;
                    bool named = a.Count >= 3 && a[0].Type == T.Param && a[1].Text == "=";
                    var v = named ? a.Skip(2).ToList() : a;
                    string val = v.Count == 1 && v[0].Type == T.Str ? "'" + v[0].Text : Emit(v).Trim();
                    st.Args.Add(new KeyValuePair<string, string>(named ? a[0].Text : null, val));
                }
                return st;
            }
            if (w0 == "CREATE" && (w1 == "PROCEDURE" || w1 == "PROC"))
            {
                int asAt = c.FindIndex(2, x => x.Is("AS"));
                st.Kind = Kind.CreateProcedure;
                st.Text = LastPart(c.Skip(2).TakeWhile(x => x.Type != T.Param && !x.Is("AS") && x.Text != "(").ToList());
                int parStart = c.FindIndex(2, x => x.Type == T.Param);
                st.Params = parStart >= 0 && parStart < asAt ? Raw(c.Skip(parStart).Take(asAt - parStart)) : "";
                // the body as written (after AS), from the original tokens
                int allAs = all.IndexOf(c[asAt]);
                st.Body0 = Raw(all.Skip(allAs + 1)).Trim();
                return st;
            }
            if (w0 == "DROP" && (w1 == "PROCEDURE" || w1 == "PROC"))
            {
                st.Kind = Kind.DropProcedure; st.Text = LastPart(c.Skip(2).ToList()); return st;
            }
            // Only the database name is kept, so any file, size or collation options are dropped.
            // SQL Server applies those options.
            if (w0 == "CREATE" && w1 == "DATABASE") { st.NoTransaction = true; st.Text = "CREATE DATABASE " + Ident(c[2].Text); return st; }

            st.IsDdl = w0 == "CREATE" || w0 == "ALTER";
            st.Counts = w0 == "INSERT" || w0 == "UPDATE" || w0 == "DELETE";
            if (w0 == "CREATE" && w1 == "TABLE" || w0 == "ALTER" && w1 == "TABLE" && c.Count > 3 && c[3].Is("ADD")) st.Columns = DefinedColumns(c);
            var toks = Expressions(c);
            if (w0 == "CREATE" && (w1 == "TABLE" || c.Take(4).Any(x => x.Is("INDEX")))) toks = TableOptions(toks);
            if (w0 == "ALTER" && w1 == "TABLE") toks = AlterTable(toks);
            st.Text = Emit(toks);
            return st;
        }

        /// <summary>Names, functions, types and TOP, for any statement.</summary>
        private static List<Tok> Expressions(List<Tok> c)
        {
            var o = new List<Tok>();
            string limit = null;
            for (int i = 0; i < c.Count; i++)
            {
                var t = c[i];
                // multi-part names: [db].[dbo].[T], db..T, dbo.T -> T; sys.X stays
                if ((t.Type == T.Word || t.Type == T.Quoted) && i + 1 < c.Count && c[i + 1].Text == ".")
                {
                    int j = i; var parts = new List<Tok> { c[j] };
                    while (j + 2 < c.Count && c[j + 1].Text == "." && (c[j + 2].Type == T.Word || c[j + 2].Type == T.Quoted || c[j + 2].Text == ".")) { if (c[j + 2].Text == ".") { parts.Add(null); j += 1; } else { parts.Add(c[j + 2]); j += 2; } }
                    if (parts.Count >= 2 && (parts[parts.Count - 2] == null || parts[parts.Count - 2].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)))
                    {
                        o.Add(new Tok(T.Quoted, parts.Last().Text)); i = j; continue;
                    }
                }
                // INFORMATION_SCHEMA.X: views that compare names as SQL Server does, case-insensitively
                if (t.Is("INFORMATION_SCHEMA") && i + 2 < c.Count && c[i + 1].Text == ".")
                {
                    o.Add(new Tok(T.Word, "standin_information_schema")); o.Add(c[i + 1]); o.Add(c[i + 2]); i += 2; continue;
                }
                // COUNT is int in SQL Server (callers unbox it as int), bigint in PostgreSQL
                if (t.Is("COUNT") && i + 1 < c.Count && c[i + 1].Text == "(")
                {
                    int close = Close(c, i + 1);
                    o.AddRange(Tokens("CAST(COUNT(")); o.AddRange(Expressions(c.Skip(i + 2).Take(close - i - 2).ToList())); o.AddRange(Tokens(") AS INTEGER)"));
                    i = close;
                    continue;
                }
                if (t.Type == T.Quoted) { o.Add(t); continue; }
                // The name is swapped, but the two functions type their results differently. SQL
                // Server's ISNULL takes the type of its first argument, while COALESCE uses data
                // type precedence, so ISNULL(shortcol, 'longer text') truncates on SQL Server but
                // not after the rewrite.
                if (t.Is("ISNULL")) { o.Add(new Tok(T.Word, "COALESCE")); continue; }
                if (t.Is("TOP") && i > 0 && (c[i - 1].Is("SELECT") || c[i - 1].Is("DISTINCT")))
                {
                    if (c[i + 1].Text == "(") { limit = c[i + 2].Text; i += 3; } else { limit = c[i + 1].Text; i += 1; }
                    continue;
                }
                if (t.Is("CONVERT") && i + 1 < c.Count && c[i + 1].Text == "(")
                {
                    int close = Close(c, i + 1);
                    var args = SplitTop(c.Skip(i + 2).Take(close - i - 2).ToList());
                    var type = Types(args[0]);
                    var expr = Expressions(args[1]);
                    string style = args.Count > 2 ? args[2][0].Text : null;
                    // Only styles 104, 103, 112, 23 and 120 get a format. Any other style falls to
                    // a plain CAST with the style ignored, whereas SQL Server honours its full set
                    // of CONVERT styles.
                    string fmt = style == "104" ? "DD.MM.YYYY" : style == "103" ? "DD/MM/YYYY" : style == "112" ? "YYYYMMDD" : style == "23" ? "YYYY-MM-DD" : style == "120" ? "YYYY-MM-DD HH24:MI:SS" : null;
                    bool toText = args[0][0].Text.IndexOf("char", StringComparison.OrdinalIgnoreCase) >= 0;
                    if (fmt != null && toText) o.AddRange(Tokens("to_char(" + Emit(expr) + ", '" + fmt + "')::" + Emit(type)));
                    else if (fmt != null) o.AddRange(Tokens("CAST(to_timestamp(" + Emit(expr) + ", '" + fmt + "') AS " + Emit(type) + ")"));
                    else o.AddRange(Tokens("CAST(" + Emit(expr) + " AS " + Emit(type) + ")"));
                    i = close;
                    continue;
                }
                if (t.Is("CAST") && i + 1 < c.Count && c[i + 1].Text == "(")
                {
                    int close = Close(c, i + 1);
                    int asAt = -1, d = 0;
                    for (int k = i + 2; k < close; k++) { if (c[k].Text == "(") d++; if (c[k].Text == ")") d--; if (d == 0 && c[k].Is("AS")) asAt = k; }
                    if (asAt > 0)
                    {
                        o.AddRange(Tokens("CAST(")); o.AddRange(Expressions(c.Skip(i + 2).Take(asAt - i - 2).ToList()));
                        o.AddRange(Tokens(" AS ")); o.AddRange(Types(c.Skip(asAt + 1).Take(close - asAt - 1).ToList())); o.Add(new Tok(T.Sym, ")"));
                        i = close;
                        continue;
                    }
                }
                o.Add(t);
            }
            // The LIMIT from TOP is appended once at the very end of the rewritten text. SQL
            // Server applies TOP to the SELECT it stands in.
            if (limit != null) { o.Add(new Tok(T.Word, "LIMIT")); o.Add(new Tok(T.Num, limit)); }
            return o;
        }

        private static readonly Dictionary<string, string> TypeMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "NVARCHAR", "VARCHAR" }, { "NCHAR", "CHAR" }, { "NTEXT", "TEXT" }, { "DATETIME2", "DATETIME2" },
            { "BIT", "BOOLEAN" }, { "FLOAT", "DOUBLE PRECISION" },
            { "UNIQUEIDENTIFIER", "UUID" }, { "IMAGE", "BYTEA" }, { "VARBINARY", "BYTEA" }, { "MONEY", "NUMERIC(19,4)" }, { "SYSNAME", "VARCHAR(128)" },
        };

        /// <summary>T-SQL type names in a column definition or CAST target.</summary>
        private static List<Tok> Types(List<Tok> c)
        {
            var o = new List<Tok>();
            for (int i = 0; i < c.Count; i++)
            {
                var t = c[i];
                if (t.Type == T.Word && i + 3 < c.Count && c[i + 1].Text == "(" && c[i + 2].Is("MAX") && (t.Text.EndsWith("char", StringComparison.OrdinalIgnoreCase) || t.Is("VARBINARY")))
                {
                    o.Add(new Tok(T.Word, t.Is("VARBINARY") ? "BYTEA" : "TEXT")); i += 3; continue;
                }
                if (t.Type == T.Word && TypeMap.TryGetValue(t.Text, out string pg))
                {
                    bool sized = i + 1 < c.Count && c[i + 1].Text == "(";
                    // The size of DATETIME2(n), VARBINARY(n) and FLOAT(n) is discarded here, so
                    // fractional-second precision and length limits that SQL Server enforces are
                    // lost.
                    if ((t.Is("DATETIME2") || t.Is("VARBINARY") || t.Is("FLOAT")) && sized) { int cl = Close(c, i + 1); i = cl; }
                    o.Add(new Tok(T.Word, pg));
                    continue;
                }
                if (t.Type == T.Quoted && TypeMap.TryGetValue(t.Text, out pg)) { o.Add(new Tok(T.Word, pg)); continue; }
                if (t.Type == T.Quoted && Regex.IsMatch(t.Text, "^(int|bigint|smallint|varchar|char|decimal|numeric|date|real|text|time)$", RegexOptions.IgnoreCase)) { o.Add(new Tok(T.Word, t.Text)); continue; }
                o.Add(t);
            }
            return o;
        }

        /// <summary>CREATE TABLE / CREATE INDEX: types, and SQL Server's storage options dropped.</summary>
        private static List<Tok> TableOptions(List<Tok> c)
        {
            c = Types(c);
            var o = new List<Tok>();
            for (int i = 0; i < c.Count; i++)
            {
                var t = c[i];
                // CLUSTERED and NONCLUSTERED are dropped, as are WITH (...) options, ON [PRIMARY],
                // and ASC/DESC outside CREATE INDEX. SQL Server uses these for physical layout and
                // key order.
                if (t.Is("CLUSTERED") || t.Is("NONCLUSTERED")) continue;
                if ((t.Is("ASC") || t.Is("DESC")) && o.Count > 0 && !o.Take(3).Any(x => x.Is("INDEX"))) continue;
                if (t.Is("WITH") && i + 1 < c.Count && c[i + 1].Text == "(") { i = Close(c, i + 1); continue; }
                if ((t.Is("ON") || t.Is("TEXTIMAGE_ON")) && i + 1 < c.Count && c[i + 1].Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) && c[i + 1].Type == T.Quoted) { i++; continue; }
                // IDENTITY(seed, increment) loses both numbers, so numbering starts at 1 with step
                // 1. BY DEFAULT also accepts explicit values, whereas SQL Server honours the seed
                // and increment and rejects explicit values unless IDENTITY_INSERT is ON.
                if (t.Is("IDENTITY")) { if (i + 1 < c.Count && c[i + 1].Text == "(") i = Close(c, i + 1); o.AddRange(Tokens("GENERATED BY DEFAULT AS IDENTITY")); continue; }
                o.Add(t);
            }
            // index names are per table in SQL Server, per schema in PostgreSQL
            int ix = o.FindIndex(x => x.Is("INDEX"));
            if (ix >= 0 && ix + 3 < o.Count && o[ix + 2].Is("ON"))
                o[ix + 1] = new Tok(T.Quoted, o[ix + 1].Text + "_" + o[ix + 3].Text);
            return o;
        }

        /// <summary>ALTER TABLE: ADD a T, b T; DROP COLUMN a, b; NOCHECK/CHECK CONSTRAINT; ALTER COLUMN.</summary>
        private static List<Tok> AlterTable(List<Tok> c)
        {
            int at = 3; // ALTER TABLE name <action>
            if (at >= c.Count) return c;
            var head = c.Take(at).ToList();
            var rest = c.Skip(at).ToList();
            // NOCHECK and CHECK CONSTRAINT ignore the constraint names listed. They become DISABLE
            // or ENABLE TRIGGER ALL, which in PostgreSQL switches every trigger on the table,
            // foreign key triggers included. SQL Server changes only the named constraints.
            if (rest[0].Is("NOCHECK") || rest[0].Is("CHECK") || rest[0].Is("WITH") && rest.Count > 1 && rest[1].Is("NOCHECK") && rest.Count > 2 && (rest[2].Is("CHECK") || rest[2].Is("NOCHECK")))
                return head.Concat(Tokens(rest[0].Is("CHECK") || rest.Count > 2 && rest[2].Is("CHECK") ? " ENABLE TRIGGER ALL" : " DISABLE TRIGGER ALL")).ToList();
            if (rest[0].Is("WITH") && rest.Count > 1 && (rest[1].Is("NOCHECK") || rest[1].Is("CHECK"))) rest = rest.Skip(2).ToList();
            if (rest[0].Is("ADD") || rest[0].Is("DROP") && rest.Count > 1 && rest[1].Is("COLUMN"))
            {
                bool drop = rest[0].Is("DROP");
                var items = SplitTop(rest.Skip(drop ? 2 : 1).ToList());
                var o = new List<Tok>(head);
                for (int k = 0; k < items.Count; k++)
                {
                    if (k > 0) o.Add(new Tok(T.Sym, ","));
                    o.AddRange(Tokens(drop ? " DROP COLUMN " : " ADD "));
                    o.AddRange(TableOptions(items[k]));
                }
                return o;
            }
            if (rest[0].Is("ALTER") && rest.Count > 3 && rest[1].Is("COLUMN"))
            {
                var col = rest[2];
                var def = Types(rest.Skip(3).ToList());
                bool notNull = def.Count >= 2 && def[def.Count - 1].Is("NULL") && def[def.Count - 2].Is("NOT");
                bool nullable = !notNull && def.Count >= 1 && def[def.Count - 1].Is("NULL");
                var type = def.Take(def.Count - (notNull ? 2 : nullable ? 1 : 0)).ToList();
                var o = new List<Tok>(head);
                o.AddRange(Tokens(" ALTER COLUMN ")); o.Add(col); o.AddRange(Tokens(" TYPE ")); o.AddRange(type);
                o.AddRange(Tokens(" USING ")); o.Add(col); o.AddRange(Tokens("::")); o.AddRange(type);
                if (notNull || nullable) { o.AddRange(Tokens(", ALTER COLUMN ")); o.Add(col); o.AddRange(Tokens(notNull ? " SET NOT NULL" : " DROP NOT NULL")); }
                return o;
            }
            return head.Concat(TableOptions(rest)).ToList();
        }

        /// <summary>table.column for each column that CREATE TABLE t (...) or ALTER TABLE t ADD ... defines.</summary>
        private static List<string> DefinedColumns(List<Tok> c)
        {
            var names = new List<string>();
            bool create = c[0].Is("CREATE");
            int open = create ? c.FindIndex(x => x.Text == "(" && x.Type == T.Sym) : 3;
            if (open < 0) return names;
            string table = LastPart(c.Skip(2).Take(open - 2).ToList());
            var body = create ? c.Skip(open + 1).Take(Close(c, open) - open - 1).ToList() : c.Skip(4).ToList();
            foreach (var item in SplitTop(body))
            {
                var first = item.FirstOrDefault();
                if (first == null || first.Type != T.Word && first.Type != T.Quoted) continue;
                if (first.Type == T.Word && Regex.IsMatch(first.Text, "^(CONSTRAINT|PRIMARY|FOREIGN|UNIQUE|CHECK|INDEX)$", RegexOptions.IgnoreCase)) continue;
                names.Add(table + "." + first.Text);
            }
            return names;
        }

        // ---- helpers ----
        private static int Close(List<Tok> c, int open)
        {
            int d = 0;
            for (int k = open; k < c.Count; k++) { if (c[k].Text == "(" && c[k].Type == T.Sym) d++; if (c[k].Text == ")" && c[k].Type == T.Sym && --d == 0) return k; }
            return c.Count - 1;
        }

        private static List<List<Tok>> SplitTop(List<Tok> c)
        {
            var r = new List<List<Tok>> { new List<Tok>() };
            int d = 0;
            foreach (var t in c)
            {
                if (t.Type == T.Sym && t.Text == "(") d++;
                if (t.Type == T.Sym && t.Text == ")") d--;
                if (d == 0 && t.Type == T.Sym && t.Text == ",") { r.Add(new List<Tok>()); continue; }
                r[r.Count - 1].Add(t);
            }
            return r;
        }

        private static string LastPart(List<Tok> c) => c.Where(x => x.Type == T.Word || x.Type == T.Quoted).Select(x => x.Text).LastOrDefault() ?? "";

        /// <summary>A PostgreSQL identifier for a SQL Server name (case-insensitive: folded to lower case).</summary>
        public static string Ident(string name)
        {
            // Names are folded to lower case, so a table created as Orders comes back as orders in
            // catalog queries. SQL Server keeps the case as written and compares names
            // case-insensitively under its default collation.
            string n = name.ToLowerInvariant();
            return Regex.IsMatch(n, "^[a-z_][a-z0-9_]*$") && !Reserved.Contains(n) ? n : "\"" + n.Replace("\"", "\"\"") + "\"";
        }

        private static readonly HashSet<string> Reserved = new HashSet<string> { "user", "order", "group", "table", "select", "from", "where", "primary", "default", "check", "column", "end", "limit", "offset", "desc", "asc", "all", "and", "or", "not", "to", "as", "in", "is", "on", "references", "unique", "when", "then", "case", "else", "both", "leading", "trailing", "analyse", "analyze", "array", "collate", "constraint", "create", "current_date", "current_time", "current_user", "distinct", "do", "for", "foreign", "grant", "having", "into", "lateral", "null", "only", "placing", "returning", "some", "symmetric", "true", "false", "union", "using", "variadic", "window", "with" };

        private static string Emit(List<Tok> c)
        {
            var sb = new StringBuilder();
            Tok prev = null;
            foreach (var t in c)
            {
                if (t.Type == T.Space) { if (sb.Length > 0) sb.Append(' '); prev = null; continue; }
                if (prev != null && NeedsSpace(prev, t)) sb.Append(' ');
                switch (t.Type)
                {
                    case T.Quoted: sb.Append(Ident(t.Text)); break;
                    case T.Str: sb.Append('\'').Append(t.Text.Replace("'", "''")).Append('\''); break;
                    default: sb.Append(t.Text); break;
                }
                prev = t;
            }
            return sb.ToString().Trim();
        }

        private static bool NeedsSpace(Tok a, Tok b)
        {
            if (a.Type == T.Sym && (a.Text == "." || a.Text == "(" || a.Text == ":")) return false;
            if (b.Type == T.Sym && (b.Text == "." || b.Text == ")" || b.Text == "," || b.Text == ":" || b.Text == "(" && (a.Type == T.Word || a.Type == T.Quoted))) return false;
            return true;
        }

        private static string Raw(IEnumerable<Tok> c)
        {
            var sb = new StringBuilder();
            foreach (var t in c)
                sb.Append(t.Type == T.Quoted ? "[" + t.Text + "]" : t.Type == T.Str ? "'" + t.Text.Replace("'", "''") + "'" : t.Text);
            return sb.ToString();
        }

        /// <summary>The parameter names of a procedure's declaration "@a type, @b type".</summary>
        public static List<string> ProcedureParams(string decl) => Tokens(decl).Where(t => t.Type == T.Param).Select(t => t.Text).ToList();

        /// <summary>A literal argument of EXEC as a value.</summary>
        public static object Literal(string a)
        {
            if (a.StartsWith("'")) return a.Substring(1);
            if (a.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return DBNull.Value;
            // Any argument that is not a string or NULL goes through decimal.Parse, so 5 yields
            // decimal 5 where SQL Server types it int. A token such as DEFAULT or an @variable
            // throws FormatException instead of being resolved.
            return decimal.Parse(a, CultureInfo.InvariantCulture);
        }
    }
}
