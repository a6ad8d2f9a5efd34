using System.Text.Json;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Saves events to a .elvsnap file (see <see cref="SnapshotSource"/>). With <c>indexes</c> null the whole
/// source is saved window by window; otherwise only the rows at the given indexes.
/// </summary>
public static class SnapshotWriter
{
    /// <summary>Rows read per window and progress reporting step.</summary>
    public const int WindowSize = 512;

    /// <summary>Returns how many rows were written.</summary>
    public static int Write(
        IEventSource source,
        string path,
        string? title,
        IReadOnlyList<int>? indexes,
        bool withXml,
        IProgress<int>? progress = null,
        CancellationToken cancel = default)
    {
        ArgumentNullException.ThrowIfNull(source);
        ArgumentException.ThrowIfNullOrWhiteSpace(path);

        // The rows go to a temp file beside the target, which replaces the target only once it is
        // complete, so a cancel or error mid-write leaves an existing snapshot as it was.
        string temp = path + ".tmp";
        using var stream = File.Create(temp);
        using var writer = new Utf8JsonWriter(stream, new JsonWriterOptions { Indented = false });

        writer.WriteStartObject();
        // The marker is written first so that LooksLikeSnapshot finds it within the file's first
        // 256 bytes.
        writer.WriteString("format",     SnapshotSource.Magic);
        writer.WriteNumber("version",    1);
        if (!string.IsNullOrEmpty(title))
        {
            writer.WriteString("title", title);
        }

        writer.WriteString("createdUtc", DateTime.UtcNow);
        writer.WritePropertyName("rows");
        writer.WriteStartArray();

        var count = 0;
        if (indexes is not null)
        {
            foreach (var index in indexes)
            {
                cancel.ThrowIfCancellationRequested();
                // Indexes that return no row are skipped, and the returned count includes only
                // rows actually written.
                var row = source.GetRow(index, withXml, cancel);
                if (row is null)
                {
                    continue;
                }

                WriteRow(writer, row, withXml);
                // Progress is reported only every 512 rows, so a final partial batch is never
                // reported here.
                if (++count % WindowSize == 0)
                {
                    progress?.Report(count);
                }
            }
        }
        else
        {
            // The total is read once; rows added to the source afterwards are not saved, and an
            // empty window ends the loop early.
            var total = source.Count;
            for (var offset = 0; offset < total; offset += WindowSize)
            {
                cancel.ThrowIfCancellationRequested();
                // Descriptions are always requested, because they are written whenever they are
                // present.
                var window = source.GetWindow(offset, WindowSize, withDescriptions: true, cancel);
                if (window.Rows.Count == 0)
                {
                    break;
                }

                foreach (var thin in window.Rows)
                {
                    // Window rows carry no XML; with withXml each row is re-read in full.
                    var row = withXml ? source.GetRow(thin.Index, withXml: true, cancel) ?? thin : thin;
                    WriteRow(writer, row, withXml);
                    count++;
                }

                progress?.Report(count);
            }
        }

        writer.WriteEndArray();
        writer.WriteEndObject();
        writer.Flush();
        writer.Dispose();
        stream.Dispose();
        File.Move(temp, path, overwrite: true);
        return count;
    }

    private static void WriteRow(Utf8JsonWriter writer, EventRow row, bool withXml)
    {
        writer.WriteStartObject();
        writer.WriteNumber("recordId",  row.RecordId);
        writer.WriteString("timeUtc",   row.TimeCreatedUtc);
        writer.WriteNumber("eventId",   row.EventId);
        writer.WriteNumber("level",     row.Level);
        writer.WriteString("provider",  row.Provider);
        writer.WriteString("channel",   row.Channel);
        // Zero and empty fields are left out; on load they come back as 0, null, or an empty
        // array, except keywords, which come back as "0x0".
        if (row.Task != 0)
        {
            writer.WriteNumber("task", row.Task);
        }

        if (!string.IsNullOrEmpty(row.Keywords))
        {
            writer.WriteString("keywords", row.Keywords);
        }

        if (!string.IsNullOrEmpty(row.Computer))
        {
            writer.WriteString("computer", row.Computer);
        }

        if (!string.IsNullOrEmpty(row.UserSid))
        {
            writer.WriteString("userSid", row.UserSid);
        }

        if (!string.IsNullOrEmpty(row.UserName))
        {
            writer.WriteString("userName", row.UserName);
        }

        if (row.Properties.Length > 0)
        {
            writer.WritePropertyName("properties");
            writer.WriteStartArray();
            foreach (var value in row.Properties)
            {
                writer.WriteStringValue(value);
            }

            writer.WriteEndArray();
        }

        if (!string.IsNullOrEmpty(row.Description))
        {
            writer.WriteString("description", row.Description);
        }

        if (withXml && !string.IsNullOrEmpty(row.Xml))
        {
            writer.WriteString("xml", row.Xml);
        }

        writer.WriteEndObject();
    }
}
