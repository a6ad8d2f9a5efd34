/*
 * Builds one event log chunk byte by byte in a MemoryStream, whose positions double as offsets
 * from the chunk's start, then lets EvtxCarver find it and render its single record as XML. The
 * local helpers write names, element starts, attributes, substitutions and text into a template. A
 * value list then supplies one value per substitution, and the last value is a second template
 * built by Nested. The chunk header fields and checksums are written last, because the checksums
 * cover those fields.
 */
using System.Text;
using EventLogViewer.Core.EventLog.Dump;
using Xunit;

namespace EventLogViewer.Core.Tests.Dump;

/// <summary>
/// A chunk written by hand with the binary XML forms the stand-in's writer never uses: arrays,
/// optional substitutions without a value, SYSTEMTIME, binary, bool, small and hex integers,
/// references, CDATA and embedded binary XML.
/// </summary>
public class BinXmlTests
{
    [Fact]
    public void DecodesEveryValueFormIntoEventXml()
    {
        var ms = new MemoryStream();
        var w = new BinaryWriter(ms);
        // The first 512 bytes stay zero for the chunk header, which is filled in at the end, so
        // the record starts at offset 512.
        w.Write(new byte[512]);
        var record = (int)ms.Position;
        // The zero int after the first one is the record size, which is patched at record + 4 once
        // the record is complete.
        w.Write(0x2A2A); w.Write(0); w.Write(7L); w.Write(0L);
        w.Write(new byte[] { 0x0F, 1, 1, 0, 0x0C, 1, 0, 0, 0, 0 });
        w.Write((int)ms.Position + 4);                         // the definition follows inline
        w.Write(0); w.Write(new byte[16]);
        // This int is patched after the template is written with the length of what follows it,
        // not counting the field itself: Position - sizeAt - 4.
        var sizeAt = (int)ms.Position;
        w.Write(0);
        w.Write(new byte[] { 0x0F, 1, 1, 0 });

        void Name(string n)
        {
            // Every name is written inline. Its offset points 4 bytes past itself, so it lands
            // right after the offset field, followed by a zero int, a zero ushort, the length in
            // UTF-16 characters, the characters and a zero terminator. For "Data" that is 4 + 4 +
            // 2 + 2 + 8 + 2 = 22 bytes.
            w.Write((int)ms.Position + 4); w.Write(0); w.Write((ushort)0); w.Write((ushort)n.Length);
            w.Write(Encoding.Unicode.GetBytes(n)); w.Write((ushort)0);
        }
        void Open(string n, bool attributes = false, bool dependency = true)
        {
            // The 0x41 form is used only when attributes follow, and then an extra zero int is
            // written after the name; dependency false leaves out the 0xFFFF field.
            w.Write((byte)(attributes ? 0x41 : 0x01));
            if (dependency) w.Write((ushort)0xFFFF);
            w.Write(0); Name(n);
            if (attributes) w.Write(0);
        }
        // Each attribute except the last uses 0x46, and the last uses 0x06.
        void Attr(string n, bool last) { w.Write((byte)(last ? 0x06 : 0x46)); Name(n); }
        // The id is the index of the value in the list below, the type is the one the template
        // expects, and 0x0E marks the substitution optional.
        void Sub(int id, byte type, bool optional = false) { w.Write((byte)(optional ? 0x0E : 0x0D)); w.Write((ushort)id); w.Write(type); }
        void Text(string s) { w.Write((byte)0x05); w.Write((byte)1); w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
        void Data(int id, byte type) { Open("Data"); w.Write((byte)2); Sub(id, type); w.Write((byte)4); }

        Open("Event"); w.Write((byte)2);
        Open("System"); w.Write((byte)2);
        // The Guid attribute takes value 1, which is empty, and the expected XML shows that the
        // attribute is then dropped entirely.
        Open("Provider", true); Attr("Name", false); Sub(0, 1); Attr("Guid", true); Sub(1, 0x0F, optional: true); w.Write((byte)3);
        Open("TimeCreated", true); Attr("SystemTime", true); Sub(2, 0x12); w.Write((byte)3);
        Open("Security", true); Attr("UserID", true); Sub(3, 0x13); w.Write((byte)3);
        w.Write((byte)4);
        Open("EventData"); w.Write((byte)2);
        // Substitutions 4 to 9 each fill one Data element; value 4 holds two NUL-terminated
        // strings and yields two Data elements, x and y.
        Data(4, 0x81); Data(5, 0x0E); Data(6, 0x0D); Data(7, 0x14); Data(8, 0x03); Data(9, 0x0F);
        // This element mixes text, the named reference "amp", character reference 60 and CDATA
        // "c", which render as a&amp;&#60;<![CDATA[c]]>.
        Open("Data"); w.Write((byte)2); Text("a"); w.Write((byte)0x09); Name("amp");
        w.Write((byte)0x08); w.Write((ushort)60); w.Write((byte)0x07); w.Write((ushort)1); w.Write(Encoding.Unicode.GetBytes("c"));
        w.Write((byte)4);
        w.Write((byte)4);
        // Substitution 10 carries binary XML, which renders inside UserData as <Inner>in</Inner>.
        Open("UserData"); w.Write((byte)2); Sub(10, 0x21); w.Write((byte)4);
        w.Write((byte)4);
        w.Write((byte)0);
        Patch(ms, sizeAt, (int)ms.Position - sizeAt - 4);

        var values = new List<(byte Type, byte[] Data)>
        {
            (1, Encoding.Unicode.GetBytes("P")),
            (0, []),
            (0x12, [0xE8, 7, 2, 0, 4, 0, 29, 0, 13, 0, 14, 0, 15, 0, 16, 0]),
            (0x13, [1, 2, 0, 0, 0, 0, 0, 5, 21, 0, 0, 0, 0, 2, 0, 0]),
            (0x81, Encoding.Unicode.GetBytes("x\0y\0")),
            (0x0E, [0x01, 0xAB]),
            (0x0D, [1, 0, 0, 0]),
            (0x14, [0x1F, 0, 0, 0]),
            (0x03, [0xFB]),
            (0x0F, Guid.Parse("555908d1-a6d7-4695-8e1e-26931d2012f4").ToByteArray()),
        };
        // The embedded XML is the last value; its inline name is addressed from the chunk's start.
        values.Add((0x21, Nested((int)ms.Position + 4 + 11 * 4 + values.Sum(v => v.Data.Length))));
        // After the template come the count, eleven 4-byte descriptors and the value data in list
        // order. That accounts for the 4 + 11 * 4 plus the earlier data lengths added to Position
        // to place the nested value.
        w.Write(values.Count);
        // Each descriptor is the data length as a ushort, the type and a zero byte.
        foreach (var (type, data) in values) { w.Write((ushort)data.Length); w.Write(type); w.Write((byte)0); }
        foreach (var (_, data) in values) w.Write(data);
        w.Write((byte)0);
        // The size counts from the record start through the 4-byte copy written next, so the same
        // size sits at record + 4 and at the record's end.
        var size = (int)ms.Position - record + 4;
        w.Write(size);
        Patch(ms, record + 4, size);

        var chunk = new byte[EvtxCarver.ChunkSize];
        ms.ToArray().CopyTo(chunk, 0);
        "ElfChnk\0"u8.CopyTo(chunk);
        // These fields must be written before the checksum at 124, because that checksum covers
        // bytes 0 to 120 and 128 to 512, with the CRC of the first range seeding the second.
        BitConverter.TryWriteBytes(chunk.AsSpan(40), 128);
        BitConverter.TryWriteBytes(chunk.AsSpan(48), (int)ms.Length);
        // The data checksum covers exactly the bytes written after the 512-byte header.
        BitConverter.TryWriteBytes(chunk.AsSpan(52), Crc32.Compute(chunk.AsSpan(512, (int)ms.Length - 512)));
        BitConverter.TryWriteBytes(chunk.AsSpan(124), Crc32.Compute(chunk.AsSpan(128, 384), Crc32.Compute(chunk.AsSpan(0, 120))));

        var carver = new EvtxCarver();
        // The 100 leading zero bytes move the chunk away from offset zero, so the carver has to
        // locate it by its signature.
        carver.Scan(new MemoryStream([.. new byte[100], .. chunk]), null, default);

        Assert.Equal(1, carver.ChunksFound);
        Assert.Equal(
            "<Event><System><Provider Name='P'/><TimeCreated SystemTime='2024-02-29T13:14:15.016Z'/>" +
            "<Security UserID='S-1-5-21-512'/></System><EventData><Data>x</Data><Data>y</Data>" +
            "<Data>01AB</Data><Data>true</Data><Data>0x1f</Data><Data>-5</Data>" +
            "<Data>{555908d1-a6d7-4695-8e1e-26931d2012f4}</Data><Data>a&amp;&#60;<![CDATA[c]]></Data></EventData>" +
            "<UserData><Inner>in</Inner></UserData></Event>",
            carver.Records.Single().Xml);
    }

    /// <summary>Binary XML embedded in a value: an element with no dependency identifier, its name inline at <paramref name="at"/>.</summary>
    private static byte[] Nested(int at)
    {
        var ms = new MemoryStream();
        var w = new BinaryWriter(ms);
        // This start has no dependency field, so the inline name sits at at + 9: one token byte
        // and two ints come before it.
        w.Write((byte)0x01); w.Write(0); w.Write(at + 9);
        w.Write(0); w.Write((ushort)0); w.Write((ushort)5); w.Write(Encoding.Unicode.GetBytes("Inner")); w.Write((ushort)0);
        w.Write((byte)2); w.Write((byte)0x05); w.Write((byte)1); w.Write((ushort)2); w.Write(Encoding.Unicode.GetBytes("in"));
        w.Write((byte)4); w.Write((byte)0);
        return ms.ToArray();
    }

    private static void Patch(MemoryStream ms, int at, int value)
    {
        // The position is saved and restored so that writing resumes at the end after the patch.
        var end = ms.Position;
        ms.Position = at;
        ms.Write(BitConverter.GetBytes(value));
        ms.Position = end;
    }
}
