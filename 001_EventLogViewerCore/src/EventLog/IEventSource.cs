namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Rows of one or more event logs, addressed by a 0-based index in display order.
/// <see cref="Count"/> is the number indexed so far and may grow while <see cref="IndexAsync"/>
/// runs; <see cref="Spine"/>[i] describes row i.
/// </summary>
public interface IEventSource : IDisposable
{
    /// <summary>What was opened, and how it is read.</summary>
    EventQuerySpec Spec { get; }

    /// <summary>True when the rows were carved out of a damaged file rather than read through the service.</summary>
    bool IsRecovered { get; }

    /// <summary>Rows indexed so far.</summary>
    int Count { get; }

    /// <summary>True once indexing has ended and <see cref="Count"/> no longer grows.</summary>
    bool IndexComplete { get; }

    /// <summary>One compact entry per row, safe to enumerate while indexing continues.</summary>
    IReadOnlyList<EventSpineEntry> Spine { get; }

    /// <summary>The provider name behind a spine entry's <see cref="EventSpineEntry.ProviderIndex"/>.</summary>
    string ResolveProvider(ushort index);

    /// <summary>The channel name behind a spine entry's <see cref="EventSpineEntry.ChannelIndex"/>.</summary>
    string ResolveChannel(ushort index);

    /// <summary>Builds the spine, reporting progress; the last report has <c>Completed: true</c>.</summary>
    Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel);

    /// <summary>
    /// Rows <c>[offset, offset + limit)</c> without XML, each carrying its index in this source.
    /// An offset past the end gives an empty window.
    /// </summary>
    EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default);

    /// <summary>One row with its description, and its XML when <paramref name="withXml"/>; null when out of range.</summary>
    EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default);
}
