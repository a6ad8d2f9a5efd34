using System.Diagnostics;
using EventLogViewer.Core.Filters;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Find and full-text filter over an <see cref="IEventSource"/> without materialising it.
/// Each read here covers one <see cref="ChunkSize"/> at a time.
///
/// Everything here reports progress and watches a <see cref="CancellationToken"/>, so
/// starting a new search or filter can supersede the old one.
/// </summary>
public static class EventTextScan
{
    /// <summary>Records per read.</summary>
    public const int ChunkSize = 512;

    /// <summary>
    /// The rows of the whole source that pass the filter. Returned indices are source
    /// indices in natural order; <paramref name="applyAllConditions"/> decides the rule —
    /// false applies the filter's text condition only, true the full
    /// <see cref="EventFilter.MatchesRow"/>. Descriptions are read only when the filter
    /// has a text part.
    /// </summary>
    public static int[] Select(IEventSource source, EventFilter filter, bool applyAllConditions,
                               IProgress<TextScanProgress>? progress = null, CancellationToken cancel = default)
    {
        // Elapsed time is measured from entry, so every progress report and the final one carry
        // the scan's wall time so far.
        var sw = Stopwatch.StartNew();
        int total = source.Count;
        // Capacity is capped at 4096 so a large source with few hits does not reserve space for
        // every row up front.
        var hits = new List<int>(Math.Min(total, 4096));
        bool withDescriptions = filter.HasText;

        // One clock reading for the whole scan, so time-relative conditions judge every row
        // against the same instant.
        var now = DateTime.UtcNow;
        int scanned = 0;
        // First report after 2000 rows, then every 2000 more; a chunk of 512 can overshoot, so
        // reports fall on chunk boundaries.
        int lastReport = 2000;
        for (int offset = 0; offset < total; offset += ChunkSize)
        {
            cancel.ThrowIfCancellationRequested();
            var window = source.GetWindow(offset, Math.Min(ChunkSize, total - offset),
                withDescriptions, cancel);
            // An empty window ends the scan early if the source returns fewer rows than its Count
            // promised.
            if (window.Rows.Count == 0)
                break;                                  // window past the end
            foreach (var row in window.Rows)
            {
                scanned++;
                var matched = applyAllConditions ? filter.MatchesRow(row, now) : filter.MatchesText(row);
                if (matched) hits.Add(row.Index);
            }
            if (scanned >= lastReport)
            {
                progress?.Report(new TextScanProgress(scanned, hits.Count, total,
                    sw.ElapsedMilliseconds, Completed: false));
                lastReport = scanned + 2000;
            }
        }

        sw.Stop();
        // The completed report is always sent, even for an empty source, so a listener can rely on
        // seeing Completed once.
        progress?.Report(new TextScanProgress(scanned, hits.Count, total, sw.ElapsedMilliseconds, true));
        return hits.ToArray();
    }

    /// <summary>
    /// The next matching row after <paramref name="from"/> (<paramref name="forward"/> true)
    /// or before it (false). A miss on one side wraps to the other and sets
    /// <see cref="TextFindResult.Wrapped"/>; only a miss over the whole source reports -1.
    /// </summary>
    public static TextFindResult FindNext(IEventSource source, TextMatcher matcher, int from, bool forward,
                                          IProgress<TextScanProgress>? progress = null, CancellationToken cancel = default)
    {
        var sw = Stopwatch.StartNew();
        int total = source.Count;
        // An empty source reports a miss without wrapping.
        if (total == 0)
            return new TextFindResult(-1, 0, sw.ElapsedMilliseconds, Wrapped: false);

        bool wrapped = false;
        int scanned = 0;

        // A from of -1 going forward starts at row 0; going backward it lands on -1 and wraps to
        // the last row.
        int next = forward ? from + 1 : from - 1;
        // Wrapped stays false when from was already -1, since starting backward from "no row" is
        // not a wrap; e.g. total 10, from -1 backward starts at 9 unwrapped.
        if (next < 0) { next = total - 1; wrapped = from >= 0; }     // walked off the top
        else if (next >= total) { next = 0; wrapped = true; }        // walked off the bottom

        while (scanned < total)
        {
            cancel.ThrowIfCancellationRequested();

            // A window runs forward from its first index, so a backward window starts
            // <ChunkSize> - 1 earlier and is read in reverse. Clipped at both ends so
            // no row is read twice.
            int off = forward ? next : Math.Max(0, next - ChunkSize + 1);
            // Backward example: next 700, ChunkSize 512 gives off 189 and lim 512, rows 189..700.
            int lim = forward ? Math.Min(ChunkSize, total - next) : next - off + 1;
            // Counting by rows scanned rather than by index caps the search at total rows, so the
            // wrap never rereads the starting side.
            int remaining = total - scanned;             // never rescan a row, wherever the start is
            if (forward) lim = Math.Min(lim, remaining);
            else { off = Math.Max(off, next - remaining + 1); lim = next - off + 1; }
            // Nothing left to read once every row has been scanned.
            if (lim <= 0) break;

            var window = source.GetWindow(off, lim, withDescriptions: true, cancel);
            if (window.Rows.Count == 0)
                break;                                  // window past the end

            var rows = window.Rows;
            for (int k = 0; k < rows.Count; k++)
            {
                // Backward windows are walked from their last row so rows are visited in
                // descending index.
                var row = forward ? rows[k] : rows[rows.Count - 1 - k];
                scanned++;
                if (matcher.Matches(row))
                {
                    sw.Stop();
                    return new TextFindResult(row.Index, scanned, sw.ElapsedMilliseconds, wrapped);
                }
            }
            // Progress carries 0 hits because find stops at the first match.
            progress?.Report(new TextScanProgress(scanned, 0, total, sw.ElapsedMilliseconds, false));

            // Forward continues after the last returned row; backward continues just above the
            // window's first row.
            next = forward ? off + rows.Count : off - 1;    // where the next window continues
            // Reaching either end wraps to the other; the scanned count, not the wrap, stops the
            // loop.
            if (forward && next >= total) { next = 0; wrapped = true; }
            else if (!forward && next < 0) { next = total - 1; wrapped = true; }
        }

        sw.Stop();
        return new TextFindResult(-1, scanned, sw.ElapsedMilliseconds, wrapped);
    }
}
