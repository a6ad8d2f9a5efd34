using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Export;

/// <summary>The formats an export can be written in.</summary>
public enum ExportFormat
{
    /// <summary>Comma-separated values.</summary>
    Csv,
    /// <summary>Tab-separated text.</summary>
    Text,
    /// <summary>An Excel workbook.</summary>
    Xlsx,

    /// <summary>The command line's name for <see cref="Xlsx"/>.</summary>
    Excel = Xlsx,
    /// <summary>A web page.</summary>
    Html,
    /// <summary>A PDF document.</summary>
    Pdf,
    /// <summary>A SQL Server table.</summary>
    Sql,

    /// <summary>The command line's and the page's name for <see cref="Sql"/>.</summary>
    SqlServer = Sql
}

/// <summary>
/// One export target. <see cref="ExportService.Write"/> calls <see cref="Begin"/> once, then
/// <see cref="Row"/> per row, then <see cref="End"/> once, all on the calling thread. After a
/// cancellation <see cref="End"/> is never called and the writer is only disposed, so disposing
/// without End must not throw.
/// </summary>
public interface IExportWriter : IDisposable
{
    /// <summary>Writes what comes before the rows (headers, document start).</summary>
    void Begin(ExportOptions options);

    /// <summary>Writes one row with the columns of <paramref name="options"/>.</summary>
    void Row(EventRow row, ExportOptions options, EventReference? reference);

    /// <summary>Completes the output and flushes it.</summary>
    void End();
}
