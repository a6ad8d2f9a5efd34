using System.Diagnostics.Eventing.Reader;
using System.Globalization;
using System.Xml.Linq;
using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Tests.EventLog;

/// <summary>Channels and files the event log tests read: seed channels, and channels made for one test in the store copy.</summary>
internal static class StoreChannels
{
    private static readonly XNamespace Ns = "http://schemas.microsoft.com/win/2004/08/events/event";

    public static OpenedEventSource Open(params EventLogTarget[] targets) =>
        Open(new EventQuerySpec { Targets = targets });

    public static OpenedEventSource Open(EventQuerySpec spec) =>
        EventSourceFactory.Open(spec, new DescriptionCache());

    /// <summary>The events a seed channel's file holds.</summary>
    public static List<XElement> SeedEvents(string channel) =>
        XDocument.Load(Path.Combine(TestStore.Folder, channel.Replace("/", "%4") + ".xml"))
            .Descendants(Ns + "Event").ToList();

    /// <summary>Times one minute apart from 2026-01-01, for <see cref="MakeChannel"/>.</summary>
    public static DateTime[] Minutes(int count) =>
        [.. Enumerable.Range(0, count).Select(i => new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMinutes(i))];

    /// <summary>
    /// A new channel in the store copy with one event per time, record ids 1…n in that order;
    /// event i has provider P(i mod 3), level 1 + i mod 4 and the data value "value i".
    /// </summary>
    public static string MakeChannel(string name, params DateTime[] times)
    {
        var events = times.Select((time, k) => k + 1).Select(i => new XElement(Ns + "Event",
            new XElement(Ns + "System",
                new XElement(Ns + "Provider", new XAttribute("Name", "P" + (i % 3))),
                new XElement(Ns + "EventID", 100 + i % 7),
                new XElement(Ns + "Level", 1 + i % 4),
                new XElement(Ns + "Task", 0),
                new XElement(Ns + "Keywords", "0x80000000000000"),
                new XElement(Ns + "TimeCreated", new XAttribute("SystemTime",
                    times[i - 1].ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", CultureInfo.InvariantCulture))),
                new XElement(Ns + "EventRecordID", i),
                new XElement(Ns + "Channel", name),
                new XElement(Ns + "Computer", "PC1")),
            new XElement(Ns + "EventData", new XElement(Ns + "Data", "value " + i))));
        new XDocument(new XElement(Ns + "Events", events))
            .Save(Path.Combine(TestStore.Folder, name.Replace("/", "%4") + ".xml"));
        return name;
    }

    /// <summary>A channel of the store copy (seed or made) copied under a new name, then exported with its messages to a new .evtx file.</summary>
    public static string ExportToEvtx(string channel)
    {
        var copy = "Copy-" + Guid.NewGuid().ToString("N");
        File.Copy(Path.Combine(TestStore.Folder, channel.Replace("/", "%4") + ".xml"), Path.Combine(TestStore.Folder, copy + ".xml"));
        var folder = Directory.CreateTempSubdirectory("elv-evtx-").FullName;
        var path = Path.Combine(folder, copy + ".evtx");
        using var session = new EventLogSession();
        session.ExportLogAndMessages(copy, PathType.LogName, "*", path);
        return path;
    }

    /// <summary>Every row of a source, read through windows.</summary>
    public static List<EventRow> All(IEventSource source) =>
        [.. source.GetWindow(0, source.Count, withDescriptions: true).Rows];
}
