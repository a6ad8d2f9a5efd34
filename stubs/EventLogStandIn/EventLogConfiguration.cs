// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>
/// The configuration of a channel. Type and owner follow from the channel's name; enabled, log
/// mode and maximum size are read from the channel file's root element (<c>enabled</c>,
/// <c>logMode</c>, <c>maxSize</c>), with the values of a new Windows channel where it has none.
/// </summary>
public class EventLogConfiguration : IDisposable
{
    /// <summary>Opens the configuration of <paramref name="logName"/> through <paramref name="session"/>.</summary>
    public EventLogConfiguration(string logName, EventLogSession session)
    {
        ArgumentNullException.ThrowIfNull(logName);
        session ??= EventLogSession.GlobalSession;
        LogFilePath = Store.RequireChannel(session.Folder, logName);
        var root = Store.Settings(LogFilePath);
        IsEnabled = (bool?)root.Attribute("enabled") ?? true;
        LogMode = Enum.TryParse<EventLogMode>((string?)root.Attribute("logMode"), true, out var mode) ? mode : EventLogMode.Circular;
        // The Windows default of 20 MB.
        MaximumSizeInBytes = (long?)root.Attribute("maxSize") ?? 20 * 1024 * 1024;
        var slash = logName.IndexOf('/');
        // Classic logs have no "/"; the part after it is the channel's type, the part before its owner.
        IsClassicLog = slash < 0;
        OwningProviderName = slash < 0 ? string.Empty : logName[..slash];
        LogType = slash < 0 ? EventLogType.Administrative : logName[(slash + 1)..] switch
        {
            var t when t.Equals("Operational", StringComparison.OrdinalIgnoreCase) => EventLogType.Operational,
            var t when t.StartsWith("Analytic", StringComparison.OrdinalIgnoreCase) => EventLogType.Analytical,
            var t when t.Equals("Debug", StringComparison.OrdinalIgnoreCase) => EventLogType.Debug,
            _ => EventLogType.Administrative,
        };
    }

    /// <summary>Path of the file holding the channel.</summary>
    public string LogFilePath { get; }

    /// <summary>Whether the channel records events.</summary>
    public bool IsEnabled { get; }

    /// <summary>Whether this is a classic (pre-Vista) log.</summary>
    public bool IsClassicLog { get; }

    /// <summary>What happens when the log is full.</summary>
    public EventLogMode LogMode { get; }

    /// <summary>Maximum size of the log file.</summary>
    public long MaximumSizeInBytes { get; }

    /// <summary>The channel's type.</summary>
    public EventLogType LogType { get; }

    /// <summary>The provider that defines the channel; empty for classic logs.</summary>
    public string OwningProviderName { get; }

    /// <summary>Closes the configuration.</summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>Closes the configuration; nothing is held open.</summary>
    protected virtual void Dispose(bool disposing) { }
}
