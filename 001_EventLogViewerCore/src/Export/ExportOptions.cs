using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.Export;

/// <summary>1 枚分の出力に出す列。</summary>
public enum ExportColumn
{
    Level,
    Time,
    EventId,
    Source,
    Channel,
    Task,
    User,
    Computer,
    RecordId,
    Keywords,
    ProcessId,
    ThreadId,
    Description,
    Explanation,
    EventData,
    Xml,

    // Second names for the same columns (the command line's vocabulary); equal values, so every
    // switch over the first names serves them too.
    /// <summary>The command line's name for <see cref="Time"/>.</summary>
    TimeCreated = Time,
    /// <summary>The command line's name for <see cref="Source"/>.</summary>
    Provider = Source,
    /// <summary>The command line's name for <see cref="Description"/>.</summary>
    Message = Description
}

/// <summary>出力の形。種別はライターから渡すもので、ここに持たない。</summary>
public sealed class ExportOptions
{
    /// <summary>列の並び。ここに無い列は出さない。</summary>
    public IReadOnlyList<ExportColumn> Columns { get; init; } = new[]
    {
        ExportColumn.Level,
        ExportColumn.Time,
        ExportColumn.EventId,
        ExportColumn.Source,
        ExportColumn.User,
        ExportColumn.Description
    };

    /// <summary>説明を引く列があるか。</summary>
    public bool NeedsDescriptions => Columns.Contains(ExportColumn.Description) || Columns.Contains(ExportColumn.Explanation);

    public bool NeedsXml => Columns.Contains(ExportColumn.Xml);

    /// <summary>
    /// Explanation and Xml need event data too, not just the EventData column.
    /// </summary>
    public bool NeedsEventData => Columns.Contains(ExportColumn.EventData) || Columns.Contains(ExportColumn.Explanation) || Columns.Contains(ExportColumn.Xml);

    /// <summary>
    /// A column with no case here falls back to its enum name instead of a localized header.
    /// </summary>
    public static string HeaderOf(ExportColumn column) => column switch
    {
        ExportColumn.Level       => Loc.T("col.level"),
        ExportColumn.Time        => Loc.T("col.time"),
        ExportColumn.EventId     => Loc.T("col.id"),
        ExportColumn.Source      => Loc.T("col.source"),
        ExportColumn.Channel     => Loc.T("col.channel"),
        ExportColumn.Task        => Loc.T("col.task"),
        ExportColumn.User        => Loc.T("col.user"),
        ExportColumn.Computer    => Loc.T("col.computer"),
        ExportColumn.RecordId    => Loc.T("col.record"),
        ExportColumn.Keywords    => Loc.T("col.keywords"),
        ExportColumn.ProcessId   => Loc.T("col.processId"),
        ExportColumn.ThreadId    => Loc.T("col.threadId"),
        ExportColumn.Description => Loc.T("col.description"),
        ExportColumn.Explanation => Loc.T("col.explanation"),
        ExportColumn.EventData   => Loc.T("col.eventData"),
        ExportColumn.Xml         => Loc.T("col.xml"),
        _                        => column.ToString()
    };

    /// <summary>表示中の順で出すときの、行の添字。null なら取れた分をそのまま順に出す。</summary>
    public IReadOnlyList<int>? Indices { get; init; }

    /// <summary>時刻の出力に使う。既定値はローカル。</summary>
    public TimeZoneInfo TimeZone { get; init; } = TimeZoneInfo.Local;

    /// <summary>HTML の見出しとシート名。</summary>
    public string Title { get; init; } = Loc.T("col.reportTitle");

    /// <summary>HTML の副題。</summary>
    public string? Subtitle { get; init; }

    /// <summary>
    /// 件数の打ち止め。既定は上限なし。
    /// </summary>
    public int Limit { get; init; } = int.MaxValue;
}
