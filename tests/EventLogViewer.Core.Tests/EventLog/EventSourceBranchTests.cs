using Xunit;
using EventLogViewer.Core.EventLog;
using static EventLogViewer.Core.Tests.EventLog.StoreChannels;

namespace EventLogViewer.Core.Tests.EventLog;

/// <summary>The branches reading rests on: reverse emulation, bookmark seeking, merge order, corruption.</summary>
public class EventSourceBranchTests
{
    /// <summary>
    /// Rows far apart are reached by bookmark jumps and short forward reads, in either order.
    /// Debug and analytic channels read only forward, so there newest first is emulated.
    /// </summary>
    [Theory]
    [InlineData("Operational", true)]
    [InlineData("Operational", false)]
    [InlineData("Analytic", true)]
    public void RowsAnywhereInALargeLogAreReachedInDisplayOrder(string type, bool newestFirst)
    {
        const int n = 1300;
        var name = MakeChannel("Seek-" + Guid.NewGuid().ToString("N") + "/" + type, Minutes(n));
        using var source = Open(new EventQuerySpec { Targets = [EventLogTarget.Channel(name)], NewestFirst = newestFirst }).Source;
        long RecordAt(int index) => newestFirst ? n - index : index + 1;

        Assert.Equal(n, source.Count);
        foreach (var index in new[] { 1299, 5, 700, 512, 511, 1024, 0, 1025 })
        {
            var row = source.GetRow(index, withXml: false)!;
            Assert.Equal((index, RecordAt(index)), (row.Index, row.RecordId));
            Assert.Equal(RecordAt(index), source.Spine[index].RecordId);
        }
        var window = source.GetWindow(1000, 60, withDescriptions: false).Rows;
        Assert.Equal(Enumerable.Range(1000, 60).Select(i => RecordAt(i)), window.Select(r => r.RecordId));
        Assert.Equal(Enumerable.Range(1000, 60), window.Select(r => r.Index));
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void AMergeInterleavesItsPartsByTimeAndTiesKeepPartOrder(bool newestFirst)
    {
        var t = Minutes(5);
        var a = MakeChannel("MergeA-" + Guid.NewGuid().ToString("N"), t[0], t[2], t[4]);
        var b = MakeChannel("MergeB-" + Guid.NewGuid().ToString("N"), t[1], t[2], t[3]);
        using var source = Open(new EventQuerySpec
        {
            Targets = [EventLogTarget.Channel(a), EventLogTarget.Channel(b)],
            NewestFirst = newestFirst,
        }).Source;

        // Newest first: a@4 b@3 a@2 b@2 b@1 a@0; oldest first: a@0 b@1 a@2 b@2 b@3 a@4.
        string[] parts = [a, b, a, b, b, a];
        Assert.Equal(parts, source.Spine.Select(e => source.ResolveChannel(e.ChannelIndex)));
        Assert.Equal(parts, StoreChannels.All(source).Select(r => r.Channel));
        var row = source.GetRow(4, withXml: true)!;
        Assert.Equal((4, b, newestFirst ? 1L : 3L), (row.Index, row.Channel, row.RecordId));
        Assert.Equal(0, ((MergedEventSource)source).RepairedInversions);
    }

    [Fact]
    public void ADamagedFileIsReadUpToTheDamage()
    {
        const int n = 2000;
        var path = ExportToEvtx(MakeChannel("Damaged-" + Guid.NewGuid().ToString("N"), Minutes(n)));
        var bytes = File.ReadAllBytes(path);
        var lastChunk = 4096 + (bytes.Length - 4096) / 65536 * 65536 - 65536;
        Assert.True(lastChunk > 4096, "the export must span several chunks");
        // The last chunk's records are overwritten; its header and the earlier chunks stay whole.
        Array.Fill(bytes, (byte)0xA5, lastChunk + 512, 4096);
        File.WriteAllBytes(path, bytes);

        var opened = Open(new EventQuerySpec { Targets = [EventLogTarget.File(path)], NewestFirst = false });
        using var source = (WindowsEventSource)opened.Source;

        Assert.True(source.StoppedOnCorruption, $"count {source.Count}, chunk at {lastChunk} of {bytes.Length}");
        Assert.True(source.IndexComplete);
        Assert.InRange(source.Count, 1, n - 1);
        var rows = StoreChannels.All(source);
        Assert.Equal(Enumerable.Range(1, source.Count).Select(i => (long)i), rows.Select(r => r.RecordId));
    }
}
