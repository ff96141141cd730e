// Stand-in for Telerik Reporting's expression engine: evaluates the expressions the callers write ("=Fields.X", "=Parameters.X.Value", literals, operators, built-in and user functions).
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
    /// <summary>What an expression can see: the current data row, the report parameters and the page.</summary>
    internal sealed class EvalContext
    {
        /// <summary>
        /// Expressions here are read with only the operators =, Is Null, +, - and Mod, the
        /// aggregates Sum and Count, and eight built-in functions, with user functions tried after
        /// those. Telerik Reporting's engine also has *, /, &lt;&gt;, &lt;, &gt;, And, Or and Not,
        /// aggregates such as Avg, Min and Max, and many more built-in functions. Here these end in
        /// a FormatException or an InvalidOperationException instead of a value, unless a user
        /// function happens to carry the same name.
        /// </summary>
        internal object Row;
        /// <summary>The data object of the item being processed (for a table filter: the row the table sits in).</summary>
        internal object ItemRow;
        /// <summary>The rows Sum and Count run over: those of the group, table or report being printed.</summary>
        internal IList<object> ScopeRows;
        internal IDictionary<string, object> Parameters;
        internal int PageNumber;
        internal int PageCount;
    }

    internal static class ExpressionEvaluator
    {
        /// <summary>A value starting with "=" is an expression; anything else is literal text.</summary>
        internal static object Evaluate(object value, EvalContext ctx)
        {
            if (!(value is string text) || !text.TrimStart().StartsWith("=")) return value;
            var parser = new Parser(text.TrimStart().Substring(1), ctx);
            return parser.ParseAll();
        }

        internal static bool FilterHolds(Filter filter, EvalContext ctx)
        {
            var left = Evaluate(filter.Expression, ctx);
            var right = Evaluate(filter.Value, ctx);
            switch (filter.Operator)
            {
                case FilterOperator.NotEqual: return Compare(left, right) != 0;
                case FilterOperator.GreaterThan: return Compare(left, right) > 0;
                case FilterOperator.Like:
                    var pattern = "^" + Regex.Escape(ToText(right)).Replace("%", ".*").Replace("\\*", ".*").Replace("_", ".").Replace("\\?", ".") + "$";
                    return Regex.IsMatch(ToText(left), pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
                // Every filter operator other than NotEqual, GreaterThan and Like falls into an
                // equality test here. Telerik Reporting gives each operator, such as LessThan or
                // In, its own test.
                default: return Compare(left, right) == 0;
            }
        }

        #region Values

        internal static object Clean(object value) => value is DBNull ? null : value;

        internal static string ToText(object value)
        {
            value = Clean(value);
            switch (value)
            {
                case null: return string.Empty;
                case string s: return s;
                case bool b: return b ? "True" : "False";
                case IFormattable f: return f.ToString(null, CultureInfo.CurrentCulture);
                default: return value.ToString();
            }
        }

        internal static bool ToBool(object value)
        {
            value = Clean(value);
            switch (value)
            {
                case null: return false;
                case bool b: return b;
                case string s: return bool.TryParse(s, out var r) ? r : (double.TryParse(s, out var d) && d != 0);
                default: return Convert.ToDouble(value, CultureInfo.CurrentCulture) != 0;
            }
        }

        private static bool IsNumber(object v) =>
            v is byte || v is sbyte || v is short || v is ushort || v is int || v is uint || v is long || v is ulong ||
            v is float || v is double || v is decimal;

        private static bool TryNumber(object v, out double d)
        {
            d = 0;
            if (IsNumber(v)) { d = Convert.ToDouble(v, CultureInfo.InvariantCulture); return true; }
            return v is string s && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d);
        }

        /// <summary>Numbers compare as numbers (a numeric string counts when the other side is a number), dates as dates, the rest as text.</summary>
        internal static int Compare(object a, object b)
        {
            a = Clean(a);
            b = Clean(b);
            if (a == null && b == null) return 0;
            if ((IsNumber(a) || IsNumber(b)) && TryNumber(a, out var x) && TryNumber(b, out var y)) return x.CompareTo(y);
            if (a is DateTime da && b is DateTime db) return da.CompareTo(db);
            return string.Compare(ToText(a), ToText(b), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>A field of a data row: a column of a DataRowView or DataRow, a key of a dictionary, or a property of an object.</summary>
        internal static object GetField(object row, string name)
        {
            switch (row)
            {
                case null: return null;
                case DataRowView view: return GetField(view.Row, name);
                case DataRow dataRow:
                    if (!dataRow.Table.Columns.Contains(name)) throw new InvalidOperationException("The field '" + name + "' is not in the data source.");
                    return Clean(dataRow[name]);
                case IDictionary dict: return Clean(dict[name]);
                case Processing.DataItem item: return GetField(item.RawData, name);
            }
            var type = row.GetType();
            var prop = type.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (prop != null && prop.GetIndexParameters().Length == 0) return Clean(prop.GetValue(row, null));
            var field = type.GetField(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (field != null) return Clean(field.GetValue(row));
            throw new InvalidOperationException("The field '" + name + "' is not in the data source.");
        }

        #endregion

        #region Functions

        private static readonly Dictionary<string, MethodInfo> UserFunctions = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private static readonly HashSet<Assembly> Scanned = new HashSet<Assembly>();

        /// <summary>Functions marked with FunctionAttribute in any loaded assembly, by Namespace.Name.</summary>
        private static MethodInfo FindUserFunction(string name)
        {
            lock (UserFunctions)
            {
                if (UserFunctions.TryGetValue(name, out var found)) return found;
                foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    if (!Scanned.Add(assembly) || assembly.IsDynamic) continue;
                    Type[] types;
                    try { types = assembly.GetTypes(); }
                    catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
                    foreach (var type in types)
                    {
                        // Under Mono the types handed back may still fail on use (a WPF base class that is not there); those are left out.
                        try
                        {
                            foreach (var method in type.GetMethods(BindingFlags.Public | BindingFlags.Static))
                            {
                                var attr = method.GetCustomAttribute<FunctionAttribute>();
                                if (attr == null) continue;
                                var key = string.IsNullOrEmpty(attr.Namespace) ? method.Name : attr.Namespace + "." + method.Name;
                                if (!UserFunctions.ContainsKey(key)) UserFunctions[key] = method;
                            }
                        }
                        catch (Exception e) when (e is TypeLoadException || e is System.IO.FileNotFoundException || e is System.IO.FileLoadException) { }
                    }
                }
                UserFunctions.TryGetValue(name, out found);
                return found;
            }
        }

        private static object CallFunction(string name, List<object> args, EvalContext ctx)
        {
            switch (name.ToUpperInvariant())
            {
                case "NOW": return DateTime.Now;
                case "CSTR": return ToText(args[0]);
                case "CINT": return Convert.ToInt32(Clean(args[0]) ?? 0, CultureInfo.CurrentCulture);
                case "LEN": return ToText(args[0]).Length;
                case "IIF": return ToBool(args[0]) ? args[1] : args[2];
                case "ISNULL": return Clean(args[0]) ?? args[1];
                case "FORMAT": return string.Format(CultureInfo.CurrentCulture, ToText(args[0]), args.Skip(1).Select(Clean).ToArray());
                case "SUBSTR":
                    var s = ToText(args[0]);
                    var start = Math.Min(Convert.ToInt32(args[1], CultureInfo.InvariantCulture), s.Length);
                    var length = args.Count > 2 ? Math.Min(Convert.ToInt32(args[2], CultureInfo.InvariantCulture), s.Length - start) : s.Length - start;
                    return s.Substring(start, length);
            }
            var method = FindUserFunction(name) ?? throw new InvalidOperationException("The expression calls '" + name + "', which is not a known function.");
            var parameters = method.GetParameters();
            if (parameters.Length != args.Count) throw new InvalidOperationException("'" + name + "' takes " + parameters.Length + " argument(s).");
            var values = new object[args.Count];
            for (int i = 0; i < args.Count; i++) values[i] = ConvertTo(args[i], parameters[i].ParameterType);
            try { return method.Invoke(null, values); }
            catch (TargetInvocationException e) { throw e.InnerException ?? e; }
        }

        private static object ConvertTo(object value, Type type)
        {
            value = Clean(value);
            if (value == null) return type.IsValueType && Nullable.GetUnderlyingType(type) == null ? Activator.CreateInstance(type) : null;
            if (type.IsInstanceOfType(value)) return value;
            var target = Nullable.GetUnderlyingType(type) ?? type;
            if (target.IsEnum) return Enum.ToObject(target, Convert.ToInt64(value, CultureInfo.InvariantCulture));
            if (target == typeof(string)) return ToText(value);
            if (target == typeof(bool)) return ToBool(value);
            return Convert.ChangeType(value, target, CultureInfo.CurrentCulture);
        }

        #endregion

        /// <summary>A recursive-descent parser that evaluates as it reads.</summary>
        private sealed class Parser
        {
            private readonly List<string> _tokens;
            private EvalContext _ctx;
            private int _pos;

            internal Parser(string text, EvalContext ctx)
            {
                _ctx = ctx;
                _tokens = Tokenize(text);
            }

            private static List<string> Tokenize(string text)
            {
                var tokens = new List<string>();
                int i = 0;
                while (i < text.Length)
                {
                    char c = text[i];
                    if (char.IsWhiteSpace(c)) { i++; continue; }
                    if (c == '"' || c == '\'')
                    {
                        var sb = new StringBuilder("\"");
                        i++;
                        while (i < text.Length)
                        {
                            if (text[i] == c && i + 1 < text.Length && text[i + 1] == c) { sb.Append(c); i += 2; continue; }
                            if (text[i] == c) break;
                            sb.Append(text[i++]);
                        }
                        if (i >= text.Length) throw new FormatException("An expression string is not closed.");
                        i++;
                        tokens.Add(sb.ToString());
                        continue;
                    }
                    if (char.IsDigit(c))
                    {
                        int start = i;
                        while (i < text.Length && (char.IsDigit(text[i]) || text[i] == '.')) i++;
                        tokens.Add(text.Substring(start, i - start));
                        continue;
                    }
                    if (char.IsLetter(c) || c == '_')
                    {
                        int start = i;
                        while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_')) i++;
                        tokens.Add(text.Substring(start, i - start));
                        continue;
                    }
                    tokens.Add(c.ToString());
                    i++;
                }
                return tokens;
            }

            private string Peek => _pos < _tokens.Count ? _tokens[_pos] : null;

            private bool Accept(string token)
            {
                if (Peek != null && string.Equals(Peek, token, StringComparison.OrdinalIgnoreCase) && !Peek.StartsWith("\""))
                {
                    _pos++;
                    return true;
                }
                return false;
            }

            private void Expect(string token)
            {
                if (!Accept(token)) throw new FormatException("'" + token + "' expected in the expression.");
            }

            internal object ParseAll()
            {
                var value = ParseComparison();
                if (_pos < _tokens.Count) throw new FormatException("Unexpected '" + Peek + "' in the expression.");
                return value;
            }

            private object ParseComparison()
            {
                var left = ParseAdditive();
                while (true)
                {
                    if (Accept("Is"))
                    {
                        Expect("Null");
                        left = Clean(left) == null;
                    }
                    else if (Accept("=")) left = Compare(left, ParseAdditive()) == 0;
                    else return left;
                }
            }

            /// <summary>"+" joins text when either side is text and adds numbers otherwise; "-" subtracts.</summary>
            private object ParseAdditive()
            {
                var left = ParseMultiplicative();
                while (true)
                {
                    bool plus = Accept("+");
                    if (!plus && !Accept("-")) return left;
                    var right = ParseMultiplicative();
                    if (plus && (left is string || right is string)) left = ToText(left) + ToText(right);
                    else left = Add(left, right, plus ? 1 : -1);
                }
            }

            /// <summary>"Mod" gives the remainder of whole numbers: 9 Mod 2 is 1.</summary>
            private object ParseMultiplicative()
            {
                var left = ParsePrimary();
                while (Accept("Mod"))
                {
                    var right = ParsePrimary();
                    left = Convert.ToInt64(Clean(left) ?? 0, CultureInfo.CurrentCulture) % Convert.ToInt64(Clean(right) ?? 0, CultureInfo.CurrentCulture);
                }
                return left;
            }

            private static object Add(object a, object b, int sign)
            {
                if ((Clean(a) ?? 0) is int x && (Clean(b) ?? 0) is int y) return x + sign * y;
                return Convert.ToDouble(Clean(a) ?? 0, CultureInfo.CurrentCulture) + sign * Convert.ToDouble(Clean(b) ?? 0, CultureInfo.CurrentCulture);
            }

            /// <summary>Sum adds the argument over the scope rows, Count counts the rows where it is not null.</summary>
            private object Aggregate(bool sum)
            {
                int start = _pos, depth = 0;
                for (; _pos < _tokens.Count; _pos++)
                {
                    if (_tokens[_pos] == "(") depth++;
                    else if (_tokens[_pos] == ")" && depth-- == 0) break;
                }
                int end = _pos;
                Expect(")");
                object total = 0;
                int count = 0;
                var outer = _ctx;
                foreach (var row in outer.ScopeRows ?? new List<object> { outer.Row })
                {
                    _ctx = new EvalContext { Row = row, ItemRow = outer.ItemRow, ScopeRows = outer.ScopeRows, Parameters = outer.Parameters, PageNumber = outer.PageNumber, PageCount = outer.PageCount };
                    _pos = start;
                    var value = Clean(ParseComparison());
                    if (_pos != end) throw new FormatException("')' expected in the expression.");
                    if (value == null) continue;
                    count++;
                    if (sum) total = Add(total, value, 1);
                }
                _ctx = outer;
                _pos = end + 1;
                return sum ? total : count;
            }

            private object ParsePrimary()
            {
                var token = Peek ?? throw new FormatException("The expression ends too early.");
                _pos++;
                if (token.StartsWith("\"")) return token.Substring(1);
                if (char.IsDigit(token[0]))
                    return token.Contains(".") ? (object)double.Parse(token, CultureInfo.InvariantCulture) : int.Parse(token, CultureInfo.InvariantCulture);
                if (token == "(")
                {
                    var inner = ParseComparison();
                    Expect(")");
                    return inner;
                }
                if (!(char.IsLetter(token[0]) || token[0] == '_')) throw new FormatException("Unexpected '" + token + "' in the expression.");

                var parts = new List<string> { token };
                while (Peek == "." && _pos + 1 < _tokens.Count)
                {
                    _pos++;
                    parts.Add(_tokens[_pos++]);
                }
                if (Accept("("))
                {
                    var name = string.Join(".", parts);
                    if (name.Equals("Sum", StringComparison.OrdinalIgnoreCase) || name.Equals("Count", StringComparison.OrdinalIgnoreCase))
                        return Aggregate(name.Equals("Sum", StringComparison.OrdinalIgnoreCase));
                    var args = new List<object>();
                    if (!Accept(")"))
                    {
                        do args.Add(ParseComparison()); while (Accept(","));
                        Expect(")");
                    }
                    return CallFunction(name, args, _ctx);
                }
                return Resolve(parts);
            }

            private object Resolve(List<string> parts)
            {
                string head = parts[0].ToUpperInvariant();
                object value;
                int next;
                switch (head)
                {
                    case "TRUE": return true;
                    case "FALSE": return false;
                    case "NOTHING":
                    case "NULL": return null;
                    case "PAGENUMBER": return _ctx.PageNumber;
                    case "PAGECOUNT": return _ctx.PageCount;
                    case "FIELDS":
                        if (parts.Count < 2) throw new FormatException("A field name is expected after Fields.");
                        value = GetField(_ctx.Row, parts[1]);
                        next = 2;
                        break;
                    case "PARAMETERS":
                        if (parts.Count < 2) throw new FormatException("A parameter name is expected after Parameters.");
                        if (_ctx.Parameters == null || !_ctx.Parameters.TryGetValue(parts[1], out value))
                            throw new InvalidOperationException("The report has no parameter '" + parts[1] + "'.");
                        value = Clean(value);
                        // Parameters.X.Label gives the same value as Parameters.X.Value here. In
                        // Telerik Reporting, Label gives the display label of the selected value.
                        next = parts.Count > 2 && (parts[2].Equals("Value", StringComparison.OrdinalIgnoreCase) || parts[2].Equals("Label", StringComparison.OrdinalIgnoreCase)) ? 3 : 2;
                        break;
                    case "REPORTITEM":
                        if (parts.Count < 2 || !parts[1].Equals("DataObject", StringComparison.OrdinalIgnoreCase))
                            throw new FormatException("Only ReportItem.DataObject is known.");
                        value = new Processing.DataItem(_ctx.ItemRow ?? _ctx.Row);
                        next = 2;
                        break;
                    default:
                        throw new InvalidOperationException("'" + string.Join(".", parts) + "' is not known in the expression.");
                }
                for (int i = next; i < parts.Count; i++) value = GetField(value, parts[i]);
                return value;
            }
        }
    }
}
