/*
 * Tests workspace files. Tabs deserialised from a page payload, including fields the store does
 * not name, must survive save and load. Saving stamps SavedUtc and leaves no ".tmp" file behind.
 * Valid JSON of another shape, and text that is not JSON, both load as null.
 */
using System.Text.Json;
using EventLogViewer.Core.Ipc;
using EventLogViewer.Core.Settings;
using Xunit;

namespace EventLogViewer.Core.Tests.Workspaces;

public class WorkspaceStoreTests
{
    /// <summary>
    /// Each call makes a new temporary directory, so tests never share files.
    /// </summary>
    private static string TempPath(string name) => Path.Combine(Directory.CreateTempSubdirectory("elv-ws").FullName, name);

    [Fact]
    public void AWorkspaceSavesAndLoadsWithTheTabsThePageSent()
    {
        // The tabs arrive in the page's payload, with fields the store does not name.
        var tabs = JsonSerializer.Deserialize<WorkspaceTab[]>(
            """[{"kind":"channel","names":["System","Security"],"filter":{"levels":[2]},"pinned":true},{"kind":"file","name":"C:\\old.evtx"}]""",
            IpcEnvelope.JsonOptions)!;
        string path = TempPath("mine.elvws");
        // One second of slack on either side lets the SavedUtc check tolerate clock granularity.
        var before = DateTime.UtcNow.AddSeconds(-1);

        WorkspaceStore.Save(new Workspace { Name = "Mine", ActiveIndex = 1, Tabs = tabs, Columns = new[] { "Level" } }, path);
        var loaded = WorkspaceStore.Load(path);

        Assert.NotNull(loaded);
        Assert.Equal("Mine", loaded.Name);
        Assert.Equal(1, loaded.ActiveIndex);
        Assert.InRange(loaded.SavedUtc, before, DateTime.UtcNow.AddSeconds(1));
        Assert.Equal(new[] { "Level" }, loaded.Columns);
        // Comparing serialised JSON catches any dropped tab field, including "pinned" and
        // "filter".
        Assert.Equal(JsonSerializer.Serialize(tabs, IpcEnvelope.JsonOptions), JsonSerializer.Serialize(loaded.Tabs, IpcEnvelope.JsonOptions));
        // No "path.tmp" file may remain after Save.
        Assert.False(File.Exists(path + ".tmp"));
    }

    [Theory]
    [InlineData("""[{"name":"a filter list"}]""")]
    [InlineData("""{"name":"a saved filter","filter":{}}""")]
    [InlineData("not json at all")]
    public void AFileThatIsNotAWorkspaceLoadsAsNull(string content)
    {
        string path = TempPath("other.elvws");
        File.WriteAllText(path, content);

        // A filter-preset list and a single saved filter are valid JSON yet not workspaces, so,
        // like plain text, they load as null.
        Assert.Null(WorkspaceStore.Load(path));
    }
}
