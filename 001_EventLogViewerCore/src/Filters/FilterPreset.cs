/*
 * Stores named filter presets as JSON: a list in one file under the user's application-data
 * folder, plus single-preset files for sharing. Load and Import return an empty list or null,
 * without throwing, when a file is missing, unreadable or malformed, and they drop presets whose
 * name is blank. Save writes a temporary file and moves it over the target. Every read and write
 * uses the same serializer options.
 */
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.Encodings.Web;

namespace EventLogViewer.Core.Filters;

/// <summary>名前付きのフィルター設定。保存されているものは名前・条件・保存日時のみ。</summary>
public sealed class FilterPreset
{
    /// <summary>
    /// The explicit JSON names take precedence over the camel-case naming policy, so these keys
    /// stay fixed.
    /// </summary>
    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    /// <summary>保存時点のフィルター設定。読み込むコードで解釈するまで意味を持たない。</summary>
    [JsonPropertyName("filter")]
    public JsonElement Filter { get; set; }

    [JsonPropertyName("savedUtc")]
    public DateTime SavedUtc { get; set; }
}

/// <summary>
/// フィルター集合の保存先と、共有用ファイルの読み書き。
/// 読めないファイルは空の集合として扱い、保存は一時ファイルを経由する。
/// </summary>
public static class FilterPresetStore
{
    public const string FileName = "filters.json";

    /// <summary>共有用ファイルの拡張子。</summary>
    public const string FileExtension = ".elvfilter";

    public static string DirectoryPath => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "PelroDex", "EventLogViewer");

    public static string DefaultPath => Path.Combine(DirectoryPath, FileName);

    public static List<FilterPreset> Load(string? path = null)
    {
        string target = path ?? DefaultPath;
        // A missing file gives an empty list and creates nothing on disk.
        if (!File.Exists(target))
        {
            return new List<FilterPreset>();
        }
        try
        {
            string   text    = File.ReadAllText(target);
            var presets = JsonSerializer.Deserialize<List<FilterPreset>>(text, Options);
            // A JSON null document gives an empty list, and presets with a blank or whitespace
            // name are dropped.
            return presets?.Where(p => !string.IsNullOrWhiteSpace(p.Name)).ToList() ?? new List<FilterPreset>();
        }
        catch (Exception)
        {
            // A broken or unreadable file gives an empty list; a copy of it is kept beside it, so
            // the next Save does not destroy the saved set.
            try { File.Copy(target, target + ".bad", overwrite: true); } catch (Exception) { }
            return new List<FilterPreset>();
        }
    }

    /// <summary>アトミックな保存: 一時ファイルへ書いてから同一ボリュームへ移す。</summary>
    public static string Save(IEnumerable<FilterPreset> presets, string? path = null)
    {
        string target    = path ?? DefaultPath;
        string directory = Path.GetDirectoryName(target)!;
        Directory.CreateDirectory(directory);

        // The .tmp file sits beside the target. If writing fails, the exception propagates and the
        // previous target file is left as it was.
        string temp = target + ".tmp";
        File.WriteAllText(temp, JsonSerializer.Serialize(presets, Options));
        File.Move(temp, target, overwrite: true);
        return target;
    }

    /// <summary>単独の共有用ファイルへ書き出す。</summary>
    public static void Export(FilterPreset preset, string path)
    {
        // Writes straight to the path with no temporary file; unlike Import, failures propagate to
        // the caller.
        File.WriteAllText(path, JsonSerializer.Serialize(preset, Options));
    }

    public static FilterPreset? Import(string path)
    {
        try
        {
            var text = File.ReadAllText(path);
            var preset = JsonSerializer.Deserialize<FilterPreset>(text, Options);
            // A read or parse failure, a null document or a blank name all give null.
            return preset is null || string.IsNullOrWhiteSpace(preset.Name) ? null : preset;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Shared by Load, Save, Export and Import. Case-insensitive property matching lets files whose
    /// keys differ only in letter case still load.
    /// </summary>
    private static readonly JsonSerializerOptions Options = new()
    {
        PropertyNamingPolicy        = JsonNamingPolicy.CamelCase,
        PropertyNameCaseInsensitive = true,
        // 日本語などの文字を \uXXXX に倒さない JSON にする。
        WriteIndented               = true,
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
    };
}
