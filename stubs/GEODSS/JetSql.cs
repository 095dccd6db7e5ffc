// Stand-in for the Jet engine's SQL dialect, used by MyDBUtils: it rewrites Jet SQL into SQLite
// SQL with a few token rules and registers Jet's functions on the connections. The rules:
//   Table IN 'file'           the file is attached (once per connection) and the name qualified
//   [f#csv] IN '' 'text;database=dir\'   the text driver: dir\f.csv is read into a temporary table
//   CREATE PROC n AS q        the Jet text q is kept in the table JetSavedQueries; a later query
//                             naming n gets WITH n AS (q), q's own IN parts resolved at that time
//   DROP PROC n               removes it (an error when there is none)
//   SELECT ... INTO t         creates t with the selected columns' declared types, then INSERT ... SELECT
//   TRANSFORM f(x) SELECT ... PIVOT p   one f(CASE WHEN p = value THEN x END) column per value of p
//   #date#                    'yyyy-MM-dd HH:mm:ss', the text Mono.Data.Sqlite stores a DateTime as
//   a & b                     a || b
//   [name], 0100_name         "name", "0100_name"
//   LIKE 'a_*?'               LIKE 'a\_%_' ESCAPE '\' (Jet's wildcards; % and _ stay wildcards in a
//                             pattern without * or ?)
//   LIKE 'a[_]%'              LIKE 'a\_%' ESCAPE '\' ([_], [%]: the plain character)
//   UPDATE t SET t.c = ...    UPDATE t SET c = ...
//   x AS A, [A]*2 AS B        x AS A, (x)*2 AS B (SQLite's select items cannot use each other's alias)
//   IsNull( Left(             JetIsNull( JetLeft( (ISNULL and LEFT are SQLite keywords)
// Functions: Year, Month, Day, JetLeft, InStr (text compare), Format (VB date codes), JetIsNull; IIf,
// Abs and Round are SQLite's own.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Melvorix.GEODSS.ANNGeoInputs
{
    internal static class JetSql
    {
        private const string SavedTable = "JetSavedQueries";
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private static readonly Regex CreateProc = new Regex(@"^\s*CREATE\s+PROC(?:EDURE)?\s+(\[[^\]]+\]|\S+)\s+AS\s+(.*?)[\s;]*$",
                                                             RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex DropProc = new Regex(@"^\s*DROP\s+PROC(?:EDURE)?\s+(\[[^\]]+\]|[^\s;]+)[\s;]*$", RegexOptions.IgnoreCase);

        static JetSql()
        {
            foreach (Type f in new[] { typeof(YearFn), typeof(MonthFn), typeof(DayFn), typeof(LeftFn), typeof(InStrFn), typeof(FormatFn), typeof(IsNullFn) })
                SqliteFunction.RegisterFunction(f);
        }

        /// <summary>Jet paths are Windows paths; on Unix their backslashes become slashes (SQLite opens
        /// files itself, past MONO_IOMAP).</summary>
        internal static string NativePath(string path) => Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;

        internal static SqliteConnection Open(string file, bool readOnly)
        {
            file = NativePath(file);
            if (!File.Exists(file)) throw new FileNotFoundException("Could not find file '" + file + "'.", file);
            var cn = new SqliteConnection("Data Source=" + file + (readOnly ? ";Read Only=True" : ""));
            cn.Open();
            return cn;
        }

        internal static int Exec(SqliteConnection cn, string sql, params object[] values)
        {
            using (var cmd = new SqliteCommand(sql, cn))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteNonQuery();
            }
        }

        internal static bool Exists(SqliteConnection cn, string name) =>
            Convert.ToInt64(new SqliteCommand("SELECT count(*) FROM sqlite_master WHERE type IN ('table', 'view') AND name = @p0 COLLATE NOCASE", cn)
                { Parameters = { new SqliteParameter("@p0", name) } }.ExecuteScalar()) > 0;

        internal static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

        /// <summary>CREATE PROC and DROP PROC: Jet's saved queries. False for any other statement.</summary>
        internal static bool SavedQuery(SqliteConnection cn, string sql)
        {
            Match m = CreateProc.Match(sql);
            if (m.Success)
            {
                Exec(cn, "CREATE TABLE IF NOT EXISTS " + SavedTable + " (Name TEXT PRIMARY KEY COLLATE NOCASE, Definition TEXT)");
                Exec(cn, "INSERT INTO " + SavedTable + " (Name, Definition) VALUES (@p0, @p1)", m.Groups[1].Value.Trim('[', ']'), m.Groups[2].Value);
                return true;
            }
            m = DropProc.Match(sql);
            if (!m.Success) return false;
            string name = m.Groups[1].Value.Trim('[', ']');
            if (!Exists(cn, SavedTable) || Exec(cn, "DELETE FROM " + SavedTable + " WHERE Name = @p0", name) == 0)
                throw new InvalidOperationException("The saved query '" + name + "' does not exist.");
            return true;
        }

        /// <summary>Sets the command to the SQLite form of the Jet statement (cmd.Connection is used
        /// for the files it attaches, the text files it reads and the crosstab's column values).</summary>
        internal static void Prepare(SqliteCommand cmd, string sql)
        {
            SqliteConnection cn = cmd.Connection;
            var saved = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (Exists(cn, SavedTable))
                using (var rd = new SqliteCommand("SELECT Name, Definition FROM " + SavedTable, cn).ExecuteReader())
                    while (rd.Read()) saved[rd.GetString(0)] = rd.GetString(1);
            var with = new List<string>();
            List<Tok> t = Rewrite(cn, sql, saved, with, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
            string prefix = with.Count > 0 ? "WITH " + string.Join(", ", with) + " " : "";

            int into = Is(t[0], "SELECT") ? Top(t, "INTO") : -1;
            if (into > 0 && into < Top(t, "FROM"))
            {
                string target = Out(t[into + 1]);
                t.RemoveRange(into, 2);
                string select = prefix + Join(t);
                string columns;
                using (var rd = new SqliteCommand(select, cn).ExecuteReader())
                    columns = string.Join(", ", Enumerable.Range(0, rd.FieldCount).Select(i => Quote(rd.GetName(i)) + " " + rd.GetDataTypeName(i)));
                Exec(cn, "CREATE TABLE " + target + " (" + columns + ")");
                cmd.CommandText = prefix + "INSERT INTO " + target + " " + Join(t);
            }
            else if (Is(t[0], "TRANSFORM"))
            {
                int close = Matching(t, 2), select = Top(t, "SELECT"), from = Top(t, "FROM"), group = Top(t, "GROUP"), pivot = Top(t, "PIVOT");
                string func = t[1].Text, value = Join(t.GetRange(3, close - 3)), key = Join(t.GetRange(pivot + 1, t.Count - pivot - 1));
                var sb = new StringBuilder(prefix + Join(t.GetRange(select, from - select)));
                using (var rd = new SqliteCommand(prefix + "SELECT DISTINCT " + key + Join(t.GetRange(from, group - from)) + " ORDER BY 1", cn).ExecuteReader())
                    for (int n = 0; rd.Read(); n++)
                    {
                        if (rd.IsDBNull(0)) continue;
                        sb.Append(", " + func + "(CASE WHEN " + key + " = @v" + n + " THEN " + value + " END) AS " + Quote(Convert.ToString(rd.GetValue(0), Inv)));
                        cmd.Parameters.AddWithValue("@v" + n, rd.GetValue(0));
                    }
                cmd.CommandText = sb + Join(t.GetRange(from, pivot - from));
            }
            else cmd.CommandText = prefix + Join(t);
        }

        private class Tok
        {
            public string Ws = "", Text;
            public char Kind; // w word or number, q [name], s string, d #date#, p punctuation, r SQLite text
            public Tok Copy() => (Tok)MemberwiseClone();
        }

        private static List<Tok> Rewrite(SqliteConnection cn, string sql, Dictionary<string, string> saved, List<string> with, HashSet<string> done)
        {
            List<Tok> t = Tokenize(sql.Trim().TrimEnd(';'));
            for (int k = 0; k < t.Count; k++)
            {
                Tok x = t[k];
                if (x.Kind == 'd') { x.Kind = 's'; x.Text = JetDate(x.Text); }
                else if (x.Text == "&") x.Text = "||";
                else if (Is(x, "LIKE") && k + 1 < t.Count && t[k + 1].Kind == 's' && t[k + 1].Text.IndexOfAny(new[] { '*', '?', '[' }) >= 0)
                {   // a pattern with Jet's own wildcards (ANSI-89), where % and _ are plain characters, or with [_] or [%]
                    string p = t[k + 1].Text.IndexOfAny(new[] { '*', '?' }) >= 0 ? Regex.Replace(t[k + 1].Text, @"[\\%_]", @"\$0").Replace('*', '%').Replace('?', '_')
                                                                          : t[k + 1].Text.Replace(@"\", @"\\");
                    p = Regex.Replace(p, @"\[\\?([\\%_])\]", @"\$1");
                    t[k + 1].Kind = 'r';
                    t[k + 1].Text = "'" + p.Replace("'", "''") + "' ESCAPE '\\'";
                }
                else if ((Is(x, "IsNull") || Is(x, "Left")) && k + 1 < t.Count && t[k + 1].Text == "(") x.Text = "Jet" + x.Text;
                else if (Is(x, "IN") && k > 0 && (t[k - 1].Kind == 'w' || t[k - 1].Kind == 'q') && k + 1 < t.Count && t[k + 1].Kind == 's')
                {
                    bool text = t[k + 1].Text == "" && k + 2 < t.Count && t[k + 2].Kind == 's';
                    Tok table = t[k - 1];
                    table.Text = text ? ImportText(cn, table.Text, t[k + 2].Text) : Attach(cn, t[k + 1].Text) + "." + Quote(table.Text);
                    table.Kind = 'r';
                    t.RemoveRange(k, text ? 3 : 2);
                    k--;
                }
            }
            if (t.Count > 1 && Is(t[0], "UPDATE"))
                for (int k = 2; k + 2 < t.Count; k++)
                    if (t[k].Text.Equals(t[1].Text, StringComparison.OrdinalIgnoreCase) && t[k + 1].Text == "." && t[k - 1].Text != ".")
                    {
                        t[k + 2].Ws = t[k].Ws;
                        t.RemoveRange(k, 2);
                    }
            InlineAliases(t);
            for (int k = 0; k < t.Count; k++)
            {
                string name = t[k].Text;
                if ((t[k].Kind == 'w' || t[k].Kind == 'q') && saved.ContainsKey(name) && (k == 0 || t[k - 1].Text != ".") && done.Add(name))
                    with.Add(Quote(name) + " AS (" + Join(Rewrite(cn, saved[name], saved, with, done)) + ")");
            }
            return t;
        }

        /// <summary>Jet lets a select item use an earlier item's alias (x AS A, [A]*2 AS B); SQLite
        /// does not, so the alias is replaced by that item's expression.</summary>
        private static void InlineAliases(List<Tok> t)
        {
            for (int s = 0; s < t.Count; s++)
            {
                if (!Is(t[s], "SELECT")) continue;
                var aliases = new Dictionary<string, List<Tok>>(StringComparer.OrdinalIgnoreCase);
                int depth = 0, start = s + 1;
                for (int k = s + 1; k < t.Count; k++)
                {
                    Tok x = t[k];
                    if (x.Text == "(") depth++;
                    else if (x.Text == ")" && depth-- == 0) break;
                    else if (depth == 0 && (x.Text == "," || Is(x, "FROM") || Is(x, "INTO")))
                    {
                        if (k - 2 > start && Is(t[k - 2], "AS")) aliases[t[k - 1].Text] = t.GetRange(start, k - 2 - start);
                        if (x.Text != ",") break;
                        start = k + 1;
                    }
                    else if ((x.Kind == 'w' || x.Kind == 'q') && aliases.TryGetValue(x.Text, out List<Tok> expr) && t[k - 1].Text != "." && !Is(t[k - 1], "AS")
                             && (k + 1 == t.Count || (t[k + 1].Text != "." && t[k + 1].Text != "(")))
                    {
                        var repl = new List<Tok> { new Tok { Ws = x.Ws, Kind = 'p', Text = "(" } };
                        repl.AddRange(expr.Select(e => e.Copy()));
                        repl.Add(new Tok { Kind = 'p', Text = ")" });
                        t.RemoveAt(k);
                        t.InsertRange(k, repl);
                        k += repl.Count - 1;
                    }
                }
            }
        }

        private static List<Tok> Tokenize(string sql)
        {
            var list = new List<Tok>();
            int i = 0;
            while (true)
            {
                int ws = i;
                while (i < sql.Length && char.IsWhiteSpace(sql[i])) i++;
                if (i >= sql.Length) return list;
                var tok = new Tok { Ws = sql.Substring(ws, i - ws) };
                char c = sql[i];
                int j = i + 1;
                if (c == '\'' || c == '"')
                {
                    var sb = new StringBuilder();
                    for (; ; j++)
                    {
                        if (j >= sql.Length) throw new SyntaxErrorException("Unclosed quote in: " + sql);
                        if (sql[j] == c && (j + 1 >= sql.Length || sql[j + 1] != c)) break;
                        if (sql[j] == c) j++;
                        sb.Append(sql[j]);
                    }
                    tok.Kind = 's';
                    tok.Text = sb.ToString();
                    j++;
                }
                else if (c == '[' || c == '#')
                {
                    j = sql.IndexOf(c == '[' ? ']' : '#', i + 1);
                    if (j < 0) throw new SyntaxErrorException("Unclosed " + c + " in: " + sql);
                    tok.Kind = c == '[' ? 'q' : 'd';
                    tok.Text = sql.Substring(i + 1, j - i - 1);
                    j++;
                }
                else if (char.IsLetterOrDigit(c) || c == '_')
                {
                    while (j < sql.Length && (char.IsLetterOrDigit(sql[j]) || sql[j] == '_' ||
                           (sql[j] == '.' && char.IsDigit(c) && j + 1 < sql.Length && char.IsDigit(sql[j + 1])) ||
                           // the sign of a number's exponent: 1E+08, 1.5e-05
                           ((sql[j] == '+' || sql[j] == '-') && j + 1 < sql.Length && char.IsDigit(sql[j + 1]) &&
                            Regex.IsMatch(sql.Substring(i, j - i), @"^\d+(\.\d+)?[Ee]$")))) j++;
                    tok.Kind = 'w';
                    tok.Text = sql.Substring(i, j - i);
                }
                else
                {
                    if (j < sql.Length && (c == '<' || c == '>') && (sql[j] == '=' || sql[j] == '>')) j++;
                    tok.Kind = 'p';
                    tok.Text = sql.Substring(i, j - i);
                }
                list.Add(tok);
                i = j;
            }
        }

        private static string Out(Tok x)
        {
            switch (x.Kind)
            {
                case 's': return "'" + x.Text.Replace("'", "''") + "'";
                case 'q': return Quote(x.Text);
                case 'w': return char.IsDigit(x.Text[0]) && x.Text.Any(ch => char.IsLetter(ch) || ch == '_') &&
                                 !double.TryParse(x.Text, NumberStyles.Float, Inv, out _) ? Quote(x.Text) : x.Text;
                default: return x.Text;
            }
        }

        private static string Join(IEnumerable<Tok> toks) => string.Concat(toks.Select(x => x.Ws + Out(x)));

        private static bool Is(Tok x, string word) => x.Kind == 'w' && x.Text.Equals(word, StringComparison.OrdinalIgnoreCase);

        /// <summary>Index of the first word outside parentheses, or -1.</summary>
        private static int Top(List<Tok> t, string word)
        {
            for (int k = 0, depth = 0; k < t.Count; k++)
            {
                if (t[k].Text == "(") depth++;
                else if (t[k].Text == ")") depth--;
                else if (depth == 0 && Is(t[k], word)) return k;
            }
            return -1;
        }

        private static int Matching(List<Tok> t, int open)
        {
            for (int k = open, depth = 0; k < t.Count; k++)
            {
                if (t[k].Text == "(") depth++;
                else if (t[k].Text == ")" && --depth == 0) return k;
            }
            throw new SyntaxErrorException("Unbalanced parentheses");
        }

        /// <summary>A Jet date literal reads as month/day/year; a text that does not parse so is read
        /// in the current culture (Now.ToString writes that).</summary>
        private static string JetDate(string text)
        {
            if (!DateTime.TryParse(text, Inv, DateTimeStyles.None, out DateTime d) && !DateTime.TryParse(text, out d))
                throw new SyntaxErrorException("Bad date literal #" + text + "#");
            return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
        }

        /// <summary>The schema name of the file, attached on first use.</summary>
        private static string Attach(SqliteConnection cn, string file)
        {
            file = NativePath(file);
            if (!File.Exists(file)) throw new FileNotFoundException("Could not find file '" + file + "'.", file);
            string full = Path.GetFullPath(file);
            int count = 0;
            using (var rd = new SqliteCommand("PRAGMA database_list", cn).ExecuteReader())
                for (; rd.Read(); count++)
                    if (!rd.IsDBNull(2) && rd.GetString(2) == full) return rd.GetString(1);
            string alias = "jet" + count;
            Exec(cn, "ATTACH DATABASE @p0 AS " + alias, full);
            return alias;
        }

        /// <summary>Jet's text driver: folder\name.ext (# stands for the dot) with a header line of
        /// column names and comma-separated values; a column whose values are all whole numbers is
        /// INTEGER, all numbers DOUBLE, else TEXT. Returns the temporary table holding it.</summary>
        private static string ImportText(SqliteConnection cn, string name, string options)
        {
            string folder = Regex.Match(options, @"database=([^;]*)", RegexOptions.IgnoreCase).Groups[1].Value;
            string[][] rows = File.ReadAllLines(Path.Combine(NativePath(folder), name.Replace('#', '.')))
                .Where(l => l.Trim() != "").Select(l => l.Split(',').Select(v => v.Trim().Trim('"')).ToArray()).ToArray();
            string[] head = rows[0];
            string[] types = head.Select((h, c) => rows.Skip(1).All(r => c >= r.Length || r[c] == "" || long.TryParse(r[c], NumberStyles.Integer, Inv, out _)) ? "INTEGER"
                : rows.Skip(1).All(r => c >= r.Length || r[c] == "" || double.TryParse(r[c], NumberStyles.Float, Inv, out _)) ? "DOUBLE" : "TEXT").ToArray();
            string table = "temp." + Quote(name);
            Exec(cn, "DROP TABLE IF EXISTS " + table);
            Exec(cn, "CREATE TABLE " + table + " (" + string.Join(", ", head.Select((h, c) => Quote(h) + " " + types[c])) + ")");
            string insert = "INSERT INTO " + table + " VALUES (" + string.Join(", ", head.Select((h, c) => "@p" + c)) + ")";
            using (var tx = cn.BeginTransaction())
            {
                foreach (string[] r in rows.Skip(1))
                    Exec(cn, insert, head.Select((h, c) => c >= r.Length || r[c] == "" ? DBNull.Value
                        : types[c] == "INTEGER" ? long.Parse(r[c], Inv) : types[c] == "DOUBLE" ? double.Parse(r[c], NumberStyles.Float, Inv) : (object)r[c]).ToArray());
                tx.Commit();
            }
            return table;
        }

        internal static DateTime ToDate(object v) => v is DateTime d ? d : DateTime.Parse(Convert.ToString(v, Inv), Inv);

        /// <summary>A Jet function: Null in, Null out. A failure is returned (as an Exception) for
        /// SQLite to raise as the query's error; thrown, it would cross the native frames.</summary>
        private abstract class JetFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                try { return args.Any(a => a == null || a is DBNull) ? DBNull.Value : Calc(args); }
                catch (Exception ex) { return ex; }
            }

            protected abstract object Calc(object[] a);
        }

        [SqliteFunction(Name = "Year", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class YearFn : JetFunction { protected override object Calc(object[] a) => ToDate(a[0]).Year; }

        [SqliteFunction(Name = "Month", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class MonthFn : JetFunction { protected override object Calc(object[] a) => ToDate(a[0]).Month; }

        [SqliteFunction(Name = "Day", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class DayFn : JetFunction { protected override object Calc(object[] a) => ToDate(a[0]).Day; }

        [SqliteFunction(Name = "JetLeft", Arguments = 2, FuncType = FunctionType.Scalar)]
        private class LeftFn : JetFunction
        {
            protected override object Calc(object[] a)
            {
                string s = Convert.ToString(a[0], Inv);
                int n = Convert.ToInt32(a[1]);
                if (n < 0) throw new ArgumentException("Left: length " + n + " is negative");
                return s.Substring(0, Math.Min(n, s.Length));
            }
        }

        /// <summary>InStr(text, part): 1-based position, 0 when absent; a text compare, as Jet's.</summary>
        [SqliteFunction(Name = "InStr", Arguments = 2, FuncType = FunctionType.Scalar)]
        private class InStrFn : JetFunction
        {
            protected override object Calc(object[] a) =>
                Convert.ToString(a[0], Inv).IndexOf(Convert.ToString(a[1], Inv), StringComparison.OrdinalIgnoreCase) + 1;
        }

        /// <summary>Format(date, 'mmmyy'): VB date codes (m months, y years, d days, any case).</summary>
        [SqliteFunction(Name = "Format", Arguments = 2, FuncType = FunctionType.Scalar)]
        private class FormatFn : JetFunction
        {
            protected override object Calc(object[] a) => ToDate(a[0]).ToString(Convert.ToString(a[1], Inv).ToLowerInvariant().Replace('m', 'M'), Inv);
        }

        [SqliteFunction(Name = "JetIsNull", Arguments = 1, FuncType = FunctionType.Scalar)]
        private class IsNullFn : SqliteFunction
        {
            public override object Invoke(object[] args) => args[0] == null || args[0] is DBNull ? 1 : 0;
        }
    }
}
