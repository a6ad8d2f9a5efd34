using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.Reference;
using Microsoft.Data.SqlClient;

namespace EventLogViewer.Core.Export;

/// <summary>
/// Sends rows to Microsoft SQL Server.
///
/// The table is created if it does not exist. Its shape follows the chosen
/// columns: one column per export column, typed so a query can filter, sort
/// and aggregate - a time is a time, an event id a number. Besides those
/// there is an identity <c>Id</c> and an <c>ImportedUtc</c> stamp per run.
///
/// Inserts go through a DataTable and SqlBulkCopy in batches of
/// <see cref="SqlExportOptions.BatchSize" />. This writer works on one
/// connection and is not shared between threads.
/// </summary>
public sealed class SqlExportWriter : IExportWriter
{
    private readonly SqlExportOptions _options;

    private SqlConnection? _connection;
    private DataTable? _batch;
    private IReadOnlyList<ExportColumn> _columns = Array.Empty<ExportColumn>();

    // Every row of a run carries the same stamp, so a run can be found, and
    // the stamp is written in parameters, not formatted into the SQL text.
    // Milliseconds, because that is all a datetime2(3) column keeps -
    // a finer tick would not travel and the count would not find the rows.
    internal const string ImportedColumn = "ImportedUtc";

    /// <summary>
    /// Drops the sub-millisecond ticks so the stamp written by bulk copy and the one compared in
    /// the count are the same value; for example, 12:00:00.1234567 becomes 12:00:00.123. The Kind
    /// is forced to Utc whatever the input carried.
    /// </summary>
    private static DateTime Truncate(DateTime value) =>
        new DateTime(value.Ticks - value.Ticks % TimeSpan.TicksPerMillisecond, DateTimeKind.Utc);

    /// <summary>
    /// Taken once, when the writer is constructed, so every row and the later count share one stamp
    /// even if Begin runs later.
    /// </summary>
    private readonly DateTime _importedUtc = Truncate(DateTime.UtcNow);

    public long RowsSent { get; private set; }

    public SqlExportWriter(SqlExportOptions options)
    {
        _options = options;
    }

    /// <summary>Split what the user typed into schema and table.</summary>
    internal static (string Schema, string Table) SplitTable(string table)
    {
        // A null or blank name is rejected here, not passed on as an empty identifier.
        var text = (table ?? string.Empty).Trim();
        if (text.Length == 0) throw new ArgumentException("The table name is empty.");

        // Dots inside brackets do not split, so "[a.b].t" gives the schema "a.b" and the table
        // "t". Empty pieces are dropped, so "..t" counts as the single part "t".
        var parts = SplitQualified(text);
        switch (parts.Length)
        {
            case 1:
                // A bare name lands in dbo.
                return ("dbo", Unquote(parts[0]));
            case 2:
                return (Unquote(parts[0]), Unquote(parts[1]));
            default:
                // Three or more parts are refused, so a database or server prefix never reaches
                // the SQL.
                throw new ArgumentException("Use table or schema.table - the database is chosen by the connection, not by the name.");
        }
    }

    private static string[] SplitQualified(string text)
    {
        var pieces = new List<string>();
        var current = new StringBuilder();
        var inBrackets = false;

        foreach (var c in text)
        {
            // Only tracks bracket depth for splitting; the brackets stay in the piece so that
            // Unquote can strip them afterwards.
            if (c == '[') inBrackets = true;
            else if (c == ']') inBrackets = false;

            if (c == '.' && !inBrackets)
            {
                pieces.Add(current.ToString());
                current.Clear();
            }
            else
            {
                current.Append(c);
            }
        }

        pieces.Add(current.ToString());

        return pieces.Select(p => p.Trim()).Where(p => p.Length > 0).ToArray();
    }

    private static string Unquote(string part)
    {
        // The Length check comes after StartsWith and EndsWith, so a lone "[" has both and is
        // still left unchanged. Escaped "]]" inside a bracketed name turns back into "]".
        return part.StartsWith('[') && part.EndsWith(']') && part.Length >= 2
            ? part[1..^1].Replace("]]", "]")
            : part;
    }

    /// <summary>
    /// Doubling "]" keeps a name with brackets inside one identifier, so Quote(Unquote(x))
    /// round-trips.
    /// </summary>
    private static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";

    internal static string QualifiedName(string table)
    {
        var (schema, name) = SplitTable(table);
        return Quote(schema) + "." + Quote(name);
    }

    internal static string ColumnName(ExportColumn column) => column switch
    {
        ExportColumn.Time => "TimeCreated",
        ExportColumn.Source => "Provider",
        ExportColumn.Channel => "LogName",
        ExportColumn.Task => "TaskCategory",
        ExportColumn.User => "UserName",
        ExportColumn.Explanation => "Explanation",
        _ => column.ToString()
    };

    // Time comes out of ConvertTimeFromUtc, i.e. a DateTime with
    // Kind=Unspecified - exactly what datetime2 holds, so no timezone is
    // stored and every reader shows the same wall clock.
    internal static string ColumnType(ExportColumn column) => column switch
    {
        ExportColumn.Time => "datetime2(3)",
        ExportColumn.EventId or ExportColumn.ProcessId or ExportColumn.ThreadId => "int",
        ExportColumn.RecordId => "bigint",
        ExportColumn.Level => "nvarchar(16)",
        ExportColumn.Source or ExportColumn.Channel or ExportColumn.Computer => "nvarchar(255)",
        ExportColumn.Task or ExportColumn.User or ExportColumn.Keywords => "nvarchar(255)",
        _ => "nvarchar(max)"
    };

    private static Type ClrType(ExportColumn column) => column switch
    {
        ExportColumn.Time => typeof(DateTime),
        ExportColumn.EventId or ExportColumn.ProcessId or ExportColumn.ThreadId => typeof(int),
        ExportColumn.RecordId => typeof(long),
        _ => typeof(string)
    };

    internal static string CreateTableSql(string table, IReadOnlyList<ExportColumn> columns)
    {
        var qualified = QualifiedName(table);
        // The schema is taken raw for SCHEMA_ID and CREATE SCHEMA, while the quoted form is used
        // for the table.
        var (schema, _) = SplitTable(table);
        var sb = new StringBuilder();
        // Id and ImportedUtc are not in the batch mappings except ImportedUtc; the identity fills
        // itself.
        sb.Append("[Id] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY, ");

        foreach (var column in columns)
        {
            sb.Append(Quote(ColumnName(column))).Append(' ').Append(ColumnType(column)).Append(" NULL, ");
        }

        sb.Append(Quote(ImportedColumn)).Append(" datetime2(3) NOT NULL");

        return
            $"IF SCHEMA_ID(N'{schema.Replace("'", "''")}') IS NULL\n" +
            $"    EXEC(N'CREATE SCHEMA {Quote(schema).Replace("'", "''")}');\n" +
            $"IF OBJECT_ID(N'{qualified.Replace("'", "''")}', N'U') IS NULL\n" +
            $"    CREATE TABLE {qualified} ({sb});";
    }

    public void Begin(ExportOptions options)
    {
        // Column order here fixes the index of each value in Row and the column order in NewBatch;
        // the two must stay aligned.
        _columns = options.Columns;

        _connection = new SqlConnection(_options.BuildConnectionString());
        _connection.Open();

        if (_options.CreateTable)
        {
            // Created before the delete, so the delete never hits a missing table.
            using var create = new SqlCommand(CreateTableSql(_options.Table, _columns), _connection)
            {
                CommandTimeout = _options.TimeoutSeconds
            };
            create.ExecuteNonQuery();
        }

        if (_options.Truncate)
        {
            // DELETE rather than TRUNCATE TABLE; the rows of every run are removed, not only
            // earlier ones of this run.
            using var truncate = new SqlCommand("DELETE FROM " + QualifiedName(_options.Table) + ";", _connection)
            {
                CommandTimeout = _options.TimeoutSeconds
            };
            truncate.ExecuteNonQuery();
        }

        // The batch is built only after the table exists; Row throws until this point is reached.
        _batch = NewBatch(_columns);
    }

    private static DataTable NewBatch(IReadOnlyList<ExportColumn> columns)
    {
        var batch = new DataTable();
        foreach (var column in columns) batch.Columns.Add(ColumnName(column), ClrType(column));

        // Always the last column, at index _columns.Count, which Row relies on.
        batch.Columns.Add(ImportedColumn, typeof(DateTime));
        return batch;
    }

    public void Row(EventRow row, ExportOptions options, EventReference? reference)
    {
        if (_batch is null) throw new InvalidOperationException("Begin was not called.");

        var record = _batch.NewRow();
        for (var i = 0; i < _columns.Count; i++)
        {
            var column = _columns[i];
            // Values must match the ClrType of the column, or the DataTable rejects them.
            record[i] = column switch
            {
                ExportColumn.Time => System.TimeZoneInfo.ConvertTimeFromUtc(
                    DateTime.SpecifyKind(row.TimeCreatedUtc, DateTimeKind.Utc), options.TimeZone),
                ExportColumn.EventId => row.EventId,
                ExportColumn.RecordId => row.RecordId,
                ExportColumn.ProcessId => (object?)row.ProcessId ?? DBNull.Value,
                ExportColumn.ThreadId => (object?)row.ThreadId ?? DBNull.Value,
                _ => Text(ExportRowFormatter.Cell(row, column, options, reference))
            };
        }

        // The stamp occupies the extra column added by NewBatch.
        record[_columns.Count] = _importedUtc;
        _batch.Rows.Add(record);

        // Sends once the threshold is reached, so at most BatchSize rows are held in memory; the
        // remainder goes in End.
        if (_batch.Rows.Count >= _options.BatchSize) Flush();
    }

    /// <summary>
    /// Empty text is stored as NULL, so an empty string is never written and a query finds these
    /// cells with IS NULL.
    /// </summary>
    private static object Text(string? value) => string.IsNullOrEmpty(value) ? DBNull.Value : value;

    private void Flush()
    {
        if (_batch is null || _connection is null || _batch.Rows.Count == 0) return;

        using (var bulk = new SqlBulkCopy(_connection) { DestinationTableName = QualifiedName(_options.Table), BulkCopyTimeout = _options.TimeoutSeconds, BatchSize = _options.BatchSize })
        {
            // Maps by name, not by position; this is needed because the table has the leading Id
            // column.
            foreach (DataColumn column in _batch.Columns) bulk.ColumnMappings.Add(column.ColumnName, column.ColumnName);
            bulk.WriteToServer(_batch);
        }

        // Counted only after WriteToServer returns, so a failed send adds nothing.
        RowsSent += _batch.Rows.Count;
        _batch.Clear();
    }

    public void End() => Flush();

    /// <summary>Count the rows this export wrote, so the caller can prove the insert landed.</summary>
    public (long Rows, long Total) CountRowsInTable()
    {
        // Before Begin there is nothing to count.
        if (_connection is null) return (0, 0);

        var sql =
            $"SELECT COUNT_BIG(*) FROM {QualifiedName(_options.Table)} WHERE {Quote(ImportedColumn)} = @stamp;" +
            $"SELECT COUNT_BIG(*) FROM {QualifiedName(_options.Table)};";

        using var command = new SqlCommand(sql, _connection) { CommandTimeout = _options.TimeoutSeconds };
        // Scale 3 matches the datetime2(3) column so that the equality compares like with like.
        command.Parameters.Add(new SqlParameter("@stamp", SqlDbType.DateTime2) { Scale = 3, Value = _importedUtc });

        using var reader = command.ExecuteReader();
        long n = 0, total = 0;
        if (reader.Read()) n = reader.GetInt64(0);
        // The second result set is the table total, including rows from earlier runs.
        if (reader.NextResult() && reader.Read()) total = reader.GetInt64(0);
        return (n, total);
    }

    public void Dispose()
    {
        _batch?.Dispose();
        _batch = null;
        _connection?.Dispose();
        _connection = null;
    }

    /// <summary>Open the connection once - for the settings panel's test button.</summary>
    public static string TestConnection(SqlExportOptions options)
    {
        using var connection = new SqlConnection(options.BuildConnectionString());
        connection.Open();

        using var command = new SqlCommand("SELECT @@VERSION, DB_NAME(), SUSER_SNAME();", connection) { CommandTimeout = 15 };
        using var reader = command.ExecuteReader();
        // If no row comes back, the message is plain, with no details.
        if (!reader.Read()) return "Connected.";

        // @@VERSION spans several lines; only the first is kept.
        var version = reader.GetString(0).Split('\n')[0].Trim();
        return $"Connected to {version} · database {reader.GetString(1)} · as {reader.GetString(2)}";
    }
}
