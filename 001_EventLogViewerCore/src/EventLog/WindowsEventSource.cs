/*
 * Reads one Windows event log, either a live channel or a log file, and serves its records to a
 * viewer by position. Open validates the target and creates the shared reader. BuildIndex then
 * scans every record once on a reader of its own, and appends compact spine entries plus one
 * bookmark per BookmarkStride records under _readGate. GetWindow and GetRow take the same lock,
 * map display positions to forward positions, move the shared reader with SeekTo and turn records
 * into rows. When newest-first order was asked for but only forward reading works, the spine is
 * reversed after indexing, and rows are served only once indexing is complete.
 */
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using EventLogViewer.Core.I18n;

namespace EventLogViewer.Core.EventLog;

/// <summary>
/// Windows 事件日志源（频道或 .evtx 文件）。
/// 索引为两遍：第一遍按原始顺序读取，只取 <c>RecordId / 时间 / ID / Task / 提供程序 / 级别</c>
/// 并每 <see cref="BookmarkStride"/> 条登记一次书签；第二遍用书签跳转按需补全其余字段。
/// 窗口/详情读取共用一个受锁保护的 reader，建索引使用独立的 reader，
/// 所以在 IndexAsync 正在跑时也可响应。
/// </summary>
public sealed class WindowsEventSource : IEventSource, IDisposable
{
    /// <summary>书签粒度；也是“读最接近该偏移的书签，再前向顺序读”的上界代价。</summary>
    public const int BookmarkStride = 512;

    /// <summary>
    /// Win32 codes that CreateReader treats as an unsupported query option, answered by trying the
    /// next reading mode; any other error is thrown at once.
    /// </summary>
    private const int ErrorNotSupported = 50;
    private const int ErrorInvalidParameter = 87;

    private readonly EventLogTarget _target;
    private readonly EventLogSession _session;
    private readonly DescriptionCache _descriptions;

    private readonly StringPool _providers = new();
    private readonly StringPool _channels = new();
    private readonly List<EventSpineEntry> _spine = [];
    /// <summary>
    /// Slot k holds the bookmark of forward position k × BookmarkStride, or null when that record
    /// gave none; this list stays in forward order even after the spine is reversed.
    /// </summary>
    private readonly List<EventBookmark?> _bookmarks = [];

    /// <summary>
    /// Guards _spine, _bookmarks, the shared _reader and _readerPosition, so index appends and
    /// window reads never interleave.
    /// </summary>
    private readonly object _readGate = new();
    private EventLogReader? _reader;
    /// <summary>
    /// Forward position of the record the next ReadEvent on _reader returns; -1 means unknown,
    /// which makes SeekTo jump or restart instead of reading on.
    /// </summary>
    private int _readerPosition = -1;
    /// <summary>
    /// Set by the first successful CreateReader and reused by every later one, so the shared reader
    /// and the index reader read in the same order.
    /// </summary>
    private (bool Reverse, bool Tolerant)? _mode;
    /// <summary>
    /// True when newest-first was requested but the chosen mode reads forward; display positions
    /// are then mirrored against the spine count.
    /// </summary>
    private bool _emulateReverse;
    /// <summary>
    /// Latched false after the first failed offset Seek, so later jumps skip straight to a restart.
    /// </summary>
    private bool _seekByOffsetWorks = true;

    private volatile bool _indexComplete;
    private volatile bool _stoppedOnCorruption;
    private long _indexElapsedMs;
    private bool _disposed;

    public WindowsEventSource(EventQuerySpec spec, DescriptionCache? descriptions = null, EventLogSession? session = null)
    {
        if (spec.Targets.Count != 1)
        {
            throw new ArgumentException("WindowsEventSource reads a single log; merging happens one level up.", nameof(spec));
        }
        Spec = spec;
        _target = spec.Targets[0];
        _session = session ?? EventLogSession.GlobalSession;
        _descriptions = descriptions ?? new DescriptionCache(4096);
    }

    public EventQuerySpec Spec { get; }

    /// <summary>是否为恢复源；本源恒为 false。</summary>
    public bool IsRecovered => false;

    public int Count { get { lock (_readGate) { return _spine.Count; } } }
    public bool IndexComplete => _indexComplete;
    public bool StoppedOnCorruption => _stoppedOnCorruption;
    public long IndexElapsedMs => Interlocked.Read(ref _indexElapsedMs);

    /// <summary>
    /// 快照副本，避免枚举时被索引线程追加打断而抛
    /// 「Collection was modified」。
    /// </summary>
    public IReadOnlyList<EventSpineEntry> Spine { get { lock (_readGate) { return _spine.ToArray(); } } }

    public DescriptionCache Descriptions => _descriptions;
    public string? ResolveProvider(ushort index) => _providers.Get(index);
    public string? ResolveChannel(ushort index) => _channels.Get(index);

    public void Open()
    {
        ThrowIfDisposed();
        if (_target.Kind == EventLogTargetKind.File)
        {
            // Checks run in order: protected, then missing, then unknown format, so a protected
            // log reports access denied rather than not found.
            var format = LogFileSignature.Detect(_target.Name, out var protectedLog);
            if (protectedLog)
            {
                throw new EventLogAccessException(EventLogAccessFailure.AccessDenied, _target.Name,
                    Loc.T("core.fileProtected"));
            }
            if (!File.Exists(_target.Name))
            {
                throw new EventLogAccessException(EventLogAccessFailure.NotFound, _target.Name,
                    Loc.T("core.fileNotFound"));
            }
            if (format == EventLogFileFormat.Unknown)
            {
                throw new EventLogAccessException(EventLogAccessFailure.NotAnEventLog, _target.Name,
                    Loc.T("core.notAnEventLog"));
            }
        }
        else
        {
            // The channel must be listed by the session, and the strict probe then rejects only
            // access denied.
            if (!ChannelExists(_session, _target.Name))
            {
                throw new EventLogAccessException(EventLogAccessFailure.NotFound, _target.Name,
                    Loc.F("core.channelMissing", ("name", _target.Name)));
            }
            EnsureChannelReadable();
        }
        // Any earlier reader is disposed and replaced; position 0 means the next read returns the
        // first record in the chosen order.
        lock (_readGate)
        {
            DisposeReader();
            _reader = CreateReader();
            _readerPosition = 0;
        }
    }

    /// <summary>
    /// 用严格前向的查询建一次 reader 并立刻关掉；只有拒绝访问才报错，
    /// 其余失败留给建索引环节解释。
    /// </summary>
    private void EnsureChannelReadable()
    {
        try
        {
            // The probe always uses strict forward mode and leaves _mode untouched, so it never
            // decides which mode CreateReader picks.
            using var probe = Build(reverse: false, tolerate: false);
        }
        catch (Exception ex) when (EventLogFailure.Classify(ex) == EventLogAccessFailure.AccessDenied)
        {
            throw new EventLogAccessException(EventLogAccessFailure.AccessDenied, _target.Name, ex.Message, ex);
        }
        catch (Exception)
        {
            // 其余失败留给后续建索引环节解释
        }
    }

    /// <summary>
    /// 频道能被枚举不代表此刻能读：这里真建一次 reader 并立刻关掉，
    /// 拒绝访问时返回 false。
    /// </summary>
    public static bool ChannelReadable(EventLogSession session, string name)
    {
        try
        {
            // Queries with "*" in strict mode instead of the spec's XPath, so only access to the
            // channel itself is tested.
            var query = new EventLogQuery(name, PathType.LogName, "*") { Session = session, TolerateQueryErrors = false };
            using var reader = new EventLogReader(query);
            return true;
        }
        catch (Exception ex) when (EventLogFailure.Classify(ex) == EventLogAccessFailure.AccessDenied)
        {
            return false;
        }
        catch (Exception)
        {
            return true; // 其余失败留给后续建索引环节解释（那里才有独立判定）
        }
    }

    public static bool ChannelExists(EventLogSession session, string name)
    {
        try
        {
            foreach (var logName in session.GetLogNames())
            {
                // Matching ignores case, so "system" finds "System".
                if (string.Equals(logName, name, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }
        catch (Exception)
        {
            return true; // 枚举失败时不阻塞，留给实际建立索引的环节去处理
        }
    }

    /// <summary>
    /// 按已确定的读取模式建 reader；首次调用时逐项尝试，并记住第一个可用的模式。
    /// </summary>
    private EventLogReader CreateReader()
    {
        if (_mode is { } mode)
        {
            return Build(mode.Reverse, mode.Tolerant);
        }
        // 依次回退：反向读取 → 容错前向 → 严格前向；选项不受支持时换下一种，
        // 前向读取时反向顺序由索引层模拟。
        var candidates = new List<(bool Reverse, bool Tolerant)>();
        // Example: with NewestFirst the candidates are (reverse, tolerant), (forward, tolerant),
        // (forward, strict). If the first fails with code 50 and the second succeeds, _mode
        // becomes forward tolerant and _emulateReverse becomes true.
        if (Spec.NewestFirst)
        {
            candidates.Add((true, true));
        }
        candidates.Add((false, true));
        candidates.Add((false, false));

        Exception? lastException = null;
        foreach (var candidate in candidates)
        {
            try
            {
                var reader = Build(candidate.Reverse, candidate.Tolerant);
                _mode = candidate;
                _emulateReverse = Spec.NewestFirst && !candidate.Reverse;
                return reader;
            }
            catch (Exception ex) when (EventLogFailure.Win32CodeOf(ex) is ErrorNotSupported or ErrorInvalidParameter)
            {
                lastException = ex;
            }
            catch (Exception ex)
            {
                // Any other failure is wrapped for this target and ends the search with _mode
                // still unset.
                throw EventLogFailure.Wrap(ex, _target);
            }
        }
        throw EventLogFailure.Wrap(lastException!, _target);
    }

    private EventLogReader Build(bool reverse, bool tolerate)
    {
        var query = new EventLogQuery(_target.Name, _target.PathType, Spec.EffectiveXPath)
        {
            Session = _session,
            ReverseDirection = reverse,
            TolerateQueryErrors = tolerate,
        };
        return new EventLogReader(query) { BatchSize = 256 };
    }

    public Task IndexAsync(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        ThrowIfDisposed();
        // Runs BuildIndex on the thread pool; a token that is already cancelled keeps the task
        // from starting.
        return Task.Run(() => BuildIndex(progress, cancel), cancel);
    }

    /// <summary>同步建索引体；<see cref="IndexAsync"/> 的工作内核，单测直接调它。</summary>
    public void BuildIndex(IProgress<EventIndexProgress>? progress, CancellationToken cancel)
    {
        var clock = Stopwatch.StartNew();
        // This reader is separate from _reader, so windows can be served under _readGate while
        // this loop runs outside the lock.
        using var reader = CreateReader();
        // Entries and bookmarks are staged locally and published by Flush, so the lock is taken
        // once per 1024 records.
        var buffer = new List<EventSpineEntry>(1024);
        var bookmarks = new List<EventBookmark?>(4);
        var sequence = 0;
        // Example: flushes happen at 1024, 2048, 3072…. The first report comes at 2048, the first
        // flush at or past 2000; the threshold then becomes 4048, so the next report is at 4096.
        var nextReport = 2000;

        while (true)
        {
            cancel.ThrowIfCancellationRequested();
            EventRecord? record;
            try
            {
                record = reader.ReadEvent();
            }
            catch (Exception ex) when (EventLogFailure.Classify(ex) == EventLogAccessFailure.Corrupt)
            {
                // 绝不能因此丢弃已扫到的前缀，标记后照常收口。
                _stoppedOnCorruption = true;
                break;
            }
            catch (Exception ex)
            {
                throw EventLogFailure.Wrap(ex, _target);
            }
            if (record is null)
            {
                break;
            }
            using (record)
            {
                // A bookmark is taken at forward positions 0, 512, 1024…, so bookmark slot k marks
                // position k × BookmarkStride; a record that gives none leaves its slot empty.
                if (sequence % BookmarkStride == 0)
                {
                    try { bookmarks.Add(record.Bookmark); } catch (Exception) { bookmarks.Add(null); /* 部分记录取不到书签 */ }
                }
                buffer.Add(ToSpine(record));
                sequence++;
            }
            if (buffer.Count >= 1024)
            {
                Flush(buffer, bookmarks);
                if (sequence >= nextReport)
                {
                    progress?.Report(new EventIndexProgress(sequence, false, clock.ElapsedMilliseconds));
                    nextReport = sequence + 2000;
                }
            }
        }
        // Publishes the last partial batch, with its bookmarks, before completion is signalled.
        Flush(buffer, bookmarks);

        if (_emulateReverse)
        {
            // Only the spine is mirrored; reads convert display positions back with Count − 1 −
            // index, and the bookmarks keep forward order.
            lock (_readGate) { _spine.Reverse(); }
        }
        clock.Stop();
        Interlocked.Exchange(ref _indexElapsedMs, clock.ElapsedMilliseconds);
        // Set after the reverse, so anyone who sees completion also sees the final order.
        _indexComplete = true;
        progress?.Report(new EventIndexProgress(sequence, true, clock.ElapsedMilliseconds));
    }

    private void Flush(List<EventSpineEntry> buffer, List<EventBookmark?> bookmarks)
    {
        if (buffer.Count == 0 && bookmarks.Count == 0)
        {
            return;
        }
        lock (_readGate)
        {
            _spine.AddRange(buffer);
            _bookmarks.AddRange(bookmarks);
        }
        buffer.Clear();
        bookmarks.Clear();
    }

    private EventSpineEntry ToSpine(EventRecord record)
    {
        // Missing values become zero. No time gives DateTime.MinValue ticks (0), and no RecordId
        // or Task gives 0; a record without LogName is filed under the target's display name.
        var time = record.TimeCreated?.ToUniversalTime() ?? DateTime.MinValue;
        var provider = _providers.Intern(record.ProviderName);
        var channel = _channels.Intern(record.LogName ?? _target.DisplayName);
        return new EventSpineEntry(
            record.RecordId ?? 0L,
            time.Ticks,
            record.Id,
            record.Task ?? 0,
            provider,
            channel,
            EventRowFactory.NormalizeLevel(record.Level));
    }

    public EventLogWindow GetWindow(int offset, int limit, bool withDescriptions, CancellationToken cancel = default)
    {
        ThrowIfDisposed();
        // Arguments are clamped rather than rejected: offset −5 reads from 0, and a limit of 0 or
        // less yields an empty window.
        if (offset < 0)
        {
            offset = 0;
        }
        if (limit <= 0)
        {
            limit = 0;
        }
        var clock = Stopwatch.StartNew();
        var rows = new List<EventRow>(limit);
        lock (_readGate)
        {
            var total = _spine.Count;
            // 反向模拟且索引未建完时，列表末尾尚未确定，此时不返回行。
            var orderKnown = !(_emulateReverse && !_indexComplete);
            if (offset < total && limit > 0 && orderKnown)
            {
                var take = Math.Min(limit, total - offset);
                // Example with emulation: total 10000, offset 0 and limit 100 give take 100 and
                // startIndex 9900. Forward records 9900–9999 are read, then reversed so the newest
                // becomes row 0.
                var startIndex = _emulateReverse ? total - offset - take : offset;
                SeekTo(startIndex);
                for (var k = 0; k < take; k++)
                {
                    cancel.ThrowIfCancellationRequested();
                    var record = ReadNextRaw();
                    if (record is null)
                    {
                        // A null from ReadNextRaw, at end of data or on a corrupt record,
                        // truncates the window instead of failing it.
                        break;
                    }
                    using (record)
                    {
                        rows.Add(Materialize(record, startIndex + k, withDescriptions, withXml: false));
                    }
                }
                if (_emulateReverse)
                {
                    rows.Reverse();
                    for (var k = 0; k < rows.Count; k++)
                    {
                        // Materialize stamped forward positions, so display indexes are reassigned
                        // after the reverse.
                        rows[k].Index = offset + k;
                    }
                }
            }
            clock.Stop();
            // Total is read under the same lock that picked the rows, so the two agree.
            return new EventLogWindow
            {
                Offset = offset,
                Rows = rows,
                Total = _spine.Count,
                TotalIsFinal = _indexComplete,
                ElapsedMs = clock.ElapsedMilliseconds,
            };
        }
    }

    public EventRow? GetRow(int index, bool withXml, CancellationToken cancel = default)
    {
        ThrowIfDisposed();
        if (index < 0)
        {
            return null;
        }
        lock (_readGate)
        {
            if (index >= _spine.Count)
            {
                return null;
            }
            // As in GetWindow, no row is given while a mirrored order is still growing, because
            // the mapping below would shift as records are appended.
            if (_emulateReverse && !_indexComplete)
            {
                return null;
            }
            // Example: with Count 10000 and emulation on, index 0 maps to forward position 9999;
            // the row's Index is then set back to the display index.
            var forwardIndex = _emulateReverse ? _spine.Count - 1 - index : index;
            SeekTo(forwardIndex);
            using var record = ReadNextRaw();
            if (record is null)
            {
                return null;
            }
            var row = Materialize(record, forwardIndex, withDescription: true, withXml);
            row.Index = index;
            return row;
        }
    }

    private void SeekTo(int index)
    {
        // A reader created here has no known position, so the jump path below is taken.
        if (_reader is null)
        {
            _reader = CreateReader();
        }
        if (_readerPosition == index)
        {
            return;
        }
        // Example: at position 1200, index 1500 lies 300 ahead, within one stride, so records are
        // just read forward. Index 5000 from position 0 is too far, so TryJump gets slot 9 at
        // position 4608 and 392 records are read. Backward moves always jump.
        if (_readerPosition >= 0 && index >= _readerPosition && index - _readerPosition <= BookmarkStride)
        {
            // 常见的「当前位置之后几条」：顺序读比任何 Seek 都便宜
        }
        else if (!TryJump(index, index / BookmarkStride, index / BookmarkStride * BookmarkStride))
        {
            // With neither a usable bookmark nor an offset seek, the reader is rebuilt at position
            // 0 and the loop reads forward to index.
            RestartReader();
        }
        // A null read stops skipping early and leaves _readerPosition below index.
        while (_readerPosition < index)
        {
            using var skip = ReadNextRaw();
            if (skip is null)
            {
                break;
            }
        }
    }

    /// <summary>
    /// 先跳到最近的书签，不行再按偏移 <c>Seek(SeekOrigin.Begin, 偏移)</c>。
    /// 成功返回 true 表示读指针已就绪；失败则留待调用方整条重来。
    /// </summary>
    private bool TryJump(int index, int anchor, int anchorPosition)
    {
        if (_reader is null)
        {
            return false;
        }
        // An empty slot, where that record gave no bookmark, falls through to the offset seek.
        if (anchor < _bookmarks.Count && _bookmarks[anchor] is { } bookmark)
        {
            // Position becomes the slot's own forward position, anchor × BookmarkStride, not
            // index; SeekTo reads the gap.
            try
            {
                _reader.Seek(bookmark);
                _readerPosition = anchorPosition;
                return true;
            }
            catch (Exception)
            {
                // 书签跳转失败时改试按偏移跳转
            }
        }
        if (_seekByOffsetWorks)
        {
            try
            {
                // An offset seek lands on index itself, so no forward reading remains.
                _reader.Seek(SeekOrigin.Begin, index);
                _readerPosition = index;
                return true;
            }
            catch (Exception)
            {
                _seekByOffsetWorks = false;
            }
        }
        return false;
    }

    private void RestartReader()
    {
        DisposeReader();
        _reader = CreateReader();
        _readerPosition = 0;
    }

    private EventRecord? ReadNextRaw()
    {
        if (_reader is null)
        {
            return null;
        }
        try
        {
            var record = _reader.ReadEvent();
            if (record is not null)
            {
                // Position advances only when a record is returned, so reading at end of data
                // leaves it unchanged.
                _readerPosition++;
            }
            return record;
        }
        catch (Exception ex) when (EventLogFailure.Classify(ex) == EventLogAccessFailure.Corrupt)
        {
            // A corrupt record is treated as end of data, which stops window, row and skip loops
            // without throwing.
            return null;
        }
        catch (Exception ex)
        {
            throw EventLogFailure.Wrap(ex, _target);
        }
    }

    private EventRow Materialize(EventRecord record, int index, bool withDescription, bool withXml)
    {
        return EventRowFactory.Create(record, index, _target.DisplayName, _descriptions, withDescription, withXml);
    }

    private void DisposeReader()
    {
        _reader?.Dispose();
        _reader = null;
        _readerPosition = -1;
    }

    private void ThrowIfDisposed() => ObjectDisposedException.ThrowIf(_disposed, this);

    public void Dispose()
    {
        if (_disposed)
        {
            return;
        }
        // The flag is set before the lock is taken, so calls that arrive while Dispose waits for a
        // running read already throw.
        _disposed = true;
        lock (_readGate)
        {
            DisposeReader();
            _spine.Clear();
            _bookmarks.Clear();
        }
    }
}
