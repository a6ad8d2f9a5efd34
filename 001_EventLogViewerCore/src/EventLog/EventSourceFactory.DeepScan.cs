namespace EventLogViewer.Core.EventLog;

public static partial class EventSourceFactory
{
    /// <summary>
    /// Carves the events out of the file or raw volume (<c>\\.\C:</c>, or a block device or image
    /// on other systems) that <paramref name="spec"/>'s first target names, without the event log
    /// service, and returns the indexed <see cref="RecoveredEvtxSource"/>. Progress counts records
    /// found while carving; a failure to read surfaces as <see cref="EventLogAccessException"/>
    /// (a volume that needs elevation as <see cref="EventLogAccessFailure.AccessDenied"/>), and
    /// cancellation as <see cref="OperationCanceledException"/>.
    /// </summary>
    /// <param name="spec">Its first target names the file or volume; its order is the rows' order.</param>
    /// <param name="progress">Hears the records found so far.</param>
    /// <param name="descriptions">Descriptions rendered earlier, reused for matching records; may be null.</param>
    /// <param name="cancel">Stops the scan.</param>
    public static OpenedEventSource DeepScan(EventQuerySpec spec, IProgress<EventIndexProgress>? progress,
                                             DescriptionCache? descriptions, CancellationToken cancel)
    {
        var source = new RecoveredEvtxSource(spec, descriptions);
        try
        {
            source.Scan(progress, cancel);
        }
        catch (Exception ex) when (ex is not OperationCanceledException)
        {
            throw EventLogFailure.Wrap(ex, spec.Targets[0]);
        }
        return new OpenedEventSource(source, EventSourceRoute.Recovered);
    }
}
