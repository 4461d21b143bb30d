// Stand-in for the ERP's company database server: one SQLite file is the company. The code's
// Transact-SQL is rewritten for SQLite (ISNULL, TOP n, DATEADD/DATEDIFF/CONVERT, + between texts,
// N'..', WITH (NOLOCK), dbo., LEFT, HOST_NAME, ...) and run on Mono.Data.Sqlite. Columns declared
// DATETEXT hold 'yyyyMMdd' text and come back as DateTime, as the data API gives them.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Interop.SAPbouiCOM")]

namespace SAPbobsCOM
{
    /// <summary>Rows of one query, typed as the data API returns them.</summary>
    public sealed class QueryResult
    {
        public readonly List<string> Columns = new List<string>();
        public readonly List<string> Types = new List<string>();
        public readonly List<object[]> Rows = new List<object[]>();

        public int IndexOf(string name)
        {
            for (int i = 0; i < Columns.Count; i++)
                if (string.Equals(Columns[i], name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
    }

    public sealed class SqlEngine
    {
        public readonly SqliteConnection Connection;
        public SqliteTransaction Transaction;
        public readonly string Path;
        // Table functions of the company database: name -> SELECT with @p1.. for the arguments.
        // The add-on's document merge reads a card, its rental contracts, a contract and its
        // cards through these (NBMOIS: the contract's length in months).
        public static readonly Dictionary<string, string> TableFunctions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "IXVINOR_fnNorneFen_FusionOINSbyInsID", "SELECT * FROM OINS WHERE insID=@p1" },
            { "IXVINOR_fnNorneFen_FusionOINSbyContractID", "SELECT OINS.* FROM OINS INNER JOIN CTR1 ON CTR1.InsID=OINS.insID WHERE CTR1.ContractID=@p1" },
            { "IXVINOR_fnNorneFen_FusionOCTRbyContractID", "SELECT OCTR.*, DATEDIFF(m, StartDate, DATEADD(d, 1, EndDate)) AS NBMOIS FROM OCTR WHERE ContractID=@p1" },
            { "IXVINOR_fnNorneFen_FusionOCTRbyFE", "SELECT OCTR.*, DATEDIFF(m, StartDate, DATEADD(d, 1, EndDate)) AS NBMOIS FROM OCTR WHERE SrvcType='R' AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InsID=@p1)" }
        };

        static bool registered;
        static readonly Dictionary<string, SqlEngine> open = new Dictionary<string, SqlEngine>();

        /// <summary>The engine already open on that company file, or a new one.</summary>
        public static SqlEngine Open(string path)
        {
            lock (open)
            {
                if (!open.TryGetValue(System.IO.Path.GetFullPath(path), out var e)) e = new SqlEngine(path);
                return e;
            }
        }

        public SqlEngine(string path)
        {
            if (!registered)
            {
                SqliteFunction.RegisterFunction(typeof(FnDateAdd));
                SqliteFunction.RegisterFunction(typeof(FnDateDiff));
                SqliteFunction.RegisterFunction(typeof(FnConvert));
                SqliteFunction.RegisterFunction(typeof(FnVarchar));
                SqliteFunction.RegisterFunction(typeof(FnDecimal));
                SqliteFunction.RegisterFunction(typeof(FnLeft));
                SqliteFunction.RegisterFunction(typeof(FnRight));
                SqliteFunction.RegisterFunction(typeof(FnHostName));
                SqliteFunction.RegisterFunction(typeof(FnGetDate));
                registered = true;
            }
            Path = path;
            Connection = new SqliteConnection("Data Source=" + path + ";Version=3;");
            Connection.Open();
            lock (open) open[System.IO.Path.GetFullPath(path)] = this;
        }

        public SqliteCommand Command(string sql)
        {
            var cmd = Connection.CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = Transaction;
            return cmd;
        }

        /// <summary>Runs a native SQLite statement with positional parameters @p0, @p1 ...</summary>
        public int Exec(string sql, params object[] args)
        {
            using (var cmd = Command(sql))
            {
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, ToDb(args[i]));
                return cmd.ExecuteNonQuery();
            }
        }

        public QueryResult Select(string sql, params object[] args)
        {
            using (var cmd = Command(sql))
            {
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, ToDb(args[i]));
                return Read(cmd);
            }
        }

        /// <summary>A SELECT whose values stay as stored, nulls as null: an object's row keeps the
        /// nulls it read, so that saving it again writes them back unchanged.</summary>
        public QueryResult SelectRaw(string sql, params object[] args)
        {
            using (var cmd = Command(sql))
            {
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, ToDb(args[i]));
                return Read(cmd, true);
            }
        }

        public object Scalar(string sql, params object[] args)
        {
            var r = Select(sql, args);
            return r.Rows.Count == 0 ? null : r.Rows[0][0];
        }

        /// <summary>Runs the code's Transact-SQL: rows for a SELECT, the changed count otherwise.</summary>
        public QueryResult Query(string tsql)
        {
            string sql = Translate(tsql);
            using (var cmd = Command(sql))
            {
                string head = sql.TrimStart().Split(' ', '\t', '\r', '\n', '(')[0].ToUpperInvariant();
                if (head == "SELECT" || head == "WITH" || head == "VALUES" || head == "")
                    return Read(cmd);
                cmd.ExecuteNonQuery();
                return new QueryResult();
            }
        }

        public DataTable QueryTable(string tsql)
        {
            var r = Query(tsql);
            var t = new DataTable();
            for (int i = 0; i < r.Columns.Count; i++)
            {
                string name = r.Columns[i];
                while (t.Columns.Contains(name)) name += "_";
                Type type = typeof(object);
                foreach (var row in r.Rows) if (row[i] != null && row[i] != DBNull.Value) { type = row[i].GetType(); break; }
                t.Columns.Add(name, type);
            }
            foreach (var row in r.Rows) t.Rows.Add(row.Select(v => v ?? DBNull.Value).ToArray());
            return t;
        }

        QueryResult Read(SqliteCommand cmd, bool raw = false)
        {
            var r = new QueryResult();
            using (var rd = cmd.ExecuteReader())
            {
                for (int i = 0; i < rd.FieldCount; i++)
                {
                    r.Columns.Add(rd.GetName(i));
                    string t;
                    try { t = rd.GetDataTypeName(i) ?? ""; } catch { t = ""; }
                    r.Types.Add(t.ToUpperInvariant());
                }
                while (rd.Read())
                {
                    var row = new object[rd.FieldCount];
                    for (int i = 0; i < rd.FieldCount; i++)
                    {
                        var v = rd.GetValue(i);
                        row[i] = raw ? (v is DBNull ? null : v) : FromDb(v, r.Types[i] != "" ? r.Types[i] : ExpressionType(r.Columns[i]));
                    }
                    r.Rows.Add(row);
                }
            }
            return r;
        }

        /// <summary>The type of an unnamed expression column, from its text: a number for counts,
        /// sums and casts to numbers (so that an empty MAX gives 0, as the data API does), a date for
        /// the least or greatest of a date column.</summary>
        static string ExpressionType(string name)
        {
            string n = name.ToUpperInvariant().Replace(" ", "");
            if (n.StartsWith("COUNT(") || n.StartsWith("SUM(") || n.Contains("ASINTEGER)")) return "INT";
            if (n.Contains("ASREAL)")) return "REAL";
            if ((n.StartsWith("MIN(") || n.StartsWith("MAX(")) && n.Contains("DATE")) return "DATE";
            return "";
        }

        /// <summary>A database value as the data API gives it: DateTime for DATE columns, Integer
        /// for integers, Double for amounts, "" / 0 / 30/12/1899 for NULL.</summary>
        public static object FromDb(object v, string declared)
        {
            bool isDate = declared.StartsWith("DATE");
            bool isNum = declared.StartsWith("NUMERIC") || declared.StartsWith("DECIMAL") || declared.StartsWith("REAL") || declared.StartsWith("FLOAT");
            bool isInt = declared.StartsWith("INT");
            if (v == null || v is DBNull)
            {
                if (isDate) return new DateTime(1899, 12, 30);
                if (isNum) return 0.0;
                if (isInt) return 0;
                return "";
            }
            if (isDate) return ParseDate(v) ?? (object)new DateTime(1899, 12, 30);
            if (isNum) return Convert.ToDouble(v, CultureInfo.InvariantCulture);
            if (v is long l)
            {
                if (declared.StartsWith("NVARCHAR") || declared.StartsWith("VARCHAR") || declared.StartsWith("TEXT") || declared.StartsWith("CHAR")) return l.ToString(CultureInfo.InvariantCulture);
                return l >= int.MinValue && l <= int.MaxValue ? (object)(int)l : l;
            }
            if (v is string s && declared == "" && s.Length == 8 && s.All(char.IsDigit))
            {
                var d = ParseDate(s);
                if (d.HasValue && d.Value.Year >= 1899 && d.Value.Year < 2200) return d.Value;
            }
            return v;
        }

        public static DateTime? ParseDate(object v)
        {
            if (v is DateTime dt) return dt;
            string s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
            if (s == "") return null;
            string[] formats = { "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd hh:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss", "dd.MM.yy", "dd.MM.yyyy" };
            if (DateTime.TryParseExact(s, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)) return d;
            return null;
        }

        /// <summary>A value as it is stored: dates as 'yyyyMMdd', booleans as Y/N.</summary>
        public static object ToDb(object v)
        {
            if (v == null) return DBNull.Value;
            if (v is DateTime d) return d.Year <= 1900 && d.Month == 1 && d.Day < 2 || d == new DateTime(1899, 12, 30) || d == DateTime.MinValue ? (object)DBNull.Value : d.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            if (v is bool b) return b ? "Y" : "N";
            if (v is Enum) return Convert.ToInt32(v);
            return v;
        }

        // ------------------------------------------------------------------ Transact-SQL rewrite

        enum K { Space, Str, Word, Bracket, Num, Sym }

        sealed class Tok
        {
            public K Kind; public string Text;
            public Tok(K k, string t) { Kind = k; Text = t; }
            public bool Is(string w) => (Kind == K.Word || Kind == K.Sym) && string.Equals(Text, w, StringComparison.OrdinalIgnoreCase);
            public override string ToString() => Text;
        }

        static List<Tok> Lex(string s)
        {
            var l = new List<Tok>();
            int i = 0;
            while (i < s.Length)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c))
                {
                    int j = i; while (j < s.Length && char.IsWhiteSpace(s[j])) j++;
                    l.Add(new Tok(K.Space, " ")); i = j;
                }
                else if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'' && (i == 0 || !IsWordChar(s[i - 1]))))
                {
                    int j = c == '\'' ? i + 1 : i + 2;
                    var sb = new StringBuilder("'");
                    while (j < s.Length)
                    {
                        if (s[j] == '\'') { if (j + 1 < s.Length && s[j + 1] == '\'') { sb.Append("''"); j += 2; continue; } break; }
                        sb.Append(s[j]); j++;
                    }
                    sb.Append('\''); l.Add(new Tok(K.Str, sb.ToString())); i = j + 1;
                }
                else if (c == '[')
                {
                    int j = s.IndexOf(']', i); if (j < 0) j = s.Length - 1;
                    l.Add(new Tok(K.Bracket, s.Substring(i, j - i + 1))); i = j + 1;
                }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
                {
                    int j = i; while (j < s.Length && (char.IsDigit(s[j]) || s[j] == '.')) j++;
                    l.Add(new Tok(K.Num, s.Substring(i, j - i))); i = j;
                }
                else if (IsWordChar(c))
                {
                    int j = i; while (j < s.Length && IsWordChar(s[j])) j++;
                    l.Add(new Tok(K.Word, s.Substring(i, j - i))); i = j;
                }
                else
                {
                    string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                    if (two == "<>" || two == ">=" || two == "<=" || two == "!=" || two == "||") { l.Add(new Tok(K.Sym, two)); i += 2; }
                    else { l.Add(new Tok(K.Sym, c.ToString())); i++; }
                }
            }
            return l;
        }

        static bool IsWordChar(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#' || c == '$';

        static readonly string[] CharTypes = { "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT" };

        /// <summary>Rewrites one Transact-SQL statement for SQLite.</summary>
        public static string Translate(string tsql)
        {
            var t = Lex(tsql ?? "").Where(x => x.Kind != K.Space || true).ToList();
            // Work on the list without blanks, then join with single spaces.
            var a = t.Where(x => x.Kind != K.Space).ToList();

            for (int i = 0; i < a.Count; i++)
            {
                // WITH (NOLOCK)
                if (a[i].Is("WITH") && i + 3 < a.Count && a[i + 1].Is("(") && a[i + 2].Is("NOLOCK") && a[i + 3].Is(")")) { a.RemoveRange(i, 4); i--; continue; }
                // dbo.
                if (a[i].Is("dbo") && i + 1 < a.Count && a[i + 1].Is(".")) { a.RemoveRange(i, 2); i--; continue; }
                if (a[i].Kind != K.Word || i + 1 >= a.Count || !a[i + 1].Is("(")) continue;
                string w = a[i].Text.ToUpperInvariant();
                // LENGTH counts trailing blanks, whereas Transact-SQL's LEN leaves them out, so
                // 'ab  ' gives 4 here and 2 on the server.
                if (w == "ISNULL") a[i].Text = "IFNULL";
                else if (w == "LEN") a[i].Text = "LENGTH";
                else if (w == "LEFT" && !(i > 0 && a[i - 1].Is("JOIN"))) a[i].Text = "TSQL_LEFT";
                else if (w == "RIGHT") a[i].Text = "TSQL_RIGHT";
                else if (w == "HOST_NAME") a[i].Text = "TSQL_HOSTNAME";
                else if (w == "GETDATE") a[i].Text = "TSQL_GETDATE";
                else if ((w == "DATEADD" || w == "DATEDIFF") && i + 2 < a.Count && a[i + 2].Kind == K.Word) a[i + 2] = new Tok(K.Str, "'" + a[i + 2].Text.ToLowerInvariant() + "'");
                else if (w == "CONVERT") RewriteConvert(a, i);
                else if (w == "CAST") RewriteCast(a, i);
                else if (TableFunctions.ContainsKey(a[i].Text)) RewriteTableFunction(a, i);
            }

            // TOP n -> LIMIT n at the end of its own SELECT.
            for (int i = 0; i < a.Count; i++)
            {
                if (!a[i].Is("TOP") || i == 0 || !(a[i - 1].Is("SELECT") || a[i - 1].Is("DISTINCT"))) continue;
                int n = i + 1;
                string count;
                if (a[n].Is("(")) { count = a[n + 1].Text; a.RemoveRange(i, 4); }
                else { count = a[n].Text; a.RemoveRange(i, 2); }
                int depth = 0, j = i;
                for (; j < a.Count; j++)
                {
                    if (a[j].Is("(")) depth++;
                    else if (a[j].Is(")")) { if (depth == 0) break; depth--; }
                    else if (depth == 0 && (a[j].Is("UNION") || a[j].Is(";"))) break;
                }
                a.Insert(j, new Tok(K.Word, "LIMIT " + count));
            }

            // + between texts -> ||
            for (int i = 0; i < a.Count; i++)
            {
                if (!a[i].Is("+")) continue;
                // Only a + beside a string literal, a || or one of the text functions becomes ||;
                // two text columns or parameters joined by + stay an SQLite addition, which gives
                // a number rather than the joined text Transact-SQL gives.
                if (IsTextOperand(a, i - 1, true) || IsTextOperand(a, i + 1, false)) a[i] = new Tok(K.Sym, "||");
            }
            var sb = new StringBuilder();
            foreach (var x in a) { if (sb.Length > 0) sb.Append(' '); sb.Append(x.Text); }
            return sb.ToString();
        }

        static int Match(List<Tok> a, int open)
        {
            int depth = 0;
            for (int j = open; j < a.Count; j++)
            {
                if (a[j].Is("(")) depth++;
                else if (a[j].Is(")")) { depth--; if (depth == 0) return j; }
            }
            return a.Count - 1;
        }

        static int MatchBack(List<Tok> a, int close)
        {
            int depth = 0;
            for (int j = close; j >= 0; j--)
            {
                if (a[j].Is(")")) depth++;
                else if (a[j].Is("(")) { depth--; if (depth == 0) return j; }
            }
            return 0;
        }

        static bool IsTextFunction(string name) => name == "TSQL_VARCHAR" || name == "TSQL_CONVERT" || name == "TSQL_LEFT" || name == "TSQL_RIGHT" || name == "REPLACE" || name == "UPPER" || name == "LOWER" || name == "SUBSTRING" || name == "SUBSTR";

        static bool IsTextOperand(List<Tok> a, int i, bool left)
        {
            if (i < 0 || i >= a.Count) return false;
            if (a[i].Kind == K.Str) return true;
            if (left)
            {
                if (a[i].Is("||")) return true;
                if (!a[i].Is(")")) return false;
                int open = MatchBack(a, i);
                return open > 0 && a[open - 1].Kind == K.Word && IsTextFunction(a[open - 1].Text.ToUpperInvariant());
            }
            return a[i].Kind == K.Word && i + 1 < a.Count && a[i + 1].Is("(") && IsTextFunction(a[i].Text.ToUpperInvariant());
        }

        // CONVERT(type[(n)], x[, style]) -> TSQL_CONVERT('type', x[, style])
        static void RewriteConvert(List<Tok> a, int i)
        {
            int close = Match(a, i + 1);
            int typeEnd = i + 2;
            string type = a[typeEnd].Text.ToUpperInvariant();
            int removeTo = typeEnd;
            if (typeEnd + 1 < a.Count && a[typeEnd + 1].Is("(")) removeTo = Match(a, typeEnd + 1);
            // The length of CONVERT(varchar(n), x) is dropped, so the text is not cut to n
            // characters as it is on the server.
            a.RemoveRange(i + 2, removeTo - (i + 2) + 1);
            a.Insert(i + 2, new Tok(K.Str, "'" + type + "'"));
            a[i].Text = "TSQL_CONVERT";
        }

        // CAST(x AS type) -> SQLite casts, or TSQL_VARCHAR / TSQL_DEC for texts and fixed decimals.
        static void RewriteCast(List<Tok> a, int i)
        {
            int close = Match(a, i + 1);
            int asPos = -1, depth = 0;
            for (int j = i + 2; j < close; j++)
            {
                if (a[j].Is("(")) depth++; else if (a[j].Is(")")) depth--;
                else if (depth == 0 && a[j].Is("AS")) asPos = j;
            }
            if (asPos < 0) return;
            string type = a[asPos + 1].Text.ToUpperInvariant();
            var args = a.Skip(asPos + 2).Take(close - asPos - 2).Where(x => x.Kind == K.Num || x.Is("MAX")).Select(x => x.Text).ToList();
            if (CharTypes.Contains(type))
            {
                // With no length or with MAX, 0 means no cut, whereas Transact-SQL's CAST to a
                // text type without a length cuts the text to 30 characters.
                string n = args.Count > 0 && !args[0].Equals("MAX", StringComparison.OrdinalIgnoreCase) ? args[0] : "0";
                a.RemoveRange(asPos, close - asPos);
                a.Insert(asPos, new Tok(K.Sym, ","));
                a.Insert(asPos + 1, new Tok(K.Num, n));
                a[i].Text = "TSQL_VARCHAR";
            }
            else if ((type == "NUMERIC" || type == "DECIMAL") && args.Count == 2)
            {
                a.RemoveRange(asPos, close - asPos);
                a.Insert(asPos, new Tok(K.Sym, ","));
                a.Insert(asPos + 1, new Tok(K.Num, args[1]));
                a[i].Text = "TSQL_DEC";
            }
            else if (type == "INT" || type == "INTEGER" || type == "BIGINT" || type == "SMALLINT")
            {
                a.RemoveRange(asPos + 1, close - asPos - 1);
                a.Insert(asPos + 1, new Tok(K.Word, "INTEGER"));
            }
            else if (type == "FLOAT" || type == "REAL" || type == "NUMERIC" || type == "DECIMAL" || type == "MONEY")
            {
                // NUMERIC or DECIMAL given with fewer than two numbers lands here and keeps its
                // decimals as REAL, whereas Transact-SQL gives it scale 0, so CAST(2.7 AS DECIMAL)
                // is 2.7 here and 3 on the server.
                a.RemoveRange(asPos + 1, close - asPos - 1);
                a.Insert(asPos + 1, new Tok(K.Word, "REAL"));
            }
        }

        // fn(args) in a FROM clause -> (SELECT ... ) with the arguments in place of @p1, @p2 ...
        static void RewriteTableFunction(List<Tok> a, int i)
        {
            int close = Match(a, i + 1);
            var args = new List<string>();
            var cur = new StringBuilder();
            for (int j = i + 2; j < close; j++)
            {
                if (a[j].Is(",")) { args.Add(cur.ToString()); cur.Clear(); continue; }
                cur.Append(a[j].Text).Append(' ');
            }
            args.Add(cur.ToString());
            string body = TableFunctions[a[i].Text];
            for (int k = args.Count; k >= 1; k--) body = body.Replace("@p" + k, "(" + args[k - 1].Trim() + ")");
            a.RemoveRange(i, close - i + 1);
            a.Insert(i, new Tok(K.Word, "(" + Translate(body) + ")"));
        }

        // ------------------------------------------------------------------ functions

        internal static string Unit(object u) => Convert.ToString(u).Trim('\'', ' ').ToLowerInvariant();

        [SqliteFunction(Name = "DATEADD", Arguments = 3, FuncType = FunctionType.Scalar)]
        sealed class FnDateAdd : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                var d = ParseDate(args[2]); if (!d.HasValue) return null;
                int n = Convert.ToInt32(args[1], CultureInfo.InvariantCulture);
                DateTime r;
                switch (Unit(args[0]))
                {
                    case "d": case "dd": case "day": r = d.Value.AddDays(n); break;
                    case "m": case "mm": case "month": r = d.Value.AddMonths(n); break;
                    case "yyyy": case "yy": case "year": r = d.Value.AddYears(n); break;
                    case "ww": case "wk": case "week": r = d.Value.AddDays(7 * n); break;
                    // An unknown unit, such as hh or mi, adds days here, whereas Transact-SQL
                    // handles hours and minutes and rejects units it does not know.
                    default: r = d.Value.AddDays(n); break;
                }
                // The sum comes back as 'yyyyMMdd' text and drops any time of day, whereas
                // Transact-SQL's DATEADD gives a date-time that keeps it.
                return r.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            }
        }

        // Counts the unit boundaries crossed between the two dates, as Transact-SQL does.
        [SqliteFunction(Name = "DATEDIFF", Arguments = 3, FuncType = FunctionType.Scalar)]
        sealed class FnDateDiff : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                var a = ParseDate(args[1]); var b = ParseDate(args[2]);
                if (!a.HasValue || !b.HasValue) return null;
                switch (Unit(args[0]))
                {
                    case "m": case "mm": case "month": return (b.Value.Year - a.Value.Year) * 12 + b.Value.Month - a.Value.Month;
                    case "yyyy": case "yy": case "year": return b.Value.Year - a.Value.Year;
                    case "ww": case "wk": case "week":
                        return (int)((b.Value.Date.AddDays(-(int)b.Value.DayOfWeek) - a.Value.Date.AddDays(-(int)a.Value.DayOfWeek)).TotalDays / 7);
                    // Other units, hours and minutes among them, count days here, whereas
                    // Transact-SQL counts in each unit it knows.
                    default: return (int)(b.Value.Date - a.Value.Date).TotalDays;
                }
            }
        }

        [SqliteFunction(Name = "TSQL_CONVERT", Arguments = -1, FuncType = FunctionType.Scalar)]
        sealed class FnConvert : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[1] == null || args[1] is DBNull) return null;
                string type = Unit(args[0]).ToUpperInvariant();
                // Only style 103 is honoured, giving dd/MM/yyyy as the server does; any other
                // style, 112 among them, is ignored here, whereas Transact-SQL formats by it.
                if (args.Length > 2 && Convert.ToInt32(args[2]) == 103)
                {
                    var d = ParseDate(args[1]);
                    if (d.HasValue) return d.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                }
                // Convert.ToInt64 rounds a double to the nearest whole number, ties to even, so
                // 2.7 gives 3, whereas Transact-SQL's CONVERT to int drops the decimals and gives
                // 2.
                if (type.StartsWith("INT")) return Convert.ToInt64(Convert.ToDouble(args[1], CultureInfo.InvariantCulture));
                // Any other target type, dates and decimals included, gives text here rather than
                // a value of that type.
                return TextOf(args[1]);
            }
        }

        internal static string TextOf(object v)
        {
            if (v is double d) return d.ToString("0.##############", CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        [SqliteFunction(Name = "TSQL_VARCHAR", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class FnVarchar : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[0] == null || args[0] is DBNull) return null;
                string s = TextOf(args[0]);
                int n = Convert.ToInt32(args[1]);
                return n > 0 && s.Length > n ? s.Substring(0, n) : s;
            }
        }

        // CAST(x AS numeric(p,s)): the number with exactly s decimals.
        [SqliteFunction(Name = "TSQL_DEC", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class FnDecimal : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[0] == null || args[0] is DBNull) return null;
                double v = Convert.ToDouble(args[0], CultureInfo.InvariantCulture);
                int s = Convert.ToInt32(args[1]);
                // The result is text such as "12.50", whereas Transact-SQL's CAST gives a decimal
                // number.
                return Math.Round(v, s, MidpointRounding.AwayFromZero).ToString("F" + s, CultureInfo.InvariantCulture);
            }
        }

        [SqliteFunction(Name = "TSQL_LEFT", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class FnLeft : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[0] == null || args[0] is DBNull) return null;
                string s = TextOf(args[0]); int n = Convert.ToInt32(args[1]);
                return s.Length > n ? s.Substring(0, n) : s;
            }
        }

        [SqliteFunction(Name = "TSQL_RIGHT", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class FnRight : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[0] == null || args[0] is DBNull) return null;
                string s = TextOf(args[0]); int n = Convert.ToInt32(args[1]);
                return s.Length > n ? s.Substring(s.Length - n) : s;
            }
        }

        [SqliteFunction(Name = "TSQL_HOSTNAME", Arguments = 0, FuncType = FunctionType.Scalar)]
        sealed class FnHostName : SqliteFunction
        {
            public override object Invoke(object[] args) => Environment.MachineName;
        }

        [SqliteFunction(Name = "TSQL_GETDATE", Arguments = 0, FuncType = FunctionType.Scalar)]
        sealed class FnGetDate : SqliteFunction
        {
            /// <summary>
            /// Only the date, as 'yyyyMMdd' text, whereas Transact-SQL's GETDATE gives a date-time
            /// with the time of day.
            /// </summary>
            public override object Invoke(object[] args) => DateTime.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
        }
    }
}
