/*
 * Turns renderer requests into work for workspaces, network sweeps, per-user file association,
 * drive listing, deep scans of damaged logs, file and folder pickers, browser launch, elevated
 * restart, exit and teardown. Each handler answers with Ok, and most failures come back as ok =
 * true plus an error field rather than a failed envelope. Network sweeps share _scanCancel, and a
 * deep scan stores its token in _deepScanCancel so CancelDeepScan can reach it. A tab's Generation
 * counter lets a finished scan or a late progress report detect that its tab moved on and drop its
 * result. Exit and restart set _exiting before closing, so HidesOnClose lets the window really
 * close.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.License;
using EventLogViewer.Core.Monitoring;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Settings;
using EventLogViewer.Core.Tools;
using Application = System.Windows.Application;
using HorizontalAlignment = System.Windows.HorizontalAlignment;
using MessageBox = System.Windows.MessageBox;
using MediaBrush = System.Windows.Media.Brush;
using MediaBrushes = System.Windows.Media.Brushes;
using MediaColor = System.Windows.Media.Color;
using MediaColors = System.Windows.Media.Colors;
using Window = System.Windows.Window;

namespace EventLogViewer.App;

/// <summary>
/// Bridge between the HTML UI and the engine objects; turns bridge requests into engine calls.
/// Every request is answered with a correlated envelope carrying either data or an error.
/// </summary>
public sealed partial class UiHost : System.IDisposable
{
    // Browse for a file to open on the UI thread.
    private string? PickOpenFile(string title, string filter) => _dispatcher.Invoke(() =>
    {
        // CheckFileExists makes the dialog refuse a typed name that does not exist, so a non-null
        // result named an existing file when it was picked.
        var dialog = new Microsoft.Win32.OpenFileDialog { Title = title, Filter = filter, CheckFileExists = true };
        // ShowDialog returns bool?; only an explicit true counts, so Cancel or closing the dialog
        // gives null, which callers treat as cancelled.
        return dialog.ShowDialog(_window) == true ? dialog.FileName : null;
    });

    // Workspaces — save/open a portable file of an explicit context set.
    private Task<IpcEnvelope> SaveWorkspace(IpcEnvelope request)
    {
        // PayloadAs can yield null; a null payload or null Tabs becomes an empty array and falls
        // into the nothing-to-save reply below.
        var req = request.PayloadAs<WorkspaceRequest>();
        var tabs = req?.Tabs ?? Array.Empty<WorkspaceTab>();
        // An empty tab set is answered as a soft error without showing any dialog.
        if (tabs.Length == 0)
            return Task.FromResult(Ok(request, new { ok = true, error = Loc.T("ws.nothingToSave") }));
        // req cannot be null here because a non-empty tabs array came from it. A blank name gives
        // "workspace.elvws"; otherwise the sanitized name plus ".elvws".
        var suggested = SanitizeFileName(string.IsNullOrWhiteSpace(req!.Name) ? "workspace" : req.Name) + ".elvws";
        // An explicit path skips all prompting; PickSaveFile may also return a free name in the
        // configured export folder without showing a dialog.
        string? path = string.IsNullOrWhiteSpace(req.Path)
            ? PickSaveFile(Loc.T("ws.saveTitle"), "Event Log Viewer workspace (*.elvws)|*.elvws", suggested)
            : req.Path;
        if (path is null)
            return Task.FromResult(Ok(request, new { ok = true })); // cancelled
        try
        {
            // Name falls back to the file name, e.g. "D:\ws\night.elvws" gives "night".
            // ActiveIndex is clamped to the tab range: with 3 tabs, 7 becomes 2 and -1 becomes 0.
            // Columns fall back to the current settings.
            WorkspaceStore.Save(new Workspace
            {
                Name = req.Name ?? System.IO.Path.GetFileNameWithoutExtension(path),
                ActiveIndex = Math.Clamp(req.ActiveIndex, 0, Math.Max(0, tabs.Length - 1)),
                Tabs = tabs,
                Columns = req.Columns ?? _settings.Columns,
            }, path);
            // Recorded only after Save returned, so a failed write never becomes the remembered
            // workspace.
            _settings.LastWorkspace = path;
            try { _settings.Save(); } catch { /* remembering the last workspace is cosmetic */ }
            return Task.FromResult(Ok(request, new { ok = true, path, contexts = tabs.Length }));
        }
        catch (Exception ex) { return Task.FromResult(Ok(request, new { ok = true, error = ex.Message })); }
    }

    private Task<IpcEnvelope> OpenWorkspace(IpcEnvelope request)
    {
        var req = request.PayloadAs<WorkspaceRequest>();
        // Without a path the picker also offers "All files", so any file can be chosen and is then
        // checked by Load.
        string? path = string.IsNullOrWhiteSpace(req?.Path)
            ? PickOpenFile(Loc.T("ws.openTitle"), "Event Log Viewer workspace (*.elvws)|*.elvws|All files (*.*)|*.*")
            : req!.Path;
        if (path is null)
            return Task.FromResult(Ok(request, new { ok = true })); // cancelled
        // A null result from Load is the only signal that the file is not a recognised workspace.
        var ws = WorkspaceStore.Load(path);
        if (ws is null)
            return Task.FromResult(Ok(request, new { ok = true, error = Loc.T("ws.notAWorkspace") }));
        _settings.LastWorkspace = path;
        try { _settings.Save(); } catch { /* remembering the last workspace is cosmetic */ }
        // Tabs and columns go back exactly as stored; the renderer uses them to reopen each
        // context and select activeIndex.
        return Task.FromResult(Ok(request, new
        {
            ok = true, path, name = ws.Name, when = ws.SavedUtc, activeIndex = ws.ActiveIndex, columns = ws.Columns, tabs = ws.Tabs,
        }));
    }

    private async Task<IpcEnvelope> ScanNetwork(IpcEnvelope request)
    {
        // Unlicensed users get needsLicense and no probing at all.
        if (!_licenseInfo.IsLicensed)
            return Ok(request, new { ok = true, needsLicense = true, error = Loc.T("premium.remote") });
        var req = request.PayloadAs<ScanRequest>();

        // The radio dialog sends explicit numbers (From/To or Subnet+Prefix) rather than the range string.
        if (!string.IsNullOrWhiteSpace(req?.From) && !string.IsNullOrWhiteSpace(req?.To))
        {
            // req is non-null here because From and To were read from it; either address failing
            // to parse gives the range-needed message.
            if (!IPAddress.TryParse(req.From, out var from) || !IPAddress.TryParse(req.To, out var to))
                return Ok(request, new { ok = true, error = Loc.T("connect.rangeNeeded") });
            List<IPAddress> ips;
            // RangeBetween reports a bad range with ArgumentException, whose message is shown as
            // is.
            try { ips = NetworkScan.RangeBetween(from, to); }
            catch (ArgumentException ex) { return Ok(request, new { ok = true, error = ex.Message }); }
            return await SweepAsync(request, ips, $"{from} - {to}").ConfigureAwait(true);
        }

        IPAddress subnet;
        int prefix;
        if (!string.IsNullOrWhiteSpace(req?.Subnet) && IPAddress.TryParse(req.Subnet, out var sn))
        {
            subnet = sn;
            // Prefixes from 22 to 32 are accepted, so at most 1024 addresses; anything else, such
            // as 16 or 0, becomes 24.
            prefix = req.Prefix is >= 22 and <= 32 ? req.Prefix : 24;
        }
        else
        {
            (subnet, int local) = NetworkScan.LocalSubnets().FirstOrDefault();
            if (subnet is null)
                return Ok(request, new { ok = true, error = Loc.T("connect.noNetwork") });
            // A /16 local network is swept as a /24, while a /26 stays /26; the larger prefix is
            // always the smaller range.
            prefix = Math.Max(local, 24); // bound the sweep — never more than a /24
        }
        return await SweepAsync(request, NetworkScan.Range(subnet, prefix), $"{subnet}/{prefix}").ConfigureAwait(true);
    }

    private async Task<IpcEnvelope> SweepAsync(IpcEnvelope request, IReadOnlyList<IPAddress> addresses, string what)
    {
        var sw = Stopwatch.StartNew();
        // Starting a sweep cancels any sweep in flight; that earlier call then ends through
        // OperationCanceledException and answers with just ok.
        _scanCancel?.Cancel();
        _scanCancel = new CancellationTokenSource();
        // A local copy keeps this sweep's token even after a later sweep replaces _scanCancel.
        var cts = _scanCancel;
        // Progress<T> posts each report to the synchronization context captured here, so frames
        // are sent from the caller's context, not the probing threads.
        var progress = new Progress<NetworkScanProgress>(p =>
            PostFrame(IpcEnvelope.EventFrame("event:netScanProgress",
                new { probed = p.Probed, total = p.Total, found = p.Found })));
        try
        {
            // ConfigureAwait(true) resumes on the captured context, so the reply is built there.
            IReadOnlyList<NetworkHost> found = await NetworkScan.ScanAsync(addresses,
                true, progress, cts.Token).ConfigureAwait(true);
            sw.Stop();

            // probed is the full range size, not a progress count, so it equals total even when
            // few hosts answer.
            return Ok(request, new
            {
                ok = true,
                subnet = what,
                probed = addresses.Count,
                elapsedMs = sw.ElapsedMilliseconds,
                hosts = found.Select(h => new
                {
                    address = h.Address,
                    name = h.Name,
                    target = h.Target,
                    rpcOpen = h.RpcOpen,
                    smbOpen = h.SmbOpen,
                    replyMs = h.ReplyMs,
                }).ToArray(),
            });
        }
        catch (OperationCanceledException) { return Ok(request, new { ok = true }); }
        catch (Exception ex) { return Ok(request, new { ok = true, error = ex.Message }); }
    }

    // File association (HKCU — per-user, no elevation).
    private Task<IpcEnvelope> FileAssociation(IpcEnvelope request)
    {
        var req = request.PayloadAs<AssociationRequest>();
        try
        {
            // A missing Associate value means a query only: nothing is written and the current
            // state is returned.
            if (req?.Associate is null)
                return Task.FromResult(Ok(request, new { isAssociated = IsAssociated() }));
            if (req.Associate.Value)
                Associate();
            else
                Unassociate();
            // Tells the shell that file associations changed so it refreshes handlers and icons;
            // the IDLIST flag with both item arguments zero is the usual form for this event.
            SHChangeNotify(0x08000000 /*SHCNE_ASSOCCHANGED*/, 0x0000 /*SHCNF_IDLIST*/, 0, 0);
            // State is read back from the registry rather than assumed from the request.
            return Task.FromResult(Ok(request, new { isAssociated = IsAssociated(), targeted = true }));
        }
        catch (Exception ex)
        {
            return Task.FromResult(Ok(request, new { ok = true, error = ex.Message }));
        }
    }

    private Task<IpcEnvelope> CancelDeepScan(IpcEnvelope request)
    {
        // wasRunning tells the renderer whether anything was actually in flight.
        bool wasRunning = _deepScanCancel is { } c && !c.IsCancellationRequested;
        // Cancelling does not null the source, so a second request reports wasRunning as false
        // and cancels nothing; a closed tab has cancelled and disposed its source already.
        if (wasRunning) _deepScanCancel!.Cancel();
        return Task.FromResult(Ok(request, new { wasRunning }));
    }

    /// <summary>
    /// ProcessPath can be null; the fallback assumes the executable sits in the base directory
    /// under that name.
    /// </summary>
    private static string ExePath => Environment.ProcessPath
                                     ?? Path.Combine(AppContext.BaseDirectory, "EventLogViewer.exe");
    private static bool IsAssociated()
    {
        // Reads the default value of the open command key; a missing key gives null and so "not
        // associated".
        using var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Classes\" + ProgId + @"\shell\open\command");
        // A case-insensitive substring match: a command that points at a copy of the program
        // elsewhere does not count as associated.
        return key?.GetValue(null) is string cmd && cmd.Contains(ExePath, StringComparison.OrdinalIgnoreCase);
    }
    private static void Associate()
    {
        var exe = ExePath;

        // CreateSubKey opens the key if it exists, so running Associate again overwrites the same
        // values.
        using (var prog = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Classes\" + ProgId))
        {
            prog.SetValue(null, "Windows event log");
            // ",0" selects the first icon resource in the executable.
            using (var icon = prog.CreateSubKey("DefaultIcon")) { icon.SetValue(null, exe + ",0"); }
            using var cmd = prog.CreateSubKey(@"shell\open\command");
            // Produces a value like "C:\Tools\EventLogViewer.exe" "%1"; the shell replaces %1 with
            // the quoted path of the file being opened.
            cmd.SetValue(null, "\"" + exe + "\" \"%1\"");
        }
        // Only an OpenWithProgids entry is added per extension, a zero-length value of kind None,
        // so the program is offered in Open with rather than written as the extension's default
        // value.
        foreach (var ext in new[] { ".evtx", ".evt" })
        {
            using var owp = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Classes\" + ext + @"\OpenWithProgids");
            owp.SetValue(ProgId, Array.Empty<byte>(), Microsoft.Win32.RegistryValueKind.None);
        }
    }
    private static void Unassociate()
    {
        foreach (var ext in new[] { ".evtx", ".evt" })
        {
            // Opened writable so the value can be deleted; a missing key returns null and the
            // extension is skipped.
            using var owp = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Classes\" + ext + @"\OpenWithProgids", writable: true);
            owp?.DeleteValue(ProgId, throwOnMissingValue: false);
        }
        // Removes the whole ProgId tree, including icon and command; an absent tree is not an
        // error.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(@"Software\Classes\" + ProgId, throwOnMissingSubKey: false);
    }

    // Drives the file-open picker offers, addressed as \\.\<Vol>. Fixed and removable drives only;
    // the caller still needs admin to open \\.\<Vol> raw.
    private Task<IpcEnvelope> ListDrives(IpcEnvelope request)
    {
        var drives = new List<object>();
        foreach (var d in DriveInfo.GetDrives())
        {
            try
            {
                // Network, optical, RAM and unknown drives are skipped.
                if (d.DriveType is not (DriveType.Fixed or DriveType.Removable)) continue;
                // "C:\" becomes "C:", so the path sent is \\.\C:.
                string letter = d.Name.TrimEnd('\\', '/');
                // A ready drive with a label reads like "C: · Data · 476 GB", size in whole GiB by
                // integer division; a drive that is not ready shows only its letter.
                drives.Add(new
                {
                    path = @"\\.\" + letter,
                    label = letter
                            + (d.IsReady && !string.IsNullOrEmpty(d.VolumeLabel) ? " · " + d.VolumeLabel : string.Empty)
                            + (d.IsReady ? $" · {d.TotalSize / (1024L * 1024 * 1024)} GB" : string.Empty),
                });
            }
            catch { }
        }
        // elevated lets the picker warn before the user chooses a raw volume that needs admin.
        return Task.FromResult(Ok(request, new { drives, elevated = IsElevated() }));
    }

    private async Task<IpcEnvelope> DeepScan(IpcEnvelope request)
    {
        // A missing/blank path means "interactive open" — ask here, don't treat it as an error toast.
        var req = request.PayloadAs<DeepScanRequest>();
        // A blank path opens the picker; Cancel gives an empty path and a plain ok reply, with no
        // tab created.
        string path = string.IsNullOrWhiteSpace(req?.Path) ? (PickLogFile() ?? string.Empty) : req!.Path.Trim();
        if (string.IsNullOrWhiteSpace(path))
            return Ok(request, new { ok = true });
        // The query spec targets just this one file or volume path.
        var spec = new EventQuerySpec { Targets = new[] { EventLogTarget.File(path) } };

        var session = NewTab();
        session.Kind = "file"; session.Targets = new[] { path }; session.Filter = EventFilter.None;
        session.Title = Loc.T("deep.titlePrefix") + " · " + System.IO.Path.GetFileName(path.TrimEnd('\\', '/'));
        // Bumping Generation makes any earlier indexing on this tab stale, both for its progress
        // reports and for its completion.
        int generation = ++session.Generation;
        var cancel = new CancellationTokenSource();
        // The same token source is kept on the session and in _deepScanCancel, so closing the tab
        // or CancelDeepScan both stop this scan.
        session.IndexCancel = cancel;
        _deepScanCancel = cancel;
        // Progress is bound to this generation so reports from a superseded scan are dropped.
        var progress = IndexProgress(session, generation);

        var sw = Stopwatch.StartNew();
        try
        {
            // Carving runs off the UI thread; the progress reporter marshals back to the dispatcher itself.
            var opened = await Task.Run(() =>
                EventSourceFactory.DeepScan(spec, progress, null, cancel.Token), cancel.Token)
                .ConfigureAwait(true);
            sw.Stop();

            // If the tab was closed or rescanned meanwhile, no session owns the new source, so it
            // is disposed here.
            if (generation != session.Generation || !_tabs.ContainsKey(session.Id))
            {
                opened.Source.Dispose();
                return Ok(request, new { cancelled = true });
            }

            var recovered = (RecoveredEvtxSource)opened.Source;
            session.Opened = opened;
            var gate = _licenseInfo.IsLicensed ? null : new TrialLimitedSource(recovered, TrialDeepScanRows);
            session.Base = gate ?? opened.Source;
            // View starts as Base with no narrowing, matching the EventFilter.None set on the
            // session.
            session.View = session.Base;
            // indexedRows counts every recovered event, while totalRows and visibleRows use the
            // possibly capped View, so the two differ exactly when the trial cap truncated.
            // suggestOldQuery turns true at 200000 recovered events or more.
            return Ok(request, new
            {
                trialLimited = gate?.IsTruncated ?? false,     // free users see only the first decoded events of a recovered file
                trialLimit = TrialDeepScanRows,
                indexedRows = recovered.Count,
                tabId = session.Id,
                tabs = TabsToWire(),
                title = session.Title,
                path,
                targets = session.Targets,
                kind = "file",
                totalRows = session.View.Count,
                visibleRows = session.View.Count,
                frozen = true,
                elapsedMs = sw.ElapsedMilliseconds,
                route = opened.Route.ToString(),
                debug = true,
                deep = true,
                chunkCount = recovered.ChunksFound,
                sourceIsCorrupt = recovered.IsCorrupt,
                signatures = recovered.Signatures,
                chunksFound = recovered.ChunksFound,
                badChunks = recovered.BadChunks,
                dupes = recovered.DuplicateChunks,
                bytesScanned = recovered.BytesScanned,
                suggestOldQuery = recovered.Count >= 200000,
                suggestOldQueryCap = 200000,
            });
        }
        catch (OperationCanceledException)
        {
            // A cancelled scan removes the tab created for it and replies with ok and no error.
            CloseTab(session.Id);
            return Ok(request, new { ok = true });
        }
        catch (Exception ex)
        {
            CloseTab(session.Id);
            // Access-denied failures become needsElevation with a localized message; any other
            // failure passes its own message.
            bool denied = IsAccessDenied(ex);
            return Ok(request, new
            {
                ok = true,
                needsElevation = denied,
                error = denied ? Loc.T("deep.driveNeedsAdmin") : ex.Message,
            });
        }
    }

    /// <summary>Posts a tab's indexing progress to the page as <c>event:indexProgress</c>.</summary>
    private Progress<EventIndexProgress> IndexProgress(LogSession session, int generation) => new(p =>
    {
        // Ignore a completion from a cancelled earlier scan of this tab.
        if (generation != session.Generation) return;
        // tabId lets the page route progress to the right tab when several scans run.
        PostFrame(IpcEnvelope.EventFrame("event:indexProgress",
            new { tabId = session.Id, indexed = p.Indexed, done = p.Completed, elapsedMs = p.ElapsedMs }));
    });

    private static bool IsAccessDenied(Exception e)
    {
        // Walks the InnerException chain until it ends; the null-forgiving operator only silences
        // nullability checks.
        for (Exception? cur = e; cur is not null; cur = cur.InnerException!)
        {
            if (cur is UnauthorizedAccessException) return true;
            if (cur is EventLogAccessException { NeedsElevation: true }) return true;
            // Win32 error 5 is access denied.
            if (cur is System.ComponentModel.Win32Exception we && we.NativeErrorCode == 5) return true;
            // The low 16 bits of an HRESULT hold the Win32 code, e.g. 0x80070005 & 0xFFFF = 5.
            if (cur is IOException io && (io.HResult & 0xFFFF) == 5) return true;
            // Text checks catch access errors that arrive only as a message inside another
            // exception type.
            if (cur.Message.Contains("os error 5", StringComparison.OrdinalIgnoreCase)) return true;
            if (cur.Message.Contains("Access is denied", StringComparison.OrdinalIgnoreCase)) return true;
        }
        return false;
    }

    // --- Dialogs (renderer-invoked single-value flows: export destination, evtx open, folder pick) ---

    private string? PickSaveFile(string title, string filter, string suggested)
    {
        // A configured export folder wins when it exists.
        var folder = _settings.ExportFolder;
        // The export folder is used only when it is set and currently exists; otherwise the dialog
        // is shown.
        if (!string.IsNullOrWhiteSpace(folder) && System.IO.Directory.Exists(folder))
        {
            var leaf = System.IO.Path.GetFileNameWithoutExtension(suggested);
            var ext = System.IO.Path.GetExtension(suggested);
            var candidate = System.IO.Path.Combine(folder, leaf + ext);
            // If "report.csv" exists, tries "report-2.csv", "report-3.csv" and so on up to
            // "report-999.csv"; i stops at 1000.
            for (int i = 2; System.IO.File.Exists(candidate) && i < 1000; i++)
                candidate = System.IO.Path.Combine(folder, $"{leaf}-{i}{ext}");
            // A free name is returned without any dialog; if all 999 are taken, the dialog below
            // is shown instead.
            if (!System.IO.File.Exists(candidate)) return candidate;
            // Occupied 999 times running — rare; fall through to the dialog rather than overwrite.
        }

        return PickSaveFileDialog(title, filter, suggested);
    }

    private string? PickSaveFileDialog(string title, string filter, string suggested) => _dispatcher.Invoke(() =>
    {
        // OverwritePrompt makes the dialog ask before an existing file is chosen.
        var dialog = new Microsoft.Win32.SaveFileDialog
        {
            Title = title,
            Filter = filter,
            FileName = suggested,
            OverwritePrompt = true,
        };
        return dialog.ShowDialog(_window) == true ? dialog.FileName : null;
    });

    private string? PickLogFile()
    {
        // Unlike the other pickers this one does not go through _dispatcher, so it must run on the
        // thread that owns _window.
        var dialog = new Microsoft.Win32.OpenFileDialog
        {
            Title = "Открыть журнал событий",
            Filter = "Журналы событий (*.evtx;*.evt)|*.evtx;*.evt|Все файлы (*.*)|*.*",
            CheckFileExists = true,
        };
        return dialog.ShowDialog(_window) == true ? dialog.FileName : null;
    }


    private Task<IpcEnvelope> PickFolder(IpcEnvelope request)
    {
        // Folder picking via the file dialog (filename field pre-filled).
        var folder = _dispatcher.Invoke(() =>
        {
            // With CheckFileExists and ValidateNames off, the user can accept the placeholder name
            // in any folder; only the folder part of the result is used.
            var dlg = new Microsoft.Win32.OpenFileDialog
            {
                Title = Loc.T("prefs.pickExportFolder"),
                CheckFileExists = false,
                ValidateNames = false,
                FileName = Loc.T("common.selectFolder"),
            };
            if (!string.IsNullOrWhiteSpace(_settings.ExportFolder)
                && System.IO.Directory.Exists(_settings.ExportFolder))
                dlg.InitialDirectory = _settings.ExportFolder;

            if (dlg.ShowDialog(_window) != true) return null;
            // "D:\Exports\<placeholder>" gives "D:\Exports"; a null or empty result is reported as
            // cancelled.
            return System.IO.Path.GetDirectoryName(dlg.FileName);
        });
        return Task.FromResult(string.IsNullOrEmpty(folder)
            ? Ok(request, new { cancelled = true, path = (string?)null })
            : Ok(request, new { cancelled = false, path = folder }));
    }

    private Task<IpcEnvelope> OpenBuyPage(IpcEnvelope request)
        => OpenInBrowser(request, "https://www.shop.example/order/?id=96");

    /// <summary>Opens a web page in the default browser (the page itself may not leave https://app/).</summary>
    private Task<IpcEnvelope> OpenInBrowser(IpcEnvelope request, string url)
    {
        try
        {
            // UseShellExecute hands the address to the shell's default handler; without it
            // Process.Start would try to run the address as a program.
            Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
            return Task.FromResult(Ok(request, new { opened = true }));
        }
        catch (Exception ex)
        {
            // Failure to launch is reported with opened = false instead of an ok flag.
            return Task.FromResult(Ok(request, new { opened = false, error = ex.Message }));
        }
    }

    // --- Elevation ---

    private static bool IsElevated()
    {
        try
        {
            // The identity is disposed after the check; any failure here counts as not elevated.
            using var id = System.Security.Principal.WindowsIdentity.GetCurrent();
            return new System.Security.Principal.WindowsPrincipal(id)
                .IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator);
        }
        catch { return false; }
    }

    private Task<IpcEnvelope> RestartElevated(IpcEnvelope request)
    {
        var exe = Environment.ProcessPath;
        // This is the one path in this file that answers with a failed envelope rather than an
        // error field.
        if (string.IsNullOrEmpty(exe))
            return Task.FromResult(IpcEnvelope.Fail(request.CorrelationId, "не удалось определить путь к программе"));

        try
        {
            // No argument re-passing: the user reopens the tab in the new instance.
            Process.Start(new ProcessStartInfo(exe) { UseShellExecute = true, Verb = "runas" });
        }
        catch (Exception ex)
        {
            // Declining the UAC prompt makes Process.Start throw, so this instance keeps running
            // and reports restarted = false.
            return Task.FromResult(Ok(request, new { restarted = false, error = ex.Message }));
        }

        // Close after the response leaves — the new UAC-elevated process replaces this one.
        _exiting = true;
        // BeginInvoke queues the close, so the reply is returned before the window goes; _exiting,
        // set just above, makes HidesOnClose false so the close is not turned into a hide.
        _dispatcher.BeginInvoke(() => _window.Close());
        return Task.FromResult(Ok(request, new { restarted = true }));
    }

    private Task<IpcEnvelope> ExitApp(IpcEnvelope request)
    {
        // Respond first, then close on the next dispatcher turn (matches RestartElevated).
        _exiting = true;
        // Same order as RestartElevated: flag first, queue the close, then reply.
        _dispatcher.BeginInvoke(() => _window.Close());
        return Task.FromResult(Ok(request, new { exited = true }));
    }

    /// <summary>
    /// True when closing the window should only hide it: the reader keeps watching when it is
    /// closed and the monitor is running. Exit and the elevated restart still end the program.
    /// </summary>
    public bool HidesOnClose => !_exiting && _settings.KeepWatching && _monitor.IsRunning;

    /// <summary>
    /// Live watching is stopped before the session releases its sources.
    /// </summary>
    private static void CloseSession(LogSession session)
    {
        StopLive(session);
        session.Dispose();
    }

    /// <summary>
    /// Removes a tab and closes its session. If it was the active tab, the tab with the highest
    /// id becomes active, or the default id when none remain.
    /// </summary>
    private void CloseTab(int id)
    {
        // An unknown id removes nothing and closes nothing.
        if (_tabs.Remove(id, out var session)) CloseSession(session);
        // With tabs 1, 4 and 7 left, closing the active tab selects 7; with none left,
        // LastOrDefault gives 0.
        if (_activeTab == id) _activeTab = _tabs.Keys.OrderBy(x => x).LastOrDefault();
    }

    // --- Dispose ---

    public void Dispose()
    {
        // A second Dispose returns at once, so sessions and the monitor are released only once.
        if (_disposed) return;
        _disposed = true;
        // Every session is closed before the map is cleared, so no open source is dropped
        // unreleased.
        foreach (var session in _tabs.Values) CloseSession(session);
        _tabs.Clear();
        _remote.Dispose();
        _report?.Dispose();
        // Handlers are detached before the monitor is disposed so no event reaches this host
        // during teardown.
        _monitor.Tripped -= OnMonitorTripped;
        _monitor.Failed -= OnMonitorFailed;
        _monitor.Dispose();
        RemoveTray();
    }

    /// <summary>
    /// One open context shown as a tab. <see cref="Title"/> is the tab text; <see cref="Kind"/> and
    /// <see cref="Targets"/> hold what re-opening this context needs.
    /// </summary>
    private sealed class LogSession : System.IDisposable
    {
        public required int Id { get; init; }
        public string Title { get; set; } = string.Empty;
        public string Kind { get; set; } = "channel";                   // "channel" | "file" | "remote"
        public string[] Targets { get; set; } = Array.Empty<string>();
        public string? Machine { get; set; }                            // null = local; otherwise the remote host
        public string? PresetXPath { get; set; }
        public IEventSource? Base { get; set; }
        public IEventSource? View { get; set; }                         // narrowing over Base
        public LiveEventSource? Live { get; set; }
        public System.Diagnostics.Eventing.Reader.EventLogWatcher? LiveWatcher { get; set; }
        public bool LiveRequested { get; set; }
        public OpenedEventSource? Opened { get; set; }
        /// <summary>
        /// Incremented per scan; work carrying an older value is discarded when it finishes or
        /// reports.
        /// </summary>
        public int Generation { get; set; }
        /// <summary>
        /// Token for the tab's indexing or deep scan; Dispose cancels and releases it.
        /// </summary>
        public CancellationTokenSource? IndexCancel { get; set; }
        public CancellationTokenSource? ScanCancel { get; set; }
        public EventFilter Filter { get; set; } = EventFilter.None;

        public void Dispose()
        {
            // Cancel first, then release the sources.
            IndexCancel?.Cancel(); IndexCancel?.Dispose(); IndexCancel = null;
            // Cancelled and released in the same way as IndexCancel.
            ScanCancel?.Cancel(); ScanCancel?.Dispose(); ScanCancel = null;
            // View only narrows Base, so it is dropped without Dispose; Base is released below.
            View = null;
            Live?.Dispose(); Live = null;
            Base?.Dispose(); Base = null;
            // Opened is only cleared here; the source it carried is released through Base.
            Opened = null;
        }
    }

    private sealed partial record TreeRequest(bool IncludeEmpty, bool IncludeAnalytic, bool Rescan = false);
}
