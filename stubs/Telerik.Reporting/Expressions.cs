// Stand-in for Telerik Reporting's expression engine (Telerik.Reporting.Expressions): user
// functions marked with FunctionAttribute, and a plain evaluator for the expressions that report
// items hold ("= Fields.X", "=Parameters.X.Value", literals, "&"/"+" joins, arithmetic with Mod, function calls).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;

namespace Telerik.Reporting.Expressions
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public sealed class FunctionAttribute : Attribute
    {
        public string Name { get; set; }
        public string Category { get; set; }
        public string Namespace { get; set; }
        public string Description { get; set; }
        public bool IsVisible { get; set; } = true;
    }

    /// <summary>What an expression is evaluated against: the current row, its scope and the parameters.</summary>
    internal sealed class EvalContext
    {
        public object Row;
        public IList<object> Scope = new List<object>();
        public IDictionary<string, object> Parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public int PageNumber = 1;
        public int PageCount = 1;
        public DateTime ExecutionTime = DateTime.Now;

        public EvalContext WithRow(object row, IList<object> scope) =>
            new EvalContext { Row = row, Scope = scope ?? Scope, Parameters = Parameters, PageNumber = PageNumber, PageCount = PageCount, ExecutionTime = ExecutionTime };

        public static object Field(object row, string name)
        {
            switch (row)
            {
                case null: return null;
                case DataRowView v: return Field(v.Row, name);
                case DataRow r: return r.Table.Columns.Contains(name) ? Null(r[name]) : null;
                case IDictionary d: return d.Contains(name) ? d[name] : null;
            }
            var p = row.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            return p?.GetValue(row, null);
        }

        static object Null(object v) => v is DBNull ? null : v;
    }

    internal static class Evaluator
    {
        static Dictionary<string, MethodInfo[]> userFunctions;

        static Dictionary<string, MethodInfo[]> UserFunctions()
        {
            if (userFunctions != null) return userFunctions;
            var found = new Dictionary<string, List<MethodInfo>>(StringComparer.OrdinalIgnoreCase);
            foreach (var asm in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = asm.GetTypes(); } catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); } catch { continue; }
                foreach (var t in types)
                    foreach (var m in t.GetMethods(BindingFlags.Public | BindingFlags.Static))
                    {
                        var a = m.GetCustomAttribute<FunctionAttribute>();
                        if (a == null) continue;
                        var name = a.Name ?? m.Name;
                        foreach (var key in new[] { name, (a.Namespace ?? t.Namespace) + "." + name })
                        {
                            if (!found.TryGetValue(key, out var list)) found[key] = list = new List<MethodInfo>();
                            list.Add(m);
                        }
                    }
            }
            return userFunctions = found.ToDictionary(k => k.Key, v => v.Value.ToArray(), StringComparer.OrdinalIgnoreCase);
        }

        static readonly Regex Embedded = new Regex(@"\{([^{}]+)\}");

        /// <summary>A value that starts with "=" is an expression; other text is literal, with {expr} parts embedded.</summary>
        public static object Evaluate(string value, EvalContext ctx)
        {
            if (value == null) return null;
            var trimmed = value.TrimStart();
            if (trimmed.StartsWith("=")) return new Parser(trimmed.Substring(1), ctx).ParseAll();
            return Embedded.Replace(value, m => Convert.ToString(new Parser(m.Groups[1].Value, ctx).ParseAll(), CultureInfo.CurrentCulture));
        }

        public static object Evaluate(object value, EvalContext ctx) => value is string s ? Evaluate(s, ctx) : value;

        sealed class Parser
        {
            readonly string s; int i; readonly EvalContext ctx;
            public Parser(string text, EvalContext ctx) { s = text; this.ctx = ctx; }

            public object ParseAll() { var v = Comparison(); Skip(); if (i < s.Length) throw new FormatException("Unexpected '" + s.Substring(i) + "' in expression '" + s + "'."); return v; }

            void Skip() { while (i < s.Length && char.IsWhiteSpace(s[i])) i++; }
            bool Eat(string tok)
            {
                Skip();
                if (string.Compare(s, i, tok, 0, tok.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
                if (char.IsLetter(tok[0]) && i + tok.Length < s.Length && char.IsLetterOrDigit(s[i + tok.Length])) return false;
                i += tok.Length; return true;
            }

            object Comparison()
            {
                var left = Concat();
                foreach (var op in new[] { "<>", ">=", "<=", "=", ">", "<" })
                    if (Eat(op)) return Compare(left, Concat(), op);
                return left;
            }

            static bool Compare(object a, object b, string op)
            {
                int c = Values.Compare(a, b);
                switch (op) { case "=": return c == 0; case "<>": return c != 0; case ">": return c > 0; case "<": return c < 0; case ">=": return c >= 0; default: return c <= 0; }
            }

            object Concat()
            {
                var v = Term();
                while (true)
                {
                    if (Eat("&")) v = Convert.ToString(v, CultureInfo.CurrentCulture) + Convert.ToString(Term(), CultureInfo.CurrentCulture);
                    else if (Eat("+")) { var r = Term(); v = v is string || r is string ? Convert.ToString(v) + Convert.ToString(r) : (object)(Values.Num(v) + Values.Num(r)); }
                    else if (Eat("-")) v = Values.Num(v) - Values.Num(Term());
                    else return v;
                }
            }

            object Term()
            {
                var v = Unary();
                while (true)
                {
                    if (Eat("*")) v = Values.Num(v) * Values.Num(Unary());
                    else if (Eat("/")) v = Values.Num(v) / Values.Num(Unary());
                    else if (Eat("Mod")) v = Values.Num(v) % Values.Num(Unary());
                    else return v;
                }
            }

            object Unary()
            {
                if (Eat("-")) return -Values.Num(Unary());
                if (Eat("Not")) return !Convert.ToBoolean(Unary());
                return Primary();
            }

            object Primary()
            {
                Skip();
                if (i >= s.Length) throw new FormatException("Incomplete expression '" + s + "'.");
                char c = s[i];
                if (c == '(') { i++; var v = Comparison(); Expect(")"); return v; }
                if (c == '"' || c == '\'')
                {
                    var sb = new StringBuilder(); i++;
                    while (i < s.Length) { if (s[i] == c) { if (i + 1 < s.Length && s[i + 1] == c) { sb.Append(c); i += 2; continue; } break; } sb.Append(s[i++]); }
                    Expect(c.ToString()); return sb.ToString();
                }
                if (char.IsDigit(c))
                {
                    int st = i; while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    var txt = s.Substring(st, i - st);
                    return txt.Contains(".") ? (object)double.Parse(txt, CultureInfo.InvariantCulture) : int.Parse(txt, CultureInfo.InvariantCulture);
                }
                var path = new List<string> { Ident() };
                while (Eat(".")) path.Add(Ident());
                Skip();
                if (i < s.Length && s[i] == '(')
                {
                    i++; var args = new List<object>();
                    string name = string.Join(".", path);
                    bool aggregate = IsAggregate(name);
                    int argStart = i;
                    Skip();
                    if (!Eat(")"))
                    {
                        do { if (aggregate) { argStart = i; SkipArg(); args.Add(s.Substring(argStart, i - argStart)); } else args.Add(Comparison()); } while (Eat(","));
                        Expect(")");
                    }
                    return aggregate ? Aggregate(name, (string)(args.FirstOrDefault() ?? "")) : Call(name, args);
                }
                return Resolve(path);
            }

            void SkipArg()
            {
                int depth = 0; bool q = false;
                for (; i < s.Length; i++)
                {
                    char ch = s[i];
                    if (ch == '"') q = !q;
                    else if (q) continue;
                    else if (ch == '(') depth++;
                    else if (ch == ')') { if (depth == 0) return; depth--; }
                    else if (ch == ',' && depth == 0) return;
                }
            }

            string Ident()
            {
                Skip();
                if (i < s.Length && s[i] == '[') { int e = s.IndexOf(']', i); var n = s.Substring(i + 1, e - i - 1); i = e + 1; return n; }
                int st = i; while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_')) i++;
                if (st == i) throw new FormatException("Name expected in expression '" + s + "'.");
                return s.Substring(st, i - st);
            }

            void Expect(string tok) { if (!Eat(tok)) throw new FormatException("'" + tok + "' expected in expression '" + s + "'."); }

            object Resolve(List<string> path)
            {
                var head = path[0];
                if (head.Equals("Fields", StringComparison.OrdinalIgnoreCase) && path.Count > 1) return EvalContext.Field(ctx.Row, path[1]);
                if (head.Equals("Parameters", StringComparison.OrdinalIgnoreCase) && path.Count > 1)
                    return ctx.Parameters.TryGetValue(path[1], out var p) ? p : null;
                if (head.Equals("PageNumber", StringComparison.OrdinalIgnoreCase)) return ctx.PageNumber;
                if (head.Equals("PageCount", StringComparison.OrdinalIgnoreCase)) return ctx.PageCount;
                if (head.Equals("ExecutionTime", StringComparison.OrdinalIgnoreCase)) return ctx.ExecutionTime;
                if (head.Equals("True", StringComparison.OrdinalIgnoreCase)) return true;
                if (head.Equals("False", StringComparison.OrdinalIgnoreCase)) return false;
                if (head.Equals("Nothing", StringComparison.OrdinalIgnoreCase) || head.Equals("Null", StringComparison.OrdinalIgnoreCase)) return null;
                return EvalContext.Field(ctx.Row, head);
            }

            static bool IsAggregate(string n) => new[] { "Count", "Sum", "Min", "Max", "Avg", "First", "Last" }.Contains(n, StringComparer.OrdinalIgnoreCase);

            object Aggregate(string name, string arg)
            {
                var vals = ctx.Scope.Select(r => string.IsNullOrWhiteSpace(arg) ? r : new Parser(arg, ctx.WithRow(r, ctx.Scope)).ParseAll()).ToList();
                switch (name.ToLowerInvariant())
                {
                    case "count": return vals.Count(v => v != null);
                    case "sum": return vals.Sum(Values.Num);
                    case "min": return vals.Where(v => v != null).OrderBy(v => v, Comparer<object>.Create(Values.Compare)).FirstOrDefault();
                    case "max": return vals.Where(v => v != null).OrderByDescending(v => v, Comparer<object>.Create(Values.Compare)).FirstOrDefault();
                    case "avg": return vals.Count == 0 ? 0 : vals.Average(Values.Num);
                    case "first": return vals.FirstOrDefault();
                    default: return vals.LastOrDefault();
                }
            }

            object Call(string name, List<object> a)
            {
                switch (name.ToLowerInvariant())
                {
                    case "cstr": return Convert.ToString(a[0], CultureInfo.CurrentCulture);
                    case "cint": return Convert.ToInt32(a[0], CultureInfo.CurrentCulture);
                    case "cdbl": return Values.Num(a[0]);
                    case "cdate": return Convert.ToDateTime(a[0], CultureInfo.CurrentCulture);
                    case "cbool": return Convert.ToBoolean(a[0], CultureInfo.CurrentCulture);
                    case "isnull": return a[0] ?? a[1];
                    case "iif": return Convert.ToBoolean(a[0]) ? a[1] : a[2];
                    case "now": return DateTime.Now;
                    case "today": return DateTime.Today;
                    case "format": return string.Format(CultureInfo.CurrentCulture, Convert.ToString(a[0]), a.Skip(1).ToArray());
                    case "len": return Convert.ToString(a[0]).Length;
                    case "substr": return Convert.ToString(a[0]).Substring(Convert.ToInt32(a[1]), Convert.ToInt32(a[2]));
                    case "trim": return Convert.ToString(a[0]).Trim();
                    case "toupper": return Convert.ToString(a[0]).ToUpper(CultureInfo.CurrentCulture);
                    case "tolower": return Convert.ToString(a[0]).ToLower(CultureInfo.CurrentCulture);
                }
                if (!UserFunctions().TryGetValue(name, out var methods))
                    throw new MissingMethodException("The function '" + name + "' is not known.");
                var m = methods.FirstOrDefault(x => x.GetParameters().Length == a.Count) ?? throw new MissingMethodException("No overload of '" + name + "' takes " + a.Count + " arguments.");
                var ps = m.GetParameters();
                var args = a.Select((v, k) => Values.ConvertTo(v, ps[k].ParameterType)).ToArray();
                return m.Invoke(null, args);
            }
        }
    }

    internal static class Values
    {
        public static double Num(object v) => v == null ? 0 : Convert.ToDouble(v, CultureInfo.CurrentCulture);

        public static object ConvertTo(object v, Type t)
        {
            if (v == null || t.IsInstanceOfType(v) || t == typeof(object)) return v;
            if (t == typeof(Guid)) return new Guid(Convert.ToString(v));
            var u = Nullable.GetUnderlyingType(t) ?? t;
            return Convert.ChangeType(v, u, CultureInfo.CurrentCulture);
        }

        public static int Compare(object a, object b)
        {
            if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
            if (IsNumber(a) && IsNumber(b)) return Num(a).CompareTo(Num(b));
            if (a is DateTime da && b != null) return da.CompareTo(Convert.ToDateTime(b, CultureInfo.CurrentCulture));
            if (a is bool ba) return ba.CompareTo(Convert.ToBoolean(b, CultureInfo.CurrentCulture));
            return string.Compare(Convert.ToString(a, CultureInfo.CurrentCulture), Convert.ToString(b, CultureInfo.CurrentCulture), StringComparison.OrdinalIgnoreCase);
        }

        static bool IsNumber(object o) => o is int || o is long || o is short || o is byte || o is double || o is float || o is decimal;

        /// <summary>Applies a Filter: Like takes % and * as wildcards.</summary>
        public static bool Passes(object left, FilterOperator op, object right)
        {
            switch (op)
            {
                case FilterOperator.Equal: return Compare(left, right) == 0;
                case FilterOperator.NotEqual: return Compare(left, right) != 0;
                case FilterOperator.GreaterThan: return Compare(left, right) > 0;
                case FilterOperator.GreaterOrEqual: return Compare(left, right) >= 0;
                case FilterOperator.LessThan: return Compare(left, right) < 0;
                case FilterOperator.LessOrEqual: return Compare(left, right) <= 0;
                case FilterOperator.Like:
                case FilterOperator.NotLike:
                    var pattern = "^" + Regex.Escape(Convert.ToString(right)).Replace("%", ".*").Replace(@"\*", ".*").Replace("_", ".") + "$";
                    bool like = Regex.IsMatch(Convert.ToString(left) ?? "", pattern, RegexOptions.IgnoreCase);
                    return op == FilterOperator.Like ? like : !like;
                case FilterOperator.In:
                case FilterOperator.NotIn:
                    bool inList = right is IEnumerable e && !(right is string) ? e.Cast<object>().Any(x => Compare(left, x) == 0) : Compare(left, right) == 0;
                    return op == FilterOperator.In ? inList : !inList;
                default: throw new NotSupportedException("The filter operator " + op + " is not supported.");
            }
        }
    }
}
