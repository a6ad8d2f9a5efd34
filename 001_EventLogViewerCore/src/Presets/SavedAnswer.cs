using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace EventLogViewer.Core.Presets;

// A named, saved event query: the human layer above raw XPath. Saving one captures the
// complete view — which logs to ask, the filter (Basic or Advanced, kept as opaque JSON so the
// engine stays GUI-agnostic exactly like a WorkspaceTab's), how the list is shaped (columns),
// and how recent the answer must be — so opening one reproduces the exact view, not just its data.
public sealed class SavedAnswer
{
    [JsonPropertyName("id")]
    public string Id { get; set; } = string.Empty;

    [JsonPropertyName("title")]
    public string Title { get; set; } = string.Empty;

    [JsonPropertyName("folder")]
    public string Folder { get; set; } = string.Empty;  // "/"-separated path, e.g. "Security/Logons"

    [JsonPropertyName("savedUtc")]
    public DateTime SavedUtc { get; set; }

    [JsonPropertyName("channels")]
    public string[] Channels { get; set; } = Array.Empty<string>();

    [JsonPropertyName("xpath")]
    public string XPath { get; set; } = EventXPath.All;

    [JsonPropertyName("columns")]
    public string[] Columns { get; set; } = Array.Empty<string>();

    [JsonPropertyName("range")]
    public string Range { get; set; } = "all";

    // The page's Basic/Advanced filter verbatim; default (not kept) = no post-filter.
    [JsonPropertyName("filter")]
    public JsonElement Filter { get; set; }

    // Pinned CustomColumn list verbatim (same rationale as Filter), default = none.
    [JsonPropertyName("customColumns")]
    public JsonElement CustomColumns { get; set; }

    [JsonIgnore]
    public bool HasFilter =>
        Filter.ValueKind is not (JsonValueKind.Undefined or JsonValueKind.Null);

    [JsonIgnore]
    public bool HasCustomColumns =>
        CustomColumns.ValueKind is not (JsonValueKind.Undefined or JsonValueKind.Null);
}

// The persistent answer book: one JSON file in AppData, owned from the UI thread.
// Loading and importing are best-effort and never throw up the stack.
public static class SavedAnswerStore
{
    public const string FileName = "answers.json";
    public const string FileExtension = ".elvanswer";  // single-answer export/import format

    // Folder paths are organizational, not data: cap segments and depth so a buggy import can
    // never fill the UI with garbage.
    public const int FolderMaxLength = 120;
    public const int FolderMaxDepth = 3;

    public static string DirectoryPath => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "PelroDex", "EventLogViewer");

    public static string DefaultPath => Path.Combine(DirectoryPath, FileName);

    public static List<SavedAnswer> Load(string? path = null)
    {
        string file = path ?? DefaultPath;
        if (!File.Exists(file))
        {
            return new List<SavedAnswer>();
        }
        try
        {
            string json = File.ReadAllText(file);
            if (string.IsNullOrWhiteSpace(json))
            {
                return new List<SavedAnswer>();
            }
            var loaded = JsonSerializer.Deserialize<List<SavedAnswer>>(json, Options);
            if (loaded is null)
            {
                return new List<SavedAnswer>();
            }
            // Entries without a title are dropped on load, so an untitled answer never survives a
            // round trip.
            var cleaned = loaded.Where(a => a is not null && !string.IsNullOrWhiteSpace(a.Title)).ToList();
            foreach (var answer in cleaned)
            {
                Normalize(answer);
            }
            // Runs after filtering so ids stay unique only among the answers actually kept.
            EnsureIds(cleaned);
            return cleaned;
        }
        catch (Exception)
        {
            // Any read or parse failure yields an empty book; a copy of the unreadable file is
            // kept beside it, so a later Save does not destroy the answers it holds.
            try { File.Copy(file, file + ".bad", overwrite: true); } catch (Exception) { }
            return new List<SavedAnswer>();
        }
    }

    public static string Save(IEnumerable<SavedAnswer> answers, string? path = null)
    {
        string file = path ?? DefaultPath;
        Directory.CreateDirectory(Path.GetDirectoryName(file)!);
        var list = answers.Where(a => a is not null).ToList();
        foreach (var answer in list)
        {
            Normalize(answer);
        }
        EnsureIds(list);
        // Write + replace so a crash mid-write can't truncate the book.
        string tmp = file + ".tmp";
        // The temp file sits beside the target so the move stays within one directory.
        File.WriteAllText(tmp, JsonSerializer.Serialize(list, Options));
        File.Move(tmp, file, overwrite: true);
        return file;
    }

    public static void EnsureIds(IList<SavedAnswer> answers)
    {
        var used = new HashSet<string>(StringComparer.Ordinal);
        foreach (var answer in answers)
        {
            // The first holder of an id keeps it; later duplicates and blank ids get fresh ones.
            if (string.IsNullOrWhiteSpace(answer.Id) || !used.Add(answer.Id))
            {
                do
                {
                    // Eight hex characters of a new GUID; the loop retries on the rare clash with
                    // an id already used in this book.
                    answer.Id = Guid.NewGuid().ToString("N")[..8];
                } while (!used.Add(answer.Id));
            }
        }
    }

    // Insert-or-update by Id, stamping SavedUtc. Returns the normalized saved answer.
    public static SavedAnswer Upsert(SavedAnswer answer, string? path = null)
    {
        ArgumentNullException.ThrowIfNull(answer);
        var answers = Load(path);
        Normalize(answer);
        answer.SavedUtc = DateTime.UtcNow;
        // A blank id always appends; EnsureIds then gives it an id, which the returned object
        // carries.
        int index = string.IsNullOrWhiteSpace(answer.Id)
            ? -1
            : answers.FindIndex(a => string.Equals(a.Id, answer.Id, StringComparison.Ordinal));
        if (index >= 0)
        {
            // Replaces the stored entry wholesale, so fields the caller left unset are not merged
            // from the old copy.
            answers[index] = answer;
        }
        else
        {
            answers.Add(answer);
        }
        EnsureIds(answers);
        Save(answers, path);
        return answer;
    }

    public static bool Remove(string id, string? path = null)
    {
        if (string.IsNullOrWhiteSpace(id))
        {
            return false;
        }
        var answers = Load(path);
        // Matching is ordinal and case-sensitive, the same rule EnsureIds uses.
        int removed = answers.RemoveAll(a => string.Equals(a.Id, id, StringComparison.Ordinal));
        if (removed == 0)
        {
            return false;
        }
        Save(answers, path);
        return true;
    }

    public static void Export(SavedAnswer answer, string path)
    {
        ArgumentNullException.ThrowIfNull(answer);
        Normalize(answer);
        // Written in place without the temp-file swap Save uses.
        File.WriteAllText(path, JsonSerializer.Serialize(answer, Options));
    }

    // Best-effort: null when the file can't be read/understood.
    public static SavedAnswer? Import(string path)
    {
        try
        {
            var answer = JsonSerializer.Deserialize<SavedAnswer>(File.ReadAllText(path), Options);
            if (answer is null || string.IsNullOrWhiteSpace(answer.Title))
            {
                return null;
            }
            Normalize(answer);
            // A cleared id makes Upsert append the import instead of overwriting an answer that
            // happens to share its id.
            answer.Id = string.Empty;  // let the target book assign its own id
            return answer;
        }
        catch (Exception)
        {
            return null;
        }
    }

    // Cap segments (120 chars each), trim control/whitespace, cap depth: folders are
    // organizational paths.
    public static string SanitizeFolder(string? folder)
    {
        if (string.IsNullOrWhiteSpace(folder))
        {
            return string.Empty;
        }
        string[] segments = folder
            .Replace('\\', '/')
            .Split('/', StringSplitOptions.RemoveEmptyEntries);
        var cleaned = new List<string>(FolderMaxDepth);
        int total = 0;
        foreach (string raw in segments)
        {
            // At most three segments are kept; deeper ones are dropped, not merged.
            if (cleaned.Count == FolderMaxDepth)
            {
                break;
            }
            string segment = new string(raw.Where(ch => !char.IsControl(ch)).ToArray()).Trim();
            // Segments of only dots are skipped so "." and ".." never appear as folders.
            if (segment.Length == 0 || segment.All(ch => ch == '.'))
            {
                continue;
            }
            if (segment.Length > FolderMaxLength)
            {
                segment = segment[..FolderMaxLength];
            }
            // The limit covers the whole joined path, separators included: a 100-char segment plus
            // "/" and a 30-char one is 131 > 120, so the second is dropped.
            int add = segment.Length + (cleaned.Count > 0 ? 1 : 0);
            if (total + add > FolderMaxLength)
            {
                break;
            }
            cleaned.Add(segment);
            total += add;
        }
        return string.Join("/", cleaned);
    }

    private static void Normalize(SavedAnswer answer)
    {
        answer.Title = (answer.Title ?? string.Empty).Trim();
        answer.Folder = SanitizeFolder(answer.Folder);
        answer.Channels = CleanNames(answer.Channels);
        answer.Columns = CleanNames(answer.Columns);
        // A missing element becomes an explicit JSON null so it serialises as "filter": null;
        // HasFilter stays false either way.
        if (answer.Filter.ValueKind is JsonValueKind.Undefined)
        {
            answer.Filter = NullElement;
        }
        if (answer.CustomColumns.ValueKind is JsonValueKind.Undefined)
        {
            answer.CustomColumns = NullElement;
        }
        if (string.IsNullOrWhiteSpace(answer.XPath))
        {
            answer.XPath = EventXPath.All;
        }
        if (string.IsNullOrWhiteSpace(answer.Range))
        {
            answer.Range = "all";
        }
        // An answer without a timestamp gets the current time, so any unstamped answer is dated at
        // its next normalisation.
        if (answer.SavedUtc == default)
        {
            answer.SavedUtc = DateTime.UtcNow;
        }
    }

    private static string[] CleanNames(string[]? names)
    {
        if (names is null)
        {
            return Array.Empty<string>();
        }
        return names.Where(n => !string.IsNullOrWhiteSpace(n)).ToArray();
    }

    private static readonly JsonElement NullElement =
        JsonDocument.Parse("null").RootElement.Clone();

    // Shared by the other per-user stores (settings, monitor rules, workspaces), which write the same JSON.
    internal static readonly JsonSerializerOptions Options = new()
    {
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        PropertyNameCaseInsensitive = true,
        WriteIndented = true,
        // Titles/folders may contain non-ASCII (ru/zh/etc.).
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    };
}
