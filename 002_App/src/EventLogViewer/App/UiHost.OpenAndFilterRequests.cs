/*
 * Nested records describe a request to open event sources and the filter to apply; each
 * OpenRequest carries one FilterRequest, which can hold DataPair name-value items.
 */
using System;
namespace EventLogViewer.App {
    public sealed partial class UiHost : IDisposable {
        /// <summary>
        /// Only the first seven values are required; every later member defaults to null or false
        /// when a caller leaves it out.
        /// </summary>
        sealed record FilterRequest(int[]Levels,string[]Providers,string EventIds,string Range,string Text,bool TextIsRegex,bool TextMatchCase,int[]? ExcludeLevels=null,string[]? ExcludeProviders=null,long?FromUtc=null,long?ToUtc=null,string[]? Computers=null,string[]? Users=null,bool AuditSuccess=false,bool AuditFailure=false,bool TextExclude=false,long?LastMs=null,DataPair[]?Data=null);
        sealed record DataPair(string Name,string Value);
        sealed record OpenRequest(string Kind,string Name,string[]Names,string XPath,string Title,FilterRequest Filter,bool NewTab=false,MixedTarget[]? Mixed=null,string? Machine=null);
        sealed record MixedTarget(string Kind,string Name);
    }
}
