using System.IO;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Ipc;

namespace EventLogViewer.App;

public sealed partial class UiHost
{
    // ----- the Export dialog --------------------------------------------------------------

    /// <summary>
    /// Writes the active view (or its selected rows) in the asked-for format: a file through the
    /// same path as Print, a PDF by printing that HTML report, or rows into a SQL Server table.
    /// A free copy gets the first rows only, with the note Print puts on its page, and no SQL.
    /// </summary>
    private async Task<IpcEnvelope> Export(IpcEnvelope request)
    {
        var body = request.PayloadAs<ExportRequest>();
        var session = Active;
        var source = session?.View;
        if (body is null || session is null || source is null)
            return Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") });

        var format = ParseFormat(body.Format);
        var options = BuildExportOptions(session, body, format);
        var trial = !_licenseInfo.IsLicensed;
        if (format == ExportFormat.SqlServer)
        {
            // Refused before anything is opened, as the command line does.
            if (trial)
                return Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.sql") });
            return await ExportToSql(request, body, source, options).ConfigureAwait(true);
        }

        int limit = trial ? FreeExportRowLimit : int.MaxValue;
        // A PDF is printed from one HTML page, which a browser cannot lay out beyond a few
        // thousand rows; a longer export is confirmed first and then cut at the limit.
        if (format == ExportFormat.Pdf)
        {
            var rows = Math.Min(options.Indices?.Count ?? source.Count, limit);
            if (rows > PdfRowLimit)
            {
                if (!body.Confirmed)
                    return Ok(request, new { needsConfirm = true, rows, limit = PdfRowLimit });
                limit = PdfRowLimit;
            }
        }
        if (limit != int.MaxValue)
            options = WithLimit(options, limit, trial);

        var path = !string.IsNullOrWhiteSpace(body.Path) ? body.Path
            : PickSaveFile(Loc.T("export.saveTitle"), ExportService.FilterOf(format),
                SanitizeFileName(session.Title ?? "export") + "-" + DateTime.Now.ToString("yyyy-MM-dd-HHmm")
                + ExportService.ExtensionOf(format));
        if (path is null)
            return Ok(request, new { cancelled = true });

        try
        {
            ExportResult result;
            if (format == ExportFormat.Pdf)
            {
                // The HTML report goes to a temporary file, the browser prints it beside the
                // target, and only a finished PDF is moved onto the real name.
                var temp = Path.Combine(Path.GetTempPath(), $"elv-report-{Guid.NewGuid():N}.html");
                var part = path + ".part";
                try
                {
                    result = await Task.Run(() => WriteExport(source, temp, ExportFormat.Html, options, null))
                        .ConfigureAwait(true);
                    if (!await ReportViewInstance().PrintToPdfAsync(temp, part).ConfigureAwait(true))
                    {
                        TryDelete(part);
                        return Ok(request, new { cancelled = true, message = Loc.T("export.pdfFailed") });
                    }
                    File.Move(part, path, overwrite: true);
                }
                finally
                {
                    TryDelete(temp);
                }
            }
            else
            {
                result = await Task.Run(() => WriteExport(source, path, format, options, null)).ConfigureAwait(true);
            }

            return Ok(request, new
            {
                ok = true,
                path,
                format = format.ToString().ToLowerInvariant(),
                rows = result.Rows,
                truncated = result.Truncated,
                trial,
                limit,
                elapsedMs = result.ElapsedMs,
                size = new FileInfo(path).Length,
            });
        }
        catch (Exception ex)
        {
            return Ok(request, new { cancelled = true, message = ex.Message });
        }
    }

    /// <summary>Writes the view into the request's SQL Server table (or the saved target).</summary>
    private async Task<IpcEnvelope> ExportToSql(IpcEnvelope request, ExportRequest body, IEventSource source, ExportOptions options)
    {
        var target = body.Sql ?? SavedSqlTarget();
        if (target is null || string.IsNullOrWhiteSpace(target.Server))
            return Ok(request, new { cancelled = true, message = Loc.T("export.sqlNoServer") });
        var connection = SqlOptionsOf(target);
        try
        {
            var (result, counts) = await Task.Run(() =>
            {
                using var writer = new SqlExportWriter(connection);
                var written = ExportService.Write(source, writer, options, ReferenceOrNull(), null);
                // Read back after writing, so total includes rows of earlier runs unless the
                // table was truncated.
                return (written, writer.CountRowsInTable());
            }).ConfigureAwait(true);
            return Ok(request, new
            {
                ok = true,
                format = "sql",
                table = connection.Table,
                rows = result.Rows,
                written = counts.Rows,
                total = counts.Total,
                elapsedMs = result.ElapsedMs,
                trial = false,
            });
        }
        catch (Exception ex)
        {
            return Ok(request, new { cancelled = true, message = ex.Message });
        }
    }

    /// <summary>Connects with the dialog's SQL settings and reports the server, database and login.</summary>
    private async Task<IpcEnvelope> TestSql(IpcEnvelope request)
    {
        var target = request.PayloadAs<SqlRequest>() ?? SavedSqlTarget();
        if (target is null || string.IsNullOrWhiteSpace(target.Server))
            return Ok(request, new { ok = false, error = Loc.T("export.sqlNoServer") });
        try
        {
            // The connect timeout is 15 s, so this stays off the UI thread.
            var message = await Task.Run(() => SqlExportWriter.TestConnection(SqlOptionsOf(target))).ConfigureAwait(true);
            return Ok(request, new { ok = true, message });
        }
        catch (Exception ex)
        {
            return Ok(request, new { ok = false, failed = true, error = ex.Message });
        }
    }

    /// <summary>The SQL target saved in the settings, in the dialog's shape; null when none is saved.</summary>
    private SqlRequest? SavedSqlTarget() => _settings.Sql is { } s
        ? new SqlRequest(s.Server ?? "", s.Database ?? "", s.Table ?? "", s.WindowsAuth, s.User ?? "", s.Password ?? "", s.Truncate)
        : null;

    private static SqlExportOptions SqlOptionsOf(SqlRequest sql) => new()
    {
        Server = sql.Server.Trim(),
        Database = sql.Database?.Trim() ?? string.Empty,
        // A blank table name keeps the writer's default table.
        Table = string.IsNullOrWhiteSpace(sql.Table) ? new SqlExportOptions().Table : sql.Table.Trim(),
        WindowsAuth = sql.WindowsAuth,
        User = sql.User,
        Password = sql.Password,
        Truncate = sql.Truncate,
    };
}
