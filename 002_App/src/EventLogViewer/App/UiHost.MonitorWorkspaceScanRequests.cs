/*
 * Declares private immutable record types nested in UiHost, each bundling the values of one kind
 * of request, such as monitor rules, a workspace, a scan or text to copy.
 */
using EventLogViewer.Core.Monitoring;
using EventLogViewer.Core.Settings;

namespace EventLogViewer.App;

public sealed partial class UiHost : IDisposable
{
    private sealed record RulesRequest(MonitorRule[] Rules);
    private sealed record WorkspaceRequest(string Name, int ActiveIndex, WorkspaceTab[] Tabs, string[] Columns, string Path);
    private sealed record ScanRequest(string Subnet, int Prefix, string From, string To);
    /// <summary>
    /// Associate is nullable, so a request can carry true, false or no value.
    /// </summary>
    private sealed record AssociationRequest(bool? Associate);
    private sealed record DeepScanRequest(string Path);
    private sealed record LiveRequest(bool On);
    private sealed record CopyRequest(string Text);
}
