using System.Collections.Generic;

namespace EventLogViewer.Core.Reference;

/// <summary>An event identifier resolved against the reference: one line for the user.</summary>
public sealed record ExplainedEvent(
    ReferenceMatchKind Match,
    string? Title,
    string? Short,
    string? Full,
    string? SeverityHint,
    IReadOnlyList<ExplainedParam> Params,
    IReadOnlyList<int> SeeAlso,
    IReadOnlyList<string> Tags,
    string? Provider);
