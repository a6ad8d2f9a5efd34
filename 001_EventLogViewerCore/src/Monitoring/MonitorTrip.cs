using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Monitoring;

/// <summary>
/// One time a rule tripped: which rule, when (UTC), how many matches made it trip and the event that
/// completed it. Immutable, because the journal, the UI thread and the event arguments share it.
/// </summary>
/// <param name="RuleId">The rule's id.</param>
/// <param name="RuleName">The rule's name when it tripped.</param>
/// <param name="WhenUtc">When the monitor received the completing event.</param>
/// <param name="Count">Matches counted inside the rule's window; 1 for a rule without threshold.</param>
/// <param name="Row">The event that completed the trip.</param>
public sealed record MonitorTrip(string RuleId, string RuleName, DateTime WhenUtc, int Count, EventRow Row);
