using System.Text.Json;
using EventLogViewer.Core.Settings;
using Xunit;

namespace EventLogViewer.Core.Tests.Settings;

public class UserSettingsTests
{
    private static string TempFile() => Path.Combine(Directory.CreateTempSubdirectory("elv-settings").FullName, "settings.json");

    [Fact]
    public void SettingsRoundTripThroughTheFile()
    {
        string path = TempFile();
        var rule = JsonSerializer.Deserialize<ColorRule>("""{"name":"Errors","condition":"{Level}=2","color":"#f00","bold":true}""",
            new JsonSerializerOptions { PropertyNameCaseInsensitive = true })!;
        var saved = new UserSettings
        {
            LaunchCount = 3, Language = "de", DarkTheme = true, UiScale = 125, Columns = new[] { "Level", "EventId" },
            ColorRules = new[] { rule },
            CustomColumns = new[] { new CustomColumnSetting { Id = "custom:1", Title = "Who", Template = "{DATA[User]}", Width = 90 } },
            TimeZoneId = "UTC", Startup = "workspace", RowHeight = 30, ExportFolder = "/tmp/out",
            Sql = new SqlTarget { Server = "db", Database = "logs", WindowsAuth = false, User = "u" },
            LastWorkspace = "/tmp/a.elvws", FirstLaunchUtc = new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc),
        };

        Assert.Equal(path, saved.Save(path));
        Assert.False(File.Exists(path + ".tmp"));
        var loaded = UserSettings.Load(path);

        Assert.Equal(JsonSerializer.Serialize(saved), JsonSerializer.Serialize(loaded));
    }

    [Fact]
    public void ABrokenFileLoadsTheDefaults()
    {
        string path = TempFile();
        File.WriteAllText(path, "{ this is not json");

        var loaded = UserSettings.Load(path);

        Assert.Equal(JsonSerializer.Serialize(new UserSettings()), JsonSerializer.Serialize(loaded));
    }
}
