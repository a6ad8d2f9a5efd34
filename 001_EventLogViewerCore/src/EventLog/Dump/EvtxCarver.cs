using System.Buffers.Binary;
using System.Diagnostics;
using System.Security.Cryptography;

namespace EventLogViewer.Core.EventLog.Dump;

/// <summary>One event record carved out of a chunk.</summary>
/// <param name="RecordId">The record number from the record header.</param>
/// <param name="WrittenUtc">When the record was written, from the record header.</param>
/// <param name="Xml">The record's event XML.</param>
public sealed record CarvedRecord(long RecordId, DateTime WrittenUtc, string Xml);

/// <summary>
/// Finds EVTX chunks anywhere in a byte stream (an .evtx file, a damaged one, a disk image or a
/// raw volume) by their <c>ElfChnk\0</c> signature, checks each chunk's header and CRC-32
/// checksums, and decodes the event records of every chunk into XML.
/// </summary>
/// <remarks>
/// A chunk whose header or records checksum fails is counted bad; the records that still parse
/// whole are kept, since recovering them is the point. A chunk whose header and records equal
/// those of one seen earlier (a second copy on a volume) is counted a duplicate and skipped.
/// </remarks>
public sealed class EvtxCarver
{
    /// <summary>Size of one chunk.</summary>
    public const int ChunkSize = 0x10000;

    private const int ChunkHeaderSize = 512;
    private const int RecordHeaderSize = 24;
    private const uint RecordSignature = 0x00002A2A;

    // Reads are whole aligned blocks, which raw volume handles require.
    private const int BlockSize = 1 << 20;

    private static readonly byte[] ChunkSignature = "ElfChnk\0"u8.ToArray();
    private static readonly byte[] FileSignature = "ElfFile\0"u8.ToArray();

    private readonly HashSet<UInt128> _seen = [];
    private readonly List<CarvedRecord> _records = [];

    /// <summary>The records found, in the order their chunks lie in the stream.</summary>
    public IReadOnlyList<CarvedRecord> Records => _records;

    /// <summary>How many chunk signatures were found, whatever became of them.</summary>
    public int Signatures { get; private set; }

    /// <summary>Chunks that passed every check and were decoded (duplicates not counted).</summary>
    public int ChunksFound { get; private set; }

    /// <summary>Chunks whose header or checksums failed.</summary>
    public int BadChunks { get; private set; }

    /// <summary>Good chunks identical to one found earlier.</summary>
    public int DuplicateChunks { get; private set; }

    /// <summary>Bytes read from the stream.</summary>
    public long BytesScanned { get; private set; }

    /// <summary>True when the stream starts with an EVTX file header whose checksum fails.</summary>
    public bool HeaderCorrupt { get; private set; }

    /// <summary>
    /// Scans <paramref name="stream"/> from its current position to its end. <paramref name="progress"/>
    /// hears the records found so far (never <c>Completed</c>: the caller still has work to do).
    /// </summary>
    public void Scan(Stream stream, IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        var sw = Stopwatch.StartNew();
        long lastReport = -1;
        var window = new byte[4 * BlockSize + ChunkSize];
        int length = 0, search = 0;
        var end = false;
        var first = true;
        var chunk = new byte[ChunkSize];
        while (true)
        {
            cancel.ThrowIfCancellationRequested();
            while (!end && length + BlockSize <= window.Length)
            {
                var read = stream.ReadAtLeast(window.AsSpan(length, BlockSize), BlockSize, throwOnEndOfStream: false);
                length += read;
                BytesScanned += read;
                end = read < BlockSize;
            }
            if (first)
            {
                first = false;
                CheckFileHeader(window.AsSpan(0, length));
            }

            var keep = Math.Max(search, length - (ChunkSignature.Length - 1));
            while (search < length)
            {
                var hit = window.AsSpan(search, length - search).IndexOf(ChunkSignature);
                if (hit < 0)
                {
                    break;
                }
                hit += search;
                if (hit + ChunkSize > length && !end)
                {
                    // The chunk runs past what is buffered: keep it for the next fill.
                    keep = hit;
                    break;
                }
                cancel.ThrowIfCancellationRequested();
                var available = Math.Min(ChunkSize, length - hit);
                window.AsSpan(hit, available).CopyTo(chunk);
                chunk.AsSpan(available).Clear();
                // A good chunk is skipped whole; after a bad one the search goes on inside it,
                // where a real chunk may start.
                search = ReadChunk(chunk) ? hit + ChunkSize : hit + 1;
                keep = Math.Max(search, length - (ChunkSignature.Length - 1));
                if (progress is not null && (lastReport < 0 || sw.ElapsedMilliseconds - lastReport >= 100))
                {
                    lastReport = sw.ElapsedMilliseconds;
                    progress.Report(new EventIndexProgress(_records.Count, false, lastReport));
                }
            }
            if (end)
            {
                return;
            }
            keep = Math.Clamp(keep, 0, length);
            window.AsSpan(keep, length - keep).CopyTo(window);
            length -= keep;
            search = Math.Max(0, search - keep);
        }
    }

    private void CheckFileHeader(ReadOnlySpan<byte> head)
    {
        if (head.Length >= 128 && head[..FileSignature.Length].SequenceEqual(FileSignature))
        {
            HeaderCorrupt = Crc32.Compute(head[..120]) != BinaryPrimitives.ReadUInt32LittleEndian(head[124..]);
        }
    }

    /// <summary>Checks and decodes one chunk; true when it was good (a duplicate counts as good).</summary>
    private bool ReadChunk(byte[] chunk)
    {
        Signatures++;
        var span = chunk.AsSpan();
        var freeSpace = (int)Math.Min(BinaryPrimitives.ReadUInt32LittleEndian(span[48..]), int.MaxValue);
        var plausible = BinaryPrimitives.ReadUInt32LittleEndian(span[40..]) == 128
                        && freeSpace is >= ChunkHeaderSize and <= ChunkSize;
        // The header checksum covers bytes 0-119 and 128-511; the records checksum covers the
        // records, from the end of the header to the free space.
        var good = plausible
                   && Crc32.Compute(span[128..ChunkHeaderSize], Crc32.Compute(span[..120])) == BinaryPrimitives.ReadUInt32LittleEndian(span[124..])
                   && Crc32.Compute(span[ChunkHeaderSize..freeSpace]) == BinaryPrimitives.ReadUInt32LittleEndian(span[52..]);
        if (!good)
        {
            BadChunks++;
            ReadRecords(chunk, plausible ? freeSpace : ChunkSize);
            return false;
        }

        var hash = SHA256.HashData(span[..freeSpace]);
        if (!_seen.Add(BinaryPrimitives.ReadUInt128LittleEndian(hash)))
        {
            DuplicateChunks++;
            return true;
        }
        ChunksFound++;
        ReadRecords(chunk, freeSpace);
        return true;
    }

    /// <summary>
    /// Walks the records from the end of the header to <paramref name="limit"/>. The walk stops at
    /// the first record whose signature or sizes are wrong, since the next one cannot be found
    /// from there; a record whose XML fails to decode is dropped alone.
    /// </summary>
    private void ReadRecords(byte[] chunk, int limit)
    {
        var decoder = new BinXmlDecoder(chunk);
        var span = chunk.AsSpan();
        var pos = ChunkHeaderSize;
        while (pos + RecordHeaderSize + 4 <= limit)
        {
            var size = (int)Math.Min(BinaryPrimitives.ReadUInt32LittleEndian(span[(pos + 4)..]), int.MaxValue);
            if (BinaryPrimitives.ReadUInt32LittleEndian(span[pos..]) != RecordSignature
                || size < RecordHeaderSize + 4 || size > limit - pos
                || BinaryPrimitives.ReadUInt32LittleEndian(span[(pos + size - 4)..]) != size)
            {
                return;
            }
            var recordId = BinaryPrimitives.ReadInt64LittleEndian(span[(pos + 8)..]);
            var written = BinaryPrimitives.ReadInt64LittleEndian(span[(pos + 16)..]);
            try
            {
                var xml = decoder.Decode(pos + RecordHeaderSize, size - RecordHeaderSize - 4);
                _records.Add(new CarvedRecord(recordId, ToUtc(written), xml));
            }
            catch (Exception ex) when (ex is InvalidDataException or ArgumentException)
            {
                // The record's own bytes are damaged; its neighbours may not be.
            }
            pos += size;
        }
    }

    private static DateTime ToUtc(long fileTime)
        => fileTime >= 0 && fileTime <= DateTime.MaxValue.ToFileTimeUtc() ? DateTime.FromFileTimeUtc(fileTime) : DateTime.MinValue;
}
