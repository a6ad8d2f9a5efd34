/*
 * Exports event rows to a file by streaming them from an IEventSource into an IExportWriter.
 * ExportService.Write reads 512-row windows, or only the given indices when a live view supplies
 * them. It widens a row whenever a chosen column needs XML or event data the row lacks, then
 * passes each row to the writer. Every writer expects the calls in this order: Begin once, Row per
 * event, End, then Dispose. The CSV writer quotes cells, the text writer is the same CSV writer
 * with a tab separator, and the HTML writer builds a standalone, escaped report that the Pdf
 * format also uses.
 */
#nullable enable annotations
using System.Globalization;
using System.Text;
using System.Text.Encodings.Web;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Export;

public static class ExportService
{
    /// <summary>Rows pulled per round trip to the source.</summary>
    public const int ChunkSize = 512;

    /// <summary>
    /// Streams rows from <paramref name="source"/> into <paramref name="writer"/>.
    /// Pulling window by window keeps a million-row export at constant memory.
    /// </summary>
    public static ExportResult Write(
        IEventSource source,
        IExportWriter writer,
        ExportOptions options,
        EventReference? reference = null,
        IProgress<ExportProgress>? progress = null,
        CancellationToken cancel = default)
    {
        var stopwatch = System.Diagnostics.Stopwatch.StartNew();

        var indices = options.Indices;
        // The limit caps whichever set is exported. For example, 10,000 source rows with Limit
        // 5,000 gives total 5,000, while 300 displayed indices with the same limit gives 300.
        var total = Math.Min(indices?.Count ?? source.Count, options.Limit);
        // This is true only when the limit cut off rows that were available, not when the source
        // simply ran out.
        var truncated = total < (indices?.Count ?? source.Count);

        writer.Begin(options);
        var written = 0;
        // The progress threshold: each time the written count reaches it, it moves 500 past the
        // current count.
        var nextReport = 500;

        if (indices is null)
        {
            // Windows cover [start, start+count). For total 1,000 the reads are 512 rows at 0,
            // then 488 at 512.
            for (var start = 0; start < total; start += ChunkSize)
            {
                cancel.ThrowIfCancellationRequested();
                var count = Math.Min(ChunkSize, total - start);
                var window = source.GetWindow(start, count, withDescriptions: options.NeedsDescriptions, cancel);
                // An empty window ends the loop early, for example when the source holds fewer
                // rows than its count reported, so written can end below total.
                if (window.Rows.Count == 0)
                {
                    break;
                }

                foreach (var row in window.Rows)
                {
                    WriteRow(source, writer, options, reference, row, cancel);
                    written++;
                }

                // In this branch the threshold is checked once per window. With 512-row windows
                // that is a report after 512 (next at 1,012), after 1,024 (next at 1,524), and so
                // on.
                if (written >= nextReport)
                {
                    progress?.Report(new ExportProgress(written, total, stopwatch.ElapsedMilliseconds, false));
                    nextReport = written + 500;
                }
            }
        }
        else
        {
            // Live view of a file: pull the displayed indices one by one.
            foreach (var index in indices.Take(total))
            {
                cancel.ThrowIfCancellationRequested();
                // A null row is skipped and not counted, so Rows in the result can be less than
                // total.
                var row = source.GetRow(index, withXml: options.NeedsXml, cancel);
                if (row is not null)
                {
                    WriteRow(source, writer, options, reference, row, cancel);
                    written++;
                    if (written >= nextReport)
                    {
                        progress?.Report(new ExportProgress(written, total, stopwatch.ElapsedMilliseconds, false));
                        nextReport = written + 500;
                    }
                }
            }
        }

        // End and the final report run only on normal completion. A cancellation exception thrown
        // above skips both, leaving the writer unfinished.
        writer.End();
        stopwatch.Stop();
        // The final report carries the done flag set to true, unlike the periodic reports.
        progress?.Report(new ExportProgress(written, total, stopwatch.ElapsedMilliseconds, true));
        return new ExportResult(written, stopwatch.ElapsedMilliseconds, truncated);
    }

    /// <summary>
    /// The basic list view reads from the header scan, which carries no XML.
    /// Widen a row on demand when a column needs what it lacks.
    /// </summary>
    private static void WriteRow(
        IEventSource source,
        IExportWriter writer,
        ExportOptions options,
        EventReference? reference,
        EventRow row,
        CancellationToken cancel)
    {
        // && binds tighter than ||, so a row is re-read when XML is requested but empty, or when
        // event data is requested but the row has no properties.
        var needsWider = options.NeedsXml && string.IsNullOrEmpty(row.Xml)
                      || options.NeedsEventData && row.Properties.Length == 0;
        if (needsWider)
        {
            // If the re-read returns null, the original narrower row is still written.
            var wider = source.GetRow(row.Index, options.NeedsXml, cancel);
            if (wider is not null)
            {
                row = wider;
            }
        }

        writer.Row(row, options, reference);
    }

    /// <summary>
    /// Creates the writer for the format that owns the stream. Pdf gets the HTML writer, and Sql is
    /// rejected with ArgumentException because that export targets a table.
    /// </summary>
    public static IExportWriter WriterFor(ExportFormat format, Stream stream) => format switch
    {
        ExportFormat.Csv => new CsvExportWriter(stream),
        ExportFormat.Text => new TextExportWriter(stream),
        ExportFormat.Xlsx => new XlsxExportWriter(stream),
        ExportFormat.Html or ExportFormat.Pdf => new HtmlExportWriter(stream),
        ExportFormat.Sql => throw new ArgumentException(
            "SQL Server export writes to a table, not to a file - create SqlExportWriter directly.",
            nameof(format)),
        _ => throw new ArgumentOutOfRangeException(nameof(format)),
    };

    /// <summary>File extension for the format's save dialog, including the dot.</summary>
    public static string ExtensionOf(ExportFormat format) => format switch
    {
        ExportFormat.Csv => ".csv",
        ExportFormat.Text => ".txt",
        ExportFormat.Xlsx => ".xlsx",
        ExportFormat.Html => ".html",
        ExportFormat.Pdf => ".pdf",
        ExportFormat.Sql => string.Empty,
        _ => ".txt",
    };

    /// <summary>
    /// Builds a "description|pattern" filter for a save dialog using localized descriptions. Sql
    /// and unknown formats fall back to an all-files filter.
    /// </summary>
    public static string FilterOf(ExportFormat format) => format switch
    {
        ExportFormat.Csv => $"{Loc.T("file.csv")}|*.csv",
        ExportFormat.Text => $"{Loc.T("file.txt")}|*.txt",
        ExportFormat.Xlsx => $"{Loc.T("file.xlsx")}|*.xlsx",
        ExportFormat.Html => $"{Loc.T("file.html")}|*.html",
        ExportFormat.Pdf => $"{Loc.T("file.pdf")}|*.pdf",
        _ => $"{Loc.T("file.any")}|*.*",
    };
}

/// <summary>
/// CSV writer following RFC 4180. The list separator defaults to the current
/// culture's, which is what Excel on the operator's machine expects.
/// UTF-8 with a byte-order mark, so Excel reads Cyrillic and symbols correctly.
/// </summary>
public sealed class CsvExportWriter : IExportWriter
{
    private readonly StreamWriter _writer;
    private readonly string _separator;

    public CsvExportWriter(Stream stream, string? separator = null)
    {
        // The true argument makes the encoding emit a UTF-8 byte-order mark ahead of the first
        // text written.
        _writer = new StreamWriter(stream, new UTF8Encoding(true));
        // With no separator given, the culture's list separator is used, for example "," in en-US
        // and ";" in many European cultures.
        _separator = separator ?? CultureInfo.CurrentCulture.TextInfo.ListSeparator;
    }

    public void Begin(ExportOptions options)
    {
        // The header row goes through the same escaping as data cells, so a header containing the
        // separator is also quoted.
        _writer.WriteLine(string.Join(_separator, options.Columns.Select(c => Escape(ExportOptions.HeaderOf(c)))));
    }

    public void Row(EventRow row, ExportOptions options, EventReference? reference)
    {
        _writer.WriteLine(string.Join(_separator,
            options.Columns.Select(c => Escape(ExportRowFormatter.Cell(row, c, options, reference)))));
    }

    public void End()
    {
        _writer.Flush();
    }

    /// <summary>
    /// Quotes a cell only when it contains the separator, a double quote, CR or LF, and doubles any
    /// embedded quotes. For example, say "hi" becomes "say ""hi""".
    /// </summary>
    private string Escape(string value)
    {
        // Null and empty values become an empty, unquoted cell.
        if (string.IsNullOrEmpty(value))
        {
            return string.Empty;
        }

        // The separator is matched as an ordinal string because callers may pass more than one
        // character.
        var needsQuotes = value.Contains(_separator, StringComparison.Ordinal)
                       || value.Contains('"') || value.Contains('\n') || value.Contains('\r');
        return needsQuotes ? "\"" + value.Replace("\"", "\"\"") + "\"" : value;
    }

    public void Dispose() => _writer.Dispose();
}

/// <summary>
/// RFC 4180-flavored CSV with a tab separator: a text file Notepad shows in
/// columns and that still imports cleanly. Cells can hold the separator, so the
/// same quoting applies rather than a naive Replace('\t', ' ').
/// </summary>
public sealed class TextExportWriter : IExportWriter
{
    private readonly CsvExportWriter _inner;

    /// <summary>
    /// The tab separator makes the CSV quoting rules fire on tabs inside cell text.
    /// </summary>
    public TextExportWriter(Stream stream) => _inner = new CsvExportWriter(stream, "\t");

    public void Begin(ExportOptions options) => _inner.Begin(options);

    public void Row(EventRow row, ExportOptions options, EventReference? reference) => _inner.Row(row, options, reference);

    public void End() => _inner.End();

    public void Dispose() => _inner.Dispose();
}

/// <summary>
/// Self-contained HTML report: one file, inline CSS, colored by level, with a
/// print stylesheet tuned for A4 so Print > Save as PDF produces a readable
/// document. Everything is HTML-escaped - event text is untrusted.
/// </summary>
public sealed class HtmlExportWriter : IExportWriter
{
    private readonly StreamWriter _writer;
    /// <summary>
    /// Counts the rows written, for the event total shown in the footer.
    /// </summary>
    private int _count;

    public HtmlExportWriter(Stream stream)
    {
        // No byte-order mark is written here; the meta charset tag declares UTF-8 instead.
        _writer = new StreamWriter(stream, new UTF8Encoding(false));
    }

    public void Begin(ExportOptions options)
    {
        _writer.WriteLine("<!DOCTYPE html>");
        _writer.WriteLine("<html lang=\"en\"><head><meta charset=\"utf-8\" />");
        // The title is escaped here and again in the h1 below, because options text can contain
        // markup characters.
        _writer.WriteLine($"<title>{Escape(options.Title)}</title>");
        _writer.WriteLine("""
            <style>
              body { font: 13px "Segoe UI", system-ui, sans-serif; color: #1c2530; margin: 24px; }
              h1 { font-size: 18px; margin: 0 0 4px; }
              .sub { color: #5a6875; margin-bottom: 16px; }
              table { border-collapse: collapse; width: 100%; }
              th, td { border: 1px solid #d3dae1; padding: 4px 8px; text-align: left; vertical-align: top; }
              th { background: #eef1f4; position: sticky; top: 0; }
              tr:nth-child(even) td { background: #fafbfc; }
              td.lvl { white-space: nowrap; font-weight: 600; }
              .lvl-1 { color: #c62828; }
              .lvl-2 { color: #e64a19; }
              .lvl-3 { color: #ef8f00; }
              .lvl-4 { color: #1e88e5; }
              .lvl-5, .lvl-0 { color: #607d8b; }
              td.wrap { white-space: pre-wrap; max-width: 620px; }
              .foot { color: #8b98a5; margin-top: 14px; font-size: 12px; }
              @media print {
                body { margin: 0; }
                th { position: static; }
                tr { page-break-inside: avoid; }
              }
            </style>
            """);
        _writer.WriteLine("</head><body>");
        _writer.WriteLine($"<h1>{Escape(options.Title)}</h1>");
        // The subtitle div is written only when a subtitle is present.
        if (!string.IsNullOrEmpty(options.Subtitle))
        {
            _writer.WriteLine($"<div class=\"sub\">{Escape(options.Subtitle)}</div>");
        }

        _writer.WriteLine("<table><thead><tr>");
        foreach (var column in options.Columns)
        {
            _writer.WriteLine($"<th>{Escape(ExportOptions.HeaderOf(column))}</th>");
        }

        _writer.WriteLine("</tr></thead><tbody>");
    }

    public void Row(EventRow row, ExportOptions options, EventReference? reference)
    {
        _count++;
        _writer.Write("<tr>");
        foreach (var column in options.Columns)
        {
            var value = ExportRowFormatter.Cell(row, column, options, reference);
            // Level cells get a lvl-<slug> class matching the lvl-0 to lvl-5 colors in the
            // stylesheet. Long-text columns get the wrap class, whose pre-wrap keeps their line
            // breaks.
            var cls = column switch
            {
                ExportColumn.Level => $" class=\"lvl lvl-{ExportRowFormatter.LevelSlug(row.Level)}\"",
                ExportColumn.Message or ExportColumn.Description
                    or ExportColumn.EventData or ExportColumn.Xml => " class=\"wrap\"",
                _ => string.Empty,
            };
            // Every cell value is HTML-escaped before it is written.
            _writer.Write($"<td{cls}>{Escape(value)}</td>");
        }

        _writer.WriteLine("</tr>");
    }

    public void End()
    {
        _writer.WriteLine("</tbody></table>");
        // N0 formats the count with the current culture's group separators, and the timestamp is
        // local time. The &amp; here is literal markup, not passed through Escape.
        _writer.WriteLine($"<div class=\"foot\">{_count:N0} events · exported by Windows Event Log Viewer &amp; " +
            $"Monitoring Software · {DateTime.Now:yyyy-MM-dd HH:mm}</div>");
        _writer.WriteLine("</body></html>");
        _writer.Flush();
    }

    private static string Escape(string? value)
    {
        if (string.IsNullOrEmpty(value))
        {
            return string.Empty;
        }

        // Ampersands are replaced first so the entities produced by the later replacements are not
        // escaped a second time.
        return value
            .Replace("&", "&amp;")
            .Replace("<", "&lt;")
            .Replace(">", "&gt;")
            .Replace("\"", "&quot;");
    }

    /// <summary>
    /// Disposing the StreamWriter also disposes the underlying stream.
    /// </summary>
    public void Dispose() => _writer.Dispose();
}
