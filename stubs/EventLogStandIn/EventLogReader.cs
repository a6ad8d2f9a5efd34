// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>Reads the events a query selects, one at a time, with seeking by bookmark or offset.</summary>
public class EventLogReader : IDisposable
{
    private readonly List<EventLogRecord> _events;
    private int _next;
    private int _batchSize = 64;
    private readonly bool _damaged;
    private readonly bool _reverse;
    private bool _disposed;

    /// <summary>Runs <paramref name="eventQuery"/>; a missing channel or file, or a query that does not parse, fails here.</summary>
    public EventLogReader(EventLogQuery eventQuery)
    {
        ArgumentNullException.ThrowIfNull(eventQuery);
        _events = eventQuery.Execute();
        _damaged = eventQuery.Damaged;
        _reverse = eventQuery.ReverseDirection;
    }

    /// <summary>How many events are fetched from the service at a time.</summary>
    public int BatchSize
    {
        get => _batchSize;
        set
        {
            ArgumentOutOfRangeException.ThrowIfLessThan(value, 1);
            _batchSize = value;
        }
    }

    /// <summary>The next event, or null at the end of the results.</summary>
    public EventRecord? ReadEvent()
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        // A damaged file fails where the damage is: after the last whole event reading forward,
        // at once reading backward.
        if (_damaged && (_reverse || _next >= _events.Count))
        {
            throw EventLogException.For(15005);
        }
        return _next < _events.Count ? _events[_next++] : null;
    }

    /// <summary>Moves so that the next read returns the bookmarked event, or the first one after it when it is gone.</summary>
    public void Seek(EventBookmark bookmark)
    {
        ArgumentNullException.ThrowIfNull(bookmark);
        ObjectDisposedException.ThrowIf(_disposed, this);
        bool SameLog(EventLogRecord r) => string.Equals(r.ContainerLog, bookmark.Log, StringComparison.OrdinalIgnoreCase);
        var at = _events.FindIndex(r => SameLog(r) && r.RecordId == bookmark.RecordId);
        if (at < 0)
        {
            at = _events.FindIndex(r => SameLog(r) && r.RecordId > bookmark.RecordId);
        }
        if (at < 0)
        {
            throw EventLogException.For(15007);
        }
        _next = at;
    }

    /// <summary>Moves by <paramref name="offset"/> events from the start, the current position, or the last event.</summary>
    public void Seek(SeekOrigin origin, long offset)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        var from = origin switch
        {
            SeekOrigin.Begin => 0L,
            SeekOrigin.Current => _next,
            // Relative to the last event: offset 0 reads the last one next.
            _ => _events.Count - 1L,
        };
        _next = (int)Math.Clamp(from + offset, 0, _events.Count);
    }

    /// <summary>Closes the reader.</summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>Closes the reader; later reads fail.</summary>
    protected virtual void Dispose(bool disposing) => _disposed = true;
}
