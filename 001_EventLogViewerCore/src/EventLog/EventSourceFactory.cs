using System.Diagnostics.Eventing.Reader;

namespace EventLogViewer.Core.EventLog;

/// <summary>How <see cref="EventSourceFactory"/> came to the source it handed back.</summary>
public enum EventSourceRoute
{
    /// <summary>One channel or log file read through the event log service.</summary>
    Windows,

    /// <summary>A saved <see cref="SnapshotSource.Extension"/> file.</summary>
    Snapshot,

    /// <summary>Several targets merged into one feed.</summary>
    Merged,

    /// <summary>Records carved out of a damaged file or volume.</summary>
    Recovered,
}

/// <summary>A source as opened, with the route taken to it.</summary>
/// <param name="Source">The opened source; its index is complete.</param>
/// <param name="Route">How it was opened.</param>
public sealed record OpenedEventSource(IEventSource Source, EventSourceRoute Route);

/// <summary>
/// Opens what an <see cref="EventQuerySpec"/> names: one target gives a
/// <see cref="WindowsEventSource"/> (or a <see cref="SnapshotSource"/> for a snapshot file),
/// several give a <see cref="MergedEventSource"/> over their indexed parts.
/// </summary>
public static partial class EventSourceFactory
{
    /// <summary>
    /// Opens and indexes <paramref name="spec"/>, so <see cref="IEventSource.Count"/> is final on
    /// return. Failures surface as <see cref="EventLogAccessException"/>; cancellation as
    /// <see cref="OperationCanceledException"/>. Logs are read through <paramref name="session"/>
    /// (a remote machine's), or the local one when null.
    /// </summary>
    public static OpenedEventSource Open(EventQuerySpec spec, DescriptionCache descriptions,
                                         IProgress<EventIndexProgress>? progress = null,
                                         CancellationToken cancel = default,
                                         EventLogSession? session = null)
    {
        if (spec.Targets.Count == 0)
        {
            throw new ArgumentException("The spec names no log to open.", nameof(spec));
        }
        if (spec.Targets.Count == 1)
        {
            var single = OpenPart(spec, spec.Targets[0], descriptions, session, progress, 0, cancel);
            return new OpenedEventSource(single, single is SnapshotSource ? EventSourceRoute.Snapshot : EventSourceRoute.Windows);
        }

        // The merge reads each part's spine once, so every part is indexed before it; progress
        // counts the parts' rows one after another and completes only with the merge.
        var parts = new List<IEventSource>(spec.Targets.Count);
        try
        {
            var indexed = 0;
            foreach (var target in spec.Targets)
            {
                var part = OpenPart(spec, target, descriptions, session, progress, indexed, cancel);
                parts.Add(part);
                indexed += part.Count;
            }
            var merged = new MergedEventSource(spec, parts);
            merged.BuildIndex(progress, cancel);
            return new OpenedEventSource(merged, EventSourceRoute.Merged);
        }
        catch
        {
            foreach (var part in parts)
            {
                part.Dispose();
            }
            throw;
        }
    }

    /// <summary>One target, opened and indexed, reading with the spec's query and order.</summary>
    private static IEventSource OpenPart(EventQuerySpec spec, EventLogTarget target, DescriptionCache descriptions,
                                         EventLogSession? session, IProgress<EventIndexProgress>? progress, int before, CancellationToken cancel)
    {
        if (target.Kind == EventLogTargetKind.File && SnapshotSource.LooksLikeSnapshot(target.Name))
        {
            try
            {
                return SnapshotSource.Open(target.Name);
            }
            catch (Exception ex)
            {
                throw EventLogFailure.Wrap(ex, target);
            }
        }

        var partSpec = spec.Targets.Count == 1
            ? spec
            : new EventQuerySpec { Targets = [target], XPath = spec.XPath, NewestFirst = spec.NewestFirst };
        var source = new WindowsEventSource(partSpec, descriptions, session);
        try
        {
            source.Open();
            source.BuildIndex(PartProgress(progress, before, spec.Targets.Count > 1), cancel);
            return source;
        }
        catch (Exception ex)
        {
            source.Dispose();
            if (ex is EventLogAccessException or OperationCanceledException)
            {
                throw;
            }
            throw EventLogFailure.Wrap(ex, target);
        }
    }

    private static IProgress<EventIndexProgress>? PartProgress(IProgress<EventIndexProgress>? progress, int before, bool partOfMerge)
        => progress is null || !partOfMerge ? progress : new PartOfMerge(progress, before);

    /// <summary>A part's report as the merge's: rows of earlier parts added, never completed.</summary>
    private sealed class PartOfMerge(IProgress<EventIndexProgress> outer, int before) : IProgress<EventIndexProgress>
    {
        public void Report(EventIndexProgress value)
            => outer.Report(value with { Indexed = before + value.Indexed, Completed = false });
    }
}
