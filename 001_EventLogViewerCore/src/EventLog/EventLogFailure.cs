using System.ComponentModel;
using System.Diagnostics.Eventing.Reader;
using System.IO;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.EventLog;

/// <summary>A <see cref="EventSourceFactory.Open"/> failure carrying its classified cause
/// (<see cref="EventLogFailure.Wrap"/> builds one from whatever the API threw).</summary>
public sealed class EventLogAccessException : Exception
{
    public EventLogAccessException(EventLogAccessFailure failure, string target, string message,
                                   Exception? inner = null) : base(message, inner)
    {
        Failure = failure;
        Target = target;
    }

    public EventLogAccessFailure Failure { get; }
    public string Target { get; }

    /// <summary>True when retrying with elevation will plausibly fix it.</summary>
    public bool NeedsElevation => Failure == EventLogAccessFailure.AccessDenied;

    /// <summary>True when a recovery attempt is worth making (an unclassified failure,
    /// or a log that looks corrupt).</summary>
    public bool ShouldTryRecovery => Failure
        is EventLogAccessFailure.Unknown or EventLogAccessFailure.Corrupt;
}

/// <summary>
/// Classifies <see cref="EventSourceFactory.Open"/> failures into <see cref="EventLogAccessFailure"/>
/// and turns them into actionable copy. The managed exception type decides first; anything
/// else falls back to the Win32 error behind it. For files, a failure that is unclassified
/// or looks like corruption is refined by probing the file's own header.
/// </summary>
public static class EventLogFailure
{
    private const int ErrorFileNotFound = 2;
    private const int ErrorPathNotFound = 3;
    private const int ErrorAccessDenied = 5;
    private const int ErrorInvalidData = 13;
    private const int ErrorEvtInvalidChannelPath = 15000;
    private const int ErrorEvtInvalidQuery = 15001;
    private const int ErrorEvtInvalidEventData = 15005;
    private const int ErrorEvtChannelNotFound = 15007;
    private const int ErrorEvtMalformedXmlText = 15008;
    private const int ErrorEvtInvalidOperationOverSubscription = 15020;

    /// <summary>The Win32 error behind <paramref name="e"/> - from the managed type itself
    /// when there is one, else from the HRESULT's facility bits (<c>0x8007xxxx</c>).</summary>
    public static int Win32CodeOf(Exception e) =>
        e is Win32Exception w ? w.NativeErrorCode
        : (uint)e.HResult is var hr && (hr & 0xFFFF0000u) == 0x80070000u ? (int)(hr & 0xFFFF)
        : -1;

    /// <summary>
    /// The managed exception type wins over the Win32 code, so an UnauthorizedAccessException is
    /// always AccessDenied whatever its HResult.
    /// </summary>
    public static EventLogAccessFailure Classify(Exception e) => e switch
    {
        UnauthorizedAccessException => EventLogAccessFailure.AccessDenied,
        EventLogNotFoundException => EventLogAccessFailure.NotFound,
        FileNotFoundException or DirectoryNotFoundException => EventLogAccessFailure.NotFound,
        EventLogInvalidDataException => EventLogAccessFailure.Corrupt,
        _ => Win32CodeOf(e) switch
        {
            ErrorAccessDenied => EventLogAccessFailure.AccessDenied,
            ErrorFileNotFound or ErrorPathNotFound
                or ErrorEvtInvalidChannelPath or ErrorEvtChannelNotFound => EventLogAccessFailure.NotFound,
            ErrorEvtInvalidQuery or ErrorEvtMalformedXmlText
                or ErrorEvtInvalidOperationOverSubscription => EventLogAccessFailure.InvalidQuery,
            ErrorInvalidData or ErrorEvtInvalidEventData => EventLogAccessFailure.Corrupt,
            _ => EventLogAccessFailure.Unknown,
        },
    };

    /// <summary>Classifies <paramref name="e"/>; for a file target whose failure is unclassified
    /// or looks corrupt and whose header matches no known format, the probe decides between
    /// access denied, not an event log, and not found.</summary>
    public static EventLogAccessException Wrap(Exception e, EventLogTarget target)
    {
        var failure = Classify(e);
        // Only a failure from a file that matches neither header is reclassified; a file that has
        // a real header keeps its Corrupt or Unknown cause.
        if (target.Kind == EventLogTargetKind.File
            && failure is EventLogAccessFailure.Unknown or EventLogAccessFailure.Corrupt
            && LogFileSignature.Detect(target.Name, out var accessDenied) == EventLogFileFormat.Unknown)
        {
            failure = accessDenied
                ? EventLogAccessFailure.AccessDenied
                : System.IO.File.Exists(target.Name)
                    ? EventLogAccessFailure.NotAnEventLog
                    : EventLogAccessFailure.NotFound;
        }
        // The message is the original exception text, which Describe shows only for unknown
        // failures.
        return new EventLogAccessException(failure, target.Name, e.Message, e);
    }

    /// <summary>A single line for the open-failure banner and status bar.</summary>
    public static string Describe(EventLogAccessException e) => e is null ? string.Empty : e.Failure switch
    {
        EventLogAccessFailure.AccessDenied when !string.Equals(e.Target, "Security", StringComparison.OrdinalIgnoreCase) => Loc.T("open.needsAdmin"),
        EventLogAccessFailure.AccessDenied => Loc.T("core.accessDenied"),
        EventLogAccessFailure.NotFound when !LooksLikeFile(e.Target) => Loc.F("core.channelMissing", ("name", e.Target)),
        EventLogAccessFailure.NotFound => Loc.T("core.fileNotFound"),
        EventLogAccessFailure.NotAnEventLog => Loc.T("core.notAnEventLog"),
        EventLogAccessFailure.Corrupt => Loc.T("core.corrupt"),
        EventLogAccessFailure.InvalidQuery => Loc.T("core.invalidQuery"),
        _ => Loc.F("core.unknownFailure", ("reason", e.Message)),
    };

    private static bool LooksLikeFile(string target) =>
        !string.IsNullOrEmpty(target) && (target.Contains('\\') || Path.IsPathRooted(target));
}

/// <summary>
/// On-disk format of an event-log file: classic .evt or EVTX, as told by its header.
/// </summary>
public enum EventLogFileFormat { Unknown, Evtx, Evt }

/// <summary>
/// Identifies the format by its on-disk magic and probes whether we can even read the bytes.
/// </summary>
public static class LogFileSignature
{
    /// <summary>Enough to cover both magics. The file is opened with shared read/write so a
    /// log still being written can be probed. The EVT magic sits at offset 4 and is checked
    /// together with bytes 0-3, the fixed header size.</summary>
    public const int ProbeSize = 12;

    private const int ErrorAccessDenied = 5;

    private static readonly byte[] EvtxMagic = "ElfFile\0"u8.ToArray();
    private static readonly byte[] EvtMagic = "LfLe"u8.ToArray();

    public static readonly string[] KnownExtensions = [".evtx", ".evt", ".etl"];

    /// <summary>The format of an existing file, else <see cref="EventLogFileFormat.Unknown"/>
    /// - missing, unreadable, short, or neither magic.</summary>
    public static EventLogFileFormat Detect(string path) => Detect(path, out _);

    /// <summary>The format of an existing file. <paramref name="accessDenied"/> is true when
    /// the refusal was access denied (<see cref="UnauthorizedAccessException"/>, or an I/O error
    /// carrying <c>ERROR_ACCESS_DENIED</c>) - the one failure elevation can cure - and false
    /// otherwise.</summary>
    public static EventLogFileFormat Detect(string path, out bool accessDenied)
    {
        accessDenied = false;
        try
        {
            using var s = new System.IO.FileStream(path, System.IO.FileMode.Open,
                System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
            Span<byte> head = stackalloc byte[ProbeSize];
            // A file shorter than the probe size reads fewer bytes without throwing, and the span
            // check then returns Unknown.
            return Detect(head[..s.ReadAtLeast(head, ProbeSize, throwOnEndOfStream: false)]);
        }
        catch (UnauthorizedAccessException) { accessDenied = true; return EventLogFileFormat.Unknown; }
        catch (System.IO.IOException e) when ((e.HResult & 0xFFFF) == ErrorAccessDenied
            && e is not FileNotFoundException and not DirectoryNotFoundException)
        { accessDenied = true; return EventLogFileFormat.Unknown; }
        catch (Exception e) when (e is System.IO.IOException or ArgumentException) { return EventLogFileFormat.Unknown; }
    }

    public static EventLogFileFormat Detect(ReadOnlySpan<byte> head)
    {
        if (head.Length >= EvtxMagic.Length && head[..EvtxMagic.Length].SequenceEqual(EvtxMagic))
            return EventLogFileFormat.Evtx;
        // The EVT check needs 8 bytes: the 4-byte little-endian header size 0x30, then the magic
        // at offset 4.
        if (head.Length >= 8
            && head[0] == 0x30 && head[1] == 0 && head[2] == 0 && head[3] == 0  // HeaderSize, a fixed 48
            && head[4..8].SequenceEqual(EvtMagic))
            return EventLogFileFormat.Evt;
        return EventLogFileFormat.Unknown;
    }
}
