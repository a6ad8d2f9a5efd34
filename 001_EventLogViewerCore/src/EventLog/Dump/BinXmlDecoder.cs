using System.Buffers.Binary;
using System.Globalization;
using System.Text;
using System.Xml;

namespace EventLogViewer.Core.EventLog.Dump;

/// <summary>
/// Turns the binary XML of one chunk's event records into event XML text. Names, template
/// definitions and substitution values are addressed by offsets from the start of the chunk, so
/// one decoder serves one chunk and caches what its records share.
/// </summary>
/// <remarks>
/// Output follows the event log's own rendering: no whitespace between elements, attribute values
/// in single quotes, hex integers as <c>0x…</c>, GUIDs in braces (lower case), times as <c>…Z</c> in UTC.
/// Malformed data raises <see cref="InvalidDataException"/>; the caller drops that record.
/// </remarks>
internal sealed class BinXmlDecoder
{
    // Tokens; the 0x40 bit only says "more follows" and is masked off before these are compared.
    private const byte TokenEof = 0x00;
    private const byte TokenOpenStart = 0x01;
    private const byte TokenCloseStart = 0x02;
    private const byte TokenCloseEmpty = 0x03;
    private const byte TokenEnd = 0x04;
    private const byte TokenValue = 0x05;
    private const byte TokenAttribute = 0x06;
    private const byte TokenCData = 0x07;
    private const byte TokenCharRef = 0x08;
    private const byte TokenEntityRef = 0x09;
    private const byte TokenPITarget = 0x0A;
    private const byte TokenPIData = 0x0B;
    private const byte TokenTemplateInstance = 0x0C;
    private const byte TokenNormalSubstitution = 0x0D;
    private const byte TokenOptionalSubstitution = 0x0E;
    private const byte TokenFragmentHeader = 0x0F;

    private const byte TypeNull = 0x00;
    private const byte TypeString = 0x01;
    private const byte TypeBinXml = 0x21;
    private const byte ArrayFlag = 0x80;

    // Garbage can point a template at itself; nesting deeper than any real event is refused.
    private const int MaxDepth = 64;

    private readonly byte[] _chunk;
    private readonly Dictionary<int, string> _names = [];
    private readonly Dictionary<int, List<Node>> _templates = [];
    private int _depth;

    /// <param name="chunk">The whole chunk; every offset in its records is relative to its first byte.</param>
    public BinXmlDecoder(byte[] chunk) => _chunk = chunk;

    /// <summary>The event XML of the binary XML at <paramref name="offset"/>, <paramref name="length"/> bytes long.</summary>
    public string Decode(int offset, int length)
    {
        var pos = offset;
        var nodes = ParseFragment(ref pos, offset + length, inSubstitution: false);
        var sb = new StringBuilder(1024);
        Render(nodes, [], sb);
        return sb.ToString();
    }

    private abstract class Node;

    private sealed class ElementNode(string name) : Node
    {
        public string Name { get; } = name;
        public List<(string Name, List<Node> Value)> Attributes { get; } = [];
        /// <summary>Null for an element closed as empty (<c>&lt;x/&gt;</c>).</summary>
        public List<Node>? Children { get; set; }
    }

    /// <summary>Text still to be escaped.</summary>
    private sealed class TextNode(string text) : Node
    {
        public string Text { get; } = text;
    }

    /// <summary>Markup written as it is: character and entity references, CDATA, processing instructions.</summary>
    private sealed class MarkupNode(string xml) : Node
    {
        public string Xml { get; } = xml;
    }

    private sealed class SubstitutionNode(int id, bool optional) : Node
    {
        public int Id { get; } = id;
        public bool Optional { get; } = optional;
    }

    private sealed class InstanceNode(List<Node> template, Value[] values) : Node
    {
        public List<Node> Template { get; } = template;
        public Value[] Values { get; } = values;
    }

    /// <summary>One substitution value: its type and where its bytes lie in the chunk.</summary>
    private readonly record struct Value(byte Type, int Offset, int Size);

    // ---- parsing ----

    /// <summary>
    /// A fragment: fragment headers, then elements or template instances, up to the end-of-file
    /// token or <paramref name="end"/>. Elements written straight into a binary XML value carry no
    /// dependency identifier (<paramref name="inSubstitution"/>).
    /// </summary>
    private List<Node> ParseFragment(ref int pos, int end, bool inSubstitution)
    {
        var nodes = new List<Node>();
        while (pos < end)
        {
            var token = (byte)(Byte(pos) & ~0x40);
            if (token == TokenEof)
            {
                pos++;
                break;
            }
            switch (token)
            {
                case TokenFragmentHeader:
                    pos += 4;
                    break;
                case TokenTemplateInstance:
                    nodes.Add(ParseTemplateInstance(ref pos));
                    break;
                case TokenOpenStart:
                    nodes.Add(ParseElement(ref pos, end, dependency: !inSubstitution));
                    break;
                case TokenPITarget:
                    nodes.Add(ParseProcessingInstruction(ref pos));
                    break;
                default:
                    throw Bad(pos);
            }
        }
        return nodes;
    }

    private InstanceNode ParseTemplateInstance(ref int pos)
    {
        // Token, one unknown byte, the template's id, then where its definition lies.
        pos += 6;
        var definition = (int)U32(pos);
        pos += 4;
        if (definition == pos)
        {
            // The first use in a chunk carries the definition inline: skip past it.
            pos += 24 + (int)U32(pos + 20);
        }
        var template = Template(definition);

        var count = (int)U32(pos);
        pos += 4;
        if (count < 0 || count > (_chunk.Length - pos) / 4)
        {
            throw Bad(pos);
        }
        var values = new Value[count];
        var data = pos + 4 * count;
        for (var i = 0; i < count; i++)
        {
            var size = U16(pos + 4 * i);
            values[i] = new Value(Byte(pos + 4 * i + 2), data, size);
            data += size;
        }
        if (data > _chunk.Length)
        {
            throw Bad(pos);
        }
        pos = data;
        return new InstanceNode(template, values);
    }

    /// <summary>The parsed definition at <paramref name="offset"/>: next-definition offset, GUID, size, then the fragment.</summary>
    private List<Node> Template(int offset)
    {
        if (_templates.TryGetValue(offset, out var cached))
        {
            return cached;
        }
        Enter();
        try
        {
            var start = offset + 24;
            var size = (int)U32(offset + 20);
            if (size < 0 || size > _chunk.Length - start)
            {
                throw Bad(offset);
            }
            var pos = start;
            var nodes = ParseFragment(ref pos, start + size, inSubstitution: false);
            _templates[offset] = nodes;
            return nodes;
        }
        finally
        {
            _depth--;
        }
    }

    private ElementNode ParseElement(ref int pos, int end, bool dependency)
    {
        Enter();
        try
        {
            var hasAttributes = (Byte(pos) & 0x40) != 0;
            pos += dependency ? 3 : 1;
            // The data size (4 bytes) is not needed: the end token closes the element.
            pos += 4;
            var element = new ElementNode(ReadName(ref pos));
            if (hasAttributes)
            {
                pos += 4;
                while ((Byte(pos) & ~0x40) == TokenAttribute)
                {
                    pos++;
                    var name = ReadName(ref pos);
                    element.Attributes.Add((name, ParseParts(ref pos)));
                }
            }
            switch (Byte(pos))
            {
                case TokenCloseEmpty:
                    pos++;
                    return element;
                case TokenCloseStart:
                    pos++;
                    element.Children = ParseContent(ref pos, end, dependency);
                    return element;
                default:
                    throw Bad(pos);
            }
        }
        finally
        {
            _depth--;
        }
    }

    /// <summary>
    /// An element's content, up to and including its end token. Child elements carry a dependency
    /// identifier exactly when their parent does.
    /// </summary>
    private List<Node> ParseContent(ref int pos, int end, bool dependency)
    {
        var nodes = new List<Node>();
        while (true)
        {
            if (pos >= end)
            {
                throw Bad(pos);
            }
            switch ((byte)(Byte(pos) & ~0x40))
            {
                case TokenEnd:
                    pos++;
                    return nodes;
                case TokenOpenStart:
                    nodes.Add(ParseElement(ref pos, end, dependency));
                    break;
                case TokenCData:
                    pos++;
                    nodes.Add(new MarkupNode("<![CDATA[" + ReadCountedString(ref pos) + "]]>"));
                    break;
                case TokenPITarget:
                    nodes.Add(ParseProcessingInstruction(ref pos));
                    break;
                case TokenTemplateInstance:
                    nodes.Add(ParseTemplateInstance(ref pos));
                    break;
                default:
                    nodes.Add(ParsePart(ref pos) ?? throw Bad(pos));
                    break;
            }
        }
    }

    /// <summary>An attribute's value: the text, substitution and reference tokens that follow its name.</summary>
    private List<Node> ParseParts(ref int pos)
    {
        var parts = new List<Node>();
        while (ParsePart(ref pos) is { } part)
        {
            parts.Add(part);
        }
        return parts;
    }

    /// <summary>A value text, substitution or reference at <paramref name="pos"/>; null for any other token.</summary>
    private Node? ParsePart(ref int pos)
    {
        switch ((byte)(Byte(pos) & ~0x40))
        {
            case TokenValue:
                // Text in the markup itself is always a counted UTF-16 string.
                if (Byte(pos + 1) != TypeString)
                {
                    throw Bad(pos);
                }
                pos += 2;
                return new TextNode(ReadCountedString(ref pos));
            case TokenNormalSubstitution:
            case TokenOptionalSubstitution:
                var node = new SubstitutionNode(U16(pos + 1), Byte(pos) == TokenOptionalSubstitution);
                pos += 4;
                return node;
            case TokenCharRef:
                var code = U16(pos + 1);
                pos += 3;
                return new MarkupNode("&#" + code.ToString(CultureInfo.InvariantCulture) + ";");
            case TokenEntityRef:
                pos++;
                return new MarkupNode("&" + ReadName(ref pos) + ";");
            default:
                return null;
        }
    }

    private MarkupNode ParseProcessingInstruction(ref int pos)
    {
        pos++;
        var target = ReadName(ref pos);
        if (Byte(pos) != TokenPIData)
        {
            throw Bad(pos);
        }
        pos++;
        return new MarkupNode("<?" + target + " " + ReadCountedString(ref pos) + "?>");
    }

    /// <summary>
    /// Reads a name reference at <paramref name="pos"/>. When it points right behind itself the
    /// name is stored inline and skipped; otherwise it was stored earlier in the chunk.
    /// </summary>
    private string ReadName(ref int pos)
    {
        var offset = (int)U32(pos);
        pos += 4;
        var length = U16(offset + 6);
        if (!_names.TryGetValue(offset, out var name))
        {
            name = Utf16(offset + 8, length * 2);
            _names[offset] = name;
        }
        if (offset == pos)
        {
            // Next-name offset, hash, length, the characters and their terminator.
            pos += 8 + length * 2 + 2;
        }
        return name;
    }

    private string ReadCountedString(ref int pos)
    {
        var length = U16(pos);
        var text = Utf16(pos + 2, length * 2);
        pos += 2 + length * 2;
        return text;
    }

    // ---- rendering ----

    private void Render(List<Node> nodes, Value[] values, StringBuilder sb)
    {
        foreach (var node in nodes)
        {
            switch (node)
            {
                case ElementNode element:
                    RenderElement(element, values, sb);
                    break;
                case TextNode text:
                    AppendEscaped(sb, text.Text, attribute: false);
                    break;
                case MarkupNode markup:
                    sb.Append(markup.Xml);
                    break;
                case SubstitutionNode substitution:
                    RenderValue(Lookup(values, substitution.Id), sb, attribute: false);
                    break;
                case InstanceNode instance:
                    Enter();
                    Render(instance.Template, instance.Values, sb);
                    _depth--;
                    break;
            }
        }
    }

    /// <summary>
    /// An element whose content substitutes an array is written once per item (once, empty, for
    /// an empty array), as the event log renders it.
    /// </summary>
    private void RenderElement(ElementNode element, Value[] values, StringBuilder sb)
    {
        foreach (var node in element.Children ?? [])
        {
            if (node is SubstitutionNode s && Lookup(values, s.Id) is { Type: >= ArrayFlag } array)
            {
                var items = ArrayItems(array);
                if (items.Count == 0)
                {
                    items.Add(string.Empty);
                }
                foreach (var item in items)
                {
                    RenderElementOnce(element, values, sb, s.Id, item);
                }
                return;
            }
        }
        RenderElementOnce(element, values, sb, -1, null);
    }

    private void RenderElementOnce(ElementNode element, Value[] values, StringBuilder sb, int itemId, string? item)
    {
        sb.Append('<').Append(element.Name);
        foreach (var (name, parts) in element.Attributes)
        {
            // An optional substitution with no value leaves its attribute out altogether.
            if (parts.Any(p => p is SubstitutionNode { Optional: true } s && IsAbsent(Lookup(values, s.Id))))
            {
                continue;
            }
            sb.Append(' ').Append(name).Append("='");
            foreach (var part in parts)
            {
                switch (part)
                {
                    case TextNode text:
                        AppendEscaped(sb, text.Text, attribute: true);
                        break;
                    case MarkupNode markup:
                        sb.Append(markup.Xml);
                        break;
                    case SubstitutionNode s:
                        RenderValue(Lookup(values, s.Id), sb, attribute: true);
                        break;
                }
            }
            sb.Append('\'');
        }
        if (element.Children is null)
        {
            sb.Append("/>");
            return;
        }
        sb.Append('>');
        foreach (var node in element.Children)
        {
            if (node is SubstitutionNode s && s.Id == itemId)
            {
                AppendEscaped(sb, item!, attribute: false);
            }
            else
            {
                Render([node], values, sb);
            }
        }
        sb.Append("</").Append(element.Name).Append('>');
    }

    private static Value Lookup(Value[] values, int id) => id < values.Length ? values[id] : default;

    private static bool IsAbsent(Value value) => value.Type == TypeNull || value.Size == 0;

    private void RenderValue(Value value, StringBuilder sb, bool attribute)
    {
        if (value.Type == TypeBinXml)
        {
            // Embedded binary XML (UserData and the like) becomes markup, not text.
            Enter();
            var pos = value.Offset;
            Render(ParseFragment(ref pos, value.Offset + value.Size, inSubstitution: true), [], sb);
            _depth--;
            return;
        }
        if (value.Type >= ArrayFlag)
        {
            AppendEscaped(sb, string.Join(" ", ArrayItems(value)), attribute);
            return;
        }
        AppendEscaped(sb, Format(value.Type, _chunk.AsSpan(value.Offset, value.Size)), attribute);
    }

    /// <summary>One value as text, by its type.</summary>
    private static string Format(byte type, ReadOnlySpan<byte> d)
    {
        var ci = CultureInfo.InvariantCulture;
        switch (type)
        {
            case TypeNull:
                return string.Empty;
            case TypeString:
            case 0x23: // EvtXml: UTF-16 text
                return Encoding.Unicode.GetString(d).TrimEnd('\0');
            case 0x02:
                return Encoding.Latin1.GetString(d).TrimEnd('\0');
            case 0x03: return ((sbyte)Need(d, 1)[0]).ToString(ci);
            case 0x04: return Need(d, 1)[0].ToString(ci);
            case 0x05: return BinaryPrimitives.ReadInt16LittleEndian(Need(d, 2)).ToString(ci);
            case 0x06: return BinaryPrimitives.ReadUInt16LittleEndian(Need(d, 2)).ToString(ci);
            case 0x07: return BinaryPrimitives.ReadInt32LittleEndian(Need(d, 4)).ToString(ci);
            case 0x08: return BinaryPrimitives.ReadUInt32LittleEndian(Need(d, 4)).ToString(ci);
            case 0x09: return BinaryPrimitives.ReadInt64LittleEndian(Need(d, 8)).ToString(ci);
            case 0x0A: return BinaryPrimitives.ReadUInt64LittleEndian(Need(d, 8)).ToString(ci);
            case 0x0B: return BinaryPrimitives.ReadSingleLittleEndian(Need(d, 4)).ToString(ci);
            case 0x0C: return BinaryPrimitives.ReadDoubleLittleEndian(Need(d, 8)).ToString(ci);
            case 0x0D: return BinaryPrimitives.ReadInt32LittleEndian(Need(d, 4)) != 0 ? "true" : "false";
            case 0x0E: return Convert.ToHexString(d);
            case 0x0F: return new Guid(Need(d, 16)[..16]).ToString("B", ci);
            case 0x10: return d.Length >= 8 ? Hex64(d) : Hex32(d); // size_t: as wide as the writer's pointers
            case 0x11: return FileTime(BinaryPrimitives.ReadInt64LittleEndian(Need(d, 8)));
            case 0x12: return SystemTime(Need(d, 16));
            case 0x13: return Sid(d, out _);
            case 0x14: return Hex32(d);
            case 0x15: return Hex64(d);
            default: return Convert.ToHexString(d);
        }
    }

    /// <summary>The items of an array value: NUL-separated strings, SIDs one after another, else fixed-size items.</summary>
    private List<string> ArrayItems(Value value)
    {
        var d = _chunk.AsSpan(value.Offset, value.Size);
        var type = (byte)(value.Type & ~ArrayFlag);
        var items = new List<string>();
        switch (type)
        {
            case TypeString:
            case 0x02:
                var text = type == TypeString ? Encoding.Unicode.GetString(d) : Encoding.Latin1.GetString(d);
                // Every item ends with a NUL, so the piece after the last one is not an item.
                items.AddRange(text.Split('\0'));
                if (items.Count > 0 && items[^1].Length == 0)
                {
                    items.RemoveAt(items.Count - 1);
                }
                return items;
            case 0x13:
                while (d.Length > 0)
                {
                    items.Add(Sid(d, out var used));
                    d = d[used..];
                }
                return items;
        }
        var size = type switch
        {
            0x03 or 0x04 => 1,
            0x05 or 0x06 => 2,
            0x07 or 0x08 or 0x0B or 0x0D or 0x14 => 4,
            0x09 or 0x0A or 0x0C or 0x11 or 0x15 => 8,
            0x10 => d.Length % 8 == 0 ? 8 : 4,
            0x0F or 0x12 => 16,
            _ => 0,
        };
        if (size == 0)
        {
            items.Add(Convert.ToHexString(d));
            return items;
        }
        for (var i = 0; i + size <= d.Length; i += size)
        {
            items.Add(Format(type, d.Slice(i, size)));
        }
        return items;
    }

    private static string Hex32(ReadOnlySpan<byte> d)
        => "0x" + BinaryPrimitives.ReadUInt32LittleEndian(Need(d, 4)).ToString("x", CultureInfo.InvariantCulture);

    private static string Hex64(ReadOnlySpan<byte> d)
        => "0x" + BinaryPrimitives.ReadUInt64LittleEndian(Need(d, 8)).ToString("x", CultureInfo.InvariantCulture);

    /// <summary>A FILETIME as UTC text with 100 ns digits; a value outside the calendar stays a number.</summary>
    internal static string FileTime(long value)
        => value >= 0 && value <= DateTime.MaxValue.ToFileTimeUtc()
            ? DateTime.FromFileTimeUtc(value).ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture)
            : value.ToString(CultureInfo.InvariantCulture);

    private static string SystemTime(ReadOnlySpan<byte> d)
    {
        // Year, month, day of week (not shown), day, hour, minute, second, milliseconds.
        var f = new int[8];
        for (var i = 0; i < 8; i++)
        {
            f[i] = BinaryPrimitives.ReadUInt16LittleEndian(d[(i * 2)..]);
        }
        return string.Create(CultureInfo.InvariantCulture,
            $"{f[0]:0000}-{f[1]:00}-{f[3]:00}T{f[4]:00}:{f[5]:00}:{f[6]:00}.{f[7]:000}Z");
    }

    /// <summary>A SID as <c>S-1-5-…</c>: revision, count, 48-bit big-endian authority, then the sub-authorities.</summary>
    private static string Sid(ReadOnlySpan<byte> d, out int used)
    {
        Need(d, 8);
        int count = d[1];
        used = 8 + 4 * count;
        Need(d, used);
        long authority = 0;
        for (var i = 2; i < 8; i++)
        {
            authority = (authority << 8) | d[i];
        }
        var sb = new StringBuilder("S-").Append(d[0]).Append('-').Append(authority);
        for (var i = 0; i < count; i++)
        {
            sb.Append('-').Append(BinaryPrimitives.ReadUInt32LittleEndian(d[(8 + 4 * i)..]));
        }
        return sb.ToString();
    }

    /// <summary>
    /// Escapes markup characters, and drops characters XML cannot carry at all, so the result stays
    /// readable by <see cref="XmlReader"/> (EventXmlFields, EventDataXml).
    /// </summary>
    private static void AppendEscaped(StringBuilder sb, string text, bool attribute)
    {
        for (var i = 0; i < text.Length; i++)
        {
            var c = text[i];
            switch (c)
            {
                case '&': sb.Append("&amp;"); continue;
                case '<': sb.Append("&lt;"); continue;
                case '>': sb.Append("&gt;"); continue;
                case '\'' when attribute: sb.Append("&apos;"); continue;
                case '"' when attribute: sb.Append("&quot;"); continue;
            }
            if (XmlConvert.IsXmlChar(c))
            {
                sb.Append(c);
            }
            else if (i + 1 < text.Length && XmlConvert.IsXmlSurrogatePair(text[i + 1], c))
            {
                sb.Append(c).Append(text[++i]);
            }
        }
    }

    // ---- bounds-checked reads ----

    private void Enter()
    {
        if (++_depth > MaxDepth)
        {
            _depth = 0;
            throw new InvalidDataException("Binary XML nests too deep.");
        }
    }

    private byte Byte(int pos) => (uint)pos < (uint)_chunk.Length ? _chunk[pos] : throw Bad(pos);

    private ushort U16(int pos) => BinaryPrimitives.ReadUInt16LittleEndian(Slice(pos, 2));

    private uint U32(int pos) => BinaryPrimitives.ReadUInt32LittleEndian(Slice(pos, 4));

    private string Utf16(int pos, int bytes) => Encoding.Unicode.GetString(Slice(pos, bytes));

    private ReadOnlySpan<byte> Slice(int pos, int length)
        => pos >= 0 && length >= 0 && pos <= _chunk.Length - length ? _chunk.AsSpan(pos, length) : throw Bad(pos);

    private static ReadOnlySpan<byte> Need(ReadOnlySpan<byte> d, int length)
        => d.Length >= length ? d : throw new InvalidDataException("A value is shorter than its type.");

    private static InvalidDataException Bad(int pos)
        => new(string.Create(CultureInfo.InvariantCulture, $"Unexpected binary XML at chunk offset {pos}."));
}
