using Xunit;
using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Tests.EventLog;

/// <summary>Connecting to a remote machine as the window's ConnectMachine does, over the stand-in's seed machine.</summary>
public class RemoteSessionsTests
{
    [Fact]
    public void MachineTypedWithBackslashesListsThatMachinesLogs()
    {
        using var remote = new RemoteSessions();

        var info = remote.Connect(@"\\SRV-DC01", null, null, null);
        var channels = ChannelCatalog.Enumerate(remote.For(info.Machine));

        Assert.Equal("SRV-DC01", info.Machine);
        Assert.Equal(new[] { "Application", "System" }, channels.Select(c => c.Name).Order());
    }
}
