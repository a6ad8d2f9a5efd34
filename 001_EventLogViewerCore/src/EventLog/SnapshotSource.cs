/*
 * Serves events from a saved snapshot file that is loaded into memory all at once. Open parses the
 * JSON into SnapshotFile, checks the format marker and turns each SnapshotRow into an EventRow,
 * filling defaults for missing fields. The constructor then numbers the rows and builds the spine
 * from them, storing pooled indexes in place of provider and channel names. Because everything is
 * loaded up front, the index is complete from the start. Windows and rows are read straight from
 * the in-memory list.
 */
using System.Text.Json;
using System.Text.Json.Serialization;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Event source backed by a saved .elvsnap file: a single JSON object with a format marker,
/// a header and an array of rows, held fully in memory.
/// </summary>
public sealed class SnapshotSource : IEventSource
{
    /// <summary>Format marker.</summary>
    public const string Magic = "elv-snapshot";

    public const string Extension = ".elvsnap";

    /// <summary>
    /// With camel case, the lowercase JSON keys written by SnapshotWriter match these properties,
    /// such as createdUtc to CreatedUtc. Reading is case-sensitive by default, so this policy is
    /// needed for reading as well as writing.
    /// </summary>
    internal static JsonSerializerOptions JsonOptions { get; } = new()
    {
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
    };

    private readonly List<EventRow> _rows;

    // Provider and channel names are interned so the spine stores small indexes instead of strings.
    readonly StringPool _providers = new();
    readonly StringPool _channels = new();
    readonly List<EventSpineEntry> _spine = [];

    private SnapshotSource(EventQuerySpec spec, List<EventRow> rows, string title, DateTime createdUtc)
    {
        Spec = spec;
        _rows = rows;
        Title = title;
        CreatedUtc = createdUtc;

        // Each row's index is its position in the file; the spine is built in the same order.
        for (var i = 0; i < _rows.Count; i++)
        {
            var row = _rows[i];
            row.Index = i;
            _spine.Add(new(
                row.RecordId,
                row.TimeCreatedUtc.Ticks,
                row.EventId,
                row.Task,
                _providers.Intern(row.Provider),
                _channels.Intern(row.Channel),
                row.Level));
        }
    }

    public string Title { get; }

    /// <summary>When the snapshot was created.</summary>
    public DateTime CreatedUtc { get; }

    public EventQuerySpec Spec { get; }

    /// <summary>
    /// A snapshot is read from a saved file as it is, so it is never reported as recovered.
    /// </summary>
    public bool IsRecovered => false;

    public int Count => _rows.Count;

    /// <summary>
    /// All rows are in memory from Open onward, so there is nothing left to index.
    /// </summary>
    public bool IndexComplete => true;

    public IReadOnlyList<EventSpineEntry> Spine => _spine;

    /// <summary>
    /// Turns the ushort stored in a spine entry back into the provider name interned in the
    /// constructor.
    /// </summary>
    public string ResolveProvider(ushort index) => _providers.Get(index);

    public string ResolveChannel(ushort index) => _channels.Get(index);

    /// <summary>Whether the file looks like a saved snapshot, judged by the format marker in its first bytes.</summary>
    public static bool LooksLikeSnapshot(string path)
    {
        try
        {
            using var stream = File.OpenRead(path);
            // Only the first 256 bytes are checked. SnapshotWriter writes "format" as the first
            // property, so the marker falls well inside them. Bytes that are not valid UTF-8 are
            // decoded as replacement characters and do not throw.
            Span<byte> head = stackalloc byte[256];
            var read = stream.Read(head);
            return read > 0 && System.Text.Encoding.UTF8.GetString(head[..read]).Contains(Magic, StringComparison.Ordinal);
        }
        catch
        {
            return false;
        }
    }

    public static SnapshotSource Open(string path)
    {
        // The whole file is read as text. JSON that deserializes to null throws the "empty" error.
        // Malformed JSON throws from the deserializer itself.
        var snapshot = JsonSerializer.Deserialize<SnapshotFile>(File.ReadAllText(path), JsonOptions)
                       ?? throw new InvalidDataException(Loc.T(@"core.snapshotEmpty"));

        // The marker must match exactly, including case. Version is read but never checked.
        if (!string.Equals(snapshot.Format, Magic, StringComparison.Ordinal))
        {
            throw new InvalidDataException(Loc.T(@"core.notASnapshot"));
        }

        // A file without a rows array opens as an empty source.
        var rows = new List<EventRow>(snapshot.Rows?.Count ?? 0);
        foreach (var r in snapshot.Rows ?? [])
        {
            // Index is a placeholder here, because the constructor assigns the real position.
            // Missing strings default to empty, Keywords defaults to "0x0" and Properties defaults
            // to an empty array.
            rows.Add(new EventRow
            {
                Index = 0,
                RecordId = r.RecordId,
                TimeCreatedUtc = r.TimeUtc,
                EventId = r.EventId,
                Level = r.Level,
                Provider = r.Provider ?? string.Empty,
                Channel = r.Channel ?? string.Empty,
                Task = r.Task,
                Keywords = r.Keywords ?? "0x0",
                Computer = r.Computer,
                UserSid = r.UserSid,
                UserName = r.UserName,
                Properties = r.Properties ?? [],
                Description = r.Description,
                Xml = r.Xml,
            });
        }

        // The spec names the snapshot file as its only target. A missing createdUtc stays at the
        // default DateTime.
        return new(new EventQuerySpec { Targets = [EventLogTarget.File(path)] }, rows, snapshot.Title, snapshot.CreatedUtc);
    }

    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        // Reports a single progress with the full row count, because the spine was already built
        // in the constructor.
        progress?.Report(new(_rows.Count, true, 0));
        return Task.CompletedTask;
    }

    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        // The count is clamped to the rows that remain. For example, with 10 rows, offset 8 and
        // limit 5 gives take 2, and offset 12 gives take 0 and an empty window.
        var take = Math.Max(0, Math.Min(limit, _rows.Count - offset));
        var rows = new List<EventRow>(take);
        for (var i = 0; i < take; i++)
        {
            // A filtered view over this source renumbers the same row objects, so each row gets
            // its own index back here.
            var row = _rows[offset + i];
            row.Index = offset + i;
            rows.Add(row);
        }

        return new()
        {
            Offset = offset,
            Rows = rows,
            Total = _rows.Count,
            TotalIsFinal = true,
        };
    }

    /// <summary>
    /// withXml is ignored. The stored row is returned with whatever Xml the file held, and its
    /// Index is not reset.
    /// </summary>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
        => index >= 0 && index < _rows.Count ? _rows[index] : null;

    /// <summary>
    /// Nothing to release, because the rows are plain objects in memory.
    /// </summary>
    public void Dispose()
    {
    }

    /// <summary>
    /// File layout: <c>{"format":"elv-snapshot","version":1,"title":…,"createdUtc":…,"rows":[…]}</c>.
    /// </summary>
    internal sealed class SnapshotFile
    {
        /// <summary>
        /// Defaults to 1 when the key is absent. Open does not check it.
        /// </summary>
        public int       Version    { get; set; } = 1;
        public string?   Format     { get; set; }
        public string?   Title      { get; set; }
        public DateTime  CreatedUtc { get; set; }

        /// <summary>
        /// Null when the file has no "rows" key.
        /// </summary>
        public List<SnapshotRow>? Rows { get; set; }
    }

    internal sealed class SnapshotRow
    {
        public long     RecordId  { get; set; }
        public DateTime TimeUtc   { get; set; }
        public int      EventId   { get; set; }
        public byte     Level     { get; set; }
        public string?  Provider  { get; set; }
        public string?  Channel   { get; set; }
        public int      Task      { get; set; }
        public string?  Keywords  { get; set; }
        public string?  Computer  { get; set; }
        public string?  UserSid   { get; set; }
        public string?  UserName  { get; set; }
        public string[]? Properties { get; set; }
        public string?  Description { get; set; }
        public string?  Xml       { get; set; }
    }
}
