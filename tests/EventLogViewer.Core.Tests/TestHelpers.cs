using System.Runtime.CompilerServices;
using System.Text;

namespace EventLogViewer.Core.Tests;

/// <summary>Helpers of both C# test projects; EventLogViewer.App.Tests links this file.</summary>
internal static class TestHelpers
{
    /// <summary>
    /// The repository's root, walking up from the test binaries; a build with its artifacts outside
    /// the tree (--artifacts-path) walks up from the calling source file instead.
    /// </summary>
    public static string RepoRoot([CallerFilePath] string source = "") =>
        new[] { AppContext.BaseDirectory, Path.GetDirectoryName(source)! }.Select(start =>
        {
            var dir = new DirectoryInfo(start);
            while (dir is not null && !Directory.Exists(Path.Combine(dir.FullName, "001_EventLogViewerCore"))) dir = dir.Parent;
            return dir?.FullName;
        }).FirstOrDefault(d => d is not null) ?? throw new DirectoryNotFoundException("repository root");

    /// <summary>Splits a command line as Windows does (CommandLineToArgvW rules).</summary>
    public static List<string> SplitWindows(string line)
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
}

/// <summary>Reports on the reporting thread itself, so every report is in (and acted on) before the call goes on.</summary>
internal sealed class SyncProgress<T>(Action<T> report) : IProgress<T>
{
    public void Report(T value) => report(value);
}
