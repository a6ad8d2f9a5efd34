using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.Presets;

/// <summary>
/// One curated view: which channels to read, what to keep and how to describe it. Shipping presets
/// as data means a new one is a content change, not a code change, and adding one can never break
/// an existing preset.
/// </summary>
public sealed class EventPreset
{
    [JsonPropertyName("id")]
    public string Id { get; set; } = string.Empty;

    [JsonPropertyName("title")]
    public string Title { get; set; } = string.Empty;

    [JsonPropertyName("description")]
    public string Description { get; set; } = string.Empty;

    [JsonPropertyName("category")]
    public string Category { get; set; } = string.Empty;

    [JsonPropertyName("channels")]
    public string[] Channels { get; set; } = Array.Empty<string>();

    /// <summary>The XPath body, without any time window; the window is applied by <see cref="EventXPath"/>.</summary>
    [JsonPropertyName("xpath")]
    public string XPath { get; set; } = "*";

    /// <summary>The columns worth showing for this preset. Empty means "use the defaults".</summary>
    [JsonPropertyName("columns")]
    public string[] Columns { get; set; } = Array.Empty<string>();

    [JsonPropertyName("defaultRange")]
    public string DefaultRange { get; set; } = "all";

    /// <summary>True when reading any of the channels needs elevation. Shown before the user relies on them.</summary>
    [JsonPropertyName("requiresAdmin")]
    public bool RequiresAdmin { get; set; }

    [JsonPropertyName("hint")]
    public string? Hint { get; set; }
}

/// <summary>The curated presets, loaded once at start-up from <c>data/presets.json</c>.</summary>
/// <remarks>
/// A missing or malformed file degrades to an empty catalogue rather than preventing the window
/// from opening: the manual, the per-channel view and the evidence export never depend on it.
/// </remarks>
public sealed class PresetCatalog
{
    public const string FileName = "presets.json";

    public static PresetCatalog Empty { get; } = new(Array.Empty<EventPreset>(), source: null);

    private PresetCatalog(IReadOnlyList<EventPreset> presets, string? source)
    {
        Presets = presets;
        SourcePath = source;
    }

    public IReadOnlyList<EventPreset> Presets { get; }

    /// <summary>The file the catalogue was read from, or null when nothing was found.</summary>
    public string? SourcePath { get; }

    /// <summary>
    /// Loads the catalogue. <paramref name="explicitPath"/> overrides discovery for tests; without it
    /// the file is searched for beside the executable and in the usual shipping locations.
    /// </summary>
    public static PresetCatalog Load(string? explicitPath = null)
    {
        var path = explicitPath ?? Locate();
        if (path is null || !System.IO.File.Exists(path))
        {
            return Empty;
        }

        try
        {
            using var stream = System.IO.File.OpenRead(path);
            using var document = System.Text.Json.JsonDocument.Parse(stream);
            // If the root has no presets array, the result is the empty catalogue, the same as for
            // a missing file.
            if (!document.RootElement.TryGetProperty("presets", out var list) ||
                list.ValueKind != System.Text.Json.JsonValueKind.Array)
            {
                return Empty;
            }

            var presets = new List<EventPreset>();
            foreach (var element in list.EnumerateArray())
            {
                var preset = System.Text.Json.JsonSerializer.Deserialize<EventPreset>(element);
                // Presets without an id are dropped, because the id builds every translation key
                // in ForUi.
                if (preset is not null && !string.IsNullOrWhiteSpace(preset.Id))
                {
                    presets.Add(preset);
                }
            }

            return new PresetCatalog(presets, path);
        }
        catch (System.Exception)
        {
            return Empty;
        }
    }

    private static string? Locate()
    {
        var candidates = new List<string>
        {
            System.IO.Path.Combine(AppContext.BaseDirectory, "data", FileName),
        };

        var dir = new System.IO.DirectoryInfo(AppContext.BaseDirectory);
        // This is the same upward search as the event reference: up to eight ancestors, and the
        // first existing path wins.
        for (var i = 0; i < 8 && dir is not null; i++, dir = dir.Parent)
        {
            candidates.Add(System.IO.Path.Combine(dir.FullName, "data", FileName));
        }

        return candidates.Find(System.IO.File.Exists);
    }

    /// <summary>The UI-facing view: translated text falls back to the catalogue's own.</summary>
    public object[] ForUi() => Presets.Select(p => (object)new
    {
        id = p.Id,
        title = Loc.TOr("preset." + p.Id + ".title", p.Title),
        desc = Loc.TOr("preset." + p.Id + ".desc", p.Description),
        category = p.Category,
        channels = p.Channels,
        filter = EventXPath.WithinLast(p.XPath, p.DefaultRange),
        defaultRange = p.DefaultRange,
        requiresAdmin = p.RequiresAdmin,
        hint = (string.IsNullOrEmpty(p.Hint) ? p.Hint : Loc.TOr("preset." + p.Id + ".hint", p.Hint!)),
        all = p.Channels.Length >= 1,
    }).ToArray();
}
