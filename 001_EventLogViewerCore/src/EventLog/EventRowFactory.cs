using System.Diagnostics.Eventing.Reader;
using System.Globalization;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Turns an <see cref="EventRecord"/> into an <see cref="EventRow"/>. The fields the spine also
/// holds are taken exactly as <see cref="WindowsEventSource"/> takes them, so a row and the spine
/// entry built from the same record agree (a live tail rebuilds its spine from rows).
/// </summary>
public static class EventRowFactory
{
    /// <summary>
    /// Levels 1 (critical) to 5 (verbose) stay as they are; a missing level and every other value
    /// become 0, the one level shown as "other".
    /// </summary>
    public static byte NormalizeLevel(byte? level) => level is >= 1 and <= 5 ? level.Value : (byte)0;

    /// <summary>
    /// A full row for <paramref name="record"/> at <paramref name="index"/>. The description is
    /// rendered through <paramref name="descriptions"/> when <paramref name="withDescription"/>
    /// (the default, so text rules can judge it), the XML is read when <paramref name="withXml"/>.
    /// <paramref name="channelName"/> stands in when the record names no log.
    /// </summary>
    public static EventRow Create(EventRecord record, int index, string channelName, DescriptionCache descriptions,
                                  bool withDescription = true, bool withXml = false)
    {
        var sid = record.UserId?.Value;
        var row = new EventRow
        {
            Index = index,
            RecordId = record.RecordId ?? 0L,
            TimeCreatedUtc = record.TimeCreated?.ToUniversalTime() ?? DateTime.MinValue,
            EventId = record.Id,
            Level = NormalizeLevel(record.Level),
            Provider = record.ProviderName ?? string.Empty,
            Channel = record.LogName ?? channelName,
            Task = record.Task ?? 0,
            Keywords = "0x" + (record.Keywords ?? 0L).ToString("X", CultureInfo.InvariantCulture),
            Computer = record.MachineName,
            UserSid = sid,
            UserName = SidResolver.Resolve(sid),
            ProcessId = record.ProcessId,
            ThreadId = record.ThreadId,
            Properties = ReadProperties(record),
        };
        // Display names come from the publisher's metadata, which a record from another machine or
        // an uninstalled publisher lacks; the row then shows the numbers alone.
        row.TaskCategory = Optional(() => record.TaskDisplayName);
        row.Opcode = Optional(() => record.OpcodeDisplayName)
                     ?? record.Opcode?.ToString(CultureInfo.InvariantCulture);
        if (withDescription)
        {
            var key = DescriptionCache.MakeKey(row.Provider, row.EventId, row.Properties);
            if (!descriptions.TryGet(key, out var text))
            {
                // A failed render is cached as null too, so the same event is not rendered again.
                text = Optional(record.FormatDescription);
                descriptions.Set(key, text);
            }
            row.Description = text;
        }
        if (withXml)
        {
            row.Xml = record.ToXml();
        }
        return row;
    }

    private static string[] ReadProperties(EventRecord record)
    {
        var properties = record.Properties;
        if (properties is null)
        {
            return [];
        }
        var values = new string[properties.Count];
        for (var i = 0; i < values.Length; i++)
        {
            values[i] = properties[i].Value switch
            {
                null => string.Empty,
                byte[] bytes => Convert.ToHexString(bytes),
                DateTime time => time.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture),
                var value => Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty,
            };
        }
        return values;
    }

    private static string? Optional(Func<string?> read)
    {
        try
        {
            return read();
        }
        catch (Exception)
        {
            return null;
        }
    }
}
