// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>What to read: a channel or a log file, and the XPath or QueryList that selects its events.</summary>
public class EventLogQuery
{
    /// <summary>Selects the events of <paramref name="path"/> that <paramref name="query"/> matches.</summary>
    public EventLogQuery(string path, PathType pathType, string? query)
    {
        // The path may be null only when the query is a QueryList naming its own paths.
        if (path is null && (query is null || !query.TrimStart().StartsWith('<')))
        {
            throw new ArgumentNullException(nameof(path));
        }
        Path = path ?? string.Empty;
        PathType = pathType;
        Query = query;
    }

    internal string Path { get; }

    internal PathType PathType { get; }

    internal string? Query { get; }

    /// <summary>Set by <see cref="Execute"/> when the file is damaged after the events it returned.</summary>
    internal bool Damaged { get; private set; }

    /// <summary>The session to read through; the local machine when not set.</summary>
    public EventLogSession? Session { get; set; }

    /// <summary>Newest events first.</summary>
    public bool ReverseDirection { get; set; }

    /// <summary>Read what can be read when some channels of a QueryList are missing.</summary>
    public bool TolerateQueryErrors { get; set; }

    /// <summary>
    /// Runs the query once and returns the matching events in reading order. The store and the
    /// query are read now, so a changed store variable or a bad query shows at this point.
    /// </summary>
    internal List<EventLogRecord> Execute()
    {
        var session = Session ?? EventLogSession.GlobalSession;
        var query = EventQuery.Parse(Query);
        // Analytic and Debug channels, classic .evt and trace .etl files are read forward only.
        if (ReverseDirection && (PathType == PathType.FilePath
                ? LogFile.IsForwardOnly(Path)
                : Path.EndsWith("/Analytic", StringComparison.OrdinalIgnoreCase) || Path.EndsWith("/Debug", StringComparison.OrdinalIgnoreCase)))
        {
            throw EventLogException.For(50);
        }
        var now = DateTime.UtcNow;
        var result = new List<EventLogRecord>();
        if (PathType == PathType.FilePath)
        {
            if (!File.Exists(Path))
            {
                throw EventLogException.For(2);
            }
            var events = LogFile.Read(Path, out var damaged);
            Damaged = damaged;
            for (var i = 0; i < events.Count; i++)
            {
                if (query.Matches(events[i], null, now))
                {
                    result.Add(new EventLogRecord(events[i], Path, i));
                }
            }
        }
        else
        {
            var folder = session.Folder;
            foreach (var channel in query.Paths(Path))
            {
                var file = Store.FindChannel(folder, channel);
                if (file is null)
                {
                    if (TolerateQueryErrors && !string.Equals(channel, Path, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    throw EventLogException.For(15007);
                }
                var name = Store.ChannelName(file);
                var events = Store.Load(file);
                for (var i = 0; i < events.Count; i++)
                {
                    if (query.Matches(events[i], name, now))
                    {
                        result.Add(new EventLogRecord(events[i], name, i));
                    }
                }
            }
        }
        if (ReverseDirection)
        {
            result.Reverse();
        }
        return result;
    }
}
