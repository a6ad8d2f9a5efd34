using EventLogViewer.Core.EventLog;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Reference;

namespace EventLogViewer.Core.Export;

public sealed class SqlExportOptions
{
    public string? ConnectionString { get; init; }

    public string Server { get; init; } = string.Empty;

    public string Database { get; init; } = string.Empty;

    public bool WindowsAuth { get; init; } = true;

    public string? User { get; init; }

    public string? Password { get; init; }

    public bool TrustServerCertificate { get; init; } = true;

    /// <summary>
    /// This is the default target table and includes the schema.
    /// </summary>
    public string Table { get; init; } = "dbo.WindowsEvents";

    public bool CreateTable { get; init; } = true;

    public bool Truncate { get; init; }

    /// <summary>Rows per INSERT statement batch.</summary>
    public int BatchSize { get; init; } = 1000;

    public int TimeoutSeconds { get; init; } = 120;

    public string Describe() =>
        $"{Server} · {Database} · {Table} · " +
        (WindowsAuth ? Loc.T("export.sqlAuthWindows") : Loc.F("export.sqlAuthLogin", ("user", User!)));

    /// <summary>
    /// Connection string, built from the individual fields unless a raw one
    /// was supplied - keeping password handling in one place.
    /// </summary>
    public string BuildConnectionString()
    {
        // A non-blank raw connection string wins, and every individual field is ignored.
        if (!string.IsNullOrWhiteSpace(ConnectionString))
        {
            return ConnectionString;
        }

        var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder
        {
            DataSource = Server,
            InitialCatalog = Database,
            IntegratedSecurity = WindowsAuth,
            TrustServerCertificate = TrustServerCertificate,
            ConnectTimeout = 15,
            ApplicationName = "Windows Event Log Viewer",
            // A one-shot export; pooling would just leave idle connections
            // behind after every run.
            Pooling = false,
        };

        // User and password are set only for login authentication; null values become empty
        // strings.
        if (!WindowsAuth)
        {
            builder.UserID = User ?? string.Empty;
            builder.Password = Password ?? string.Empty;
        }

        return builder.ConnectionString;
    }
}
