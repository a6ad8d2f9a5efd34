using System.Collections.Concurrent;
using System.Security.Principal;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Resolves user SIDs to account names. Results, including failures, are cached so that
/// each unique SID is looked up only once.
/// </summary>
public static class SidResolver
{
    /// <summary>
    /// Failed lookups are cached as null, so an unresolvable SID is never retried for the life of
    /// the process.
    /// </summary>
    private static readonly ConcurrentDictionary<string, string?> Cache = new(StringComparer.OrdinalIgnoreCase);

    // Well-known SIDs answered without a lookup.
    private static readonly Dictionary<string, string> WellKnown = new(StringComparer.OrdinalIgnoreCase)
    {
        ["S-1-5-18"]     = "SYSTEM",
        ["S-1-5-19"]     = "LOCAL SERVICE",
        ["S-1-5-20"]     = "NETWORK SERVICE",
        ["S-1-5-7"]      = "ANONYMOUS LOGON",
        ["S-1-5-11"]     = "Authenticated Users",
        ["S-1-5-32-544"] = "Administrators",
        ["S-1-5-32-545"] = "Users",
        ["S-1-1-0"]      = "Everyone",
        ["S-1-0-0"]      = "-",
    };

    /// <summary><c>DOMAIN\user</c> or a well-known name; null if the SID is empty, invalid or cannot be resolved.</summary>
    public static string? Resolve(string? sid)
    {
        if (string.IsNullOrWhiteSpace(sid))
        {
            return null;
        }

        // Well-known SIDs are answered from the table before the cache, so they never reach
        // Translate and never take up cache entries.
        if (WellKnown.TryGetValue(sid, out var wellKnown))
        {
            return wellKnown;
        }

        // GetOrAdd can run the factory more than once for the same SID under contention; only one
        // of the results is stored.
        return Cache.GetOrAdd(sid, static key =>
        {
            try
            {
                // Translate can block on a domain lookup, and it throws for a malformed SID or one
                // it cannot map; both cases cache null.
                return ((NTAccount)new SecurityIdentifier(key).Translate(typeof(NTAccount))).Value;
            }
            catch (Exception)
            {
                return null;
            }
        });
    }

    /// <summary>SID for display: the resolved name, otherwise the SID itself.</summary>
    public static string? Display(string? sid)
    {
        if (string.IsNullOrWhiteSpace(sid))
        {
            return null;
        }

        // Falls back to the raw SID text when the name cannot be resolved.
        return Resolve(sid) ?? sid;
    }

    /// <summary>How many SIDs (including unresolved ones) are in the cache.</summary>
    public static int CachedCount => Cache.Count;
}
