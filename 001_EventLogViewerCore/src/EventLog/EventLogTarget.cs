/*
 * Names what to open, either a live channel by name or a saved log file by path, and maps that
 * kind onto the reader's path type.
 */
using System.Diagnostics.Eventing.Reader;

namespace EventLogViewer.Core.EventLog;

public enum EventLogTargetKind
{
    Channel,
    File,
}

public readonly record struct EventLogTarget(EventLogTargetKind Kind, string Name)
{
    public static EventLogTarget Channel(string name) => new(EventLogTargetKind.Channel, name);
    public static EventLogTarget File(string path) => new(EventLogTargetKind.File, path);

    /// <summary>Window-title style label: bare file name for files, full name for channels.</summary>
    public string DisplayName => Kind == EventLogTargetKind.File
        ? System.IO.Path.GetFileName(Name)
        : Name;

    /// <summary>
    /// Any kind other than File maps to LogName.
    /// </summary>
    public PathType PathType => Kind == EventLogTargetKind.File
        ? PathType.FilePath
        : PathType.LogName;
}
