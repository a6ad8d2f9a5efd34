/*
 * Opens channels, exported .evtx files and snapshots through EventSourceFactory and checks what
 * the returned sources give back: counts, index order, spine entries, row fields and windows.
 * Further cases wrap an opened source in FilteredEventSource, LiveEventSource and
 * TrialLimitedSource and run EventTextScan searches over a generated channel. The last case checks
 * the failure and target each unreadable target raises. Rows read through All are compared against
 * the spine, the seed events or a second source.
 */
using Xunit;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Filters;
using static EventLogViewer.Core.Tests.EventLog.StoreChannels;

namespace EventLogViewer.Core.Tests.EventLog;

/// <summary>Opening logs through EventSourceFactory and reading them, over the stand-in's seed channels.</summary>
public class EventSourceTests
{
    [Fact]
    public void OpeningOneChannelIndexesItNewestFirst()
    {
        var expected = SeedEvents("System").Count;
        using var source = Open(EventLogTarget.Channel("System")).Source;

        Assert.IsType<WindowsEventSource>(source);
        Assert.True(source.IndexComplete);
        Assert.Equal(expected, source.Count);
        var rows = All(source);
        Assert.Equal(Enumerable.Range(0, expected), rows.Select(r => r.Index));
        // Opened without NewestFirst set, the channel comes back with its record numbers
        // descending.
        Assert.Equal(rows.Select(r => r.RecordId).OrderDescending(), rows.Select(r => r.RecordId));
        Assert.All(rows, r => Assert.Equal("System", r.Channel));
    }

    [Fact]
    public void OpeningSeveralChannelsMergesThemByTime()
    {
        var opened = Open(EventLogTarget.Channel("System"), EventLogTarget.Channel("Application"));
        using var source = opened.Source;

        Assert.Equal(EventSourceRoute.Merged, opened.Route);
        Assert.Equal(SeedEvents("System").Count + SeedEvents("Application").Count, source.Count);
        var times = source.Spine.Select(e => e.TimeUtcTicks).ToList();
        // The merged spine is ordered by creation time, newest first, across both channels.
        Assert.Equal(times.OrderDescending(), times);
        var rows = All(source);
        Assert.Equal(["Application", "System"], rows.Select(r => r.Channel).Distinct().Order());
        // Rows follow the spine, so their times appear in the same order.
        Assert.Equal(times, rows.Select(r => r.TimeCreatedUtc.Ticks));
    }

    [Fact]
    public void OpeningAnExportedEvtxFileReadsTheChannelsEvents()
    {
        var path = ExportToEvtx("Application");
        var seed = SeedEvents("Application");
        var opened = Open(EventLogTarget.File(path));
        using var source = opened.Source;

        // A plain exported file takes the Windows route rather than the recovered or snapshot one.
        Assert.Equal(EventSourceRoute.Windows, opened.Route);
        Assert.Equal(seed.Count, source.Count);
        var rows = All(source);
        Assert.Equal(rows.Select(r => r.RecordId).OrderDescending(), rows.Select(r => r.RecordId));
    }

    [Fact]
    public void OpeningASnapshotGivesBackTheSavedRows()
    {
        // The file gets SnapshotSource.Extension, and when it is opened later it takes the
        // Snapshot route.
        var path = Path.Combine(Directory.CreateTempSubdirectory("elv-snap-").FullName, "s" + SnapshotSource.Extension);
        List<EventRow> saved;
        using (var original = Open(EventLogTarget.Channel("Setup")).Source)
        {
            saved = All(original);
            // Write returns the number of rows it saved, which here is every row of Setup.
            Assert.Equal(saved.Count, SnapshotWriter.Write(original, path, "setup", null, withXml: true));
            // A cancelled save over it leaves the saved snapshot whole.
            Assert.ThrowsAny<OperationCanceledException>(() =>
                SnapshotWriter.Write(original, path, "again", null, withXml: true, cancel: new CancellationToken(true)));
        }

        var opened = Open(EventLogTarget.File(path));
        using var source = opened.Source;

        Assert.Equal(EventSourceRoute.Snapshot, opened.Route);
        var rows = All(source);
        Assert.Equal(saved.Select(r => (r.RecordId, r.EventId, r.Provider, r.Description)),
                     rows.Select(r => (r.RecordId, r.EventId, r.Provider, r.Description)));
        // The snapshot was saved with withXml true, so it gives back each row's event XML.
        Assert.Contains("<Event", source.GetRow(0, withXml: true)!.Xml);
        // A filtered view renumbers the rows it shares with the snapshot; the snapshot numbers them again.
        All(new FilteredEventSource(source, [1], "x"));
        // After the filter gave snapshot row 1 the index 0, the snapshot must number its rows 0 to
        // count - 1 again.
        Assert.Equal(Enumerable.Range(0, rows.Count), All(source).Select(r => r.Index));
    }

    [Fact]
    public void WindowsReadInBothDirectionsHoldTheSameRowsReversed()
    {
        using var newest = Open(EventLogTarget.Channel("Security")).Source;
        using var oldest = Open(new EventQuerySpec { Targets = [EventLogTarget.Channel("Security")], NewestFirst = false }).Source;

        var forward = All(oldest).Select(r => r.RecordId).ToList();
        // Oldest first gives ascending record numbers, and the newest-first source gives the same
        // list reversed.
        Assert.Equal(forward.Order(), forward);
        Assert.Equal(forward.AsEnumerable().Reverse(), All(newest).Select(r => r.RecordId));
        // A window running past the end is cut short; one starting past it is empty.
        var tail = newest.GetWindow(newest.Count - 3, 10, withDescriptions: false);
        // Only three rows remain from Count - 3, so asking for ten returns three, and the total is
        // already final.
        Assert.Equal([newest.Count - 3, newest.Count - 2, newest.Count - 1], tail.Rows.Select(r => r.Index));
        Assert.True(tail.TotalIsFinal);
        // A window that starts at Count is empty rather than failing.
        Assert.Empty(newest.GetWindow(newest.Count, 10, withDescriptions: false).Rows);
    }

    [Fact]
    public void ARowCarriesItsXmlDescriptionAndRecordFields()
    {
        var seed = SeedEvents("Application").Last();
        using var source = Open(EventLogTarget.Channel("Application")).Source;

        var row = source.GetRow(0, withXml: true)!;
        // A window read without descriptions gives rows with neither XML nor a description.
        var thin = source.GetWindow(0, 1, withDescriptions: false).Rows[0];

        Assert.Equal(0, row.Index);
        // Row 0 is the newest, so it must match the last seed event.
        Assert.Contains(seed.Descendants().First(e => e.Name.LocalName == "EventRecordID").Value, row.Xml);
        Assert.Equal(seed.Descendants().First(e => e.Name.LocalName == "Message").Value, row.Description);
        // Keywords are given as a hexadecimal string.
        Assert.Equal("0x80000000000000", row.Keywords);
        Assert.Equal(seed.Descendants().First(e => e.Name.LocalName == "Computer").Value, row.Computer);
        Assert.NotNull(row.ProcessId);
        Assert.Equal(seed.Descendants().Count(e => e.Name.LocalName == "Data"), row.Properties.Length);
        Assert.Null(thin.Xml);
        Assert.Null(thin.Description);
        // An index equal to Count gives null rather than an exception.
        Assert.Null(source.GetRow(source.Count, withXml: true));
    }

    [Fact]
    public void TheSpineDescribesEachRowByIndex()
    {
        using var source = Open(EventLogTarget.Channel("Microsoft-Windows-TaskScheduler/Operational")).Source;
        var rows = All(source);
        var spine = source.Spine;

        Assert.Equal(rows.Count, spine.Count);
        for (var i = 0; i < rows.Count; i++)
        {
            // Spine entry i describes row i, and its provider and channel are indexes resolved
            // through the source.
            Assert.Equal((rows[i].RecordId, rows[i].TimeCreatedUtc.Ticks, rows[i].EventId, rows[i].Level, rows[i].Provider, rows[i].Channel),
                (spine[i].RecordId, spine[i].TimeUtcTicks, spine[i].EventId, spine[i].Level,
                 source.ResolveProvider(spine[i].ProviderIndex), source.ResolveChannel(spine[i].ChannelIndex)));
        }
    }

    [Fact]
    public void FindNextWrapsAndSelectKeepsTheMatchingRows()
    {
        // 1200 generated events, read newest first.
        using var source = Open(EventLogTarget.Channel(MakeChannel("Find-" + Guid.NewGuid().ToString("N"), Minutes(1200)))).Source;
        // Newest first: record 1100 ("value 1100") sits at index 100.
        var matcher = TextMatcher.Create(new TextQuery("value 1100", false, false))!;

        // From 50 forward, the match at 100 is found without wrapping; from 700 forward, the
        // search runs off the end and wraps to 100; from 50 backward, it passes index 0 and wraps
        // round to 100.
        var ahead = EventTextScan.FindNext(source, matcher, from: 50, forward: true);
        var behind = EventTextScan.FindNext(source, matcher, from: 700, forward: true);
        var back = EventTextScan.FindNext(source, matcher, from: 50, forward: false);
        // A text that never matches scans all 1200 rows and gives index -1.
        var none = EventTextScan.FindNext(source, TextMatcher.Create(new TextQuery("absent", false, false))!, 3, true);

        Assert.Equal((100, false), (ahead.Index, ahead.Wrapped));
        Assert.Equal((100, true), (behind.Index, behind.Wrapped));
        Assert.Equal((100, true), (back.Index, back.Wrapped));
        Assert.Equal((-1, 1200), (none.Index, none.Scanned));

        var reports = new List<TextScanProgress>();
        // Selecting level 2 returns the indexes of the matching rows in display order, here 300 of
        // the 1200.
        var errors = EventTextScan.Select(source, new EventFilter { Levels = [2] }, applyAllConditions: true,
            new SyncProgress<TextScanProgress>(reports.Add));
        Assert.Equal(All(source).Where(r => r.Level == 2).Select(r => r.Index), errors);
        Assert.Equal(300, errors.Length);
        // The last progress report is marked complete, with every row scanned.
        Assert.True(reports[^1].Completed);
        Assert.Equal(1200, reports[^1].Scanned);
    }

    [Fact]
    public void WrappersWorkOverAnOpenedSource()
    {
        // Not disposed here, because the trial wrapper disposes it at the end.
        var source = Open(EventLogTarget.Channel("System")).Source;
        var rows = All(source);

        using (var filtered = new FilteredEventSource(source, [1, 3, 5], "odd"))
        {
            Assert.Equal([rows[1].RecordId, rows[3].RecordId, rows[5].RecordId], All(filtered).Select(r => r.RecordId));
            // The filtered view renumbers rows 1, 3 and 5 as 0, 1 and 2, and a window starting at
            // 10 is empty.
            Assert.Equal([0, 1, 2], All(filtered).Select(r => r.Index));
            Assert.Equal(rows[5].RecordId, filtered.GetRow(2, withXml: false)!.RecordId);
            Assert.Empty(filtered.GetWindow(10, 5, withDescriptions: false).Rows);
        }

        using (var live = new LiveEventSource(source))
        {
            using var other = Open(EventLogTarget.Channel("Setup")).Source;
            var arrival = other.GetRow(0, withXml: false)!;
            // The appended row goes ahead of the wrapped rows at index 0, and each spine entry
            // still resolves to its own channel.
            live.Append(arrival);

            Assert.Equal(rows.Count + 1, live.Count);
            var window = live.GetWindow(0, 2, withDescriptions: false).Rows;
            Assert.Equal([arrival.RecordId, rows[0].RecordId], window.Select(r => r.RecordId));
            Assert.Equal([0, 1], window.Select(r => r.Index));
            Assert.Equal("Setup", live.ResolveChannel(live.Spine[0].ChannelIndex));
            Assert.Equal("System", live.ResolveChannel(live.Spine[1].ChannelIndex));
        }

        var trial = new TrialLimitedSource(source, 5);
        // A limit of 5 gives 5 rows, marks the source truncated with its index complete, and hides
        // row 5.
        Assert.Equal((5, true, true), (trial.Count, trial.IsTruncated, trial.IndexComplete));
        Assert.Equal(rows.Take(5).Select(r => r.RecordId), All(trial).Select(r => r.RecordId));
        Assert.Equal(5, trial.GetWindow(0, 100, withDescriptions: false).Rows.Count);
        Assert.Null(trial.GetRow(5, withXml: false));
        // The trial gate owns what it wraps.
        trial.Dispose();
        // Disposing the trial wrapper also disposed the source it wraps.
        Assert.Throws<ObjectDisposedException>(() => source.GetWindow(0, 1, withDescriptions: false));
    }

    [Theory]
    [InlineData("channel", EventLogAccessFailure.NotFound)]
    [InlineData("file", EventLogAccessFailure.NotFound)]
    [InlineData("text", EventLogAccessFailure.NotAnEventLog)]
    public void OpeningWhatCannotBeReadFailsWithItsCause(string what, EventLogAccessFailure failure)
    {
        var folder = Directory.CreateTempSubdirectory("elv-bad-").FullName;
        // A missing channel and a missing file both fail as NotFound.
        var target = what switch
        {
            "channel" => EventLogTarget.Channel("No-Such-Log"),
            "file" => EventLogTarget.File(Path.Combine(folder, "missing.evtx")),
            _ => EventLogTarget.File(Path.Combine(folder, "bad.evtx")),
        };
        if (what == "text")
        {
            // This file exists but holds plain text, so opening it fails as NotAnEventLog.
            File.WriteAllText(target.Name, "not an event log at all");
        }

        var ex = Assert.Throws<EventLogAccessException>(() => Open(target));

        Assert.Equal(failure, ex.Failure);
        // The exception names the target exactly as it was given.
        Assert.Equal(target.Name, ex.Target);
    }
}
