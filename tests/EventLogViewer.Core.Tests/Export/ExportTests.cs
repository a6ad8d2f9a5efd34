/*
 * Tests the export writers by sending rows through a writer as Begin, one Row per event, then End,
 * and reading back the bytes left in a MemoryStream. Those bytes are checked as delimited text,
 * HTML, or an xlsx zip package. The delimited-text test sets the current culture around the export
 * and restores it in a finally block. The last test reads a seed channel and checks that a row
 * limit and an explicit index list choose which rows are written, and in what order.
 */
using System.Globalization;
using System.IO.Compression;
using System.Text;
using System.Xml.Linq;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Export;
using Xunit;

namespace EventLogViewer.Core.Tests.Export;

public class ExportTests
{
    private static readonly XNamespace Sheet = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";

    /// <summary>
    /// Three columns, so every header and data line below should yield exactly three cells.
    /// </summary>
    private static readonly ExportColumn[] Columns = [ExportColumn.EventId, ExportColumn.Provider, ExportColumn.Message];

    /// <summary>
    /// Every row shares the provider and time, so only the id and the description differ between
    /// cases.
    /// </summary>
    private static EventRow Row(int id, string description) => new()
    {
        EventId = id, Provider = "Prov", Description = description, TimeCreatedUtc = new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc)
    };

    /// <summary>Writes the rows through the format's writer and returns the bytes.</summary>
    private static byte[] Write(ExportFormat format, ExportOptions options, params EventRow[] rows)
    {
        var stream = new MemoryStream();
        // The bytes are taken only after the writer's block ends, so whatever End and disposal
        // write out is included.
        using (var writer = ExportService.WriterFor(format, stream))
        {
            writer.Begin(options);
            foreach (var row in rows)
            {
                writer.Row(row, options, null);
            }
            writer.End();
        }
        return stream.ToArray();
    }

    [Theory]
    [InlineData("de-DE", ExportFormat.Csv, ";")]
    [InlineData("de-DE", ExportFormat.Text, "\t")]
    public void DelimitedTextUsesItsSeparatorAndQuotesCellsThatNeedIt(string culture, ExportFormat format, string separator)
    {
        var saved = CultureInfo.CurrentCulture;
        CultureInfo.CurrentCulture = new CultureInfo(culture);
        try
        {
            // The first description holds the separator, a double quote and a newline, each of
            // which forces quoting; the second holds none of them.
            byte[] bytes = Write(format, new ExportOptions { Columns = Columns },
                Row(4625, $"a{separator}b \"c\"\nd"), Row(7, "plain"));

            // Output starts with the UTF-8 byte order mark, which is cut off before decoding.
            Assert.Equal(new byte[] { 0xEF, 0xBB, 0xBF }, bytes[..3]);
            string text = Encoding.UTF8.GetString(bytes[3..]);
            string nl = Environment.NewLine;
            int headerEnd = text.IndexOf(nl, StringComparison.Ordinal);
            Assert.Equal(3, text[..headerEnd].Split(separator).Length);
            // The quoted cell doubles each inner quote (b "c" becomes b ""c""), and its embedded
            // \n stays raw inside the quotes, while each record ends with Environment.NewLine.
            Assert.Equal($"4625{separator}Prov{separator}\"a{separator}b \"\"c\"\"\nd\"{nl}7{separator}Prov{separator}plain{nl}", text[(headerEnd + nl.Length)..]);
        }
        finally
        {
            CultureInfo.CurrentCulture = saved;
        }
    }

    [Fact]
    public void HtmlEscapesTitleAndCellsAndWritesOneRowPerEvent()
    {
        string html = Encoding.UTF8.GetString(Write(ExportFormat.Html,
            new ExportOptions { Columns = Columns, Title = "<Log & co>" }, Row(1, "<script>"), Row(2, "x")));

        // Both the title and the cell text are HTML-escaped, so the raw <script> tag never
        // appears.
        Assert.Contains("<h1>&lt;Log &amp; co&gt;</h1>", html);
        Assert.Contains("<td class=\"wrap\">&lt;script&gt;</td>", html);
        Assert.DoesNotContain("<script>", html);
        // Splitting on a marker gives one more part than there are occurrences: two data rows for
        // two events, and three header cells for three columns.
        Assert.Equal(2, html.Split("<tr><td").Length - 1);
        Assert.Equal(3, html.Split("<th>").Length - 1);
    }

    [Theory]
    [InlineData(ExportFormat.Xlsx, "Sys:tem/Log [1]", "SystemLog 1")]
    [InlineData(ExportFormat.Excel, " :*? ", "Events")]
    public void XlsxIsAWorkbookWithTheRowsAndASheetNamedFromTheTitle(ExportFormat format, string title, string sheetName)
    {
        // The first description holds the control character U+0001 and a newline; the second is
        // empty.
        byte[] bytes = Write(format, new ExportOptions { Columns = Columns, Title = title },
            Row(4625, "line\u0001one\nline two & more"), Row(7, ""));

        using var zip = new ZipArchive(new MemoryStream(bytes));
        XDocument Part(string name) => XDocument.Load(zip.GetEntry(name)!.Open());
        Assert.Contains("worksheets/sheet1.xml", Part("xl/_rels/workbook.xml.rels").ToString());
        Assert.NotNull(zip.GetEntry("[Content_Types].xml"));
        // The expected names show ':', '/', '[' and ']' dropped from "Sys:tem/Log [1]" to give
        // "SystemLog 1", and a title with nothing usable left falling back to "Events".
        Assert.Equal(sheetName, Part("xl/workbook.xml").Descendants(Sheet + "sheet").Single().Attribute("name")!.Value);

        var rows = Part("xl/worksheets/sheet1.xml").Descendants(Sheet + "row").ToList();
        // Three rows are expected: a header plus two events, each with one cell per column.
        Assert.Equal(3, rows.Count);
        Assert.All(rows, r => Assert.Equal(3, r.Elements(Sheet + "c").Count()));
        var cells = rows[1].Elements(Sheet + "c").ToList();
        // The event id sits in a v element, while the provider and message cells are compared by
        // their whole text.
        Assert.Equal("4625", cells[0].Element(Sheet + "v")!.Value);
        Assert.Equal("Prov", cells[1].Value);
        // U+0001 is removed from the message, while the newline and the ampersand survive.
        Assert.Equal("lineone\nline two & more", cells[2].Value);
        Assert.Equal("", rows[2].Elements(Sheet + "c").Last().Value);
    }

    [Fact]
    public void LimitAndIndicesChooseTheRowsWritten()
    {
        using var source = EventSourceFactory.Open(new EventQuerySpec { Targets = [EventLogTarget.Channel(SeedChannel)] },
            new DescriptionCache()).Source;
        // At least six rows are needed so that index 5 exists and a limit of 3 really cuts rows
        // off.
        Assert.True(source.Count >= 6);
        var columns = new[] { ExportColumn.RecordId };

        var stream = new MemoryStream();
        ExportResult limited;
        using (var writer = new TextExportWriter(stream))
        {
            limited = ExportService.Write(source, writer, new ExportOptions { Columns = columns, Limit = 3 });
        }
        // With Limit 3, the result reports three rows written and Truncated true, because the
        // channel holds more rows than that.
        Assert.Equal((3, true), (limited.Rows, limited.Truncated));
        // Skips the three BOM bytes and drops the trailing newline; lines[1..] leaves out the
        // header, giving one record id per row.
        string[] lines = Encoding.UTF8.GetString(stream.ToArray()[3..]).TrimEnd().Split(Environment.NewLine);
        Assert.Equal(source.GetWindow(0, 3, false).Rows.Select(r => r.RecordId.ToString()), lines[1..]);

        stream = new MemoryStream();
        using (var writer = new TextExportWriter(stream))
        {
            // Indices are written in the order given, 5 then 1, not sorted.
            ExportService.Write(source, writer, new ExportOptions { Columns = columns, Indices = [5, 1] });
        }
        lines = Encoding.UTF8.GetString(stream.ToArray()[3..]).TrimEnd().Split(Environment.NewLine);
        Assert.Equal(new[] { 5, 1 }.Select(i => source.GetRow(i, false)!.RecordId.ToString()), lines[1..]);
    }

    private const string SeedChannel = "System";
}
