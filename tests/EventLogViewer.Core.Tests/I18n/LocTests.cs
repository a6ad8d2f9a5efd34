/*
 * Tests the localization catalog and the static Loc helper. The first test scans the core and app
 * source folders for Loc.T, Loc.TOr and Loc.F calls that take a literal key. It fails if the
 * embedded English catalog lacks such a key, or lacks a {name} placeholder that an F call passes.
 * The others check what Loc answers with no service set, and how LocalizationService lays folder
 * catalogs over English and picks a language.
 */
using System.Text.RegularExpressions;
using EventLogViewer.Core.I18n;
using Xunit;

namespace EventLogViewer.Core.Tests.I18n;

public class LocTests
{
    private static IReadOnlyDictionary<string, string> EnglishCatalog()
    {
        var service = new LocalizationService();
        service.LoadEmbedded();
        return service.CurrentCatalog();
    }

    [Fact]
    public void CatalogHoldsEveryKeyAndPlaceholderTheCodeUses()
    {
        var catalog = EnglishCatalog();
        string root = TestHelpers.RepoRoot();
        var sources = new[] { "001_EventLogViewerCore/src", "002_App/src/EventLogViewer/App" }
            .SelectMany(d => Directory.EnumerateFiles(Path.Combine(root, d), "*.cs", SearchOption.AllDirectories))
            .Select(File.ReadAllText).ToList();
        // The whole argument list, parentheses balanced, so tuple arguments of F stay with their call.
        var call = new Regex(@"Loc\.(?<m>TOr|T|F)\(\s*@?""(?<key>[^""]+)""(?<composed>\s*\+)?(?<rest>(?>[^()]|\((?<d>)|\)(?<-d>))*(?(d)(?!)))\)");
        var missing = new List<string>();
        int seen = 0;
        foreach (Match m in sources.SelectMany(s => call.Matches(s)))
        {
            seen++;
            string key = m.Groups["key"].Value;
            if (m.Groups["composed"].Success) continue; // level.N is checked below; preset.{id} has a fallback
            if (!catalog.TryGetValue(key, out var text)) { missing.Add(key); continue; }
            // Only F calls carry named arguments; the first string of each tuple, as in
            // ("channel", …), must appear as {channel} in the English text.
            if (m.Groups["m"].Value != "F") continue;
            foreach (Match arg in Regex.Matches(m.Groups["rest"].Value, @"\(\s*""(?<n>\w+)""\s*,"))
                if (!text.Contains("{" + arg.Groups["n"].Value + "}")) missing.Add(key + " {" + arg.Groups["n"].Value + "}");
        }
        // Level names are built from a number, so level.0 to level.5 are checked here directly.
        missing.AddRange(Enumerable.Range(0, 6).Select(n => "level." + n).Where(k => !catalog.ContainsKey(k)));
        // A low count would mean the pattern stopped matching calls, which would make the
        // empty-missing check meaningless.
        Assert.True(seen > 100, $"only {seen} Loc calls found");
        Assert.Empty(missing.Distinct());
    }

    [Fact]
    public void WithoutAServiceTheEmbeddedEnglishAnswersAndFFillsPlaceholders()
    {
        // The asserts below rely on no LocalizationService having been set on Loc by this point.
        Assert.Null(Loc.Service);
        Assert.Equal("Level", Loc.T("col.level"));
        Assert.Equal("Error", Loc.T("level.2"));
        Assert.Equal("Watching System failed: gone", Loc.F("core.watchFailed", ("channel", "System"), ("reason", "gone")));
        // An unknown key comes back as itself, and an empty key as empty.
        Assert.Equal("no.such.key", Loc.T("no.such.key"));
        Assert.Equal("", Loc.T(""));
        // TOr returns its fallback here, so the English catalog must not hold preset.none.title.
        Assert.Equal("fallback", Loc.TOr("preset.none.title", "fallback"));
    }

    [Fact]
    public void ALanguageWithoutACatalogIsRefusedAndAFolderCatalogOverlaysEnglish()
    {
        string folder = Directory.CreateTempSubdirectory("elv-locales").FullName;
        File.WriteAllText(Path.Combine(folder, "de.json"), """{ "col.level": "Ebene" }""");
        // A catalog that is not valid JSON, and a folder that does not exist, are loaded without
        // throwing.
        File.WriteAllText(Path.Combine(folder, "xx.json"), "{ broken");
        var service = new LocalizationService();
        service.LoadEmbedded();
        service.LoadFromFolder(folder);
        service.LoadFromFolder(Path.Combine(folder, "missing"));

        // fr has no catalog and xx failed to parse, so both are refused and English stays current.
        Assert.False(service.SetLanguage("fr"));
        Assert.False(service.SetLanguage("xx"));
        Assert.Equal("en", service.CurrentLanguage);
        // de-AT is served by the de catalog; keys that catalog lacks, such as col.source, come
        // from English.
        Assert.True(service.SetLanguage("de-AT"));
        Assert.Equal("de", service.CurrentLanguage);
        Assert.Equal("Ebene", service.Find("col.level"));
        Assert.Equal("Source", service.CurrentCatalog()["col.source"]);
        // Only languages with a loaded catalog are listed.
        Assert.Equal(new[] { "de", "en" }, service.AvailableLanguages.Order());
    }
}
