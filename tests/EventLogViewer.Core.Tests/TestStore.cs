using System.Runtime.CompilerServices;

namespace EventLogViewer.Core.Tests;

/// <summary>
/// Points the event log stand-in at a fresh copy of its seed channels for this test run, so that
/// tests which write (clear, append, backup) never touch the seed files in the build output.
/// Tests that change a channel make their own channel file in <see cref="Folder"/> first.
/// </summary>
public static class TestStore
{
    /// <summary>The store folder the stand-in reads for this run.</summary>
    public static string Folder { get; private set; } = "";

    [ModuleInitializer]
    internal static void Init()
    {
        Folder = Path.Combine(Path.GetTempPath(), "elv-store-" + Guid.NewGuid().ToString("N"));
        CopyTree(Path.Combine(AppContext.BaseDirectory, "eventlog-seed"), Folder);
        Environment.SetEnvironmentVariable("ELV_EVENTLOG_STORE", Folder);
    }

    private static void CopyTree(string from, string to)
    {
        Directory.CreateDirectory(to);
        if (!Directory.Exists(from)) return;
        foreach (var file in Directory.GetFiles(from)) File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
        foreach (var dir in Directory.GetDirectories(from)) CopyTree(dir, Path.Combine(to, Path.GetFileName(dir)));
    }
}
