namespace EventLogViewer.Core.EventLog;

/// <summary>
/// How far an <see cref="EventTextScan"/> has come: rows scanned, hits so far (always 0 for a
/// find), the source's count when the scan began, the wall time, and whether it is the final report.
/// </summary>
public readonly record struct TextScanProgress(
    int Scanned,
    int Matched,
    int Total,
    long ElapsedMs,
    bool Completed);
