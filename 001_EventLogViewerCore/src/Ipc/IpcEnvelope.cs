using System.Globalization;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace EventLogViewer.Core.Ipc;

/// <summary>What a frame between the page and the host is.</summary>
public enum IpcKind
{
    /// <summary>The page asks; <see cref="IpcEnvelope.Command"/> names the handler.</summary>
    [JsonStringEnumMemberName("request")] Request,

    /// <summary>The host answers a request, successfully or not (<see cref="IpcEnvelope.Ok"/>).</summary>
    [JsonStringEnumMemberName("response")] Response,

    /// <summary>The host tells the page something unasked; <see cref="IpcEnvelope.Command"/> is the event name.</summary>
    [JsonStringEnumMemberName("event")] Event
}

/// <summary>
/// One message on the WebView2 channel, as JSON text:
/// <c>{"kind":"request","id":"7","command":"ui.getWindow","payload":{…}}</c>, answered by
/// <c>{"kind":"response","id":"7","ok":true,"payload":{…}}</c> or
/// <c>{"kind":"response","id":"7","ok":false,"error":"…"}</c>; events are
/// <c>{"kind":"event","command":"event:…","payload":{…}}</c>.
/// </summary>
public sealed class IpcEnvelope
{
    /// <summary>
    /// The options for every payload: camelCase on the wire, matched without regard to case on
    /// the way in, so the page's camelCase fields bind to the PascalCase parameters of the
    /// positional request records.
    /// </summary>
    public static JsonSerializerOptions JsonOptions { get; } = new()
    {
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        PropertyNameCaseInsensitive = true,
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
        Converters = { new JsonStringEnumConverter<IpcKind>() },
    };

    /// <summary>Whether the frame is a request, a response or an event.</summary>
    [JsonPropertyName("kind")]
    public IpcKind Kind { get; init; }

    /// <summary>Pairs a response with its request; the page may send it as a string or a number.</summary>
    [JsonPropertyName("id")]
    [JsonConverter(typeof(CorrelationIdConverter))]
    public string? CorrelationId { get; init; }

    /// <summary>The command of a request, or the name of an event.</summary>
    [JsonPropertyName("command")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public string? Command { get; init; }

    /// <summary>For a response: true on success, false with <see cref="Error"/> on failure.</summary>
    [JsonPropertyName("ok")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public bool? Ok { get; init; }

    /// <summary>For a failed response: the message shown to the reader.</summary>
    [JsonPropertyName("error")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public string? Error { get; init; }

    /// <summary>The request's arguments, the response's result or the event's data; null when there are none.</summary>
    [JsonPropertyName("payload")]
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public JsonElement? Payload { get; init; }

    /// <summary>Reads a frame; null for the JSON literal null. Malformed text throws <see cref="JsonException"/>.</summary>
    public static IpcEnvelope? Deserialize(string json) => JsonSerializer.Deserialize<IpcEnvelope>(json, JsonOptions);

    /// <summary>The frame as JSON text.</summary>
    public string Serialize() => JsonSerializer.Serialize(this, JsonOptions);

    /// <summary>The payload as <typeparamref name="T"/>, or default when the frame has none.</summary>
    public T? PayloadAs<T>() =>
        Payload is { ValueKind: not (JsonValueKind.Null or JsonValueKind.Undefined) } payload
            ? payload.Deserialize<T>(JsonOptions)
            : default;

    /// <summary>A successful answer to the request <paramref name="correlationId"/>.</summary>
    public static IpcEnvelope Response(string? correlationId, object? payload) => new()
    {
        Kind = IpcKind.Response,
        CorrelationId = correlationId,
        Ok = true,
        Payload = ToElement(payload),
    };

    /// <summary>A failed answer to the request <paramref name="correlationId"/>.</summary>
    public static IpcEnvelope Fail(string? correlationId, string message) => new()
    {
        Kind = IpcKind.Response,
        CorrelationId = correlationId,
        Ok = false,
        Error = message,
    };

    /// <summary>An event the host raises on its own, such as scan progress.</summary>
    public static IpcEnvelope EventFrame(string name, object? payload) => new()
    {
        Kind = IpcKind.Event,
        Command = name,
        Payload = ToElement(payload),
    };

    // Serialized by runtime type, so anonymous objects keep all their members.
    private static JsonElement? ToElement(object? payload) =>
        payload is null ? null : JsonSerializer.SerializeToElement(payload, payload.GetType(), JsonOptions);

    private sealed class CorrelationIdConverter : JsonConverter<string?>
    {
        public override bool HandleNull => false;

        public override string? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options) =>
            reader.TokenType == JsonTokenType.Number
                ? (reader.TryGetInt64(out long n) ? n.ToString(CultureInfo.InvariantCulture) : reader.GetDouble().ToString(CultureInfo.InvariantCulture))
                : reader.GetString();

        public override void Write(Utf8JsonWriter writer, string? value, JsonSerializerOptions options) =>
            writer.WriteStringValue(value);
    }
}
