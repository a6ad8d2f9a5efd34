// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
using System.ComponentModel;

namespace System.Diagnostics.Eventing.Reader;

/// <summary>An error from the event log service; <see cref="Exception.HResult"/> carries the Win32 code as an HRESULT.</summary>
public class EventLogException : Exception
{
    private readonly int _errorCode;

    /// <summary>Creates the exception with a message.</summary>
    public EventLogException(string message) : base(message) { }

    /// <summary>Creates the exception for a Win32 error code, as the service reports it.</summary>
    protected EventLogException(int errorCode)
    {
        _errorCode = errorCode;
        // HRESULT_FROM_WIN32, so callers can read the code back from the facility bits.
        HResult = errorCode == 0 ? 0 : unchecked((int)(0x80070000u | (uint)(errorCode & 0xFFFF)));
    }

    /// <summary>The message of the Win32 error when the exception was made from a code.</summary>
    public override string Message => _errorCode != 0 ? ErrorText(_errorCode) : base.Message;

    /// <summary>Throws the exception type Windows raises for <paramref name="errorCode"/>.</summary>
    internal static Exception For(int errorCode) => errorCode switch
    {
        2 or 3 or 15002 or 15007 or 15027 or 15028 => new EventLogNotFoundException(errorCode),
        13 or 15005 => new EventLogInvalidDataException(errorCode),
        5 => new UnauthorizedAccessException(ErrorText(5)),
        _ => new EventLogException(errorCode),
    };

    private static string ErrorText(int code) => code switch
    {
        2 => "The system cannot find the file specified.",
        3 => "The system cannot find the path specified.",
        5 => "Access is denied.",
        50 => "The request is not supported.",
        13 => "The data is invalid.",
        80 => "The file exists.",
        87 => "The parameter is incorrect.",
        1722 => "The RPC server is unavailable.",
        15001 => "The specified query is invalid.",
        15005 => "The event data raised by the publisher is not compatible with the event template definition in the publisher's manifest.",
        15007 => "The specified channel could not be found.",
        _ => new Win32Exception(code).Message,
    };
}

/// <summary>The channel, file or provider named does not exist.</summary>
public class EventLogNotFoundException : EventLogException
{
    internal EventLogNotFoundException(int errorCode) : base(errorCode) { }
}

/// <summary>The event data read is invalid (a damaged log file).</summary>
public class EventLogInvalidDataException : EventLogException
{
    internal EventLogInvalidDataException(int errorCode) : base(errorCode) { }
}
