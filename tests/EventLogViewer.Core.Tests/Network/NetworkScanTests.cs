/*
 * Exercises NetworkScan's three entry points: listing every address between two endpoints, listing
 * the host addresses of a subnet given a prefix length, and scanning a list of addresses
 * asynchronously. The range tests pin the inclusive endpoints, the carry across octets and the
 * 1024-address cap. The scan test passes a progress sink that runs inline, so every report has
 * arrived by the time the awaited scan returns.
 */
using System.Net;
using EventLogViewer.Core.Tools;
using Xunit;

namespace EventLogViewer.Core.Tests.Network;

public class NetworkScanTests
{
    /// <summary>
    /// Turns addresses into dotted strings so whole sequences can be compared with string arrays.
    /// </summary>
    private static string[] Text(IEnumerable<IPAddress> addresses) => addresses.Select(a => a.ToString()).ToArray();

    [Fact]
    public void ARangeRunsAcrossOctetsAndABadRangeIsRefused()
    {
        // Both endpoints are included and the last octet carries into the third: .254, .255, then
        // 1.0, 1.1.
        Assert.Equal(new[] { "10.0.0.254", "10.0.0.255", "10.0.1.0", "10.0.1.1" },
            Text(NetworkScan.RangeBetween(IPAddress.Parse("10.0.0.254"), IPAddress.Parse("10.0.1.1"))));
        // 4 × 256 = 1024 addresses, which is exactly the largest range accepted.
        Assert.Equal(1024, NetworkScan.RangeBetween(IPAddress.Parse("10.0.0.0"), IPAddress.Parse("10.0.3.255")).Count);

        // An end address below the start is refused rather than swapped.
        Assert.Throws<ArgumentException>(() => NetworkScan.RangeBetween(IPAddress.Parse("10.0.0.9"), IPAddress.Parse("10.0.0.1")));
        var tooBig = Assert.Throws<ArgumentException>(() => NetworkScan.RangeBetween(IPAddress.Parse("10.0.0.0"), IPAddress.Parse("10.0.4.0")));
        Assert.Contains("1024", tooBig.Message);
    }

    [Theory]
    [InlineData("172.16.5.9", 22, 1022, "172.16.4.1", "172.16.7.254")]
    [InlineData("10.1.1.1", 31, 2, "10.1.1.0", "10.1.1.1")]
    public void ASubnetGivesItsHostAddresses(string subnet, int prefix, int count, string first, string last)
    {
        var hosts = NetworkScan.Range(IPAddress.Parse(subnet), prefix);

        Assert.Equal(count, hosts.Count);
        Assert.Equal(first, hosts[0].ToString());
        Assert.Equal(last, hosts[^1].ToString());
    }

    [Fact]
    public async Task AScanOfLoopbackReportsProgressAndHonoursCancellation()
    {
        var reports = new List<NetworkScanProgress>();
        var progress = new SyncProgress<NetworkScanProgress>(r => { lock (reports) reports.Add(r); });
        // Limits the real probe so a stalled loopback check cannot hang the test run.
        using var bound = new CancellationTokenSource(TimeSpan.FromSeconds(20));

        var hosts = await NetworkScan.ScanAsync(new[] { IPAddress.Loopback }, false, progress, bound.Token);

        // One probed address yields exactly one report, whose Found must agree with the returned
        // list, whether that holds zero or one host.
        var report = Assert.Single(reports);
        Assert.Equal((1, 1), (report.Probed, report.Total));
        Assert.Equal(hosts.Count, report.Found);
        Assert.All(hosts, h => Assert.Equal(("127.0.0.1", "127.0.0.1"), (h.Address, h.Target)));

        using var cancelled = new CancellationTokenSource();
        // The token is already cancelled before the call, so the scan must throw; ThrowsAny also
        // accepts TaskCanceledException.
        cancelled.Cancel();
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() =>
            NetworkScan.ScanAsync(Enumerable.Repeat(IPAddress.Loopback, 8).ToList(), false, progress, cancelled.Token));
    }
}
