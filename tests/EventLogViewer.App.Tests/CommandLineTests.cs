using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using EventLogViewer.Core.Scheduling;
using EventLogViewer.Core.Tests;
using Xunit;

namespace EventLogViewer.App.Tests;

/// <summary>
/// The command line as its users run it: the README's <c>dotnet exec --runtimeconfig …</c> over
/// a fresh copy of the stand-in's seed channels, with an empty settings folder (so unlicensed),
/// reading the written file back.
/// </summary>
public sealed class CommandLineTests : IDisposable
{
    /// <summary>
    /// Both paths come from assembly metadata attributes. Single throws when a key is missing or
    /// repeated, and that fails the type's initialization, so every test in the class fails.
    /// </summary>
    private static readonly string ProgramDll = Metadata("ProgramDll");
    private static readonly string RuntimeConfig = Metadata("CliRuntimeConfig");
    /// <summary>
    /// xUnit makes a new instance for each test, so each test has its own store and output folder
    /// and cannot see files written by another test.
    /// </summary>
    private readonly string _root = Directory.CreateTempSubdirectory("elv-cli-").FullName;
    private string Store => Path.Combine(_root, "store");
    private string Config => Path.Combine(_root, "config");
    /// <summary>
    /// Config is passed to the child as both XDG_CONFIG_HOME and APPDATA, so an answers file
    /// written at this path is the one the program loads.
    /// </summary>
    private string AnswersFile => Path.Combine(Config, "PelroDex", "EventLogViewer", "answers.json");

    public CommandLineTests()
    {
        // Copying the seed, instead of pointing the store at it, keeps the clear and export tests
        // from changing the files beside the program. Keeping each file's relative path keeps
        // per-machine sub-folders in the same layout.
        var seed = Path.Combine(Path.GetDirectoryName(ProgramDll)!, "eventlog-seed");
        foreach (var file in Directory.GetFiles(seed, "*", SearchOption.AllDirectories))
        {
            var copy = Path.Combine(Store, Path.GetRelativePath(seed, file));
            Directory.CreateDirectory(Path.GetDirectoryName(copy)!);
            File.Copy(file, copy);
        }
        Directory.CreateDirectory(Path.Combine(_root, "out"));
        // Runs after the copy, so it replaces any Recent.xml that the seed holds.
        WriteRecentChannel();
    }

    public void Dispose() => Directory.Delete(_root, true);

    private static string Metadata(string key) => typeof(CommandLineTests).Assembly
        .GetCustomAttributes<AssemblyMetadataAttribute>().Single(a => a.Key == key).Value!;

    private sealed record Result(int Exit, string Out, string Err)
    {
        /// <summary>
        /// Reads N from the first line of output shaped "N events -&gt; ...". When no line matches,
        /// the group value is empty and int.Parse throws, so a missing summary fails the test
        /// instead of reading as zero.
        /// </summary>
        public int Events => int.Parse(Regex.Match(Out, @"^(\d+) events ->", RegexOptions.Multiline).Groups[1].Value);
    }

    private Result Cli(params string[] args)
    {
        // Falls back to the dotnet found on PATH when DOTNET_HOST_PATH is not set.
        var start = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        };
        foreach (var arg in new[] { "exec", "--runtimeconfig", RuntimeConfig, ProgramDll }.Concat(args))
            start.ArgumentList.Add(arg);
        // This is the variable Store.Root reads, so the child uses the copied store and not the
        // seed beside the program.
        start.Environment["ELV_EVENTLOG_STORE"] = Store;
        // The per-user folder (settings with the licence, saved answers) is ApplicationData.
        start.Environment["XDG_CONFIG_HOME"] = Config;
        start.Environment["APPDATA"] = Config;
        using var process = Process.Start(start)!;
        // Standard error is drained asynchronously while standard output is read to the end. This
        // keeps the child from blocking on a full error pipe while the test waits for its output.
        // Both streams are read before WaitForExit.
        var err = process.StandardError.ReadToEndAsync();
        var output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        return new Result(process.ExitCode, output, err.Result);
    }

    private string Out(string name) => Path.Combine(_root, "out", name);

    /// <summary>
    /// Some report writers start the file with a BOM, which would otherwise break the header
    /// comparison.
    /// </summary>
    private static string FirstLine(string path) => File.ReadLines(path).First().TrimStart('\uFEFF');

    /// <summary>
    /// A channel "Recent" with ages relative to now, so the --last cases do not depend on the
    /// date: ids 100-104 aged 30 min, 100 min, 5 h, 3 d and 10 d.
    /// </summary>
    private void WriteRecentChannel()
    {
        // Record ids are given in array order, so EventRecordID 1 is event 104, the oldest. The
        // level-2 events are 102 and 100.
        var events = new (int Id, int Level, string Provider, TimeSpan Age, string Text)[]
        {
            (104, 4, "Alpha", TimeSpan.FromDays(10), "cpu busy"),
            (103, 4, "Beta", TimeSpan.FromDays(3), "disk slow"),
            (102, 2, "Alpha", TimeSpan.FromHours(5), "net down"),
            (101, 3, "Beta", TimeSpan.FromMinutes(100), "disk full"),
            (100, 2, "Alpha", TimeSpan.FromMinutes(30), "disk ok"),
        };
        var xml = new StringBuilder("<Events xmlns=\"http://schemas.microsoft.com/win/2004/08/events/event\">\n");
        int record = 1;
        foreach (var e in events)
            xml.Append($"<Event><System><Provider Name=\"{e.Provider}\"/><EventID>{e.Id}</EventID><Level>{e.Level}</Level>")
               .Append($"<TimeCreated SystemTime=\"{DateTime.UtcNow - e.Age:yyyy-MM-ddTHH:mm:ss.fffffffZ}\"/>")
               .Append($"<EventRecordID>{record++}</EventRecordID><Channel>Recent</Channel><Computer>PC1</Computer></System>")
               .Append($"<RenderingInfo Culture=\"en-US\"><Message>{e.Text}</Message></RenderingInfo></Event>\n");
        File.WriteAllText(Path.Combine(Store, "Recent.xml"), xml.Append("</Events>").ToString());
    }

    // ----- one test per job ----------------------------------------------------------------

    [Fact]
    public void C1_UsagePrintsTheVerbsAndPresetIdsAndExitsTwo()
    {
        var run = Cli("/?");
        Assert.Equal(2, run.Exit);
        Assert.Contains("/export <log|file> --to <path>", run.Out);
        Assert.Contains("ids: failed-logons", run.Out);
        Assert.Contains("Exit codes: 0 done, 1 failed, 2 arguments not understood.", run.Out);
    }

    [Fact]
    public void C2_ExportsSeveralChannelsCappedAtTheTrialRows()
    {
        // The two channels together hold more than 20 events. The unlicensed cap cuts the report
        // at 20, and the notice is written to standard error, not to the report.
        var run = Cli("/export", "Application,System", "--to", Out("both.csv"));
        Assert.Equal(0, run.Exit);
        Assert.Contains("Trial version: the report holds the first 20 events.", run.Err);
        Assert.Equal(20, run.Events);
        Assert.Equal("Level,Date and time,Event ID,Source,User,Description", FirstLine(Out("both.csv")));
    }

    [Fact]
    public void C2_EveryFilterKeyNarrowsTheExport()
    {
        // ids {100,102,103,104} ∩ source Alpha {100,102,104} ∩ xpath (not 104) ∩ text "disk" = {100}.
        var run = Cli("/export", "Recent", "--to", Out("one.csv"), "--ids", "100-104!101", "--source", "Alpha",
            "--xpath", "*[System[(EventID!=104)]]", "--text", "disk", "--columns", "EventId,Description");
        Assert.Equal(0, run.Exit);
        Assert.Equal(1, run.Events);
        // Each line is compared after a leading BOM is stripped, so only the header line is
        // affected.
        Assert.Equal(new[] { "Event ID,Description", "100,disk ok" }, File.ReadAllLines(Out("one.csv")).Select(l => l.TrimStart('\uFEFF')));
    }

    [Fact]
    public void C3_ExportsAnEvtxFileByPath()
    {
        // The stand-in writes the .evtx from its own seed beside this test; no seed channel changes.
        var evtx = Path.Combine(_root, "system copy.evtx");
        // The .evtx is written inside _root, so Dispose removes it. The space in its name checks
        // that ArgumentList passes the path as a single argument.
        new EventLogSession().ExportLogAndMessages("System", PathType.LogName, "*", evtx);
        var run = Cli("/export", evtx, "--to", Out("evtx.html"));
        Assert.Equal(0, run.Exit);
        Assert.Equal(20, run.Events);
        Assert.Contains("The Windows Update service entered the stopped state.", File.ReadAllText(Out("evtx.html")));
    }

    [Fact]
    public void C4_PresetGivesLogsAndColumnsAndAnUnknownIdListsTheKnownOnes()
    {
        var run = Cli("/export", "--preset", "log-cleared", "--to", Out("preset.csv"));
        Assert.Equal(0, run.Exit);
        // With --preset and no log named, the preset supplies both the logs and these columns.
        Assert.Equal("Date and time,Event ID,Source,Log,User,Computer", FirstLine(Out("preset.csv")));

        var unknown = Cli("/export", "--preset", "no-such", "--to", Out("none.csv"));
        Assert.Equal(2, unknown.Exit);
        Assert.Contains("Known ids: failed-logons, successful-logons", unknown.Err);
        // An unknown preset stops the run before the output file is created.
        Assert.False(File.Exists(Out("none.csv")));
    }

    [Fact]
    public void C5_SavedAnswerIsFoundByIdBeforeTitleAndMapsItsColumns()
    {
        // With no answers file in the fresh config folder, any --answer is reported as unknown and
        // the exit code is 2.
        var none = Cli("/export", "--answer", "a1", "--to", Out("a.csv"));
        Assert.Equal(2, none.Exit);
        Assert.Contains("No answers are saved yet.", none.Err);

        // b2's title is a1's id: "a1" must reach a1 (System), not b2 (Application).
        Directory.CreateDirectory(Path.GetDirectoryName(AnswersFile)!);
        File.WriteAllText(AnswersFile, """
            [{"id":"a1","title":"System errors","channels":["System"],"columns":["log","id","nonsense","other"],
              "filter":{"levels":[2],"providers":[],"eventIds":"","range":"","text":"","textIsRegex":false,"textMatchCase":false}},
             {"id":"b2","title":"a1","channels":["Application"],"columns":["log"]}]
            """);
        var byId = Cli("/export", "--answer", "a1", "--to", Out("a.csv"));
        Assert.Equal(0, byId.Exit);
        // Unknown column names become the event data column, once.
        Assert.Equal("Log,Event ID,Event data", FirstLine(Out("a.csv")));
        Assert.StartsWith("System,", File.ReadLines(Out("a.csv")).ElementAt(1));
        Assert.DoesNotContain("Application,", File.ReadAllText(Out("a.csv")));
        Assert.Equal(5, byId.Events);    // the answer's level filter: the seed's five System errors

        // "System errors" matches no id, so the lookup falls back to titles and finds a1.
        Assert.Equal(0, Cli("/export", "--answer", "System errors", "--to", Out("t.csv")).Exit);
        var unknown = Cli("/export", "--answer", "zz", "--to", Out("z.csv"));
        Assert.Equal(2, unknown.Exit);
        // When nothing matches, each saved answer is listed as its id with its title in brackets,
        // in file order.
        Assert.Contains("Saved answers: a1 (System errors), b2 (a1)", unknown.Err);
    }

    [Fact]
    public void C6_SqlExportIsRefusedWithoutALicence()
    {
        // No --to is given. The run exits 1 on the licence check, and no "events ->" summary is
        // printed, so nothing was exported.
        var run = Cli("/export", "System", "--sql", "localhost", "--database", "Events");
        Assert.Equal(1, run.Exit);
        Assert.Contains("Export to SQL Server requires a licence.", run.Err);
        Assert.DoesNotContain("events ->", run.Out);
    }

    [Fact]
    public void C7_BackupIsRefusedWithoutALicence()
    {
        var run = Cli("/backup", "System", "--to", Out("backup.evtx"));
        Assert.Equal(1, run.Exit);
        Assert.Contains("Saving the whole log to a file requires a licence.", run.Err);
        Assert.False(File.Exists(Out("backup.evtx")));
    }

    [Fact]
    public void C8_ClearIsRefusedWithoutALicenceAndTheLogStays()
    {
        var channel = Path.Combine(Store, "System.xml");
        var before = File.ReadAllBytes(channel);
        var run = Cli("/clear", "System", "--to", Out("cleared.evtx"));
        Assert.Equal(1, run.Exit);
        Assert.Contains("Backing up and clearing a log requires a licence.", run.Err);
        // Comparing the raw bytes shows that the refused clear did not rewrite the channel, not
        // even with the same events.
        Assert.Equal(before, File.ReadAllBytes(channel));
    }

    // ----- the rules the jobs rest on ------------------------------------------------------

    [Theory]
    [InlineData("NoSuchLog", "abc", 2, "--ids: \"abc\" is not an event ID")]   // parsed before any log opens
    [InlineData("NoSuchLog", null, 1, "[NotFound] There is no log named \"NoSuchLog\"")]
    [InlineData("/nowhere/gone.evtx", null, 1, "[NotFound] The file was not found.")]
    public void BadIdsExitTwoAndAMissingLogOrFileExitsOne(string log, string? ids, int exit, string message)
    {
        // In the first case, exit 2 is expected although NoSuchLog does not exist. This shows the
        // --ids parse error is reported before the log lookup, which would give exit 1.
        var args = new List<string> { "/export", log, "--to", Out("x.csv") };
        if (ids is not null) args.AddRange(new[] { "--ids", ids });
        var run = Cli(args.ToArray());
        Assert.Equal(exit, run.Exit);
        Assert.Contains(message, run.Err);
    }

    [Theory]
    [InlineData("90m", 1)]
    [InlineData("2", 2)]        // a bare number is hours
    [InlineData("2x", 2)]       // an unknown unit letter is hours too
    [InlineData("6h", 3)]
    [InlineData("4d", 4)]
    [InlineData("last24h", 5)]  // the page's range key is not read: no limit
    public void LastTakesMinutesHoursAndDays(string last, int rows)
    {
        // Worked against the Recent ages: 90m keeps only the 30-minute event (1). 2h adds the
        // 100-minute one (2). 6h adds the 5-hour one (3). 4d adds the 3-day one (4). Only the
        // 10-day event is left out before no limit applies.
        var run = Cli("/export", "Recent", "--to", Out("last.csv"), "--last", last);
        Assert.Equal(0, run.Exit);
        Assert.Equal(rows, run.Events);
    }

    [Theory]
    [InlineData("2,x,-1", 2)]   // entries that are not levels are dropped
    [InlineData("x", 5)]        // none left: no level condition
    public void LevelDropsBadEntries(string levels, int rows)
    {
        // "2,x,-1" keeps only level 2, which matches events 102 and 100. With "x" no level is
        // left, so all five events pass.
        var run = Cli("/export", "Recent", "--to", Out("level.csv"), "--level", levels);
        Assert.Equal(rows, run.Events);
    }

    [Theory]
    [InlineData("level,id,source,nonsense", "Level,Event ID,Source")]   // the usage's short names; unknown dropped
    [InlineData("TimeCreated,Provider,Message", "Date and time,Source,Description")]
    [InlineData("nothing,known", "Level,Date and time,Event ID,Source,User,Description")]
    public void ColumnsTakeColumnAndShortNames(string columns, string header)
    {
        // The expected header lists the known columns in the order given, and unknown names are
        // dropped. When none are known, the default column set is used.
        Assert.Equal(0, Cli("/export", "Recent", "--to", Out("cols.csv"), "--columns", columns).Exit);
        Assert.Equal(header, FirstLine(Out("cols.csv")));
    }

    [Theory]
    [InlineData("r.xlsx", null, "PK")]
    [InlineData("r.htm", null, "<!DOCTYPE html")]
    [InlineData("r.TXT", null, "Level\tDate and time")]
    [InlineData("r.log", null, "Level,Date and time")]    // an unknown extension gives CSV
    [InlineData("r.csv", "txt", "Level\tDate and time")]  // --format wins over the extension
    public void FormatComesFromTheExtensionUnlessGiven(string file, string? format, string start)
    {
        var args = new List<string> { "/export", "Recent", "--to", Out(file) };
        if (format is not null) args.AddRange(new[] { "--format", format });
        Assert.Equal(0, Cli(args.ToArray()).Exit);
        // The comparison ignores case. "PK" is the zip signature that every xlsx file starts with,
        // and the text format's header is tab-separated.
        Assert.StartsWith(start, File.ReadAllText(Out(file)).TrimStart('\uFEFF'), StringComparison.OrdinalIgnoreCase);
    }

    [Fact]
    public void AcceptsTheCommandTheSchedulerTaskRuns()
    {
        // "last7d" keeps every Recent event except the 10-day-old one, so the report holds 4
        // events.
        var command = ScheduledTaskCommand.BuildExportCommand(new ScheduledExport
        {
            ExePath = @"C:\Program Files\Event Log Viewer\EventLogViewer.exe",
            Channels = new[] { "Recent" },
            Columns = new[] { "Level", "EventId" },
            Last = "last7d",
            ReportPath = Out("scheduled report.html"),
            Format = "html",
        });
        // The task runs the exe with the rest of the line; the exe's own name is dropped here.
        var run = Cli(TestHelpers.SplitWindows(command).Skip(1).ToArray());
        Assert.Equal(0, run.Exit);
        Assert.Equal(4, run.Events);
        Assert.Contains("<table", File.ReadAllText(Out("scheduled report.html")));
    }
}
