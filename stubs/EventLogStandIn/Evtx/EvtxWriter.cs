// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
// Writes .evtx files the way the service does: a 4 KiB file header, then 64 KiB chunks whose
// records hold Binary XML. Each record is a template instance: the event's element and
// attribute layout is a template defined once per chunk (its names in the chunk's string
// table, the definition in its template table), and the event's values are the instance's
// typed substitution values.
using System.Buffers.Binary;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader.Evtx;

internal static class EvtxWriter
{
    private const int HeaderBlockSize = 4096;
    private const int ChunkSize = 65536;
    private const int ChunkHeaderSize = 512;

    // Binary XML tokens and value types (MS-EVEN6).
    private const byte TokenEndOfFile = 0x00;
    private const byte TokenOpenStartElement = 0x01;
    private const byte TokenCloseStartElement = 0x02;
    private const byte TokenCloseEmptyElement = 0x03;
    private const byte TokenEndElement = 0x04;
    private const byte TokenValue = 0x05;
    private const byte TokenAttribute = 0x06;
    private const byte TokenTemplateInstance = 0x0c;
    private const byte TokenNormalSubstitution = 0x0d;
    private const byte TokenFragmentHeader = 0x0f;
    private const byte HasMore = 0x40;

    private const byte TypeString = 0x01;
    private const byte TypeUInt8 = 0x04;
    private const byte TypeUInt16 = 0x06;
    private const byte TypeUInt32 = 0x08;
    private const byte TypeUInt64 = 0x0a;
    private const byte TypeGuid = 0x0f;
    private const byte TypeFileTime = 0x11;
    private const byte TypeSid = 0x13;
    private const byte TypeHexInt64 = 0x15;

    /// <summary>
    /// Writes <paramref name="events"/> to a new .evtx file. With <paramref name="withMessages"/>
    /// the events' rendering info (their messages) goes to LocaleMetaData/&lt;name&gt;_1033.MTA
    /// beside it, in the same format, as the service does when it exports with messages.
    /// </summary>
    public static void Write(string path, IReadOnlyList<XElement> events, bool withMessages)
    {
        WriteFile(path, events.Select(e => WithoutRendering(e)).ToList());
        if (withMessages)
        {
            var folder = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path))!, "LocaleMetaData");
            Directory.CreateDirectory(folder);
            var lcid = CultureInfo.CurrentUICulture.LCID is var l and > 0 and not 4096 and not 127 ? l : 1033;
            WriteFile(Path.Combine(folder, $"{Path.GetFileNameWithoutExtension(path)}_{lcid}.MTA"), events);
        }
    }

    private static XElement WithoutRendering(XElement evt)
    {
        var copy = new XElement(evt);
        copy.Elements().Where(e => e.Name.LocalName == "RenderingInfo").Remove();
        return copy;
    }

    private static void WriteFile(string path, IReadOnlyList<XElement> events)
    {
        var chunks = new List<Chunk>();
        var chunk = new Chunk();
        long nextId = 1;
        foreach (var evt in events)
        {
            // Records keep the event's own record number; events without one are numbered on.
            var id = EventLogRecord.RecordIdOf(evt) is long own && own >= nextId ? own : nextId;
            nextId = id + 1;
            var written = ParseTime(System(evt, "TimeCreated")?.Attribute("SystemTime")?.Value) ?? DateTime.UtcNow;
            if (!chunk.TryAdd(evt, id, written))
            {
                chunks.Add(chunk);
                chunk = new Chunk();
                if (!chunk.TryAdd(evt, id, written))
                {
                    throw new EventLogException("The event is too large for a chunk.");
                }
            }
        }
        if (chunk.Count > 0 || chunks.Count == 0)
        {
            chunks.Add(chunk);
        }

        var header = new byte[HeaderBlockSize];
        "ElfFile\0"u8.CopyTo(header);
        BinaryPrimitives.WriteInt64LittleEndian(header.AsSpan(8), 0);
        BinaryPrimitives.WriteInt64LittleEndian(header.AsSpan(16), chunks.Count - 1);
        BinaryPrimitives.WriteInt64LittleEndian(header.AsSpan(24), nextId);
        BinaryPrimitives.WriteInt32LittleEndian(header.AsSpan(32), 128);
        BinaryPrimitives.WriteInt16LittleEndian(header.AsSpan(36), 1);
        BinaryPrimitives.WriteInt16LittleEndian(header.AsSpan(38), 3);
        BinaryPrimitives.WriteInt16LittleEndian(header.AsSpan(40), HeaderBlockSize);
        BinaryPrimitives.WriteInt16LittleEndian(header.AsSpan(42), (short)chunks.Count);
        BinaryPrimitives.WriteUInt32LittleEndian(header.AsSpan(124), Crc32(header.AsSpan(0, 120)));

        // A new file only: the service will not overwrite an existing one.
        using var file = new FileStream(path, FileMode.CreateNew, FileAccess.Write);
        file.Write(header);
        foreach (var c in chunks)
        {
            file.Write(c.Finish());
        }
    }

    private static XElement? System(XElement evt, string name) =>
        EventLogRecord.Child(EventLogRecord.Child(evt, "System"), name);

    private static DateTime? ParseTime(string? text) =>
        DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var t) ? t : null;

    /// <summary>The chunk being filled: its buffer, string table and template table.</summary>
    private sealed class Chunk
    {
        private readonly byte[] _data = new byte[ChunkSize];
        private readonly Dictionary<string, int> _names = [];
        private readonly Dictionary<Guid, int> _templates = [];
        private readonly uint[] _nameBuckets = new uint[64];
        private readonly uint[] _templateBuckets = new uint[32];
        private int _at = ChunkHeaderSize;
        private long _first = -1;
        private long _last;
        private int _lastRecord;

        public int Count { get; private set; }

        /// <summary>Adds a record; false when it does not fit, leaving the chunk as it was.</summary>
        public bool TryAdd(XElement evt, long id, DateTime written)
        {
            var (at, nameBuckets, templateBuckets) = (_at, (uint[])_nameBuckets.Clone(), (uint[])_templateBuckets.Clone());
            try
            {
                WriteRecord(evt, id, written);
                return true;
            }
            catch (IndexOutOfRangeException)
            {
                // Roll back whatever the record added, so the next chunk defines it afresh.
                Array.Clear(_data, at, ChunkSize - at);
                _at = at;
                foreach (var name in _names.Where(n => n.Value >= at).Select(n => n.Key).ToList()) _names.Remove(name);
                foreach (var guid in _templates.Where(t => t.Value >= at).Select(t => t.Key).ToList()) _templates.Remove(guid);
                nameBuckets.CopyTo(_nameBuckets, 0);
                templateBuckets.CopyTo(_templateBuckets, 0);
                return false;
            }
        }

        private void WriteRecord(XElement evt, long id, DateTime written)
        {
            var start = _at;
            U32(0x00002a2a);
            var sizeAt = Reserve(4);
            U64((ulong)id);
            U64((ulong)written.ToFileTimeUtc());

            var values = new List<(byte Type, byte[] Data)>();
            var layout = new StringBuilder();
            Collect(evt, "", values, layout);
            var guid = new Guid(MD5.HashData(Encoding.UTF8.GetBytes(layout.ToString())));

            // Fragment header, then the template instance.
            Bytes([TokenFragmentHeader, 1, 1, 0, TokenTemplateInstance, 1]);
            var shortId = BinaryPrimitives.ReadUInt32LittleEndian(guid.ToByteArray());
            U32(shortId);
            if (_templates.TryGetValue(guid, out var defined))
            {
                U32((uint)defined);
            }
            else
            {
                // First use in this chunk: the definition follows here and joins the template table.
                var definition = _at + 4;
                U32((uint)definition);
                var bucket = (int)(shortId % 32);
                U32(_templateBuckets[bucket]);
                _templateBuckets[bucket] = (uint)definition;
                _templates[guid] = definition;
                Bytes(guid.ToByteArray());
                var dataSizeAt = Reserve(4);
                Bytes([TokenFragmentHeader, 1, 1, 0]);
                var index = 0;
                WriteElement(evt, "", ref index);
                Byte(TokenEndOfFile);
                Patch(dataSizeAt, _at - dataSizeAt - 4);
            }
            U32((uint)values.Count);
            foreach (var (type, data) in values)
            {
                U16((ushort)data.Length);
                Byte(type);
                Byte(0);
            }
            foreach (var (_, data) in values)
            {
                Bytes(data);
            }
            Byte(TokenEndOfFile);

            var size = _at - start + 4;
            U32((uint)size);
            Patch(sizeAt, size);

            if (_first < 0)
            {
                _first = id;
            }
            _last = id;
            _lastRecord = start;
            Count++;
        }

        /// <summary>Collects the substitution values in document order and the layout that names the template.</summary>
        private static void Collect(XElement element, string path, List<(byte, byte[])> values, StringBuilder layout)
        {
            path = path + "/" + element.Name.LocalName;
            layout.Append('<').Append(element.Name.LocalName);
            foreach (var (name, text, literal) in AttributesOf(element, path))
            {
                if (literal)
                {
                    layout.Append(' ').Append(name).Append("=\"").Append(text).Append('"');
                    continue;
                }
                var value = Typed(path + "/@" + name, text);
                values.Add(value);
                layout.Append(' ').Append(name).Append('=').Append(value.Type);
            }
            if (element.IsEmpty)
            {
                layout.Append("/>");
                return;
            }
            layout.Append('>');
            foreach (var node in element.Nodes())
            {
                if (node is XElement child)
                {
                    Collect(child, path, values, layout);
                }
                else if (node is XText text)
                {
                    var value = Typed(path, text.Value);
                    values.Add(value);
                    layout.Append('%').Append(value.Type);
                }
            }
            if (!element.Nodes().Any())
            {
                // <Data></Data>: an empty value keeps the element open rather than empty.
                values.Add((TypeString, []));
                layout.Append('%');
            }
            layout.Append("</>");
        }

        /// <summary>The template's element: names, literal namespace declarations, and substitutions for every value.</summary>
        private void WriteElement(XElement element, string path, ref int index)
        {
            path = path + "/" + element.Name.LocalName;
            var attributes = AttributesOf(element, path);
            Byte((byte)(TokenOpenStartElement | (attributes.Count > 0 ? HasMore : 0)));
            U16(0xffff);
            var sizeAt = Reserve(4);
            Name(element.Name.LocalName);
            if (attributes.Count > 0)
            {
                var listAt = Reserve(4);
                for (var i = 0; i < attributes.Count; i++)
                {
                    var (name, text, literal) = attributes[i];
                    Byte((byte)(TokenAttribute | (i < attributes.Count - 1 ? HasMore : 0)));
                    Name(name);
                    if (literal)
                    {
                        Byte(TokenValue);
                        Byte(TypeString);
                        U16((ushort)text.Length);
                        Bytes(Encoding.Unicode.GetBytes(text));
                    }
                    else
                    {
                        Substitution(index++, Typed(path + "/@" + name, text).Type);
                    }
                }
                Patch(listAt, _at - listAt - 4);
            }
            if (element.IsEmpty)
            {
                Byte(TokenCloseEmptyElement);
            }
            else
            {
                Byte(TokenCloseStartElement);
                foreach (var node in element.Nodes())
                {
                    if (node is XElement child)
                    {
                        WriteElement(child, path, ref index);
                    }
                    else if (node is XText text)
                    {
                        Substitution(index++, Typed(path, text.Value).Type);
                    }
                }
                if (!element.Nodes().Any())
                {
                    Substitution(index++, TypeString);
                }
                Byte(TokenEndElement);
            }
            Patch(sizeAt, _at - sizeAt - 4);
        }

        /// <summary>
        /// An element's attributes, led by its xmlns where its namespace differs from its parent's.
        /// The xmlns and the names of EventData's Data elements are part of the template, as in
        /// the templates providers register; every other value is substituted.
        /// </summary>
        private static List<(string Name, string Value, bool Literal)> AttributesOf(XElement element, string path)
        {
            var list = new List<(string, string, bool)>();
            var ns = element.Name.NamespaceName;
            if (ns.Length > 0 && ns != (element.Parent?.Name.NamespaceName ?? ""))
            {
                list.Add(("xmlns", ns, true));
            }
            foreach (var a in element.Attributes().Where(a => !a.IsNamespaceDeclaration))
            {
                list.Add((a.Name.LocalName, a.Value, path == "/Event/EventData/Data" && a.Name.LocalName == "Name"));
            }
            return list;
        }

        private void Substitution(int index, byte type)
        {
            Byte(TokenNormalSubstitution);
            U16((ushort)index);
            Byte(type);
        }

        /// <summary>A name: defined in place the first time in the chunk (and put in the string table), referenced by offset after.</summary>
        private void Name(string name)
        {
            if (_names.TryGetValue(name, out var offset))
            {
                U32((uint)offset);
                return;
            }
            offset = _at + 4;
            U32((uint)offset);
            var hash = NameHash(name);
            var bucket = hash % 64;
            U32(_nameBuckets[bucket]);
            _nameBuckets[bucket] = (uint)offset;
            _names[name] = offset;
            U16(hash);
            U16((ushort)name.Length);
            Bytes(Encoding.Unicode.GetBytes(name));
            U16(0);
        }

        /// <summary>The chunk with its header: record range, offsets, tables and both checksums.</summary>
        public byte[] Finish()
        {
            var d = _data.AsSpan();
            "ElfChnk\0"u8.CopyTo(d);
            BinaryPrimitives.WriteInt64LittleEndian(d[8..], _first < 0 ? 0 : _first);
            BinaryPrimitives.WriteInt64LittleEndian(d[16..], _first < 0 ? 0 : _last);
            BinaryPrimitives.WriteInt64LittleEndian(d[24..], _first < 0 ? 0 : _first);
            BinaryPrimitives.WriteInt64LittleEndian(d[32..], _first < 0 ? 0 : _last);
            BinaryPrimitives.WriteInt32LittleEndian(d[40..], 128);
            BinaryPrimitives.WriteInt32LittleEndian(d[44..], Count == 0 ? 0 : _lastRecord);
            BinaryPrimitives.WriteInt32LittleEndian(d[48..], _at);
            BinaryPrimitives.WriteUInt32LittleEndian(d[52..], Crc32(d[ChunkHeaderSize.._at]));
            for (var i = 0; i < 64; i++)
            {
                BinaryPrimitives.WriteUInt32LittleEndian(d[(128 + i * 4)..], _nameBuckets[i]);
            }
            for (var i = 0; i < 32; i++)
            {
                BinaryPrimitives.WriteUInt32LittleEndian(d[(384 + i * 4)..], _templateBuckets[i]);
            }
            BinaryPrimitives.WriteUInt32LittleEndian(d[124..], HeaderCrc(d));
            return _data;
        }

        // Writers that throw IndexOutOfRangeException past the chunk's end, which TryAdd turns into "full".
        private int Reserve(int n)
        {
            var at = _at;
            Bytes(new byte[n]);
            return at;
        }

        private void Patch(int at, int value) => BinaryPrimitives.WriteInt32LittleEndian(_data.AsSpan(at), value);

        private void Byte(byte b)
        {
            if (_at >= ChunkSize) throw new IndexOutOfRangeException();
            _data[_at++] = b;
        }

        private void Bytes(ReadOnlySpan<byte> bytes)
        {
            if (_at + bytes.Length > ChunkSize) throw new IndexOutOfRangeException();
            bytes.CopyTo(_data.AsSpan(_at));
            _at += bytes.Length;
        }

        private void U16(ushort v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, v); Bytes(b); }

        private void U32(uint v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(b, v); Bytes(b); }

        private void U64(ulong v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteUInt64LittleEndian(b, v); Bytes(b); }
    }

    /// <summary>
    /// The value type the service gives each field of the System section; every other value is a
    /// string. A value that does not parse as its field's type stays a string.
    /// </summary>
    private static (byte Type, byte[] Data) Typed(string path, string text)
    {
        var field = path.StartsWith("/Event/System/", StringComparison.Ordinal) ? path["/Event/System/".Length..] : null;
        var number = EventLogRecord.Number(text);
        (byte Type, byte[]? Data) typed = field switch
        {
            "EventID" or "Task" or "EventID/@Qualifiers" when number is >= 0 and <= ushort.MaxValue => (TypeUInt16, Le((ushort)number.Value)),
            "Version" or "Level" or "Opcode" when number is >= 0 and <= byte.MaxValue => (TypeUInt8, [(byte)number.Value]),
            "Execution/@ProcessID" or "Execution/@ThreadID" when number is >= 0 and <= uint.MaxValue => (TypeUInt32, Le((uint)number.Value)),
            "EventRecordID" when number is >= 0 and <= ulong.MaxValue => (TypeUInt64, Le((ulong)number.Value)),
            "Keywords" when number is >= 0 and <= ulong.MaxValue => (TypeHexInt64, Le((ulong)number.Value)),
            "TimeCreated/@SystemTime" when ParseTime(text) is { } t => (TypeFileTime, Le((ulong)t.ToFileTimeUtc())),
            "Provider/@Guid" or "Correlation/@ActivityID" or "Correlation/@RelatedActivityID" when Guid.TryParse(text, out var g) => (TypeGuid, g.ToByteArray()),
            "Security/@UserID" => (TypeSid, Sid(text)),
            _ => (TypeString, null),
        };
        return typed.Data is null ? (TypeString, Encoding.Unicode.GetBytes(text)) : (typed.Type, typed.Data);
    }

    private static byte[] Le(ushort v) { var b = new byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, v); return b; }

    private static byte[] Le(uint v) { var b = new byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(b, v); return b; }

    private static byte[] Le(ulong v) { var b = new byte[8]; BinaryPrimitives.WriteUInt64LittleEndian(b, v); return b; }

    /// <summary>A SID in its binary form: revision, count, 48-bit big-endian authority, little-endian sub-authorities.</summary>
    private static byte[]? Sid(string text)
    {
        var parts = text.Split('-');
        if (parts.Length < 3 || parts[0] != "S" || !byte.TryParse(parts[1], out var revision) || !ulong.TryParse(parts[2], out var authority))
        {
            return null;
        }
        var subs = new List<uint>();
        foreach (var p in parts.Skip(3))
        {
            if (!uint.TryParse(p, out var s))
            {
                return null;
            }
            subs.Add(s);
        }
        var data = new byte[8 + 4 * subs.Count];
        data[0] = revision;
        data[1] = (byte)subs.Count;
        for (var i = 0; i < 6; i++)
        {
            data[2 + i] = (byte)(authority >> (8 * (5 - i)));
        }
        for (var i = 0; i < subs.Count; i++)
        {
            BinaryPrimitives.WriteUInt32LittleEndian(data.AsSpan(8 + 4 * i), subs[i]);
        }
        return data;
    }

    /// <summary>The 16-bit name hash: the low word of h = h * 65599 + c over the UTF-16 units.</summary>
    private static ushort NameHash(string name)
    {
        uint h = 0;
        foreach (var c in name)
        {
            h = unchecked(h * 65599 + c);
        }
        return (ushort)h;
    }

    private static readonly uint[] CrcTable = Enumerable.Range(0, 256).Select(n =>
    {
        var c = (uint)n;
        for (var k = 0; k < 8; k++)
        {
            c = (c & 1) != 0 ? 0xEDB88320u ^ (c >> 1) : c >> 1;
        }
        return c;
    }).ToArray();

    /// <summary>A chunk header's checksum, which covers bytes 0-119 and 128-511.</summary>
    internal static uint HeaderCrc(ReadOnlySpan<byte> chunk)
    {
        var covered = new byte[120 + 384];
        chunk[..120].CopyTo(covered);
        chunk[128..512].CopyTo(covered.AsSpan(120));
        return Crc32(covered);
    }

    /// <summary>CRC-32 as in RFC 1952.</summary>
    internal static uint Crc32(ReadOnlySpan<byte> data)
    {
        var crc = 0xFFFFFFFFu;
        foreach (var b in data)
        {
            crc = CrcTable[(crc ^ b) & 0xFF] ^ (crc >> 8);
        }
        return crc ^ 0xFFFFFFFFu;
    }
}
