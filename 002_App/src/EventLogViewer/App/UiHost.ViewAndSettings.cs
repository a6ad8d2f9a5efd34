/*
 * Serves the UI's requests for the active tab's event data and for application settings, each as
 * an Ok envelope around an anonymous object built from the request payload or a default when the
 * payload is missing. Row pages, row details, histograms and provider lists read the session's
 * current view or base source synchronously. Filtering, find and match counting run on the thread
 * pool. They capture the session's Generation before awaiting and drop their result if it changed
 * meanwhile. Remote connections feed _remoteChannels and the tab list, while settings edits update
 * _settings, may reload the language and reference, and are then saved.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Settings;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.License;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.App;

public sealed partial class UiHost
{
    private Task<IpcEnvelope> GetWindow(IpcEnvelope request)
    {
        // A missing payload asks for the first 100 rows with descriptions.
        var body = request.PayloadAs<WindowRequest>() ?? new WindowRequest(0, 100, true);
        var source = ActiveView;
        if (source is null)
            return Task.FromResult(Ok(request, new { offset = 0, total = 0, rows = System.Array.Empty<object>() }));

        // Only the limit is clamped, to 0..1000: a request for 5000 rows yields 1000 and a
        // negative one yields 0, while the offset is passed through as sent.
        var limit = System.Math.Clamp(body.Limit, 0, 1000);
        var window = source.GetWindow(body.Offset, limit, body.WithDescriptions);

        // Custom values come back as an array parallel to window.Rows, so custom?[i] lines up with
        // the row at i and is null for every row when no custom columns are configured.
        var columns = CustomColumnsOf();
        var custom = columns.Length == 0 ? null : ComputeCustom(source, window.Rows, columns);
        var rows = window.Rows.Select((row, i) => ToWireRow(row, custom?[i])).ToArray();
        return Task.FromResult(Ok(request, new
        {
            offset = window.Offset,
            total = window.Total,
            totalIsFinal = window.TotalIsFinal,
            elapsedMs = window.ElapsedMs,
            rows
        }));
    }

    /// <summary>Свои колонки, кроме пустых.</summary>
    private CustomColumn[] CustomColumnsOf()
    {
        // Blank entries are dropped before Take, so they do not use up any of the MaxColumns
        // slots, and each kept entry is copied into a new CustomColumn.
        return _settings.CustomColumns
            .Where(c => !string.IsNullOrWhiteSpace(c.Id) && !string.IsNullOrWhiteSpace(c.Template))
            .Take(CustomColumn.MaxColumns)
            .Select(c => new CustomColumn(c.Id, c.Title, c.Template, c.Width))
            .ToArray();
    }

    /// <summary>
    /// Builds one dictionary per row, keyed by column Id with ordinal comparison. A row whose XML
    /// cannot be obtained gets an empty dictionary rather than null. A later column with a
    /// duplicate Id overwrites the earlier value.
    /// </summary>
    private static Dictionary<string, string>[] ComputeCustom(
        IEventSource source, IReadOnlyList<EventRow> rows, CustomColumn[] columns)
    {
        var result = new Dictionary<string, string>[rows.Count];
        for (var i = 0; i < rows.Count; i++)
        {
            var values = new Dictionary<string, string>(columns.Length, System.StringComparer.Ordinal);
            result[i] = values;
            var xml = rows[i].Xml;
            if (string.IsNullOrEmpty(xml))
            {
                // Rows paged without XML are fetched again with it; any exception there counts as
                // missing XML, so one unreadable row leaves its custom cells empty instead of
                // failing the whole window.
                try { xml = source.GetRow(rows[i].Index, withXml: true)?.Xml; }
                catch { xml = null; }
            }
            if (string.IsNullOrEmpty(xml)) continue;
            var fields = EventXmlFields.Parse(xml);
            foreach (var column in columns) values[column.Id] = column.Render(fields);
        }
        return result;
    }

    /// <summary>
    /// Used where no custom values apply, such as the single-row detail reply.
    /// </summary>
    private static object ToWireRow(EventRow row)
        => ToWireRow(row, null);

    /// <summary>
    /// SpecifyKind relabels TimeCreatedUtc as UTC without converting it before it becomes Unix
    /// milliseconds. The task falls back from the category name to the numeric Task, with 0 meaning
    /// none, and the user falls back from name to SID.
    /// </summary>
    private static object ToWireRow(
        EventRow row, Dictionary<string, string>? custom)
        => new
        {
            id = row.Index,
            timeMs = new System.DateTimeOffset(System.DateTime.SpecifyKind(
                row.TimeCreatedUtc, System.DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            eventId = row.EventId,
            level = row.Level,
            provider = row.Provider,
            channel = row.Channel,
            computer = row.Computer,
            task = row.TaskCategory
                   ?? (row.Task != 0 ? row.Task.ToString(System.Globalization.CultureInfo.InvariantCulture) : null),
            user = row.UserName ?? row.UserSid,
            userSid = row.UserSid,
            recordId = row.RecordId,
            description = row.Description,
            recovered = row.Recovered,
            custom
        };

    /// <summary>
    /// A missing payload means row 0; no active view or no row at that index yields found=false.
    /// The row is fetched with XML because the reply carries it.
    /// </summary>
    private Task<IpcEnvelope> GetRow(IpcEnvelope request)
    {
        var body = request.PayloadAs<RowRequest>() ?? new RowRequest(0);
        var row = ActiveView?.GetRow(body.Index, withXml: true);
        if (row is null) return Task.FromResult(Ok(request, new { found = false }));
        return Task.FromResult(Ok(request, new
        {
            found = true,
            row = ToWireRow(row),
            keywords = row.Keywords,
            computer = row.Computer,
            processId = row.ProcessId,
            threadId = row.ThreadId,
            opcode = row.Opcode,
            properties = row.Properties,
            xml = row.Xml,
            reference = ReferenceToWire(row)
        }));
    }

    /// <summary>
    /// Returns null when no reference data is loaded, or when the match is None or ByEventId only
    /// and no parameters were explained. For example, a ByEventId match with two parameters is
    /// still sent.
    /// </summary>
    private object? ReferenceToWire(EventRow row)
    {
        if (_reference.IsEmpty) return null;
        var explained = _reference.Explain(row);
        if ((explained.Match == ReferenceMatchKind.None
             || explained.Match == ReferenceMatchKind.ByEventId)
            && explained.Params.Count == 0) return null;

        // The licence gates the full text and each parameter's name, meaning and decoded title and
        // text, but the raw parameter value, title and short text are always sent.
        var licensed = _licenseInfo.IsLicensed;
        return new
        {
            match = explained.Match.ToString(),
            title = explained.Title,
            @short = explained.Short,
            // Полное объяснение — платная вещь: испытательный срок его не показывает.
            full = licensed ? explained.Full : null,
            fullLocked = !licensed,
            severity = explained.SeverityHint,
            provider = explained.Provider,
            seeAlso = explained.SeeAlso,
            tags = explained.Tags,
            // Когда номер знакомый, а источника — не того, — остальные поставщики этого номера.
            alsoFrom = explained.Match == ReferenceMatchKind.ByEventId
                ? _reference.ByEventId(row.EventId).Select(e => new { provider = e.Provider, title = e.Title }).ToArray()
                : null,
            parameters = explained.Params.Select(p => new
            {
                index = p.Index,
                name = licensed ? p.Name : null,
                meaning = licensed ? p.Meaning : null,
                value = p.Value,
                decodedTitle = licensed ? p.DecodedTitle : null,
                decodedText = licensed ? p.DecodedText : null
            }).ToArray(),
            hasDescription = !string.IsNullOrEmpty(row.Description)
        };
    }

    private Task<IpcEnvelope> GetHistogram(IpcEnvelope request)
    {
        // A missing payload asks for 120 buckets, and any count is clamped to 8..600.
        var body = request.PayloadAs<HistogramRequest>() ?? new HistogramRequest(120);
        var buckets = System.Math.Clamp(body.Buckets, 8, 600);
        var source = ActiveView;
        if (source is null || source.Count == 0)
            return Task.FromResult(Ok(request, new { buckets = 0 }));

        // The first pass finds the earliest and latest positive timestamps; ticks of zero or less
        // are treated as having no time and are skipped in both passes.
        var spine = source.Spine;
        var min = long.MaxValue;
        var max = long.MinValue;
        foreach (var e in spine)
        {
            if (e.TimeUtcTicks <= 0) continue;
            if (e.TimeUtcTicks < min) min = e.TimeUtcTicks;
            if (e.TimeUtcTicks > max) max = e.TimeUtcTicks;
        }
        // min > max only when no entry had a positive time, and that is reported as zero buckets.
        if (min > max) return Task.FromResult(Ok(request, new { buckets = 0 }));

        // A span of at least 1 keeps the division defined when every event shares one timestamp,
        // in which case all of them land in bucket 0.
        var span = System.Math.Max(max - min, 1);
        var counts = new int[buckets];
        var firsts = new int[buckets];
        System.Array.Fill(firsts, -1);
        for (var i = 0; i < spine.Count; i++)
        {
            var ticks = spine[i].TimeUtcTicks;
            if (ticks <= 0) continue;
            // Maps min to bucket 0 and max exactly to buckets-1 with integer division. For
            // example, with 120 buckets, a span of 1000 and ticks = min+500, the result is
            // 500*119/1000 = 59.
            var b = (int)((ticks - min) * (buckets - 1) / span);
            counts[b]++;
            // Each entry of firsts holds the lowest spine index in its bucket, or -1 when the
            // bucket is empty; because i only grows, the first hit in a bucket is the one kept.
            if (firsts[b] < 0 || i < firsts[b]) firsts[b] = i;
        }

        return Task.FromResult(Ok(request, new
        {
            buckets,
            startMs = new System.DateTimeOffset(new System.DateTime(min, System.DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            endMs = new System.DateTimeOffset(new System.DateTime(max, System.DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            counts,
            firsts
        }));
    }

    /// <summary>Погасить идущий за этой вкладкой просчёт.</summary>
    private static void CancelScan(LogSession session)
    {
        // Cancel must come before Dispose, and clearing the field keeps a later call from touching
        // the disposed source; with no scan running, the null-conditional calls do nothing.
        session.ScanCancel?.Cancel();
        session.ScanCancel?.Dispose();
        session.ScanCancel = null;
    }

    private Task<IpcEnvelope> CheckFilter(IpcEnvelope request)
    {
        // Validates the filter without applying it. eventIds is the size of the ID set only when
        // it is not "any", and matchesNothing flags a set that can match no event.
        var ok = TryBuildFilter(request.PayloadAs<FilterRequest>(), out var filter, out var error, out var badField);
        return Task.FromResult(Ok(request, new
        {
            ok,
            error,
            error2 = badField,
            xpath = ok ? filter.ToXPath() : null,
            eventIds = ok && !filter.EventIds.IsAny ? filter.EventIds.Cardinality : (long?)null,
            matchesNothing = ok && filter.EventIds.MatchesNothing
        }));
    }

    private async Task<IpcEnvelope> SetFilter(IpcEnvelope request)
    {
        var body = request.PayloadAs<FilterRequest>();
        var session = Active;
        var source = session?.Base;
        if (session is null || source is null) return Ok(request, new { count = 0 });
        if (!TryBuildFilter(body, out var filter, out var error, out var badField))
            return Ok(request, new { failed = true, canFix = true, error, error2 = badField });

        // The new filter is stored and any running scan is cancelled before the generation is
        // captured, so the cancelled scan's SetFilter call returns cancelled or superseded.
        session.Filter = filter;
        CancelScan(session);
        var generation = session.Generation;

        // When no post-load filtering is needed the base source itself becomes the view with no
        // scan. Live following is restarted if it was asked for, and LiveRequested is cleared if
        // starting it fails.
        if (!NeedsAfterLoad(source, filter))
        {
            session.View = source;
            if (session.LiveRequested && !StartLive(session, out _))
                session.LiveRequested = false;
            return Ok(request, new { tab = session.Id, visible = session.View.Count,
                total = source.Count, applied = false, live = session.Live is not null, elapsedMs = 0 });
        }

        // Storing the source on the session lets the next SetFilter, through CancelScan, cancel
        // and dispose it while this await is pending.
        var cancel = new CancellationTokenSource();
        session.ScanCancel = cancel;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        FilteredEventSource view;
        try
        {
            // ConfigureAwait(true) resumes on the captured context, if there is one, so the
            // session fields below are updated there rather than on the worker thread.
            view = await Task.Run(
                () => ApplyAfterLoad(session, source, filter, generation, cancel.Token),
                cancel.Token).ConfigureAwait(true);
        }
        catch (System.OperationCanceledException)
        {
            return Ok(request, new { cancelled = true });
        }
        sw.Stop();
        // A Generation change during the scan means the session moved on, so the scanned view is
        // discarded rather than replacing the current one.
        if (generation != session.Generation)
            return Ok(request, new { superseded = true });
        session.View = view;
        if (session.LiveRequested && !StartLive(session, out _))
            session.LiveRequested = false;
        // total is the unfiltered count beneath the view, so visible/total compares filtered rows
        // with all rows.
        return Ok(request, new { tab = session.Id, visible = session.View.Count,
            total = view.InnerCount, applied = true, live = session.Live is not null,
            elapsedMs = sw.ElapsedMilliseconds });
    }

    private async Task<IpcEnvelope> Find(IpcEnvelope request)
    {
        var body = request.PayloadAs<FindRequest>();
        var session = Active;
        var source = session?.View;
        // A missing payload, empty text, or no active session or view answers index -1 without
        // scanning.
        if (body is null || string.IsNullOrEmpty(body.Text) || session is null || source is null)
            return Ok(request, new { index = -1 });

        var matcher = TextMatcher.Create(new TextQuery(body.Text, body.IsRegex, body.MatchCase));
        // A null matcher means the text did not parse as a regular expression.
        if (matcher is null) return Ok(request, new { index = -1, bad = true,
            error = "Регулярное выражение не разобрано." });

        // The token source belongs to this call alone and is disposed when the method exits.
        using var cancel = new CancellationTokenSource();
        var generation = session.Generation;
        try
        {
            // The scan runs over the current view from body.From in the chosen direction; wrapped
            // reports that the search went past the end and continued from the other side.
            var result = await Task.Run(() => EventTextScan.FindNext(
                source, matcher, body.From, body.Forward, cancel: cancel.Token), cancel.Token).ConfigureAwait(true);
            if (generation != session.Generation) return Ok(request, new { index = -1, superseded = true });
            return Ok(request, new
            {
                index = result.Index, scanned = result.Scanned, elapsedMs = result.ElapsedMs,
                wrapped = result.Wrapped
            });
        }
        catch (System.OperationCanceledException) { return Ok(request, new { index = -1, cancelled = true }); }
    }

    private async Task<IpcEnvelope> CountMatches(IpcEnvelope request)
    {
        var body = request.PayloadAs<FindRequest>();
        var session = Active;
        var source = session?.View;
        if (body is null || string.IsNullOrEmpty(body.Text) || session is null || source is null)
            return Ok(request, new { count = 0 });

        // A filter holding only the text query reuses the filter matcher, so counting matches the
        // same rows a text filter would.
        var filter = new EventLogViewer.Core.Filters.EventFilter
        {
            Text = new EventLogViewer.Core.Filters.TextQuery(body.Text, body.IsRegex, body.MatchCase)
        };
        if (filter.Matcher() is null) return Ok(request, new { count = 0, bad = true });

        var cancel = new CancellationTokenSource();
        var generation = session.Generation;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        try
        {
            // marks holds the matching rows from the scan, and its length is the count sent back
            // alongside it.
            var marks = await Task.Run(() => EventTextScan.Select(
                source, filter, false, null, cancel.Token), cancel.Token).ConfigureAwait(true);
            sw.Stop();
            // Results from a scan that outlived a session change are dropped so the UI never shows
            // counts for a stale view.
            if (generation != session.Generation) return Ok(request, new { count = 0, superseded = true });
            return Ok(request, new { count = marks.Length, elapsedMs = sw.ElapsedMilliseconds, marks });
        }
        catch (System.OperationCanceledException) { return Ok(request, new { count = 0, cancelled = true }); }
        finally { cancel.Dispose(); }
    }

    private Task<IpcEnvelope> GetProviders(IpcEnvelope request)
    {
        // Counts use the base source's spine, so the provider list ignores the current filter.
        var source = ActiveBase;
        if (source is null) return Task.FromResult(Ok(request, new { providers = System.Array.Empty<object>() }));
        var counts = new Dictionary<ushort, int>();
        foreach (var e in source.Spine)
        {
            // TryGetValue leaves c at 0 for an unseen index, so the first event of a provider sets
            // its count to 1.
            counts.TryGetValue(e.ProviderIndex, out var c);
            counts[e.ProviderIndex] = c + 1;
        }
        // Providers whose index resolves to an empty name are dropped, and ties in count are
        // ordered by name ignoring case.
        var providers = counts
            .Select(kv => new { name = source.ResolveProvider(kv.Key), count = kv.Value })
            .Where(p => !string.IsNullOrEmpty(p.name))
            .OrderByDescending(p => p.count)
            .ThenBy(p => p.name, System.StringComparer.CurrentCultureIgnoreCase)
            .ToArray();
        return Task.FromResult(Ok(request, new { providers }));
    }

    private async Task<IpcEnvelope> ConnectMachine(IpcEnvelope request)
    {
        var body = request.PayloadAs<ConnectRequest>();
        // The name is trimmed, so an all-space name counts as empty and gets the localized prompt.
        var machine = body?.Machine?.Trim();
        if (string.IsNullOrEmpty(machine))
            return Ok(request, new { failed = true, error = Loc.T("connect.enterName") });
        try
        {
            // Connecting and listing channels both run off the calling thread, and the channel
            // list is cached under the machine name returned by Connect rather than the typed one.
            var info = await Task.Run(() => _remote.Connect(machine, body!.Domain, body.User, body.Password));
            var channels = await Task.Run(() => ChannelCatalog.Enumerate(_remote.For(info.Machine)));
            _remoteChannels[info.Machine] = channels;
            return Ok(request, new
            {
                ok = true, machine = info.Machine, user = info.User, auth = info.Auth.ToString(),
                channelCount = info.ChannelCount,
                tree = SerializeTree(ChannelCatalog.BuildTree(channels))
            });
        }
        catch (System.Exception ex)
        {
            // Any failure, from either step, is turned into a user-facing message.
            return Ok(request, new { failed = true, error = RemoteSessions.Explain(ex) });
        }
    }

    private Task<IpcEnvelope> DisconnectMachine(IpcEnvelope request)
    {
        var machine = request.PayloadAs<MachineRequest>()?.Machine;
        if (!string.IsNullOrEmpty(machine))
        {
            _remote.Disconnect(machine);
            _remoteChannels.Remove(machine);
            // Tabs for the machine are matched ignoring case, and the ToArray snapshot lets
            // CloseTab change _tabs without disturbing the enumeration.
            var stale = _tabs.Where(t => System.String.Equals(t.Value.Machine, machine,
                System.StringComparison.OrdinalIgnoreCase)).Select(t => t.Key).ToArray();
            foreach (var key in stale)
            {
                CloseTab(key);
            }
        }
        // The reply carries the remaining machines and tabs so the UI can redraw both lists in one
        // step.
        return Task.FromResult(Ok(request, new
        {
            ok = true,
            machines = MachinesToWire(),
            tabs = TabsToWire()
        }));
    }

    private object[] MachinesToWire() => _remote.Machines.Select(m => (object)new
    {
        machine = m.Machine,
        user = m.User,
        auth = m.Auth.ToString(),
        channelCount = m.ChannelCount
    }).ToArray();

    /// <summary>
    /// Settings and licence state are sent together, so every settings reply also refreshes the
    /// licence view.
    /// </summary>
    private object SettingsToWire() => new
    {
        darkTheme = _settings.DarkTheme,
        uiScale = _settings.UiScale,
        showEmptyLogs = _settings.ShowEmptyLogs,
        showAnalyticLogs = _settings.ShowAnalyticLogs,
        columns = _settings.Columns,
        colorRules = _settings.ColorRules,
        customColumns = _settings.CustomColumns,
        timeZoneId = _settings.TimeZoneId,
        language = _settings.Language,
        startup = _settings.Startup,
        rowHeight = _settings.RowHeight,
        defaultRange = _settings.DefaultRange,
        shortenNames = _settings.ShortenNames,
        alertNotify = _settings.AlertNotify,
        alertSound = _settings.AlertSound,
        keepWatching = _settings.KeepWatching,
        exportFolder = _settings.ExportFolder,
        launchCount = _settings.LaunchCount,
        sql = _settings.Sql,
        lastWorkspace = _settings.LastWorkspace,
        license = new
        {
            state = _licenseInfo.State.ToString(),
            daysLeft = _licenseInfo.DaysLeft,
            daysTotal = _licenseInfo.DaysTotal,
            licensed = _licenseInfo.IsLicensed,
            blocked = _licenseInfo.IsBlocked,
            showNag = _licenseInfo.ShowNag,
            email = _licenseInfo.Email,
            buyUrl = "https://www.vendor.example/order/?id=96"
        }
    };

    private Task<IpcEnvelope> SaveSettings(IpcEnvelope request)
    {
        var body = request.PayloadAs<SettingsRequest>();
        // A missing payload only reads the settings back: nothing is changed or saved.
        if (body is null)
            return Task.FromResult(Ok(request, SettingsToWire()));

        // Each field is applied only when present, so a payload carrying one field leaves every
        // other setting untouched.
        if (body.DarkTheme is { } dark) _settings.DarkTheme = dark;
        // The scale is clamped to 80..200, so 250 is stored as 200.
        if (body.UiScale is { } scale) _settings.UiScale = System.Math.Clamp(scale, 80, 200);
        if (body.ShowEmptyLogs is { } empty) _settings.ShowEmptyLogs = empty;
        if (body.ShowAnalyticLogs is { } analytic) _settings.ShowAnalyticLogs = analytic;
        if (body.Columns is { } columns) _settings.Columns = columns;
        if (body.CustomColumns is { } custom)
            _settings.CustomColumns = custom.Take(CustomColumn.MaxColumns).ToArray();
        if (body.ColorRules is { } rules) _settings.ColorRules = rules;
        // An empty time zone or language clears the setting to null instead of storing an empty
        // string.
        if (body.TimeZoneId is not null)
            _settings.TimeZoneId = string.IsNullOrEmpty(body.TimeZoneId) ? null : body.TimeZoneId;
        if (body.Language is not null)
            _settings.Language = string.IsNullOrEmpty(body.Language) ? null : body.Language;
        if (body.Sql is { } sql) _settings.Sql = sql;
        // Any startup value other than "workspace" is stored as "none".
        if (body.Startup is not null)
            _settings.Startup = body.Startup == "workspace" ? "workspace" : "none";
        // Only two heights exist: 24 stays 24 and any other value, say 28, becomes 30.
        if (body.RowHeight is { } rowHeight)
            _settings.RowHeight = rowHeight == 24 ? 24 : 30;
        if (body.DefaultRange is not null) _settings.DefaultRange = body.DefaultRange;
        if (body.ShortenNames is { } shorten) _settings.ShortenNames = shorten;
        if (body.AlertNotify is { } alertNotify) _settings.AlertNotify = alertNotify;
        if (body.AlertSound is { } alertSound) _settings.AlertSound = alertSound;
        if (body.KeepWatching is { } keep) _settings.KeepWatching = keep;
        if (body.ExportFolder is not null)
            _settings.ExportFolder = string.IsNullOrWhiteSpace(body.ExportFolder) ? null : body.ExportFolder.Trim();

        // The language is applied after all fields are set; a cleared language selects the system
        // one, and the reference is reloaded in the resulting language and shared as the same
        // instance.
        if (body.Language is not null)
        {
            if (string.IsNullOrEmpty(_settings.Language)) _i18n.SetSystemLanguage();
            else _i18n.SetLanguage(_settings.Language);
            _reference = EventReference.Load(null, _i18n.CurrentLanguage);
            _sharedReference = _reference;
        }

        try
        {
            // Saving happens after the in-memory update, so if Save throws, the changes stay
            // applied in memory and the error is returned.
            var file = _settings.Save();
            return Task.FromResult(Ok(request, new
            {
                ok = true,
                file,
                settings = SettingsToWire(),
                lang = _i18n.CurrentLanguage,
                catalog = _i18n.CurrentCatalog()
            }));
        }
        catch (System.Exception ex)
        {
            // The exception message is sent as the error, and no settings are included in this
            // reply.
            return Task.FromResult(Ok(request, new { failed = true, error = ex.Message }));
        }
    }
}
