using System.Diagnostics;
using System.Globalization;
using System.Xml.Linq;
using EventLogViewer.Core.EventLog.Dump;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Event source over the records carved out of a damaged .evtx file, a disk image or a raw volume
/// (<see cref="EvtxCarver"/>), read without the event log service. Every row exists only as its
/// XML, so rows carry their XML always and are flagged <see cref="EventRow.Recovered"/>; the
/// carver is kept for its counters in the scan report.
/// </summary>
public sealed class RecoveredEvtxSource : IEventSource
{
    private readonly DescriptionCache? _descriptions;
    private readonly StringPool _providers = new();
    private readonly StringPool _channels = new();
    private IReadOnlyList<EventRow> _rows = [];
    private IReadOnlyList<EventSpineEntry> _spine = [];
    private volatile bool _indexed;
    // The carver of the last scan counts for the scan report; all zero before Scan.
    private EvtxCarver _carver = new();

    /// <summary>A source over the first target of <paramref name="spec"/>; <see cref="Scan"/> fills it.</summary>
    /// <param name="spec">Names the file or volume to scan, and the display order.</param>
    /// <param name="descriptions">
    /// Descriptions already rendered for the same provider, event id and values are taken from
    /// here, since carved records have no publisher catalog of their own; may be null.
    /// </param>
    public RecoveredEvtxSource(EventQuerySpec spec, DescriptionCache? descriptions = null)
    {
        if (spec.Targets.Count == 0)
        {
            throw new ArgumentException("The spec names nothing to scan.", nameof(spec));
        }
        Spec = spec;
        _descriptions = descriptions;
    }

    /// <summary>
    /// Whether a deep scan can be made: carving needs nothing beyond this library, so always,
    /// unless <paramref name="path"/> names a file that is not there.
    /// </summary>
    public static bool IsAvailable(string? path)
        => path is null || File.Exists(path) || path.StartsWith(@"\\.\", StringComparison.Ordinal) || path.StartsWith("/dev/", StringComparison.Ordinal);

    /// <inheritdoc/>
    public EventQuerySpec Spec { get; }

    /// <inheritdoc/>
    public bool IsRecovered => true;

    /// <inheritdoc/>
    public int Count => _rows.Count;

    /// <inheritdoc/>
    public bool IndexComplete => _indexed;

    /// <inheritdoc/>
    public IReadOnlyList<EventSpineEntry> Spine => _spine;

    /// <summary>True when the file header's checksum fails or any chunk was bad.</summary>
    public bool IsCorrupt => _carver.HeaderCorrupt || _carver.BadChunks > 0;

    /// <summary>Chunk signatures found.</summary>
    public int Signatures => _carver.Signatures;

    /// <summary>Good chunks decoded, duplicates not counted.</summary>
    public int ChunksFound => _carver.ChunksFound;

    /// <summary>Chunks whose header or checksums failed.</summary>
    public int BadChunks => _carver.BadChunks;

    /// <summary>Good chunks found again with the same content.</summary>
    public int DuplicateChunks => _carver.DuplicateChunks;

    /// <summary>Bytes read from the file or volume.</summary>
    public long BytesScanned => _carver.BytesScanned;

    /// <inheritdoc/>
    public string ResolveProvider(ushort index) => _providers.Get(index);

    /// <inheritdoc/>
    public string ResolveChannel(ushort index) => _channels.Get(index);

    /// <summary>
    /// Reads the whole file or volume, carves its records and builds the rows, ordered by creation
    /// time (then record number) in the spec's order. The last progress report is completed.
    /// An unreadable target throws what opening it threw; cancellation throws
    /// <see cref="OperationCanceledException"/>.
    /// </summary>
    public void Scan(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        var sw = Stopwatch.StartNew();
        var target = Spec.Targets[0];
        var carver = new EvtxCarver();
        // Unbuffered: the carver reads whole aligned blocks, as a raw volume handle requires.
        using (var stream = new FileStream(target.Name, FileMode.Open, FileAccess.Read,
                   FileShare.ReadWrite | FileShare.Delete, bufferSize: 0))
        {
            carver.Scan(stream, progress, cancel);
        }

        var rows = new List<EventRow>(carver.Records.Count);
        foreach (var record in carver.Records)
        {
            cancel.ThrowIfCancellationRequested();
            rows.Add(ToRow(record, target.DisplayName));
        }
        rows.Sort((a, b) => a.TimeCreatedUtc != b.TimeCreatedUtc
            ? a.TimeCreatedUtc.CompareTo(b.TimeCreatedUtc)
            : a.RecordId.CompareTo(b.RecordId));
        if (Spec.NewestFirst)
        {
            rows.Reverse();
        }
        var spine = new EventSpineEntry[rows.Count];
        for (var i = 0; i < rows.Count; i++)
        {
            var row = rows[i];
            row.Index = i;
            spine[i] = new EventSpineEntry(row.RecordId, row.TimeCreatedUtc.Ticks, row.EventId, row.Task,
                _providers.Intern(row.Provider), _channels.Intern(row.Channel), row.Level);
        }

        _carver = carver;
        _spine = spine;
        _rows = rows;
        _indexed = true;
        progress?.Report(new EventIndexProgress(rows.Count, true, sw.ElapsedMilliseconds));
    }

    /// <summary>A row from the record's XML; the record header stands in for a missing number or time.</summary>
    private EventRow ToRow(CarvedRecord record, string fileName)
    {
        var f = EventXmlFields.Parse(record.Xml);
        var sid = Text(f.Resolve("Security[UserID]"));
        var row = new EventRow
        {
            RecordId = long.TryParse(f.Resolve("EventRecordID"), NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : record.RecordId,
            TimeCreatedUtc = DateTime.TryParse(f.Resolve("TimeCreated[SystemTime]"), CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var time) ? time : record.WrittenUtc,
            EventId = Int(f.Resolve("EventID")) ?? 0,
            Level = EventRowFactory.NormalizeLevel(byte.TryParse(f.Resolve("Level"), NumberStyles.Integer, CultureInfo.InvariantCulture, out var level) ? level : null),
            Provider = f.Resolve("Provider[Name]"),
            // A volume holds many logs: each record names its own; a bare record falls back to the file.
            Channel = Text(f.Resolve("Channel")) ?? fileName,
            Task = Int(f.Resolve("Task")) ?? 0,
            Opcode = Text(f.Resolve("Opcode")),
            Keywords = Keywords(f.Resolve("Keywords")),
            Computer = Text(f.Resolve("Computer")),
            UserSid = sid,
            UserName = SidResolver.Resolve(sid),
            ProcessId = Int(f.Resolve("Execution[ProcessID]")),
            ThreadId = Int(f.Resolve("Execution[ThreadID]")),
            Properties = EventDataXml.Parse(record.Xml),
            Xml = record.Xml,
            Recovered = true,
        };

        // Records saved with their messages carry RenderingInfo; the display names come from there.
        if (record.Xml.Contains("<RenderingInfo", StringComparison.Ordinal))
        {
            try
            {
                var info = XElement.Parse(record.Xml).Elements().FirstOrDefault(e => e.Name.LocalName == "RenderingInfo");
                string? Info(string name) => Text(info?.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value);
                row.Description = Info("Message");
                row.TaskCategory = Info("Task");
                row.Opcode = Info("Opcode") ?? row.Opcode;
            }
            catch (System.Xml.XmlException)
            {
                // The XML decoded but does not parse; the row keeps the System values.
            }
        }
        if (row.Description is null && _descriptions is not null
            && _descriptions.TryGet(DescriptionCache.MakeKey(row.Provider, row.EventId, row.Properties), out var text))
        {
            row.Description = text;
        }
        return row;
    }

    private static string? Text(string? value) => string.IsNullOrEmpty(value) ? null : value;

    private static int? Int(string value)
        => int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var n) ? n : null;

    /// <summary>Keywords in the form the other sources give them (<c>0x</c> and upper-case hex).</summary>
    private static string Keywords(string value)
        => "0x" + ((ulong)(EventReference.ParseNumber(value) ?? 0)).ToString("X", CultureInfo.InvariantCulture);

    /// <summary>Reports completion at once when scanned already; otherwise scans on the thread pool.</summary>
    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        if (_indexed)
        {
            progress?.Report(new EventIndexProgress(Count, true, 0));
            return Task.CompletedTask;
        }
        return Task.Run(() => Scan(progress, cancel), cancel);
    }

    /// <summary>The stored rows themselves, XML included: text search reads a recovered row's XML.</summary>
    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        var sw = Stopwatch.StartNew();
        var rows = _rows;
        offset = Math.Max(0, offset);
        var take = Math.Max(0, Math.Min(limit, rows.Count - offset));
        var page = new List<EventRow>(take);
        for (var i = 0; i < take; i++)
        {
            var row = rows[offset + i];
            row.Index = offset + i;
            page.Add(row);
        }
        return new EventLogWindow
        {
            Offset = offset,
            Rows = page,
            Total = rows.Count,
            TotalIsFinal = _indexed,
            ElapsedMs = sw.ElapsedMilliseconds,
        };
    }

    /// <inheritdoc/>
    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
    {
        var rows = _rows;
        if (index < 0 || index >= rows.Count)
        {
            return null;
        }
        rows[index].Index = index;
        return rows[index];
    }

    /// <summary>Nothing is held open: the file was closed when the scan ended.</summary>
    public void Dispose()
    {
    }
}
