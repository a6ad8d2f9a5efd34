namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Batch fetch of rows by their spine indexes: consecutive indexes are grouped into runs,
/// each run is read with one GetWindow, single indexes with GetRow.
/// </summary>
static class RowFetch
{
    /// <summary>
    /// Indexes are expected in ascending order; only neighbours that differ by exactly one join a
    /// run. For example, 4,5,6,9 becomes GetWindow(4, 3) followed by GetRow(9).
    /// </summary>
    public static List<EventRow> Fetch(IEventSource inner, IReadOnlyList<int> indices, bool withDescriptions, CancellationToken cancel = default)
    {
        var rows = new List<EventRow>(indices.Count);
        if (indices.Count == 0)
        {
            return rows;
        }

        for (var k = 0; k < indices.Count;)
        {
            // Cancellation is checked once per run, not once per row.
            cancel.ThrowIfCancellationRequested();

            var run = k;
            while (k + 1 < indices.Count && indices[k + 1] == indices[k] + 1)
            {
                k++;
            }

            // Example: run = 4 and k = 6 give count = 3; k then moves to the first index after the
            // run.
            var count = k - run + 1;
            k++;

            if (count == 1)
            {
                // Single rows are read without XML, matching the thin rows that windows return.
                var single = inner.GetRow(indices[run], withXml: false, cancel);
                if (single is not null)
                {
                    // A missing row is skipped, so the result can be shorter than indices and
                    // positions no longer line up with it.
                    rows.Add(single);
                }

                continue;
            }

            var window = inner.GetWindow(indices[run], count, withDescriptions, cancel);
            rows.AddRange(window.Rows);
        }

        return rows;
    }
}
