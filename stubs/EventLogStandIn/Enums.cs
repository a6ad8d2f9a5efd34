// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>What the path of a query names: a channel of the store or an exported log file.</summary>
public enum PathType
{
    /// <summary>A channel name such as <c>Application</c>.</summary>
    LogName = 1,
    /// <summary>A path to an .evtx (or classic .evt) file.</summary>
    FilePath = 2,
}

/// <summary>The kind of a channel, as Windows reports it.</summary>
public enum EventLogType
{
    /// <summary>Administrative channel; classic logs are this kind.</summary>
    Administrative = 0,
    /// <summary>Operational channel.</summary>
    Operational = 1,
    /// <summary>Analytic channel.</summary>
    Analytical = 2,
    /// <summary>Debug channel.</summary>
    Debug = 3,
}

/// <summary>What a channel does when it reaches its maximum size.</summary>
public enum EventLogMode
{
    /// <summary>Oldest events are overwritten.</summary>
    Circular = 0,
    /// <summary>A full log is archived and a new one started.</summary>
    AutoBackup = 1,
    /// <summary>A full log keeps its events and takes no new ones.</summary>
    Retain = 2,
}

/// <summary>How a remote session logs on.</summary>
public enum SessionAuthentication
{
    /// <summary>The default method.</summary>
    Default = 0,
}
