namespace EventLogViewer.Core.EventLog;

/// <summary>
/// How far an <see cref="IEventSource.IndexAsync"/> has come: rows indexed, whether the
/// index is complete, and the time spent.
/// </summary>
public readonly record struct EventIndexProgress(
    int Indexed,
    bool Completed,
    long ElapsedMs);
