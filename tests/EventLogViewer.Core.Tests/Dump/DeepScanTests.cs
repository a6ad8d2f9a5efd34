/*
 * Exports a generated channel of 1200 events to an .evtx file once and deep-scans it through
 * EventSourceFactory.DeepScan, checking the recovered events and the chunk, signature and byte
 * counts. The damage and duplicate cases copy the exported bytes, alter them and write the result
 * to a new file in TestStore.Folder, so the shared export itself is never changed.
 */
using System.Buffers.Binary;
using EventLogViewer.Core.EventLog;
using Xunit;
using static EventLogViewer.Core.Tests.EventLog.StoreChannels;

namespace EventLogViewer.Core.Tests.Dump;

/// <summary>
/// Deep scan over .evtx files the event log stand-in writes from a channel made for the test,
/// large enough for several chunks.
/// </summary>
public class DeepScanTests
{
    private const int Events = 1200;
    /// <summary>
    /// Chunk and file header sizes as laid out in the export; the second chunk starts at 4096 +
    /// 65536.
    /// </summary>
    private const int ChunkSize = 0x10000;
    private const int HeaderSize = 4096;

    /// <summary>
    /// Lazy builds the export once, and every case in the class then reads the same file.
    /// </summary>
    private static readonly Lazy<string> Exported = new(() => ExportToEvtx(MakeChannel("DumpScan", Minutes(Events))));

    [Fact]
    public void RecoversEveryEventOfAnExportedLog()
    {
        var opened = DeepScan(Exported.Value);
        var source = (RecoveredEvtxSource)opened.Source;

        Assert.Equal(EventSourceRoute.Recovered, opened.Route);
        Assert.Equal(Events, source.Count);
        // 1200 events fill at least three chunks, and each signature found must have become a
        // chunk.
        Assert.True(source.ChunksFound >= 3);
        Assert.Equal(source.ChunksFound, source.Signatures);
        Assert.Equal(0, source.BadChunks + source.DuplicateChunks);
        Assert.False(source.IsCorrupt);
        Assert.True(source.IsRecovered);

        // Newest first, so the last event written comes first.
        var row = source.GetRow(0, withXml: true)!;
        Assert.True(row.Recovered);
        // The last record written is 1200, with event id 100 + 1200 % 7 = 103 and provider "P" +
        // 1200 % 3 = "P0".
        Assert.Equal(Events, row.RecordId);
        Assert.Equal(100 + Events % 7, row.EventId);
        Assert.Equal("P" + Events % 3, row.Provider);
        Assert.Equal("DumpScan", row.Channel);
        Assert.Equal(Minutes(Events)[^1], row.TimeCreatedUtc);
        Assert.Equal(["value " + Events], row.Properties);
        Assert.Equal(row.Provider, source.ResolveProvider(source.Spine[0].ProviderIndex));
        // The spine holds each record number from 1 to 1200 exactly once, whatever its order.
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
        // Offsets 24 and 32 of the chunk header give the first and last record numbers that the
        // chunk held.
        var first = BinaryPrimitives.ReadInt64LittleEndian(bytes.AsSpan(second + 24));
        var last = BinaryPrimitives.ReadInt64LittleEndian(bytes.AsSpan(second + 32));
        var others = Enumerable.Range(1, Events).Select(i => (long)i).Where(i => i < first || i > last);
        // Every record outside that range must still be recovered, and at least the damaged
        // chunk's first record must be gone.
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
        // The copy's signature is counted, but as a duplicate rather than a new chunk, so Count
        // stays at 1200.
        Assert.Equal(source.ChunksFound + 1, source.Signatures);
        // Every byte is scanned: the file, the 777-byte gap and the 65536-byte copy.
        Assert.Equal(bytes.Length + 777 + ChunkSize, source.BytesScanned);
    }

    [Fact]
    public void CancellingHalfWayThrows()
    {
        using var cancel = new CancellationTokenSource();
        // The first progress report cancels the token, so the scan is stopped part way through.
        var progress = new SyncProgress<EventIndexProgress>(_ => cancel.Cancel());

        Assert.ThrowsAny<OperationCanceledException>(() =>
            EventSourceFactory.DeepScan(Spec(Exported.Value), progress, null, cancel.Token));
    }

    [Fact]
    public void AMissingFileFailsAsNotFound()
    {
        var ex = Assert.Throws<EventLogAccessException>(() =>
            DeepScan(Path.Combine(TestStore.Folder, "no-such.evtx")));
        Assert.Equal(EventLogAccessFailure.NotFound, ex.Failure);
    }

    /// <summary>
    /// Runs with no progress reporter and a token that is never cancelled.
    /// </summary>
    private static OpenedEventSource DeepScan(string path) => EventSourceFactory.DeepScan(Spec(path), null, null, default);

    private static EventQuerySpec Spec(string path) => new() { Targets = [EventLogTarget.File(path)] };

    private static string Write(string name, byte[] bytes)
    {
        var path = Path.Combine(TestStore.Folder, Guid.NewGuid().ToString("N") + name);
        File.WriteAllBytes(path, bytes);
        return path;
    }
}
