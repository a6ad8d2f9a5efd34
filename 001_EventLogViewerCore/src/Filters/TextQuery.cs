namespace EventLogViewer.Core.Filters;

/// <summary>
/// The text part of a filter: what to look for, and whether it is a regular expression and
/// case-sensitive. A value type, so a filter's default text is the empty query rather than null.
/// </summary>
public readonly record struct TextQuery
{
    private readonly string? _text;

    /// <summary>Builds a query; a null text is the same as no text.</summary>
    public TextQuery(string? text, bool isRegex, bool matchCase)
    {
        _text     = text;
        IsRegex   = isRegex;
        MatchCase = matchCase;
    }

    /// <summary>The text or pattern; never null (the page may send null, and default(TextQuery) has none).</summary>
    public string Text => _text ?? string.Empty;

    /// <summary>True when <see cref="Text"/> is a .NET regular expression.</summary>
    public bool IsRegex { get; }

    /// <summary>True when upper and lower case must match exactly.</summary>
    public bool MatchCase { get; }

    /// <summary>True when there is nothing to look for, so the text condition passes every row.</summary>
    public bool IsEmpty => string.IsNullOrEmpty(_text);
}

/// <summary>One EventData condition: the data field called <see cref="Name"/> equals <see cref="Value"/>.</summary>
/// <param name="Name">The Data element's Name attribute, e.g. <c>TargetUserName</c>.</param>
/// <param name="Value">The value it must hold, compared as written.</param>
public sealed record EventDataCondition(string Name, string Value);
