using System.Globalization;
using System.Text.Json;

namespace EventLogViewer.Core.I18n;

/// <summary>
/// Holds the text catalogs by language and the one chosen for display. A catalog is a flat JSON
/// object of key to text; placeholders are written <c>{name}</c>. English is compiled into the
/// library; more languages (or corrections) come from <c>locales/&lt;language&gt;.json</c> files.
/// </summary>
public sealed class LocalizationService
{
    /// <summary>The language every other catalog falls back to.</summary>
    public const string DefaultLanguage = "en";

    private const string ResourcePrefix = "EventLogViewer.Core.I18n.";

    private readonly Dictionary<string, Dictionary<string, string>> _catalogs = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>The language in use; English until another is chosen.</summary>
    public string CurrentLanguage { get; private set; } = DefaultLanguage;

    /// <summary>The languages that have a catalog loaded.</summary>
    public IEnumerable<string> AvailableLanguages => _catalogs.Keys;

    /// <summary>Loads the catalogs compiled into this library.</summary>
    public void LoadEmbedded()
    {
        var assembly = typeof(LocalizationService).Assembly;
        foreach (var name in assembly.GetManifestResourceNames())
        {
            if (!name.StartsWith(ResourcePrefix, StringComparison.Ordinal) || !name.EndsWith(".json", StringComparison.Ordinal))
                continue;
            string language = name[ResourcePrefix.Length..^".json".Length];
            if (ReadEmbedded(language) is { } catalog) Merge(language, catalog);
        }
    }

    /// <summary>
    /// Loads every <c>&lt;language&gt;.json</c> in <paramref name="folder"/>. Its texts win over
    /// the embedded ones for the same key. A missing folder or an unreadable file is skipped, so a
    /// damaged translation never stops the program from starting.
    /// </summary>
    public void LoadFromFolder(string folder)
    {
        if (!Directory.Exists(folder)) return;
        foreach (var file in Directory.EnumerateFiles(folder, "*.json"))
        {
            try
            {
                var catalog = JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(file));
                if (catalog is not null) Merge(Path.GetFileNameWithoutExtension(file), catalog);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException) { }
        }
    }

    /// <summary>
    /// Chooses <paramref name="language"/>, or its neutral parent ("de" for "de-AT") when only that
    /// is loaded. Returns false, changing nothing, when no catalog fits.
    /// </summary>
    public bool SetLanguage(string language)
    {
        if (string.IsNullOrWhiteSpace(language)) return false;
        string name = language.Trim();
        if (!_catalogs.ContainsKey(name))
        {
            int dash = name.IndexOf('-');
            if (dash <= 0 || !_catalogs.ContainsKey(name[..dash])) return false;
            name = name[..dash];
        }
        CurrentLanguage = _catalogs.Keys.First(k => k.Equals(name, StringComparison.OrdinalIgnoreCase));
        return true;
    }

    /// <summary>Chooses the Windows display language when a catalog fits it, English otherwise.</summary>
    public void SetSystemLanguage()
    {
        if (!SetLanguage(CultureInfo.CurrentUICulture.Name))
            CurrentLanguage = DefaultLanguage;
    }

    /// <summary>
    /// The texts the page renders with: English, overlaid with the current language, so a key the
    /// translation lacks still shows English rather than nothing.
    /// </summary>
    public IReadOnlyDictionary<string, string> CurrentCatalog()
    {
        var result = new Dictionary<string, string>(StringComparer.Ordinal);
        foreach (var language in new[] { DefaultLanguage, CurrentLanguage })
        {
            if (!_catalogs.TryGetValue(language, out var catalog)) continue;
            foreach (var (key, text) in catalog)
                if (!string.IsNullOrEmpty(text)) result[key] = text;
        }
        return result;
    }

    /// <summary>The text for <paramref name="key"/> in the current language, then English; null when neither has it.</summary>
    public string? Find(string key)
    {
        if (_catalogs.TryGetValue(CurrentLanguage, out var current) && current.TryGetValue(key, out var text) && !string.IsNullOrEmpty(text))
            return text;
        if (_catalogs.TryGetValue(DefaultLanguage, out var english) && english.TryGetValue(key, out text) && !string.IsNullOrEmpty(text))
            return text;
        return null;
    }

    /// <summary>The catalog compiled in for <paramref name="language"/>, or null when there is none.</summary>
    internal static Dictionary<string, string>? ReadEmbedded(string language)
    {
        using var stream = typeof(LocalizationService).Assembly
            .GetManifestResourceStream(ResourcePrefix + language + ".json");
        return stream is null ? null : JsonSerializer.Deserialize<Dictionary<string, string>>(stream);
    }

    private void Merge(string language, Dictionary<string, string> catalog)
    {
        if (!_catalogs.TryGetValue(language, out var existing))
            _catalogs[language] = existing = new Dictionary<string, string>(StringComparer.Ordinal);
        foreach (var (key, text) in catalog) existing[key] = text;
    }
}
