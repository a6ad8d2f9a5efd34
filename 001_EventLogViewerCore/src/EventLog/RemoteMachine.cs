namespace EventLogViewer.Core.EventLog;

/// <summary>How a remote session signs in.</summary>
public enum RemoteAuth
{
    /// <summary>As the current Windows identity.</summary>
    None,

    /// <summary>With an explicit domain, user and password.</summary>
    Custom,
}

/// <summary>A connected remote machine, as <see cref="RemoteSessions.Connect"/> verified it.</summary>
/// <param name="Machine">The machine name, without leading backslashes.</param>
/// <param name="Auth">How the session signs in.</param>
/// <param name="User">The user name given when connecting, if any.</param>
/// <param name="ChannelCount">How many logs the machine listed when connecting.</param>
public sealed record RemoteMachine(string Machine, RemoteAuth Auth, string? User, int ChannelCount);
