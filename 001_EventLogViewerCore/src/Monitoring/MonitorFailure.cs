namespace EventLogViewer.Core.Monitoring;

// A watch channel that couldn't be opened, with the cause preclassified so a presentation layer
// can phrase the hint itself (e.g. a worker offering to re-launch elevated) without
// re-classifying exceptions it no longer has. The message is already localized in current
// language.
public readonly record struct MonitorFailure(string Channel, bool NeedsElevation, string Message);
