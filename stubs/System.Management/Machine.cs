// Stand-in for WMI (System.Management) on Linux. Usage: the run names a machine-description file in the environment
// variable IXVEVO_WMI (stubs/env.sh sets it to stubs/machine.xml unless already set; a test sets it before its first
// query). Layout: <machine><namespace name="root\cimv2"><object class="Win32_BaseBoard"><p name="Product">2AB5</p>
// </object></namespace></machine>. A <p> may carry type="uint16|sint32|boolean|..." and, for arrays, <v> children;
// a missing <p> reads as null. A method: <method name="GetOwnerSid"><out name="Sid">S-1-5-…</out>
// <out name="ReturnValue" type="uint32">0</out></method>. Every query re-reads the file. The stand-in evaluates
// WQL (SELECT * | props FROM class [WHERE p = 'v' / <> / != / < / > / LIKE / IS [NOT] NULL, AND, OR, NOT, ( )])
// and object paths (Class=@, Class.Key='v'); it holds no answers of its own.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace System.Management
{
    internal static class Machine
    {
        internal static string NormalizeNamespace(string path)
        {
            string s = (path ?? "").Replace('/', '\\');
            if (s.StartsWith("\\\\")) { int i = s.IndexOf('\\', 2); s = i < 0 ? "" : s.Substring(i + 1); }
            int colon = s.IndexOf(':');
            if (colon >= 0) s = s.Substring(0, colon);
            return s.Length == 0 ? "root\\cimv2" : s.ToLowerInvariant();
        }

        static IEnumerable<XElement> Objects(string ns, string className)
        {
            string file = Environment.GetEnvironmentVariable("IXVEVO_WMI");
            if (string.IsNullOrEmpty(file) || !IO.File.Exists(file)) return Enumerable.Empty<XElement>();
            return XDocument.Load(file).Root.Elements("namespace")
                .Where(n => NormalizeNamespace((string)n.Attribute("name")) == NormalizeNamespace(ns))
                .Elements("object")
                .Where(o => string.Equals((string)o.Attribute("class"), className, StringComparison.OrdinalIgnoreCase))
                .ToList();
        }

        internal static object Value(XElement p)
        {
            string type = ((string)p.Attribute("type") ?? "string").ToLowerInvariant();
            if (type.EndsWith("[]"))
            {
                var items = p.Elements("v").Select(v => Scalar(type.Substring(0, type.Length - 2), v.Value)).ToArray();
                var array = Array.CreateInstance(Scalar(type.Substring(0, type.Length - 2), "0").GetType(), items.Length);
                Array.Copy(items, array, items.Length);
                return array;
            }
            return Scalar(type, p.Value);
        }

        static object Scalar(string type, string s)
        {
            var c = CultureInfo.InvariantCulture;
            switch (type)
            {
                case "uint8": return byte.Parse(s, c);
                case "sint8": return sbyte.Parse(s, c);
                case "uint16": return ushort.Parse(s, c);
                case "sint16": return short.Parse(s, c);
                case "uint32": return uint.Parse(s, c);
                case "sint32": return int.Parse(s, c);
                case "uint64": return ulong.Parse(s, c);
                case "sint64": return long.Parse(s, c);
                case "real32": return float.Parse(s, c);
                case "real64": return double.Parse(s, c);
                case "boolean": return bool.Parse(s);
                default: return s;
            }
        }

        internal static Dictionary<string, object> Properties(XElement o) =>
            o.Elements("p").ToDictionary(p => (string)p.Attribute("name"), Value, StringComparer.OrdinalIgnoreCase);

        // WQL: SELECT * | a, b FROM Class [WHERE condition]
        internal static List<ManagementObject> Query(string ns, string wql)
        {
            var m = Regex.Match(wql ?? "", @"^\s*select\s+(?<props>.+?)\s+from\s+(?<cls>\w+)(\s+where\s+(?<where>.*))?\s*$",
                RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (!m.Success) throw new ManagementException("Invalid query");
            string props = m.Groups["props"].Value.Trim();
            string[] selected = props == "*" ? null : props.Split(',').Select(x => x.Trim()).ToArray();
            Func<Dictionary<string, object>, bool> filter = _ => true;
            if (m.Groups["where"].Success) filter = new Condition(m.Groups["where"].Value).Parse();
            var result = new List<ManagementObject>();
            foreach (var o in Objects(ns, m.Groups["cls"].Value))
            {
                var all = Properties(o);
                if (!filter(all)) continue;
                var shown = selected == null ? all
                    : selected.ToDictionary(s => s, s => all.TryGetValue(s, out var v) ? v : null, StringComparer.OrdinalIgnoreCase);
                result.Add(new ManagementObject(o, shown, selected != null));
            }
            return result;
        }

        // Object path: Class=@ (singleton) or Class.Key='value'[,Key2=…]
        internal static XElement Resolve(string ns, string path)
        {
            string p = path ?? "";
            int colon = p.LastIndexOf(':');
            if (colon >= 0) { ns = p.Substring(0, colon); p = p.Substring(colon + 1); }
            var m = Regex.Match(p, @"^(?<cls>\w+)(=@|\.(?<keys>.*))?$");
            if (!m.Success) throw new ManagementException("Invalid object path");
            string where = m.Groups["keys"].Success ? m.Groups["keys"].Value.Replace(",", " AND ") : null;
            var filter = where == null ? (_ => true) : new Condition(where).Parse();
            foreach (var o in Objects(ns, m.Groups["cls"].Value))
                if (filter(Properties(o))) return o;
            throw new ManagementException("Not found");
        }

        // Recursive-descent evaluator of a WQL WHERE clause.
        sealed class Condition
        {
            readonly List<string> tokens = new List<string>();
            int pos;

            public Condition(string text)
            {
                var re = new Regex(@"\s*(?:(?<t>'(?:\\.|[^'\\])*'|""(?:\\.|[^""\\])*""|<>|!=|<=|>=|[=<>()]|[^\s=<>!()'""]+))",
                    RegexOptions.Singleline);
                foreach (Match t in re.Matches(text)) tokens.Add(t.Groups["t"].Value);
            }

            string Peek => pos < tokens.Count ? tokens[pos] : "";
            bool Accept(string word) { if (string.Equals(Peek, word, StringComparison.OrdinalIgnoreCase)) { pos++; return true; } return false; }

            public Func<Dictionary<string, object>, bool> Parse()
            {
                var f = Or();
                if (pos != tokens.Count) throw new ManagementException("Invalid query");
                return f;
            }

            Func<Dictionary<string, object>, bool> Or()
            {
                var left = And();
                while (Accept("or")) { var l = left; var r = And(); left = o => l(o) || r(o); }
                return left;
            }

            Func<Dictionary<string, object>, bool> And()
            {
                var left = Not();
                while (Accept("and")) { var l = left; var r = Not(); left = o => l(o) && r(o); }
                return left;
            }

            Func<Dictionary<string, object>, bool> Not()
            {
                if (Accept("not")) { var inner = Not(); return o => !inner(o); }
                if (Accept("("))
                {
                    var inner = Or();
                    if (!Accept(")")) throw new ManagementException("Invalid query");
                    return inner;
                }
                string prop = tokens[pos++];
                if (Accept("is"))
                {
                    bool negate = Accept("not");
                    if (!Accept("null")) throw new ManagementException("Invalid query");
                    return o => (Get(o, prop) == null) != negate;
                }
                string op = tokens[pos++].ToLowerInvariant();
                object literal = Literal(tokens[pos++]);
                if (op == "like")
                {
                    var like = new Regex("^" + Regex.Replace(Regex.Escape(literal as string ?? ""), @"%|_|\\\[", x =>
                        x.Value == "%" ? ".*" : x.Value == "_" ? "." : "[") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    return o => Get(o, prop) is object v && like.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture));
                }
                return o =>
                {
                    object v = Get(o, prop);
                    if (v == null || literal == null) return false;
                    int c = Compare(v, literal);
                    switch (op)
                    {
                        case "=": return c == 0;
                        case "<>": case "!=": return c != 0;
                        case "<": return c < 0;
                        case ">": return c > 0;
                        case "<=": return c <= 0;
                        case ">=": return c >= 0;
                        default: throw new ManagementException("Invalid query");
                    }
                };
            }

            static object Get(Dictionary<string, object> o, string prop) => o.TryGetValue(prop, out var v) ? v : null;

            static object Literal(string t)
            {
                if (t.StartsWith("'") || t.StartsWith("\""))
                    return Regex.Replace(t.Substring(1, t.Length - 2), @"\\(.)", "$1");
                if (t.Equals("null", StringComparison.OrdinalIgnoreCase)) return null;
                if (t.Equals("true", StringComparison.OrdinalIgnoreCase)) return true;
                if (t.Equals("false", StringComparison.OrdinalIgnoreCase)) return false;
                return decimal.Parse(t, CultureInfo.InvariantCulture);
            }

            static int Compare(object v, object literal)
            {
                if (v is bool b) return b.CompareTo(Convert.ToBoolean(literal, CultureInfo.InvariantCulture));
                if (!(v is string) && decimal.TryParse(Convert.ToString(literal, CultureInfo.InvariantCulture),
                        NumberStyles.Any, CultureInfo.InvariantCulture, out var d))
                    return Convert.ToDecimal(v, CultureInfo.InvariantCulture).CompareTo(d);
                return string.Compare(Convert.ToString(v, CultureInfo.InvariantCulture),
                    Convert.ToString(literal, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
