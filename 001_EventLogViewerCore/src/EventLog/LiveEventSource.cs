using System.Collections.Concurrent;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// A tail over another source: fresh arrivals shown above the base rows.
/// Capped at <see cref="MaxLive"/> so the held arrivals cannot grow without bound.
/// </summary>
public sealed class LiveEventSource : IEventSource
{
    /// <summary>How many arrivals to hold.</summary>
    public const int MaxLive = 10_000;

    /// <summary>Base 0x8000: live rows carry string-pool ids offset by this value.</summary>
    private const ushort LiveBase = 0x8000;

    private readonly IEventSource _base;
    private readonly IReadOnlyList<EventSpineEntry> _baseSpine;
    private readonly StringPool _providers = new();
    private readonly StringPool _channels = new();

    /// <summary>
    /// Arrivals are held newest first at index 0; _live and _liveSpine must stay in step, entry for
    /// entry.
    /// </summary>
    private readonly List<EventRow> _live = [];
    private readonly List<EventSpineEntry> _liveSpine = [];
    private readonly object _gate = new();

    public LiveEventSource(IEventSource baseSource)
    {
        _base = baseSource;
        // The base spine is captured once, so base rows indexed later are not counted here.
        _baseSpine = baseSource.Spine;   // captured once
    }

    public IEventSource Base => _base;

    /// <summary>How many arrivals are held. Cleared on dispose.</summary>
    public int LiveCount
    {
        get { lock (_gate) return _live.Count; }
    }

    /// <summary>How many times arrivals were shed at the <see cref="MaxLive"/> cap.</summary>
    public int DroppedLive { get; private set; }

    public EventQuerySpec Spec => _base.Spec;
    public bool IsRecovered => _base.IsRecovered;

    public int Count
    {
        // Count = arrivals + base rows; e.g. 3 arrivals over 1000 base rows gives 1003, arrivals
        // at 0..2.
        get { lock (_gate) return _live.Count + _baseSpine.Count; }
    }

    /// <summary>Completeness tracks the base.</summary>
    public bool IndexComplete => _base.IndexComplete;

    public IReadOnlyList<EventSpineEntry> Spine
    {
        get
        {
            lock (_gate)
            {
                // With no arrivals the base spine is returned as is; otherwise a fresh array copy.
                if (_live.Count == 0) return _baseSpine;   // nothing copied
                var combined = new EventSpineEntry[_liveSpine.Count + _baseSpine.Count];
                _liveSpine.CopyTo(combined, 0);
                for (int i = 0; i < _baseSpine.Count; i++)
                    combined[_liveSpine.Count + i] = _baseSpine[i];
                return combined;
            }
        }
    }

    // A live row's names live in this tail's pools under the LiveBase offset; every
    // base row keeps the base's index.

    public string ResolveProvider(ushort index)
    {
        // Ids at or above 0x8000 belong to this tail's pools; the base's ids must stay below it or
        // they would resolve here.
        return index >= LiveBase
            ? _providers.Get((ushort)(index - LiveBase))
            : _base.ResolveProvider(index);
    }

    public string ResolveChannel(ushort index)
    {
        return index >= LiveBase
            ? _channels.Get((ushort)(index - LiveBase))
            : _base.ResolveChannel(index);
    }

    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        progress?.Report(new EventIndexProgress(Count, Completed: true, ElapsedMs: 0));
        return Task.CompletedTask;
    }

    /// <summary>Adds an arrival in front of the others. Returns the held-arrival count.</summary>
    public int Append(EventRow row)
    {
        lock (_gate)
        {
            // Inserting at 0 shifts every held arrival, so each append moves all existing combined
            // indices up by one.
            _live.Insert(0, row);
            _liveSpine.Insert(0, new EventSpineEntry(
                row.RecordId, row.TimeCreatedUtc.Ticks, row.EventId, row.Task,
                (ushort)(LiveBase + _providers.Intern(row.Provider)),
                (ushort)(LiveBase + _channels.Intern(row.Channel)),
                row.Level));

            // Past MaxLive the oldest arrivals, at the end of the lists, are dropped; DroppedLive
            // counts trims, not rows.
            if (_live.Count > MaxLive)
            {
                _live.RemoveRange(MaxLive, _live.Count - MaxLive);
                _liveSpine.RemoveRange(MaxLive, _liveSpine.Count - MaxLive);
                DroppedLive++;
            }
            return _live.Count;
        }
    }

    /// <summary>Arrivals first, then base rows from the window that continues at the
    /// boundary. Indices are the combined ones.</summary>
    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        if (offset < 0) offset = 0;
        if (limit <= 0) limit = 0;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        var rows = new List<EventRow>(limit);

        int liveCount, total;
        lock (_gate)
        {
            liveCount = _live.Count;
            total = liveCount + _baseSpine.Count;
            // Only arrivals are read under the lock; the base is fetched outside it so a slow read
            // does not block Append.
            for (int i = offset; i < offset + limit && i < liveCount; i++)
            {
                var live = _live[i];
                live.Index = i;
                rows.Add(live);
            }
        }

        // Rows taken from arrivals; e.g. 5 arrivals, offset 3, limit 10 gives 2 from arrivals and
        // 8 from base starting at base 0.
        int fromLive = Math.Clamp(liveCount - offset, 0, limit);
        int fromBase = limit - fromLive;
        if (fromBase > 0)
        {
            int baseOffset = Math.Max(0, offset - liveCount);
            foreach (var row in _base.GetWindow(baseOffset, fromBase, withDescriptions, cancel).Rows)
            {
                // Base indices are shifted past the arrivals counted under the lock; an Append
                // after that can leave them off by one.
                row.Index += liveCount;
                rows.Add(row);
            }
        }

        sw.Stop();
        // Total can count rows the base has not yet indexed, so it is final only when the base is.
        return new EventLogWindow { Offset = offset, Rows = rows, Total = total,
                                    TotalIsFinal = _base.IndexComplete, ElapsedMs = sw.ElapsedMilliseconds };
    }

    /// <summary>One row by combined index: an arrival directly, a base row through the base.</summary>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
    {
        int liveCount;
        lock (_gate)
        {
            if (index < 0) return null;
            if (index < _live.Count)
            {
                var live = _live[index];
                live.Index = index;
                return live;
            }
            liveCount = _live.Count;
        }
        // The arrival count is taken under the lock but the base read is not, so an Append in
        // between can shift the mapping.
        var row = _base.GetRow(index - liveCount, withXml, cancel);
        if (row is not null) row.Index = index;
        return row;
    }

    /// <summary>Drops the arrivals. The base source is not disposed here.</summary>
    public void Dispose()
    {
        lock (_gate)
        {
            _live.Clear();
            _liveSpine.Clear();
        }
    }
}
