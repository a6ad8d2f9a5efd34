/*
 * Handles the page's requests for scheduled export tasks, saved filter presets, event monitoring
 * with a tray icon, live tailing of an open log, and clipboard copy. Each handler reads a typed
 * payload from the IpcEnvelope and answers synchronously with Ok(request, ...) wrapped in a
 * completed Task. Most failures come back as an error string next to ok = true rather than as
 * exceptions. The premium handlers check _licenseInfo first. Monitoring shares _rules, _monitor,
 * _tray and _trayNotifications between handlers and monitor callbacks, which queue their work on
 * the UI thread through _dispatcher. Live mode swaps a session's View for a LiveEventSource fed by
 * an EventLogWatcher, and StopLive puts the wrapped view back.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.Monitoring;
using EventLogViewer.Core.Scheduling;

namespace EventLogViewer.App
{
    public sealed partial class UiHost : IDisposable
    {
        // ---- Scheduled task (premium) ----

        /// <summary>
        /// Create or replace a scheduled task that runs this app's own <c>export</c>
        /// verb.
        /// </summary>
        private Task<IpcEnvelope> CreateSchedule(IpcEnvelope request)
        {
            // Unlicensed callers get needsLicense with a localized message and schtasks is not
            // run; ok stays true, so the page treats this as a handled reply that carries an
            // error.
            if (!_licenseInfo.IsLicensed)
            {
                return Task.FromResult(Ok(request, new { ok = true, needsLicense = true, error = Core.I18n.Loc.T("premium.schedule") }));
            }
            var body = request.PayloadAs<ScheduleRequest>();
            // A missing payload and a blank report path take the same branch, asking the user to
            // choose where the report goes.
            if (body is null || string.IsNullOrWhiteSpace(body.ReportPath))
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.T("schedule.pickFolder") }));
            }

            // The export command is built from the request first, so its length can be checked
            // before anything is created; schtasks is never invoked for a command that is too
            // long.
            var command = ScheduledTaskCommand.BuildExportCommand(ExportFrom(body));
            if (ScheduledTaskCommand.IsTaskRunTooLong(command))
            {
                return Task.FromResult(Ok(request, new
                {
                    ok = true,
                    error = Core.I18n.Loc.T("schedule.tooLong"),
                }));
            }
            // The task combines the schedule settings from the request with the command already
            // built, and the create arguments are derived from that task.
            var task = TaskFrom(body, command);
            var (code, output) = RunSchTasks(ScheduledTaskCommand.BuildCreateArguments(task));
            // On exit code 0 the reply carries the name passed through SanitizeTaskName, the form
            // DeleteSchedule takes back, plus the command for display; any other code becomes an
            // error through SchTasksError.
            return Task.FromResult(code == 0
                ? Ok(request, new
                {
                    ok = true,
                    taskName = ScheduledTaskCommand.SanitizeTaskName(task.TaskName),
                    command,
                })
                : Ok(request, new { ok = true, error = SchTasksError(code, output) }));
        }

        /// <summary>Remove a previously created task by its (sanitized) name.</summary>
        private Task<IpcEnvelope> DeleteSchedule(IpcEnvelope request)
        {
            if (!_licenseInfo.IsLicensed)
            {
                return Task.FromResult(Ok(request, new { ok = true, needsLicense = true, error = Core.I18n.Loc.T("premium.schedule") }));
            }
            // A null payload and a blank name both end in the localized request for a task name to
            // remove.
            var name = request.PayloadAs<ScheduleRequest>()?.TaskName;
            if (string.IsNullOrWhiteSpace(name))
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.T("schedule.nameToRemove") }));
            }
            var (code, output) = RunSchTasks(ScheduledTaskCommand.BuildDeleteArguments(name));
            return Task.FromResult(code == 0
                ? Ok(request, new { ok = true })
                : Ok(request, new { ok = true, error = SchTasksError(code, output) }));
        }

        /// <summary>
        /// Run <c>schtasks.exe</c> with the given argv. <c>ArgumentList</c> quotes every
        /// element for us, so the sanitized task name cannot reach a shell.
        /// </summary>
        private static (int code, string output) RunSchTasks(IReadOnlyList<string> args)
        {
            // UseShellExecute must be false for output redirection and ArgumentList to work;
            // CreateNoWindow keeps a console window from appearing.
            var psi = new ProcessStartInfo("schtasks.exe")
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                // schtasks writes OEM output on a console host.
                // Decode with the machine's actual console code page.
                StandardOutputEncoding = OemEncoding(),
                StandardErrorEncoding = OemEncoding(),
            };

            // Each element is added on its own, so it reaches schtasks as exactly one argument
            // with quoting done by ProcessStartInfo.
            foreach (var arg in args)
            {
                psi.ArgumentList.Add(arg);
            }

            try
            {
                // A null process is reported as exit code -1 with a localized message, the same
                // shape as every other failure.
                using var process = Process.Start(psi);
                if (process is null)
                {
                    return (-1, Core.I18n.Loc.T("schedule.schtasksFailed"));
                }
                // Standard output is read to the end first, then standard error, and the two are
                // joined so the error path can show whichever text schtasks wrote.
                var output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
                // The wait is capped at 30 seconds; if the process has not exited by then,
                // HasExited is false and -1 is reported instead of reading ExitCode.
                process.WaitForExit(30_000);
                return (process.HasExited ? process.ExitCode : -1, output.Trim());
            }
            catch (Exception e)
            {
                // Any exception from starting or reading, such as schtasks.exe not being found,
                // becomes (-1, message), so callers only ever handle the tuple.
                return (-1, e.Message);
            }
        }

        /// <summary>
        /// Returns the encoding for the code page reported by GetOEMCP, or UTF-8 if registering the
        /// provider or looking up that code page throws.
        /// </summary>
        private static Encoding OemEncoding()
        {
            try
            {
                // Without the code-pages provider, Encoding.GetEncoding on .NET Core and later
                // knows only a few encodings, and most legacy console code pages would throw.
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                return Encoding.GetEncoding((int)GetOEMCP());
            }
            catch (Exception)
            {
                return Encoding.UTF8;
            }
        }

        /// <summary>
        /// Prefers schtasks' own text; empty output is replaced by the localized "refused" message
        /// with the code filled in, so code 1 with no output shows that message with 1.
        /// </summary>
        private static string SchTasksError(int code, string output) =>
            string.IsNullOrWhiteSpace(output) ? Core.I18n.Loc.F("schedule.refused", ("code", code)) : output;

        // ---- Native dialogs ----

        /// <summary>Native Save As for the schedule's report file; the page then fills the path in.</summary>
        private Task<IpcEnvelope> PickReportPath(IpcEnvelope request)
        {
            // Only "html" selects the web page filter; any other value, including the default
            // "csv" used when the payload is missing, selects the CSV filter, while the suggested
            // name uses the format string as given.
            var format = request.PayloadAs<ScheduleRequest>()?.Format ?? "csv";
            var path = PickSaveFile(
                Core.I18n.Loc.T("schedule.reportFolderTitle"),
                format == "html" ? "Web page (*.html)|*.html" : "CSV file (*.csv)|*.csv",
                $"event-report.{format}");
            // The path is passed through as PickSaveFile returned it; the page fills it into the
            // schedule form.
            return Task.FromResult(Ok(request, new { path }));
        }

        // ---- Filter presets ----

        private Task<IpcEnvelope> GetFilterPresets(IpcEnvelope request)
        {
            // Presets are read from the store on every request; this class keeps no copy of them.
            return Task.FromResult(Ok(request, new { presets = PresetsToWire(FilterPresetStore.Load()) }));
        }

        /// <summary>
        /// SavedUtc is forced to Utc kind before conversion, because a DateTimeOffset built from an
        /// Unspecified or Local value would apply the local offset; the page receives Unix
        /// milliseconds.
        /// </summary>
        private static object[] PresetsToWire(IEnumerable<FilterPreset> presets) =>
            presets.Select(p => (object)new
            {
                name = p.Name,
                filter = p.Filter,
                savedUtc = new DateTimeOffset(DateTime.SpecifyKind(p.SavedUtc, DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            }).ToArray();

        /// <summary>Save (or overwrite, case-insensitively by name) a preset and return the sorted list.</summary>
        private Task<IpcEnvelope> SaveFilterPreset(IpcEnvelope request)
        {
            var body = request.PayloadAs<SavePresetRequest>();
            // The name is trimmed before the check, so a whitespace-only name is rejected and "
            // Errors " is stored as "Errors".
            var name = body?.Name?.Trim();
            if (string.IsNullOrEmpty(name))
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.T("filters.needsName") }));
            }

            var presets = FilterPresetStore.Load();
            // Any preset with the same name ignoring case is removed before the add, so saving
            // "errors" replaces "Errors" and takes the new casing.
            presets.RemoveAll(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
            presets.Add(new FilterPreset { Name = name, Filter = body.Filter, SavedUtc = DateTime.UtcNow });
            // The list is sorted for display by current culture ignoring case, and this sorted
            // list is both written and returned.
            presets.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.CurrentCultureIgnoreCase));
            try
            {
                // Save returns the file it wrote, which is echoed to the page; on failure the
                // reply carries only the localized reason and no preset list.
                var path = FilterPresetStore.Save(presets);
                return Task.FromResult(Ok(request, new { ok = true, path, presets = PresetsToWire(presets) }));
            }
            catch (Exception e)
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.F("filters.saveFailed", ("reason", e.Message)) }));
            }
        }

        private Task<IpcEnvelope> DeleteFilterPreset(IpcEnvelope request)
        {
            // With a null payload the name is null and string.Equals matches only presets whose
            // name is also null.
            var body = request.PayloadAs<PresetNameRequest>();
            var presets = FilterPresetStore.Load();
            presets.RemoveAll(p => string.Equals(p.Name, body?.Name, StringComparison.OrdinalIgnoreCase));
            try
            {
                // The list is written back even when nothing was removed, and the reply always
                // carries the resulting list.
                FilterPresetStore.Save(presets);
                return Task.FromResult(Ok(request, new { ok = true, presets = PresetsToWire(presets) }));
            }
            catch (Exception e)
            {
                return Task.FromResult(Ok(request, new { ok = true, error = e.Message }));
            }
        }

        /// <summary>Write one preset to a user-chosen filter file.</summary>
        private Task<IpcEnvelope> ExportFilterPreset(IpcEnvelope request)
        {
            var body = request.PayloadAs<SavePresetRequest>();
            // Same trimming and empty check as SaveFilterPreset, but here the reply is ok = false
            // with no error text.
            var name = body?.Name?.Trim();
            if (string.IsNullOrEmpty(name))
            {
                return Task.FromResult(Ok(request, new { ok = false }));
            }
            // The suggested file name comes from SanitizeFileName, because a preset name may
            // contain characters a file name cannot.
            var path = PickSaveFile(
                Core.I18n.Loc.T("filters.saveTitle"),
                "Event Log Viewer filter (*.elvfilter)|*.elvfilter",
                SanitizeFileName(name) + ".elvfilter");
            // A null path means the dialog produced no file; ok = false marks a cancel rather than
            // an error.
            if (path is null)
            {
                return Task.FromResult(Ok(request, new { ok = false }));
            }
            try
            {
                // The preset is built from the request rather than looked up in the store, so a
                // filter that was never saved can be exported; its timestamp is the export time.
                FilterPresetStore.Export(new FilterPreset { Name = name, Filter = body.Filter, SavedUtc = DateTime.UtcNow }, path);
                return Task.FromResult(Ok(request, new { ok = true, path }));
            }
            catch (Exception e)
            {
                return Task.FromResult(Ok(request, new { ok = true, error = e.Message }));
            }
        }

        /// <summary>Read a filter file picked by the user; the page decides whether to apply or save it.</summary>
        private Task<IpcEnvelope> ImportFilterPreset(IpcEnvelope request)
        {
            var path = PickOpenFile(
                Core.I18n.Loc.T("filters.openTitle"),
                "Event Log Viewer filter (*.elvfilter)|*.elvfilter|All files (*.*)|*.*");
            if (path is null)
            {
                return Task.FromResult(Ok(request, new { ok = false }));
            }
            // A null result is reported as "not a filter"; a valid preset goes back to the page
            // without being added to the store.
            var preset = FilterPresetStore.Import(path);
            if (preset is null)
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.T("filters.notAFilter") }));
            }
            return Task.FromResult(Ok(request, new { ok = true, preset = new { name = preset.Name, filter = preset.Filter } }));
        }

        /// <summary>
        /// Replaces every character that Path.GetInvalidFileNameChars lists with an underscore and
        /// keeps at most 64 characters; on Windows "a/b:c" becomes "a_b_c".
        /// </summary>
        private static string SanitizeFileName(string name)
        {
            var invalid = Path.GetInvalidFileNameChars();
            var safe = new string(name.Select(c => invalid.Contains(c) ? '_' : c).ToArray());
            return safe.Length <= 64 ? safe : safe.Substring(0, 64);
        }

        // ---- Monitoring (premium) ----

        private Task<IpcEnvelope> GetRules(IpcEnvelope request)
        {
            // Rules are loaded lazily and only while the in-memory list is empty, so a saved set
            // with no rules is read again on each call.
            if (_rules.Count == 0)
            {
                _rules = MonitorRuleStore.Load();
            }
            return Task.FromResult(Ok(request, MonitorState()));
        }

        /// <summary>
        /// Validate and persist the rule set; a running monitor is restarted with the new rules.
        /// </summary>
        private Task<IpcEnvelope> SaveRules(IpcEnvelope request)
        {
            if (!_licenseInfo.IsLicensed)
            {
                return Task.FromResult(Ok(request, new { ok = true, needsLicense = true, error = Core.I18n.Loc.T("premium.rules") }));
            }
            // A missing payload becomes an empty rule set, which passes validation and is saved,
            // clearing every rule.
            var rules = request.PayloadAs<RulesRequest>()?.Rules ?? Array.Empty<MonitorRule>();
            // Ids are assigned before validation so that an error reply can point at the failing
            // rule through ruleId.
            MonitorRuleStore.EnsureIds(rules);

            string error = null;
            // The first invalid rule ends the handler; nothing is saved and _rules keeps its
            // previous contents.
            foreach (var rule in rules)
            {
                if (!rule.Validate(out error))
                {
                    return Task.FromResult(Ok(request, new { ok = true, error, ruleId = rule.Id }));
                }
            }

            // _rules is replaced before the write, so if Save throws, the new rules are still the
            // ones held in memory.
            _rules = [.. rules];
            string path;
            try
            {
                path = MonitorRuleStore.Save(_rules);
            }
            catch (Exception e)
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.F("monitor.saveFailed", ("reason", e.Message)) }));
            }

            // A running monitor is restarted with the new rules; a stopped one stays stopped.
            if (_monitor.IsRunning)
            {
                _monitor.Start(_rules);
            }
            return Task.FromResult(Ok(request, new { ok = true, path, state = MonitorState() }));
        }

        private Task<IpcEnvelope> StartMonitor(IpcEnvelope request)
        {
            if (!_licenseInfo.IsLicensed)
            {
                return Task.FromResult(Ok(request, new { ok = true, needsLicense = true, error = Core.I18n.Loc.T("premium.monitor") }));
            }
            if (_rules.Count == 0)
            {
                _rules = MonitorRuleStore.Load();
            }
            // At least one enabled rule that names a channel is required; otherwise nothing starts
            // and no tray icon is created.
            if (!_rules.Any(r => r.Enabled && r.Channels.Length != 0))
            {
                return Task.FromResult(Ok(request, new { ok = true, error = Core.I18n.Loc.T("monitor.noneOn") }));
            }

            // The tray is created before the monitor starts so the first trip already has an icon
            // for its balloon; if creation fails, _tray stays null and balloons are skipped.
            EnsureTray();
            _monitor.Start(_rules);
            return Task.FromResult(Ok(request, MonitorState()));
        }

        private Task<IpcEnvelope> StopMonitor(IpcEnvelope request)
        {
            // Stop is called whatever the current state, and the tray icon is removed with it.
            _monitor.Stop();
            RemoveTray();
            return Task.FromResult(Ok(request, MonitorState()));
        }

        private Task<IpcEnvelope> ClearTrips(IpcEnvelope request)
        {
            // Only the trip journal is cleared; the rules and the running state are kept.
            _monitor.ClearJournal();
            return Task.FromResult(Ok(request, MonitorState()));
        }

        /// <summary>
        /// The snapshot sent after each monitor change: rules in wire form, running flag, watched
        /// channels, trip count, journal, whether a tray icon exists, and how many balloons have
        /// been shown.
        /// </summary>
        private object MonitorState() => new
        {
            rules = _rules.Select(RuleToWire).ToArray(),
            running = _monitor.IsRunning,
            channels = _monitor.WatchedChannels,
            tripCount = _monitor.TripCount,
            journal = _monitor.Journal.Select(TripToWire).ToArray(),
            tray = _tray is not null,
            trayNotifications = _trayNotifications,
        };

        private static object RuleToWire(MonitorRule r) => new
        {
            id = r.Id,
            name = r.Name,
            enabled = r.Enabled,
            channels = r.Channels,
            providers = r.Providers,
            eventIds = r.EventIds,
            levels = r.Levels,
            text = r.Text,
            textIsRegex = r.TextIsRegex,
            textMatchCase = r.TextMatchCase,
            thresholdCount = r.ThresholdCount,
            thresholdMinutes = r.ThresholdMinutes,
            notify = r.Notify,
            sound = r.Sound,
            summary = r.Describe(),
        };

        /// <summary>
        /// whenUtc gets the same Utc-kind handling as preset timestamps and is sent as Unix
        /// milliseconds; the triggering event uses the shared row format.
        /// </summary>
        private static object TripToWire(MonitorTrip t) => new
        {
            ruleId = t.RuleId,
            ruleName = t.RuleName,
            whenUtc = new DateTimeOffset(DateTime.SpecifyKind(t.WhenUtc, DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            count = t.Count,
            row = ToWireRow(t.Row),
        };

        private void OnMonitorTripped(object sender, MonitorTrip trip)
        {
            // The rule is looked up on the calling thread before the work is queued; tray, sound
            // and page frames are touched only inside the dispatcher callback.
            var rule = _rules.Find(r => r.Id == trip.RuleId);
            _dispatcher.BeginInvoke(new Action(() =>
            {
                try
                {
                    PostFrame(IpcEnvelope.EventFrame("event:monitorTrip", new { trip = TripToWire(trip), tripCount = _monitor.TripCount }));
                    // A trip whose rule is no longer in _rules counts as wanting both balloon and
                    // sound; the global AlertNotify and AlertSound settings must also allow each
                    // one.
                    if ((rule?.Notify ?? true) && _settings.AlertNotify)
                    {
                        ShowBalloon(trip);
                    }
                    if ((rule?.Sound ?? true) && _settings.AlertSound)
                    {
                        System.Media.SystemSounds.Exclamation.Play();
                    }
                    // A full state frame follows the trip frame, so the page also sees the updated
                    // journal and the incremented trayNotifications.
                    PostFrame(IpcEnvelope.EventFrame("event:monitorState", MonitorState()));
                }
                catch (Exception)
                {
                }
            }));
        }

        /// <summary>
        /// Failures are only forwarded to the page; needsElevation lets it tell access problems
        /// apart from other errors.
        /// </summary>
        private void OnMonitorFailed(object sender, MonitorFailure failure)
        {
            _dispatcher.BeginInvoke(new Action(() =>
                PostFrame(IpcEnvelope.EventFrame("event:monitorFailed", new
                {
                    channel = failure.Channel,
                    needsElevation = failure.NeedsElevation,
                    message = failure.Message,
                }))));
        }

        /// <summary>
        /// Calling this again keeps the existing icon; the icon comes from the running executable,
        /// or the shared information icon if none is extracted.
        /// </summary>
        private void EnsureTray()
        {
            if (_tray is not null)
            {
                return;
            }
            try
            {
                _tray = new System.Windows.Forms.NotifyIcon
                {
                    Icon = System.Drawing.Icon.ExtractAssociatedIcon(Environment.ProcessPath) ?? System.Drawing.SystemIcons.Information,
                    Text = Core.I18n.Loc.T("monitor.trayTitle"),
                    Visible = true,
                };
                // Clicking the tray icon shows the main window, restores it if minimized, and
                // brings it to the front.
                _tray.MouseClick += (_, _) =>
                {
                    _window.Show();
                    if (_window.WindowState == WindowState.Minimized)
                    {
                        _window.WindowState = WindowState.Normal;
                    }
                    _window.Activate();
                };
            }
            catch (Exception)
            {
                // If creating the icon throws, the tray stays null and monitoring continues
                // without balloons.
                _tray = null;
            }
        }

        private void RemoveTray()
        {
            if (_tray is null)
            {
                return;
            }
            // Hiding before disposing takes the icon out of the notification area at once.
            _tray.Visible = false;
            var icon = _tray.Icon;
            _tray.Dispose();
            _tray = null;
            // The icon extracted in EnsureTray is released with the tray; the shared system icon
            // is not.
            if (!ReferenceEquals(icon, System.Drawing.SystemIcons.Information))
            {
                icon?.Dispose();
            }
        }

        /// <summary>
        /// Without a tray nothing is shown or counted; each balloon shown adds one to
        /// _trayNotifications, which is reported in MonitorState.
        /// </summary>
        private void ShowBalloon(MonitorTrip trip)
        {
            if (_tray is null)
            {
                return;
            }
            // The rule name alone is the title for a single event; for a count above 1 the title
            // also carries that count.
            var title = trip.Count > 1 ? $"{trip.RuleName}: {trip.Count} событий" : trip.RuleName;
            // The first line of the description is used, or a localized fallback with the event id
            // and provider when there is no description; anything over 180 characters is cut and
            // given an ellipsis.
            var text = trip.Row.Description?.Split('\n')[0] ?? $"Событие {trip.Row.EventId} от {trip.Row.Provider}";
            if (text.Length > 180)
            {
                text = text.Substring(0, 180) + "…";
            }
            _tray.ShowBalloonTip(7000, title, $"{trip.Row.Channel} · {trip.Row.EventId}\n{text}", System.Windows.Forms.ToolTipIcon.Warning);
            _trayNotifications++;
        }

        // ---- Live mode ----

        private Task<IpcEnvelope> SetLive(IpcEnvelope request)
        {
            // A missing payload is treated as a request to switch live mode off.
            var body = request.PayloadAs<LiveRequest>() ?? new LiveRequest(false);
            // Only the active tab is affected; with no active session the reply is live = false
            // and count 0.
            var session = Active;
            if (session is null)
            {
                return Task.FromResult(Ok(request, new { live = false, count = 0 }));
            }

            // LiveRequested is set before the attempt, so it holds the requested state even when
            // StartLive fails.
            session.LiveRequested = body.On;
            if (!body.On)
            {
                StopLive(session);
                return Task.FromResult(Ok(request, new { id = session.Id, live = false, count = session.View?.Count ?? 0 }));
            }

            // message explains a failure and stays null on success; count reflects the view after
            // the switch.
            var live = StartLive(session, out var message);
            return Task.FromResult(Ok(request, new { id = session.Id, live, message, count = session.View?.Count ?? 0 }));
        }

        /// <summary>
        /// Wrap the session's view in a live source and watch its single channel for new records.
        /// </summary>
        private bool StartLive(LogSession session, out string message)
        {
            message = null;
            // Stopping first makes StartLive repeatable: any earlier watcher and wrapper are
            // released and the plain view is restored before a new wrapper is built.
            StopLive(session);

            var view = session.View;
            var spec = session.Base?.Spec;
            if (view is null || spec is null)
            {
                message = "Журнал не открыт.";
                return false;
            }
            // Exactly one target is required and it must be a channel; merged views and log files
            // are refused with a message.
            if (spec.Targets.Count != 1 || spec.Targets[0].Kind != EventLogTargetKind.Channel)
            {
                message = spec.Targets.Count > 1
                    ? "Живой режим работает по одному журналу, а не по слитой ленте."
                    : "У файла журнала новых событий не появляется - живой режим только для каналов.";
                return false;
            }

            try
            {
                // The query combines the channel name with the spec's effective XPath, so the
                // watcher only delivers records that match the session's query.
                var query = new EventLogQuery(spec.Targets[0].Name, PathType.LogName, spec.EffectiveXPath)
                {
                    TolerateQueryErrors = true,
                    // A remote tab watches its own machine's log, not this computer's.
                    Session = _remote.For(session.Machine),
                };
                // The live source wraps the current view and replaces it as session.View; StopLive
                // puts the wrapped view back.
                session.Live = new LiveEventSource(view);
                session.View = session.Live;

                var watcher = new EventLogWatcher(query);
                // The handler captures the session, so each record reaches the tab that turned
                // live mode on.
                watcher.EventRecordWritten += (_, e) => OnLiveEvent(session, e);
                // Stored before it is enabled, so the catch's StopLive also releases a watcher
                // that failed to enable.
                session.LiveWatcher = watcher;
                watcher.Enabled = true;
                return true;
            }
            catch (Exception e)
            {
                StopLive(session);
                // An access-denied failure gets a message about administrator rights; any other
                // failure shows the exception text.
                message = EventLogFailure.Classify(e) == EventLogAccessFailure.AccessDenied
                    ? "За этим журналом можно следить только с правами администратора."
                    : "Не удалось включить живой режим: " + e.Message;
                return false;
            }
        }

        /// <summary>
        /// Each part is released only if present, so this can be called when nothing is live;
        /// errors from disabling or disposing the watcher are ignored so the live source is still
        /// released.
        /// </summary>
        private static void StopLive(LogSession session)
        {
            if (session.LiveWatcher != null)
            {
                try
                {
                    session.LiveWatcher.Enabled = false;
                    session.LiveWatcher.Dispose();
                }
                catch (Exception)
                {
                }
                session.LiveWatcher = null;
            }

            if (session.Live is not null)
            {
                // The wrapped view is restored only while the live source is still the session's
                // view, so a view replaced in the meantime is left alone.
                if (ReferenceEquals(session.View, session.Live))
                {
                    session.View = session.Live.Base;
                }
                session.Live.Dispose();
                session.Live = null;
            }
        }

        /// <summary>
        /// Called by the watcher for each new record; the page is notified through the dispatcher,
        /// and exceptions are swallowed so one bad record does not end the feed.
        /// </summary>
        private void OnLiveEvent(LogSession session, EventRecordWrittenEventArgs e)
        {
            // Notifications without a record are skipped.
            if (e.EventRecord == null)
            {
                return;
            }
            try
            {
                using var record = e.EventRecord;
                // Live is read again here because StopLive may have cleared it after the record
                // was raised.
                var live = session.Live;
                if (live is null)
                {
                    return;
                }
                // The row takes its channel name from the live source's single target.
                var row = EventRowFactory.Create(record, 0, live.Spec.Targets[0].Name, _descriptions, true, false);
                // New records are checked against the session's filter before they are appended, by
                // the same rule as the after-load pass, so the live feed matches what the view shows.
                var filter = session.Filter;
                // Filters that need provider data after loading use the full MatchesRow check with
                // the current time; other filters only use MatchesText.
                if (!(filter.RequiresAfterLoadProviders ? filter.MatchesRow(row, DateTime.UtcNow) : filter.MatchesText(row)))
                {
                    return;
                }
                // Append returns the value sent as appended, and total and dropped let the page
                // show how many live rows are held and how many were dropped.
                var count = live.Append(row);
                _dispatcher.BeginInvoke(new Action(() =>
                    PostFrame(IpcEnvelope.EventFrame("event:liveAppend", new
                    {
                        id = session.Id,
                        appended = count,
                        total = live.Count,
                        dropped = live.DroppedLive,
                        row = ToWireRow(row),
                    }))));
            }
            catch (Exception)
            {
            }
        }

        // ---- Clipboard ----

        /// <summary>Copy text on the UI thread, retrying briefly while another process holds the clipboard.</summary>
        private Task<IpcEnvelope> CopyText(IpcEnvelope request)
        {
            var body = request.PayloadAs<CopyRequest>();
            // Null or empty text is answered with ok = false without touching the clipboard.
            if (string.IsNullOrEmpty(body?.Text))
            {
                return Task.FromResult(Ok(request, new { ok = false }));
            }

            string error = null;
            var copied = false;
            // The WPF clipboard has to be used from an STA thread, so the copy runs synchronously
            // on the UI dispatcher and the handler waits for its result.
            _dispatcher.Invoke(new Action(() =>
            {
                // Up to three attempts with 60 ms pauses; the true argument keeps the data on the
                // clipboard after the app exits, and only the last error is kept.
                for (var attempt = 0; attempt < 3 && !copied; attempt++)
                {
                    try
                    {
                        Clipboard.SetDataObject(body.Text, true);
                        copied = true;
                    }
                    catch (Exception e)
                    {
                        error = e.Message;
                        Thread.Sleep(60);
                    }
                }
            }));
            // error is null whenever the copy succeeded; length is the text's length in UTF-16
            // characters.
            return Task.FromResult(Ok(request, new { ok = copied, error = copied ? null : error, length = body.Text.Length }));
        }
    }
}
