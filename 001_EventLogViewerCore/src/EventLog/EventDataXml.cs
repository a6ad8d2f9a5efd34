/*
 * Walks an event's XML with a forward-only reader, finds the first non-empty EventData or UserData
 * element, and collects the text of each leaf element beneath it in document order. It stops at
 * that element's end tag. An element with child elements contributes only through its leaves, and
 * a self-closing Data element counts as an empty value. Any XmlException discards everything
 * gathered and yields an empty array.
 */
using System.Text;
using System.Xml;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Extracts ordered parameter values from an event's <c>&lt;EventData&gt;</c> XML,
/// for composing descriptions from the publisher's message template.
/// </summary>
public static class EventDataXml
{
    /// <summary>
    /// Ordered leaf values under <c>EventData</c> or <c>UserData</c>; an empty
    /// <c>Data</c> element yields an empty value. Empty on missing or malformed input.
    /// </summary>
    public static string[] Parse(string xml)
    {
        if (string.IsNullOrEmpty(xml)) return Array.Empty<string>();
        try
        {
            // DTDs are refused and no resolver is set, so the reader never fetches external
            // entities; whitespace-only text is skipped.
            var settings = new XmlReaderSettings
            {
                DtdProcessing = DtdProcessing.Prohibit,
                XmlResolver = null,
                IgnoreComments = true,
                IgnoreWhitespace = true,
                CloseInput = true,
            };
            using var reader = XmlReader.Create(new StringReader(xml), settings);
            var result = new List<string>();
            // Depth of the data element's start tag; its end tag is read at the same depth, which
            // is how the loop knows the section is over.
            int dataDepth = -1;
            bool inData = false;
            // Only leaf elements yield a value; an element with nested children
            // contributes through its leaves.
            // (name, text, hasChildElement)
            var elementStack = new List<(string, StringBuilder, bool)>();
            while (reader.Read())
            {
                switch (reader.NodeType)
                {
                    case XmlNodeType.Element:
                        if (!inData)
                        {
                            if ((reader.LocalName == "EventData" || reader.LocalName == "UserData") && !reader.IsEmptyElement)
                            {
                                inData = true;
                                dataDepth = reader.Depth;
                            }
                        }
                        else
                        {
                            if (elementStack.Count > 0)
                            {
                                // The stack holds value tuples, so the flag is set on a copy that
                                // must be written back.
                                var top = elementStack[^1];
                                top.Item3 = true;
                                elementStack[^1] = top;
                            }

                            if (reader.IsEmptyElement)
                            {
                                // A self-closing element of any other name yields nothing and is
                                // never pushed.
                                if (reader.LocalName is "Data") result.Add(string.Empty);
                                break;
                            }
                            elementStack.Add((reader.LocalName, new StringBuilder(), false));
                        }
                        break;
                    case XmlNodeType.Text:
                    case XmlNodeType.CDATA:
                    case XmlNodeType.SignificantWhitespace:
                        // Text directly under the data element, with no open child, is ignored.
                        // The builder is a reference, so appending through the indexed copy still
                        // reaches the stack.
                        if (inData && elementStack.Count > 0) elementStack[^1].Item2.Append(reader.Value);
                        break;
                    case XmlNodeType.EndElement:
                        if (!inData) break;
                        if (reader.Depth == dataDepth) return result.ToArray();
                        if (elementStack.Count > 0)
                        {
                            var (_, endBuilder, hasChildElement) = elementStack[^1];
                            elementStack.RemoveAt(elementStack.Count - 1);
                            // For example, a UserData holding Foo with leaf children Bar=1 and
                            // Baz=2 yields 1 and 2, while Foo adds nothing; a non-self-closing
                            // leaf with no text adds an empty string.
                            if (!hasChildElement) result.Add(endBuilder.ToString());
                        }
                        break;
                }
            }
            // Reached when there is no data section, giving an empty array, or when the input ends
            // before its end tag.
            return result.ToArray();
        }
        catch (XmlException)
        {
            return Array.Empty<string>();
        }
    }
}
