/*
 * Declares immutable positional records nested in UiHost, each holding the parameters of one kind
 * of request, such as a row window, a row index, a bucket count, search options or connection
 * details.
 */
using System;
using System.Drawing;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using WpfButton = System.Windows.Controls.Button;
using WpfColor = System.Windows.Media.Color;
using WpfCursors = System.Windows.Input.Cursors;
using WpfFontFamily = System.Windows.Media.FontFamily;

namespace EventLogViewer.App;

public sealed partial class UiHost : IDisposable
{
    private sealed partial record TabRequest(int Id);
    /// <summary>
    /// WithDescriptions defaults to true, so a request built with only Offset and Limit asks for
    /// descriptions.
    /// </summary>
    private sealed record WindowRequest(int Offset, int Limit, bool WithDescriptions = true);
    private sealed record RowRequest(int Index);
    private sealed record HistogramRequest(int Buckets);
    private sealed record FindRequest(string Text, bool IsRegex, bool MatchCase, int From, bool Forward);
    private sealed record ConnectRequest(string Machine, string Domain, string User, string Password);
    private sealed record MachineRequest(string Machine);
}
