using System.Globalization;
using System.IO.Compression;
using System.Text;
using System.Xml;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Export;

/// <summary>
/// An Excel workbook (.xlsx) with one sheet named after <see cref="ExportOptions.Title"/>.
/// An .xlsx file is a ZIP of SpreadsheetML parts; the sheet is the last part and stays open while
/// rows arrive, and cells carry their text inline (no shared-string table), so rows are streamed
/// and a million-row export keeps constant memory.
/// </summary>
public sealed class XlsxExportWriter : IExportWriter
{
    /// <summary>Rows a sheet can hold, the header included.</summary>
    private const int MaxSheetRows = 1_048_576;

    /// <summary>Characters a cell can hold.</summary>
    private const int MaxCellLength = 32_767;

    private const string MainNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
    private const string RelationshipNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
    private const string PackageRelationships = "http://schemas.openxmlformats.org/package/2006/relationships";

    private readonly ZipArchive _archive;
    private StreamWriter? _sheet;
    private int _rows;

    /// <summary>A workbook written to <paramref name="stream"/>, which it closes when done.</summary>
    public XlsxExportWriter(Stream stream)
    {
        // Create mode writes entries one after another, so a non-seekable stream works too.
        _archive = new ZipArchive(stream, ZipArchiveMode.Create, leaveOpen: false);
    }

    /// <inheritdoc/>
    public void Begin(ExportOptions options)
    {
        WritePart("[Content_Types].xml",
            "<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\">"
            + "<Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/>"
            + "<Default Extension=\"xml\" ContentType=\"application/xml\"/>"
            + "<Override PartName=\"/xl/workbook.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml\"/>"
            + "<Override PartName=\"/xl/worksheets/sheet1.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml\"/>"
            + "<Override PartName=\"/xl/styles.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml\"/>"
            + "</Types>");
        WritePart("_rels/.rels",
            $"<Relationships xmlns=\"{PackageRelationships}\">"
            + $"<Relationship Id=\"rId1\" Type=\"{RelationshipNamespace}/officeDocument\" Target=\"xl/workbook.xml\"/>"
            + "</Relationships>");
        WritePart("xl/workbook.xml",
            $"<workbook xmlns=\"{MainNamespace}\" xmlns:r=\"{RelationshipNamespace}\"><sheets>"
            + $"<sheet name=\"{Escape(SheetName(options.Title))}\" sheetId=\"1\" r:id=\"rId1\"/>"
            + "</sheets></workbook>");
        WritePart("xl/_rels/workbook.xml.rels",
            $"<Relationships xmlns=\"{PackageRelationships}\">"
            + $"<Relationship Id=\"rId1\" Type=\"{RelationshipNamespace}/worksheet\" Target=\"worksheets/sheet1.xml\"/>"
            + $"<Relationship Id=\"rId2\" Type=\"{RelationshipNamespace}/styles\" Target=\"styles.xml\"/>"
            + "</Relationships>");
        // Style 1 is the bold header; style 0 the plain cells.
        WritePart("xl/styles.xml",
            $"<styleSheet xmlns=\"{MainNamespace}\">"
            + "<fonts count=\"2\"><font><sz val=\"11\"/><name val=\"Calibri\"/></font><font><b/><sz val=\"11\"/><name val=\"Calibri\"/></font></fonts>"
            + "<fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills>"
            + "<borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders>"
            + "<cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/></cellStyleXfs>"
            + "<cellXfs count=\"2\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"/>"
            + "<xf numFmtId=\"0\" fontId=\"1\" fillId=\"0\" borderId=\"0\" xfId=\"0\" applyFont=\"1\"/></cellXfs>"
            + "<cellStyles count=\"1\"><cellStyle name=\"Normal\" xfId=\"0\" builtinId=\"0\"/></cellStyles>"
            + "</styleSheet>");

        _sheet = new StreamWriter(_archive.CreateEntry("xl/worksheets/sheet1.xml").Open(), new UTF8Encoding(false));
        _sheet.Write($"<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><worksheet xmlns=\"{MainNamespace}\"><sheetData>");
        _sheet.Write("<row>");
        foreach (ExportColumn column in options.Columns)
        {
            WriteText(ExportOptions.HeaderOf(column), " s=\"1\"");
        }
        _sheet.Write("</row>");
        _rows = 1;
    }

    /// <inheritdoc/>
    public void Row(EventRow row, ExportOptions options, EventReference? reference)
    {
        // Rows past the sheet's limit cannot be stored; they are dropped rather than failing the
        // export.
        if (_sheet is null || _rows >= MaxSheetRows)
        {
            return;
        }
        _rows++;
        _sheet.Write("<row>");
        foreach (ExportColumn column in options.Columns)
        {
            string value = ExportRowFormatter.Cell(row, column, options, reference);
            // Numbers go in as numbers so the sheet can sort and sum them.
            if (column is ExportColumn.EventId or ExportColumn.RecordId or ExportColumn.ProcessId or ExportColumn.ThreadId
                && long.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out long number))
            {
                _sheet.Write("<c><v>");
                _sheet.Write(number.ToString(CultureInfo.InvariantCulture));
                _sheet.Write("</v></c>");
            }
            else
            {
                WriteText(value, string.Empty);
            }
        }
        _sheet.Write("</row>");
    }

    /// <inheritdoc/>
    public void End()
    {
        if (_sheet is null)
        {
            return;
        }
        _sheet.Write("</sheetData></worksheet>");
        _sheet.Dispose();
        _sheet = null;
        _archive.Dispose();
    }

    /// <inheritdoc/>
    public void Dispose()
    {
        // Without End the sheet is left unfinished; the caller deletes such a file.
        _sheet?.Dispose();
        _sheet = null;
        _archive.Dispose();
    }

    private void WriteText(string? value, string style)
    {
        // Cells are written without references, so an empty cell still has to be present to keep
        // the columns in place.
        if (string.IsNullOrEmpty(value))
        {
            _sheet!.Write($"<c{style}/>");
            return;
        }
        _sheet!.Write($"<c t=\"inlineStr\"{style}><is><t xml:space=\"preserve\">");
        _sheet.Write(Escape(Clip(value)));
        _sheet.Write("</t></is></c>");
    }

    private void WritePart(string name, string xml)
    {
        using var writer = new StreamWriter(_archive.CreateEntry(name).Open(), new UTF8Encoding(false));
        writer.Write("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>");
        writer.Write(xml);
    }

    /// <summary>Cuts a value to the cell limit without splitting a surrogate pair.</summary>
    private static string Clip(string value)
    {
        if (value.Length <= MaxCellLength)
        {
            return value;
        }
        int length = char.IsHighSurrogate(value[MaxCellLength - 1]) ? MaxCellLength - 1 : MaxCellLength;
        return value[..length];
    }

    /// <summary>
    /// A sheet name has at most 31 characters, none of <c>[ ] : * ? / \</c>, does not start or end
    /// with an apostrophe and is not blank.
    /// </summary>
    internal static string SheetName(string? title)
    {
        var builder = new StringBuilder();
        foreach (char c in title ?? string.Empty)
        {
            if ("[]:*?/\\".IndexOf(c) < 0 && !char.IsControl(c))
            {
                builder.Append(c);
            }
        }
        string name = builder.ToString().Trim().Trim('\'');
        if (name.Length > 31)
        {
            name = name[..(char.IsHighSurrogate(name[30]) ? 30 : 31)].TrimEnd().TrimEnd('\'');
        }
        return name.Length == 0 ? "Events" : name;
    }

    /// <summary>
    /// Escapes markup and drops what XML 1.0 cannot hold (control characters other than tab, line
    /// feed and carriage return, lone surrogates), which event text can contain.
    /// </summary>
    private static string Escape(string value)
    {
        var builder = new StringBuilder(value.Length + 16);
        for (int i = 0; i < value.Length; i++)
        {
            char c = value[i];
            switch (c)
            {
                case '&': builder.Append("&amp;"); continue;
                case '<': builder.Append("&lt;"); continue;
                case '>': builder.Append("&gt;"); continue;
                case '"': builder.Append("&quot;"); continue;
            }
            if (char.IsHighSurrogate(c) && i + 1 < value.Length && char.IsLowSurrogate(value[i + 1]))
            {
                builder.Append(c).Append(value[++i]);
            }
            else if (XmlConvert.IsXmlChar(c))
            {
                builder.Append(c);
            }
        }
        return builder.ToString();
    }
}
