/*
 * Tests how the shipped event reference explains an event row. It first looks for an exact
 * provider-and-id match, then for the id alone, where a single candidate gives ByEventId and
 * several give Ambiguous. Parameters come back by index with their raw values, and status codes
 * and logon types are decoded to readable titles.
 */
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Reference;
using Xunit;

namespace EventLogViewer.Core.Tests.Reference;

public class EventReferenceTests
{
    // The shipped catalogue, found beside the test assembly as the app finds it beside its exe.
    private static readonly EventReference Catalog = EventReference.Load();

    /// <summary>
    /// Builds a minimal EventRow with only the fields Explain is given here.
    /// </summary>
    private static EventRow Row(string provider, int id, params string[] properties) =>
        new() { Provider = provider, EventId = id, Properties = properties };

    [Fact]
    public void ExplainsByProviderAndIdAndDecodesStatusAndLogonType()
    {
        // Twenty-one slots match the 21 parameters of event 4625; the unset slots stay null.
        var values = new string[21];
        values[5] = "alice";
        values[7] = "-1073741715";      // 0xC000006D written in decimal, as some logs do
        // A lowercase hex status is decoded as well as the decimal form above.
        values[9] = "0xc000006a";
        values[10] = "10";
        var explained = Catalog.Explain(Row("Microsoft-Windows-Security-Auditing", 4625, values));

        Assert.Equal(ReferenceMatchKind.Exact, explained.Match);
        Assert.Equal("An account failed to log on", explained.Title);
        Assert.Equal(21, explained.Params.Count);
        // One parameter per property, indexed 0 to 20 in order.
        Assert.Equal(Enumerable.Range(0, 21), explained.Params.Select(p => p.Index));
        Assert.Equal("Bad user name or password", explained.Params[7].DecodedTitle);
        Assert.Equal("Wrong password", explained.Params[9].DecodedTitle);
        Assert.Equal(("LogonType", "RemoteInteractive"), (explained.Params[10].Name, explained.Params[10].DecodedTitle));
        Assert.Equal("alice", explained.Params[5].Value);
        // Index 0 carries no name in this event's entry.
        Assert.Null(explained.Params[0].Name);
    }

    [Theory]
    [InlineData("Some-Other-Provider", 4740, ReferenceMatchKind.ByEventId, "A user account was locked out")]
    [InlineData("Some-Other-Provider", 1001, ReferenceMatchKind.Ambiguous, null)]
    [InlineData("Microsoft-Windows-WER-SystemErrorReporting", 1001, ReferenceMatchKind.Exact, "The computer rebooted from a bugcheck")]
    [InlineData("EventLog", 65000, ReferenceMatchKind.None, null)]
    public void MatchKindFollowsProviderThenIdAlone(string provider, int id, ReferenceMatchKind kind, string? title)
    {
        // For an unknown provider, 4740 has a single id-only match, while 1001 is listed under
        // more than one provider and yields no title; an id absent from the catalogue gives None.
        var explained = Catalog.Explain(Row(provider, id, "v0"));

        Assert.Equal(kind, explained.Match);
        Assert.Equal(title, explained.Title);
        // The raw property value is returned even when nothing matched.
        Assert.Contains(explained.Params, p => p.Value == "v0");
    }

    [Fact]
    public void AMissingCatalogueLoadsEmpty()
    {
        // A path with no file loads a reference equal to EventReference.Empty instead of throwing.
        Assert.Equal(EventReference.Empty, EventReference.Load(Path.Combine(TestStore.Folder, "missing.json")));
    }
}
