namespace EventLogViewer.Core.Export;

/// <summary>出力の進み具合。</summary>
public readonly record struct ExportProgress(int Written, int Total, long ElapsedMs, bool Completed);
