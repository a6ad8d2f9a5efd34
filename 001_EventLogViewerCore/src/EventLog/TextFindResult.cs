namespace EventLogViewer.Core.EventLog;

/// <summary>
/// The answer of <see cref="EventTextScan.FindNext"/>: the source index of the matching row
/// (-1 for none), the rows examined, the wall time, and whether the search wrapped past an end.
/// </summary>
public readonly record struct TextFindResult(
    int Index,
    int Scanned,
    long ElapsedMs,
    bool Wrapped);
