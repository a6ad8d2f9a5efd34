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

    /// <summary>The event's identifier.</summary>
    public int EventId { get; set; }

    /// <summary>1 critical … 5 verbose; 0 for anything else (see <see cref="EventRowFactory.NormalizeLevel"/>).</summary>
    public byte Level { get; set; }

    /// <summary>The provider's name; empty when the record names none.</summary>
    public string Provider { get; set; } = string.Empty;

    /// <summary>The log the event was written to.</summary>
    public string Channel { get; set; } = string.Empty;

    /// <summary>The task number; <see cref="TaskCategory"/> is its display name.</summary>
    public int Task { get; set; }

    /// <summary>The task's display name; null when the publisher names none.</summary>
    public string? TaskCategory { get; set; }

    /// <summary>The opcode's display name, or its number when the publisher names none.</summary>
    public string? Opcode { get; set; }

    /// <summary>Keyword mask as hex text, e.g. <c>0x8020000000000000</c>.</summary>
    public string Keywords { get; set; } = "0x0";

    /// <summary>The computer that logged the event.</summary>
    public string? Computer { get; set; }

    /// <summary>The SID of the user the event was logged for; null for none.</summary>
    public string? UserSid { get; set; }

    /// <summary>The account behind <see cref="UserSid"/>; null when it cannot be resolved.</summary>
    public string? UserName { get; set; }

    /// <summary>The process that logged the event.</summary>
    public int? ProcessId { get; set; }

    /// <summary>The thread that logged the event.</summary>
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
