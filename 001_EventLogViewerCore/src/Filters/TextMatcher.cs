/*
 * Tests event rows against a user's text query, either as a plain substring or as a regular
 * expression, and finds match positions for highlighting. Create builds a matcher from the query
 * once, choosing ordinal comparison or regex options from its case setting. It returns null for an
 * empty query or for a pattern that does not compile. Matches checks a fixed series of row fields
 * and stops at the first hit, and Spans lists the hit positions within one string.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using EventLogViewer.Core.EventLog;

namespace EventLogViewer.Core.Filters;

/// <summary>
/// 仕上げの文字列一致を 1 か所にまとめる。
/// 正規表現は 100 ミリ秒でタイムアウトする(ReDoS 防止)。タイムアウトした行は
/// 一致しないものとして扱い、次の行へ進む。取得は止めない。
/// </summary>
public sealed class TextMatcher
{
    private static readonly TimeSpan MatchTimeout = TimeSpan.FromMilliseconds(100);

    /// <summary>
    /// Create passes either a regex with a null needle, or no regex with the query text as the
    /// needle; _regex being null selects the substring path throughout.
    /// </summary>
    private readonly Regex? _regex;
    private readonly string _needle;
    private readonly StringComparison _comparison;

    private TextMatcher(Regex? regex, string needle, StringComparison comparison)
    {
        _regex      = regex;
        _needle     = needle;
        _comparison = comparison;
    }

    public string Pattern => _regex?.ToString() ?? _needle ?? string.Empty;

    public static TextMatcher? Create(TextQuery query)
    {
        if (query.IsEmpty)
        {
            return null;
        }

        // Ignoring case means OrdinalIgnoreCase for substrings and IgnoreCase with
        // CultureInvariant for regexes, so results do not depend on the current culture.
        StringComparison comparison = query.MatchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        if (!query.IsRegex)
        {
            return new TextMatcher(null, query.Text, comparison);
        }

        try
        {
            var options = RegexOptions.CultureInvariant;
            if (!query.MatchCase)
            {
                options |= RegexOptions.IgnoreCase;
            }
            return new TextMatcher(new Regex(query.Text, options, MatchTimeout), null, comparison);
        }
        catch (ArgumentException)
        {
            // 構文の壊れたパターン(入力途中の断片など)は例外にせず null を返す。
            return null;
        }
    }

    /// <summary>
    /// Compiles only to get the parser's error message, with no case option set, and discards the
    /// regex.
    /// </summary>
    public static bool TryValidate(string pattern, out string? error)
    {
        error = null;
        try
        {
            _ = new Regex(pattern, RegexOptions.CultureInvariant, MatchTimeout);
            return true;
        }
        catch (ArgumentException exception)
        {
            error = exception.Message;
            return false;
        }
    }

    public bool Matches(EventRow row)
    {
        if (Matches(row.Description))
        {
            return true;
        }
        if (Matches(row.Provider))
        {
            return true;
        }
        // The XML is searched only for rows flagged as recovered.
        if (row.Recovered && Matches(row.Xml))
        {
            return true;
        }

        // 事象 ID は 10 進を一致対象にする。
        if (Matches(row.EventId.ToString(CultureInfo.InvariantCulture)))
        {
            return true;
        }
        // Null or empty fields never match, so a missing user name falls through to the SID.
        if (Matches(row.UserName) || Matches(row.UserSid))
        {
            return true;
        }
        foreach (string property in row.Properties)
        {
            if (Matches(property))
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Used for every field. A regex timeout counts as no match for this one field only, so the
    /// remaining fields of the row are still tried.
    /// </summary>
    private bool Matches(string? value)
    {
        if (string.IsNullOrEmpty(value))
        {
            return false;
        }
        if (_regex is null)
        {
            return value.Contains(_needle, _comparison);
        }
        try
        {
            return _regex.IsMatch(value);
        }
        catch (RegexMatchTimeoutException)
        {
            return false;
        }
    }

    /// <summary>
    /// 詳細での強調に使う一致位置。重なり・空一致は読み捨てる。件数は打ち止め。
    /// </summary>
    public IReadOnlyList<(int Start, int Length)> Spans(string? value, int limit = 64)
    {
        var spans = new List<(int, int)>();
        if (string.IsNullOrEmpty(value))
        {
            return spans;
        }

        if (_regex is null)
        {
            // offset steps past each hit, so hits never overlap, and by at least 1, so an empty
            // needle still moves forward. For needle "aa" in "aaaa", spans start at 0 and 2, and
            // then the offset reaches the end.
            int offset = 0;
            while (spans.Count < limit)
            {
                int at = value.IndexOf(_needle, offset, _comparison);
                if (at < 0)
                {
                    break;
                }
                spans.Add((at, _needle.Length));
                offset = at + Math.Max(1, _needle.Length);
                if (offset >= value.Length)
                {
                    break;
                }
            }
            return spans;
        }

        try
        {
            foreach (Match match in _regex.Matches(value))
            {
                if (spans.Count >= limit)
                {
                    break;
                }
                // Regex.Matches already yields non-overlapping matches; zero-length ones are
                // skipped because they have nothing to highlight.
                if (match.Length > 0)
                {
                    spans.Add((match.Index, match.Length));
                }
            }
        }
        catch (RegexMatchTimeoutException)
        {
            // 時間切れのときは強調を出さない。
            spans.Clear();
        }
        return spans;
    }

    public override string ToString()
    {
        // A substring matcher for "error" prints substring «error».
        var builder = new StringBuilder(_regex is null ? "substring " : "regex ");
        return builder.Append('«').Append(Pattern).Append('»').ToString();
    }
}
