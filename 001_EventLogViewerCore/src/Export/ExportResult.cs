/*
 * Holds the result of an export: rows written, elapsed milliseconds, and whether a limit cut the
 * export short.
 */
using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Export;

public readonly record struct ExportResult(int Rows, long ElapsedMs, bool Truncated);
