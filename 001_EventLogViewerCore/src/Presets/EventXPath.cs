/*
 * Builds Windows event log XPath strings from level sets and from relative-time presets. "*"
 * stands for match-all, so combining with it collapses to the other side instead of adding another
 * "and".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EventLogViewer.Core.Presets;

public static class EventXPath
{
    public const string All = "*";

    // "Last 1 hour" / "24h" preset -> milliseconds, null for All.
    public static long? RangeToMilliseconds(string? range) => range?.ToLowerInvariant() switch
    {
        "last1h" => 3_600_000L,
        "last24h" => 86_400_000L,
        "last7d" => 604_800_000L,
        "last30d" => 2_592_000_000L,
        _ => null
    };

    // XPath fragment matching any level in the set ("*" when empty).
    public static string ForLevels(IEnumerable<int> levels)
    {
        // Levels are deduplicated and sorted so equal sets give identical text. For example,
        // {3,2,3} becomes *[System[(Level=2 or Level=3)]].
        var unique = levels.Distinct().OrderBy(x => x).ToArray();
        if (unique.Length == 0)
        {
            return All;
        }
        string pred = string.Join(" or ", unique.Select(l => $"Level={l}"));
        return $"*[System[({pred})]]";
    }

    // Wrap an XPath with a relative time window, e.g. "(*[System[(...)]]) and *[System[TimeCreated[timediff(@SystemTime) <= 86400000]]]"
    public static string WithinLast(string xpath, string? range)
    {
        long? ms = RangeToMilliseconds(range);
        string query = string.IsNullOrWhiteSpace(xpath) ? All : xpath.Trim();
        if (ms is null)
        {
            return query;
        }
        string window = $"*[System[TimeCreated[timediff(@SystemTime) <= {ms.Value}]]]";
        // A match-all query needs no conjunction. For example, "*" with "last1h" returns only the
        // window with timediff <= 3600000.
        return query == All ? window : $"({query}) and {window}";
    }

    public static string And(string left, string right)
    {
        string l = string.IsNullOrWhiteSpace(left) ? All : left.Trim();
        string r = string.IsNullOrWhiteSpace(right) ? All : right.Trim();
        // A blank or "*" side drops out, so only two real queries get parenthesized and joined.
        if (l == All)
        {
            return r;
        }
        return r == All ? l : $"({l}) and ({r})";
    }
}
