/*
 * Private nested records give each web UI request a typed shape; parameters with default values
 * may be left out of a request.
 */
using System;
using System.Collections.Concurrent;
using System.Security.Principal;
using System.Text.Json;
using System.Windows;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using EventLogViewer.Core.Export;
using EventLogViewer.Core.Presets;

namespace EventLogViewer.App;

/// <summary>
/// Owns the WebView2 host and the JSON request contract between the web UI and the .NET
/// core.
/// </summary>
public sealed partial class UiHost : IDisposable
{
	private sealed record PrintRequest(
		string[] Columns, string Scope, int[]? Indices = null, bool Preview = false,
		string? Subtitle = null);

	private sealed record LogTargetRequest(string Channel, bool Backup);

	/// <summary>
	/// The list here is named Indexes, while PrintRequest names it Indices, so the two requests use
	/// different property names for their index lists.
	/// </summary>
	private sealed record SnapshotRequest(int[]? Indexes, bool WithXml = true);

	private sealed record AnswerRequest(SavedAnswer Answer);

	private sealed record AnswerIdRequest(string Id);

	/// <summary>
	/// Only TaskName, Kind, ReportPath and Format are non-nullable; every other field may be null.
	/// </summary>
	private sealed record ScheduleRequest(
		string TaskName, string Kind, string? Time, string? Day, string[]? Channels,
		string? PresetId, string? XPath, string[]? Columns, string? Last, string ReportPath,
		string Format, string? AnswerId = null);

	/// <summary>
	/// Filter stays a raw JsonElement, so this record does not fix the filter's structure.
	/// </summary>
	private sealed record SavePresetRequest(string Name, JsonElement Filter);

	private sealed record PresetNameRequest(string Name);
}
