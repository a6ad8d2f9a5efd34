namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Several sources seen as one. Each part is already in the order the sort wants,
/// so building an order is a k-way merge over the parts' spines — no record is loaded.
/// Any timestamp inversions left by the merge are repaired by a stable re-sort.
/// </summary>
public sealed class MergedEventSource : IEventSource
{
    private readonly IEventSource[] _sources;
    private bool _indexComplete;
    private bool _disposed;
    private readonly StringPool _providers = new();
    private readonly StringPool _channels = new();
    private readonly List<EventSpineEntry> _spine = [];
    private readonly List<long> _origin = [];
    private readonly object _gate = new();

    public MergedEventSource(EventQuerySpec spec, IReadOnlyList<IEventSource> sources)
    {
        if (sources.Count == 0)
            throw new ArgumentException("Nothing to merge: no sources were given.", nameof(sources));
        Spec = spec;
        _sources = [.. sources];
    }

    public EventQuerySpec Spec { get; }
    /// <summary>
    /// Recovered if any part is.
    /// </summary>
    public bool IsRecovered => Array.Exists(_sources, s => s.IsRecovered);
    public int Count { get { lock (_gate) return _spine.Count; } }
    /// <summary>
    /// Set only after a full BuildIndex completes; a cancelled build leaves the earlier state.
    /// </summary>
    public bool IndexComplete => _indexComplete;

    /// <summary>A copy of the merged spine, with names remapped into this merge's pools.</summary>
    public IReadOnlyList<EventSpineEntry> Spine { get { lock (_gate) return [.. _spine]; } }

    /// <summary>
    /// Wall time the last BuildIndex spent. Written by the indexing thread, hence the
    /// interlocked access.
    /// </summary>
    public long MergeElapsedMs => Interlocked.Read(ref _mergeElapsedMs);
    private long _mergeElapsedMs;

    /// <summary>
    /// Timestamp inversions found after the merge and repaired by the re-sort.
    /// </summary>
    public int RepairedInversions { get; private set; }

    /// <summary>The parts themselves.</summary>
    public IReadOnlyList<IEventSource> Sources => _sources;

    // Names resolve through this merge's own pools, into which every part's names
    // were remapped when the index was built.
    public string ResolveProvider(ushort index) => _providers.Get(index);
    public string ResolveChannel(ushort index) => _channels.Get(index);

    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
        => Task.Run(() => BuildIndex(progress, cancel), cancel);

    /// <summary>
    /// Builds the merged spine and the origin of each entry, replacing any earlier build.
    /// </summary>
    public void BuildIndex(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        ThrowIfDisposed();
        var sw = System.Diagnostics.Stopwatch.StartNew();
        var spines = new IReadOnlyList<EventSpineEntry>[_sources.Length];
        // One id map per part per name kind, from the part's ids to this merge's pools.
        ushort[][] providerMap = new ushort[_sources.Length][], channelMap = new ushort[_sources.Length][];
        var cursor = new int[_sources.Length];
        int total = 0;
        for (int i = 0; i < _sources.Length; i++)
        {
            cancel.ThrowIfCancellationRequested();
            spines[i] = _sources[i].Spine;
            total += spines[i].Count;
            // Each part's string ids are its own, so they are mapped through the
            // part's resolved names into this merge's pools.
            providerMap[i] = BuildMap(spines[i], _sources[i].ResolveProvider, e => e.ProviderIndex, _providers);
            channelMap[i] = BuildMap(spines[i], _sources[i].ResolveChannel, e => e.ChannelIndex, _channels);
        }

        var merged = new List<EventSpineEntry>(total);
        // Origin packs the part in the high 32 bits and the position in the low; e.g. part 2,
        // position 7 is 0x0000_0002_0000_0007.
        var origin = new List<long>(total);     // (source << 32 | position in source)
        bool newestFirst = Spec.NewestFirst;
        int nextReport = 5_000;

        while (true)
        {
            cancel.ThrowIfCancellationRequested();
            int best = -1;
            long bestTime = 0;
            for (int i = 0; i < _sources.Length; i++)
            {
                if (cursor[i] >= spines[i].Count) continue;
                long t = spines[i][cursor[i]].TimeUtcTicks;
                // Ties go to the lowest part.
                if (best < 0 || (newestFirst ? t > bestTime : t < bestTime)) { best = i; bestTime = t; }
            }
            if (best < 0) break;

            int pos = cursor[best]++;
            var e = spines[best][pos];
            merged.Add(new EventSpineEntry(e.RecordId, e.TimeUtcTicks, e.EventId, e.Task,
                Remap(providerMap[best], e.ProviderIndex), Remap(channelMap[best], e.ChannelIndex), e.Level));
            origin.Add((long)best << 32 | (uint)pos);

            if (merged.Count >= nextReport)
            {
                progress?.Report(new EventIndexProgress(merged.Count, false, sw.ElapsedMilliseconds));
                nextReport = merged.Count + 5_000;
            }
        }

        // Inversions arise only if a part is not itself in the sort order; the re-sort keeps equal
        // times in merge order.
        RepairedInversions = Repair(merged, origin, newestFirst);

        // The new build replaces the old under the lock, so readers see either all of it or none.
        lock (_gate)
        {
            _spine.Clear();
            _spine.AddRange(merged);
            _origin.Clear();
            _origin.AddRange(origin);
        }
        _indexComplete = true;
        sw.Stop();
        Interlocked.Exchange(ref _mergeElapsedMs, sw.ElapsedMilliseconds);
        progress?.Report(new EventIndexProgress(merged.Count, true, sw.ElapsedMilliseconds));
    }

    /// <summary>
    /// Stable sort back into timestamp order. Returns the number of inversions found;
    /// a well-formed merge has zero.
    /// </summary>
    private static int Repair(List<EventSpineEntry> spine, List<long> origin, bool newestFirst)
    {
        int inversions = 0;
        for (int i = 1; i < spine.Count; i++)
            if (newestFirst ? spine[i].TimeUtcTicks > spine[i - 1].TimeUtcTicks
                            : spine[i].TimeUtcTicks < spine[i - 1].TimeUtcTicks)
                inversions++;
        if (inversions == 0) return 0;

        var order = Enumerable.Range(0, spine.Count)
            .OrderBy(i => spine[i].TimeUtcTicks, newestFirst ? Comparer<long>.Create((a, b) => b.CompareTo(a))
                                                              : Comparer<long>.Default)
            .ToArray();
        var sortedSpine = order.Select(i => spine[i]).ToArray();
        var sortedOrigin = order.Select(i => origin[i]).ToArray();
        for (int i = 0; i < order.Length; i++)
        {
            spine[i] = sortedSpine[i];
            origin[i] = sortedOrigin[i];
        }
        return inversions;
    }

    private static ushort[] BuildMap(IReadOnlyList<EventSpineEntry> spine,
                                     Func<ushort, string> resolve, Func<EventSpineEntry, ushort> pick,
                                     StringPool target)
    {
        int size = 0;
        // The map spans 0 up to the largest id used; unused ids below it are still resolved and
        // interned.
        foreach (var e in spine) size = Math.Max(size, pick(e));
        var map = new ushort[size + 1];
        for (int old = 0; old <= size; old++)
            map[old] = target.Intern(resolve((ushort)old));
        return map;
    }

    private static ushort Remap(ushort[] map, ushort index)
        => index < map.Length ? map[index] : (ushort)0;

    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        ThrowIfDisposed();
        if (offset < 0) offset = 0;
        if (limit <= 0) limit = 0;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        long[] refs;
        int total;
        lock (_gate)
        {
            total = _spine.Count;
            int count = Math.Max(0, Math.Min(limit, total - offset));
            refs = new long[count];
            // Origins are copied under the lock so a concurrent rebuild cannot change them
            // mid-read.
            for (int i = 0; i < count; i++) refs[i] = _origin[offset + i];
        }

        // Group by source, remembering each row's slot in its source's batch so the
        // merged order can be restored afterwards.
        var bySource = new Dictionary<int, List<int>>();
        // Anchor stores each row's part and slot in that part's batch, so rows fetched per part
        // return to merge order.
        var anchor = new (int source, int slot)[refs.Length];
        for (int i = 0; i < refs.Length; i++)
        {
            int src = (int)(refs[i] >> 32), pos = (int)(refs[i] & 0xFFFFFFFF);
            if (!bySource.TryGetValue(src, out var list)) bySource[src] = list = [];
            anchor[i] = (src, list.Count);
            list.Add(pos);
        }

        var fetched = new Dictionary<int, List<EventRow>>(bySource.Count);
        foreach (var (src, list) in bySource)
            fetched[src] = RowFetch.Fetch(_sources[src], list, withDescriptions, cancel);

        var rows = new List<EventRow>(refs.Length);
        for (int i = 0; i < refs.Length; i++)
        {
            var (src, slot) = anchor[i];
            var part = fetched[src];
            // Rows a part did not return are skipped, so the window can hold fewer rows and later
            // Index values still follow the merged position.
            if (slot >= part.Count) continue;
            var row = part[slot];
            row.Index = offset + i;
            rows.Add(row);
        }

        sw.Stop();
        return new EventLogWindow { Offset = offset, Rows = rows, Total = total,
                                    TotalIsFinal = _indexComplete, ElapsedMs = sw.ElapsedMilliseconds };
    }

    /// <summary>One row through the merge: the origin carries the source and the position
    /// in it, so no search is needed to reach the row.</summary>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
    {
        ThrowIfDisposed();
        long reference;
        lock (_gate)
        {
            if (index < 0 || index >= _origin.Count) return null;
            reference = _origin[index];
        }
        int src = (int)(reference >> 32), pos = (int)(reference & 0xFFFFFFFF);
        var row = _sources[src].GetRow(pos, withXml, cancel);
        if (row is not null) row.Index = index;
        return row;
    }

    private void ThrowIfDisposed() => ObjectDisposedException.ThrowIf(_disposed, this);
    public void Dispose()
    {
        // Disposing twice is harmless; the parts are owned and disposed here, unlike the filtered
        // and live views.
        if (_disposed) return;
        _disposed = true;
        foreach (var s in _sources) s.Dispose();
        lock (_gate) { _spine.Clear(); _origin.Clear(); }
    }
}
