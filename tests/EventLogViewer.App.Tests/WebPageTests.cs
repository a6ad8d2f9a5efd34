/*
 * Checks the window's web page in two ways. The first test copies the page folder into a temp
 * directory and puts the double's script ahead of app.js in index.html. It then runs headless
 * Chromium with --dump-dom and reads back the JSON the double wrote into a pre element, asserting
 * that there were no script errors and that commands were posted in the expected order. The second
 * test compares, by text alone, the ui.* names that UiHost.cs dispatches with the quoted strings
 * in app.js. RunChromium looks for Chromium at two fixed Linux paths.
 */
using System.Diagnostics;
using System.Text.Json;
using System.Text.RegularExpressions;
using EventLogViewer.Core.Tests;
using Xunit;

namespace EventLogViewer.App.Tests;

/// <summary>
/// The window's page (002_App/src/EventLogViewer/App/web) loaded in headless Chromium with a test
/// double of <c>window.chrome.webview</c> that records what the page posts and answers a few
/// commands the way UiHost does.
/// </summary>
public class WebPageTests
{
    /// <summary>
    /// Found from the repository root, which TestHelpers.RepoRoot locates by walking up until it
    /// finds a folder containing 001_EventLogViewerCore.
    /// </summary>
    private static readonly string AppFolder = Path.Combine(TestHelpers.RepoRoot(), "002_App", "src", "EventLogViewer", "App");

    // The double answers with IpcEnvelope response frames and writes what it saw into the DOM,
    // where --dump-dom lets the test read it.
    private const string Double = """
        (() => {
          const posts = [], errors = [], listeners = [];
          const mark = () => {
            let m = document.getElementById('double');
            if (!m) { m = document.createElement('pre'); m.id = 'double'; document.documentElement.append(m); }
            m.textContent = JSON.stringify({ posts, errors });
          };
          window.addEventListener('error', e => { errors.push(String(e.message)); mark(); });
          window.addEventListener('unhandledrejection', e => { errors.push(String(e.reason)); mark(); });
          const tabs = [{ id: 1, title: 'System', kind: 'file', targets: ['C:\\s.evtx'], count: 3, total: 3, active: true }];
          const row = i => ({ id: i, timeMs: 1765800000000 - i * 60000, eventId: 7, level: 2, provider: 'Disk', channel: 'System', user: 'SYSTEM', description: 'Bad block' });
          const replies = {
            'ui.getBootstrap': { appVersion: '3.0.0', tree: [{ title: 'Windows Logs', children: [{ title: 'System', channel: 'System', count: 3, children: [] }] }],
              presets: [{ id: 'p', title: 'P', channels: ['System'], filter: '*' }], answers: [{ Id: 'a', Title: 'A', Channels: ['System'] }],
              monitor: { rules: [], journal: [] }, settings: { license: { state: 'Trial', daysLeft: 3, daysTotal: 30 } },
              languages: ['en'], catalog: { 'col.level': 'Level' }, licensePrefix: 'ELV3-', startupPath: 'C:\\s.evtx' },
            'ui.openTarget': { tabId: 1, tabs },
            'ui.getWindow': { offset: 0, total: 3, totalIsFinal: true, rows: [row(0), row(1), row(2)] },
          };
          window.chrome = window.chrome || {};
          window.chrome.webview = {
            postMessage(text) {
              const m = JSON.parse(text);
              posts.push(m.kind === 'request' && typeof m.id === 'string' ? m.command : 'bad frame: ' + text);
              mark();
              const frame = { kind: 'response', id: m.id, ok: true, payload: replies[m.command] || {} };
              setTimeout(() => listeners.forEach(fn => fn({ data: JSON.stringify(frame) })), 0);
            },
            addEventListener(type, fn) { if (type === 'message') listeners.push(fn); },
          };
        })();
        """;

    [Fact]
    public void PageLoadsWithoutScriptErrorAndAsksForBootstrapFirst()
    {
        // One temp folder holds both the page copy and the Chromium profile, so the finally block
        // removes both.
        var temp = Directory.CreateTempSubdirectory("elv-web-");
        try
        {
            var page = Path.Combine(temp.FullName, "web");
            Directory.CreateDirectory(page);
            foreach (var file in Directory.GetFiles(Path.Combine(AppFolder, "web")))
                File.Copy(file, Path.Combine(page, Path.GetFileName(file)));
            // The double has to run before app.js so that window.chrome.webview already exists
            // when the page's script starts.
            File.WriteAllText(Path.Combine(page, "double.js"), Double);
            var index = Path.Combine(page, "index.html");
            var html = File.ReadAllText(index);
            // The Replace below needs this exact tag; without this check, a changed tag would load
            // the page with no double at all.
            Assert.Contains("<script src=\"app.js\"></script>", html);
            File.WriteAllText(index, html.Replace("<script src=\"app.js\">", "<script src=\"double.js\"></script><script src=\"app.js\">"));

            var dom = RunChromium(new Uri(index).AbsoluteUri, Path.Combine(temp.FullName, "profile"));
            // Singleline lets the lazy match span newlines, and it stops at the first closing pre
            // tag.
            var marker = Regex.Match(dom, "<pre id=\"double\">(.*?)</pre>", RegexOptions.Singleline);
            Assert.True(marker.Success, "the test double wrote no marker; the page posted nothing");
            // Undoes HTML entities that the serialized DOM may carry in the pre element's text
            // before the JSON is parsed.
            using var seen = JsonDocument.Parse(System.Net.WebUtility.HtmlDecode(marker.Groups[1].Value));
            var errors = seen.RootElement.GetProperty("errors").EnumerateArray().Select(e => e.GetString()).ToArray();
            var posts = seen.RootElement.GetProperty("posts").EnumerateArray().Select(e => e.GetString()).ToArray();

            Assert.Empty(errors);
            // The double records posts in the order postMessage was called, so index 0 is the
            // page's first request.
            Assert.Equal("ui.getBootstrap", posts[0]);
            // The bootstrap's startup path is opened and its first page of rows asked for.
            Assert.Contains("ui.openTarget", posts);
            Assert.Contains("ui.getWindow", posts);
            // The double records a frame as a bad frame when its kind is not request or its id is
            // not a string.
            Assert.DoesNotContain(posts, p => p!.StartsWith("bad frame", StringComparison.Ordinal));
        }
        finally
        {
            temp.Delete(recursive: true);
        }
    }

    [Fact]
    public void EveryDispatchedCommandIsSentByThePage()
    {
        var dispatch = File.ReadAllText(Path.Combine(AppFolder, "UiHost.cs"));
        // Matches lines that begin with a quoted ui.name followed by =>, such as switch-expression
        // arms; Distinct drops names that appear in more than one arm.
        var commands = Regex.Matches(dispatch, "^\\s*\"(ui\\.\\w+)\"\\s*=>", RegexOptions.Multiline)
            .Select(m => m.Groups[1].Value).Distinct().ToArray();
        var script = File.ReadAllText(Path.Combine(AppFolder, "web", "app.js"));

        // If the regex ever matched nothing, the check below would pass trivially; this floor
        // turns that case into a failure.
        Assert.True(commands.Length >= 60, $"only {commands.Length} commands parsed from UiHost.cs");
        // A command counts only if app.js has it in single quotes, so double-quoted or assembled
        // names fail here.
        Assert.DoesNotContain(commands, c => !script.Contains("'" + c + "'", StringComparison.Ordinal));
    }

    private static string RunChromium(string url, string profile)
    {
        // Takes the first of the two paths that exists, or null when neither does.
        var exe = new[] { "/usr/bin/chromium", "/usr/bin/chromium-browser" }.FirstOrDefault(File.Exists);
        Assert.True(exe is not null, "Chromium is not installed (apt-get install -y chromium); the page test needs it.");
        var start = new ProcessStartInfo(exe!)
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
        };
        // --virtual-time-budget lets virtual time run up to 5000 ms, enough for the double's
        // setTimeout replies and the page's follow-up requests to run before the DOM is dumped.
        foreach (var arg in new[] { "--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run",
                     "--disable-background-networking", "--disable-component-update", "--disable-sync",
                     // Without it each file is its own origin, and errors of app.js reach the double muted.
                     "--allow-file-access-from-files",
                     "--user-data-dir=" + profile, "--virtual-time-budget=5000", "--dump-dom", url })
            start.ArgumentList.Add(arg);

        using var process = Process.Start(start)!;
        // Both streams are read asynchronously before waiting, so a full pipe cannot block
        // Chromium while WaitForExit is waiting.
        var stderr = process.StandardError.ReadToEndAsync();
        var stdout = process.StandardOutput.ReadToEndAsync();
        if (!process.WaitForExit(90_000))
        {
            // Kills the whole process tree so no helper processes are left holding the profile
            // folder that the caller deletes.
            process.Kill(entireProcessTree: true);
            Assert.Fail("Chromium did not finish within 90 s");
        }
        // Adds Chromium's stderr to the failure message.
        Assert.True(process.ExitCode == 0, "Chromium failed: " + stderr.Result);
        return stdout.Result;
    }
}
