using System.Text;
using EventLogViewer.Core.Scheduling;
using Xunit;

namespace EventLogViewer.Core.Tests.Scheduling;

public class ScheduledTaskCommandTests
{
    // Splits a command line as Windows does (CommandLineToArgvW rules).
    private static List<string> SplitWindows(string line)
    {
        var args = new List<string>();
        var current = new StringBuilder();
        bool quoted = false, any = false;
        for (int i = 0; i < line.Length; i++)
        {
            char c = line[i];
            if (c == '\\')
            {
                int n = 0;
                while (i + n < line.Length && line[i + n] == '\\') n++;
                bool beforeQuote = i + n < line.Length && line[i + n] == '"';
                current.Append('\\', beforeQuote ? n / 2 : n);
                // An odd run escapes the quote; an even run leaves it to open or close quoting.
                i += beforeQuote && n % 2 == 1 ? n : n - 1;
                if (beforeQuote && n % 2 == 1) current.Append('"');
                any = true;
                continue;
            }
            if (c == '"') { quoted = !quoted; any = true; }
            else if (c == ' ' && !quoted) { if (any) args.Add(current.ToString()); current.Clear(); any = false; }
            else { current.Append(c); any = true; }
        }
        if (any) args.Add(current.ToString());
        return args;
    }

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

        Assert.Equal(new[]
        {
            @"C:\Program Files\ELV\EventLogViewer.exe", "/export", "System,Application",
            "--xpath", "*[EventData[Data[@Name='Q'] = \"a b\"]]", "--columns", "Level,EventId",
            "--last", "7d", "--to", @"C:\Reports\weekly report.csv", "--format", "csv",
        }, SplitWindows(command));
        Assert.False(ScheduledTaskCommand.IsTaskRunTooLong(command));
    }

    [Fact]
    public void AnAnswerOrPresetBringsItsOwnLogsAndAnUnreadableSpanIsLeftOut()
    {
        var answer = SplitWindows(ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
        {
            ExePath = @"C:\elv\EventLogViewer.exe", Channels = new[] { "Microsoft-Windows-TaskScheduler/Operational" },
            AnswerId = "a1", Last = "all", ReportPath = @"C:\r\out.html", Format = "html",
        }));
        Assert.Equal(new[] { @"C:\elv\EventLogViewer.exe", "/export", "--answer", "a1", "--to", @"C:\r\out.html", "--format", "html" }, answer);

        var preset = ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
            { ExePath = "x.exe", PresetId = "logons", XPath = "*", Last = "24h", ReportPath = new string('r', 300) });
        Assert.Equal(new[] { "x.exe", "/export", "--preset", "logons", "--last", "24h", "--to" }, SplitWindows(preset).Take(7));
        Assert.True(ScheduledTaskCommand.IsTaskRunTooLong(preset));
    }

    [Fact]
    public void SchtasksArgumentsCreateOrReplaceTheTask()
    {
        var weekly = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest
        {
            TaskName = "Security: weekly/report", Command = "\"x.exe\" /export Security --to r.csv",
            Kind = ScheduleKind.Weekly, Time = new TimeOnly(7, 5), Day = DayOfWeek.Friday, HighestPrivileges = true,
        });
        Assert.Equal(new[] { "/Create", "/TN", "Security weekly report", "/TR", "\"x.exe\" /export Security --to r.csv",
            "/SC", "WEEKLY", "/D", "FRI", "/ST", "07:05", "/RL", "HIGHEST", "/F" }, weekly);

        var daily = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest { TaskName = "d", Command = "c", Kind = ScheduleKind.Daily, Time = new TimeOnly(23, 0) });
        Assert.Equal(new[] { "/Create", "/TN", "d", "/TR", "c", "/SC", "DAILY", "/ST", "23:00", "/F" }, daily);
        var logon = ScheduledTaskCommand.BuildCreateArguments(new ScheduledTaskRequest { TaskName = "l", Command = "c", Kind = ScheduleKind.OnLogon });
        Assert.Equal(new[] { "/Create", "/TN", "l", "/TR", "c", "/SC", "ONLOGON", "/F" }, logon);

        Assert.Equal(new[] { "/Delete", "/TN", "a b", "/F" }, ScheduledTaskCommand.BuildDeleteArguments("a|b"));
        Assert.Equal(ScheduledTaskCommand.DefaultTaskName, ScheduledTaskCommand.SanitizeTaskName(" <>| "));
    }
}
