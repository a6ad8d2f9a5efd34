using System.Diagnostics.Eventing.Reader;
using System.IO;
using System.Text.Json;
using System.Windows;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.License;
using EventLogViewer.Core.Presets;
using EventLogViewer.Core.Reference;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.Scheduling;
using Microsoft.Web.WebView2.Wpf;

namespace EventLogViewer.App;

public sealed partial class UiHost : IDisposable
{
    // ----- exports --------------------------------------------------------------------
    //
    // Each format has one path, shared by the Export dialog, export selection and print —
    // the same rows, columns, title and reference code every way you can get data out.

    /// <summary>Write a fully-rendered source to a file atomically: to a sibling ".part" first,
    /// then move it over the real name. A failure half way leaves no truncated file behind to
    /// be mistaken for a good one later.</summary>
    private static ExportResult WriteExport(IEventSource source, string path, ExportFormat format,
        ExportOptions options, IProgress<ExportProgress>? progress)
    {
        var part = path + ".part";
        ExportResult result;
        try
        {
            using (var stream = File.Create(part))
            using (var writer = ExportService.WriterFor(format, stream))
            {
                // The result is captured inside the usings but returned after the move, so a
                // failed move still goes through the cleanup below.
                result = ExportService.Write(source, writer, options, ReferenceOrNull(), progress);
            }
            // The move happens only after both usings have closed, so the writer has flushed and
            // released the ".part" file. With overwrite set, an earlier export at the same path is
            // replaced only once the new one is complete.
            File.Move(part, path, overwrite: true);
        }
        catch (Exception)
        {
            // Cleanup is best effort, and the bare throw passes the original export failure up to
            // the caller unchanged.
            TryDelete(part);
            throw;
        }
        return result;
    }

    /// <summary>
    /// Options for a format: which columns (in the order asked for), which rows the request
    /// actually means — "selected" picks the highlighted rows, anything else the whole
    /// filtered view — and the log's own title. This is the purchased path: no row cap.
    /// </summary>
    private ExportOptions BuildExportOptions(LogSession session, ExportRequest body, ExportFormat format) => new()
    {
        Columns = body.Columns?.Select(name => Enum.TryParse<ExportColumn>(name, true, out var c)
            ? (ExportColumn?)c : null).OfType<ExportColumn>().ToArray() is { Length: > 0 } asked
            ? asked : new ExportOptions().Columns,
        Indices = string.Equals(body.Scope, "selected", StringComparison.OrdinalIgnoreCase)
                  && body.Indices is { Length: > 0 }
            ? body.Indices : null,
        Title = session.Title,
        Subtitle = body.Subtitle,
    };

    /// <summary>
    /// Matching ignores case, so "XLSX" or "Excel" both give Xlsx. A null or unrecognised name
    /// falls back to CSV rather than failing.
    /// </summary>
    private static ExportFormat ParseFormat(string? format) => (format ?? "csv").ToLowerInvariant() switch
    {
        "csv" => ExportFormat.Csv,
        "xlsx" or "excel" => ExportFormat.Xlsx,
        "html" => ExportFormat.Html,
        "pdf" => ExportFormat.Pdf,
        "text" or "txt" => ExportFormat.Text,
        "sql" or "sqlserver" => ExportFormat.SqlServer,
        _ => ExportFormat.Csv,
    };

    private async Task<IpcEnvelope> Print(IpcEnvelope request)
    {
        // A missing payload is treated as a request with every field empty except the one flag set
        // true, so print still works without options.
        var body = request.PayloadAs<PrintRequest>() ?? new(null, null, null, true, null);
        var session = Active;
        var source = session?.View;
        if (session is null || source is null)
            return Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") });

        // The data the report is rendered from is whatever the requesting front end's
        // options mean — the same columns/scope/subtitle shape as an export, always
        // rendered as the HTML report (it is the one format a print dialog can use).
        var options = BuildExportOptions(session, new("html", body.Columns, body.Scope, body.Indices,
            body.Subtitle, null, false, null), ExportFormat.Html);

        // A free copy prints only the first N rows, exactly like its exports — the cap is
        // the enforcement, and the printed page says what it is.
        var trial = !_licenseInfo.IsLicensed;
        if (trial)
            options = WithLimit(options, FreeExportRowLimit, trial);

        // The GUID in the name keeps two prints, or two running copies of the app, from writing to
        // the same temp file.
        var temp = Path.Combine(Path.GetTempPath(), $"elv-report-{Guid.NewGuid():N}.html");
        try
        {
            // The render runs off the UI thread. ConfigureAwait(true) brings the continuation back
            // to it, because the report window is created and shown from here. The progress sink
            // ignores every report.
            var result = await Task.Run(() => WriteExport(source, temp, ExportFormat.Html, options, new Progress<ExportProgress>(_ => { })))
                .ConfigureAwait(true);

            // The report renders into its own window, so printing does not keep the main
            // window busy; the front end's call resolves as soon as the window is up.
            await ReportViewInstance().ShowPrintUiAsync(temp, session.Title, body.Preview).ConfigureAwait(true);
            return Ok(request, new
            {
                ok = true,
                rows = result.Rows,
                trial,
                limit = FreeExportRowLimit,
            });
        }
        catch (Exception ex)
        {
            // The report build produced nothing usable: the temp file is removed here,
            // since no print window will ever be told about it.
            TryDelete(temp);
            // Any failure comes back as a normal reply marked cancelled, not as a thrown error, so
            // the front end's call always resolves.
            return Ok(request, new { cancelled = true, message = ex.Message });
        }
    }

    /// <summary>
    /// The options capped at <paramref name="limit"/> rows; a free copy's subtitle also carries
    /// the trial note. Print and Export share it.
    /// </summary>
    private static ExportOptions WithLimit(ExportOptions options, int limit, bool trial) => new()
    {
        // Rather than changing the options in place, this builds a new ExportOptions. Only
        // Limit and Subtitle differ from what was asked for, and every other field is copied
        // by hand. Any field later added to ExportOptions has to be copied here as well, or a
        // capped export will quietly fall back to that field's default.
        Columns = options.Columns,
        Indices = options.Indices,
        Limit = limit,
        TimeZone = options.TimeZone,
        Title = options.Title,
        Subtitle = trial ? TrialReportSubtitle(options.Subtitle) : options.Subtitle,
    };

    /// <summary>The note a print places above the free report's table.</summary>
    private static string TrialReportSubtitle(string? subtitle)
    {
        // With subtitle "Errors" the result is "Errors · " followed by the note. An empty or
        // whitespace subtitle gives the note alone.
        var note = Loc.F("print.trialLimited", ("n", FreeExportRowLimit));
        return string.IsNullOrWhiteSpace(subtitle) ? note : subtitle + " · " + note;
    }

    /// <summary>The report window, created on first use and kept for the run — printing
    /// twice re-navigates it instead of stacking windows.</summary>
    private ReportView ReportViewInstance() =>
        _report ??= new ReportView(_window, _web.CoreWebView2.Environment);

    /// <summary>The shared reference-code lookup used by exports.</summary>
    private static EventReference? ReferenceOrNull() => _sharedReference;

    internal static void TryDelete(string path)
    {
        // Errors are swallowed because this runs on cleanup paths where the file may be locked or
        // already gone. A throw here would hide the error that caused the cleanup.
        try { if (File.Exists(path)) File.Delete(path); }
        catch (Exception) { }
    }

    private async Task<IpcEnvelope> SaveSnapshot(IpcEnvelope request)
    {
        // Snapshots are refused before any dialog opens, so a free copy never sees the file
        // picker.
        if (!_licenseInfo.IsLicensed)
            return Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.snapshot") });

        var session = Active;
        var source = session?.View;
        if (source is null)
            return Ok(request, new { cancelled = true, message = Loc.T("app.openLogFirst") });
        var body = request.PayloadAs<SnapshotRequest>();
        // An empty index list means the same as none at all: the whole loaded view is written.
        var indexes = body?.Indexes is { Length: > 0 } ? body.Indexes : null; // null/empty = everything loaded

        // The suggested name uses local time in yyyy-MM-dd-HHmm form. The title is sanitised
        // because it can hold characters a file name cannot.
        var suggested = SanitizeFileName(session!.Title ?? "snapshot") + "-" + DateTime.Now.ToString("yyyy-MM-dd-HHmm") + ".elvsnap";
        var path = PickSaveFile(Loc.T("snapshot.saveTitle"),
            Loc.T("file.snapshot") + " (*.elvsnap)|*.elvsnap", suggested);
        if (path is null)
            return Ok(request, new { cancelled = true });

        var sw = System.Diagnostics.Stopwatch.StartNew();
        try
        {
            var count = await Task.Run(() =>
                SnapshotWriter.Write(source, path, session.Title, indexes, body?.WithXml ?? true))
                .ConfigureAwait(true);
            sw.Stop();
            // The size is read from disk after the writer has finished, so it reflects the
            // finished file.
            return Ok(request, new { ok = true, path, count, size = new System.IO.FileInfo(path).Length, ms = sw.ElapsedMilliseconds });
        }
        catch (Exception ex)
        {
            return Ok(request, new { cancelled = true, message = ex.Message });
        }
    }

    // ----- copies of a log --------------------------------------------------------------

    /// <summary>
    /// Copy an event log to a new file — its real channel, not the rendered view, and so
    /// the same whether the log came from the log list or from File ▸ Open.
    /// </summary>
    private Task<IpcEnvelope> SaveLogAs(IpcEnvelope request)
    {
        if (!_licenseInfo.IsLicensed)
            return Task.FromResult(Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.saveLog") }));
        // A channel named in the payload wins. Otherwise the first target of the active session is
        // used, and with neither the call stops with a message.
        var name = request.PayloadAs<LogTargetRequest>()?.Channel ?? Active?.Targets.FirstOrDefault();
        if (string.IsNullOrEmpty(name))
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") }));

        var suggested = SanitizeFileName(name) + "-" + DateTime.Now.ToString("yyyy-MM-dd") + ".evtx";
        var path = PickSaveFile(Loc.T("log.saveTitle"), "Event log (*.evtx)|*.evtx", suggested);
        if (path is null)
            return Task.FromResult(Ok(request, new { cancelled = true }));

        try
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            TryDelete(path); // exportLog refuses to overwrite, and the picker already asked
            var session = new System.Diagnostics.Eventing.Reader.EventLogSession();
            // The "*" query copies every event. Exporting with messages also saves message data
            // alongside the copy, so it stays readable away from this machine.
            session.ExportLogAndMessages(name, PathType.LogName, "*", path);
            sw.Stop();
            var file = new System.IO.FileInfo(path);
            return Task.FromResult(Ok(request, new { ok = true, path, size = file.Length, ms = sw.ElapsedMilliseconds }));
        }
        catch (UnauthorizedAccessException)
        {
            // Access errors get their own reply with needsElevation, so the front end can offer to
            // run elevated instead of just showing the text.
            return Task.FromResult(Ok(request, new { cancelled = true, needsElevation = true, message = Loc.T("log.saveNeedsAdmin") }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = ex.Message }));
        }
    }

    // ----- clearing a log ------------------------------------------------------------------

    /// <summary>
    /// Clear an event log, optionally saving a copy first in the same call. Doing both in a
    /// single call makes the backup-unchecked path a real, explicit choice rather than an
    /// accident.
    /// </summary>
    private Task<IpcEnvelope> ClearLog(IpcEnvelope request)
    {
        if (!_licenseInfo.IsLicensed)
            return Task.FromResult(Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.clearLog") }));
        var body = request.PayloadAs<LogTargetRequest>();
        var channel = body?.Channel ?? Active?.Targets.FirstOrDefault();
        if (string.IsNullOrEmpty(channel))
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") }));

        string? backup = null;
        if (body?.Backup == true)
        {
            var suggested = SanitizeFileName(channel) + "-" + DateTime.Now.ToString("yyyy-MM-dd-HHmm") + ".evtx";
            backup = PickSaveFile(Loc.T("log.saveCopyTitle"), "Event log (*.evtx)|*.evtx", suggested);
            if (backup is null)
                return Task.FromResult(Ok(request, new { cancelled = true }));
        }

        try
        {
            var session = new System.Diagnostics.Eventing.Reader.EventLogSession();
            if (backup is not null)
            {
                TryDelete(backup); // exportLog refuses to overwrite, and the picker already asked
                // Passing a backup path makes the event log service write the copy as part of the
                // same clear call, before the events are removed.
                session.ClearLog(channel, backup);
            }
            else
            {
                session.ClearLog(channel);
            }
            // backupSize is 0 when no copy was asked for, and also when the backup file is not
            // found afterwards.
            return Task.FromResult(Ok(request, new { ok = true, channel, backup, backupSize = backup is not null && File.Exists(backup) ? new System.IO.FileInfo(backup).Length : 0L }));
        }
        catch (UnauthorizedAccessException)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, needsElevation = true, message = Loc.T("log.clearNeedsAdmin") }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = ex.Message }));
        }
    }

    // ----- log properties -----------------------------------------------------------------

    /// <summary>
    /// The log's properties sheet: its configuration and the current state of its file.
    /// </summary>
    private Task<IpcEnvelope> LogProperties(IpcEnvelope request)
    {
        var body = request.PayloadAs<LogTargetRequest>();
        var channel = body?.Channel ?? Active?.Targets.FirstOrDefault();
        if (string.IsNullOrEmpty(channel))
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") }));

        try
        {
            // Same owning session for both — EventLogConfiguration and EventLogSession are
            // tied to the session they were opened with.
            var session = new System.Diagnostics.Eventing.Reader.EventLogSession();
            // The configuration holds a handle and is disposed at the end of the try; the log
            // information call uses the same session.
            using var cfg = new System.Diagnostics.Eventing.Reader.EventLogConfiguration(channel, session);
            var info = session.GetLogInformation(channel, PathType.LogName);
            return Task.FromResult(Ok(request, new
            {
                ok = true,
                channel,
                fullName = cfg.LogFilePath,
                file = string.IsNullOrEmpty(cfg.LogFilePath) ? null : Environment.ExpandEnvironmentVariables(cfg.LogFilePath),
                enabled = cfg.IsEnabled,
                isClassic = cfg.IsClassicLog,
                retention = cfg.LogMode.ToString(),
                maxSize = cfg.MaximumSizeInBytes,
                logType = cfg.LogType.ToString(),
                owner = cfg.OwningProviderName,
                fileSize = info.FileSize,           // null where the provider doesn't report one
                recordCount = info.RecordCount,
                oldestRecord = info.OldestRecordNumber,
                isFull = info.IsLogFull,
                createdAt = ToUnix(info.CreationTime),
                modifiedAt = ToUnix(info.LastWriteTime),
                accessedAt = ToUnix(info.LastAccessTime),
            }));
        }
        catch (UnauthorizedAccessException)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, needsElevation = true, message = Loc.T("logprops.needsAdmin") }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = ex.Message }));
        }
    }

    /// <summary>
    /// A null time stays null. ToUniversalTime treats an Unspecified kind as local time before the
    /// value becomes Unix milliseconds.
    /// </summary>
    private static long? ToUnix(DateTime? time) =>
        time is null ? null : new DateTimeOffset(DateTime.SpecifyKind(time.Value.ToUniversalTime(), DateTimeKind.Utc)).ToUnixTimeMilliseconds();

    // ----- answer presets -----------------------------------------------------------------
    //
    // Saved queries, kept in a store by id and shareable as .elvanswer files.

    private object[] AnswersToWire() => SavedAnswerStore.Load()
        .Select(a => new
        {
            a.Id,
            a.Title,
            a.Folder,
            a.Channels,
            a.XPath,
            a.Filter,
            a.Columns,
            a.CustomColumns,
            a.Range,
        })
        .ToArray();

    /// <summary>Write (or overwrite) a saved answer.</summary>
    private Task<IpcEnvelope> SaveAnswer(IpcEnvelope request)
    {
        if (!_licenseInfo.IsLicensed)
            return Task.FromResult(Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.answers") }));

        var answer = request.PayloadAs<AnswerRequest>()?.Answer;
        // A title is required because it names the answer in lists and gives the suggested file
        // name on export.
        if (answer is null || string.IsNullOrWhiteSpace(answer.Title))
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("answer.needsName") }));
        if (answer.Channels is null || answer.Channels.Length == 0)
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("answer.needsLog") }));

        try
        {
            // Upsert replaces any stored answer with the same id, so saving an edited answer never
            // duplicates it.
            SavedAnswerStore.Upsert(answer);
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.F("answer.saveFailed", ("reason", ex.Message)) }));
        }
        return Task.FromResult(Ok(request, new { saved = true, answers = AnswersToWire() }));
    }

    /// <summary>Remove a saved answer from the store.</summary>
    private Task<IpcEnvelope> DeleteAnswer(IpcEnvelope request)
    {
        if (!_licenseInfo.IsLicensed)
            return Task.FromResult(Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.answersOwn") }));

        var id = request.PayloadAs<AnswerIdRequest>()?.Id;
        if (string.IsNullOrWhiteSpace(id))
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("answer.noneToDelete") }));

        try
        {
            // False means no answer with that id was stored, which is reported as already gone
            // rather than as an error.
            if (!SavedAnswerStore.Remove(id))
                return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("answer.alreadyGone") }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.F("answer.deleteFailed", ("reason", ex.Message)) }));
        }
        return Task.FromResult(Ok(request, new { deleted = true, answers = AnswersToWire() }));
    }

    /// <summary>Write a saved answer out to a .elvanswer file of the user's choosing.</summary>
    private Task<IpcEnvelope> ExportAnswer(IpcEnvelope request)
    {
        var id = request.PayloadAs<AnswerIdRequest>()?.Id;
        // An unknown id and a missing payload both end in exported = false, with no message.
        var answer = SavedAnswerStore.Load().FirstOrDefault(a => a.Id == id);
        if (answer is null)
            return Task.FromResult(Ok(request, new { exported = false }));

        var path = PickSaveFile(Loc.T("answer.saveTitle"),
            "Event Log Viewer answer (*.elvanswer)|*.elvanswer", SanitizeFileName(answer.Title) + ".elvanswer");
        if (path is null)
            return Task.FromResult(Ok(request, new { exported = false }));

        try
        {
            SavedAnswerStore.Export(answer, path);
            return Task.FromResult(Ok(request, new { exported = true, path }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = ex.Message }));
        }
    }

    /// <summary>The .elvanswer the file dialog returns is read and saved into the store;
    /// the reply carries the refreshed list of answers.</summary>
    private Task<IpcEnvelope> ImportAnswer(IpcEnvelope request)
    {
        if (!_licenseInfo.IsLicensed)
            return Task.FromResult(Ok(request, new { cancelled = true, requiresPurchase = true, message = Loc.T("premium.answersOwn") }));

        var path = PickOpenFile(Loc.T("answer.openTitle"),
            "Event Log Viewer answer (*.elvanswer)|*.elvanswer"
            + "|All files (*.*)|*.*");
        if (path is null)
            return Task.FromResult(Ok(request, new { imported = false }));

        try
        {
            // Import returns null for a file that cannot be read as an answer, and that is
            // reported separately from I/O errors.
            var answer = SavedAnswerStore.Import(path);
            if (answer is null)
                return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("answer.notAnAnswer") }));
            // An imported answer carrying an existing id overwrites the stored one.
            SavedAnswerStore.Upsert(answer);
            return Task.FromResult(Ok(request, new { imported = true, answers = AnswersToWire() }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { cancelled = true, message = ex.Message }));
        }
    }

    /// <summary>The scheduled export the request describes.</summary>
    private static ScheduledExport ExportFrom(ScheduleRequest body) => new()
    {
        ExePath = Environment.ProcessPath ?? Path.Combine(AppContext.BaseDirectory, "EventLogViewer.exe"),
        Channels = body.Channels ?? Array.Empty<string>(),
        PresetId = body.PresetId,
        AnswerId = body.AnswerId,
        XPath = body.XPath,
        Columns = body.Columns ?? Array.Empty<string>(),
        Last = body.Last,
        ReportPath = body.ReportPath ?? string.Empty,
        Format = body.Format,
    };

    /// <summary>
    /// Bad or missing fields fall back to defaults instead of failing: an unknown kind gives Daily,
    /// an unparsable time 03:00, and an unknown day Monday. The day is read case-insensitively.
    /// </summary>
    private static ScheduledTaskRequest TaskFrom(ScheduleRequest body, string command) => new()
    {
        TaskName = body.TaskName ?? string.Empty,
        Command = command,
        Kind = body.Kind switch { "weekly" => ScheduleKind.Weekly, "logon" => ScheduleKind.OnLogon, _ => ScheduleKind.Daily },
        Time = TimeOnly.TryParse(body.Time, out var t) ? t : new TimeOnly(3, 0),
        Day = Enum.TryParse<DayOfWeek>(body.Day, true, out var d) ? d : DayOfWeek.Monday,
        // The Security log is readable by Administrators only.
        HighestPrivileges = (body.Channels ?? Array.Empty<string>()).Any(c => c.Equals("Security", StringComparison.OrdinalIgnoreCase)),
    };

    private Task<IpcEnvelope> PreviewSchedule(IpcEnvelope request)
    {
        var body = request.PayloadAs<ScheduleRequest>();
        if (body is null)
            return Task.FromResult(Ok(request, new { cancelled = true, message = Loc.T("schedule.nothing") }));

        // Preview only builds the command text; no scheduled task is created here.
        var command = ScheduledTaskCommand.BuildExportCommand(ExportFrom(body));
        return Task.FromResult(Ok(request, new
        {
            command,
            // Task Scheduler truncates an over-long /TR without complaining, which is how a
            // working export from the builder becomes a silent failure later.
            tooLong = ScheduledTaskCommand.IsTaskRunTooLong(command),
            name = ScheduledTaskCommand.SanitizeTaskName(body.TaskName),
        }));
    }
}
