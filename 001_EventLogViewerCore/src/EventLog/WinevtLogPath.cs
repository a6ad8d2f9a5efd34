/*
 * Maps a .evtx path back to the event log channel it holds, but only when the file's parent
 * directory is one of the winevt\Logs folders under the Windows directory. ChannelNameFor applies
 * that directory test, requires the .evtx extension and turns %4 in the stem into a slash.
 * SuggestChannel also asks the session whether that channel exists and is readable.
 */
using System.Diagnostics.Eventing.Reader;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// 把磁盘上的 .evtx *文件* 折回它的 *频道*。
///
/// ⚠️ 这个频道名由 .evtx 文件名推导（<c>%4</c> 转义还原为斜杠），
/// 而文件名不可信：离线取证场景下 .evtx 可能来自他人机器，文件名完全可控。
/// 所以折回 *必须* 额外通过路径检查——只认系统日志目录里的文件。
/// </summary>
public static class WinevtLogPath
{
    private const string SlashEscape = "%4"; // Microsoft-Windows-PrintService/Admin 这类频道的文件名转义

    /// <summary>
    /// 只有系统日志目录里的文件才被视为真实系统日志。
    /// </summary>
    public static bool IsSystemLogFile(string path)
    {
        if (string.IsNullOrWhiteSpace(path))
        {
            return false;
        }
        try
        {
            // The full path is resolved first, so relative and ".." paths are judged by their
            // target. Only the immediate parent counts, so a file in a subfolder of Logs is
            // rejected.
            var directory = Path.GetDirectoryName(Path.GetFullPath(path));
            if (string.IsNullOrEmpty(directory))
            {
                return false;
            }
            foreach (var allowed in SystemLogDirectories())
            {
                // Both sides lose any trailing separator and are compared ignoring case.
                if (string.Equals(directory.TrimEnd(Path.DirectorySeparatorChar), allowed,
                        StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 从系统日志目录中的 .evtx 路径推导其频道名；仅当该频道存在且当前身份可读时返回。
    /// </summary>
    public static string? SuggestChannel(string path, EventLogSession? session = null)
    {
        var channel = ChannelNameFor(path);
        if (channel is null)
        {
            return null;
        }
        var effective = session ?? EventLogSession.GlobalSession;
        // Both helpers answer true when listing or probing fails for any reason other than access
        // denied.
        if (!WindowsEventSource.ChannelExists(effective, channel) || !WindowsEventSource.ChannelReadable(effective, channel))
        {
            return null;
        }
        return channel;
    }

    /// <summary>
    /// 从 .evtx 路径推导其所属频道名（纯文件名逻辑，不查系统、不查权限）。
    /// </summary>
    public static string? ChannelNameFor(string path)
    {
        if (!IsSystemLogFile(path))
        {
            return null;
        }
        var stem = Path.GetFileNameWithoutExtension(path);
        if (string.IsNullOrEmpty(stem))
        {
            return null;
        }
        if (!string.Equals(Path.GetExtension(path), ".evtx", StringComparison.OrdinalIgnoreCase))
        {
            return null; // 只认 winevt 日志文件
        }
        // Example: Microsoft-Windows-PrintService%4Admin.evtx gives
        // Microsoft-Windows-PrintService/Admin; a stem without %4 is returned unchanged.
        return stem.Replace(SlashEscape, "/", StringComparison.Ordinal);
    }

    /// <summary>
    /// 内置系统日志目录：System32、Sysnative 与 SysWOW64 下的 winevt\Logs。
    /// </summary>
    private static IEnumerable<string> SystemLogDirectories()
    {
        var windows = Environment.GetFolderPath(Environment.SpecialFolder.Windows);
        if (string.IsNullOrEmpty(windows))
        {
            yield break;
        }
        // All three candidates are yielded whether or not they exist here; one that is absent
        // never matches.
        foreach (var relative in new[] { @"System32\winevt\Logs", @"Sysnative\winevt\Logs", @"SysWOW64\winevt\Logs" })
        {
            yield return Path.Combine(windows, relative).TrimEnd(Path.DirectorySeparatorChar);
        }
    }
}
