// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
namespace System.Diagnostics.Eventing.Reader;

/// <summary>The state of a channel's file or of a log file: counts, size and times.</summary>
public sealed class EventLogInformation
{
    internal EventLogInformation(FileInfo file, long recordCount, long oldestRecordNumber, long? maximumSize)
    {
        CreationTime = file.CreationTime;
        LastAccessTime = file.LastAccessTime;
        LastWriteTime = file.LastWriteTime;
        FileSize = file.Length;
        RecordCount = recordCount;
        OldestRecordNumber = oldestRecordNumber;
        // A log file (no maximum) is never full.
        IsLogFull = file.Length >= maximumSize;
    }

    /// <summary>When the file was created (local time).</summary>
    public DateTime? CreationTime { get; }

    /// <summary>When the file was last read (local time).</summary>
    public DateTime? LastAccessTime { get; }

    /// <summary>When the file was last written (local time).</summary>
    public DateTime? LastWriteTime { get; }

    /// <summary>Size of the file in bytes.</summary>
    public long? FileSize { get; }

    /// <summary>Number of events in the log.</summary>
    public long? RecordCount { get; }

    /// <summary>The lowest record number still in the log.</summary>
    public long? OldestRecordNumber { get; }

    /// <summary>Whether the log has reached its maximum size.</summary>
    public bool? IsLogFull { get; }
}
