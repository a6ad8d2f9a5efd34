namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Why a log could not be opened or read. The names are shown to users as they are
/// (the page's <c>reason</c>, the command line's <c>[Failure]</c>).
/// </summary>
public enum EventLogAccessFailure
{
    /// <summary>Not classified; a recovery attempt is worth making.</summary>
    Unknown,

    /// <summary>Refused; elevation may help.</summary>
    AccessDenied,

    /// <summary>No such channel or file.</summary>
    NotFound,

    /// <summary>The file exists but its header is neither EVTX nor EVT.</summary>
    NotAnEventLog,

    /// <summary>The log's data is invalid; readers stop there as at the end.</summary>
    Corrupt,

    /// <summary>The service rejected the query.</summary>
    InvalidQuery,
}
