using System.Text;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// A user-defined column: a title plus a template combining literal text with
/// <c>{Reference}</c> placeholders - the same reference syntax used in highlight rules and
/// alert queries.
///
/// <example>
/// A column that joins two event data fields:
/// <code>
/// Title:    Who / What
/// Template: {DATA[TargetUserName]} failed logon from {DATA[IpAddress]}
/// </code>
/// With <c>TargetUserName = alice</c> and <c>IpAddress = 10.0.0.5</c> a 4625 row renders
/// <c>alice failed logon from 10.0.0.5</c>.
/// </example>
/// </summary>
public sealed record CustomColumn(string Id, string Title, string Template, int Width = 0)
{
    /// <summary>Reserved prefix for the ids of user-defined columns.</summary>
    public const string IdPrefix = "custom:";

    /// <summary>Upper bound on the number of custom columns.</summary>
    public const int MaxColumns = 8;

    /// <summary>
    /// The rendered cell text for one event. Unresolved references collapse to nothing, and
    /// the literal text around references that all fail is dropped, so a column that doesn't
    /// apply to a given event's provider shows a blank cell - never a dangling <c>{X}</c>.
    /// </summary>
    public string Evaluate(string xml) =>
        string.IsNullOrEmpty(Template) ? string.Empty
        : string.IsNullOrEmpty(xml) ? string.Empty
        : Render(EventXmlFields.Parse(xml));

    /// <summary>
    /// <see cref="Evaluate"/> against an already-parsed <see cref="EventXmlFields"/> - the
    /// live grid parses once per event however many columns are enabled.
    /// </summary>
    public string Render(EventXmlFields fields)
    {
        var sb = new StringBuilder();
        bool resolved = false, hadPlaceholder = false;
        int i = 0;
        while (i < Template.Length)
        {
            // Text before the first brace is copied literally; a template with no brace at all
            // never enters the placeholder path, so it keeps its literal text.
            int open = Template.IndexOf('{', i);
            if (open < 0) { sb.Append(Template, i, Template.Length - i); break; }
            int close = Template.IndexOf('}', open + 1);
            // An unmatched opening brace is kept as literal text, so "{DATA[x]" renders unchanged
            // instead of being dropped.
            if (close < 0) { sb.Append(Template, i, Template.Length - i); break; }

            sb.Append(Template, i, open - i);
            // Set even when the reference resolves to nothing; with no value at all, the template
            // renders blank rather than showing its bare surrounding text.
            hadPlaceholder = true;
            // Only the text between the first '{' and the next '}' is the reference, so braces do
            // not nest: "{a{b}" looks up "a{b".
            var value = fields.Resolve(Template[(open + 1)..close]);
            if (!string.IsNullOrEmpty(value))
            {
                sb.Append(value);
                resolved = true;
            }
            i = close + 1;
        }
        // Something resolved: trim so a blank optional field doesn't leave a dangling separator.
        if (resolved) return sb.ToString().Trim();
        // A pure-literal template (no reference at all) shows as-is; one whose references all
        // failed shows nothing, not the bare scaffolding around them.
        return hadPlaceholder ? string.Empty : sb.ToString().Trim();
    }

    /// <summary>Whether the template references anything - a template without one is just a
    /// label, duplicated across every row.</summary>
    public bool HasReference => Template.Contains('{') && Template.Contains('}');
}
