/*
 * Turns one event row into the text of one export cell per column, so every output format gets the
 * same strings. Cell switches on the column. Levels go through the localized level names, and
 * times and numbers use the invariant culture. The Explanation and EventData columns ask the
 * optional event reference to explain the row, and fall back to an empty string or plain indexed
 * values when no usable reference is given.
 */
using System.Globalization;
using System.Linq;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Export;

public static class ExportRowFormatter
{
    /// <summary>画面の表示と同じ語を出す。</summary>
    public static string LevelName(byte level) => Loc.T("level." + LevelSlug(level));

    /// <summary>
    /// Only levels 1 to 5 keep their own key; any other byte, 0 included, maps to "0", so LevelName
    /// looks up one of six text keys.
    /// </summary>
    public static string LevelSlug(byte level) => level switch
    {
        1 => "1",
        2 => "2",
        3 => "3",
        4 => "4",
        5 => "5",
        _ => "0"
    };

    /// <summary>
    /// Every column yields a non-null string, with missing optional fields as empty text. Time
    /// treats the stored value as UTC and marks its kind first, because ConvertTimeFromUtc rejects
    /// a local kind; it then shifts the value into options.TimeZone. Task prefers the category
    /// name, then the number, and shows 0 as empty. User prefers the name over the SID.
    /// </summary>
    public static string Cell(EventRow row, ExportColumn column, ExportOptions options, EventReference? reference) => column switch
    {
        ExportColumn.Level       => LevelName(row.Level),
        ExportColumn.Time        => TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(row.TimeCreatedUtc, DateTimeKind.Utc), options.TimeZone)
            .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
        ExportColumn.EventId     => row.EventId.ToString(CultureInfo.InvariantCulture),
        ExportColumn.Source      => row.Provider,
        ExportColumn.Channel     => row.Channel,
        ExportColumn.Task        => row.TaskCategory ?? (row.Task == 0 ? string.Empty : row.Task.ToString(CultureInfo.InvariantCulture)),
        ExportColumn.User        => row.UserName ?? row.UserSid ?? string.Empty,
        ExportColumn.Computer    => row.Computer ?? string.Empty,
        ExportColumn.RecordId    => row.RecordId.ToString(CultureInfo.InvariantCulture),
        ExportColumn.Keywords    => row.Keywords,
        ExportColumn.ProcessId   => row.ProcessId?.ToString(CultureInfo.InvariantCulture) ?? string.Empty,
        ExportColumn.ThreadId    => row.ThreadId?.ToString(CultureInfo.InvariantCulture) ?? string.Empty,
        ExportColumn.Description => row.Description ?? string.Empty,
        ExportColumn.Explanation => Explanation(row, reference),
        ExportColumn.EventData   => EventData(row, reference),
        ExportColumn.Xml         => row.Xml ?? string.Empty,
        _                        => string.Empty
    };

    private static string Explanation(EventRow row, EventReference? reference)
    {
        if (reference is null || reference.IsEmpty)
        {
            return string.Empty;
        }
        var explained = reference.Explain(row);
        if (explained.Title is null)
        {
            return string.Empty;
        }
        // With title "X" and short text "Y" the first line is "X. Y"; an empty short text leaves
        // just "X".
        var text = explained.Title;
        if (!string.IsNullOrEmpty(explained.Short))
        {
            text += ". " + explained.Short;
        }
        // Only parameters with a decoded title or text get a line, in the form "Name: decoded -
        // text"; without a decoded title the raw value stands in its place.
        var decoded = explained.Params.Where(static p => p.DecodedTitle is not null || p.DecodedText is not null).Select(static p => $"{p.Name}: {p.DecodedTitle ?? p.Value} - {p.DecodedText}").ToArray();
        return decoded.Length == 0 ? text : text + "\n" + string.Join('\n', decoded);
    }

    /// <summary>
    /// 参照が無ければ値を添字付きで並べる。参照があれば、名前の当たる値は
    /// "名前: 値" の形に、名前の無い値は添字付きで並べる。
    /// </summary>
    private static string EventData(EventRow row, EventReference? reference)
    {
        if (row.Properties.Length == 0)
        {
            return string.Empty;
        }
        if (reference is null || reference.IsEmpty)
        {
            return string.Join('\n', row.Properties.Select(static (v, i) => $"[{i}] {v}"));
        }
        var explained = reference.Explain(row);
        // With a reference, the lines come from the explained parameters rather than
        // row.Properties: named ones print "Name: value", and unnamed ones keep the "[index]
        // value" form.
        return string.Join('\n', explained.Params.Select(static p => string.IsNullOrEmpty(p.Name) ? $"[{p.Index}] {p.Value}" : p.Name + ": " + p.Value));
    }
}
