namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Gives each distinct name a small dense id (0, 1, 2, …) so spine entries hold ids instead of
/// strings. Ids stay below 0x8000, because a live tail marks its own ids by adding 0x8000.
/// Safe for one thread interning while others resolve.
/// </summary>
public sealed class StringPool
{
    /// <summary>The id every name past the pool's capacity shares; it resolves to an empty name.</summary>
    private const ushort Overflow = 0x7FFF;

    private readonly Dictionary<string, ushort> _ids = new(StringComparer.Ordinal);
    private readonly List<string> _names = [];
    private readonly object _gate = new();

    /// <summary>The id of <paramref name="value"/>, added if new; null counts as the empty name.</summary>
    public ushort Intern(string? value)
    {
        value ??= string.Empty;
        lock (_gate)
        {
            if (_ids.TryGetValue(value, out var id))
            {
                return id;
            }
            if (_names.Count >= Overflow)
            {
                return Overflow;
            }
            id = (ushort)_names.Count;
            _names.Add(value);
            _ids.Add(value, id);
            return id;
        }
    }

    /// <summary>The name behind <paramref name="index"/>; empty for an id never handed out.</summary>
    public string Get(ushort index)
    {
        lock (_gate)
        {
            return index < _names.Count ? _names[index] : string.Empty;
        }
    }
}
