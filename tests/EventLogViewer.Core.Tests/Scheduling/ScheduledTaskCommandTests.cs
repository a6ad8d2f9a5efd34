/*
 * Checks the command line a scheduled export runs and the schtasks arguments that create or delete
 * its task. Each built command is split with Windows command-line rules, so the tests see the
 * arguments as the program would receive them. The tests also cover which options are dropped when
 * an answer or preset supplies its own logs, how task names are sanitised, and the length check on
 * the command a task runs.
 */
using EventLogViewer.Core.Scheduling;
using Xunit;

namespace EventLogViewer.Core.Tests.Scheduling;

public class ScheduledTaskCommandTests
{
    [Fact]
    public void TheExportCommandSplitsIntoTheArgumentsTheCommandLineReads()
    {
        var command = ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
        {
            ExePath = @"C:\Program Files\ELV\EventLogViewer.exe",
            Channels = new[] { "System", "Application" },
            XPath = "*[EventData[Data[@Name='Q'] = \"a b\"]]",
            Columns = new[] { "Level", "EventId" },
            Last = "last7d",
            ReportPath = @"C:\Reports\weekly report.csv",
            Format = "CSV",
        });

        // The space-containing exe and report paths and the quoted XPath each survive as one
        // argument; channels and columns are comma-joined, "last7d" becomes "7d" and the format is
        // lowercased.
        Assert.Equal(new[]
        {
            @"C:\Program Files\ELV\EventLogViewer.exe", "/export", "System,Application",
            "--xpath", "*[EventData[Data[@Name='Q'] = \"a b\"]]", "--columns", "Level,EventId",
            "--last", "7d", "--to", @"C:\Reports\weekly report.csv", "--format", "csv",
        }, TestHelpers.SplitWindows(command));
        Assert.False(ScheduledTaskCommand.IsTaskRunTooLong(command));
    }

    [Fact]
    public void AnAnswerOrPresetBringsItsOwnLogsAndAnUnreadableSpanIsLeftOut()
    {
        // With an AnswerId the channels are omitted, and Last "all" adds no --last at all.
        var answer = TestHelpers.SplitWindows(ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
        {
            ExePath = @"C:\elv\EventLogViewer.exe", Channels = new[] { "Microsoft-Windows-TaskScheduler/Operational" },
            AnswerId = "a1", Last = "all", ReportPath = @"C:\r\out.html", Format = "html",
        }));
        Assert.Equal(new[] { @"C:\elv\EventLogViewer.exe", "/export", "--answer", "a1", "--to", @"C:\r\out.html", "--format", "html" }, answer);

        var preset = ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
            { ExePath = "x.exe", PresetId = "logons", XPath = "*", Last = "24h", ReportPath = new string('r', 300) });
        // A preset drops the XPath as well; only the first seven arguments are checked because the
        // 300-character report path follows.
        Assert.Equal(new[] { "x.exe", "/export", "--preset", "logons", "--last", "24h", "--to" }, TestHelpers.SplitWindows(preset).Take(7));
        // That long report path pushes the command over the accepted length.
        Assert.True(ScheduledTaskCommand.IsTaskRunTooLong(preset));
    }

    [Fact]
    public void SchtasksArgumentsCreateOrReplaceTheTask()
    {
        // The ':' and '/' in the task name are removed and the words end up single-spaced.
        var weekly = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest
        {
            TaskName = "Security: weekly/report", Command = "\"x.exe\" /export Security --to r.csv",
            Kind = ScheduleKind.Weekly, Time = new TimeOnly(7, 5), Day = DayOfWeek.Friday, HighestPrivileges = true,
        });
        // Weekly adds /D with a three-letter uppercase day, the time is written as HH:mm,
        // HighestPrivileges adds /RL HIGHEST, and /F lets schtasks replace an existing task.
        Assert.Equal(new[] { "/Create", "/TN", "Security weekly report", "/TR", "\"x.exe\" /export Security --to r.csv",
            "/SC", "WEEKLY", "/D", "FRI", "/ST", "07:05", "/RL", "HIGHEST", "/F" }, weekly);

        var daily = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest { TaskName = "d", Command = "c", Kind = ScheduleKind.Daily, Time = new TimeOnly(23, 0) });
        // Daily has no /D, and without HighestPrivileges there is no /RL.
        Assert.Equal(new[] { "/Create", "/TN", "d", "/TR", "c", "/SC", "DAILY", "/ST", "23:00", "/F" }, daily);
        var logon = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest { TaskName = "l", Command = "c", Kind = ScheduleKind.OnLogon });
        // OnLogon carries no start time.
        Assert.Equal(new[] { "/Create", "/TN", "l", "/TR", "c", "/SC", "ONLOGON", "/F" }, logon);

        // Delete sanitises the name too, so '|' becomes a space.
        Assert.Equal(new[] { "/Delete", "/TN", "a b", "/F" }, ScheduledTaskCommand.BuildDeleteArguments("a|b"));
        // A name made only of invalid characters and spaces falls back to the default task name.
        Assert.Equal(ScheduledTaskCommand.DefaultTaskName, ScheduledTaskCommand.SanitizeTaskName(" <>| "));
    }
}
