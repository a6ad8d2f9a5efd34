/*
 * Runs the program without its window. Run takes the first argument that starts with a slash as
 * the verb and hands it to Export or Backup; any exception becomes a message on standard error
 * with exit code 1, and Usage returns 2. Export collects the filter, time range, logs, columns and
 * title in a fixed order: explicit flags first, then a ready-made preset, then a saved answer. It
 * then builds an XPath query, opens the event source and passes it to a file writer or to
 * ExportToSql. Backup copies a log through an EventLogSession and can clear it. Run sets the
 * static _trace flag that Trace reads, so tracing only works inside a Run.
 */
using System.Diagnostics.Eventing.Reader;
using System.Globalization;
using System.IO;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.License;
using EventLogViewer.Core.Presets;
using EventLogViewer.Core.Reference;
using EventLogViewer.Core.Settings;

namespace EventLogViewer.App;

/// <summary>
/// <para>Command line operation, for task schedulers, Group Policy
/// scripts and SIEM collection agents.</para>
/// <para>Exit codes: 0 done, 1 failed, 2 the arguments were not
/// understood. <c>/export</c> writes a collected report,
/// <c>/backup</c> copies a log as-is, <c>/clear</c> copies it and
/// then clears it.</para>
/// </summary>
public static class CommandLine
{
    /// <summary>The number of rows a command run takes out while the
    /// program is not licensed.</summary>
    private const int FreeExportRowLimit = 20;

    /// <summary>
    /// Set at the start of every Run from the --trace flag and read by Trace. Because it is static,
    /// it keeps the value from the last Run.
    /// </summary>
    private static bool _trace;

    /// <summary>
    /// An argument counts only if it equals a verb or help switch in full, ignoring case; "/?" must
    /// match exactly. A run carrying only --trace or other flags is not headless.
    /// </summary>
    public static bool IsHeadless(IReadOnlyList<string> args) =>
        args.Any(a => a.Equals("/export", StringComparison.OrdinalIgnoreCase)
                   || a.Equals("/backup", StringComparison.OrdinalIgnoreCase)
                   || a.Equals("/clear", StringComparison.OrdinalIgnoreCase)
                   || a.Equals("/?", StringComparison.Ordinal)
                   || a.Equals("/help", StringComparison.OrdinalIgnoreCase));

    public static int Run(IReadOnlyList<string> args)
    {
        _trace = Has(args, "--trace");

        // The first argument that starts with '/' is lowercased and used as the verb. With no such
        // argument the verb is null, so null, "/?", "/help" and any unknown verb all fall through
        // to Usage.
        string? verb = args.FirstOrDefault(a => a.StartsWith('/'))
                           ?.ToLowerInvariant();
        try
        {
            // /backup with --clear takes the same path as /clear.
            return verb switch
            {
                "/export" => Export(args),
                "/backup" => Backup(args, clear: Has(args, "--clear")),
                "/clear" => Backup(args, clear: true),
                _ => Usage()
            };
        }
        catch (EventLogAccessException ex)
        {
            // Event log access failures print their failure kind in brackets before the message.
            // When elevation would help, they add a hint.
            Console.Error.WriteLine($"[{ex.Failure}] {ex.Message}");
            if (ex.NeedsElevation)
            {
                Console.Error.WriteLine(
                    "Run the command from an elevated prompt.");
            }
            return 1;
        }
        catch (UnauthorizedAccessException)
        {
            // Caught after the more specific event log error. The catch-all below turns every
            // other exception into its message, so every failure exits with 1.
            Console.Error.WriteLine(
                "Access denied. Run the command from an elevated prompt.");
            return 1;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            return 1;
        }
    }

    /// <summary>
    /// Appends a timed line to elv-cli.log in the temporary folder when
    /// the run was started with <c>--trace</c>.
    /// </summary>
    private static void Trace(string message)
    {
        // With tracing off, no file is touched.
        if (!_trace)
        {
            return;
        }

        try
        {
            // AppendAllText creates the file if it is missing. Lines from successive traced runs
            // therefore pile up in one file in the temporary folder.
            File.AppendAllText(
                Path.Combine(Path.GetTempPath(), "elv-cli.log"),
                $"{DateTime.Now:HH:mm:ss.fff} {message}{Environment.NewLine}");
        }
        catch (Exception)
        {
            // A trace that cannot be written is not a reason to fail
            // the run it was meant to observe.
        }
    }

    /// <summary>
    /// Help that was asked for explicitly also returns 2, the same code as arguments that were not
    /// understood. PresetIds catches its own errors, so printing the usage cannot fail on a missing
    /// catalogue.
    /// </summary>
    private static int Usage()
    {
        Console.WriteLine(
            "Windows Event Log Viewer & Monitoring Software - command line");
        Console.WriteLine();
        Console.WriteLine(
            "  /export <log|file> --to <path> [--last 24h|7d] [--level 1,2,3] [--ids 10,100-200!150]");
        Console.WriteLine(
            "                     [--source <name>] [--text <words>] [--columns level,time,id,source,user,description]");
        Console.WriteLine(
            "                     [--xpath \"<condition>\"]   an Event Log XPath filter, added to the other keys");
        Console.WriteLine(
            "                     [--format csv|xlsx|html|txt]   (by default taken from the file extension)");
        Console.WriteLine(
            "                     several logs at once: /export \"Security,System\" --to ...");
        Console.WriteLine();
        Console.WriteLine(
            "  /export --preset <id> --to <path> [--last 1d]");
        Console.WriteLine(
            "                     run a ready-made analysis: logs, filter and columns are taken from it");
        Console.WriteLine(
            "                     ids: " + PresetIds());
        Console.WriteLine();
        Console.WriteLine(
            "  /export --answer <id|name> --to <path> [--last 1d]");
        Console.WriteLine(
            "                     run one of your own saved answers - logs, condition and columns");
        Console.WriteLine(
            "                     come from it, so the command stays short enough for the Task Scheduler");
        Console.WriteLine();
        Console.WriteLine(
            "  /export <log|file> --sql <server|connection string> [--database <name>] [--table dbo.WindowsEvents]");
        Console.WriteLine(
            "                     [--user <login> --password <secret>] [--truncate] [--no-create]");
        Console.WriteLine(
            "                     writes the events into a MS SQL Server table instead of a file (licensed feature)");
        Console.WriteLine();
        Console.WriteLine(
            "  /backup <log> --to <file.evtx> [--clear]     save a copy of a Windows log");
        Console.WriteLine(
            "  /clear  <log> --to <file.evtx>               save a copy and then clear the log");
        Console.WriteLine();
        Console.WriteLine(
            "Exit codes: 0 done, 1 failed, 2 arguments not understood.");
        return 2;
    }

    /// <summary>
    /// Checks and merges in a fixed order. An unknown preset or answer exits with 2, then the
    /// required arguments are checked, then --ids is parsed. After that the filter, logs, format,
    /// options and licence are settled before the source is opened, written and disposed.
    /// </summary>
    private static int Export(IReadOnlyList<string> args)
    {
        // The argument right after /export, unless it starts with "--". For "/export --preset x"
        // it is null, and the preset or answer must name the logs.
        string? LogOrFile = Positional(args, "/export");
        string? destination = Value(args, "--to");
        string? sql = Value(args, "--sql");

        EventPreset? preset = null;
        if (Value(args, "--preset") is { } presetId)
        {
            // The catalogue is loaded again on every run. The id is compared without regard to
            // case.
            preset = PresetCatalog.Load().Presets.FirstOrDefault(
                p => p.Id.Equals(presetId, StringComparison.OrdinalIgnoreCase));
            if (preset is null)
            {
                Console.Error.WriteLine(
                    $"--preset: there is no ready-made analysis with the id '{presetId}'.");
                Console.Error.WriteLine("Known ids: " + PresetIds());
                return 2;
            }
        }

        // A saved answer of the reader's own: logs, condition, columns,
        // time range and title, so that a scheduled run needs none of
        // that on its command line.
        SavedAnswer? answer = null;
        if (Value(args, "--answer") is { } answerId)
        {
            // All saved answers are searched by id first. Only when no id matches are they
            // searched by title, both ignoring case. So --answer "Failed logons" finds the answer
            // with that title when no answer has that text as its id.
            var all = SavedAnswerStore.Load();
            answer = all.FirstOrDefault(a =>
                         a.Id.Equals(answerId, StringComparison.OrdinalIgnoreCase))
                  ?? all.FirstOrDefault(a =>
                        a.Title.Equals(answerId, StringComparison.OrdinalIgnoreCase));
            if (answer is null)
            {
                Console.Error.WriteLine(
                    $"--answer: there is no saved answer '{answerId}'.");
                // The hint depends on whether any answers exist. When some do, each is listed as
                // "id (title)" so the right id can be copied.
                Console.Error.WriteLine(all.Count == 0
                    ? "No answers are saved yet. Open a log in the program and use Log - Save this view as an answer."
                    : "Saved answers: " + string.Join(", ",
                        all.Select(a => $"{a.Id} ({a.Title})")));
                return 2;
            }
        }

        // Two separate requirements: something to read (log, preset or answer) and somewhere to
        // write (file or SQL). Both --to and --sql may be given, and --sql then decides the format
        // below.
        if ((LogOrFile is null && preset is null && answer is null)
            || (destination is null && sql is null))
        {
            Console.Error.WriteLine(
                "The log (or --preset <id>, or --answer <id>) and either "
                + "--to <file> or --sql <server> are required.");
            return 2;
        }

        // Runs whether or not --ids was given. The parsed ids replace the answer's ids only when
        // the flag is present.
        if (!EventIdCondition.TryParse(Value(args, "--ids"),
                                       out var ids, out string? idError))
        {
            Console.Error.WriteLine($"--ids: {idError}");
            return 2;
        }

        // The explicit flags win, then the preset's own range, then the
        // saved answer's condition and range.
        long? lastMs = ParseSpan(Value(args, "--last"))
                    ?? (preset is null ? null
                        : EventXPath.RangeToMilliseconds(preset.DefaultRange))
                    ?? (answer is null ? null
                        : EventXPath.RangeToMilliseconds(answer.Range));
        // A saved answer's filter is rebuilt from its stored JSON; without an answer,
        // EventFilter.None supplies the inherited fields. For the time range, --last 7d gives
        // 604,800,000 ms. Without --last, the preset's DefaultRange is converted, and only if that
        // yields null is the answer's Range used.
        var fromAnswer = answer is null ? EventFilter.None
                                        : UiHost.FilterFromJson(answer.Filter);
        // Only ids, levels, source and text can be overridden from the command line, each falling
        // back to the answer's value. Every other condition comes from the answer alone, and the
        // time window is always the relative lastMs. --source names exactly one provider. --text
        // becomes a TextQuery with both of its flags false.
        var filter = new EventFilter
        {
            EventIds = Value(args, "--ids") is null ? fromAnswer.EventIds : ids,
            Levels = Value(args, "--level") is { } levels ? ParseLevels(levels)
                                                          : fromAnswer.Levels,
            Providers = Value(args, "--source") is { } sourceName
                                                ? new[] { sourceName }
                                                : fromAnswer.Providers,
            Text = Value(args, "--text") is { } text
                                                ? new TextQuery(text, false, false)
                                                : fromAnswer.Text,
            ExcludeLevels = fromAnswer.ExcludeLevels,
            ExcludeProviders = fromAnswer.ExcludeProviders,
            Computers = fromAnswer.Computers,
            Users = fromAnswer.Users,
            AuditSuccess = fromAnswer.AuditSuccess,
            AuditFailure = fromAnswer.AuditFailure,
            TextExclude = fromAnswer.TextExclude,
            Data = fromAnswer.Data,
            LastMilliseconds = lastMs
        };

        // Fixed dates of a saved answer are not carried into the run.
        if ((fromAnswer.FromUtc ?? fromAnswer.ToUtc) is not null)
        {
            // This is only a warning on standard error, and the run goes on. It appears when
            // either fixed bound is set.
            Console.Error.WriteLine(
                "The saved answer holds fixed dates. A scheduled run "
                + "ignores them and uses --last instead.");
        }

        // A log named on the command line wins over the channels of the
        // preset or the saved answer.
        string? rawXpath = Value(args, "--xpath") ?? preset?.XPath
                           ?? AnswerXPath(answer);
        // The XPath comes from --xpath, else the preset's XPath, else the answer's own condition.
        // With no log on the command line the preset's channels are used, else the answer's. The
        // check at the top guarantees that at least one of log, preset or answer exists when
        // answer is dereferenced here.
        var targets = LogOrFile is null
                      ? (preset?.Channels ?? answer!.Channels!)
                            .Select(EventLogTarget.Channel).ToArray()
                      : ResolveTargets(LogOrFile);
        // An empty channel list, or a log argument made only of commas such as ",", leaves no
        // targets.
        if (targets.Length == 0)
        {
            Console.Error.WriteLine(
                "The log is required: the analysis names no log to open.");
            return 2;
        }
        // ToXPath joins the filter's conditions with the raw XPath, so --xpath narrows the other
        // keys rather than replacing them.
        var spec = new EventQuerySpec
        {
            Targets = targets,
            XPath = filter.ToXPath(rawXpath)
        };

        // --sql selects SQL Server whatever --to says. Otherwise --format wins over the
        // destination's extension, and ParseFormat strips the dot, so report.xlsx gives Excel. The
        // destination is non-null here because --to is required whenever --sql is absent.
        var format = sql is not null
            ? ExportFormat.SqlServer
            : ParseFormat(Value(args, "--format")
                          ?? Path.GetExtension(destination!));
        // Read once and used for both the row limit and the SQL refusal.
        bool licensed = IsLicensed();
        // Columns come from --columns, else the preset's, else the answer's, else the defaults.
        // The title is the command-line log, else a non-empty preset title, else a non-empty
        // answer title, else the query's display name. Unlicensed runs cap the output at
        // FreeExportRowLimit rows.
        var options = new ExportOptions
        {
            Columns = Value(args, "--columns") is { } columns
                ? ParseColumns(columns)
                : preset is not null ? ColumnsFrom(preset.Columns)
                : answer is not null ? ColumnsFrom(answer.Columns)
                : new ExportOptions().Columns,
            Title = LogOrFile
                    ?? (string.IsNullOrEmpty(preset?.Title) ? null : preset!.Title)
                    ?? (string.IsNullOrEmpty(answer?.Title) ? null : answer!.Title)
                    ?? spec.DisplayName,
            Subtitle = "exported by command line",
            Limit = licensed ? int.MaxValue : FreeExportRowLimit
        };

        // SQL export has no trial mode. It exits with 1, a failure, rather than 2, since the
        // arguments themselves were understood.
        if (format == ExportFormat.SqlServer && !licensed)
        {
            Console.Error.WriteLine(
                "Export to SQL Server requires a licence. Enter your key in the program first.");
            return 1;
        }
        // The notice goes to standard error, and the export still runs, capped at 20 rows.
        if (!licensed)
        {
            Console.Error.WriteLine(
                $"Trial version: the report holds the first {FreeExportRowLimit} events. " +
                "Enter your key to export the whole log.");
        }

        // Timing starts before the source is opened, so the reported milliseconds include reading
        // the log.
        var started = DateTime.UtcNow;
        Trace("open " + spec.DisplayName);
        // Only the Source of the result is kept, and a fresh DescriptionCache is made for each
        // run.
        var source = EventSourceFactory.Open(spec,
                                             new DescriptionCache()).Source;
        // The finally disposes the opened source on every way out, including the SQL return and
        // any exception raised while writing.
        try
        {
            Trace("opened, rows=" + source.Count);
            IEventSource export = source;
            // With a text condition, EventTextScan selects the matching events from the opened
            // source. FilteredEventSource then wraps the source with those matches, so writers see
            // only them. The unwrapped source is still the one disposed.
            if (filter.HasText)
            {
                var matching = EventTextScan.Select(source, filter,
                                                    applyAllConditions: false,
                                                    progress: null,
                                                    cancel: default);
                export = new FilteredEventSource(
                            source, matching, filter.Text.Text ?? string.Empty);
            }

            if (format == ExportFormat.SqlServer)
            {
                return ExportToSql(args, export, options, sql!, started);
            }

            // GetFullPath resolves a bare name such as "out.csv" against the current folder, so
            // GetDirectoryName does not return an empty string. CreateDirectory then makes any
            // missing parent folders before File.Create.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination!))!);
            Trace("writing");
            // File.Create replaces an existing file. When the try block ends, the writer is
            // disposed before the stream, and both before the finally disposes the source.
            using var stream = File.Create(destination!);
            using IExportWriter writer = ExportService.WriterFor(format, stream);
            // result.Rows counts the rows actually written, which can be fewer than source.Count
            // when Limit caps the output.
            var result = ExportService.Write(export, writer, options,
                                             EventReference.Load(), null);
            Trace("written " + result.Rows);
            Console.WriteLine(
                $"{result.Rows} events -> {Path.GetFullPath(destination!)} " +
                $"({(DateTime.UtcNow - started).TotalMilliseconds:F0} ms)");
            return 0;
        }
        finally
        {
            source.Dispose();
        }
    }

    /// <summary>
    /// Writes the filtered events into a MS SQL Server table, with the
    /// connection and table options taken from the command line flags.
    /// </summary>
    private static int ExportToSql(IReadOnlyList<string> args,
                                   IEventSource source,
                                   ExportOptions options,
                                   string sql,
                                   DateTime started)
    {
        // Any '=' marks a full connection string, such as "Server=db;Database=ev". A bare name
        // such as "db01" is taken as a server name, and --database is then required.
        bool isConnectionString = sql.Contains('=');
        string? database = Value(args, "--database");
        if (!isConnectionString && string.IsNullOrWhiteSpace(database))
        {
            Console.Error.WriteLine(
                "--database is required when --sql names a server rather " +
                "than a full connection string.");
            return 2;
        }

        string? user = Value(args, "--user");
        // With a connection string, Server is empty and Database may be empty. Without --user,
        // Windows authentication is used, although --password is still read. The table defaults to
        // dbo.WindowsEvents, CreateTable is on unless --no-create is given, and Truncate is set
        // only by --truncate.
        var connection = new SqlExportOptions
        {
            ConnectionString = isConnectionString ? sql : null,
            Server = isConnectionString ? string.Empty : sql,
            Database = database ?? string.Empty,
            WindowsAuth = user is null,
            User = user,
            Password = Value(args, "--password"),
            Table = Value(args, "--table") ?? "dbo.WindowsEvents",
            CreateTable = !Has(args, "--no-create"),
            Truncate = Has(args, "--truncate")
        };

        Trace("sql connect");
        // The writer stays open until the method returns, so CountRowsInTable can still use it
        // after the write.
        using var writer = new SqlExportWriter(connection);
        var result = ExportService.Write(source, writer, options,
                                         EventReference.Load(), null);

        // How many rows came from this run and how many the table holds
        // now.
        var (written, total) = writer.CountRowsInTable();
        Trace($"sql written {result.Rows}, table now {total}");

        // result.Rows is what ExportService counted, while the two figures after it come from the
        // table itself.
        Console.WriteLine(
            $"{result.Rows} events -> {connection.Table} " +
            $"({(DateTime.UtcNow - started).TotalMilliseconds:F0} ms); " +
            $"the table now holds {total} rows, {written} of them from this run");
        return 0;
    }

    /// <summary>
    /// Any error while reading settings or checking the licence counts as unlicensed. Exports then
    /// fall to the trial limit, and backup and SQL export are refused.
    /// </summary>
    private static bool IsLicensed()
    {
        try
        {
            return new LicenseModule().IsLicensed(UserSettings.Load());
        }
        catch (Exception)
        {
            return false;
        }
    }

    private static int Backup(IReadOnlyList<string> args, bool clear)
    {
        // The log name is the first positional after the verb itself.
        string? log = Positional(args, clear ? "/clear" : "/backup")
                      ?? Positional(args, "/backup");
        string? target = Value(args, "--to");
        // For "/backup --clear", clear is true, so the first lookup searches after "/clear" and
        // finds nothing; the fallback then reads the name after "/backup". A missing name exits
        // with 2 before the licence is checked.
        if (log is null)
        {
            Console.Error.WriteLine("The log name is required.");
            return 2;
        }
        // Both backing up and clearing need a licence, and refusal exits with 1.
        if (!IsLicensed())
        {
            Console.Error.WriteLine(clear
                ? "Backing up and clearing a log requires a licence. Enter your key in the program first."
                : "Saving the whole log to a file requires a licence. Enter your key in the program first.");
            return 1;
        }
        // All checks come before any file or log is touched.
        if (target is null && clear)
        {
            Console.Error.WriteLine(
                "--to is required: clearing a log without saving a copy " +
                "destroys evidence. Pass --to <file.evtx>.");
            return 2;
        }

        // The parameterless session works on the local computer's logs.
        var session = new EventLogSession();
        if (target is not null)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target))!);
            // Any file already at the target path is deleted before the copy is written there.
            if (File.Exists(target))
            {
                File.Delete(target);
            }
        }

        if (clear)
        {
            // ClearLog with a backup path saves the log to that file and then clears it, in a
            // single call.
            session.ClearLog(log, target);
            Console.WriteLine($"{log} cleared, copy saved to {Path.GetFullPath(target!)}");
        }
        else
        {
            // Exports every event of the channel with the "*" query, and PathType.LogName marks
            // the name as a channel rather than a file. The size is shown in whole kilobytes by
            // integer division, so 1,536 bytes shows as 1 KB.
            session.ExportLogAndMessages(log, PathType.LogName, "*", target!);
            Console.WriteLine(
                $"{log} saved to {Path.GetFullPath(target!)} " +
                $"({new FileInfo(target!).Length / 1024} KB)");
        }
        return 0;
    }

    // --- argument parsing --------------------------------------------

    private static string? Positional(IReadOnlyList<string> args, string after)
    {
        // The loop stops one short of the end because the last argument has no follower. A
        // follower starting with a single dash is still accepted. For example, "/export System
        // --to a.csv" gives "System".
        for (int i = 0; i < args.Count - 1; i++)
        {
            if (args[i].Equals(after, StringComparison.OrdinalIgnoreCase)
                && !args[i + 1].StartsWith("--"))
            {
                return args[i + 1];
            }
        }
        return null;
    }

    /// <summary>
    /// Unlike Positional, this takes the next argument whatever it is, so "--to --format" makes
    /// "--format" the value. Only the first occurrence counts, and a flag given last yields null.
    /// </summary>
    private static string? Value(IReadOnlyList<string> args, string name)
    {
        for (int i = 0; i < args.Count - 1; i++)
        {
            if (args[i].Equals(name, StringComparison.OrdinalIgnoreCase))
            {
                return args[i + 1];
            }
        }
        return null;
    }

    /// <summary>
    /// True when the flag appears anywhere, without regard to case or position.
    /// </summary>
    private static bool Has(IReadOnlyList<string> args, string name) =>
        args.Any(a => a.Equals(name, StringComparison.OrdinalIgnoreCase));

    private static EventLogTarget[] ResolveTargets(string target)
    {
        // A backslash, slash or colon marks a single file path, which is never split on commas.
        // Otherwise the text is a comma list of channel names, trimmed with empty entries dropped,
        // so "Security, System," gives two channels.
        if (target.Contains('\\') || target.Contains('/') || target.Contains(':'))
        {
            return new[] { EventLogTarget.File(target) };
        }
        return target.Split(',', StringSplitOptions.RemoveEmptyEntries
                                     | StringSplitOptions.TrimEntries)
                     .Select(EventLogTarget.Channel).ToArray();
    }

    /// <summary>
    /// The ids of the ready-made analyses, for the usage text and the
    /// error messages.
    /// </summary>
    private static string PresetIds()
    {
        // A failed load and an empty catalogue give the same text.
        try
        {
            var ids = PresetCatalog.Load().Presets.Select(p => p.Id).ToArray();
            return ids.Length == 0 ? "(data/presets.json was not found)"
                                   : string.Join(", ", ids);
        }
        catch (Exception)
        {
            return "(data/presets.json was not found)";
        }
    }

    /// <summary>The saved answer's own XPath condition, or null when it
    /// holds none beyond "*".</summary>
    private static string? AnswerXPath(SavedAnswer? answer)
    {
        string? xpath = answer?.XPath?.Trim();
        // Surrounding spaces are trimmed before the "*" comparison, so " * " also counts as no
        // condition.
        return string.IsNullOrEmpty(xpath) || xpath == "*" ? null : xpath;
    }

    /// <summary>Maps the column names of a preset or a saved answer to
    /// export columns; a name that is not known becomes the event data
    /// column.</summary>
    private static IReadOnlyList<ExportColumn> ColumnsFrom(
        IEnumerable<string> names)
    {
        // Keeps the first-seen order and drops duplicates. Every unknown name maps to EventData,
        // so two unknown names add a single EventData column. An empty list gives the default
        // columns.
        var mapped = new List<ExportColumn>();
        foreach (string name in names)
        {
            var column = MapPresetColumn(name) ?? ExportColumn.EventData;
            if (!mapped.Contains(column))
            {
                mapped.Add(column);
            }
        }
        return mapped.Count > 0 ? mapped : new ExportOptions().Columns;
    }

    /// <summary>
    /// Accepts the listed short aliases without regard to case or surrounding spaces. Null or
    /// unknown names give null, which callers replace.
    /// </summary>
    private static ExportColumn? MapPresetColumn(string? name) =>
        name?.Trim().ToLowerInvariant() switch
        {
            "timecreated" or "time" => ExportColumn.TimeCreated,
            "eventid" or "id" => ExportColumn.EventId,
            "provider" or "source" => ExportColumn.Provider,
            "level" => ExportColumn.Level,
            "channel" or "log" => ExportColumn.Channel,
            "computer" => ExportColumn.Computer,
            "user" => ExportColumn.User,
            "task" => ExportColumn.Task,
            "recordid" => ExportColumn.RecordId,
            "keywords" => ExportColumn.Keywords,
            "processid" => ExportColumn.ProcessId,
            "threadid" => ExportColumn.ThreadId,
            "description" => ExportColumn.Message,
            "explanation" => ExportColumn.Explanation,
            "eventdata" => ExportColumn.EventData,
            "xml" => ExportColumn.Xml,
            _ => null
        };

    private static int[] ParseLevels(string value)
    {
        // A blank value gives no levels, whereas a missing --level keeps the answer's levels.
        if (string.IsNullOrWhiteSpace(value))
        {
            return Array.Empty<int>();
        }
        // Entries that are not numbers become -1 and are filtered out with the negatives, so
        // "1,x,3" gives [1,3].
        return value.Split(',', StringSplitOptions.RemoveEmptyEntries
                                     | StringSplitOptions.TrimEntries)
                    .Select(x => int.TryParse(x, out int n) ? n : -1)
                    .Where(n => n >= 0)
                    .ToArray();
    }

    /// <summary>Turns "24h", "7d", "90m" or a bare number (hours) into
    /// milliseconds; returns null for an unreadable value.</summary>
    private static long? ParseSpan(string? value)
    {
        // A blank or missing value returns null, which lets the preset or answer range apply.
        if (string.IsNullOrWhiteSpace(value))
        {
            return null;
        }
        string text = value.Trim().ToLowerInvariant();
        double number;
        // The text is non-empty here, so its last character can always be read. "24h" gives
        // 86,400,000 ms and "7d" gives 604,800,000. In "1.5" the last character is a digit, so the
        // whole text is read as hours: 5,400,000.
        char unit = text[^1];
        // Invariant on purpose: 1.5h must parse also on a machine whose
        // locale writes the decimal point as a comma.
        string digits = char.IsDigit(unit)
                        ? text
                        : text[..^1];
        if (!double.TryParse(digits, NumberStyles.Float,
                             CultureInfo.InvariantCulture, out number))
        {
            return null;
        }
        // An unknown unit letter is stripped and counted as hours, so "2w" gives 7,200,000. The
        // cast to long drops fractions of a millisecond.
        double multiplier = unit switch
        {
            'h' => 3_600_000,
            'd' => 86_400_000,
            'm' => 60_000,
            _ => 3_600_000
        };
        return (long)(number * multiplier);
    }

    /// <summary>
    /// The leading dot is stripped so extensions and format names match alike. Anything unknown,
    /// including null, becomes CSV.
    /// </summary>
    private static ExportFormat ParseFormat(string? value) =>
        (value?.TrimStart('.').ToLowerInvariant()) switch
        {
            "xlsx" or "excel" => ExportFormat.Excel,
            "html" or "htm" => ExportFormat.Html,
            "txt" or "text" => ExportFormat.Text,
            _ => ExportFormat.Csv
        };

    private static IReadOnlyList<ExportColumn> ParseColumns(string value)
    {
        // A blank value gives the default columns.
        if (string.IsNullOrWhiteSpace(value))
        {
            return new ExportOptions().Columns;
        }
        // Names are matched case-insensitively against the ExportColumn member names, then the short
        // names the usage shows (id, source …); unknown names are dropped, and if none remain the
        // default columns are used.
        var parsed = value.Split(',', StringSplitOptions.RemoveEmptyEntries
                                     | StringSplitOptions.TrimEntries)
                          .Select(name => Enum.TryParse(name, true, out ExportColumn c)
                              ? (ExportColumn?)c : MapPresetColumn(name))
                          .Where(c => c is not null)
                          .Select(c => c!.Value)
                          .ToArray();
        return parsed.Length == 0 ? new ExportOptions().Columns : parsed;
    }
}
