namespace EventLogViewer.Core.EventLog;

/// <summary>
/// One page of a source: the rows plus what they say about it.
///
/// Total is a LOWER BOUND while TotalIsFinal is false.
/// </summary>
public sealed class EventLogWindow
{
    /// <summary>Index of this page's first row within the source.</summary>
    public required int Offset { get; init; }

    public required IReadOnlyList<EventRow> Rows { get; init; }

    /// <summary>Rows the source holds now.</summary>
    public required int Total { get; init; }

    /// <summary>
    /// While false, Total may grow as the source keeps indexing.
    /// </summary>
    public required bool TotalIsFinal { get; init; }

    /// <summary>Wall time this page cost to build.</summary>
    public long ElapsedMs { get; init; }
}
