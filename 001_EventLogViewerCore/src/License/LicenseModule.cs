using System.Security.Cryptography;
using System.Text;
using EventLogViewer.Core.I18n;
using EventLogViewer.Core.Settings;

namespace EventLogViewer.Core.License;

/// <summary>Where the licence stands.</summary>
public enum LicenseState
{
    /// <summary>Unlicensed, within the trial days.</summary>
    Trial,

    /// <summary>Unlicensed, the trial days are over.</summary>
    Expired,

    /// <summary>A key that verifies is stored.</summary>
    Licensed
}

/// <summary>The licence as the window shows it and gates features on.</summary>
public readonly record struct LicenseInfo
{
    /// <summary>True only when a stored key verifies; the trial unlocks nothing.</summary>
    public bool IsLicensed => State == LicenseState.Licensed;

    /// <summary>Licensed, in the trial, or with the trial over.</summary>
    public LicenseState State { get; init; }

    /// <summary>Trial days remaining; 0 when licensed or expired.</summary>
    public int DaysLeft { get; init; }

    /// <summary>The length of the trial in days.</summary>
    public int DaysTotal => LicenseModule.TrialDays;

    /// <summary>The trial is over and no key is stored.</summary>
    public bool IsBlocked => State == LicenseState.Expired;

    /// <summary>The page should remind the reader to buy.</summary>
    public bool ShowNag => State != LicenseState.Licensed;

    /// <summary>The e-mail the key was issued to; null while unlicensed.</summary>
    public string? Email { get; init; }
}

/// <summary>
/// Checks licence keys. A key is <c>ELV3-</c> followed by the base64url form of an ECDSA P-256
/// signature (SHA-256, r||s) of the lower-cased e-mail address. Only the public half of the
/// signing key is in the program, so a key can be verified here and never made here.
/// </summary>
public sealed class LicenseModule
{
    /// <summary>The text every key begins with.</summary>
    private const string KeyPrefix = "ELV3-";

    /// <summary>The trial length in days, counted from the first launch.</summary>
    public const int TrialDays = 30;

    // SubjectPublicKeyInfo (DER, base64) of the signing key. The private half was not kept.
    private const string PublicKey =
        "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAE4RbO6AEmbnRt82pczwCuHPCgfCbxDUUTF99F5f23hm1T1xPkAs3/hqAk200mqUv1KuEMDp8RKG4LB2XA5Dh0CA==";

    /// <summary>True when the stored key verifies against the stored e-mail address.</summary>
    public bool IsLicensed(UserSettings settings) => Verify(settings.LicenseKey, settings.LicenseEmail);

    /// <summary>
    /// The licence as it stands now. The first call for fresh settings stamps
    /// <see cref="UserSettings.FirstLaunchUtc"/>; the caller saves the settings.
    /// </summary>
    public LicenseInfo Evaluate(UserSettings settings)
    {
        if (IsLicensed(settings))
        {
            return new LicenseInfo
            {
                State = LicenseState.Licensed,
                Email = settings.LicenseEmail!.Trim(),
            };
        }

        var now = DateTime.UtcNow;
        settings.FirstLaunchUtc ??= now;
        var first = DateTime.SpecifyKind(settings.FirstLaunchUtc.Value, DateTimeKind.Utc);
        // A first launch in the future means the clock was turned back or the file was edited;
        // neither may lengthen the trial, so it counts as over.
        int daysLeft = first > now ? 0 : Math.Clamp(TrialDays - (int)(now - first).TotalDays, 0, TrialDays);
        return new LicenseInfo
        {
            State = daysLeft > 0 ? LicenseState.Trial : LicenseState.Expired,
            DaysLeft = daysLeft,
        };
    }

    /// <summary>
    /// Checks <paramref name="key"/> for <paramref name="email"/>. When it verifies, both are
    /// stored in <paramref name="settings"/> (the caller saves them) and true is returned;
    /// otherwise the settings stay as they were and <paramref name="error"/> says why.
    /// </summary>
    public bool TryApplyKey(UserSettings settings, string? key, string? email, out string error)
    {
        key = key?.Trim();
        email = email?.Trim();
        if (string.IsNullOrEmpty(key))
        {
            error = Loc.T("license.keyEmpty");
        }
        else if (!key.StartsWith(KeyPrefix, StringComparison.OrdinalIgnoreCase))
        {
            error = Loc.F("license.keyPrefix", ("prefix", KeyPrefix));
        }
        else if (string.IsNullOrEmpty(email))
        {
            error = Loc.T("license.emailNeeded");
        }
        else if (!Verify(key, email))
        {
            error = Loc.T("license.keyInvalid");
        }
        else
        {
            settings.LicenseKey = key;
            settings.LicenseEmail = email;
            error = string.Empty;
            return true;
        }
        return false;
    }

    private static bool Verify(string? key, string? email)
    {
        key = key?.Trim();
        email = email?.Trim();
        if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(email)
            || !key.StartsWith(KeyPrefix, StringComparison.OrdinalIgnoreCase))
            return false;
        byte[] signature;
        try
        {
            string body = key[KeyPrefix.Length..].Replace('-', '+').Replace('_', '/');
            signature = Convert.FromBase64String(body.PadRight(body.Length + (4 - body.Length % 4) % 4, '='));
        }
        catch (FormatException)
        {
            return false;
        }
        using var ecdsa = ECDsa.Create();
        ecdsa.ImportSubjectPublicKeyInfo(Convert.FromBase64String(PublicKey), out _);
        return ecdsa.VerifyData(Encoding.UTF8.GetBytes(email.ToLowerInvariant()), signature,
            HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation);
    }
}
