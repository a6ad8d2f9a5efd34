// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
using System.Globalization;
using System.Security.Principal;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader;

/// <summary>One event read from a log.</summary>
public abstract class EventRecord : IDisposable
{
    /// <summary>Creates the record.</summary>
    protected EventRecord() { }

    /// <summary>The event's identifier.</summary>
    public abstract int Id { get; }
    /// <summary>Level: 0 LogAlways, 1 Critical, 2 Error, 3 Warning, 4 Information, 5 Verbose.</summary>
    public abstract byte? Level { get; }
    /// <summary>The task (category) number.</summary>
    public abstract int? Task { get; }
    /// <summary>The task's display name.</summary>
    public abstract string? TaskDisplayName { get; }
    /// <summary>The opcode.</summary>
    public abstract short? Opcode { get; }
    /// <summary>The opcode's display name.</summary>
    public abstract string? OpcodeDisplayName { get; }
    /// <summary>The keyword mask.</summary>
    public abstract long? Keywords { get; }
    /// <summary>The record number within its log.</summary>
    public abstract long? RecordId { get; }
    /// <summary>When the event was written (local time).</summary>
    public abstract DateTime? TimeCreated { get; }
    /// <summary>The provider's name.</summary>
    public abstract string ProviderName { get; }
    /// <summary>The channel the event was written to.</summary>
    public abstract string? LogName { get; }
    /// <summary>The computer that logged the event.</summary>
    public abstract string MachineName { get; }
    /// <summary>The security identifier of the user the event was logged for.</summary>
    public abstract SecurityIdentifier? UserId { get; }
    /// <summary>The process that logged the event.</summary>
    public abstract int? ProcessId { get; }
    /// <summary>The thread that logged the event.</summary>
    public abstract int? ThreadId { get; }
    /// <summary>The event's data values in order.</summary>
    public abstract IList<EventProperty> Properties { get; }
    /// <summary>A position in the log to come back to.</summary>
    public abstract EventBookmark Bookmark { get; }

    /// <summary>The event's message, or null when its provider has none.</summary>
    public abstract string? FormatDescription();

    /// <summary>The event as XML in the Windows event schema.</summary>
    public abstract string ToXml();

    /// <summary>Releases the record.</summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>Releases the record; nothing is held.</summary>
    protected virtual void Dispose(bool disposing) { }
}

/// <summary>An event of the store or of a log file, read from its rendered XML.</summary>
public class EventLogRecord : EventRecord
{
    private static readonly XNamespace Ns = Store.EventNs;
    private readonly XElement? _system;
    private readonly XElement? _rendering;
    private readonly long _position;

    internal EventLogRecord(XElement xml, string containerLog, long position)
    {
        Xml = xml;
        ContainerLog = containerLog;
        _position = position;
        _system = Child(xml, "System");
        _rendering = Child(xml, "RenderingInfo");
    }

    internal XElement Xml { get; }

    /// <summary>The channel or file this record was read from.</summary>
    internal string ContainerLog { get; }

    /// <inheritdoc/>
    public override int Id => (int)(Number(SystemValue("EventID")) ?? 0);
    /// <inheritdoc/>
    public override byte? Level => (byte?)Number(SystemValue("Level"));
    /// <inheritdoc/>
    public override int? Task => (int?)Number(SystemValue("Task"));
    /// <inheritdoc/>
    public override short? Opcode => (short?)Number(SystemValue("Opcode"));
    /// <inheritdoc/>
    public override long? Keywords => Number(SystemValue("Keywords")) is { } k ? unchecked((long)(ulong)k) : null;
    /// <inheritdoc/>
    public override long? RecordId => RecordIdOf(Xml);
    /// <inheritdoc/>
    public override string ProviderName => Child(_system, "Provider")?.Attribute("Name")?.Value ?? string.Empty;
    /// <inheritdoc/>
    public override string? LogName => SystemValue("Channel");
    /// <inheritdoc/>
    public override string MachineName => SystemValue("Computer") ?? string.Empty;
    /// <inheritdoc/>
    public override int? ProcessId => (int?)Number(Child(_system, "Execution")?.Attribute("ProcessID")?.Value);
    /// <inheritdoc/>
    public override int? ThreadId => (int?)Number(Child(_system, "Execution")?.Attribute("ThreadID")?.Value);

    /// <inheritdoc/>
    public override DateTime? TimeCreated =>
        DateTime.TryParse(Child(_system, "TimeCreated")?.Attribute("SystemTime")?.Value, CultureInfo.InvariantCulture,
            DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var t)
            ? t.ToLocalTime()
            : null;

    /// <summary>
    /// The SID as Windows gives it. Where the platform cannot represent a SID (it throws
    /// PlatformNotSupportedException off Windows) the value is null, as for an event without a
    /// user; the SID stays readable in <see cref="ToXml"/> as <c>Security/@UserID</c>.
    /// </summary>
    public override SecurityIdentifier? UserId
    {
        get
        {
            var sid = Child(_system, "Security")?.Attribute("UserID")?.Value;
            if (string.IsNullOrEmpty(sid))
            {
                return null;
            }
            try
            {
#pragma warning disable CA1416 // Off Windows the constructor throws, handled below.
                return new SecurityIdentifier(sid);
#pragma warning restore CA1416
            }
            catch (PlatformNotSupportedException)
            {
                return null;
            }
        }
    }

    /// <inheritdoc/>
    public override string? TaskDisplayName => RenderedValue("Task") ?? (Task is 0 or null ? "None" : null);

    /// <inheritdoc/>
    public override string? OpcodeDisplayName => RenderedValue("Opcode") ?? (Opcode is 0 or null ? "Info" : null);

    /// <summary>EventData's Data values, or the leaf values of UserData, in document order.</summary>
    public override IList<EventProperty> Properties
    {
        get
        {
            var data = Child(Xml, "EventData");
            IEnumerable<XElement> values = data is not null
                ? data.Elements().Where(e => e.Name.LocalName is "Data" or "Binary")
                : Child(Xml, "UserData")?.Elements().FirstOrDefault()?.Elements() ?? [];
            return values.Select(v => new EventProperty(v.Value)).ToList();
        }
    }

    /// <inheritdoc/>
    public override EventBookmark Bookmark => new(ContainerLog, RecordId ?? _position + 1);

    /// <inheritdoc/>
    public override string? FormatDescription() => Child(_rendering, "Message")?.Value;

    /// <summary>The event's XML without its rendering info, on one line, as Windows renders an event.</summary>
    public override string ToXml()
    {
        var copy = new XElement(Xml);
        copy.Elements().Where(e => e.Name.LocalName == "RenderingInfo").Remove();
        return copy.ToString(SaveOptions.DisableFormatting);
    }

    internal static long? RecordIdOf(XElement xml) => (long?)Number(Child(Child(xml, "System"), "EventRecordID")?.Value);

    internal static XElement? Child(XElement? parent, string name) =>
        parent?.Element(Ns + name) ?? parent?.Elements().FirstOrDefault(e => e.Name.LocalName == name);

    private string? SystemValue(string name) => Child(_system, name)?.Value;

    private string? RenderedValue(string name) => Child(_rendering, name)?.Value is { Length: > 0 } v ? v : null;

    /// <summary>A decimal or 0x-hex number as the event schema writes them.</summary>
    internal static decimal? Number(string? text)
    {
        if (string.IsNullOrWhiteSpace(text))
        {
            return null;
        }
        text = text.Trim();
        if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
        {
            return ulong.TryParse(text.AsSpan(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var h) ? h : null;
        }
        return decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : null;
    }
}

/// <summary>One data value of an event.</summary>
public sealed class EventProperty
{
    internal EventProperty(object? value) => Value = value;

    /// <summary>The value.</summary>
    public object? Value { get; }
}

/// <summary>A position in a log: the record number of an event in a channel or file.</summary>
public sealed class EventBookmark
{
    internal EventBookmark(string log, long recordId)
    {
        Log = log;
        RecordId = recordId;
    }

    internal string Log { get; }

    internal long RecordId { get; }
}
