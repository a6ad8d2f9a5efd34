using System.Collections.Concurrent;
using System.Diagnostics.Eventing.Reader;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Sessions to remote machines: one cached EventLogSession per machine name (case-insensitive).
/// Machines without a session fall back to the global (local) session.
/// </summary>
[SupportedOSPlatform("windows")]
public sealed class RemoteSessions : IDisposable
{
    /// <summary>
    /// Keys compare case-insensitively, so "SRV01" and "srv01" share one session.
    /// </summary>
    private readonly ConcurrentDictionary<string, EventLogSession> _sessions = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, RemoteMachine> _info = new(StringComparer.OrdinalIgnoreCase);
    private bool _disposed;

    /// <summary>EventLogSession of the machine if connected, otherwise the global session.</summary>
    public EventLogSession For(string? machine)
    {
        if (string.IsNullOrWhiteSpace(machine))
        {
            return EventLogSession.GlobalSession;
        }

        // An unknown machine silently gets the local session rather than an error, so callers that
        // need a real remote session must check IsConnected first.
        return _sessions.TryGetValue(machine, out var session) ? session : EventLogSession.GlobalSession;
    }

    public bool IsConnected(string? machine)
        => !string.IsNullOrWhiteSpace(machine) && _sessions.ContainsKey(machine);

    /// <summary>Snapshot of the connected machines.</summary>
    public IReadOnlyCollection<RemoteMachine> Machines
        => _info.Values.ToArray();

    /// <summary>
    /// Builds a session against the <paramref name="machine"/> and reads its log names to verify that the
    /// connection and credentials work. Throws on failure; a caller can use <see cref="Explain"/> for the message.
    /// An existing session to the same machine is replaced.
    /// </summary>
    public RemoteMachine Connect(string machine, string? domain, string? user, string? password)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(machine);

        // Leading backslashes are stripped so "\\server" and "server" map to the same dictionary
        // key.
        machine = machine.Trim().TrimStart('\\');
        // A blank user means the current identity is used and any domain or password given is
        // ignored.
        var auth = string.IsNullOrWhiteSpace(user) ? RemoteAuth.None : RemoteAuth.Custom;

        EventLogSession session;
        if (auth == RemoteAuth.None)
        {
            session = new EventLogSession(machine);
        }
        else
        {
            // The password is copied into a read-only SecureString; a null password becomes an
            // empty one.
            var secure = new SecureString();
            foreach (var ch in password ?? string.Empty)
            {
                secure.AppendChar(ch);
            }

            secure.MakeReadOnly();
            session = new EventLogSession(machine, domain ?? string.Empty, user!, secure, SessionAuthentication.Default);
        }

        try
        {
            // Listing log names forces a round trip, so a bad host or bad credentials fail here
            // instead of on the first query.
            var channelCount = session.GetLogNames().Count();
            var info = new RemoteMachine(machine, auth, user, channelCount);

            // The old session is dropped only after the new one has proved it works, so a failed
            // reconnect keeps the previous connection.
            Disconnect(machine);
            _sessions[machine] = session;
            _info[machine] = info;
            return info;
        }
        catch
        {
            // A session that failed verification is never stored, so it is disposed here before
            // the exception is rethrown.
            session.Dispose();
            throw;
        }
    }

    /// <summary>Drops the machine's session, if any.</summary>
    public void Disconnect(string machine)
    {
        // Dispose errors are swallowed so that one broken session cannot stop its entry from being
        // removed.
        if (_sessions.TryRemove(machine, out var session))
        {
            try { session.Dispose(); } catch { }
        }

        _info.TryRemove(machine, out _);
    }

    /// <summary>
    /// User-facing message for a remote connection error.
    ///
    ///   0x800706BA — RPC server unavailable;
    ///   everything else — the exception's own message.
    /// </summary>
    public static string Explain(Exception e) => e switch
    {
        UnauthorizedAccessException
            => Loc.T(@"remote.accessDenied"),
        EventLogException { HResult: unchecked((int)0x800706BA) }
            => Loc.T(@"remote.noAnswer"),
        EventLogNotFoundException
            => Loc.T(@"remote.noSuchLog"),
        COMException { HResult: unchecked((int)0x800706BA) }
            => Loc.T(@"remote.noAnswerRpc"),
        _ => e.Message
    };

    /// <summary>
    /// Repeated calls are harmless; Connect still works after Dispose, because the dictionaries are
    /// only cleared.
    /// </summary>
    public void Dispose()
    {
        if (_disposed)
        {
            return;
        }

        _disposed = true;
        foreach (var session in _sessions.Values)
        {
            // A failure while disposing one session is ignored so that the remaining sessions are
            // still disposed.
            try { session.Dispose(); } catch { }
        }

        _sessions.Clear();
        _info.Clear();
    }
}
