/*
 * Checks EventFilter against rules written out by hand. For each key, the rows the key should keep
 * are worked out from the seed channel's own rows. Those rows are then compared with two paths:
 * EventFilter.MatchesRow applied row by row, and the log queried with the filter's XPath, followed
 * by EventTextScan when the filter has text or provider rules that must run after loading. Case
 * takes its filter values from the loaded rows, so the test follows whatever the seed files hold.
 * Further tests pin the exact XPath a combined filter produces, level 0 counting as information,
 * and the IsEmpty, RequiresAfterLoadProviders and text-matcher states.
 */
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Filters;
using Xunit;

namespace EventLogViewer.Core.Tests.Filters;

public class EventFilterTests
{
    /// <summary>
    /// Loads every row of a channel, with its XML, through the given XPath, or "*" when none is
    /// given.
    /// </summary>
    private static EventRow[] Rows(string channel, string? xpath = null)
    {
        using var source = EventSourceFactory.Open(new EventQuerySpec { Targets = [EventLogTarget.Channel(channel)], XPath = xpath ?? "*" },
            new DescriptionCache()).Source;
        // Rows are read one index at a time with withXml true, because the user fill below and the
        // expected-value rules in Case parse r.Xml.
        var rows = Enumerable.Range(0, source.Count).Select(i => source.GetRow(i, withXml: true)!).ToArray();
        foreach (var row in rows)
        {
            // Off Windows the record cannot give its SID, so the row gets the one Windows would
            // give, from its XML; the query itself still judges the XML.
            string sid = EventXmlFields.Parse(row.Xml!).Resolve("Security[UserID]");
            // ??= keeps any SID the record already gave, and an empty resolved SID leaves UserSid
            // null rather than empty.
            row.UserSid ??= sid.Length > 0 ? sid : null;
        }
        return rows;
    }

    /// <summary>
    /// A filter for one key, with its values taken from the seed channel itself, and the rule the
    /// key stands for written out independently of EventFilter.
    /// </summary>
    private static (EventFilter Filter, Func<EventRow, bool> Expected) Case(string key, EventRow[] all, DateTime now)
    {
        // Most key values come from the first row, so each case keeps at least that row; the
        // theory then also requires that some row is dropped.
        EventRow first = all[0];
        DateTime split = MiddleTime(all);
        // When no row has a SID, or none has named data, these fall back to the first row.
        EventRow withSid = all.FirstOrDefault(r => r.UserSid is not null) ?? first;
        EventRow withData = all.FirstOrDefault(r => EventXmlFields.Parse(r.Xml!).DataNames.Count > 0) ?? first;
        string dataName = EventXmlFields.Parse(withData.Xml!).DataNames.FirstOrDefault() ?? "";
        string dataValue = EventXmlFields.Parse(withData.Xml!).Resolve($"DATA[{dataName}]");
        // Takes the longest space-separated word of the first description; the text case searches
        // for it upper-cased to show that matching ignores case.
        string word = first.Description!.Split(' ', StringSplitOptions.RemoveEmptyEntries).MaxBy(w => w.Length)!;
        // Each arm pairs a filter with the rule it should follow. For example, "1-65535!id" keeps
        // ids from 1 to 65535 except that one id. The wildcard takes the provider's first three
        // letters plus *, matched as a case-insensitive prefix. textExclude searches
        // case-sensitively and keeps rows where the word appears nowhere. lastMilliseconds turns
        // now minus split into a duration, so it selects the same rows as fromUtc.
        return key switch
        {
            "levels" => (new EventFilter { Levels = [first.Level] }, r => Information(r.Level) == Information(first.Level)),
            "excludeLevels" => (new EventFilter { ExcludeLevels = [first.Level] }, r => Information(r.Level) != Information(first.Level)),
            "ids" => (new EventFilter { EventIds = EventIdCondition.Parse($"{first.EventId}") }, r => r.EventId == first.EventId),
            "idRangeExclusion" => (new EventFilter { EventIds = EventIdCondition.Parse($"1-65535!{first.EventId}") }, r => r.EventId >= 1 && r.EventId != first.EventId),
            "providers" => (new EventFilter { Providers = [first.Provider] }, r => r.Provider == first.Provider),
            "providerWildcard" => (new EventFilter { Providers = [first.Provider[..3] + "*"] }, r => r.Provider.StartsWith(first.Provider[..3], StringComparison.OrdinalIgnoreCase)),
            "excludeProviders" => (new EventFilter { ExcludeProviders = [first.Provider] }, r => r.Provider != first.Provider),
            "computers" => (new EventFilter { Computers = [first.Computer!] }, r => r.Computer == first.Computer),
            "userSid" => (new EventFilter { Users = [withSid.UserSid!] }, r => r.UserSid == withSid.UserSid),
            "auditSuccess" => (new EventFilter { AuditSuccess = true }, r => (Convert.ToUInt64(r.Keywords, 16) & 0x20000000000000) != 0),
            "fromUtc" => (new EventFilter { FromUtc = split }, r => r.TimeCreatedUtc >= split),
            "toUtc" => (new EventFilter { ToUtc = split }, r => r.TimeCreatedUtc <= split),
            "lastMilliseconds" => (new EventFilter { LastMilliseconds = (long)(now - split).TotalMilliseconds }, r => r.TimeCreatedUtc >= split),
            "data" => (new EventFilter { Data = [new EventDataCondition(dataName, dataValue)] }, r => r.Xml is not null && EventXmlFields.Parse(r.Xml).Resolve($"DATA[{dataName}]") == dataValue),
            "text" => (new EventFilter { Text = new TextQuery(word.ToUpperInvariant(), false, false) }, r => Mentions(r, word)),
            "textExclude" => (new EventFilter { Text = new TextQuery(word, false, true), TextExclude = true }, r => !Mentions(r, word, StringComparison.Ordinal)),
            _ => throw new ArgumentOutOfRangeException(nameof(key)),
        };
    }

    /// <summary>Levels 0 and 4 are both shown, and filtered, as information.</summary>
    private static int Information(byte level) => level == 0 ? 4 : level;

    /// <summary>
    /// Searches description, provider, event id, user name, SID and every property value, skipping
    /// nulls.
    /// </summary>
    private static bool Mentions(EventRow r, string word, StringComparison comparison = StringComparison.OrdinalIgnoreCase) =>
        new[] { r.Description, r.Provider, r.EventId.ToString(), r.UserName, r.UserSid }.Concat(r.Properties)
            .Any(v => v is not null && v.Contains(word, comparison));

    /// <summary>A time half way between two distinct event times near the middle, so no event sits on the bound.</summary>
    private static DateTime MiddleTime(EventRow[] rows)
    {
        // With four distinct times t1<t2<t3<t4, Length/2 is 2, so a is t2, b is t3, and the bound
        // is their midpoint. At least two distinct times are needed. SpecifyKind marks the result
        // as Utc whatever kind the row times carry.
        var times = rows.Select(r => r.TimeCreatedUtc).Distinct().Order().ToArray();
        var (a, b) = (times[times.Length / 2 - 1], times[times.Length / 2]);
        return DateTime.SpecifyKind(a + (b - a) / 2, DateTimeKind.Utc);
    }

    [Theory]
    [InlineData("System", "levels")]
    [InlineData("System", "excludeLevels")]
    [InlineData("System", "ids")]
    [InlineData("System", "idRangeExclusion")]
    [InlineData("System", "providers")]
    [InlineData("System", "providerWildcard")]
    [InlineData("System", "excludeProviders")]
    [InlineData("System", "computers")]
    [InlineData("System", "userSid")]
    [InlineData("Security", "auditSuccess")]
    [InlineData("System", "fromUtc")]
    [InlineData("System", "toUtc")]
    [InlineData("System", "lastMilliseconds")]
    [InlineData("Security", "data")]
    [InlineData("System", "text")]
    [InlineData("System", "textExclude")]
    public void EachKeySelectsWhatItSaysThroughTheQueryAndRowByRow(string channel, string key)
    {
        // now is fixed once and used by both Case and MatchesRow, so the lastMilliseconds duration
        // and the row check share one reference time.
        var now = DateTime.UtcNow;
        EventRow[] all = Rows(channel);
        var (filter, expected) = Case(key, all, now);
        string[] want = all.Where(expected).Select(r => $"{r.RecordId}").ToArray();
        // The key must keep some rows and drop others, or the comparisons below would prove
        // nothing.
        Assert.NotEmpty(want);
        Assert.NotEqual(all.Length, want.Length);

        // Row-by-row path: MatchesRow must keep exactly the expected record ids, in load order.
        Assert.Equal(want, all.Where(r => filter.MatchesRow(r, now)).Select(r => $"{r.RecordId}"));

        // As the app applies it: the XPath to the log, then a row pass for what XPath cannot carry.
        using var source = EventSourceFactory.Open(new EventQuerySpec { Targets = [EventLogTarget.Channel(channel)], XPath = filter.ToXPath() },
            new DescriptionCache()).Source;
        // EventTextScan picks indices only when the filter has text or provider rules that must
        // run after loading; otherwise every row the XPath query returned counts as kept.
        IEnumerable<int> kept = filter.HasText || filter.RequiresAfterLoadProviders
            ? EventTextScan.Select(source, filter, filter.RequiresAfterLoadProviders)
            : Enumerable.Range(0, source.Count);
        // Both sides are sorted, so only the set of record ids is compared, not the order the scan
        // yields them in.
        Assert.Equal(want.Order(), kept.Select(i => $"{source.GetRow(i, false)!.RecordId}").Order());
    }

    [Fact]
    public void KeysCombineWithTheCallersXPath()
    {
        // The repeated level 4, the provider name containing an apostrophe, and both Range and
        // LastMilliseconds being set pin how duplicates, quoting and competing time bounds come
        // out.
        var filter = new EventFilter
        {
            Levels = [4, 1, 4], ExcludeProviders = ["A'B"], Users = ["S-1-5-18"], AuditFailure = true,
            Data = [new EventDataCondition("LogonType", "3")], Range = "last1h", LastMilliseconds = 5000,
        };

        // Level 4 also brings in Level=0, giving distinct sorted alternatives. A name containing '
        // is quoted with double quotes. LastMilliseconds 5000 wins over last1h. The filter part
        // and the caller's XPath are each wrapped in parentheses and joined with and.
        Assert.Equal("(*[System[(Level=0 or Level=1 or Level=4) and Provider[@Name!=\"A'B\"] and (Security[@UserID='S-1-5-18']) and "
            + "band(Keywords,4503599627370496) and TimeCreated[timediff(@SystemTime) <= 5000]] and EventData[Data[@Name='LogonType']='3']]) and (*[System[EventID=1]])",
            filter.ToXPath("*[System[EventID=1]]"));
        // Level 0 counts as information: a filter for level 4 keeps it, and excluding level 4
        // drops it.
        Assert.True(new EventFilter { Levels = [4] }.MatchesRow(new EventRow { Level = 0 }, DateTime.UtcNow));
        Assert.False(new EventFilter { ExcludeLevels = [4] }.MatchesRow(new EventRow { Level = 0 }, DateTime.UtcNow));
        // An empty filter adds nothing: with no caller XPath it gives "*", and a caller XPath
        // comes back unchanged, without parentheses.
        Assert.Equal("*", EventFilter.None.ToXPath(null));
        Assert.Equal("*[System[EventID=7]]", EventFilter.None.ToXPath("*[System[EventID=7]]"));
        // last1h on its own becomes a timediff bound of 3,600,000 ms.
        Assert.Equal("*[System[TimeCreated[timediff(@SystemTime) <= 3600000]]]", new EventFilter { Range = "last1h" }.ToXPath());
    }

    [Fact]
    public void EmptyNamedUserAndTextStatesAreReported()
    {
        Assert.True(EventFilter.None.IsEmpty);
        // Range "all" and a text query with null text still count as empty.
        Assert.True(new EventFilter { Range = "all", Text = new TextQuery(null, true, false) }.IsEmpty);
        Assert.False(new EventFilter { Range = "last7d" }.IsEmpty);
        // A user given as a domain and name needs the pass after loading, while a SID and a
        // provider do not.
        Assert.True(new EventFilter { Users = ["CONTOSO\\alice"] }.RequiresAfterLoadProviders);
        Assert.False(new EventFilter { Users = ["S-1-5-18"], Providers = ["Kernel-Power"] }.RequiresAfterLoadProviders);

        var broken = new EventFilter { Text = new TextQuery("(unclosed", true, false) };
        Assert.True(broken.HasText);
        // This text query still counts as text, yet Matcher returns null for it.
        Assert.Null(broken.Matcher());
        Assert.True(broken.MatchesText(new EventRow()));   // no matcher passes every row
    }
}
