namespace EventLogViewer.Core.Monitoring;

/// <summary>
/// Counts each rule's matches inside its "N events within M minutes" window. Watchers of several
/// channels call <see cref="Register"/> from thread-pool threads at once, and events of one rule can
/// arrive out of time order, so the times are kept sorted under a lock.
/// </summary>
public sealed class ThresholdCounter
{
    private readonly object _gate = new();
    private readonly Dictionary<string, List<DateTime>> _byRule = new(StringComparer.Ordinal);

    /// <summary>
    /// Records one match of <paramref name="rule"/> at <paramref name="whenUtc"/> and returns the
    /// number of matches within one window of the newest when that reaches the rule's count, else 0.
    /// A rule whose count is 1 or less trips on every match and returns 1. After a trip the rule's
    /// window starts empty again, so the next trip needs a full count of new matches.
    /// </summary>
    public int Register(MonitorRule rule, DateTime whenUtc)
    {
        if (rule.ThresholdCount <= 1)
        {
            return 1;
        }

        TimeSpan window = rule.ThresholdWindow;
        lock (_gate)
        {
            if (!_byRule.TryGetValue(rule.Id, out List<DateTime>? times))
            {
                _byRule[rule.Id] = times = new List<DateTime>();
            }
            int at = times.BinarySearch(whenUtc);
            times.Insert(at < 0 ? ~at : at, whenUtc);

            // Times older than one window before the newest can never count again; what remains
            // lies within one window, so a late arrival inside it counts as well.
            DateTime horizon = times[^1] - window;
            int stale = times.FindIndex(t => t >= horizon);
            times.RemoveRange(0, stale < 0 ? times.Count : stale);

            int count = times.Count;
            if (count < rule.ThresholdCount)
            {
                return 0;
            }
            times.Clear();
            return count;
        }
    }

    /// <summary>Forgets every rule's matches, so a restarted monitor begins with fresh windows.</summary>
    public void Clear()
    {
        lock (_gate)
        {
            _byRule.Clear();
        }
    }
}
