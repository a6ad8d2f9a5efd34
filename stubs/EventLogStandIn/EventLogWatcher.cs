// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>
/// Raises <see cref="EventRecordWritten"/> for each event the query matches that is added to the
/// channel after <see cref="Enabled"/> is set. The channel file is watched for changes and also
/// looked at twice a second, since file change notices are not delivered on every file system.
/// </summary>
public class EventLogWatcher : IDisposable
{
    private const int PollMilliseconds = 500;

    private readonly EventLogQuery _query;
    private readonly object _gate = new();
    private FileSystemWatcher? _files;
    private Timer? _timer;
    private string? _file;
    private EventQuery? _compiled;
    private int _seen;
    private bool _enabled;
    private bool _disposed;

    /// <summary>Watches the channel <paramref name="eventQuery"/> names.</summary>
    public EventLogWatcher(EventLogQuery eventQuery)
    {
        ArgumentNullException.ThrowIfNull(eventQuery);
        _query = eventQuery;
    }

    /// <summary>Raised on a thread-pool thread for each new matching event.</summary>
    public event EventHandler<EventRecordWrittenEventArgs>? EventRecordWritten;

    /// <summary>Starts or stops watching; starting fails when the channel does not exist or the query does not parse.</summary>
    public bool Enabled
    {
        get => _enabled;
        set
        {
            ObjectDisposedException.ThrowIf(_disposed, this);
            lock (_gate)
            {
                if (value == _enabled)
                {
                    return;
                }
                if (value)
                {
                    Start();
                }
                else
                {
                    Stop();
                }
                _enabled = value;
            }
        }
    }

    private void Start()
    {
        if (_query.PathType != PathType.LogName)
        {
            // Windows subscribes to channels only.
            throw EventLogException.For(87);
        }
        _compiled = EventQuery.Parse(_query.Query);
        var session = _query.Session ?? EventLogSession.GlobalSession;
        _file = Store.RequireChannel(session.Folder, _query.Path);
        // Only events added from now on are raised.
        _seen = Store.Load(_file).Count;
        try
        {
            _files = new FileSystemWatcher(Path.GetDirectoryName(_file)!, Path.GetFileName(_file))
            {
                NotifyFilter = NotifyFilters.LastWrite | NotifyFilters.Size | NotifyFilters.FileName,
            };
            _files.Changed += (_, _) => Poll();
            _files.Created += (_, _) => Poll();
            _files.EnableRaisingEvents = true;
        }
        catch (IOException)
        {
            // Out of file watches (inotify limit): the timer alone still finds new events.
            _files?.Dispose();
            _files = null;
        }
        _timer = new Timer(_ => Poll(), null, PollMilliseconds, PollMilliseconds);
    }

    private void Stop()
    {
        _files?.Dispose();
        _files = null;
        _timer?.Dispose();
        _timer = null;
    }

    private void Poll()
    {
        List<EventLogRecord> fresh;
        lock (_gate)
        {
            if (!_enabled || _file is null || _compiled is null)
            {
                return;
            }
            IReadOnlyList<System.Xml.Linq.XElement> events;
            try
            {
                events = Store.Load(_file);
            }
            catch (Exception)
            {
                // The file may be mid-write or briefly gone; the next look reads it again.
                return;
            }
            if (events.Count < _seen)
            {
                // The channel was cleared: only what is added after that is new.
                _seen = events.Count;
                return;
            }
            var name = Store.ChannelName(_file);
            var now = DateTime.UtcNow;
            fresh = [];
            for (var i = _seen; i < events.Count; i++)
            {
                if (_compiled.Matches(events[i], name, now))
                {
                    fresh.Add(new EventLogRecord(events[i], name, i));
                }
            }
            _seen = events.Count;
            // Raised under the lock, so events arrive one at a time and in order, and none is
            // raised after Enabled has turned false.
            foreach (var record in fresh)
            {
                EventRecordWritten?.Invoke(this, new EventRecordWrittenEventArgs(record));
            }
        }
    }

    /// <summary>Stops watching and releases the watcher.</summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>Stops watching.</summary>
    protected virtual void Dispose(bool disposing)
    {
        lock (_gate)
        {
            Stop();
            _enabled = false;
            _disposed = true;
        }
    }
}

/// <summary>The event a watcher saw written.</summary>
public sealed class EventRecordWrittenEventArgs : EventArgs
{
    internal EventRecordWrittenEventArgs(EventRecord record) => EventRecord = record;

    /// <summary>The new event.</summary>
    public EventRecord? EventRecord { get; }
}
