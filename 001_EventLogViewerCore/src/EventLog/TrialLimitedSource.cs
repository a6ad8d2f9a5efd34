/*
 * Wraps another event source and caps what it exposes at Limit rows. Count, Spine, GetWindow and
 * GetRow are clamped to the limit, while Spec, name resolution and indexing pass straight through.
 * FoundCount and IsTruncated still report the wrapped total, so a caller can show how many rows
 * were cut. Disposing the wrapper also disposes the wrapped source.
 */
namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Trial wrapper around a source: exposes at most <see cref="Limit"/> rows. Windows and rows beyond the
/// limit are not returned.
/// </summary>
public sealed class TrialLimitedSource : IEventSource
{
    private readonly IEventSource _inner;

    public TrialLimitedSource(IEventSource inner, int limit)
    {
        ArgumentNullException.ThrowIfNull(inner);
        // A limit of zero is allowed and exposes no rows.
        if (limit < 0)
        {
            throw new ArgumentOutOfRangeException(nameof(limit));
        }

        _inner = inner;
        Limit = limit;
    }

    /// <summary>How many rows are available in the trial.</summary>
    public int Limit { get; }

    /// <summary>How many rows the wrapped source found.</summary>
    public int FoundCount => _inner.Count;

    /// <summary>Whether the wrapped source has more rows than the limit.</summary>
    public bool IsTruncated => _inner.Count > Limit;

    public EventQuerySpec Spec => _inner.Spec;

    public bool IsRecovered => _inner.IsRecovered;

    /// <summary>
    /// For example, when the inner source has 1500 rows and the limit is 1000, Count is 1000.
    /// </summary>
    public int Count => Math.Min(_inner.Count, Limit);

    /// <summary>
    /// Once the inner source has reached the limit, further indexing cannot change the visible
    /// rows, so the index counts as complete.
    /// </summary>
    public bool IndexComplete => _inner.IndexComplete || _inner.Count >= Limit;

    public IReadOnlyList<EventSpineEntry> Spine
    {
        get
        {
            var spine = _inner.Spine;
            // Within the limit the inner list is returned itself. Otherwise each read copies the
            // first Limit entries.
            if (spine.Count <= Limit)
            {
                return spine;
            }

            var trimmed = new EventSpineEntry[Limit];
            for (var i = 0; i < Limit; i++)
            {
                trimmed[i] = spine[i];
            }

            return trimmed;
        }
    }

    public string ResolveProvider(ushort index) => _inner.ResolveProvider(index);

    public string ResolveChannel(ushort index) => _inner.ResolveChannel(index);

    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel) => _inner.IndexAsync(progress, cancel);

    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        var count = Count;
        // An offset at or past the cap returns an empty window whose Total is the capped count.
        if (offset >= count)
        {
            return new() { Offset = offset, Rows = [], Total = count, TotalIsFinal = true };
        }

        // For example, with count 1000, offset 900 and limit 256, take is 100, so the inner source
        // is never asked past the cap.
        var take = Math.Min(limit, count - offset);
        var window = _inner.GetWindow(offset, take, withDescriptions, cancel);
        // If the inner source returns more rows than asked for, the extra rows are cut off here.
        IReadOnlyList<EventRow> rows = window.Rows.Count <= take ? window.Rows : [.. window.Rows.Take(take)];
        return new()
        {
            Offset = window.Offset,
            Rows = rows,
            Total = count,
            TotalIsFinal = true,
            ElapsedMs = window.ElapsedMs,
        };
    }

    /// <summary>
    /// Indexes at or beyond the cap return null, even when the inner source holds those rows.
    /// </summary>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
        => index >= 0 && index < Count ? _inner.GetRow(index, withXml, cancel) : null;

    public void Dispose() => _inner.Dispose();
}
