using System.Buffers.Binary;
using System.Diagnostics.Eventing.Reader;
using System.Text;
using EventLogViewer.Core.EventLog;
using Xunit;

namespace EventLogViewer.Core.Tests.Dump;

/// <summary>
/// Deep scan over .evtx files the event log stand-in writes from a channel made for the test,
/// large enough for several chunks.
/// </summary>
public class DeepScanTests
{
    private const int Events = 1200;
    private const int ChunkSize = 0x10000;
    private const int HeaderSize = 4096;

    private static readonly Lazy<string> Exported = new(() => Export("DumpScan", Events));

    [Fact]
    public void RecoversEveryEventOfAnExportedLog()
    {
        var opened = DeepScan(Exported.Value);
        var source = (RecoveredEvtxSource)opened.Source;

        Assert.Equal(EventSourceRoute.Recovered, opened.Route);
        Assert.Equal(Events, source.Count);
        Assert.True(source.ChunksFound >= 3);
        Assert.Equal(source.ChunksFound, source.Signatures);
        Assert.Equal(0, source.BadChunks + source.DuplicateChunks);
        Assert.False(source.IsCorrupt);
        Assert.True(source.IsRecovered);

        // Newest first, so the last event written comes first.
        var row = source.GetRow(0, withXml: true)!;
        Assert.True(row.Recovered);
        Assert.Equal(Events, row.RecordId);
        Assert.Equal(1000 + (Events - 1) % 7, row.EventId);
        Assert.Equal("Dump-Test", row.Provider);
        Assert.Equal("DumpScan", row.Channel);
        Assert.Equal(Time(Events - 1), row.TimeCreatedUtc);
        Assert.Equal("S-1-5-18", row.UserSid);
        Assert.Equal(["1199", "a < b & 'c' 1199"], row.Properties);
        Assert.Equal("Dump-Test", source.ResolveProvider(source.Spine[0].ProviderIndex));
        Assert.Equal(Enumerable.Range(1, Events).Select(i => (long)i),
            source.Spine.Select(e => e.RecordId).Order());
    }

    [Fact]
    public void GarbageInAChunkCountsItBadAndKeepsTheOthers()
    {
        var bytes = File.ReadAllBytes(Exported.Value);
        var second = HeaderSize + ChunkSize;
        // The header stays, so the signature is still found; the records behind it are gone.
        new Random(7).NextBytes(bytes.AsSpan(second + 512, 8192));
        var path = Write("garbage.evtx", bytes);

        var source = (RecoveredEvtxSource)DeepScan(path).Source;

        Assert.Equal(1, source.BadChunks);
        Assert.True(source.IsCorrupt);
        var ids = source.Spine.Select(e => e.RecordId).ToHashSet();
        var first = BinaryPrimitives.ReadInt64LittleEndian(bytes.AsSpan(second + 24));
        var last = BinaryPrimitives.ReadInt64LittleEndian(bytes.AsSpan(second + 32));
        var others = Enumerable.Range(1, Events).Select(i => (long)i).Where(i => i < first || i > last);
        Assert.Subset(ids, others.ToHashSet());
        Assert.DoesNotContain(first, ids);
    }

    [Fact]
    public void AChunkCopiedTwiceCountsOneDuplicate()
    {
        var bytes = File.ReadAllBytes(Exported.Value);
        // Some unrelated bytes in between, so the copy does not sit on a chunk boundary.
        var path = Write("twice.bin", [.. bytes, .. new byte[777], .. bytes.AsSpan(HeaderSize, ChunkSize)]);

        var source = (RecoveredEvtxSource)DeepScan(path).Source;

        Assert.Equal(1, source.DuplicateChunks);
        Assert.Equal(Events, source.Count);
        Assert.Equal(source.ChunksFound + 1, source.Signatures);
        Assert.Equal(bytes.Length + 777 + ChunkSize, source.BytesScanned);
    }

    [Fact]
    public void CancellingHalfWayThrows()
    {
        using var cancel = new CancellationTokenSource();
        var progress = new Inline(_ => cancel.Cancel());

        Assert.ThrowsAny<OperationCanceledException>(() =>
            EventSourceFactory.DeepScan(Spec(Exported.Value), progress, null, cancel.Token));
    }

    [Fact]
    public void TrialLimitedRowsStopAtTheLimit()
    {
        using var trial = new TrialLimitedSource(DeepScan(Exported.Value).Source, 20);

        Assert.True(trial.IsTruncated);
        Assert.Equal(20, trial.Count);
        Assert.Equal(20, trial.GetWindow(0, 512, withDescriptions: false).Rows.Count);
        Assert.Null(trial.GetRow(20, withXml: true));
    }

    [Fact]
    public void AMissingFileFailsAsNotFound()
    {
        var ex = Assert.Throws<EventLogAccessException>(() =>
            DeepScan(Path.Combine(TestStore.Folder, "no-such.evtx")));
        Assert.Equal(EventLogAccessFailure.NotFound, ex.Failure);
    }

    private static OpenedEventSource DeepScan(string path) => EventSourceFactory.DeepScan(Spec(path), null, null, default);

    private static EventQuerySpec Spec(string path) => new() { Targets = [EventLogTarget.File(path)] };

    private static DateTime Time(int i) => new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc).AddSeconds(i * 37);

    private static string Write(string name, byte[] bytes)
    {
        var path = Path.Combine(TestStore.Folder, Guid.NewGuid().ToString("N") + name);
        File.WriteAllBytes(path, bytes);
        return path;
    }

    /// <summary>A channel of <paramref name="count"/> events, exported by the stand-in to an .evtx file.</summary>
    private static string Export(string channel, int count)
    {
        var xml = new StringBuilder("<Events>");
        for (var i = 0; i < count; i++)
        {
            xml.Append("<Event xmlns=\"http://schemas.microsoft.com/win/2004/08/events/event\"><System>")
               .Append("<Provider Name=\"Dump-Test\"/><EventID>").Append(1000 + i % 7).Append("</EventID>")
               .Append("<Level>").Append(1 + i % 5).Append("</Level><Task>0</Task><Keywords>0x80000000000000</Keywords>")
               .Append("<TimeCreated SystemTime=\"").Append(Time(i).ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")).Append("\"/>")
               .Append("<EventRecordID>").Append(i + 1).Append("</EventRecordID><Channel>").Append(channel)
               .Append("</Channel><Computer>WS-01</Computer><Security UserID=\"S-1-5-18\"/></System><EventData>")
               .Append("<Data Name=\"Index\">").Append(i).Append("</Data><Data Name=\"Text\">a &lt; b &amp; 'c' ")
               .Append(i).Append("</Data></EventData></Event>\n");
        }
        File.WriteAllText(Path.Combine(TestStore.Folder, channel + ".xml"), xml.Append("</Events>").ToString());
        var path = Path.Combine(TestStore.Folder, channel + ".evtx");
        EventLogSession.GlobalSession.ExportLogAndMessages(channel, PathType.LogName, "*", path);
        return path;
    }

    /// <summary>Reports on the scanning thread itself, so cancelling takes effect before the scan goes on.</summary>
    private sealed class Inline(Action<EventIndexProgress> report) : IProgress<EventIndexProgress>
    {
        public void Report(EventIndexProgress value) => report(value);
    }
}
