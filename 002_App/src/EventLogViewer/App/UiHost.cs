/*
 * Hosts a WebView2 window that serves a local web UI from a "web" folder next to the executable
 * and answers its requests over a JSON message channel. Incoming web messages are parsed as
 * envelopes and routed by command name in DispatchAsync to handler methods. The result, or an
 * error, goes back with the same correlation id through PostFrame, which hops onto the dispatcher
 * thread when needed. Open logs are held as tab sessions in a dictionary keyed by increasing ids,
 * with one active tab whose base and filtered sources feed the tab state sent to the UI. Filter
 * payloads are validated into EventFilter objects, and text or provider conditions run as a
 * cancellable background scan that reports progress as event frames. InitializeAsync must run
 * first, because PostFrame drops every frame until it sets the initialized flag.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.License;
using EventLogViewer.Core.Presets;
using EventLogViewer.Core.Reference;
using EventLogViewer.Core.Monitoring;
using EventLogViewer.Core.Settings;
/// <summary>
/// Оркестратор окна на WebView2. Наружу торчит один entry‑point
/// <c>https://app/index.html</c>. Все остальные команды и события едут по каналу
/// <c>ui.*</c> внутри одного WebView2.
/// </summary>
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Forms;
using EventLogViewer.Core;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using MessageBox     = System.Windows.MessageBox;
using MessageBoxImage = System.Windows.MessageBoxImage;
using Application   = System.Windows.Application;
using FormsImage    = System.Drawing.Image;
using FormsBitmap   = System.Drawing.Bitmap;
using System.Windows.Threading;
namespace EventLogViewer.App;
public sealed partial class UiHost : IDisposable
{
    private readonly Window _window;
    private readonly WebView2 _web;
    private readonly Dispatcher _dispatcher;
    private readonly string _webRoot;
    /// <summary>
    /// Id of the active tab; ids start at 1, so 0 means no tab has been opened yet and Active
    /// yields null.
    /// </summary>
    private int _activeTab;
    /// <summary>
    /// Shares the process-wide description cache with the tabs; its Tripped and Failed events are
    /// wired in the constructor.
    /// </summary>
    private readonly EventMonitor _monitor;
    private NotifyIcon? _tray;
    private int _trayNotifications;

    private bool _initialized;
    private bool _disposed;
    private bool _exiting;
    private LicenseInfo _licenseInfo;
    private const int PdfRowLimit = 5000;
    private const int FreeExportRowLimit = 20;
    private const int TrialDeepScanRows = 10;
    private ReportView? _report;
    /// <summary>
    /// Static copy of the reference loaded in InitializeAsync, readable without a UiHost instance.
    /// </summary>
    private static EventReference? _sharedReference;
    private CancellationTokenSource? _scanCancel;
    private const string ProgId = "PelroDex.EventLogViewer.evtx";
    private CancellationTokenSource? _deepScanCancel;
    /// <summary>
    /// Win32 call returning the system OEM code page.
    /// </summary>
    [DllImport("kernel32.dll", EntryPoint = "GetOEMCP")]
    private static extern uint GetOEMCP();

    /// <summary>
    /// Win32 shell call that tells the shell something in the system changed.
    /// </summary>
    [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
    private static extern void SHChangeNotify(int eventId, uint flags, nint item1, nint item2);
    // ── UI state ─────────────────────────────────────

    private LogSession? Active => _tabs.TryGetValue(_activeTab, out var t) ? t : null;
    /// <summary>
    /// Base is the unfiltered source of the active tab and View is what the grid shows; with no
    /// filter they are the same object, and the tab state uses that reference test to report
    /// "filtered".
    /// </summary>
    private IEventSource? ActiveBase => Active?.Base;
    private IEventSource? ActiveView => Active?.View;

    // Descriptions live for the process, not the tab.
    private readonly DescriptionCache _descriptions = new(8192);
    /// <summary>
    /// All open tabs, keyed by LogSession.Id.
    /// </summary>
    private readonly Dictionary<int, LogSession> _tabs = new();
    /// <summary>
    /// Only ever incremented, so a closed tab's id is never handed out again.
    /// </summary>
    private int _nextTabId = 1;

    private List<MonitorRule> _rules = new();
    /// <summary>
    /// Empty until Bootstrap or a rescanning RefreshTree enumerates the channels; the tree is
    /// always built from this cached list.
    /// </summary>
    private IReadOnlyList<ChannelInfo> _channels = Array.Empty<ChannelInfo>();
    private PresetCatalog _presets = PresetCatalog.Empty;
    private EventReference _reference = EventReference.Empty;
    /// <summary>
    /// Keys compare ignoring case, so "SRV01" and "srv01" hit the same entry.
    /// </summary>
    private readonly Dictionary<string, IReadOnlyList<ChannelInfo>> _remoteChannels
        = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Replaced by the stored settings in InitializeAsync.
    /// </summary>
    private UserSettings _settings = new();
    private readonly LocalizationService _i18n = new();
    private readonly RemoteSessions _remote = new();
    private readonly LicenseModule _license = new();
    // ── Startup ──────────────────────────────────────

    public UiHost(Window window, WebView2 web, Dispatcher dispatcher)
    {
        _window = window;
        _web = web;
        _dispatcher = dispatcher;
        _webRoot = ResolveWebRoot();
        _monitor = new EventMonitor(_descriptions);
        // Subscribed here so monitor events reach the host from the moment it exists.
        _monitor.Tripped += OnMonitorTripped;
        _monitor.Failed += OnMonitorFailed;
    }

    private static string ResolveWebRoot()
        => Path.Combine(AppContext.BaseDirectory, "web");

    public async Task InitializeAsync()
    {
        // Per-user folder for the browser profile; CreateDirectory does nothing if it already
        // exists.
        var userData = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "PelroDex", "EventLogViewer", "WebView2");
        Directory.CreateDirectory(userData);

        // Passing null as the browser folder uses the installed WebView2 runtime; the profile goes
        // to the folder created above.
        await _web.EnsureCoreWebView2Async(await CoreWebView2Environment.CreateAsync(null, userData));
        var core = _web.CoreWebView2;

        core.SetVirtualHostNameToFolderMapping("app", _webRoot,
            CoreWebView2HostResourceAccessKind.Allow);

        // These switches hide browser chrome, zoom, dev tools, context menus and browser shortcuts
        // so the page behaves like an app window.
        core.Settings.IsStatusBarEnabled = false;
        core.Settings.IsZoomControlEnabled = false;
        core.Settings.AreDevToolsEnabled = false;
        core.Settings.AreDefaultContextMenusEnabled = false;
        core.Settings.AreBrowserAcceleratorKeysEnabled = false;

        // Subscribed before navigation so no message from the page can be missed.
        core.WebMessageReceived += OnWebMessageReceived;
        core.NavigationStarting += (_, args) =>
        {
            // Cancels any navigation that leaves the virtual host, for example a link to an
            // outside site.
            if (!args.Uri.StartsWith("https://app/", StringComparison.OrdinalIgnoreCase))
                args.Cancel = true;
        };
        // Popup windows are swallowed and downloads cancelled, keeping everything inside this one
        // view.
        core.NewWindowRequested += (_, args) => args.Handled = true;
        core.DownloadStarting += (_, args) => args.Cancel = true;

        _presets = PresetCatalog.Load();
        _settings = UserSettings.Load();
        // The incremented count is persisted by the Save call below.
        _settings.LaunchCount++;

        _i18n.LoadEmbedded();
        _i18n.LoadFromFolder(Path.Combine(AppContext.BaseDirectory, "locales"));
        // Makes this service the global one before any localized text is produced.
        Loc.Service = _i18n;
        // Falls back to the system language when no language is stored or the stored one is not
        // available.
        if (string.IsNullOrEmpty(_settings.Language) || !_i18n.SetLanguage(_settings.Language))
            _i18n.SetSystemLanguage();

        // Loaded after the language is settled, so the reference comes in the chosen language.
        _reference = EventReference.Load(null, _i18n.CurrentLanguage);
        RefreshLicense();
        // A failed save is ignored so startup still continues.
        try { _settings.Save(); } catch { }
        _sharedReference = _reference;
        _rules = MonitorRuleStore.Load();

        // Set just before navigating; PostFrame sends nothing until this is true.
        _initialized = true;
        core.Navigate("https://app/index.html");
    }

    /// <summary>
    /// async void because it is an event handler, so every exception is caught inside rather than
    /// escaping.
    /// </summary>
    private async void OnWebMessageReceived(object? sender, CoreWebView2WebMessageReceivedEventArgs e)
    {
        IpcEnvelope? request;
        // A message that cannot be parsed is dropped with no reply.
        try { request = IpcEnvelope.Deserialize(e.TryGetWebMessageAsString()); }
        catch (Exception) { return; }
        // Only requests are answered; other envelope kinds are ignored.
        if (request is null || request.Kind != IpcKind.Request) return;

        try
        {
            // ConfigureAwait(true) resumes on the UI thread, where the handlers touch window
            // state.
            var response = await DispatchAsync(request).ConfigureAwait(true);
            PostFrame(response);
        }
        catch (EventLogAccessException dex)
        {
            // Access errors go back as a normal response carrying denied=true instead of a
            // failure, so the UI can explain the cause and offer elevation; a channel suggestion
            // is computed only when elevation would help.
            PostFrame(IpcEnvelope.Response(request.CorrelationId, new
            {
                denied     = true,
                reason     = dex.Failure.ToString(),
                elevatable = dex.NeedsElevation,
                target     = dex.Target,
                suggest    = dex.NeedsElevation ? SuggestChannelFor(dex.Target) : null,
                hint       = EventLogViewer.Core.EventLog.EventLogFailure.Describe(dex)
            }));
        }
        catch (Exception exception)
        {
            // Any other exception becomes a failure frame carrying its message.
            PostFrame(IpcEnvelope.Fail(request.CorrelationId, exception.Message));
        }
    }

    private static string? SuggestChannelFor(string target)
    {
        // A failing suggestion yields null so the access-denied reply is still sent.
        try { return WinevtLogPath.SuggestChannel(target, session: null); }
        catch (Exception) { return null; }
    }

    private void PostFrame(IpcEnvelope frame)
    {
        // Frames are dropped before initialization and after disposal.
        if (!_initialized || _disposed) return;
        var json = frame.Serialize();
        // Posts directly on the dispatcher thread, otherwise queues the post there; the null check
        // covers a core that no longer exists.
        if (_dispatcher.CheckAccess())
            _web.CoreWebView2?.PostWebMessageAsString(json);
        else
            _dispatcher.BeginInvoke(() => _web.CoreWebView2?.PostWebMessageAsString(json));
    }

    /// <summary>
    /// Maps each ui.* command name to its handler; an unknown name produces a failure frame that
    /// quotes the command.
    /// </summary>
    private Task<IpcEnvelope> DispatchAsync(IpcEnvelope request) => request.Command switch
    {
        "ui.getBootstrap"    => Bootstrap(request),
        "ui.refreshTree"     => RefreshTree(request),
        "ui.openTarget"      => OpenTarget(request),
        "ui.activateTab"     => ActivateTab(request),
        "ui.closeTab"        => CloseTabCommand(request),
        "ui.getWindow"       => GetWindow(request),
        "ui.getRow"          => GetRow(request),
        "ui.getHistogram"    => GetHistogram(request),
        "ui.checkFilter"     => CheckFilter(request),
        "ui.setFilter"       => SetFilter(request),
        "ui.find"            => Find(request),
        "ui.countMatches"    => CountMatches(request),
        "ui.getProviders"    => GetProviders(request),
        "ui.connectMachine"  => ConnectMachine(request),
        "ui.disconnectMachine"=> DisconnectMachine(request),
        "ui.getSettings"     => Task.FromResult(Ok(request, SettingsToWire())),
        "ui.saveSettings"    => SaveSettings(request),
        "ui.applyKey"        => ApplyKey(request),
        "ui.getTimeZones"    => GetTimeZones(request),
        "ui.getSummary"      => GetSummary(request),
        "ui.getReference"    => GetReference(request),
        "ui.lookupOnline"    => LookupOnline(request),
        "ui.saveAnswer"      => SaveAnswer(request),
        "ui.deleteAnswer"    => DeleteAnswer(request),
        "ui.exportAnswer"    => ExportAnswer(request),
        "ui.importAnswer"    => ImportAnswer(request),
        "ui.previewSchedule" => PreviewSchedule(request),
        "ui.createSchedule"  => CreateSchedule(request),
        "ui.deleteSchedule"  => DeleteSchedule(request),
        "ui.pickReportPath"  => PickReportPath(request),
        "ui.getFilterPresets"    => GetFilterPresets(request),
        "ui.saveFilterPreset"    => SaveFilterPreset(request),
        "ui.deleteFilterPreset"  => DeleteFilterPreset(request),
        "ui.exportFilterPreset"  => ExportFilterPreset(request),
        "ui.importFilterPreset"  => ImportFilterPreset(request),
        "ui.copyText"        => CopyText(request),
        "ui.getRules"        => GetRules(request),
        "ui.saveRules"       => SaveRules(request),
        "ui.startMonitor"    => StartMonitor(request),
        "ui.stopMonitor"     => StopMonitor(request),
        "ui.clearTrips"      => ClearTrips(request),
        "ui.setLive"         => SetLive(request),
        "ui.pickLogFile"     => Task.FromResult(IpcEnvelope.Response(request.CorrelationId, new { path = PickLogFile() })),
        "ui.listDrives"      => ListDrives(request),
        "ui.fileAssociation" => FileAssociation(request),
        "ui.scanNetwork"     => ScanNetwork(request),
        "ui.saveWorkspace"   => SaveWorkspace(request),
        "ui.openWorkspace"   => OpenWorkspace(request),
        "ui.deepScan"        => DeepScan(request),
        "ui.cancelDeepScan"  => CancelDeepScan(request),
        "ui.export"          => Export(request),
        "ui.testSql"         => TestSql(request),
        "ui.print"           => Print(request),
        "ui.saveSnapshot"    => SaveSnapshot(request),
        "ui.saveLogAs"       => SaveLogAs(request),
        "ui.clearLog"        => ClearLog(request),
        "ui.logProperties"   => LogProperties(request),
        "ui.pickFolder"      => PickFolder(request),
        "ui.openBuyPage"     => OpenBuyPage(request),
        "ui.restartElevated" => RestartElevated(request),
        "ui.exitApp"         => ExitApp(request),
        _ => Task.FromResult(IpcEnvelope.Fail(request.CorrelationId, "неизвестная команда: " + request.Command)),
    };

    private static IpcEnvelope Ok(IpcEnvelope request, object payload)
        => IpcEnvelope.Response(request.CorrelationId, payload);

    /// <summary>
    /// Each bootstrap enumerates the channels again and refreshes the cached list.
    /// </summary>
    private async Task<IpcEnvelope> Bootstrap(IpcEnvelope request)
    {
        // The enumeration is synchronous inside the catalog, so it goes
        // off the UI thread.
        _channels = await Task.Run(() => ChannelCatalog.Enumerate()).ConfigureAwait(true);

        return Ok(request, new
        {
            appVersion = typeof(UiHost).Assembly.GetName().Version?.ToString(3) ?? "1.0.0",
            buildStamp = BuildInfo.Stamp(typeof(UiHost).Assembly),
            isElevated = IsElevated(),
            recoveryAvailable = EventLogViewer.Core.EventLog.RecoveredEvtxSource.IsAvailable(null),
            tree = SerializeTree(ChannelCatalog.BuildTree(_channels)),
            presets = _presets.ForUi(),
            answers = AnswersToWire(),
            monitor = MonitorState(),
            settings = SettingsToWire(),
            language = _i18n.CurrentLanguage,
            languages = _i18n.AvailableLanguages.OrderBy(x => x, StringComparer.OrdinalIgnoreCase).ToArray(),
            catalog = _i18n.CurrentCatalog(),
            licensePrefix = "ELV3-",
            startupPath = App.StartupPaths.Count > 0 ? App.StartupPaths[0] : null
        });
    }

    private async Task<IpcEnvelope> RefreshTree(IpcEnvelope request)
    {
        // A missing payload means no rescan and no empty or analytic channels in the tree.
        var body = request.PayloadAs<TreeRequest>() ?? new TreeRequest(false, false, false);
        // Without Rescan the tree is rebuilt from the cached channel list, so it only changes in
        // its include options.
        if (body.Rescan)
        {
            _channels = await Task.Run(() => ChannelCatalog.Enumerate()).ConfigureAwait(true);
        }
        return Ok(request, new { tree = SerializeTree(ChannelCatalog.BuildTree(_channels, body.IncludeEmpty, body.IncludeAnalytic)) });
    }

    /// <summary>
    /// Recurses into the children, producing the same nested shape as the channel tree.
    /// </summary>
    private static object[] SerializeTree(IEnumerable<ChannelNode> nodes)
        => nodes.Select(n => new
        {
            title       = n.Title,
            channel     = n.ChannelName,
            count       = n.RecordCount,
            denied      = n.AccessDenied,
            children    = SerializeTree(n.Children),
        }).ToArray();

    /// <summary>
    /// Convenience overload for callers that do not need the name of the failing field.
    /// </summary>
    private static bool TryBuildFilter(
        FilterRequest? body, out EventFilter filter, out string? error)
        => TryBuildFilter(body, out filter, out error, out _);

    private static bool TryBuildFilter(
        FilterRequest? body,
        out EventFilter filter,
        out string? error,
        out string? badField)
    {
        // Every out value is set up front; a null body counts as success with EventFilter.None.
        filter = EventFilter.None; error = null; badField = null;
        if (body is null) return true;
        // Event ids are checked first; badField names the UI field that holds the error.
        if (!EventIdCondition.TryParse(body.EventIds, out var ids, out error))
        {
            badField = "eventIds";
            return false;
        }
        // A regex is validated only when text is present and flagged as a regex; plain text is
        // never rejected.
        if (!string.IsNullOrEmpty(body.Text) && body.TextIsRegex &&
            !TextMatcher.TryValidate(body.Text!, out error))
        {
            badField = "text";
            return false;
        }

        // Null lists become empty arrays, LastMs of 0 or below becomes null (no window), and data
        // pairs with a blank name or empty value are dropped.
        filter = new EventFilter
        {
            Levels = body.Levels ?? Array.Empty<int>(),
            Providers = body.Providers ?? Array.Empty<string>(),
            ExcludeLevels = body.ExcludeLevels ?? Array.Empty<int>(),
            ExcludeProviders = body.ExcludeProviders ?? Array.Empty<string>(),
            Computers = body.Computers ?? Array.Empty<string>(),
            Users = body.Users ?? Array.Empty<string>(),
            AuditSuccess = body.AuditSuccess, AuditFailure = body.AuditFailure,
            EventIds = ids, Range = body.Range,
            LastMilliseconds = body.LastMs is > 0 ? body.LastMs : null,
            FromUtc = FromUnix(body.FromUtc), ToUtc = FromUnix(body.ToUtc),
            Text = new TextQuery(body.Text, body.TextIsRegex, body.TextMatchCase),
            TextExclude = body.TextExclude,
            Data = (body.Data ?? Array.Empty<DataPair>())
                .Where(d => !string.IsNullOrWhiteSpace(d.Name) && !string.IsNullOrEmpty(d.Value))
                .Select(d => new EventDataCondition(d.Name!, d.Value!))
                .ToArray()
        };
        return true;
    }

    /// <summary>
    /// Reads a persisted filter back into a live one, degrading to "no filter"
    /// on anything that does not parse.
    /// </summary>
    internal static EventFilter FilterFromJson(JsonElement filter)
    {
        // An absent or null filter means no filter at all.
        if (filter.ValueKind is JsonValueKind.Undefined or JsonValueKind.Null)
            return EventFilter.None;
        try
        {
            // A filter that deserializes but fails validation also degrades to EventFilter.None;
            // only JsonException is caught, so other exceptions still propagate.
            return TryBuildFilter(
                filter.Deserialize<FilterRequest>(IpcEnvelope.JsonOptions),
                out var parsed, out _)
                ? parsed
                : EventFilter.None;
        }
        catch (JsonException) { return EventFilter.None; }
    }

    /// <summary>
    /// Milliseconds since the Unix epoch in UTC, e.g. 0 becomes 1970-01-01 00:00 UTC; null stays
    /// null.
    /// </summary>
    private static DateTime? FromUnix(long? ms)
        => ms is { } v ? DateTimeOffset.FromUnixTimeMilliseconds(v).UtcDateTime : null;

    /// <summary>
    /// Registers a new empty session and makes it the active tab at once.
    /// </summary>
    private LogSession NewTab()
    {
        var session = new LogSession { Id = _nextTabId++ };
        _tabs[session.Id] = session;
        _activeTab = session.Id;
        return session;
    }

    /// <summary>
    /// Ordered by id, which is the order in which the tabs were opened.
    /// </summary>
    private object[] TabsToWire()
        => _tabs.Values.OrderBy(t => t.Id).Select(t => (object)new
        {
            // count is the number of rows after filtering, total the number in the unfiltered
            // source, and 0 when none is loaded.
            id       = t.Id,
            title    = t.Title,
            kind     = t.Kind,
            targets  = t.Targets,
            multi    = t.Targets.Length > 1,
            machine  = t.Machine,
            live     = t.Live is not null,
            count    = t.View?.Count ?? 0,
            total    = t.Base?.Count ?? 0,
            filtered = t.View is not null && !ReferenceEquals(t.View, t.Base),
            active   = t.Id == _activeTab,
        }).ToArray();

    private Task<IpcEnvelope> ActivateTab(IpcEnvelope request)
    {
        var body = request.PayloadAs<TabRequest>();
        // An unknown or missing id leaves the active tab unchanged, but the current state is still
        // returned.
        if (body is not null && _tabs.ContainsKey(body.Id))
            _activeTab = body.Id;
        return Task.FromResult(Ok(request, TabState()));
    }

    private Task<IpcEnvelope> CloseTabCommand(IpcEnvelope request)
    {
        // Without a payload the active tab is the one closed.
        var id = request.PayloadAs<TabRequest>()?.Id ?? _activeTab;
        CloseTab(id);
        return Task.FromResult(Ok(request, TabState()));
    }

    private object TabState()
    {
        // With no view, indexComplete reports true so the UI does not wait for indexing.
        var session = Active;
        return new
        {
            activeTab     = _activeTab,
            tabs          = TabsToWire(),
            title         = session?.Title,
            kind          = session?.Kind,
            targets       = session?.Targets ?? Array.Empty<string>(),
            multi         = (session?.Targets.Length ?? 0) > 1,
            live          = session?.Live is not null,
            count         = session?.View?.Count ?? 0,
            total         = session?.Base?.Count ?? 0,
            filtered      = session?.View is not null && !ReferenceEquals(session.View, session.Base),
            indexComplete = session?.View?.IndexComplete ?? true,
        };
    }

    /// <summary>
    /// The after-load scan is needed for text queries, for provider conditions that need it, and
    /// for recovered sources whenever any filter is set.
    /// </summary>
    private static bool NeedsAfterLoad(IEventSource source, EventFilter filter)
        => filter.HasText || filter.RequiresAfterLoadProviders || (source.IsRecovered && !filter.IsEmpty);

    private FilteredEventSource ApplyAfterLoad(
        LogSession session, IEventSource source, EventFilter filter, int generation, CancellationToken cancel)
    {
        // Progress raises its callback through the synchronization context captured here, so build
        // it on the UI thread.
        var progress = new Progress<TextScanProgress>(p =>
        {
            // A scan started for an older filter generation stops reporting once the session moves
            // on.
            if (generation != session.Generation) return;
            PostFrame(IpcEnvelope.EventFrame("event:scanProgress", new
            {
                tab       = session.Id,
                scanned   = p.Scanned,
                matched   = p.Matched,
                total     = p.Total,
                elapsedMs = p.ElapsedMs,
                completed = p.Completed,
            }));
        });
        // Recovered sources always get provider resolution, as do filters that require it.
        var resolveProviders = source.IsRecovered || filter.RequiresAfterLoadProviders;
        var matches = EventTextScan.Select(source, filter, resolveProviders, progress, cancel);
        // Wraps the source with the matching rows; a missing text query becomes an empty string.
        return new FilteredEventSource(source, matches, filter.Text.Text ?? string.Empty);
    }
}
