namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Bounded LRU cache for rendered event descriptions. Rendering formats a
/// message template through the publisher catalog, which is costly, and a
/// session renders the same (provider, EventID, values) permutation many
/// times for routine noise. Caching on (provider, EventID, parameters)
/// collapses those bursts to a single render plus dictionary lookups; the
/// capacity cap keeps memory residence bounded (each entry is one short string).
/// </summary>
public sealed class DescriptionCache
{
    // One cached description together with the key it is stored under.
    private sealed record Entry(string Key, string Text);

    /// <summary>
    /// U+0001 separates the key parts, so ("a", ["bc"]) and ("ab", ["c"]) produce different keys
    /// unless a value itself contains U+0001.
    /// </summary>
    private const char Sep = '\u0001';

    private readonly int _capacity;
    private readonly LinkedList<Entry> _lru = new();
    private readonly Dictionary<string, LinkedListNode<Entry>> _map;
    private readonly object _gate = new();
    private long _hits, _misses;

    public DescriptionCache(int capacity = 4096)
    {
        if (capacity < 16)
            capacity = 16;
        _capacity = capacity;
        _map = new Dictionary<string, LinkedListNode<Entry>>(capacity, StringComparer.Ordinal);
    }

    public long Hits => Interlocked.Read(ref _hits);

    public long Misses => Interlocked.Read(ref _misses);

    /// <summary>Current number of entries.</summary>
    public int Count { get { lock (_gate) return _map.Count; } }

    /// <summary>
    /// Build a stable key from the identity of an event's rendered description
    /// (publisher + event id + each parameter in order). The parameter values
    /// are part of the key because the publisher writes positional references
    /// like <c>%1</c> in the message template.
    /// </summary>
    public static string MakeKey(string provider, int eventId, IReadOnlyList<string> properties)
    {
        var sb = new System.Text.StringBuilder(provider.Length + 16);
        sb.Append(provider).Append(Sep).Append(eventId);
        if (properties != null)
            foreach (var p in properties)
                sb.Append(Sep).Append(p);
        return sb.ToString();
    }

    /// <summary>Try to read a cached description. Bumps the entry to the MRU head on success.</summary>
    public bool TryGet(string key, out string? text)
    {
        lock (_gate)
        {
            if (_map.TryGetValue(key, out var n))
            {
                _lru.Remove(n);
                _lru.AddFirst(n);
                text = n.Value.Text;
                // The counters are Interlocked, so Hits and Misses can be read without taking the
                // lock.
                Interlocked.Increment(ref _hits);
                return true;
            }
        }
        text = null;
        Interlocked.Increment(ref _misses);
        return false;
    }

    /// <summary>
    /// Store an entry. Newly-added entries go to the MRU head; existing
    /// entries are bumped there. When the cache exceeds its capacity, the tail
    /// (least recently used) is dropped before returning.
    /// </summary>
    public void Set(string key, string? text)
    {
        lock (_gate)
        {
            if (_map.TryGetValue(key, out var n))
            {
                _lru.Remove(n);
                _lru.AddFirst(n);
                // The caller may have called this concurrently with another composer
                // for the same key; both produce the same string, so keeping the
                // existing text is safe.
                return;
            }
            var added = _lru.AddFirst(new Entry(key, text!));
            _map[key] = added;
            // Only one entry is added per call, so at most one entry is evicted; the loop also
            // covers an empty-list case.
            while (_map.Count > _capacity)
            {
                var last = _lru.Last;
                if (last is null)
                    break;
                _lru.RemoveLast();
                _map.Remove(last.Value.Key);
            }
        }
    }

    /// <summary>Drop everything and reset the counters.</summary>
    public void Clear()
    {
        // The counters are reset outside the lock, so a concurrent lookup may be counted against
        // the old or the new totals.
        lock (_gate) { _map.Clear(); _lru.Clear(); }
        Interlocked.Exchange(ref _hits, 0);
        Interlocked.Exchange(ref _misses, 0);
    }

    /// <summary>Hits and misses for diagnostic output.</summary>
    public string Stats()
    {
        long h = Hits, m = Misses;
        long total = h + m;
        // A zero total gives a 0% hit rate instead of dividing by zero.
        double rate = total == 0 ? 0 : 100.0 * h / total;
        return $"cache {Count}/{_capacity}, hits {h}, misses {m} ({rate:F1}% hit)";
    }
}
