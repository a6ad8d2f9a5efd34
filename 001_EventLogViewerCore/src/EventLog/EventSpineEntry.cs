namespace EventLogViewer.Core.EventLog;

/// <summary>
/// The compact per-row index entry: enough to merge, count and chart rows without loading
/// records. Names are ids into the owning source's pools (see <see cref="IEventSource.ResolveProvider"/>).
/// A missing time is stored as 0 (<c>DateTime.MinValue.Ticks</c>).
/// </summary>
public readonly record struct EventSpineEntry(
    long RecordId,
    long TimeUtcTicks,
    int EventId,
    int Task,
    ushort ProviderIndex,
    ushort ChannelIndex,
    byte Level);
