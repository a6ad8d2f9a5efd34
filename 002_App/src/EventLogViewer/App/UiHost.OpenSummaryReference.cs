using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.App;

public sealed partial class UiHost
{
    // ----- opening a log in a tab --------------------------------------------------------

    /// <summary>
    /// Opens channels, files, a preset's or a saved answer's channels, or a remote machine's
    /// channels, with the request's filter, in a new tab or in place of the active tab's log.
    /// The filter's structured part goes into the query; text and provider conditions that the
    /// query cannot hold are applied after the index is built, as SetFilter does.
    /// </summary>
    private async Task<IpcEnvelope> OpenTarget(IpcEnvelope request)
    {
        var body = request.PayloadAs<OpenRequest>();
        if (body is null)
            return Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") });
        if (!TryBuildFilter(body.Filter, out var filter, out var error, out var badField))
            return Ok(request, new { failed = true, canFix = true, error, error2 = badField });

        var targets = TargetsOf(body);
        if (targets.Length == 0)
            return Ok(request, new { cancelled = true, message = Loc.T("app.noLogOpen") });

        var machine = string.IsNullOrWhiteSpace(body.Machine) ? null : body.Machine.Trim();
        var spec = new EventQuerySpec { Targets = targets, XPath = filter.ToXPath(body.XPath) };
        // An unknown machine would quietly fall back to the local session, so the tab would show
        // the local log under the remote name; it is refused instead.
        if (machine is not null && !_remote.IsConnected(machine))
            return Ok(request, new { failed = true, error = Loc.T("remote.notConnected") });
        EventLogSession? session = machine is null ? null : _remote.For(machine);

        // A new tab is made up front, as DeepScan does, so progress frames carry its id; reusing
        // the active tab keeps its old log on show until the new one is ready.
        var reuse = !body.NewTab ? Active : null;
        var tab = reuse ?? NewTab();
        tab.IndexCancel?.Cancel();
        tab.IndexCancel?.Dispose();
        int generation = ++tab.Generation;
        var cancel = new CancellationTokenSource();
        tab.IndexCancel = cancel;
        var progress = IndexProgress(tab, generation);

        var sw = Stopwatch.StartNew();
        OpenedEventSource opened;
        try
        {
            opened = await Task.Run(() => EventSourceFactory.Open(spec, _descriptions, progress, cancel.Token, session),
                cancel.Token).ConfigureAwait(true);
        }
        catch (Exception ex)
        {
            // A tab made for this open must not stay behind empty. Once a newer open has taken
            // the tab over (that is what cancels this one, unless the tab was closed) it is the
            // newer open's, and stays.
            if (reuse is null && generation == tab.Generation && _tabs.Remove(tab.Id, out var removed))
            {
                removed.Dispose();
                if (_activeTab == removed.Id) _activeTab = _tabs.Keys.OrderBy(x => x).LastOrDefault();
            }
            if (ex is OperationCanceledException)
                return Ok(request, new { cancelled = true });
            // The page gets the denied or failure reply from the dispatcher.
            throw;
        }

        // The tab was closed or opened again while this one was indexing.
        if (generation != tab.Generation || !_tabs.ContainsKey(tab.Id))
        {
            opened.Source.Dispose();
            return Ok(request, new { cancelled = true });
        }

        // The old log of a reused tab goes only now that its replacement is ready.
        StopLive(tab);
        CancelScan(tab);
        tab.Live?.Dispose(); tab.Live = null;
        tab.Base?.Dispose();
        tab.Opened = opened;
        tab.Base = opened.Source;
        tab.View = opened.Source;
        tab.Filter = filter;
        tab.Machine = machine;
        tab.PresetXPath = string.IsNullOrWhiteSpace(body.XPath) ? null : body.XPath;
        tab.Targets = targets.Select(t => t.Name).ToArray();
        tab.Kind = machine is not null ? "remote"
                 : targets.All(t => t.Kind == EventLogTargetKind.File) ? "file" : "channel";
        tab.Title = !string.IsNullOrWhiteSpace(body.Title) ? body.Title
                  : machine is null ? spec.DisplayName : machine + " · " + spec.DisplayName;

        bool applied = false;
        if (NeedsAfterLoad(tab.Base, filter))
        {
            var scan = new CancellationTokenSource();
            tab.ScanCancel = scan;
            var source = tab.Base;
            try
            {
                var view = await Task.Run(() => ApplyAfterLoad(tab, source, filter, generation, scan.Token), scan.Token)
                    .ConfigureAwait(true);
                if (generation != tab.Generation) return Ok(request, new { superseded = true });
                tab.View = view;
                applied = true;
            }
            catch (OperationCanceledException)
            {
                return Ok(request, new { cancelled = true });
            }
        }
        if (tab.LiveRequested && !StartLive(tab, out _))
            tab.LiveRequested = false;
        sw.Stop();

        return Ok(request, new
        {
            tabId = tab.Id,
            activeTab = _activeTab,
            tabs = TabsToWire(),
            title = tab.Title,
            kind = tab.Kind,
            targets = tab.Targets,
            machine = tab.Machine,
            totalRows = tab.Base.Count,
            visibleRows = tab.View?.Count ?? 0,
            indexComplete = tab.View?.IndexComplete ?? true,
            filtered = applied,
            live = tab.Live is not null,
            elapsedMs = sw.ElapsedMilliseconds,
            route = opened.Route.ToString(),
        });
    }

    /// <summary>
    /// The logs a request names: its mixed list when there is one, a file path for a "file"
    /// request, otherwise the channel names (a preset's and an answer's channels come as Names).
    /// </summary>
    private static EventLogTarget[] TargetsOf(OpenRequest body)
    {
        static bool IsFile(string? kind) => string.Equals(kind, "file", StringComparison.OrdinalIgnoreCase);

        if (body.Mixed is { Length: > 0 } mixed)
            return mixed.Where(m => !string.IsNullOrWhiteSpace(m.Name))
                        .Select(m => IsFile(m.Kind) ? EventLogTarget.File(m.Name.Trim()) : EventLogTarget.Channel(m.Name.Trim()))
                        .ToArray();
        if (IsFile(body.Kind))
            return string.IsNullOrWhiteSpace(body.Name) ? Array.Empty<EventLogTarget>()
                                                        : new[] { EventLogTarget.File(body.Name.Trim()) };
        var names = body.Names is { Length: > 0 } ? body.Names : new[] { body.Name };
        return names.Where(n => !string.IsNullOrWhiteSpace(n))
                    .Select(n => n.Trim())
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .Select(EventLogTarget.Channel)
                    .ToArray();
    }

    // ----- summary ------------------------------------------------------------------------

    /// <summary>
    /// Counts the active view's rows per value of one field — eventId, level, provider, channel,
    /// task, day or hour from the spine; computer or user from the rows; or a custom column when
    /// ByColumn names one — and returns the Top largest groups with the first row of each.
    /// </summary>
    private async Task<IpcEnvelope> GetSummary(IpcEnvelope request)
    {
        var body = request.PayloadAs<SummaryRequest>() ?? new SummaryRequest("eventId");
        var session = Active;
        var source = session?.View;
        if (session is null || source is null)
            return Ok(request, new { by = body.By, byColumn = body.ByColumn, total = 0, distinct = 0, items = Array.Empty<object>(), other = 0 });

        var column = string.IsNullOrEmpty(body.ByColumn) ? null
            : CustomColumnsOf().FirstOrDefault(c => string.Equals(c.Id, body.ByColumn, StringComparison.OrdinalIgnoreCase)
                || string.Equals(CustomColumn.IdPrefix + c.Id, body.ByColumn, StringComparison.OrdinalIgnoreCase));
        var by = (body.By ?? "eventId").Trim().ToLowerInvariant();
        var top = Math.Clamp(body.Top, 1, 1000);

        var cancel = new CancellationTokenSource();
        var generation = session.Generation;
        var sw = Stopwatch.StartNew();
        try
        {
            var groups = await Task.Run(() => column is not null || by is "computer" or "user"
                ? CountByRows(source, by, column, cancel.Token)
                : CountBySpine(source, by, cancel.Token), cancel.Token).ConfigureAwait(true);
            sw.Stop();
            if (generation != session.Generation) return Ok(request, new { items = Array.Empty<object>(), superseded = true });

            var ordered = groups.Values.OrderByDescending(g => g.Count)
                                .ThenBy(g => g.Label, StringComparer.CurrentCultureIgnoreCase).ToArray();
            var total = ordered.Sum(g => g.Count);
            var items = ordered.Take(top).Select(g => new { value = g.Value, label = g.Label, count = g.Count, first = g.First }).ToArray();
            return Ok(request, new
            {
                by = body.By, byColumn = column?.Id, total, distinct = ordered.Length, items,
                other = total - items.Sum(i => i.count), elapsedMs = sw.ElapsedMilliseconds
            });
        }
        catch (OperationCanceledException) { return Ok(request, new { items = Array.Empty<object>(), cancelled = true }); }
        finally { cancel.Dispose(); }
    }

    /// <summary>One group of the summary: its value, the text shown for it, its size and first row.</summary>
    private sealed class SummaryGroup(object value, string label, int first)
    {
        public object Value { get; } = value;
        public string Label { get; } = label;
        public int First { get; } = first;
        public int Count { get; set; }
    }

    private static void Tally(Dictionary<string, SummaryGroup> groups, string key, object value, string label, int index)
    {
        if (!groups.TryGetValue(key, out var group))
            groups[key] = group = new SummaryGroup(value, label, index);
        group.Count++;
    }

    private static Dictionary<string, SummaryGroup> CountBySpine(IEventSource source, string by, CancellationToken cancel)
    {
        var groups = new Dictionary<string, SummaryGroup>(StringComparer.Ordinal);
        int i = 0;
        foreach (var e in source.Spine)
        {
            if ((i & 0xFFFF) == 0) cancel.ThrowIfCancellationRequested();
            switch (by)
            {
                case "level":
                    Tally(groups, e.Level.ToString(), (int)e.Level, ExportRowFormatter.LevelName(e.Level), i);
                    break;
                case "provider":
                    var provider = source.ResolveProvider(e.ProviderIndex) ?? string.Empty;
                    Tally(groups, provider, provider, provider, i);
                    break;
                case "channel":
                    var channel = source.ResolveChannel(e.ChannelIndex) ?? string.Empty;
                    Tally(groups, channel, channel, channel, i);
                    break;
                case "task":
                    Tally(groups, e.Task.ToString(), e.Task, e.Task.ToString(), i);
                    break;
                case "day" or "hour":
                    // Grouped in UTC like the rows the page receives; the value is the bucket's
                    // start in Unix milliseconds so the page formats it in the reader's zone.
                    var time = new DateTime(e.TimeUtcTicks, DateTimeKind.Utc);
                    var bucket = by == "day" ? time.Date : new DateTime(time.Year, time.Month, time.Day, time.Hour, 0, 0, DateTimeKind.Utc);
                    var ms = new DateTimeOffset(bucket).ToUnixTimeMilliseconds();
                    Tally(groups, ms.ToString(), ms, bucket.ToString(by == "day" ? "yyyy-MM-dd" : "yyyy-MM-dd HH:00"), i);
                    break;
                default:
                    Tally(groups, e.EventId.ToString(), e.EventId, e.EventId.ToString(), i);
                    break;
            }
            i++;
        }
        return groups;
    }

    /// <summary>
    /// Groups by a value only the rows hold: the computer or user, or a custom column rendered
    /// from each row's XML.
    /// </summary>
    private static Dictionary<string, SummaryGroup> CountByRows(IEventSource source, string by, CustomColumn? column, CancellationToken cancel)
    {
        var groups = new Dictionary<string, SummaryGroup>(column is null ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal);
        var columns = column is null ? null : new[] { column };
        for (int offset = 0; offset < source.Count; offset += ExportService.ChunkSize)
        {
            cancel.ThrowIfCancellationRequested();
            var window = source.GetWindow(offset, ExportService.ChunkSize, false);
            if (window.Rows.Count == 0) break;
            var custom = columns is null ? null : ComputeCustom(source, window.Rows, columns);
            for (int k = 0; k < window.Rows.Count; k++)
            {
                var row = window.Rows[k];
                var value = (custom is not null ? custom[k].GetValueOrDefault(column!.Id)
                             : by == "computer" ? row.Computer : row.UserName) ?? string.Empty;
                Tally(groups, value, value, value, row.Index);
            }
        }
        return groups;
    }

    // ----- reference ----------------------------------------------------------------------

    /// <summary>
    /// The catalogue's entries for an event id (and provider) without a row, under the same
    /// licence rule as a row's explanation: the full text and parameter meanings are locked in
    /// the free copy.
    /// </summary>
    private Task<IpcEnvelope> GetReference(IpcEnvelope request)
    {
        var body = request.PayloadAs<LookupRequest>();
        if (_reference.IsEmpty || body is null)
            return Task.FromResult(Ok(request, new { available = !_reference.IsEmpty, match = ReferenceMatchKind.None.ToString(), entries = Array.Empty<object>(), fullLocked = !_licenseInfo.IsLicensed }));

        var (found, match) = _reference.Lookup(body.Provider, body.EventId);
        // An exact or single match shows that entry; otherwise every catalogued meaning of the id
        // is listed, for the reader to choose from.
        var entries = found is not null ? new[] { found } : _reference.ByEventId(body.EventId).ToArray();
        var licensed = _licenseInfo.IsLicensed;
        return Task.FromResult(Ok(request, new
        {
            available = true,
            match = match.ToString(),
            fullLocked = !licensed,
            entries = entries.Select(e => new
            {
                provider = e.Provider,
                eventId = e.EventId,
                title = e.Title,
                @short = e.Short,
                full = licensed ? e.Full : null,
                severity = e.SeverityHint,
                parameters = e.Params.Select(p => new
                {
                    index = p.Index,
                    name = licensed ? p.Name : null,
                    meaning = licensed ? p.Meaning : null
                }).ToArray(),
                seeAlso = e.SeeAlso,
                tags = e.Tags
            }).ToArray()
        }));
    }

    /// <summary>
    /// Opens a web search for the event in the default browser; the page itself may not leave
    /// https://app/. "Where" picks the site; anything unknown is a general web search.
    /// </summary>
    private Task<IpcEnvelope> LookupOnline(IpcEnvelope request)
    {
        var body = request.PayloadAs<LookupRequest>();
        if (body is null)
            return Task.FromResult(Ok(request, new { opened = false }));
        var terms = Uri.EscapeDataString(($"{body.Provider} event {body.EventId}").Trim());
        var url = (body.Where ?? string.Empty).ToLowerInvariant() switch
        {
            "learn" => "https://learn.microsoft.com/en-us/search/?terms=" + terms,
            _ => "https://www.bing.com/search?q=" + terms,
        };
        return OpenInBrowser(request, url);
    }

    // ----- settings: time zones and the licence key --------------------------------------

    /// <summary>The system's time zones, the local one and the one the reader chose (null = local).</summary>
    private Task<IpcEnvelope> GetTimeZones(IpcEnvelope request)
    {
        var zones = TimeZoneInfo.GetSystemTimeZones().Select(z => new
        {
            id = z.Id,
            displayName = z.DisplayName,
            baseUtcOffsetMinutes = (int)z.BaseUtcOffset.TotalMinutes,
            supportsDst = z.SupportsDaylightSavingTime,
            // The page converts UTC row times with Intl, which knows IANA names only.
            ianaId = z.HasIanaId ? z.Id : TimeZoneInfo.TryConvertWindowsIdToIanaId(z.Id, out var iana) ? iana : null
        }).ToArray();
        return Task.FromResult(Ok(request, new
        {
            zones,
            localId = TimeZoneInfo.Local.Id,
            selectedId = _settings.TimeZoneId
        }));
    }

    /// <summary>
    /// Checks a licence key and e-mail; an accepted key is stored in the settings file, where the
    /// command line reads it too. Tabs opened under the trial keep their limit until reopened.
    /// </summary>
    private Task<IpcEnvelope> ApplyKey(IpcEnvelope request)
    {
        var body = request.PayloadAs<KeyRequest>();
        if (!_license.TryApplyKey(_settings, body?.Key, body?.Email, out var error))
            return Task.FromResult(Ok(request, new { failed = true, error, settings = SettingsToWire() }));
        RefreshLicense();
        try
        {
            var file = _settings.Save();
            return Task.FromResult(Ok(request, new { ok = true, file, settings = SettingsToWire() }));
        }
        catch (Exception ex)
        {
            // Accepted for this run, but a later start (and the command line) will not know it.
            return Task.FromResult(Ok(request, new { ok = true, error = ex.Message, settings = SettingsToWire() }));
        }
    }

    /// <summary>Re-reads the licence state from the settings; the caller saves them.</summary>
    private void RefreshLicense() => _licenseInfo = _license.Evaluate(_settings);
}
