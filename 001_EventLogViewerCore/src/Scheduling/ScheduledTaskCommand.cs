using System.Globalization;
using System.Text;

namespace EventLogViewer.Core.Scheduling;

/// <summary>How often a scheduled export runs.</summary>
public enum ScheduleKind
{
    /// <summary>Every day at the start time.</summary>
    Daily,
    /// <summary>Once a week, on the weekday at the start time.</summary>
    Weekly,
    /// <summary>Whenever a user logs on.</summary>
    OnLogon
}

/// <summary>What a scheduled run exports: the parts of the program's own <c>/export</c> command.</summary>
public sealed class ScheduledExport
{
    /// <summary>The program the task starts.</summary>
    public string ExePath { get; init; } = string.Empty;

    /// <summary>The logs to export; not written when a preset or an answer names its own.</summary>
    public string[] Channels { get; init; } = Array.Empty<string>();

    /// <summary>A ready-made analysis (<c>--preset</c>).</summary>
    public string? PresetId { get; init; }

    /// <summary>A saved answer (<c>--answer</c>), which keeps the command short.</summary>
    public string? AnswerId { get; init; }

    /// <summary>An extra XPath condition (<c>--xpath</c>).</summary>
    public string? XPath { get; init; }

    /// <summary>Export column names (<c>--columns</c>).</summary>
    public string[] Columns { get; init; } = Array.Empty<string>();

    /// <summary>The time span, "24h", "7d", "90m" or a range key such as "last7d" (<c>--last</c>).</summary>
    public string? Last { get; init; }

    /// <summary>The report file (<c>--to</c>).</summary>
    public string ReportPath { get; init; } = string.Empty;

    /// <summary>csv, html, xlsx or txt (<c>--format</c>).</summary>
    public string? Format { get; init; }
}

/// <summary>A task for <c>schtasks.exe /Create</c>.</summary>
public sealed class ScheduledTaskRequest
{
    /// <summary>The task name as the reader typed it; sanitized when the arguments are built.</summary>
    public string TaskName { get; init; } = string.Empty;

    /// <summary>The command line the task runs (<c>/TR</c>).</summary>
    public string Command { get; init; } = string.Empty;

    /// <summary>How often the task runs.</summary>
    public ScheduleKind Kind { get; init; }

    /// <summary>The start time for daily and weekly tasks.</summary>
    public TimeOnly Time { get; init; }

    /// <summary>The weekday for weekly tasks.</summary>
    public DayOfWeek Day { get; init; }

    /// <summary>Run with highest privileges, which the Security log needs.</summary>
    public bool HighestPrivileges { get; init; }
}

/// <summary>Builds the command a scheduled export runs and the <c>schtasks.exe</c> arguments around it.</summary>
public static class ScheduledTaskCommand
{
    /// <summary>The longest <c>/TR</c> the Task Scheduler keeps whole.</summary>
    private const int MaxTaskRunLength = 261;

    /// <summary>The name used when the reader gave none.</summary>
    public const string DefaultTaskName = "Event Log Viewer export";

    /// <summary>
    /// The program's <c>/export</c> command line for <paramref name="export"/>, quoted by the
    /// rules Windows uses to split a command line into arguments.
    /// </summary>
    public static string BuildExportCommand(ScheduledExport export)
    {
        var command = new StringBuilder();
        command.Append(Quote(export.ExePath, always: true)).Append(" /export");
        if (!string.IsNullOrWhiteSpace(export.PresetId))
            Add(command, "--preset", export.PresetId);
        else if (!string.IsNullOrWhiteSpace(export.AnswerId))
            Add(command, "--answer", export.AnswerId);
        else if (export.Channels.Length > 0)
            // A preset or an answer brings its own logs, given there without the file-path guess
            // the positional log goes through, so the logs are written only without them.
            command.Append(' ').Append(Quote(string.Join(",", export.Channels)));
        if (!string.IsNullOrWhiteSpace(export.XPath) && export.XPath.Trim() != "*")
            Add(command, "--xpath", export.XPath.Trim());
        var columns = export.Columns.Where(c => !string.IsNullOrWhiteSpace(c)).Select(c => c.Trim()).ToArray();
        if (columns.Length > 0)
            Add(command, "--columns", string.Join(",", columns));
        if (Span(export.Last) is { } last)
            Add(command, "--last", last);
        Add(command, "--to", export.ReportPath);
        if (!string.IsNullOrWhiteSpace(export.Format))
            Add(command, "--format", export.Format.Trim().ToLowerInvariant());
        return command.ToString();
    }

    /// <summary>True when the Task Scheduler would cut <paramref name="command"/> short.</summary>
    public static bool IsTaskRunTooLong(string command) => command.Length > MaxTaskRunLength;

    /// <summary>
    /// A name the Task Scheduler accepts: the characters it forbids become spaces, and a blank
    /// name becomes <see cref="DefaultTaskName"/>.
    /// </summary>
    public static string SanitizeTaskName(string? name)
    {
        if (string.IsNullOrWhiteSpace(name)) return DefaultTaskName;
        var clean = new string(name.Select(c => "<>:/\\|\"?*".Contains(c) || char.IsControl(c) ? ' ' : c).ToArray());
        clean = string.Join(' ', clean.Split(' ', StringSplitOptions.RemoveEmptyEntries));
        return clean.Length == 0 ? DefaultTaskName : clean;
    }

    /// <summary>The arguments for <c>schtasks.exe</c> that create the task, or replace one of the same name.</summary>
    public static IReadOnlyList<string> BuildCreateArguments(ScheduledTaskRequest task)
    {
        var args = new List<string> { "/Create", "/TN", SanitizeTaskName(task.TaskName), "/TR", task.Command };
        switch (task.Kind)
        {
            case ScheduleKind.Weekly:
                args.AddRange(new[] { "/SC", "WEEKLY", "/D", task.Day.ToString()[..3].ToUpperInvariant(), "/ST", StartTime(task.Time) });
                break;
            case ScheduleKind.OnLogon:
                args.AddRange(new[] { "/SC", "ONLOGON" });
                break;
            default:
                args.AddRange(new[] { "/SC", "DAILY", "/ST", StartTime(task.Time) });
                break;
        }
        if (task.HighestPrivileges) args.AddRange(new[] { "/RL", "HIGHEST" });
        args.Add("/F");
        return args;
    }

    /// <summary>The arguments for <c>schtasks.exe</c> that delete the task named <paramref name="name"/>.</summary>
    public static IReadOnlyList<string> BuildDeleteArguments(string name) =>
        new[] { "/Delete", "/TN", SanitizeTaskName(name), "/F" };

    private static string StartTime(TimeOnly time) => time.ToString("HH:mm", CultureInfo.InvariantCulture);

    /// <summary>
    /// The span as the command line reads it: the page's range keys ("last24h") lose their
    /// prefix; anything else without digits (such as "all") means no limit.
    /// </summary>
    private static string? Span(string? last)
    {
        if (string.IsNullOrWhiteSpace(last)) return null;
        string value = last.Trim().ToLowerInvariant();
        if (value.StartsWith("last", StringComparison.Ordinal)) value = value[4..];
        return value.Length > 0 && char.IsDigit(value[0]) ? value : null;
    }

    private static void Add(StringBuilder command, string name, string value) =>
        command.Append(' ').Append(name).Append(' ').Append(Quote(value));

    /// <summary>
    /// Quotes <paramref name="value"/> when it holds a space or a quote (or always), doubling the
    /// backslashes before a quote as the Windows argument splitter expects.
    /// </summary>
    private static string Quote(string value, bool always = false)
    {
        if (!always && value.Length > 0 && !value.Any(c => c is ' ' or '\t' or '"')) return value;
        var quoted = new StringBuilder("\"");
        int backslashes = 0;
        foreach (char c in value)
        {
            if (c == '\\') { backslashes++; continue; }
            quoted.Append('\\', c == '"' ? backslashes * 2 + 1 : backslashes).Append(c);
            backslashes = 0;
        }
        return quoted.Append('\\', backslashes * 2).Append('"').ToString();
    }
}
