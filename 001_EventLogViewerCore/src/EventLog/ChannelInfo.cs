using System;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using System.Linq;
using System.Threading;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// One event log channel, as the channel tree sees it: a name, how big it
/// is, and whether the machine let us read it.
/// </summary>
/// <param name="RecordCount">
/// Records reported by <c>GetLogInformation</c>, or -1 when the channel is
/// disabled or its information could not be read.
/// </param>
public sealed record ChannelInfo(
    string Name,
    long RecordCount,
    long SizeBytes,
    DateTime? LastWriteUtc,
    bool AccessDenied,
    EventLogType LogType = EventLogType.Administrative,
    bool IsEnabled = true)
{
    /// <summary>Readable with zero records.</summary>
    public bool IsKnownEmpty => !AccessDenied && RecordCount == 0;

    /// <summary>Analytic or Debug channel.</summary>
    public bool IsAnalyticOrDebug =>
        LogType is EventLogType.Analytical or EventLogType.Debug;

    /// <summary>Disabled, readable and without records.</summary>
    public bool IsDormant => !IsEnabled && !AccessDenied && RecordCount <= 0;
}

/// <summary>
/// A node in the channel tree: a grouping node, or a leaf for a real channel.
/// </summary>
public sealed class ChannelNode
{
    public required string Title { get; init; }

    /// <summary>The real <see cref="ChannelInfo.Name"/>, for leaves - null on a grouping node.</summary>
    public string? ChannelName { get; init; }

    public long RecordCount { get; set; }

    public bool AccessDenied { get; set; }

    public bool IsChannel => ChannelName is not null;

    public List<ChannelNode> Children { get; } = new();
}

/// <summary>
/// Enumerates the channels this machine actually has, and groups them for
/// the channel tree.
/// </summary>
public static class ChannelCatalog
{
    /// <summary>
    /// The channels always placed under <see cref="WindowsLogsGroup"/>, in
    /// the order they are shown there.
    /// </summary>
    public static readonly string[] WindowsLogs =
    {
        "Application",
        "Security",
        "Setup",
        "System",
        "ForwardedEvents"
    };

    /// <summary>Group node title for the channels in <see cref="WindowsLogs"/>.</summary>
    public static string WindowsLogsGroup => Loc.T("tree.windowsLogs");

    /// <summary>Group node title for every other channel.</summary>
    public static string ServiceLogsGroup => Loc.T("tree.serviceLogs");

    /// <summary>
    /// One <see cref="ChannelInfo"/> per channel on the machine, sorted by
    /// name. Access denied is reported on the record, not thrown.
    /// </summary>
    public static IReadOnlyList<ChannelInfo> Enumerate(
        EventLogSession? session = null,
        CancellationToken cancel = default)
    {
        // Defaults to the local machine's session.
        session ??= EventLogSession.GlobalSession;

        var names = session.GetLogNames().ToList();
        // Sorted case-insensitively so the tree and any caller see a stable order.
        names.Sort(StringComparer.OrdinalIgnoreCase);

        var result = new List<ChannelInfo>(names.Count);
        foreach (var name in names)
        {
            // Checked once per channel; a single slow Describe call is not interrupted.
            cancel.ThrowIfCancellationRequested();
            result.Add(Describe(session, name));
        }

        return result;
    }

    public static ChannelInfo Describe(EventLogSession session, string name)
    {
        var logType = EventLogType.Administrative;
        var enabled = true;
        // The defaults (Administrative, enabled) stand whenever the configuration cannot be
        // opened, and the size read is then still attempted.
        try
        {
            using var config = new EventLogConfiguration(name, session);
            logType = config.LogType;
            enabled = config.IsEnabled;
        }
        catch (Exception)
        {
            // Unreadable configuration - keep defaults.
        }

        // Disabled channels still appear in the tree; their size is not read.
        if (!enabled)
            return new ChannelInfo(name, -1, -1, null, AccessDenied: false, logType, enabled);

        // A failure here is reported on the record rather than thrown, so one unreadable channel
        // does not stop the enumeration.
        try
        {
            var info = session.GetLogInformation(name, PathType.LogName);
            return new ChannelInfo(
                Name: name,
                RecordCount: info.RecordCount ?? -1,
                SizeBytes: info.FileSize ?? -1,
                LastWriteUtc: info.LastWriteTime?.ToUniversalTime(),
                AccessDenied: false,
                LogType: logType,
                IsEnabled: enabled);
        }
        catch (Exception ex)
        {
            // Only a classified access-denied error sets the flag; any other failure gives -1
            // counts with AccessDenied false.
            var denied = EventLogFailure.Classify(ex) == EventLogAccessFailure.AccessDenied;
            return new ChannelInfo(
                Name: name,
                RecordCount: -1,
                SizeBytes: -1,
                LastWriteUtc: null,
                AccessDenied: denied,
                LogType: logType);
        }
    }

    /// <summary>
    /// Group the full Enumerate output for display.
    ///
    /// <para><c>includeEmpty</c>: known-empty and dormant channels outside
    /// <see cref="WindowsLogs"/> are left out unless asked for. Access-denied
    /// channels keep their leaf.</para>
    ///
    /// <para><c>includeAnalyticDebug</c>: Analytic/Debug channels are left out
    /// unless asked for; when included they are shown even when empty.</para>
    /// </summary>
    public static List<ChannelNode> BuildTree(
        IEnumerable<ChannelInfo> channels,
        bool includeEmpty = false,
        bool includeAnalyticDebug = false)
    {
        var windowsLogs = new ChannelNode { Title = WindowsLogsGroup };
        var serviceLogs = new ChannelNode { Title = ServiceLogsGroup };

        foreach (var ch in channels)
        {
            // These channels are always shown, whatever their type, size or enabled state, and the
            // filters below never apply to them.
            if (Array.Exists(WindowsLogs, w => string.Equals(w, ch.Name, StringComparison.OrdinalIgnoreCase)))
            {
                windowsLogs.Children.Add(Leaf(ch));
                continue;
            }

            if (!includeAnalyticDebug && ch.IsAnalyticOrDebug)
                continue;

            // Known-empty and dormant channels are controlled by includeEmpty.
            if (!includeEmpty && !ch.IsAnalyticOrDebug && (ch.IsKnownEmpty || ch.IsDormant))
                continue;

            Insert(serviceLogs, SplitChannelName(ch.Name), 0, ch);
        }

        // Windows Logs in the order of WindowsLogs, not enumeration order.
        windowsLogs.Children.Sort(
            (a, b) => Array.IndexOf(WindowsLogs, a.Title).CompareTo(Array.IndexOf(WindowsLogs, b.Title)));

        SortRecursive(serviceLogs);
        // Run after sorting; the totals are summed only into grouping nodes, and a leaf keeps its
        // own count, -1 included.
        Recount(windowsLogs);
        Recount(serviceLogs);

        var result = new List<ChannelNode>();
        if (windowsLogs.Children.Count > 0) result.Add(windowsLogs);
        if (serviceLogs.Children.Count > 0) result.Add(serviceLogs);
        return result;
    }

    /// <summary>
    /// Turn a real channel name into its display path in the tree.
    /// </summary>
    /// <example>
    /// <code>SplitChannelName("Microsoft-Windows-Diagnostics-Performance/Operational")
    ///   => [Microsoft, Windows, Diagnostics-Performance, Operational]</code>
    /// </example>
    public static string[] SplitChannelName(string name)
    {
        var slash = name.IndexOf('/');
        var head = slash >= 0 ? name[..slash] : name;
        var leaf = slash >= 0 ? name[(slash + 1)..] : null;

        List<string> parts;
        if (head.StartsWith(MicrosoftWindowsPrefix, StringComparison.OrdinalIgnoreCase))
        {
            // The Windows prefix is tested first because it also starts with the shorter Microsoft
            // prefix.
            parts = new List<string>(3) { "Microsoft", "Windows", head[MicrosoftWindowsPrefix.Length..] };
        }
        else if (head.StartsWith(MicrosoftPrefix, StringComparison.OrdinalIgnoreCase))
        {
            parts = new List<string>(2) { "Microsoft", head[MicrosoftPrefix.Length..] };
        }
        else
        {
            parts = new List<string>(1) { head };
        }

        // A trailing slash gives an empty leaf and adds nothing.
        if (!string.IsNullOrEmpty(leaf)) parts.Add(leaf);
        parts.RemoveAll(string.IsNullOrWhiteSpace);
        // Falls back to the whole name when every part was blank, for example "/" alone, so a path
        // is never empty.
        return parts.Count > 0 ? parts.ToArray() : new[] { name };
    }

    private const string MicrosoftWindowsPrefix = "Microsoft-Windows-";
    private const string MicrosoftPrefix = "Microsoft-";

    private static ChannelNode Leaf(ChannelInfo ch) => new()
    {
        Title = ch.Name,
        ChannelName = ch.Name,
        RecordCount = ch.RecordCount,
        AccessDenied = ch.AccessDenied
    };

    private static void Insert(ChannelNode parent, string[] path, int depth, ChannelInfo ch)
    {
        var title = path[depth];
        var last = depth == path.Length - 1;

        // A folder and a channel with the same title stay separate nodes, so "A/B" and a channel
        // named "A" do not merge. A second channel with the same path is dropped, because the
        // first leaf is found and kept.
        var existing = parent.Children.Find(c =>
            string.Equals(c.Title, title, StringComparison.OrdinalIgnoreCase) && (last ? c.IsChannel : !c.IsChannel));

        if (existing is null)
        {
            existing = last
                ? new ChannelNode { Title = title, ChannelName = ch.Name, RecordCount = ch.RecordCount, AccessDenied = ch.AccessDenied }
                : new ChannelNode { Title = title };
            parent.Children.Add(existing);
        }

        if (last) return;
        Insert(existing, path, depth + 1, ch);
    }

    private static void SortRecursive(ChannelNode node)
    {
        // Folders before leaves, each alphabetical.
        node.Children.Sort((a, b) =>
            a.IsChannel == b.IsChannel
                ? string.Compare(a.Title, b.Title, StringComparison.OrdinalIgnoreCase)
                : a.IsChannel ? 1 : -1);
        foreach (var c in node.Children) SortRecursive(c);
    }

    private static long Recount(ChannelNode node)
    {
        // An unknown count (-1) adds nothing to the parent totals.
        if (node.IsChannel) return Math.Max(node.RecordCount, 0);
        long total = 0;
        foreach (var c in node.Children) total += Recount(c);
        node.RecordCount = total;
        return total;
    }

    /// <summary>
    /// <see cref="Enumerate"/> with a stopwatch around it - how long the
    /// enumeration takes on this machine.
    /// </summary>
    public static (IReadOnlyList<ChannelInfo> Channels, long ElapsedMilliseconds) EnumerateTimed(
        EventLogSession? session = null,
        CancellationToken cancel = default)
    {
        var sw = System.Diagnostics.Stopwatch.StartNew();
        var channels = Enumerate(session, cancel);
        sw.Stop();
        return (channels, sw.ElapsedMilliseconds);
    }
}
