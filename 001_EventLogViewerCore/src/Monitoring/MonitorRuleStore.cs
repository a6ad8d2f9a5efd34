using System.Text.Json;
using EventLogViewer.Core.Presets;

namespace EventLogViewer.Core.Monitoring;

/// <summary>
/// The monitor's rules, kept as one JSON file beside the filter presets and saved answers. Loading
/// never throws; saving writes a temporary file first and then moves it over the old one.
/// </summary>
public static class MonitorRuleStore
{
    private static string DefaultPath => Path.Combine(SavedAnswerStore.DirectoryPath, "monitor-rules.json");

    /// <summary>The stored rules; an empty list when there is no file or it cannot be read.</summary>
    public static List<MonitorRule> Load(string? path = null)
    {
        string file = path ?? DefaultPath;
        if (!File.Exists(file))
        {
            return new List<MonitorRule>();
        }
        try
        {
            var rules = JsonSerializer.Deserialize<List<MonitorRule?>>(File.ReadAllText(file), SavedAnswerStore.Options);
            var cleaned = (rules ?? new List<MonitorRule?>()).OfType<MonitorRule>().ToList();
            foreach (MonitorRule rule in cleaned)
            {
                Normalize(rule);
            }
            EnsureIds(cleaned);
            return cleaned;
        }
        catch (Exception)
        {
            return new List<MonitorRule>();
        }
    }

    /// <summary>Writes the rules and returns the file's path; throws when the file cannot be written.</summary>
    public static string Save(IEnumerable<MonitorRule> rules, string? path = null)
    {
        string file = path ?? DefaultPath;
        Directory.CreateDirectory(Path.GetDirectoryName(file)!);
        var list = rules.Where(r => r is not null).ToList();
        EnsureIds(list);
        string temp = file + ".tmp";
        File.WriteAllText(temp, JsonSerializer.Serialize(list, SavedAnswerStore.Options));
        File.Move(temp, file, overwrite: true);
        return file;
    }

    /// <summary>
    /// Gives blank and repeated ids a fresh one; the first holder of an id keeps it. Runs before
    /// validation, so a failing new rule can still be reported by its id.
    /// </summary>
    public static void EnsureIds(IList<MonitorRule> rules)
    {
        var used = new HashSet<string>(StringComparer.Ordinal);
        foreach (MonitorRule rule in rules)
        {
            if (string.IsNullOrWhiteSpace(rule.Id) || !used.Add(rule.Id))
            {
                do
                {
                    rule.Id = Guid.NewGuid().ToString("N")[..8];
                } while (!used.Add(rule.Id));
            }
        }
    }

    /// <summary>A stored null list or text becomes empty, because the monitor reads them without checks.</summary>
    private static void Normalize(MonitorRule rule)
    {
        rule.Name ??= string.Empty;
        rule.Channels ??= Array.Empty<string>();
        rule.Providers ??= Array.Empty<string>();
        rule.Levels ??= Array.Empty<int>();
        rule.EventIds ??= string.Empty;
        rule.Text ??= string.Empty;
    }
}
