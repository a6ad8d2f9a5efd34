using System.Diagnostics.Eventing.Reader;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.Monitoring;

// Watches one or more channels live (EventLogWatcher push events — no polling loop) and raises
// Tripped when an event passes a channel's matching rule enough times inside its window.
// Callbacks arrive on a thread-pool thread; subscribers marshal to the UI themselves.
public sealed class EventMonitor : IDisposable
{
    public const int JournalLimit = 500;
    private readonly object _gate = new();
    private readonly List<EventLogWatcher> _watchers = new();
    private readonly List<MonitorTrip> _journal = new();
    private readonly ThresholdCounter _thresholds = new();
    private readonly DescriptionCache _descriptions;
    private (MonitorRule Rule, Filters.EventFilter Filter)[] _rules = Array.Empty<(MonitorRule, Filters.EventFilter)>();
    private bool _disposed;

    public EventMonitor(DescriptionCache? descriptions = null)
    {
        _descriptions = descriptions ?? new DescriptionCache();
    }

    // A rule can't be watched when its log channel can't be opened with the current privileges
    // (Security is the classic case). The engine already has the exception in hand here, so it
    // also classifies the failure for the presentation layer (which owns localized strings and
    // the relaunch buttons): NeedsElevation selects the
    // "relaunch elevated" offer; Message is the already-localized reason. Session-agnostic — no
    // session id rides the event.
    public event EventHandler<MonitorFailure>? Failed;

    public event EventHandler<MonitorTrip>? Tripped;

    public IReadOnlyList<string> WatchedChannels { get; private set; } = Array.Empty<string>();
    public bool IsRunning { get; private set; }
    public int TripCount { get; private set; }

    public IReadOnlyList<MonitorTrip> Journal
    {
        get { lock (_gate) { return _journal.ToArray(); } }
    }

    public void Start(IReadOnlyList<MonitorRule> rules)
    {
        ThrowIfDisposed();
        // Stop clears watchers and threshold counts, so a restart begins with fresh windows.
        Stop();
        MonitorRule[] active = rules.Where(r => r.Enabled && r.Channels.Length > 0).ToArray();
        // Rules are swapped in as a fresh array, and Check reads the field once, so callbacks see
        // either the old set or the new one, never a mix.
        _rules = active.Select(r => (r, r.ToFilter())).ToArray();

        // A rule can span multiple channels; one watcher per channel, fanning into the same
        // handler. Duplicate channels across rules collapse to one watcher.
        string[] channels = active.SelectMany(r => r.Channels).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
        var watched = new List<string>(channels.Length);
        foreach (string channel in channels)
        {
            EventLogWatcher? watcher = null;
            try
            {
                watcher = new EventLogWatcher(new EventLogQuery(channel, PathType.LogName, "*")
                {
                    TolerateQueryErrors = true
                });
                watcher.EventRecordWritten += OnEventWritten;
                watcher.Enabled = true;
                _watchers.Add(watcher);
                watched.Add(channel);
            }
            catch (Exception ex)
            {
                // A watcher that failed to enable is released here, as it never reaches the list.
                if (watcher is not null)
                {
                    watcher.EventRecordWritten -= OnEventWritten;
                    watcher.Dispose();
                }
                // Idle logs throw EventLogException (an invalid query); Security without admin
                // throws UnauthorizedAccessException — say so instead of silently doing nothing.
                var failure = EventLogFailure.Classify(ex);
                // A failed channel is reported and skipped; the other channels still start.
                Failed?.Invoke(this, new MonitorFailure(
                    channel,
                    failure == EventLogAccessFailure.AccessDenied,
                    failure == EventLogAccessFailure.AccessDenied
                        ? Loc.F("core.watchNeedsAdmin", ("channel", channel))
                        : Loc.F("core.watchFailed", ("channel", channel), ("reason", ex.Message))));
            }
        }
        WatchedChannels = watched;
        // Running means at least one watcher opened, not that every channel did.
        IsRunning = _watchers.Count > 0;
    }

    public void Stop()
    {
        // Each watcher is torn down on its own so one failure does not leave the rest attached.
        foreach (var watcher in _watchers)
        {
            try
            {
                watcher.Enabled = false;
                watcher.EventRecordWritten -= OnEventWritten;
                watcher.Dispose();
            }
            catch (Exception)
            {
            }
        }
        _watchers.Clear();
        WatchedChannels = Array.Empty<string>();
        IsRunning = false;
        _thresholds.Clear();
    }

    public void ClearJournal()
    {
        lock (_gate)
        {
            _journal.Clear();
            TripCount = 0;
        }
    }

    private void OnEventWritten(object? sender, EventRecordWrittenEventArgs e)
    {
        if (e.EventRecord is null)
        {
            return;
        }
        try
        {
            using EventRecord record = e.EventRecord;
            Check(record);
        }
        catch (Exception)
        {
        }
    }

    private void Check(EventRecord record)
    {
        var rules = _rules;
        if (rules.Length == 0)
        {
            return;
        }

        string channel = record.LogName ?? string.Empty;
        EventRow? row = null;  // built lazily — only when some rule watches this channel
        DateTime now = DateTime.UtcNow;
        // One event can trip several rules; each gets its own trip and Tripped call.
        foreach (var (rule, filter) in rules)
        {
            if (!rule.Channels.Contains(channel, StringComparer.OrdinalIgnoreCase))
            {
                continue;
            }
            row ??= EventRowFactory.Create(record, 0, channel, _descriptions);
            if (!filter.MatchesRow(row, now))
            {
                continue;
            }
            // Events without a creation time count at receive time so they still fall inside the
            // window.
            int count = _thresholds.Register(rule, row.TimeCreatedUtc == DateTime.MinValue ? now : row.TimeCreatedUtc);
            // A count of zero or less means the threshold was not reached, so no trip is raised.
            if (count <= 0)
            {
                continue;
            }
            var trip = new MonitorTrip(rule.Id, rule.Name, now, count, row);
            lock (_gate)
            {
                // Newest first, capped at 500; the oldest drop off the end, while TripCount keeps
                // the full total until ClearJournal.
                _journal.Insert(0, trip);
                if (_journal.Count > JournalLimit)
                {
                    _journal.RemoveRange(JournalLimit, _journal.Count - JournalLimit);
                }
                TripCount++;
            }
            // Raised outside the lock so a slow subscriber cannot block Journal readers.
            Tripped?.Invoke(this, trip);
        }
    }

    private void ThrowIfDisposed() => ObjectDisposedException.ThrowIf(_disposed, this);

    public void Dispose()
    {
        if (_disposed)
        {
            return;
        }
        _disposed = true;
        Stop();
    }
}
