// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
using System.Security;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader;

/// <summary>
/// A connection to the event log service of a machine: here the store folder for the local
/// machine, or the store's sub-folder named after a remote one.
/// </summary>
public class EventLogSession : IDisposable
{
    private static readonly EventLogSession Global = new();

    /// <summary>Opens a session on the local machine.</summary>
    public EventLogSession() { }

    /// <summary>Opens a session on <paramref name="server"/> with the current identity.</summary>
    public EventLogSession(string server)
    {
        Server = server;
    }

    /// <summary>Opens a session on <paramref name="server"/> with the given credentials; the store has no accounts, so they are not checked.</summary>
    public EventLogSession(string server, string domain, string user, SecureString password, SessionAuthentication logOnType)
    {
        Server = server;
    }

    /// <summary>The session of the local machine shared by every caller.</summary>
    public static EventLogSession GlobalSession => Global;

    /// <summary>The remote machine, or null for the local one.</summary>
    internal string? Server { get; }

    /// <summary>The folder this session reads; a remote machine without a folder fails like an RPC server that does not answer.</summary>
    internal string Folder => Store.MachineFolder(Server);

    /// <summary>Names of the channels on the machine.</summary>
    public IEnumerable<string> GetLogNames() => Store.ChannelNames(Folder);

    /// <summary>Counts, size and file times of a channel or of a log file.</summary>
    public EventLogInformation GetLogInformation(string logName, PathType pathType)
    {
        ArgumentNullException.ThrowIfNull(logName);
        var file = pathType == PathType.LogName ? Store.RequireChannel(Folder, logName)
            : File.Exists(logName) ? logName : throw EventLogException.For(2);
        var events = pathType == PathType.LogName ? Store.Load(file) : LogFile.Read(file);
        return new EventLogInformation(new FileInfo(file), events.Count,
            events.Count == 0 ? 0 : events.Select((e, i) => EventLogRecord.RecordIdOf(e) ?? i + 1).Min(),
            pathType == PathType.LogName ? new EventLogConfiguration(logName, this).MaximumSizeInBytes : null);
    }

    /// <summary>Removes every event of a channel.</summary>
    public void ClearLog(string logName) => ClearLog(logName, null);

    /// <summary>Writes the channel's events to <paramref name="backupPath"/> as an .evtx file when given, then removes them.</summary>
    public void ClearLog(string logName, string? backupPath)
    {
        ArgumentNullException.ThrowIfNull(logName);
        var file = Store.RequireChannel(Folder, logName);
        if (backupPath is not null)
        {
            Export(logName, PathType.LogName, "*", backupPath, withMessages: false);
        }
        Store.Clear(file);
    }

    /// <summary>Writes the events the query selects to an .evtx file, with their messages in <c>LocaleMetaData</c> beside it.</summary>
    public void ExportLogAndMessages(string path, PathType pathType, string query, string targetFilePath) =>
        Export(path, pathType, query, targetFilePath, withMessages: true);

    private void Export(string path, PathType pathType, string? query, string targetFilePath, bool withMessages)
    {
        ArgumentNullException.ThrowIfNull(targetFilePath);
        // Windows refuses to overwrite an existing file (ERROR_FILE_EXISTS).
        if (File.Exists(targetFilePath))
        {
            throw EventLogException.For(80);
        }
        var selected = new List<XElement>();
        using (var reader = new EventLogReader(new EventLogQuery(path, pathType, query) { Session = this }))
        {
            while (reader.ReadEvent() is EventLogRecord record)
            {
                selected.Add(record.Xml);
            }
        }
        Evtx.EvtxWriter.Write(targetFilePath, selected, withMessages);
    }

    /// <summary>Ends the session.</summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>Ends the session; the store holds nothing open between calls.</summary>
    protected virtual void Dispose(bool disposing) { }
}
