/*
 * Checks that unparseable JSON loads the defaults, compared by serialising both objects so every
 * serialised property must match.
 */
using System.Text.Json;
using EventLogViewer.Core.Settings;
using Xunit;

namespace EventLogViewer.Core.Tests.Settings;

public class UserSettingsTests
{
    [Fact]
    public void ABrokenFileLoadsTheDefaults()
    {
        string path = Path.Combine(Directory.CreateTempSubdirectory("elv-settings").FullName, "settings.json");
        File.WriteAllText(path, "{ this is not json");

        var loaded = UserSettings.Load(path);

        Assert.Equal(JsonSerializer.Serialize(new UserSettings()), JsonSerializer.Serialize(loaded));
    }
}
