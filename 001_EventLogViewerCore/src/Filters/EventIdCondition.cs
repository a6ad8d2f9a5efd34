/*
 * Parses a text filter of event IDs such as "1000-1010,1034!1005" into a sorted list of disjoint,
 * non-touching, inclusive ranges. It then answers membership with a binary search and renders the
 * same set as an XPath query. TryParse splits the text into include and exclude parts, turns each
 * comma list into ranges, merges each list, and subtracts the excluded ranges from the included
 * ones. When subtraction leaves nothing, the condition is flagged MatchesNothing, because an empty
 * range list on its own means no filter at all.
 */
using System.Globalization;
using System.Text;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.Filters;

/// <summary>事象 ID の範域(両端を含む)。<see cref="From"/> は <see cref="To"/> 以下。</summary>
public readonly record struct EventIdRange(int From, int To)
{
    public bool Contains(int id) => id >= From && id <= To;
    public bool IsSingle => From == To;

    /// <summary>
    /// From 5 To 5 prints "5"; From 5 To 9 prints "5-9".
    /// </summary>
    public override string ToString() => IsSingle
        ? From.ToString(CultureInfo.InvariantCulture)
        : $"{From}-{To}";
}

/// <summary>
/// 事象 ID の条件。整理された範域の並びであり 0 〜 65535 の直接表は持たない。
/// レコードを比べる道で読むのは <see cref="Matches"/> だけであり、
/// 割り当てと文字列の切り出しを行わない。
/// </summary>
public sealed class EventIdCondition
{
    /// <summary>
    /// Largest ID TryNumber accepts, and the top of the implied include range when only exclusions
    /// are given.
    /// </summary>
    public const int MaxEventId = 65_535;

    /// <summary>すべての事象 ID を通す。</summary>
    public static EventIdCondition Any { get; } = new(Array.Empty<EventIdRange>(), string.Empty);

    private readonly EventIdRange[] _ranges;

    private EventIdCondition(EventIdRange[] ranges, string text)
    {
        _ranges = ranges;
        Text    = text;
    }

    /// <summary>入力された文面。</summary>
    public string Text { get; }

    /// <summary>整理された範域。昇順で、重なりも触れすらもしない。</summary>
    public IReadOnlyList<EventIdRange> Ranges => _ranges;

    /// <summary>何も絞り込まない。<see cref="ToXPath"/> は "*" になる。</summary>
    public bool IsAny => _ranges.Length == 0 && !MatchesNothing;

    /// <summary>除外が包含をすべて覆い、通すものが無い。</summary>
    public bool MatchesNothing { get; private init; }

    /// <summary>これらの範域が覆う個数。</summary>
    public long Cardinality
    {
        get
        {
            long count = 0;
            foreach (EventIdRange range in _ranges)
            {
                // Each range adds To - From + 1 in long, so ranges 10-12 and 20 give 3 + 1 = 4.
                count += (long)range.To - range.From + 1;
            }
            return count;
        }
    }

    /// <summary>
    /// 二分探索。割り当てを行わない。
    /// </summary>
    public bool Matches(int eventId)
    {
        // Checked first because an all-excluded condition also has no ranges, which the next check
        // would read as match-everything.
        if (MatchesNothing)
        {
            return false;
        }
        if (_ranges.Length == 0)
        {
            return true;
        }

        // The search relies on Merge and Subtract leaving the ranges sorted and disjoint. For
        // ranges 1-5 and 10-20 and id 7: middle 0 and 7 > 5, so low becomes 1; middle 1 and 7 <
        // 10, so high becomes 0; the loop ends and the result is false.
        int low  = 0;
        int high = _ranges.Length - 1;
        while (low <= high)
        {
            int middle = (low + high) / 2;
            EventIdRange range = _ranges[middle];
            if (eventId < range.From)
            {
                high = middle - 1;
            }
            else if (eventId > range.To)
            {
                low = middle + 1;
            }
            else
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// 取得に渡す XPath。範域を EventID=n と (EventID&gt;=a and EventID&lt;=b) の
    /// 形にして OR で繋ぐ。何も通さない条件には常に偽となる範域を置く。
    /// </summary>
    public string ToXPath()
    {
        if (IsAny)
        {
            return "*";
        }
        if (MatchesNothing)
        {
            return "*[System[(EventID>=1 and EventID<=0)]]";
        }

        // Ranges 7 and 10-12 give *[System[(EventID=7 or (EventID>=10 and EventID<=12))]].
        var builder = new StringBuilder("*[System[(");
        for (int index = 0; index < _ranges.Length; index++)
        {
            if (index > 0)
            {
                builder.Append(" or ");
            }
            EventIdRange range = _ranges[index];
            if (range.IsSingle)
            {
                builder.Append("EventID=").Append(range.From);
            }
            else
            {
                builder.Append("(EventID>=").Append(range.From).Append(" and EventID<=").Append(range.To).Append(')');
            }
        }
        return builder.Append(")]]").ToString();
    }

    public override string ToString() => Text;

    public static bool TryParse(string? input, out EventIdCondition condition, out string? error)
    {
        condition = Any;
        error     = null;

        // Null, empty or whitespace input succeeds with Any, so an empty filter box filters
        // nothing.
        string text = (input ?? string.Empty).Trim();
        if (text.Length == 0)
        {
            return true;
        }

        // 最初の ! より後ろは除外(1034!2000 など)。
        int indexOfExclamation = text.IndexOf('!');
        string include         = indexOfExclamation < 0 ? text : text[..indexOfExclamation];
        // Any later '!' becomes a comma, so "1-100!5!7" excludes both 5 and 7.
        string exclude         = indexOfExclamation < 0 ? string.Empty : text[(indexOfExclamation + 1)..].Replace('!', ',');

        var includeRanges = new List<EventIdRange>();
        var excludeRanges = new List<EventIdRange>();
        if (!TryParseList(include, includeRanges, out error))
        {
            return false;
        }
        if (!TryParseList(exclude, excludeRanges, out error))
        {
            return false;
        }
        // Reached when the text holds only commas, spaces and '!', for example "!,".
        if (includeRanges.Count == 0 && excludeRanges.Count == 0)
        {
            error = Loc.T("core.idEmpty");
            return false;
        }
        if (includeRanges.Count == 0)
        {
            // 除外だけの条件は、残りを通す。
            includeRanges.Add(new EventIdRange(0, MaxEventId));
        }

        // Both lists are merged first because Subtract walks sorted, non-overlapping holes. For
        // example, "1-10!3-4" gives 1-2 and 5-10, and "5!1-10" leaves no ranges and sets
        // MatchesNothing.
        List<EventIdRange> merged = Merge(includeRanges);
        EventIdRange[] ranges = Subtract(merged, Merge(excludeRanges));
        condition = new EventIdCondition(ranges, text) { MatchesNothing = ranges.Length == 0 };
        return true;
    }

    public static EventIdCondition Parse(string? input)
        => TryParse(input, out EventIdCondition condition, out string? error) ? condition : throw new FormatException(error);

    private static bool TryParseList(string text, List<EventIdRange> ranges, out string? error)
    {
        error = null;
        // Empty items from stray or doubled commas are skipped. An item containing a dash is a
        // range; otherwise it is a single ID.
        foreach (string raw in text.Split(','))
        {
            string item = raw.Trim();
            if (item.Length == 0)
            {
                continue;
            }

            int dash = item.IndexOf('-');
            if (dash < 0)
            {
                if (!TryNumber(item, out int single, out error))
                {
                    return false;
                }
                ranges.Add(new EventIdRange(single, single));
                continue;
            }

            string left  = item[..dash].Trim();
            string right = item[(dash + 1)..].Trim();
            // Rejects half-open items such as "5-" or "-5"; a leading minus is always read as a
            // range dash here.
            if (left.Length == 0 || right.Length == 0)
            {
                error = Loc.F("core.idRange", ("item", item));
                return false;
            }
            if (!TryNumber(left, out int from, out error) || !TryNumber(right, out int to, out error))
            {
                return false;
            }
            // A reversed range such as 20-10 is stored as 10-20.
            ranges.Add(from <= to ? new EventIdRange(from, to) : new EventIdRange(to, from));
        }
        return true;
    }

    private static bool TryNumber(string text, out int value, out string? error)
    {
        error = null;
        // NumberStyles.None allows digits only, with no sign, spaces or group separators. Text
        // beyond the int range fails here; values up to int.MaxValue fail the next check.
        if (!int.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, out value))
        {
            error = Loc.F("core.idNotNumber", ("text", text), ("max", MaxEventId));
            return false;
        }
        if (value > MaxEventId)
        {
            error = Loc.F("core.idTooBig", ("value", value), ("max", MaxEventId));
            return false;
        }
        return true;
    }

    /// <summary>重なり・触れ合いをまとめる。</summary>
    private static List<EventIdRange> Merge(List<EventIdRange> input)
    {
        var result = new List<EventIdRange>(input.Count);
        if (input.Count == 0)
        {
            return result;
        }

        // Sorting by From, then To, lets one pass merge. The "+ 1" joins touching ranges as well
        // as overlapping ones: 1-3 and 4-6 become 1-6, while 1-3 and 5-6 stay apart.
        input.Sort(static (a, b) => a.From == b.From ? a.To.CompareTo(b.To) : a.From.CompareTo(b.From));
        EventIdRange current = input[0];
        for (int index = 1; index < input.Count; index++)
        {
            EventIdRange next = input[index];
            if (next.From <= current.To + 1)
            {
                current = new EventIdRange(current.From, Math.Max(current.To, next.To));
                continue;
            }
            result.Add(current);
            current = next;
        }
        result.Add(current);
        return result;
    }

    /// <summary>包含から除外を差し引く。整理済みの範域を前提とする。</summary>
    private static EventIdRange[] Subtract(List<EventIdRange> from, List<EventIdRange> holes)
    {
        if (holes.Count == 0)
        {
            return from.ToArray();
        }

        var result = new List<EventIdRange>(from.Count + holes.Count);
        foreach (EventIdRange range in from)
        {
            // cursor is the first ID of this range not yet emitted or cut. For range 1-10 with
            // holes 3-4 and 8-20: 1-2 is emitted and the cursor moves to 5; then 5-7 is emitted
            // and the cursor moves to 21, past 10, so the scan stops with no tail.
            int cursor = range.From;
            foreach (EventIdRange hole in holes)
            {
                if (hole.To < cursor)
                {
                    continue;
                }
                if (hole.From > range.To)
                {
                    break;
                }
                if (hole.From > cursor)
                {
                    result.Add(new EventIdRange(cursor, hole.From - 1));
                }
                if (hole.To >= cursor)
                {
                    // The sum is done in long and checked, so a hole ending at int.MaxValue throws
                    // rather than wrapping; parsed IDs never exceed MaxEventId.
                    cursor = checked((int)(hole.To + 1L));
                }
                if (cursor > range.To)
                {
                    break;
                }
            }
            // Whatever lies after the last hole is the remaining tail of the range.
            if (cursor <= range.To)
            {
                result.Add(new EventIdRange(cursor, range.To));
            }
        }
        return result.ToArray();
    }
}
