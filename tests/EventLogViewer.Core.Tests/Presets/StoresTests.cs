/*
 * Covers the shipped preset catalogue and three file-backed stores: saved answers, filter presets
 * and monitor rules. Each test writes into its own fresh folder under the per-run test store and
 * checks what the store normalises on save, such as trimmed titles, dropped blank entries, unique
 * ids and empty lists in place of nulls. Exported single items are read back through Import. A
 * file that cannot be read loads as empty, and the next save keeps the unreadable text beside it
 * in a ".bad" file.
 */
using System.Text.Json;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.Monitoring;
using EventLogViewer.Core.Presets;
using Xunit;

namespace EventLogViewer.Core.Tests.Presets;

public class StoresTests
{
    /// <summary>
    /// Each call yields a new unique subfolder under the run's store folder; paths used for Export
    /// get that folder made explicitly before use.
    /// </summary>
    private static string TempFile(string name) =>
        Path.Combine(TestStore.Folder, "stores-" + Guid.NewGuid().ToString("N"), name);

    [Fact]
    public void ShippedPresetsLoadWithChannelsAndRange()
    {
        // Load with no argument finds the shipped catalogue, and SourcePath records which file was
        // read.
        var catalog = PresetCatalog.Load();

        Assert.NotNull(catalog.SourcePath);
        Assert.True(catalog.Presets.Count >= 5);
        Assert.Equal(catalog.Presets.Count, catalog.Presets.Select(p => p.Id).Distinct().Count());
        Assert.All(catalog.Presets, p =>
        {
            Assert.NotEmpty(p.Channels);
            Assert.StartsWith("*[System[", p.XPath);
            Assert.NotEmpty(p.Columns);
        });
        var failed = catalog.Presets.Single(p => p.Id == "failed-logons");
        // WithinLast wraps the preset's XPath in parentheses and ANDs a timediff clause; the
        // failed-logons default range comes out as 86400000 ms, which is 24 hours.
        Assert.Equal("(*[System[(EventID=4625)]]) and *[System[TimeCreated[timediff(@SystemTime) <= 86400000]]]",
            EventXPath.WithinLast(failed.XPath, failed.DefaultRange));
    }

    [Fact]
    public void SavedAnswersUpsertRemoveAndRoundTripThroughExport()
    {
        string path = TempFile("answers.json");
        var filter = JsonDocument.Parse("""{"levels":[2],"eventIds":"4625"}""").RootElement;
        // Upsert hands back the stored answer with an Id filled in, which the later assertions
        // rely on.
        var first = SavedAnswerStore.Upsert(new SavedAnswer
        {
            Title = " Failed logons ", Folder = "Security/../Logons/a/b", Channels = ["Security", " "], Filter = filter
        }, path);
        var second = SavedAnswerStore.Upsert(new SavedAnswer { Title = "Errors" }, path);
        SavedAnswerStore.Upsert(new SavedAnswer { Id = second.Id, Title = "Errors v2" }, path);   // same id: replaced

        // The stored title is trimmed, and the blank channel is gone.
        var loaded = SavedAnswerStore.Load(path);
        Assert.Equal(["Failed logons", "Errors v2"], loaded.Select(a => a.Title));
        var back = loaded[0];
        // "Security/../Logons/a/b" comes back as "Security/Logons/a": the '..' segment is dropped
        // rather than followed, and only three segments remain.
        Assert.Equal((first.Id, "Security/Logons/a"), (back.Id, back.Folder));
        Assert.Equal(["Security"], back.Channels);
        Assert.Equal("4625", back.Filter.GetProperty("eventIds").GetString());

        string shared = TempFile("one.elvanswer");
        Directory.CreateDirectory(Path.GetDirectoryName(shared)!);
        SavedAnswerStore.Export(back, shared);
        var imported = SavedAnswerStore.Import(shared)!;
        // Import returns an empty Id while Title and XPath survive the round trip.
        Assert.Equal(("", back.Title, back.XPath), (imported.Id, imported.Title, imported.XPath));

        // Remove reports true when it finds and deletes an entry with that id.
        Assert.True(SavedAnswerStore.Remove(second.Id, path));
        Assert.Equal([first.Id], SavedAnswerStore.Load(path).Select(a => a.Id));

        // One malformed entry empties the book, and saving a new answer keeps the old file aside.
        string kept = File.ReadAllText(path).TrimEnd().TrimEnd(']') + ", 5]";
        // Strips the closing bracket and appends a bare number, so the array gains one element
        // that is not an answer object.
        File.WriteAllText(path, kept);
        SavedAnswerStore.Upsert(new SavedAnswer { Title = "New" }, path);
        Assert.Equal(["New"], SavedAnswerStore.Load(path).Select(a => a.Title));
        // The ".bad" copy holds exactly the malformed text that was replaced.
        Assert.Equal(kept, File.ReadAllText(path + ".bad"));
    }

    [Fact]
    public void FilterPresetsSaveLoadExportImport()
    {
        string path = TempFile("filters.json");
        var presets = new[]
        {
            new FilterPreset { Name = "Errors", Filter = JsonDocument.Parse("""{"levels":[1,2]}""").RootElement, SavedUtc = new DateTime(2024, 5, 1, 0, 0, 0, DateTimeKind.Utc) },
            new FilterPreset { Name = " ", Filter = JsonDocument.Parse("{}").RootElement }
        };

        // Save returns the path it wrote; the preset whose name is only a space is dropped, so a
        // single preset loads.
        Assert.Equal(path, FilterPresetStore.Save(presets, path));
        var loaded = Assert.Single(FilterPresetStore.Load(path));
        Assert.Equal([1, 2], loaded.Filter.GetProperty("levels").EnumerateArray().Select(e => e.GetInt32()));

        string shared = TempFile("x.elvfilter");
        Directory.CreateDirectory(Path.GetDirectoryName(shared)!);
        FilterPresetStore.Export(loaded, shared);
        // The SavedUtc timestamp survives export and import unchanged.
        Assert.Equal(loaded.SavedUtc, FilterPresetStore.Import(shared)!.SavedUtc);

        File.WriteAllText(path, "{ broken");
        Assert.Empty(FilterPresetStore.Load(path));
        FilterPresetStore.Save([loaded], path);
        // A broken file loads empty, and the next Save moves the old text to ".bad" instead of
        // losing it.
        Assert.Equal("{ broken", File.ReadAllText(path + ".bad"));
    }

    [Fact]
    public void MonitorRulesRoundTripWithUniqueIdsAndNoNullLists()
    {
        string path = TempFile("monitor-rules.json");
        // Two rules share the id "same" and one has a null id; after saving, three distinct ids
        // remain and the first rule keeps "same".
        var rules = new List<MonitorRule>
        {
            new() { Id = "same", Name = "Logon failures", Channels = ["Security"], EventIds = "4625", ThresholdCount = 5 },
            new() { Id = "same", Name = "Crashes", Channels = ["System"] },
            new() { Id = null!, Name = "New" },
        };

        Assert.Equal(path, MonitorRuleStore.Save(rules, path));
        var loaded = MonitorRuleStore.Load(path);

        Assert.Equal(3, loaded.Select(r => r.Id).Distinct().Count());
        Assert.Equal("same", loaded[0].Id);
        Assert.Equal((5, "4625"), (loaded[0].ThresholdCount, loaded[0].EventIds));
        Assert.Equal(["Security"], loaded[0].Channels);

        // Explicit nulls for every list and for text, plus a null array element: Load skips the
        // null entry and fills empty arrays and an empty string.
        File.WriteAllText(path, """[{"id":"a","name":"x","channels":null,"providers":null,"levels":null,"text":null}, null]""");
        var cleaned = Assert.Single(MonitorRuleStore.Load(path));
        Assert.Equal((0, 0, 0, ""), (cleaned.Channels.Length, cleaned.Providers.Length, cleaned.Levels.Length, cleaned.Text));
    }
}
