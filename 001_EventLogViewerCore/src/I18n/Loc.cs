using System.Globalization;
using System.Text;

namespace EventLogViewer.Core.I18n;

/// <summary>
/// The one place code asks for user-facing text. Keys resolve through <see cref="Service"/> when the
/// window has set one, otherwise through the English catalog compiled into the library, so the
/// command line (which never sets a service) still gets real headers and level names.
/// </summary>
public static class Loc
{
    private static readonly Lazy<IReadOnlyDictionary<string, string>> Fallback =
        new(() => LocalizationService.ReadEmbedded(LocalizationService.DefaultLanguage)
                  ?? new Dictionary<string, string>());

    /// <summary>The service in use; null until the window has loaded its catalogs.</summary>
    public static LocalizationService? Service { get; set; }

    /// <summary>The text for <paramref name="key"/>, or the key itself when no catalog has it.</summary>
    public static string T(string key) => Find(key) ?? key;

    /// <summary>The text for <paramref name="key"/>, or <paramref name="fallback"/> when no catalog has it.</summary>
    public static string TOr(string key, string fallback) => Find(key) ?? fallback;

    /// <summary>
    /// The text for <paramref name="key"/> with each <c>{name}</c> replaced by its value, formatted
    /// with the current culture. Placeholders without a value stay as written.
    /// </summary>
    public static string F(string key, params (string name, object value)[] args)
    {
        string text = T(key);
        if (args.Length == 0 || text.IndexOf('{') < 0) return text;
        var result = new StringBuilder(text);
        foreach (var (name, value) in args)
            result.Replace("{" + name + "}", Convert.ToString(value, CultureInfo.CurrentCulture) ?? string.Empty);
        return result.ToString();
    }

    private static string? Find(string key)
    {
        if (string.IsNullOrEmpty(key)) return null;
        if (Service is { } service) return service.Find(key);
        return Fallback.Value.TryGetValue(key, out var text) && !string.IsNullOrEmpty(text) ? text : null;
    }
}
