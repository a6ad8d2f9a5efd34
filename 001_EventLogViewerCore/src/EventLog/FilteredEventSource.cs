namespace EventLogViewer.Core.EventLog;

/// <summary>
/// A filtered slice of another source. Rows are never copied: index i here is a
/// row of <paramref name="inner"/> through the map.
/// </summary>
public sealed class FilteredEventSource(IEventSource inner, IReadOnlyList<int> map,
                                        string description = "") : IEventSource
{
    /// <summary>
    /// The map is copied so later changes to the caller's list cannot shift this view's rows.
    /// </summary>
    private readonly int[] _map = [.. map];         // captured once
    /// <summary>
    /// The spine is built once at construction and does not follow later changes to the inner
    /// spine.
    /// </summary>
    private readonly EventSpineEntry[] _spine = [.. MapSpine(inner.Spine, map)];

    /// <summary>The source this is a slice of.</summary>
    public IEventSource Inner => inner;

    /// <summary>What the filter was, for the tab's label.</summary>
    public string Description { get; } = description;

    /// <summary>How many rows the inner source holds.</summary>
    public int InnerCount => inner.Count;
    public EventQuerySpec Spec => inner.Spec;
    public bool IsRecovered => inner.IsRecovered;

    public int Count => _map.Length;
    public bool IndexComplete => inner.IndexComplete;

    /// <summary>One entry per <i>visible</i> row, built through the map.</summary>
    public IReadOnlyList<EventSpineEntry> Spine => _spine;

    public string ResolveProvider(ushort index) => inner.ResolveProvider(index);
    public string ResolveChannel(ushort index) => inner.ResolveChannel(index);

    private static EventSpineEntry[] MapSpine(IReadOnlyList<EventSpineEntry> spine, IReadOnlyList<int> map)
    {
        var mapped = new EventSpineEntry[map.Count];
        for (int i = 0; i < map.Count; i++)
        {
            int src = map[i];
            // Map entries outside the inner spine leave a default entry rather than throwing.
            if (src >= 0 && src < spine.Count)
                mapped[i] = spine[src];
        }
        return mapped;
    }

    /// <summary>Nothing to parse: reports completion once.</summary>
    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        progress?.Report(new EventIndexProgress(_map.Length, Completed: true, ElapsedMs: 0));
        return Task.CompletedTask;
    }

    /// <summary>Index in <i>this view</i> to index in the source it was built from. -1 out of range.</summary>
    public int ToInnerIndex(int index) => index >= 0 && index < _map.Length ? _map[index] : -1;

    /// <summary>The reverse of <see cref="ToInnerIndex"/>, as a binary search over the map.
    /// -1 when the inner index is not found.</summary>
    public int FromInnerIndex(int innerIndex)
    {
        // The binary search assumes the map holds inner indices in ascending order; an unsorted
        // map gives -1 for rows that are present.
        int lo = 0, hi = _map.Length - 1;
        while (lo <= hi)
        {
            int mid = (lo + hi) >> 1;
            int v = _map[mid];
            if (v == innerIndex) return mid;
            if (v < innerIndex) lo = mid + 1; else hi = mid - 1;
        }
        return -1;
    }

    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        if (offset < 0) offset = 0;
        if (limit <= 0) limit = 0;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        // Offsets past the end give an empty window rather than an error.
        int count = Math.Max(0, Math.Min(limit, _map.Length - offset));
        var innerIndices = new int[count];
        if (count > 0) Array.Copy(_map, offset, innerIndices, 0, count);

        // RowFetch may return fewer rows than asked, so reindexing runs over rows.Count, not
        // count.
        var rows = RowFetch.Fetch(inner, innerIndices, withDescriptions, cancel);
        // Indices are the view's, not the inner source's.
        for (int i = 0; i < rows.Count; i++)
            rows[i].Index = offset + i;

        sw.Stop();
        // The map is fixed, so the total here is always final.
        return new EventLogWindow { Offset = offset, Rows = rows, Total = _map.Length,
                                    TotalIsFinal = true, ElapsedMs = sw.ElapsedMilliseconds };
    }

    /// <summary>One row through the map, carrying the view's index.</summary>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
    {
        if (index < 0 || index >= _map.Length) return null;
        // The inner row's Index is overwritten, so callers see this view's numbering.
        var row = inner.GetRow(_map[index], withXml, cancel);
        if (row is not null) row.Index = index;
        return row;
    }

    /// <summary>Holds no resources of its own; the inner source is not disposed here.</summary>
    public void Dispose() { }
}
