namespace EventLogViewer.Core.EventLog;

/// <summary>
/// What to open and how: the logs or files, the XPath sent to the reader, and the display order.
/// </summary>
public sealed class EventQuerySpec
{
    /// <summary>The channels or files to read; several are merged into one feed.</summary>
    public IReadOnlyList<EventLogTarget> Targets { get; init; } = [];

    /// <summary>The XPath the caller asked for; empty for every event.</summary>
    public string XPath { get; init; } = string.Empty;

    /// <summary>The XPath actually sent to the reader: <see cref="XPath"/>, or <c>*</c> when none was given.</summary>
    public string EffectiveXPath => string.IsNullOrWhiteSpace(XPath) ? "*" : XPath;

    /// <summary>
    /// Display order. Newest first unless asked otherwise, which is also the order a live tail
    /// adds its arrivals in (above the base rows).
    /// </summary>
    public bool NewestFirst { get; init; } = true;

    /// <summary>A label for the whole spec: the targets' display names, comma-separated.</summary>
    public string DisplayName => string.Join(", ", Targets.Select(t => t.DisplayName));
}
