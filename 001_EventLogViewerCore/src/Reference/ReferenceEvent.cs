using System.Text.Json.Serialization;

namespace EventLogViewer.Core.Reference;

/// <summary>
/// One catalogued event in <c>data/evt-descriptions.json</c>: what a provider's event id means and
/// what its EventData values are. Read with the serializer's default options, so the JSON names
/// are exactly the attributes below.
/// </summary>
public sealed class ReferenceEvent
{
    /// <summary>The provider name; null or blank for an entry that applies to the id under any provider.</summary>
    [JsonPropertyName("provider")]
    public string? Provider { get; set; }

    /// <summary>The event id.</summary>
    [JsonPropertyName("eventId")]
    public int EventId { get; set; }

    /// <summary>A short headline; replaced by a translation overlay when there is one.</summary>
    [JsonPropertyName("title")]
    public string? Title { get; set; }

    /// <summary>One or two sentences; replaced by a translation overlay when there is one.</summary>
    [JsonPropertyName("short")]
    public string? Short { get; set; }

    /// <summary>The longer explanation: causes and what to check.</summary>
    [JsonPropertyName("full")]
    public string? Full { get; set; }

    /// <summary>How much attention the event deserves, e.g. "info", "warning", "critical".</summary>
    [JsonPropertyName("severityHint")]
    public string? SeverityHint { get; set; }

    /// <summary>The EventData values, by position.</summary>
    [JsonPropertyName("params")]
    public ReferenceParam[] Params { get; set; } = Array.Empty<ReferenceParam>();

    /// <summary>Related event ids.</summary>
    [JsonPropertyName("seeAlso")]
    public int[] SeeAlso { get; set; } = Array.Empty<int>();

    /// <summary>Keywords the entry can be found by.</summary>
    [JsonPropertyName("tags")]
    public string[] Tags { get; set; } = Array.Empty<string>();
}

/// <summary>One EventData value of a <see cref="ReferenceEvent"/>.</summary>
public sealed class ReferenceParam
{
    /// <summary>The value's position in the event's properties.</summary>
    [JsonPropertyName("index")]
    public int Index { get; set; }

    /// <summary>The Data element's name, e.g. <c>LogonType</c>.</summary>
    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    /// <summary>What the value is.</summary>
    [JsonPropertyName("meaning")]
    public string? Meaning { get; set; }

    /// <summary>"logonType" or "statusCode" to decode the value; when null, inferred from <see cref="Name"/>.</summary>
    [JsonPropertyName("lookup")]
    public string? Lookup { get; set; }
}

/// <summary>A decoded constant (a logon type, a status code): its name and a short explanation.</summary>
public sealed class ReferenceLookupEntry
{
    /// <summary>The constant's name.</summary>
    [JsonPropertyName("name")]
    public string? Name { get; set; }

    /// <summary>What the constant means, in a sentence.</summary>
    [JsonPropertyName("short")]
    public string? Short { get; set; }
}

/// <summary>How an event was found in the reference.</summary>
public enum ReferenceMatchKind
{
    /// <summary>The id is not catalogued.</summary>
    None,

    /// <summary>Provider and id matched.</summary>
    Exact,

    /// <summary>The provider differs, but exactly one entry carries the id.</summary>
    EventIdOnly,

    /// <summary>The app's name for <see cref="EventIdOnly"/>.</summary>
    ByEventId = EventIdOnly,

    /// <summary>Two or more providers catalogue the id; no meaning is guessed.</summary>
    Ambiguous
}

/// <summary>One EventData value with what the reference says about it.</summary>
/// <param name="Index">Position in the event's properties.</param>
/// <param name="Name">The value's name, or null when the reference does not describe it.</param>
/// <param name="Meaning">What the value is.</param>
/// <param name="Value">The value as recorded; null when the event has no value at that position.</param>
/// <param name="DecodedTitle">The decoded constant's name (a logon type, a status code).</param>
/// <param name="DecodedText">The decoded constant's explanation.</param>
public sealed record ExplainedParam(int Index, string? Name, string? Meaning, string? Value, string? DecodedTitle, string? DecodedText);
