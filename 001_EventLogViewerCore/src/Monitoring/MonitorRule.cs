/*
 * A monitor rule persisted as camelCase JSON: EventMonitor.Start keeps only rules that are Enabled
 * and have channels, and turns each into an EventFilter through ToFilter, while the threshold
 * fields are read through HasThreshold and ThresholdWindow. Validate is the check that reports a
 * rule's errors, because ToFilter silently tolerates a bad event id list. Describe builds the same
 * settings into one readable line.
 */
using System.Text.Json.Serialization;
using EventLogViewer.Core.Filters;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.Monitoring;

// One watch rule: a filter (same shapes as everywhere else) plus the channels to watch and an
// optional "N events within M minutes" threshold (ThresholdCount <= 1 = fire on every match).
public sealed class MonitorRule
{
    /// <summary>
    /// The default id is the first 8 hex digits of a new GUID, so each new rule gets a short id;
    /// nothing in this class keeps ids unique.
    /// </summary>
    [JsonPropertyName("id")]
    public string Id { get; set; } = Guid.NewGuid().ToString("N")[..8];

    [JsonPropertyName("name")]
    public string Name { get; set; } = string.Empty;

    [JsonPropertyName("enabled")]
    public bool Enabled { get; set; } = true;

    [JsonPropertyName("channels")]
    public string[] Channels { get; set; } = Array.Empty<string>();

    [JsonPropertyName("providers")]
    public string[] Providers { get; set; } = Array.Empty<string>();

    [JsonPropertyName("eventIds")]
    public string EventIds { get; set; } = string.Empty;  // "4624,4627-4634"

    [JsonPropertyName("levels")]
    public int[] Levels { get; set; } = Array.Empty<int>();  // EventLevel ints

    [JsonPropertyName("text")]
    public string Text { get; set; } = string.Empty;

    [JsonPropertyName("textIsRegex")]
    public bool TextIsRegex { get; set; }

    [JsonPropertyName("textMatchCase")]
    public bool TextMatchCase { get; set; }

    [JsonPropertyName("thresholdCount")]
    public int ThresholdCount { get; set; }

    [JsonPropertyName("thresholdMinutes")]
    public int ThresholdMinutes { get; set; } = 10;

    [JsonPropertyName("notify")]
    public bool Notify { get; set; } = true;

    [JsonPropertyName("sound")]
    public bool Sound { get; set; } = true;

    /// <summary>
    /// Both parts are needed. A count of 0 or 1 means fire on every match, and ThresholdMinutes of
    /// 0 or less turns the threshold off even when the count is, for example, 5.
    /// </summary>
    [JsonIgnore]
    public bool HasThreshold => ThresholdCount > 1 && ThresholdMinutes > 0;

    /// <summary>
    /// The window is clamped to at least one minute, so a ThresholdMinutes of 0 or -3 still gives a
    /// one-minute window.
    /// </summary>
    [JsonIgnore]
    public TimeSpan ThresholdWindow => TimeSpan.FromMinutes(Math.Max(1, ThresholdMinutes));

    public EventFilter ToFilter()
    {
        // The parse result is discarded. If EventIds does not parse, the filter gets whatever
        // TryParse left in ids, which is why Validate reports id errors separately.
        EventIdCondition.TryParse(EventIds, out EventIdCondition ids, out _);
        return new EventFilter
        {
            Levels = Levels,
            Providers = Providers,
            EventIds = ids,
            Text = new TextQuery(Text, TextIsRegex, TextMatchCase)
        };
    }

    // True when the rule is complete enough to watch (never throws on bad edit mid-way).
    public bool Validate(out string? error)
    {
        error = null;
        if (string.IsNullOrWhiteSpace(Name))
        {
            error = Loc.T("core.ruleNoName");
            return false;
        }
        if (Channels.Length == 0)
        {
            error = Loc.T("core.ruleNoLog");
            return false;
        }
        // On failure, the parser's own message flows straight into error.
        if (!EventIdCondition.TryParse(EventIds, out _, out error))
        {
            return false;
        }
        // Only regex text is checked, because plain text cannot be malformed.
        if (!string.IsNullOrEmpty(Text) && TextIsRegex && !TextMatcher.TryValidate(Text, out error))
        {
            return false;
        }
        return true;
    }

    // Short description for the status line / tray balloon.
    public string Describe()
    {
        var parts = new List<string>(4);
        if (!string.IsNullOrWhiteSpace(EventIds))
        {
            parts.Add("Event ID " + EventIds);
        }
        if (Providers.Length > 0)
        {
            parts.Add("source " + string.Join(", ", Providers));
        }
        if (Levels.Length > 0)
        {
            parts.Add("level " + string.Join(", ", Levels));
        }
        if (!string.IsNullOrEmpty(Text))
        {
            parts.Add((TextIsRegex ? "regex " : "text ") + "“" + Text + "”");
        }
        // For example, EventIds "4624", channel Security and a threshold of 5 in 10 minutes yields
        // "Event ID 4624 in Security, threshold 5 in 10 min". Several criteria are joined with " ·
        // ".
        if (parts.Count == 0)
        {
            parts.Add("any event");
        }
        string where = string.Join(", ", Channels);
        string threshold = HasThreshold ? $", threshold {ThresholdCount} in {ThresholdMinutes} min" : string.Empty;
        return string.Join(" · ", parts) + " in " + where + threshold;
    }
}
