// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
// The structured query (QueryList/Query/Select/Suppress) and the XPath subset Windows evaluates
// against each event: paths with predicates, and/or/not, comparisons, band() and timediff().
using System.Globalization;
using System.Xml;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader;

/// <summary>
/// Compiles an event query into tests on an event's XML. Parse turns a bare XPath, or each Select
/// and Suppress element of a Query or QueryList, into a test paired with the channel path it
/// applies to. Matches accepts an event when some applicable Select test passes and no applicable
/// Suppress test does. The nested XPathParser splits the text into tokens and parses it by
/// recursive descent (or, and, comparison, value, function, path, step) into delegates that run
/// against a node set, with a shared empty array standing for the document node whose only child is
/// the event. Values are plain objects (bool, decimal, string, node set or the NaN marker) that
/// Truth, StringOf and Compare convert. Compare treats a node set as true when any of its nodes
/// compares true, and orders two strings as numbers, then as times, then as case-insensitive text.
/// Every parse error the shown code raises uses the same invalid-query code.
/// </summary>
internal sealed class EventQuery
{
    private const int InvalidQuery = 15001;

    private readonly List<(string? Path, Func<XElement, DateTime, bool> Test)> _select = [];
    private readonly List<(string? Path, Func<XElement, DateTime, bool> Test)> _suppress = [];

    /// <summary>Parses a bare XPath or a QueryList; anything else fails as ERROR_EVT_INVALID_QUERY.</summary>
    public static EventQuery Parse(string? text)
    {
        var query = new EventQuery();
        text = string.IsNullOrWhiteSpace(text) ? "*" : text.Trim();
        if (!text.StartsWith('<'))
        {
            query._select.Add((null, XPathParser.Compile(text)));
            return query;
        }
        XElement root;
        try
        {
            root = XElement.Parse(text);
        }
        catch (XmlException)
        {
            throw EventLogException.For(InvalidQuery);
        }
        var queries = root.Name.LocalName switch
        {
            "QueryList" => root.Elements().Where(e => e.Name.LocalName == "Query").ToList(),
            "Query" => [root],
            _ => throw EventLogException.For(InvalidQuery),
        };
        foreach (var q in queries)
        {
            var queryPath = q.Attribute("Path")?.Value;
            foreach (var part in q.Elements())
            {
                var entry = (part.Attribute("Path")?.Value ?? queryPath, XPathParser.Compile(part.Value));
                switch (part.Name.LocalName)
                {
                    case "Select": query._select.Add(entry); break;
                    case "Suppress": query._suppress.Add(entry); break;
                    default: throw EventLogException.For(InvalidQuery);
                }
            }
        }
        if (query._select.Count == 0)
        {
            throw EventLogException.For(InvalidQuery);
        }
        return query;
    }

    /// <summary>The channels the Select parts name, or <paramref name="defaultPath"/> when they name none.</summary>
    public IReadOnlyList<string> Paths(string defaultPath)
    {
        var paths = _select.Select(s => s.Path ?? defaultPath).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        return paths.Count == 0 ? [defaultPath] : paths;
    }

    /// <summary>Whether an event of <paramref name="path"/> is selected and not suppressed.</summary>
    public bool Matches(XElement evt, string? path, DateTime nowUtc)
    {
        bool Applies(string? p) => p is null || path is null || string.Equals(p, path, StringComparison.OrdinalIgnoreCase);
        return _select.Any(s => Applies(s.Path) && s.Test(evt, nowUtc))
            && !_suppress.Any(s => Applies(s.Path) && s.Test(evt, nowUtc));
    }

    /// <summary>Recursive-descent parser that compiles an XPath expression into a test of one event.</summary>
    private sealed class XPathParser
    {
        private static readonly object NaN = new();

        // The document node: the context of a top-level path, told apart from an empty node set by reference.
        private static readonly XObject[] Root = [];
        private readonly List<string> _tokens;
        private int _at;

        private XPathParser(List<string> tokens) => _tokens = tokens;

        // The evaluation context: the current node set, the event (for the root) and "now".
        private delegate object Eval(IReadOnlyList<XObject> context, XElement evt, DateTime nowUtc);

        public static Func<XElement, DateTime, bool> Compile(string text)
        {
            var parser = new XPathParser(Tokenize(text));
            var expr = parser.ParseOr();
            if (parser.Peek is not null)
            {
                throw EventLogException.For(InvalidQuery);
            }
            // The root context is the document node, whose only child is the event.
            return (evt, now) => Truth(expr(Root, evt, now));
        }

        private string? Peek => _at < _tokens.Count ? _tokens[_at] : null;

        private string Next() => _at < _tokens.Count ? _tokens[_at++] : throw EventLogException.For(InvalidQuery);

        private void Expect(string token)
        {
            if (Next() != token)
            {
                throw EventLogException.For(InvalidQuery);
            }
        }

        private Eval ParseOr()
        {
            var left = ParseAnd();
            while (Peek == "or")
            {
                _at++;
                var (l, r) = (left, ParseAnd());
                left = (c, e, n) => Truth(l(c, e, n)) || Truth(r(c, e, n));
            }
            return left;
        }

        private Eval ParseAnd()
        {
            var left = ParseComparison();
            while (Peek == "and")
            {
                _at++;
                var (l, r) = (left, ParseComparison());
                left = (c, e, n) => Truth(l(c, e, n)) && Truth(r(c, e, n));
            }
            return left;
        }

        private Eval ParseComparison()
        {
            var left = ParseValue();
            if (Peek is "=" or "!=" or "<" or "<=" or ">" or ">=")
            {
                var op = Next();
                var right = ParseValue();
                return (c, e, n) => Compare(left(c, e, n), op, right(c, e, n));
            }
            return left;
        }

        private Eval ParseValue()
        {
            var token = Next();
            if (token == "(")
            {
                var inner = ParseOr();
                Expect(")");
                return inner;
            }
            if (token[0] is '\'' or '"')
            {
                var s = token[1..^1];
                return (_, _, _) => s;
            }
            if (char.IsDigit(token[0]))
            {
                var number = ParseNumber(token) ?? throw EventLogException.For(InvalidQuery);
                return (_, _, _) => number;
            }
            if (Peek == "(" && token is not ("*" or "@"))
            {
                return ParseFunction(token);
            }
            _at--;
            return ParsePath();
        }

        private Eval ParseFunction(string name)
        {
            Expect("(");
            var args = new List<Eval>();
            if (Peek != ")")
            {
                args.Add(ParseOr());
                while (Peek == ",")
                {
                    _at++;
                    args.Add(ParseOr());
                }
            }
            Expect(")");
            return (name, args.Count) switch
            {
                ("not", 1) => (c, e, n) => !Truth(args[0](c, e, n)),
                ("true", 0) => (_, _, _) => true,
                ("false", 0) => (_, _, _) => false,
                // band() is a bitwise and of two 64-bit values; a non-zero result counts as true.
                ("band", 2) => (c, e, n) => ToUlong(args[0](c, e, n)) is { } a && ToUlong(args[1](c, e, n)) is { } b ? (decimal)(a & b) : NaN,
                // timediff() is how many milliseconds before now the time was.
                ("timediff", 1) => (c, e, n) => ParseTime(StringOf(args[0](c, e, n))) is { } t ? (decimal)(n - t).TotalMilliseconds : NaN,
                _ => throw EventLogException.For(InvalidQuery),
            };
        }

        private Eval ParsePath()
        {
            var steps = new List<Eval> { ParseStep() };
            while (Peek == "/")
            {
                _at++;
                steps.Add(ParseStep());
            }
            return (c, e, n) =>
            {
                var set = c;
                foreach (var step in steps)
                {
                    set = (IReadOnlyList<XObject>)step(set, e, n);
                }
                return set;
            };
        }

        private Eval ParseStep()
        {
            var token = Next();
            var attribute = token == "@";
            var name = attribute ? Next() : token;
            if (!(name == "*" || char.IsLetter(name[0]) || name[0] == '_'))
            {
                throw EventLogException.For(InvalidQuery);
            }
            var predicates = new List<Eval>();
            while (Peek == "[")
            {
                _at++;
                predicates.Add(ParseOr());
                Expect("]");
            }
            return (c, e, n) =>
            {
                IEnumerable<XObject> found;
                if (ReferenceEquals(c, Root))
                {
                    // From the document node only the event itself is a child.
                    found = !attribute && (name == "*" || e.Name.LocalName == name) ? [e] : [];
                }
                else if (attribute)
                {
                    found = c.OfType<XElement>().SelectMany(x => x.Attributes()).Where(a => name == "*" || a.Name.LocalName == name);
                }
                else
                {
                    found = c.OfType<XElement>().SelectMany(x => x.Elements()).Where(x => name == "*" || x.Name.LocalName == name);
                }
                return found.Where(node => predicates.All(p => Truth(p([node], e, n)))).ToList();
            };
        }

        private static bool Truth(object value) => value switch
        {
            bool b => b,
            decimal d => d != 0,
            string s => s.Length > 0,
            IReadOnlyList<XObject> set => set.Count > 0,
            _ => false,
        };

        private static string? StringOf(object value) => value switch
        {
            string s => s,
            decimal d => d.ToString(CultureInfo.InvariantCulture),
            IReadOnlyList<XObject> set => set.Count == 0 ? null : NodeText(set[0]),
            _ => null,
        };

        private static string NodeText(XObject node) => node is XAttribute a ? a.Value : ((XElement)node).Value;

        private static ulong? ToUlong(object value) => value switch
        {
            decimal d => d < 0 ? unchecked((ulong)(long)d) : d <= ulong.MaxValue ? (ulong)d : null,
            _ => StringOf(value) is { } s && ParseNumber(s) is decimal n ? ToUlong(n) : null,
        };

        private static object Compare(object left, string op, object right)
        {
            // A node set compares true when any of its nodes does, as in XPath 1.0.
            if (left is IReadOnlyList<XObject> ls)
            {
                return ls.Any(node => (bool)Compare(NodeText(node), op, right));
            }
            if (right is IReadOnlyList<XObject> rs)
            {
                return rs.Any(node => (bool)Compare(left, op, NodeText(node)));
            }
            if (left is bool || right is bool)
            {
                return Order(Truth(left).CompareTo(Truth(right)), op);
            }
            if (left == NaN || right == NaN)
            {
                return false;
            }
            if (left is decimal || right is decimal)
            {
                var a = left as decimal? ?? ParseNumber((string)left);
                var b = right as decimal? ?? ParseNumber((string)right);
                return a is { } x && b is { } y && Order(x.CompareTo(y), op);
            }
            var ls2 = (string)left;
            var rs2 = (string)right;
            if (op is "=" or "!=")
            {
                return string.Equals(ls2, rs2, StringComparison.OrdinalIgnoreCase) == (op == "=");
            }
            // Ordering between strings: numbers as numbers, times (SystemTime) as times, else text.
            if (ParseNumber(ls2) is { } ln && ParseNumber(rs2) is { } rn)
            {
                return Order(ln.CompareTo(rn), op);
            }
            if (ParseTime(ls2) is { } lt && ParseTime(rs2) is { } rt)
            {
                return Order(lt.CompareTo(rt), op);
            }
            return Order(string.Compare(ls2, rs2, StringComparison.OrdinalIgnoreCase), op);
        }

        private static bool Order(int sign, string op) => op switch
        {
            "=" => sign == 0,
            "!=" => sign != 0,
            "<" => sign < 0,
            "<=" => sign <= 0,
            ">" => sign > 0,
            _ => sign >= 0,
        };

        private static decimal? ParseNumber(string text) => EventLogRecord.Number(text);

        private static DateTime? ParseTime(string? text) =>
            text is { Length: >= 10 } && text.Contains('-') && DateTime.TryParse(text, CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var t) ? t : null;

        private static List<string> Tokenize(string text)
        {
            var tokens = new List<string>();
            var i = 0;
            while (i < text.Length)
            {
                var ch = text[i];
                if (char.IsWhiteSpace(ch))
                {
                    i++;
                }
                else if (ch is '\'' or '"')
                {
                    var end = text.IndexOf(ch, i + 1);
                    if (end < 0)
                    {
                        throw EventLogException.For(InvalidQuery);
                    }
                    tokens.Add(text[i..(end + 1)]);
                    i = end + 1;
                }
                else if (ch is '!' or '<' or '>')
                {
                    var two = i + 1 < text.Length && text[i + 1] == '=';
                    if (ch == '!' && !two)
                    {
                        throw EventLogException.For(InvalidQuery);
                    }
                    tokens.Add(text.Substring(i, two ? 2 : 1));
                    i += two ? 2 : 1;
                }
                else if ("()[]/@,=*".Contains(ch))
                {
                    tokens.Add(ch.ToString());
                    i++;
                }
                else if (char.IsLetterOrDigit(ch) || ch is '_' or '.')
                {
                    var start = i;
                    while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] is '_' or '-' or '.' or ':'))
                    {
                        i++;
                    }
                    tokens.Add(text[start..i]);
                }
                else
                {
                    throw EventLogException.For(InvalidQuery);
                }
            }
            return tokens;
        }
    }
}
