/*
 * Reads an event's XML once into lookups that Resolve answers from without touching the XML again.
 * System children are stored by element name, and their attributes as element[attribute]. Data
 * values are stored by their Name attribute, and every data text is also kept in document order.
 * All keyed lookups ignore case. Malformed XML keeps whatever was read before the error.
 */
using System.Collections.Generic;
using System.Xml;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// One event's payload, pre-split into the two shapes highlight-rule and alert references use:
/// named <c>&lt;System&gt;</c> values (qualifiers allowed) and the data stream. Parsing once
/// lets a highlight pass evaluate many rules against one event without re-walking the XML.
/// </summary>
public sealed class EventXmlFields
{
    /// <summary>
    /// Shared instance with nothing in it; every reference resolves to empty.
    /// </summary>
    public static EventXmlFields Empty { get; } = new();

    public static EventXmlFields Parse(string xml)
    {
        var f = new EventXmlFields();
        if (string.IsNullOrEmpty(xml)) return f;
        try
        {
            var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null, IgnoreComments = true, IgnoreWhitespace = true, CloseInput = true };
            using var r = XmlReader.Create(new System.IO.StringReader(xml), settings);
            bool inSystem = false, inData = false;
            string? dataName = null, sysName = null;
            while (r.Read())
            {
                switch (r.NodeType)
                {
                    case XmlNodeType.Element:
                        if (r.LocalName == "System") { inSystem = true; break; }
                        if (r.LocalName == "EventData" || r.LocalName == "UserData") { inData = true; break; }
                        if (inSystem)
                        {
                            sysName = r.LocalName;
                            // Each attribute is stored under the element name plus the attribute
                            // name in brackets, so Provider with Name=X becomes Provider[Name]
                            // mapped to X.
                            if (r.HasAttributes)
                            {
                                string baseName = r.LocalName;
                                while (r.MoveToNextAttribute())
                                    f._system[baseName + "[" + r.Name + "]"] = r.Value;
                                r.MoveToElement();
                            }
                            // A self-closing System child has no text, so clearing sysName keeps
                            // the next text node from being stored under it.
                            if (r.IsEmptyElement) sysName = null;
                        }
                        else if (inData)
                        {
                            dataName = r.GetAttribute("Name");
                            // A self-closing data element still takes a slot in the ordered list,
                            // so later DATA[n] positions count it.
                            if (r.IsEmptyElement) { f._ordered.Add(string.Empty); if (!string.IsNullOrEmpty(dataName)) f._named[dataName] = string.Empty; dataName = null; }
                        }
                        break;
                    case XmlNodeType.Text:
                    case XmlNodeType.CDATA:
                    case XmlNodeType.SignificantWhitespace:
                        // Each text node becomes one ordered entry; a repeated Name keeps its last
                        // value while the ordered list keeps all of them.
                        if (inData) { f._ordered.Add(r.Value); if (!string.IsNullOrEmpty(dataName)) f._named[dataName] = r.Value; }
                        else if (inSystem && sysName != null) f._system[sysName] = r.Value;
                        break;
                    case XmlNodeType.EndElement:
                        if (r.LocalName == "System") inSystem = false;
                        else if (r.LocalName == "EventData" || r.LocalName == "UserData") inData = false;
                        else if (inData) dataName = null;
                        else if (inSystem) sysName = null;
                        break;
                }
            }
        }
        catch (XmlException) { }
        // After a malformed-input exception, fields read before the error are still returned.
        return f;
    }

    private readonly Dictionary<string, string> _system = new(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<string, string> _named = new(StringComparer.OrdinalIgnoreCase);
    private readonly List<string> _ordered = new();

    /// <summary>
    /// Resolve a reference (<c>Level</c>, <c>EventRecordID</c>, <c>Provider[Name]</c>, or
    /// <c>DATA[EventType]</c>, <c>DATA[0]</c>) case-insensitively; unknown references yield
    /// empty.
    /// </summary>
    public string Resolve(string reference)
    {
        if (string.IsNullOrWhiteSpace(reference)) return string.Empty;
        var t = reference.Trim();
        if (t.StartsWith("DATA[", StringComparison.OrdinalIgnoreCase) && t.EndsWith(']'))
        {
            var inner = t[5..^1].Trim();
            if (inner.Length == 0) return string.Empty;
            if (int.TryParse(inner, out var index))
                return index >= 0 && index < _ordered.Count ? _ordered[index] : string.Empty;
            return _named.TryGetValue(inner, out var v) ? v : string.Empty;
        }
        // Other references must match a stored key apart from case and outer spaces, such as Level
        // or Provider[Name].
        return _system.TryGetValue(t, out var sv) ? sv : string.Empty;
    }

    /// <summary>
    /// A view of the dictionary's keys rather than a copy.
    /// </summary>
    public IReadOnlyCollection<string> DataNames => _named.Keys;
    public int DataCount => _ordered.Count;
}
