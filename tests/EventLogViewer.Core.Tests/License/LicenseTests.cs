/*
 * Tests LicenseModule's key check and trial clock, run against UserSettings. A key that fails to
 * verify, whether empty, malformed, or well-formed but unsigned, must be refused with an error and
 * leave the settings without a key or email. A key placed directly into the settings must not
 * count either. The trial is measured from FirstLaunchUtc, which the first Evaluate stamps when it
 * is missing.
 */
using EventLogViewer.Core.License;
using EventLogViewer.Core.Settings;
using Xunit;

namespace EventLogViewer.Core.Tests.License;

public class LicenseTests
{
    // 64 bytes of the right length for a P-256 signature, but signed by no one.
    private static readonly string MadeUp = "ELV3-" + Convert.ToBase64String(Enumerable.Range(1, 64).Select(i => (byte)i).ToArray())
        .TrimEnd('=').Replace('+', '-').Replace('/', '_');

    /// <summary>
    /// Empty, the wrong format, invalid base64, and validly encoded bytes with no valid signature.
    /// </summary>
    public static TheoryData<string?> RefusedKeys => new() { "", "ABCD-1234-5678", "ELV3-not*base64!", MadeUp };

    [Theory]
    [MemberData(nameof(RefusedKeys))]
    public void AKeyThatDoesNotVerifyIsRefusedAndLeavesTheProgramUnlicensed(string? key)
    {
        var settings = new UserSettings { FirstLaunchUtc = DateTime.UtcNow };
        var module = new LicenseModule();

        // On failure, TryApplyKey must write nothing into the settings.
        Assert.False(module.TryApplyKey(settings, key, "reader@example.com", out var error));

        Assert.False(string.IsNullOrWhiteSpace(error));
        Assert.Null(settings.LicenseKey);
        Assert.Null(settings.LicenseEmail);
        Assert.False(module.IsLicensed(settings));
        var info = module.Evaluate(settings);
        Assert.False(info.IsLicensed);
        Assert.NotEqual(LicenseState.Licensed, info.State);
    }

    [Fact]
    public void AKeyWrittenStraightIntoTheSettingsIsNotTrusted()
    {
        var settings = new UserSettings { LicenseKey = MadeUp, LicenseEmail = "reader@example.com" };

        // The stored key is checked again whenever the module reads it, not only when it is
        // applied.
        Assert.False(new LicenseModule().IsLicensed(settings));
        Assert.False(new LicenseModule().Evaluate(settings).IsLicensed);
    }

    [Theory]
    [InlineData(10, LicenseState.Trial, 20)]
    [InlineData(30, LicenseState.Expired, 0)]
    [InlineData(-5, LicenseState.Expired, 0)] // a first launch in the future: clock turned back or file edited
    public void TheTrialCountsDownFromTheStoredFirstLaunch(int daysAgo, LicenseState state, int daysLeft)
    {
        // For past stamps, one extra minute keeps the elapsed time just over whole days. So 10
        // days back leaves 20 of the 30-day trial, and 30 days back leaves 0 and is Expired.
        var settings = new UserSettings { FirstLaunchUtc = DateTime.UtcNow.AddDays(-daysAgo).AddMinutes(daysAgo < 0 ? 0 : -1) };

        var info = new LicenseModule().Evaluate(settings);

        Assert.Equal(state, info.State);
        Assert.Equal(daysLeft, info.DaysLeft);
        // Only the Expired state blocks the program.
        Assert.Equal(state == LicenseState.Expired, info.IsBlocked);
        Assert.False(info.IsLicensed);
    }

    [Fact]
    public void TheFirstEvaluationStampsTheFirstLaunchAndKeepsIt()
    {
        var settings = new UserSettings();
        var module = new LicenseModule();

        // A fresh settings object starts a full 30-day trial on its first evaluation.
        Assert.Equal(30, module.Evaluate(settings).DaysLeft);
        var stamped = settings.FirstLaunchUtc;
        Assert.NotNull(stamped);
        // A second Evaluate must not move the stored stamp.
        module.Evaluate(settings);
        Assert.Equal(stamped, settings.FirstLaunchUtc);
    }
}
