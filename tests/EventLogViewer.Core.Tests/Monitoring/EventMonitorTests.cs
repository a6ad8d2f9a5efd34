/*
 * Tests EventMonitor and ThresholdCounter. The end-to-end test writes a new channel file into the
 * test store and starts the monitor with a threshold rule and a single-match marker rule. It then
 * appends events to the file and polls until trips raised through Tripped show up in a
 * ConcurrentQueue. The counter test feeds event times directly to check the sliding window, late
 * arrivals, and the reset after a trip.
 */
using System.Collections.Concurrent;
using EventLogViewer.Core.Monitoring;
using Xunit;

namespace EventLogViewer.Core.Tests.Monitoring;

public class EventMonitorTests
{
    /// <summary>
    /// Upper bound on each wait; WaitFor returns as soon as its condition holds.
    /// </summary>
    private static readonly TimeSpan Patience = TimeSpan.FromSeconds(20);

    /// <summary>
    /// Incremented with Interlocked so that every appended event gets a new, rising record id.
    /// </summary>
    private static int _record;

    /// <summary>Appends one rendered event to a channel file, as the stand-in's store reads them.</summary>
    private static void Append(string file, string channel, int id) => File.AppendAllText(file,
        "<Event xmlns=\"http://schemas.microsoft.com/win/2004/08/events/event\"><System>"
        + $"<Provider Name=\"ElvTest\"/><EventID>{id}</EventID><Level>4</Level><Task>0</Task><Keywords>0x80000000000000</Keywords>"
        + $"<TimeCreated SystemTime=\"{DateTime.UtcNow:yyyy-MM-ddTHH:mm:ss.fffffffZ}\"/><EventRecordID>{Interlocked.Increment(ref _record)}</EventRecordID>"
        + $"<Channel>{channel}</Channel><Computer>host</Computer></System><EventData><Data Name=\"n\">v</Data></EventData></Event>\n");

    private static void WaitFor(Func<bool> condition)
    {
        var until = DateTime.UtcNow + Patience;
        // Polls every 50 ms, and the final assert checks again, so a condition that becomes true
        // right at the deadline still passes.
        while (!condition() && DateTime.UtcNow < until)
        {
            Thread.Sleep(50);
        }
        Assert.True(condition(), "timed out");
    }

    [Fact]
    public void ThresholdRuleTripsOnTheCountWithinItsWindowAndNotBefore()
    {
        // A random suffix gives each run its own channel and file.
        string channel = "ElvMonitor-" + Guid.NewGuid().ToString("N")[..6];
        string file = Path.Combine(TestStore.Folder, channel + ".xml");
        File.WriteAllText(file, "<Events>\n</Events>\n");
        // Three 4625 events within ten minutes trip the threshold rule; the marker rule has no
        // threshold set and trips on a single 1000.
        var threshold = new MonitorRule { Id = "three", Name = "Three failures", Channels = [channel], EventIds = "4625", ThresholdCount = 3, ThresholdMinutes = 10 };
        var every = new MonitorRule { Id = "every", Name = "Marker", Channels = [channel], EventIds = "1000" };
        var trips = new ConcurrentQueue<MonitorTrip>();

        using var monitor = new EventMonitor();
        monitor.Tripped += (_, trip) => trips.Enqueue(trip);
        monitor.Start([threshold, every]);
        Assert.Equal([channel], monitor.WatchedChannels);

        Append(file, channel, 4625);
        Append(file, channel, 4625);
        Append(file, channel, 1000);
        // The marker rule fires on its first match, so once it has tripped the two failures before
        // it have been seen too.
        WaitFor(() => trips.Any(t => t.RuleId == "every"));
        // Two matches are below the threshold of three, so the rule has not tripped yet.
        Assert.DoesNotContain(trips, t => t.RuleId == "three");

        Append(file, channel, 4625);
        WaitFor(() => trips.Any(t => t.RuleId == "three"));
        var trip = trips.Single(t => t.RuleId == "three");
        // The trip reports the count reached, the rule name, and the row of the third match.
        Assert.Equal((3, "Three failures", 4625), (trip.Count, trip.RuleName, trip.Row.EventId));
        // Two trips in all, one per rule, and Journal[0] holds the threshold trip, the later of
        // the two.
        Assert.Equal(2, monitor.TripCount);
        Assert.Equal("three", monitor.Journal[0].RuleId);
    }

    [Fact]
    public void CounterCountsOnlyMatchesInsideTheWindowAndStartsAgainAfterATrip()
    {
        var rule = new MonitorRule { Id = "r", ThresholdCount = 3, ThresholdMinutes = 5 };
        var counter = new ThresholdCounter();
        var t0 = new DateTime(2024, 1, 1, 12, 0, 0, DateTimeKind.Utc);

        // Trace with 3 in 5 minutes: t0 counts one, +6 pushes t0 out and counts one, +7 makes two,
        // and the late +5.5 lies within five minutes of +7, so it makes three and trips; until
        // then every call returns 0.
        Assert.Equal(0, counter.Register(rule, t0));
        Assert.Equal(0, counter.Register(rule, t0.AddMinutes(6)));     // t0 has left the window
        Assert.Equal(0, counter.Register(rule, t0.AddMinutes(7)));
        Assert.Equal(3, counter.Register(rule, t0.AddMinutes(5.5)));   // late arrival, inside the window
        // After the trip the window starts empty, so +8 counts as one and returns 0.
        Assert.Equal(0, counter.Register(rule, t0.AddMinutes(8)));     // a trip empties the window
        // A threshold of 1 trips on the first match, even with no minutes set.
        Assert.Equal(1, counter.Register(new MonitorRule { Id = "each", ThresholdCount = 1 }, t0));
    }
}
