/*
 * Declares the immutable positional records that UiHost uses as request payloads for settings,
 * key, summary, lookup and export operations. Every SettingsRequest member is nullable and
 * defaults to null, so one can be built from any subset of values. ExportRequest can carry a
 * nested SqlRequest.
 */
using System.IO;
using System.Text.Json;
using System.Text.Json.Nodes;
using EventLogViewer.Core;
using EventLogViewer.Core.Settings;
using Microsoft.Web.WebView2.Core;

namespace EventLogViewer.App;

public sealed partial class UiHost : IDisposable
{
    /// <summary>
    /// Ayarlar isteği.
    /// </summary>
    private sealed record SettingsRequest(
        bool? DarkTheme = null,
        int? UiScale = null,
        bool? ShowEmptyLogs = null,
        bool? ShowAnalyticLogs = null,
        string[]? Columns = null,
        ColorRule[]? ColorRules = null,
        string? TimeZoneId = null,
        string? Language = null,
        SqlTarget? Sql = null,
        string? Startup = null,
        int? RowHeight = null,
        string? DefaultRange = null,
        bool? ShortenNames = null,
        bool? AlertNotify = null,
        bool? AlertSound = null,
        bool? KeepWatching = null,
        string? ExportFolder = null,
        CustomColumnSetting[]? CustomColumns = null);
    private sealed record KeyRequest(string Key, string Email);
    /// <summary>
    /// A SummaryRequest built from By alone gets Top 40 and a null ByColumn.
    /// </summary>
    private sealed record SummaryRequest(string By, int Top = 40, string? ByColumn = null);
    private sealed record LookupRequest(string Where, int EventId, string Provider);
    /// <summary>
    /// Path, Confirmed and Sql have defaults, so an export request built without them has no path,
    /// is unconfirmed and has no SQL settings.
    /// </summary>
    private sealed record ExportRequest(string Format, string[] Columns, string Scope, int[] Indices, string Subtitle, string? Path = null, bool Confirmed = false, SqlRequest? Sql = null);
    /// <summary>
    /// WindowsAuth, User and Password sit side by side, and the record does not enforce which of
    /// them applies.
    /// </summary>
    private sealed record SqlRequest(string Server, string Database, string Table, bool WindowsAuth, string User, string Password, bool Truncate);
}
