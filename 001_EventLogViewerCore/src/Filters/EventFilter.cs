using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Presets;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Filters;

/// <summary>
/// One filter over events: levels, ids, providers, computers, users, audit outcome, time, EventData
/// values and text. Built once with an object initializer and never changed afterwards, so one
/// instance is shared by sessions, scans and the monitor's watcher threads.
/// </summary>
/// <remarks>
/// The event log evaluates everything <see cref="ToXPath(string?)"/> can express; text and the
/// conditions XPath cannot carry (provider wildcards, users given by account name) are checked row by
/// row through <see cref="MatchesText"/> and <see cref="MatchesRow"/>. A class rather than a record,
/// so a <c>with</c> copy can never carry the cached matcher of another filter.
/// </remarks>
public sealed class EventFilter
{
    /// <summary>The Audit Success keyword bit (0x0020000000000000).</summary>
    private const ulong AuditSuccessKeyword = 0x0020_0000_0000_0000UL;

    /// <summary>The Audit Failure keyword bit (0x0010000000000000).</summary>
    private const ulong AuditFailureKeyword = 0x0010_0000_0000_0000UL;

    /// <summary>The empty filter: every row passes and the XPath is "*".</summary>
    public static EventFilter None { get; } = new();

    /// <summary>Event ids to keep, with ranges and exclusions.</summary>
    public EventIdCondition EventIds { get; init; } = EventIdCondition.Any;

    /// <summary>
    /// Levels to keep (1 critical … 5 verbose); empty keeps all. 4 (information) also covers 0, which
    /// audit and classic events carry and which is shown as information too.
    /// </summary>
    public int[] Levels { get; init; } = Array.Empty<int>();

    /// <summary>Providers to keep; <c>*</c> and <c>?</c> are wildcards. Empty keeps all.</summary>
    public string[] Providers { get; init; } = Array.Empty<string>();

    /// <summary>Levels to drop; 4 also drops 0, as in <see cref="Levels"/>.</summary>
    public int[] ExcludeLevels { get; init; } = Array.Empty<int>();

    /// <summary>Providers to drop; <c>*</c> and <c>?</c> are wildcards.</summary>
    public string[] ExcludeProviders { get; init; } = Array.Empty<string>();

    /// <summary>Computer names to keep.</summary>
    public string[] Computers { get; init; } = Array.Empty<string>();

    /// <summary>Users to keep, as SIDs (S-1-…) or account names.</summary>
    public string[] Users { get; init; } = Array.Empty<string>();

    /// <summary>Keep audit successes (with <see cref="AuditFailure"/>, either one).</summary>
    public bool AuditSuccess { get; init; }

    /// <summary>Keep audit failures (with <see cref="AuditSuccess"/>, either one).</summary>
    public bool AuditFailure { get; init; }

    /// <summary>A range key (<c>last1h</c>, <c>last24h</c>, <c>last7d</c>, <c>last30d</c>); anything else means no bound.</summary>
    public string? Range { get; init; }

    /// <summary>Only events of the last this many milliseconds; wins over <see cref="Range"/> when both are set.</summary>
    public long? LastMilliseconds { get; init; }

    /// <summary>Only events at or after this UTC time.</summary>
    public DateTime? FromUtc { get; init; }

    /// <summary>Only events at or before this UTC time.</summary>
    public DateTime? ToUtc { get; init; }

    /// <summary>The text condition; the default is the empty query.</summary>
    public TextQuery Text { get; init; }

    /// <summary>True to keep the rows the text does NOT match.</summary>
    public bool TextExclude { get; init; }

    /// <summary>EventData conditions, all of which must hold.</summary>
    public EventDataCondition[] Data { get; init; } = Array.Empty<EventDataCondition>();

    /// <summary>True when there is a text condition.</summary>
    public bool HasText => !Text.IsEmpty;

    /// <summary>
    /// True when some provider or user condition cannot go into the XPath (a provider wildcard, a
    /// user given by account name: the log's XPath knows only exact names and SIDs), so an
    /// after-load pass must apply <see cref="MatchesRow"/>.
    /// </summary>
    public bool RequiresAfterLoadProviders =>
        Providers.Any(HasWildcard) || ExcludeProviders.Any(HasWildcard) || Users.Any(u => !IsSid(u));

    /// <summary>True when no condition at all is set.</summary>
    public bool IsEmpty =>
        EventIds.IsAny && Levels.Length == 0 && Providers.Length == 0 && ExcludeLevels.Length == 0
        && ExcludeProviders.Length == 0 && Computers.Length == 0 && Users.Length == 0
        && !AuditSuccess && !AuditFailure && TimeWindow is null && FromUtc is null && ToUtc is null
        && Text.IsEmpty && Data.Length == 0;

    /// <summary>The relative window in milliseconds: <see cref="LastMilliseconds"/>, else <see cref="Range"/>.</summary>
    private long? TimeWindow => LastMilliseconds is > 0 ? LastMilliseconds : EventXPath.RangeToMilliseconds(Range);

    // Built on first use and then shared; two threads racing build equal copies, so no lock.
    private Prepared? _prepared;

    private Prepared State => _prepared ??= new Prepared(this);

    /// <summary>The matcher for <see cref="Text"/>; null when the text is empty or the regex does not parse.</summary>
    public TextMatcher? Matcher() => State.Matcher;

    /// <summary>
    /// The text condition alone. A row passes when there is no matcher; <see cref="TextExclude"/>
    /// inverts the result only when there is one.
    /// </summary>
    public bool MatchesText(EventRow row)
    {
        TextMatcher? matcher = State.Matcher;
        if (matcher is null)
        {
            return true;
        }
        return matcher.Matches(row) != TextExclude;
    }

    /// <summary>Every condition against one row; <paramref name="nowUtc"/> is the clock for relative time.</summary>
    public bool MatchesRow(EventRow row, DateTime nowUtc)
    {
        Prepared state = State;
        if (state.Levels.Length > 0 && Array.IndexOf(state.Levels, (int)row.Level) < 0)
        {
            return false;
        }
        if (state.ExcludeLevels.Length > 0 && Array.IndexOf(state.ExcludeLevels, (int)row.Level) >= 0)
        {
            return false;
        }
        if (!EventIds.Matches(row.EventId))
        {
            return false;
        }
        if (state.Providers.Length > 0 && !AnyMatches(state.Providers, row.Provider))
        {
            return false;
        }
        if (state.ExcludeProviders.Length > 0 && AnyMatches(state.ExcludeProviders, row.Provider))
        {
            return false;
        }
        if (Computers.Length > 0 && !Computers.Any(c => string.Equals(c, row.Computer, StringComparison.OrdinalIgnoreCase)))
        {
            return false;
        }
        if (Users.Length > 0 && !Users.Any(u => string.Equals(u, row.UserName, StringComparison.OrdinalIgnoreCase)
                                             || string.Equals(u, row.UserSid, StringComparison.OrdinalIgnoreCase)))
        {
            return false;
        }
        if (state.KeywordMask != 0 && ((ulong)(EventReference.ParseNumber(row.Keywords) ?? 0) & state.KeywordMask) == 0)
        {
            return false;
        }
        DateTime created = DateTime.SpecifyKind(row.TimeCreatedUtc, DateTimeKind.Utc);
        if (TimeWindow is { } ms && created < nowUtc.AddMilliseconds(-ms))
        {
            return false;
        }
        if (FromUtc is { } from && created < from || ToUtc is { } to && created > to)
        {
            return false;
        }
        // A row without XML cannot be judged on its EventData; such rows come from a query that
        // already carried these conditions in its XPath.
        if (Data.Length > 0 && !string.IsNullOrEmpty(row.Xml))
        {
            EventXmlFields fields = EventXmlFields.Parse(row.Xml);
            foreach (EventDataCondition condition in Data)
            {
                if (!string.Equals(fields.Resolve("DATA[" + condition.Name + "]"), condition.Value, StringComparison.Ordinal))
                {
                    return false;
                }
            }
        }
        return MatchesText(row);
    }

    /// <summary>
    /// The Windows event XPath for every condition the log can evaluate, joined with
    /// <paramref name="extraXPath"/> when one is given; "*" when nothing applies.
    /// </summary>
    public string ToXPath(string? extraXPath = null)
    {
        var system = new List<string>();
        if (Levels.Length > 0)
        {
            system.Add("(" + string.Join(" or ", WithInformationZero(Levels).Select(l => "Level=" + l.ToString(CultureInfo.InvariantCulture))) + ")");
        }
        foreach (int level in WithInformationZero(ExcludeLevels))
        {
            system.Add("Level!=" + level.ToString(CultureInfo.InvariantCulture));
        }
        if (!EventIds.IsAny)
        {
            // EventIdCondition gives a whole "*[System[...]]" path; only its inner clause is kept.
            string ids = EventIds.ToXPath();
            system.Add(ids["*[System[".Length..^2]);
        }
        // A wildcard cannot be written in the log's XPath, so such a list is left to MatchesRow.
        if (Providers.Length > 0 && !Providers.Any(HasWildcard))
        {
            system.Add("(" + string.Join(" or ", Providers.Select(p => "Provider[@Name=" + Literal(p) + "]")) + ")");
        }
        foreach (string provider in ExcludeProviders.Where(p => !HasWildcard(p)))
        {
            system.Add("Provider[@Name!=" + Literal(provider) + "]");
        }
        if (Computers.Length > 0)
        {
            system.Add("(" + string.Join(" or ", Computers.Select(c => "Computer=" + Literal(c))) + ")");
        }
        if (Users.Length > 0 && Users.All(IsSid))
        {
            system.Add("(" + string.Join(" or ", Users.Select(u => "Security[@UserID=" + Literal(u.Trim()) + "]")) + ")");
        }
        ulong mask = KeywordMaskOf(this);
        if (mask != 0)
        {
            system.Add("band(Keywords," + mask.ToString(CultureInfo.InvariantCulture) + ")");
        }
        if (TimeWindow is { } ms)
        {
            system.Add("TimeCreated[timediff(@SystemTime) <= " + ms.ToString(CultureInfo.InvariantCulture) + "]");
        }
        if (FromUtc is not null || ToUtc is not null)
        {
            var bounds = new List<string>(2);
            if (FromUtc is { } from)
            {
                bounds.Add("@SystemTime>='" + XPathTime(from) + "'");
            }
            if (ToUtc is { } to)
            {
                bounds.Add("@SystemTime<='" + XPathTime(to) + "'");
            }
            system.Add("TimeCreated[" + string.Join(" and ", bounds) + "]");
        }

        var parts = new List<string>(2);
        if (system.Count > 0)
        {
            parts.Add("System[" + string.Join(" and ", system) + "]");
        }
        if (Data.Length > 0)
        {
            parts.Add("EventData[" + string.Join(" and ", Data.Select(d => "Data[@Name=" + Literal(d.Name) + "]=" + Literal(d.Value))) + "]");
        }
        string own = parts.Count == 0 ? EventXPath.All : "*[" + string.Join(" and ", parts) + "]";
        return EventXPath.And(own, extraXPath ?? EventXPath.All);
    }

    /// <summary>The levels sorted and unique, with 0 added beside 4 (both are shown as information).</summary>
    private static int[] WithInformationZero(int[] levels) =>
        (levels.Contains(4) ? levels.Append(0) : levels).Distinct().Order().ToArray();

    private static bool HasWildcard(string? name) => name is not null && name.AsSpan().IndexOfAny('*', '?') >= 0;

    private static bool IsSid(string? user) => user is not null && user.Trim().StartsWith("S-1-", StringComparison.OrdinalIgnoreCase);

    /// <summary>XPath 1.0 has no escapes, so a value holding an apostrophe is put in double quotes.</summary>
    private static string Literal(string value) => value.Contains('\'') ? "\"" + value + "\"" : "'" + value + "'";

    private static string XPathTime(DateTime value) =>
        DateTime.SpecifyKind(value, DateTimeKind.Utc).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture);

    private static ulong KeywordMaskOf(EventFilter filter) =>
        (filter.AuditSuccess ? AuditSuccessKeyword : 0) | (filter.AuditFailure ? AuditFailureKeyword : 0);

    private static bool AnyMatches(Regex[] patterns, string? value)
    {
        foreach (Regex pattern in patterns)
        {
            if (pattern.IsMatch(value ?? string.Empty))
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// What the per-row path needs, built once per filter so that checking a row allocates nothing
    /// for text, providers or keywords.
    /// </summary>
    private sealed class Prepared
    {
        public Prepared(EventFilter filter)
        {
            Matcher          = TextMatcher.Create(filter.Text);
            Levels           = WithInformationZero(filter.Levels);
            ExcludeLevels    = WithInformationZero(filter.ExcludeLevels);
            Providers        = filter.Providers.Select(NamePattern).ToArray();
            ExcludeProviders = filter.ExcludeProviders.Select(NamePattern).ToArray();
            KeywordMask      = KeywordMaskOf(filter);
        }

        public TextMatcher? Matcher { get; }

        public int[] Levels { get; }

        public int[] ExcludeLevels { get; }

        public Regex[] Providers { get; }

        public Regex[] ExcludeProviders { get; }

        public ulong KeywordMask { get; }

        /// <summary>A whole-name, case-insensitive match; <c>*</c> and <c>?</c> become wildcards.</summary>
        private static Regex NamePattern(string name)
        {
            var pattern = new StringBuilder("^");
            foreach (char c in name.Trim())
            {
                pattern.Append(c switch
                {
                    '*' => ".*",
                    '?' => ".",
                    _   => Regex.Escape(c.ToString()),
                });
            }
            return new Regex(pattern.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline);
        }
    }
}
