using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.Json;
using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Reference;

/// <summary>Reference descriptions for Windows events, loaded from <c>data/evt-descriptions.json</c>.</summary>
/// <remarks>
/// The catalog is deliberately static and loaded once at start-up: looking up an event is a
/// dictionary hit, never touches the network and adds nothing to the Windows Event Log.
///
/// Lookup order is (provider, id) → id alone → nothing. Many identifiers (for example 4624)
/// exist under a dozen providers with entirely different meanings, so `id alone` is used only
/// when exactly one entry carries that identifier; otherwise the match is reported as ambiguous
/// so the caller can say "this identifier exists in several providers" instead of guessing.
/// </remarks>
public sealed class EventReference
{
    public const string FileName = "evt-descriptions.json";

    /// <summary>An empty reference; returned whenever the catalog cannot be found or read.</summary>
    public static EventReference Empty { get; } = new(Array.Empty<ReferenceEvent>(),
        new Dictionary<int, ReferenceLookupEntry>(), new Dictionary<string, ReferenceLookupEntry>(
            StringComparer.OrdinalIgnoreCase), source: null);

    private readonly Dictionary<(string Provider, int Id), ReferenceEvent> _byPair;
    private readonly Dictionary<int, List<ReferenceEvent>> _byId;
    private readonly Dictionary<int, ReferenceLookupEntry> _logonTypes;
    private readonly Dictionary<string, ReferenceLookupEntry> _statusCodes;

    private EventReference(IReadOnlyList<ReferenceEvent> events,
        Dictionary<int, ReferenceLookupEntry> logonTypes,
        Dictionary<string, ReferenceLookupEntry> statusCodes, string? source)
    {
        Events = events;
        SourcePath = source;
        _logonTypes = logonTypes;
        _statusCodes = statusCodes;

        _byPair = new Dictionary<(string, int), ReferenceEvent>(events.Count);
        _byId = new Dictionary<int, List<ReferenceEvent>>(events.Count);
        foreach (var e in events)
        {
            // Providers are compared trimmed and lower-cased, so the same provider in another
            // casing maps to one key. A duplicate (provider, id) pair replaces the earlier entry
            // here but stays in the id group below, so that id is then reported as ambiguous.
            _byPair[(Normalize(e.Provider), e.EventId)] = e;
            if (!_byId.TryGetValue(e.EventId, out var group))
            {
                _byId[e.EventId] = group = new List<ReferenceEvent>();
            }
            group.Add(e);
        }
    }

    public IReadOnlyList<ReferenceEvent> Events { get; }

    /// <summary>Logon types are engine-enforced constants, not per-event opinions, so they are
    /// kept in one place and consulted for every Security event that carries a logon type.</summary>
    public IReadOnlyDictionary<int, ReferenceLookupEntry> LogonTypes => _logonTypes;

    /// <summary>NTSTATUS / Kerberos failure codes, keyed by their decimal value as text.</summary>
    public IReadOnlyDictionary<string, ReferenceLookupEntry> StatusCodes => _statusCodes;

    /// <summary>The file this catalog came from, or null for <see cref="Empty"/>.</summary>
    public string? SourcePath { get; }

    public bool IsEmpty => Events.Count == 0;

    /// <summary>Loads the catalog, optionally overlaid with a translation.</summary>
    /// <remarks>
    /// The English base is always read first and is authoritative: a malformed or
    /// partially-translated overlay loses the work it fails to cover, never the rest of the UI.
    /// Overlay files live beside the base and are named <c>evt-descriptions.{language}.json</c>.
    /// </remarks>
    public static EventReference Load(string? explicitPath = null, string? language = null)
    {
        var path = explicitPath ?? Locate();
        if (path is null || !File.Exists(path))
        {
            return Empty;
        }

        try
        {
            using var stream = File.OpenRead(path);
            using var document = JsonDocument.Parse(stream);
            var root = document.RootElement;

            var events = new List<ReferenceEvent>();
            if (root.TryGetProperty("events", out var list) && list.ValueKind == JsonValueKind.Array)
            {
                foreach (var element in list.EnumerateArray())
                {
                    var parsed = JsonSerializer.Deserialize<ReferenceEvent>(element);
                    // Entries that fail to bind to an event, or have an id of zero or less, are
                    // skipped. A wrong-shaped element throws instead, which empties the whole
                    // catalogue through the catch below.
                    if (parsed is not null && parsed.EventId > 0)
                    {
                        events.Add(parsed);
                    }
                }
            }

            var logonTypes = new Dictionary<int, ReferenceLookupEntry>();
            if (root.TryGetProperty("logonTypes", out var lt) && lt.ValueKind == JsonValueKind.Object)
            {
                foreach (var property in lt.EnumerateObject())
                {
                    // Non-numeric logon-type keys are dropped silently and do not fail the load.
                    if (int.TryParse(property.Name, NumberStyles.Integer, CultureInfo.InvariantCulture, out var key))
                    {
                        var entry = JsonSerializer.Deserialize<ReferenceLookupEntry>(property.Value);
                        if (entry is not null)
                        {
                            logonTypes[key] = entry;
                        }
                    }
                }
            }

            var statusCodes = new Dictionary<string, ReferenceLookupEntry>(StringComparer.OrdinalIgnoreCase);
            if (root.TryGetProperty("statusCodes", out var sc) && sc.ValueKind == JsonValueKind.Object)
            {
                foreach (var property in sc.EnumerateObject())
                {
                    var entry = JsonSerializer.Deserialize<ReferenceLookupEntry>(property.Value);
                    if (entry is not null)
                    {
                        // Keys are stored as written, and the ignore-case comparer lets
                        // "0xc000006d" match "0xC000006D".
                        statusCodes[property.Name] = entry;
                    }
                }
            }

            // The overlay is applied before the indexes are built, but it never touches provider
            // or id, so the index keys are unaffected by it.
            ApplyTranslation(path, language, events, logonTypes, statusCodes);

            return new EventReference(events, logonTypes, statusCodes, path);
        }
        catch (Exception)
        {
            // A corrupt or partially written catalog must never stop the viewer from opening. An
            // empty reference simply shows raw data until the file is repaired.
            return Empty;
        }
    }

    /// <summary>Overlays a translation file onto the loaded catalog.</summary>
    /// <remarks>
    /// English stays the fallback for everything the overlay does not cover, so a partially
    /// translated file degrades gracefully instead of blanking those events. The overlay carries
    /// display text only; provider, event id and parameter positions belong to the engine and are
    /// never taken from it.
    /// </remarks>
    private static void ApplyTranslation(string basePath, string? language,
        List<ReferenceEvent> events, Dictionary<int, ReferenceLookupEntry> logonTypes,
        Dictionary<string, ReferenceLookupEntry> statusCodes)
    {
        if (string.IsNullOrWhiteSpace(language) ||
            language.Equals("en", StringComparison.OrdinalIgnoreCase))
        {
            return;
        }

        var directory = Path.GetDirectoryName(basePath);
        if (directory is null)
        {
            return;
        }

        // "de-DE" falls back to "de" when there is no regional file.
        var candidates = new List<string> { language };
        var dash = language.IndexOf('-');
        if (dash > 0)
        {
            candidates.Add(language[..dash]);
        }

        string? overlayPath = null;
        foreach (var candidate in candidates)
        {
            var path = Path.Combine(directory, "evt-descriptions." + candidate + ".json");
            if (File.Exists(path))
            {
                overlayPath = path;
                break;
            }
        }

        if (overlayPath is null)
        {
            return;
        }

        try
        {
            using var stream = File.OpenRead(overlayPath);
            using var document = JsonDocument.Parse(stream);
            var root = document.RootElement;

            if (root.TryGetProperty("events", out var eventTexts) &&
                eventTexts.ValueKind == JsonValueKind.Object)
            {
                foreach (var e in events)
                {
                    // The key is built from the base entry's own provider, so an overlay entry
                    // whose provider or id matches no base event is simply ignored.
                    var key = TranslationKey(e.Provider, e.EventId);
                    if (!eventTexts.TryGetProperty(key, out var texts) ||
                        texts.ValueKind != JsonValueKind.Object)
                    {
                        continue;
                    }
                    // Only title and short are overlaid. Full text, parameters and severity always
                    // stay as the base file has them. A blank or non-string value keeps the
                    // English text, because Text returns null for it.
                    e.Title = Text(texts, "title") ?? e.Title;
                    e.Short = Text(texts, "short") ?? e.Short;
                }
            }

            if (root.TryGetProperty("logonTypes", out var lt) && lt.ValueKind == JsonValueKind.Object)
            {
                foreach (var pair in logonTypes)
                {
                    var key = pair.Key.ToString(CultureInfo.InvariantCulture);
                    if (!lt.TryGetProperty(key, out var texts) || texts.ValueKind != JsonValueKind.Object)
                    {
                        continue;
                    }
                    // This changes the shared lookup entry in place. That is safe only because
                    // these dictionaries are freshly built by this load and not yet published.
                    pair.Value.Name = Text(texts, "name") ?? pair.Value.Name;
                    pair.Value.Short = Text(texts, "short") ?? pair.Value.Short;
                }
            }

            if (root.TryGetProperty("statusCodes", out var sc) && sc.ValueKind == JsonValueKind.Object)
            {
                foreach (var pair in statusCodes)
                {
                    // Lookup of a property in a JsonElement is case-sensitive, unlike the
                    // statusCodes dictionary. The overlay key must therefore match the base file's
                    // spelling exactly.
                    if (!sc.TryGetProperty(pair.Key, out var texts) || texts.ValueKind != JsonValueKind.Object)
                    {
                        continue;
                    }
                    pair.Value.Name = Text(texts, "name") ?? pair.Value.Name;
                    pair.Value.Short = Text(texts, "short") ?? pair.Value.Short;
                }
            }
        }
        catch (Exception)
        {
            // A bad overlay keeps the English text already loaded; never lose lookups over it.
        }
    }

    /// <summary>The stable key a translation overlay uses for one event.</summary>
    /// <remarks>
    /// Provider plus identifier, because identifiers repeat across providers with different
    /// meanings. The pair is lower-cased and joined so the file reads sensibly and the key does
    /// not depend on how the provider happens to be capitalised.
    /// </remarks>
    public static string TranslationKey(string? provider, int eventId) =>
        Normalize(provider) + "|" + eventId.ToString(CultureInfo.InvariantCulture);

    private static string? Text(JsonElement obj, string name)
    {
        if (!obj.TryGetProperty(name, out var element) ||
            element.ValueKind != JsonValueKind.String ||
            string.IsNullOrWhiteSpace(element.GetString()))
        {
            return null;
        }
        return element.GetString();
    }

    private static string? Locate()
    {
        // Shipped as content beside the executable, so the published single file, the portable
        // build and a source checkout all resolve through the same relative location.
        var candidates = new List<string>
        {
            Path.Combine(AppContext.BaseDirectory, "data", FileName),
        };

        var dir = new DirectoryInfo(AppContext.BaseDirectory);
        // This walks up to eight ancestor directories, starting at the base directory itself, so a
        // build output folder deep in a source tree still finds the repository's data folder. The
        // first existing path wins.
        for (var i = 0; i < 8 && dir is not null; i++, dir = dir.Parent)
        {
            candidates.Add(Path.Combine(dir.FullName, "data", FileName));
        }

        return candidates.Find(File.Exists);
    }

    /// <summary>
    /// Null and whitespace-only providers all become the empty string, so provider-less entries
    /// share one key per id.
    /// </summary>
    private static string Normalize(string? provider) => (provider ?? string.Empty).Trim().ToLowerInvariant();

    /// <summary>
    /// Resolves an event identifier, preferring a provider match and degrading honestly when the
    /// identifier alone is not unambiguous.
    /// </summary>
    public (ReferenceEvent? Event, ReferenceMatchKind Match) Lookup(string? provider, int eventId)
    {
        if (_byPair.TryGetValue((Normalize(provider), eventId), out var exact))
        {
            return (exact, ReferenceMatchKind.Exact);
        }

        if (!_byId.TryGetValue(eventId, out var group) || group.Count == 0)
        {
            return (null, ReferenceMatchKind.None);
        }

        // One catalogued meaning is trusted even when the provider differs; two or more give no
        // event at all, so the caller never shows a guessed meaning.
        return group.Count == 1 ? (group[0], ReferenceMatchKind.EventIdOnly) : (null, ReferenceMatchKind.Ambiguous);
    }

    /// <summary>Every catalogued meaning of an identifier, for the learn view and search.</summary>
    public IReadOnlyList<ReferenceEvent> ByEventId(int eventId) =>
        _byId.TryGetValue(eventId, out var group) ? group : new List<ReferenceEvent>();

    public ReferenceLookupEntry? LogonType(string? raw)
    {
        var value = ParseNumber(raw);
        // The cast to int drops the high bits, so an out-of-range number may still hit a small
        // key.
        return value is null || !_logonTypes.TryGetValue((int)value.Value, out var entry) ? null : entry;
    }

    public ReferenceLookupEntry? StatusCode(string? raw)
    {
        if (string.IsNullOrWhiteSpace(raw))
        {
            return null;
        }

        // Accept the catalogue's own keys ("0xC000006D") as well as decimal renderings
        // ("-1073741808"), so a resolver never has to know which form the log chose.
        var trimmed = raw.Trim();
        if (_statusCodes.TryGetValue(trimmed, out var direct))
        {
            return direct;
        }

        var value = ParseNumber(trimmed);
        if (value is null)
        {
            return null;
        }

        // A negative decimal like "-1073741808" becomes its 32-bit pattern through the uint cast
        // and is looked up as an eight-digit upper-case hex key ("0x" plus "X8"). Catalogue keys
        // written any other way can only match the direct lookup above.
        var hex = "0x" + ((uint)value.Value).ToString("X8", CultureInfo.InvariantCulture);
        return _statusCodes.TryGetValue(hex, out var byHex) ? byHex : null;
    }

    /// <summary>
    /// Parses the loosely formatted numbers event logs emit: decimal, "0x" hex, and the signed
    /// decimal renderings status codes often appear as.
    /// </summary>
    internal static long? ParseNumber(string? raw)
    {
        if (string.IsNullOrWhiteSpace(raw))
        {
            return null;
        }

        var trimmed = raw.Trim();
        if (trimmed.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
        {
            // HexNumber allows no sign or prefix, which is why "0x" is cut off first. Up to 16 hex
            // digits fit, and a top bit set gives a negative long.
            return long.TryParse(trimmed.AsSpan(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var hex)
                ? hex
                : null;
        }

        return long.TryParse(trimmed, NumberStyles.Integer, CultureInfo.InvariantCulture, out var value) ? value : null;
    }

    private static string? InferLookup(string name)
    {
        return name switch
        {
            "LogonType" => "logonType",
            "Status" or "SubStatus" => "statusCode",
            _ => null,
        };
    }

    /// <summary>Resolves one raw event into an explanation, pairing each value with its meaning.</summary>
    public ExplainedEvent Explain(EventRow row)
    {
        var (entry, match) = Lookup(row.Provider, row.EventId);
        var values = row.Properties;

        if (entry is null)
        {
            // With no confident match, every value is still listed by position. The match kind
            // tells the user why no names appear.
            var raw = new List<ExplainedParam>(values.Length);
            for (var i = 0; i < values.Length; i++)
            {
                raw.Add(new ExplainedParam(i, null, null, values[i], null, null));
            }
            return new ExplainedEvent(match, null, null, null, null, raw, Array.Empty<int>(), Array.Empty<string>(), null);
        }

        var parameters = new List<ExplainedParam>();
        var described = new HashSet<int>();

        foreach (var parameter in entry.Params)
        {
            // Indexes described here are marked so the fill-in loop below does not add them a
            // second time.
            described.Add(parameter.Index);
            // An index outside the recorded values yields a null value, while the parameter's name
            // and meaning are still shown.
            var value = parameter.Index >= 0 && parameter.Index < values.Length ? values[parameter.Index] : null;

            string? decodedName = null;
            string? decodedShort = null;
            // An explicit lookup in the catalogue wins. Otherwise, only the exact parameter names
            // mapped in InferLookup are decoded.
            var lookup = parameter.Lookup ?? InferLookup(parameter.Name);
            switch (lookup)
            {
                case "logonType":
                    var logonType = LogonType(value);
                    if (logonType is not null)
                    {
                        decodedName = logonType.Name;
                        decodedShort = logonType.Short;
                    }
                    break;
                case "statusCode":
                    var status = StatusCode(value);
                    if (status is not null)
                    {
                        decodedName = status.Name;
                        decodedShort = status.Short;
                    }
                    break;
            }

            parameters.Add(new ExplainedParam(parameter.Index, parameter.Name, parameter.Meaning, value, decodedName, decodedShort));
        }

        // Values the catalogue does not yet describe are still shown, so coverage never means
        // silence: a new revision's extra field is visible before its meaning is written.
        for (var i = 0; i < values.Length; i++)
        {
            if (!described.Contains(i))
            {
                parameters.Add(new ExplainedParam(i, null, null, values[i], null, null));
            }
        }

        // Described and undescribed values are merged into value order. A catalogue that lists the
        // same index twice produces two rows here.
        parameters.Sort((a, b) => a.Index.CompareTo(b.Index));

        return new ExplainedEvent(match, entry.Title, entry.Short, entry.Full, entry.SeverityHint,
            parameters, entry.SeeAlso, entry.Tags, entry.Provider);
    }
}
