// Stands in for the Windows event log service (System.Diagnostics.Eventing.Reader) on hosts without it.
// The store: a folder whose XML files are the channels, one sub-folder per remote machine.
using System.Collections.Concurrent;
using System.Xml;
using System.Xml.Linq;

namespace System.Diagnostics.Eventing.Reader;

internal static class Store
{
    /// <summary>Environment variable naming the store folder.</summary>
    public const string EnvironmentVariable = "ELV_EVENTLOG_STORE";

    public static readonly XNamespace EventNs = "http://schemas.microsoft.com/win/2004/08/events/event";

    private const int RpcServerUnavailable = 1722;

    private static readonly ConcurrentDictionary<string, (DateTime Written, long Length, IReadOnlyList<XElement> Events)> Cache = new();

    /// <summary>The store folder, read anew on every call so a changed variable takes effect for new sessions and queries.</summary>
    public static string Root()
    {
        var named = Environment.GetEnvironmentVariable(EnvironmentVariable);
        if (!string.IsNullOrWhiteSpace(named))
        {
            return Path.GetFullPath(named);
        }
        var beside = Path.GetDirectoryName(typeof(Store).Assembly.Location);
        return Path.Combine(string.IsNullOrEmpty(beside) ? AppContext.BaseDirectory : beside, "eventlog-seed");
    }

    /// <summary>The folder of a machine: the store itself for the local one, else its sub-folder; a machine without one does not answer.</summary>
    public static string MachineFolder(string? machine)
    {
        var root = Root();
        if (string.IsNullOrEmpty(machine))
        {
            return root;
        }
        var sub = Path.Combine(root, machine);
        if (machine.IndexOfAny(['/', '\\']) < 0 && machine != ".." && Directory.Exists(sub))
        {
            return sub;
        }
        if (machine is "." or "localhost" or "127.0.0.1" || string.Equals(machine, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
        {
            return root;
        }
        throw EventLogException.For(RpcServerUnavailable);
    }

    /// <summary>File name of a channel: Windows names channel files with <c>%4</c> in place of <c>/</c>.</summary>
    public static string FileName(string channel) => channel.Replace("/", "%4") + ".xml";

    public static string ChannelName(string file) => Path.GetFileNameWithoutExtension(file).Replace("%4", "/");

    public static IEnumerable<string> ChannelNames(string folder) =>
        Directory.Exists(folder)
            ? Directory.EnumerateFiles(folder, "*.xml").Select(ChannelName).Order(StringComparer.OrdinalIgnoreCase).ToList()
            : [];

    /// <summary>The channel's file, matched without regard to case as Windows matches channel names.</summary>
    public static string? FindChannel(string folder, string channel)
    {
        var exact = Path.Combine(folder, FileName(channel));
        if (File.Exists(exact))
        {
            return exact;
        }
        if (!Directory.Exists(folder))
        {
            return null;
        }
        var wanted = FileName(channel);
        return Directory.EnumerateFiles(folder, "*.xml")
            .FirstOrDefault(f => string.Equals(Path.GetFileName(f), wanted, StringComparison.OrdinalIgnoreCase));
    }

    public static string RequireChannel(string folder, string channel) =>
        FindChannel(folder, channel) ?? throw EventLogException.For(15007);

    /// <summary>
    /// The rendered events of a channel file. The file is read as an XML fragment, so events
    /// appended after the closing tag of the list still count.
    /// </summary>
    public static IReadOnlyList<XElement> Load(string file)
    {
        var info = new FileInfo(file);
        if (!info.Exists)
        {
            throw EventLogException.For(15007);
        }
        if (Cache.TryGetValue(file, out var cached) && cached.Written == info.LastWriteTimeUtc && cached.Length == info.Length)
        {
            return cached.Events;
        }
        var events = new List<XElement>();
        using (var stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
        using (var reader = XmlReader.Create(stream, new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment, IgnoreComments = true, IgnoreWhitespace = true }))
        {
            try
            {
                reader.MoveToContent();
                while (!reader.EOF)
                {
                    if (reader.NodeType == XmlNodeType.Element && reader.LocalName == "Event")
                    {
                        events.Add((XElement)XNode.ReadFrom(reader));
                    }
                    else
                    {
                        reader.Read();
                    }
                }
            }
            catch (XmlException)
            {
                // A half-written append reads as the events before it; the next change reads it whole.
            }
        }
        Cache[file] = (info.LastWriteTimeUtc, info.Length, events);
        return events;
    }

    /// <summary>
    /// The root element of a channel file without its events; its attributes are the channel's
    /// settings (see <see cref="EventLogConfiguration"/>). Only the start tag is read, so the
    /// events are not parsed and a half-written append does not matter.
    /// </summary>
    public static XElement Settings(string file)
    {
        using var stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
        using var reader = XmlReader.Create(stream, new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment, IgnoreComments = true });
        reader.MoveToContent();
        var root = new XElement(XNamespace.Get(reader.NamespaceURI) + reader.LocalName);
        while (reader.MoveToNextAttribute())
        {
            // The default namespace declaration is named plain "xmlns" in LINQ to XML.
            root.Add(new XAttribute(reader.Name == "xmlns" ? "xmlns" : XNamespace.Get(reader.NamespaceURI) + reader.LocalName, reader.Value));
        }
        return root;
    }

    /// <summary>Empties a channel file, keeping the file and its settings (and so the channel).</summary>
    public static void Clear(string file)
    {
        File.WriteAllText(file, Settings(file) + "\n");
        Cache.TryRemove(file, out _);
    }
}
