// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
// Reads .evtx files through libevtx (Debian package libevtx1), which parses the chunks and
// renders each record's BinXml to the event's XML; classic .evt files through libevt (libevt1),
// whose records are rendered here the way Windows renders a classic record.
using System.Buffers.Binary;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader;

internal static partial class LogFile
{
    private const string Lib = "libevtx.so.1";
    private const int OpenRead = 1;
    private const int InvalidData = 13;

    private static readonly ConcurrentDictionary<string, (DateTime Written, long Length, IReadOnlyList<XElement> Events, bool Damaged)> Cache = new();

    /// <summary>
    /// The events of an .evtx file as XML. Messages saved beside it by ExportLogAndMessages
    /// (LocaleMetaData/&lt;name&gt;_&lt;LCID&gt;.MTA) are joined back as each event's RenderingInfo.
    /// </summary>
    public static IReadOnlyList<XElement> Read(string path) => Read(path, out _);

    /// <summary>
    /// As <see cref="Read(string)"/>; <paramref name="damaged"/> tells that a chunk failed its
    /// checksums, and then only the events of the whole chunks before it are returned, as the
    /// service reads a damaged file up to the damage.
    /// </summary>
    public static IReadOnlyList<XElement> Read(string path, out bool damaged)
    {
        var info = new FileInfo(path);
        if (Cache.TryGetValue(info.FullName, out var cached) && cached.Written == info.LastWriteTimeUtc && cached.Length == info.Length)
        {
            damaged = cached.Damaged;
            return cached.Events;
        }
        // In this stub a path with no file makes the FileStream in IsClassic throw
        // FileNotFoundException or DirectoryNotFoundException, unlike Windows, where reading a
        // missing log file throws EventLogNotFoundException.
        var classic = IsClassic(info.FullName);
        var events = classic ? ReadClassic(info.FullName) : ReadRecords(info.FullName);
        var whole = classic ? null : RecordsBeforeDamage(info.FullName);
        damaged = whole is not null;
        if (whole is { } keep && keep < events.Count)
        {
            events.RemoveRange((int)keep, events.Count - (int)keep);
        }
        var metadata = Path.Combine(info.DirectoryName ?? ".", "LocaleMetaData");
        var messages = Directory.Exists(metadata)
            ? Directory.EnumerateFiles(metadata, Path.GetFileNameWithoutExtension(path) + "_*.MTA").FirstOrDefault()
            : null;
        if (messages is not null)
        {
            var rendered = ReadRecords(messages)
                .Select(e => (Id: EventLogRecord.RecordIdOf(e), Info: EventLogRecord.Child(e, "RenderingInfo")))
                .Where(p => p.Id is not null && p.Info is not null)
                .GroupBy(p => p.Id!.Value)
                .ToDictionary(g => g.Key, g => g.First().Info!);
            foreach (var e in events)
            {
                if (EventLogRecord.RecordIdOf(e) is { } id && rendered.TryGetValue(id, out var ri) && EventLogRecord.Child(e, "RenderingInfo") is null)
                {
                    e.Add(new XElement(ri));
                }
            }
        }
        Cache[info.FullName] = (info.LastWriteTimeUtc, info.Length, events, damaged);
        return events;
    }

    /// <summary>
    /// Checks each chunk's header and records checksums; returns how many records the chunks
    /// before the first bad one hold, or null when every chunk is whole. A zeroed chunk is
    /// unused space, not damage.
    /// </summary>
    private static long? RecordsBeforeDamage(string path)
    {
        using var s = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        var chunk = new byte[65536];
        s.Position = 4096;
        long records = 0;
        while (s.ReadAtLeast(chunk, chunk.Length, throwOnEndOfStream: false) == chunk.Length)
        {
            if (!chunk.AsSpan(0, 8).SequenceEqual("ElfChnk\0"u8))
            {
                return chunk.AsSpan(0, 512).ContainsAnyExcept((byte)0) ? records : null;
            }
            var free = BinaryPrimitives.ReadInt32LittleEndian(chunk.AsSpan(48));
            if (free < 512 || free > chunk.Length
                || BinaryPrimitives.ReadUInt32LittleEndian(chunk.AsSpan(124)) != Evtx.EvtxWriter.HeaderCrc(chunk)
                || BinaryPrimitives.ReadUInt32LittleEndian(chunk.AsSpan(52)) != Evtx.EvtxWriter.Crc32(chunk.AsSpan(512, free - 512)))
            {
                return records;
            }
            if (free > 512)
            {
                records += BinaryPrimitives.ReadInt64LittleEndian(chunk.AsSpan(32)) - BinaryPrimitives.ReadInt64LittleEndian(chunk.AsSpan(24)) + 1;
            }
        }
        return null;
    }

    private static List<XElement> ReadRecords(string path)
    {
        IntPtr error = IntPtr.Zero;
        IntPtr file = IntPtr.Zero;
        try
        {
            Check(libevtx_file_initialize(out file, ref error), ref error);
            // A file libevtx cannot open as EVTX is reported as invalid data, as Windows does.
            Check(libevtx_file_open(file, path, OpenRead, ref error), ref error);
            Check(libevtx_file_get_number_of_records(file, out var count, ref error), ref error);
            var events = new List<XElement>(count);
            for (var i = 0; i < count; i++)
            {
                Check(libevtx_file_get_record_by_index(file, i, out var record, ref error), ref error);
                try
                {
                    Check(libevtx_record_get_utf8_xml_string_size(record, out var size, ref error), ref error);
                    var buffer = new byte[(int)size];
                    Check(libevtx_record_get_utf8_xml_string(record, buffer, size, ref error), ref error);
                    var text = Encoding.UTF8.GetString(buffer, 0, Math.Max(0, (int)size - 1));
                    events.Add(XElement.Parse(text));
                }
                catch (XmlException)
                {
                    throw EventLogException.For(InvalidData);
                }
                finally
                {
                    libevtx_record_free(ref record, ref error);
                }
            }
            return events;
        }
        finally
        {
            if (file != IntPtr.Zero)
            {
                libevtx_file_close(file, ref error);
                libevtx_file_free(ref file, ref error);
            }
            if (error != IntPtr.Zero)
            {
                libevtx_error_free(ref error);
            }
        }
    }

    /// <summary>Whether the file is a classic log or a trace, which can be read forward only.</summary>
    public static bool IsForwardOnly(string path) =>
        path.EndsWith(".etl", StringComparison.OrdinalIgnoreCase) || (File.Exists(path) && IsClassic(path));

    /// <summary>A classic log starts with its header size 0x30 and the magic "LfLe".</summary>
    private static bool IsClassic(string path)
    {
        Span<byte> head = stackalloc byte[8];
        using var s = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        return s.ReadAtLeast(head, 8, throwOnEndOfStream: false) == 8 && head[0] == 0x30 && head[4..].SequenceEqual("LfLe"u8);
    }

    private static List<XElement> ReadClassic(string path)
    {
        XNamespace ns = Store.EventNs;
        IntPtr error = IntPtr.Zero;
        IntPtr file = IntPtr.Zero;
        try
        {
            Check(libevt_file_initialize(out file, ref error), ref error);
            Check(libevt_file_open(file, path, OpenRead, ref error), ref error);
            Check(libevt_file_get_number_of_records(file, out var count, ref error), ref error);
            var events = new List<XElement>(count);
            for (var i = 0; i < count; i++)
            {
                Check(libevt_file_get_record_by_index(file, i, out var record, ref error), ref error);
                try
                {
                    Check(libevt_record_get_identifier(record, out var number, ref error), ref error);
                    Check(libevt_record_get_creation_time(record, out var created, ref error), ref error);
                    Check(libevt_record_get_event_identifier(record, out var eventId, ref error), ref error);
                    Check(libevt_record_get_event_type(record, out var type, ref error), ref error);
                    Check(libevt_record_get_event_category(record, out var category, ref error), ref error);
                    Check(libevt_record_get_number_of_strings(record, out var strings, ref error), ref error);
                    var sid = Utf8(record, libevt_record_get_utf8_user_security_identifier_size, libevt_record_get_utf8_user_security_identifier, ref error);
                    var data = new XElement(ns + "EventData");
                    for (var k = 0; k < strings; k++)
                    {
                        var index = k;
                        data.Add(new XElement(ns + "Data", Utf8(record,
                            (IntPtr r, out nuint n, ref IntPtr e) => libevt_record_get_utf8_string_size(r, index, out n, ref e),
                            (IntPtr r, byte[] b, nuint n, ref IntPtr e) => libevt_record_get_utf8_string(r, index, b, n, ref e), ref error)));
                    }
                    // A classic record keeps its qualifiers in the high word of the event id, and
                    // its type stands for the level (audits are level 0 with an audit keyword).
                    var (level, keywords) = type switch
                    {
                        1 => (2, "0x80000000000000"),
                        2 => (3, "0x80000000000000"),
                        8 => (0, "0x8020000000000000"),
                        16 => (0, "0x8010000000000000"),
                        _ => (4, "0x80000000000000"),
                    };
                    events.Add(new XElement(ns + "Event",
                        new XElement(ns + "System",
                            new XElement(ns + "Provider", new XAttribute("Name", Utf8(record, libevt_record_get_utf8_source_name_size, libevt_record_get_utf8_source_name, ref error) ?? "")),
                            new XElement(ns + "EventID", new XAttribute("Qualifiers", eventId >> 16), eventId & 0xFFFF),
                            new XElement(ns + "Level", level),
                            new XElement(ns + "Task", category),
                            new XElement(ns + "Keywords", keywords),
                            new XElement(ns + "TimeCreated", new XAttribute("SystemTime", DateTime.UnixEpoch.AddSeconds(created).ToString("yyyy-MM-ddTHH:mm:ss.fffffff'Z'"))),
                            new XElement(ns + "EventRecordID", number),
                            new XElement(ns + "Computer", Utf8(record, libevt_record_get_utf8_computer_name_size, libevt_record_get_utf8_computer_name, ref error) ?? ""),
                            sid is null ? new XElement(ns + "Security") : new XElement(ns + "Security", new XAttribute("UserID", sid))),
                        data));
                }
                finally
                {
                    libevt_record_free(ref record, ref error);
                }
            }
            return events;
        }
        finally
        {
            if (file != IntPtr.Zero)
            {
                libevt_file_close(file, ref error);
                libevt_file_free(ref file, ref error);
            }
            if (error != IntPtr.Zero)
            {
                libevt_error_free(ref error);
            }
        }
    }

    private delegate int SizeOf(IntPtr record, out nuint size, ref IntPtr error);

    private delegate int TextOf(IntPtr record, byte[] buffer, nuint size, ref IntPtr error);

    /// <summary>A UTF-8 value of a classic record, or null when the record has none.</summary>
    private static string? Utf8(IntPtr record, SizeOf size, TextOf text, ref IntPtr error)
    {
        if (size(record, out var n, ref error) != 1 || n == 0)
        {
            return null;
        }
        var buffer = new byte[(int)n];
        Check(text(record, buffer, n, ref error), ref error);
        return Encoding.UTF8.GetString(buffer, 0, (int)n - 1);
    }

    /// <summary>
    /// In this stub every failed native call becomes EventLogInvalidDataException, whatever the
    /// cause, unlike Windows, which maps each Win32 error to its own exception; a log file it may
    /// not read, for example, gives UnauthorizedAccessException there.
    /// </summary>
    private static void Check(int result, ref IntPtr error)
    {
        if (result != 1)
        {
            if (error != IntPtr.Zero)
            {
                libevtx_error_free(ref error);
            }
            throw EventLogException.For(InvalidData);
        }
    }

    [LibraryImport(Lib)]
    private static partial int libevtx_file_initialize(out IntPtr file, ref IntPtr error);

    [LibraryImport(Lib, StringMarshalling = StringMarshalling.Utf8)]
    private static partial int libevtx_file_open(IntPtr file, string filename, int accessFlags, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_file_get_number_of_records(IntPtr file, out int count, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_file_get_record_by_index(IntPtr file, int index, out IntPtr record, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_record_get_utf8_xml_string_size(IntPtr record, out nuint size, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_record_get_utf8_xml_string(IntPtr record, [Out] byte[] buffer, nuint size, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_record_free(ref IntPtr record, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_file_close(IntPtr file, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial int libevtx_file_free(ref IntPtr file, ref IntPtr error);

    [LibraryImport(Lib)]
    private static partial void libevtx_error_free(ref IntPtr error);

    private const string ClassicLib = "libevt.so.1";

    [LibraryImport(ClassicLib)]
    private static partial int libevt_file_initialize(out IntPtr file, ref IntPtr error);

    [LibraryImport(ClassicLib, StringMarshalling = StringMarshalling.Utf8)]
    private static partial int libevt_file_open(IntPtr file, string filename, int accessFlags, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_file_get_number_of_records(IntPtr file, out int count, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_file_get_record_by_index(IntPtr file, int index, out IntPtr record, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_identifier(IntPtr record, out uint value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_creation_time(IntPtr record, out uint value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_event_identifier(IntPtr record, out uint value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_event_type(IntPtr record, out ushort value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_event_category(IntPtr record, out ushort value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_number_of_strings(IntPtr record, out int value, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_string_size(IntPtr record, int index, out nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_string(IntPtr record, int index, [Out] byte[] buffer, nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_source_name_size(IntPtr record, out nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_source_name(IntPtr record, [Out] byte[] buffer, nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_computer_name_size(IntPtr record, out nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_computer_name(IntPtr record, [Out] byte[] buffer, nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_user_security_identifier_size(IntPtr record, out nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_get_utf8_user_security_identifier(IntPtr record, [Out] byte[] buffer, nuint size, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_record_free(ref IntPtr record, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_file_close(IntPtr file, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial int libevt_file_free(ref IntPtr file, ref IntPtr error);

    [LibraryImport(ClassicLib)]
    private static partial void libevt_error_free(ref IntPtr error);
}
