namespace EventLogViewer.Core.EventLog;

/// <summary>
/// One event as the grid, the detail pane, filters and exporters see it.
/// A class because wrapping sources renumber <see cref="Index"/> on the instance they receive:
/// the index is only valid for the source that last returned the row.
/// </summary>
public sealed class EventRow
{
    /// <summary>Position in the source that returned the row.</summary>
    public int Index { get; set; }

    /// <summary>The log's own record number.</summary>
    public long RecordId { get; set; }

    /// <summary>Creation time in UTC; <see cref="DateTime.MinValue"/> when the record has none.</summary>
    public DateTime TimeCreatedUtc { get; set; }

    public int EventId { get; set; }

    /// <summary>1 critical … 5 verbose; 0 for anything else (see <see cref="EventRowFactory.NormalizeLevel"/>).</summary>
    public byte Level { get; set; }

    public string Provider { get; set; } = string.Empty;

    public string Channel { get; set; } = string.Empty;

    /// <summary>The task number; <see cref="TaskCategory"/> is its display name.</summary>
    public int Task { get; set; }

    public string? TaskCategory { get; set; }

    /// <summary>The opcode's display name, or its number when the publisher names none.</summary>
    public string? Opcode { get; set; }

    /// <summary>Keyword mask as hex text, e.g. <c>0x8020000000000000</c>.</summary>
    public string Keywords { get; set; } = "0x0";

    public string? Computer { get; set; }

    public string? UserSid { get; set; }

    /// <summary>The account behind <see cref="UserSid"/>; null when it cannot be resolved.</summary>
    public string? UserName { get; set; }

    public int? ProcessId { get; set; }

    public int? ThreadId { get; set; }

    /// <summary>The event's data values in order, as text.</summary>
    public string[] Properties { get; set; } = [];

    /// <summary>The rendered message; null when not asked for or not renderable.</summary>
    public string? Description { get; set; }

    /// <summary>The record's XML; only rows read with XML carry it.</summary>
    public string? Xml { get; set; }

    /// <summary>True for rows carved out of a damaged file.</summary>
    public bool Recovered { get; set; }
}
