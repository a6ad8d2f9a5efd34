/*
 * Tests IpcEnvelope, the JSON frame exchanged between the page and the host. A request's camelCase
 * payload must bind into the PascalCase positional records declared here, with absent members
 * taking their defaults. Responses, failures and event frames are serialized and parsed back to
 * check their kind, id, ok, error, command and payload properties on the wire.
 */
using System.Text.Json;
using EventLogViewer.Core.Ipc;
using Xunit;

namespace EventLogViewer.Core.Tests.Ipc;

public class IpcEnvelopeTests
{
    // Shaped like the app's request records: positional, PascalCase, with defaults.
    private sealed record WindowRequest(int Offset, int Limit, bool WithDescriptions = true);
    private sealed record DataPair(string Name, string Value);
    private sealed record FilterRequest(int[] Levels, string EventIds, long? FromUtc = null, DataPair[]? Data = null);

    /// <summary>
    /// Serializes and reparses the frame, so tests see the raw property names on the wire.
    /// </summary>
    private static JsonElement Parse(IpcEnvelope frame) => JsonDocument.Parse(frame.Serialize()).RootElement;

    [Fact]
    public void ARequestFromThePageBindsItsCamelCasePayloadIntoPositionalRecords()
    {
        var request = IpcEnvelope.Deserialize(
            """{"kind":"request","id":7,"command":"ui.setFilter","payload":{"levels":[1,2],"eventIds":"4624","fromUtc":1700000000000,"data":[{"name":"User","value":"bob"}]}}""")!;

        Assert.Equal(IpcKind.Request, request.Kind);
        // A numeric id on the wire reads back as the string "7".
        Assert.Equal("7", request.CorrelationId);
        Assert.Equal("ui.setFilter", request.Command);
        var filter = request.PayloadAs<FilterRequest>()!;
        Assert.Equal(new[] { 1, 2 }, filter.Levels);
        Assert.Equal("4624", filter.EventIds);
        Assert.Equal(1700000000000, filter.FromUtc);
        // Records compare by value, so this checks both the name and the value of the single data
        // pair.
        Assert.Equal(new DataPair("User", "bob"), Assert.Single(filter.Data!));

        var window = IpcEnvelope.Deserialize("""{"kind":"request","id":"a1","command":"ui.getWindow","payload":{"offset":5,"limit":10}}""")!;
        // withDescriptions is absent from the payload, so it takes its default of true.
        Assert.Equal(new WindowRequest(5, 10, true), window.PayloadAs<WindowRequest>());
        // A request without a payload gives null from PayloadAs, not a default record.
        Assert.Null(IpcEnvelope.Deserialize("""{"kind":"request","id":"a2","command":"ui.exitApp"}""")!.PayloadAs<WindowRequest>());
        // Malformed input throws JsonException rather than returning null.
        Assert.Throws<JsonException>(() => IpcEnvelope.Deserialize("not json"));
    }

    [Fact]
    public void AResponseRoundTripsWithItsPayloadInCamelCase()
    {
        using var doc = JsonDocument.Parse("""{"x":1}""");
        var when = new DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc);
        // The PascalCase members Rows and Filter must come out as rows and filter; Clone gives an
        // element independent of doc.
        var response = IpcEnvelope.Response("7", new { Rows = 3, when, Filter = doc.RootElement.Clone() });

        var wire = Parse(response);
        Assert.Equal("response", wire.GetProperty("kind").GetString());
        Assert.Equal("7", wire.GetProperty("id").GetString());
        Assert.True(wire.GetProperty("ok").GetBoolean());
        Assert.Equal(3, wire.GetProperty("payload").GetProperty("rows").GetInt32());
        Assert.Equal(1, wire.GetProperty("payload").GetProperty("filter").GetProperty("x").GetInt32());

        var back = IpcEnvelope.Deserialize(response.Serialize())!;
        Assert.Equal(IpcKind.Response, back.Kind);
        // The DateTime survives the round trip and reads back equal to the UTC value.
        Assert.Equal(when, back.Payload!.Value.GetProperty("when").GetDateTime());
    }

    [Fact]
    public void AFailureAndAnEventFrameHaveTheirOwnShapes()
    {
        // A failure is a response with ok false and the error text unchanged, non-ASCII included.
        var fail = Parse(IpcEnvelope.Fail("9", "неизвестная команда: ui.nope"));
        Assert.Equal("response", fail.GetProperty("kind").GetString());
        Assert.False(fail.GetProperty("ok").GetBoolean());
        Assert.Equal("неизвестная команда: ui.nope", fail.GetProperty("error").GetString());

        // Event frames carry the event name in command and their payload as given.
        var frame = IpcEnvelope.EventFrame("event:netScanProgress", new { probed = 1, total = 2, found = 0 });
        var wire = Parse(frame);
        Assert.Equal("event", wire.GetProperty("kind").GetString());
        Assert.Equal("event:netScanProgress", wire.GetProperty("command").GetString());
        Assert.Equal(2, wire.GetProperty("payload").GetProperty("total").GetInt32());
        Assert.Equal(IpcKind.Event, IpcEnvelope.Deserialize(frame.Serialize())!.Kind);
    }
}
