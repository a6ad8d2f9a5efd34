'use strict';
// The window's page. Everything it shows comes from UiHost over the WebView2 message channel:
// a request is posted as an IpcEnvelope JSON string, the reply comes back with the same
// CorrelationId, and unsolicited frames ("event:…") update what they concern.
(() => {
  const wv = window.chrome && window.chrome.webview;
  const $ = id => document.getElementById(id);
  const pending = new Map();
  let seq = 0;
  let catalog = {};

  // Page state: the tabs UiHost reports, the page of rows on screen and the row selected.
  const S = {
    tabs: [], active: 0, openReq: {}, offset: 0, limit: 100, total: 0, totalFinal: true,
    rows: [], sel: -1, row: null, checked: new Set(), marks: new Set(), settings: {},
    columns: [], custom: [], colorRules: [], answers: [], presets: [], filterPresets: [],
    rules: [], machines: {}, zones: [], timeFormat: null, elevated: false, recovery: false,
    licensed: false, licenseState: null, liveTimer: 0,
  };

  // ── Text ────────────────────────────────────────────────────────────────
  const t = key => (catalog && catalog[key]) || key;
  const f = (key, vars) => t(key).replace(/\{(\w+)\}/g, (m, n) => (vars && n in vars ? String(vars[n]) : m));

  function translate() {
    document.querySelectorAll('[data-t]').forEach(el => { el.textContent = t(el.dataset.t); });
    document.querySelectorAll('[data-tp]').forEach(el => { el.placeholder = t(el.dataset.tp); });
  }

  // ── Messages to the reader ─────────────────────────────────────────────
  // Each message is a line at the foot of the window; a line may carry buttons (buy, elevate).
  function say(text, kind, buttons) {
    const line = document.createElement('div');
    line.className = 'm ' + (kind || 'info');
    line.textContent = new Date().toLocaleTimeString() + '  ' + text + ' ';
    (buttons || []).forEach(([label, act]) => line.append(button(label, act)));
    const box = $('msg');
    box.prepend(line);
    while (box.childElementCount > 40) box.lastElementChild.remove();
  }

  function button(label, act) {
    const b = document.createElement('button');
    b.type = 'button';
    b.textContent = label;
    b.addEventListener('click', act);
    return b;
  }

  const el = (tag, text, cls) => {
    const e = document.createElement(tag);
    if (text !== undefined && text !== null) e.textContent = text;
    if (cls) e.className = cls;
    return e;
  };

  // ── The channel to UiHost ──────────────────────────────────────────────
  // Frames are IpcEnvelope JSON text: {kind, id, command, ok, error, payload}. Members are read in
  // either casing, as the stored answers come back with their own member names.
  const field = (o, name) => (o && typeof o === 'object'
    ? (name in o ? o[name] : o[name[0].toUpperCase() + name.slice(1)]) : undefined);

  function send(command, payload) {
    if (!wv) return Promise.reject(new Error(t('web.noHost')));
    const id = 'r' + (++seq);
    return new Promise((resolve, reject) => {
      pending.set(id, { resolve, reject });
      try {
        wv.postMessage(JSON.stringify({ kind: 'request', id, command, payload: payload === undefined ? null : payload }));
      } catch (e) { pending.delete(id); reject(e); }
    });
  }

  function onMessage(e) {
    let m = e.data;
    if (typeof m === 'string') { try { m = JSON.parse(m); } catch (_) { return; } }
    const command = field(m, 'command');
    if (typeof command === 'string' && command.startsWith('event:')) { onEvent(command, field(m, 'payload') || {}); return; }
    const id = String(field(m, 'id'));
    const p = pending.get(id);
    if (!p) return;
    pending.delete(id);
    const error = field(m, 'error');
    if (error || field(m, 'ok') === false) p.reject(new Error(error || t('web.failedNoText')));
    else p.resolve(field(m, 'payload') || {});
  }

  // A failure envelope and the access-denied reply are shown here, so every caller gets either a
  // reply to read or null.
  async function call(command, payload) {
    let r;
    try { r = await send(command, payload); } catch (e) {
      say(f('web.failed', { command, message: e.message }), 'error');
      return null;
    }
    if (r && r.denied) { showDenied(r); return null; }
    return r;
  }

  // The refusals replies carry in their several shapes: premium gates, elevation, errors.
  function problem(r) {
    if (!r) return true;
    const text = r.message || r.error;
    if (r.requiresPurchase || r.needsLicense) { say(text || t('web.needsLicense'), 'warn', [[t('web.buy'), buy]]); return true; }
    if (r.needsElevation) { say(text || t('web.needsAdmin'), 'warn', [[t('web.restartElevated'), restartElevated]]); return true; }
    if (r.failed || r.error) { say(text || t('web.failedNoText'), 'error'); return true; }
    if (r.cancelled) { if (text) say(text, 'warn'); return true; }
    return false;
  }

  function showDenied(r) {
    const body = $('dlgBody'), bar = $('dlgButtons');
    body.replaceChildren(el('h3', t('web.denied')), el('p', r.hint || r.reason), el('p', r.target || '', 'dim'));
    bar.replaceChildren();
    if (r.elevatable) bar.append(button(t('web.restartElevated'), restartElevated));
    if (r.suggest) bar.append(button(f('web.openSuggested', { name: r.suggest }), () => { $('dlg').close(); openTarget({ kind: 'channel', name: r.suggest, names: [r.suggest], title: r.suggest }); }));
    if (S.recovery && /corrupt|unknown/i.test(r.reason || '') && r.target)
      bar.append(button(t('web.deepScan'), () => { $('dlg').close(); deepScan(r.target); }));
    say(r.hint || r.reason || t('web.denied'), 'error');
    if (!$('dlg').open) { try { $('dlg').showModal(); } catch (_) { $('dlg').setAttribute('open', ''); } }
  }

  // ── Frames ─────────────────────────────────────────────────────────────
  function onEvent(name, p) {
    switch (name) {
      case 'event:scanProgress':
        $('scanProgress').textContent = p.completed ? f('web.scanDone', p) : f('web.scanning', p);
        break;
      case 'event:indexProgress':
        $('indexProgress').textContent = f(p.done ? 'web.indexDone' : 'web.indexing', p);
        if (p.tabId === S.active) { $('tabInfo').textContent = f(p.done ? 'web.indexDone' : 'web.indexing', p); if (p.done) loadPage(); }
        break;
      case 'event:liveAppend':
        if (p.id === S.active) {
          S.total = p.total;
          $('liveInfo').textContent = f('web.liveAppended', p);
          // The newest rows come first, so only the first page changes; reloads are batched.
          if (S.offset === 0 && !S.liveTimer) S.liveTimer = setTimeout(() => { S.liveTimer = 0; loadPage(); }, 500);
          else pageInfo();
        }
        break;
      case 'event:monitorTrip':
        if (p.trip) say(f('web.tripped', { rule: p.trip.ruleName, count: p.trip.count, id: p.trip.row && p.trip.row.eventId }), 'warn');
        $('monState').textContent = f('web.tripCount', { n: p.tripCount });
        break;
      case 'event:monitorState':
        renderMonitor(p);
        break;
      case 'event:monitorFailed':
        say(p.message || f('web.watchFailed', p), 'error', p.needsElevation ? [[t('web.restartElevated'), restartElevated]] : []);
        break;
      case 'event:netScanProgress':
        $('netProgress').textContent = f('web.netProgress', p);
        break;
    }
  }

  // ── Formatting ─────────────────────────────────────────────────────────
  function setTimeZone(id) {
    const zone = S.zones.find(z => z.id === id);
    const iana = zone && (zone.ianaId || zone.iana) || id;
    try { S.timeFormat = new Intl.DateTimeFormat(undefined, { dateStyle: 'short', timeStyle: 'medium', timeZone: iana || undefined }); }
    catch (_) { S.timeFormat = new Intl.DateTimeFormat(undefined, { dateStyle: 'short', timeStyle: 'medium' }); }
  }
  const fmtTime = ms => (ms == null ? '' : (S.timeFormat || new Intl.DateTimeFormat()).format(new Date(ms)));
  const levelName = l => t('level.' + (l >= 1 && l <= 5 ? l : 0));
  const firstLine = s => (s || '').split('\n')[0];
  const shortName = s => (S.settings.shortenNames && s ? s.replace(/^Microsoft-Windows-/, '') : s);
  const list = s => (s || '').split(',').map(x => x.trim()).filter(Boolean);
  const ints = s => list(s).map(Number).filter(n => Number.isInteger(n));

  // Grid columns are named as the export columns are, so settings, workspaces, answers and
  // exports share one list.
  const COLS = {
    Level: ['col.level', r => levelName(r.level)],
    Time: ['col.time', r => fmtTime(r.timeMs)],
    EventId: ['col.id', r => r.eventId],
    Source: ['col.source', r => shortName(r.provider)],
    Channel: ['col.channel', r => r.channel],
    Task: ['col.task', r => r.task],
    User: ['col.user', r => r.user],
    Computer: ['col.computer', r => r.computer],
    RecordId: ['col.record', r => r.recordId],
    Description: ['col.description', r => firstLine(r.description)],
  };
  const EXPORT_COLS = ['Level', 'Time', 'EventId', 'Source', 'Channel', 'Task', 'User', 'Computer', 'RecordId',
    'Keywords', 'ProcessId', 'ThreadId', 'Description', 'Explanation', 'EventData', 'Xml'];
  const COL_KEY = { Keywords: 'col.keywords', ProcessId: 'col.processId', ThreadId: 'col.threadId', Explanation: 'col.explanation', EventData: 'col.eventData', Xml: 'col.xml' };
  const colTitle = c => t((COLS[c] && COLS[c][0]) || COL_KEY[c] || c);
  const DEFAULT_COLS = ['Level', 'Time', 'EventId', 'Source', 'Task', 'User', 'Description'];

  // ── Log tree, presets, answers ─────────────────────────────────────────
  function renderTree(ul, nodes, machine) {
    ul.replaceChildren();
    (nodes || []).forEach(n => {
      const li = el('li');
      if (n.channel) {
        const box = el('input'); box.type = 'checkbox'; box.value = n.channel; box.className = 'pick';
        if (machine) box.dataset.machine = machine;
        li.append(box);
        const a = el('a', n.title || n.channel); a.href = '#';
        a.title = n.channel + (n.denied ? ' · ' + t('web.denied') : '');
        a.addEventListener('click', e => { e.preventDefault(); openTarget({ kind: 'channel', name: n.channel, names: [n.channel], title: machine ? null : n.title || n.channel, machine: machine || null }); });
        li.append(a);
        if (n.count != null && n.count >= 0) li.append(el('span', ' ' + n.count, 'dim'));
        if (n.denied) li.append(el('span', ' (' + t('web.locked') + ')', 'dim'));
      } else {
        li.append(el('b', n.title));
      }
      if (n.children && n.children.length) {
        const sub = el('ul');
        renderTree(sub, n.children, machine);
        li.append(sub);
      }
      ul.append(li);
    });
  }

  async function refreshTree(rescan) {
    const r = await call('ui.refreshTree', { includeEmpty: $('treeEmpty').checked, includeAnalytic: $('treeAnalytic').checked, rescan });
    if (r) renderTree($('tree'), r.tree);
  }

  function renderPresets(presets) {
    S.presets = presets || [];
    const ul = $('presetList'), pick = $('scPreset');
    ul.replaceChildren();
    pick.replaceChildren(new Option(t('web.noPreset'), ''));
    S.presets.forEach(p => {
      const li = el('li'), a = el('a', p.title); a.href = '#';
      a.title = [p.desc, p.hint, (p.channels || []).join(', ')].filter(Boolean).join('\n');
      a.addEventListener('click', e => { e.preventDefault(); openTarget({ kind: 'preset', name: p.id, names: p.channels, xPath: p.filter, title: p.title }); });
      li.append(el('span', p.category ? p.category + ' › ' : '', 'dim'), a);
      if (p.requiresAdmin && !S.elevated) li.append(el('span', ' ' + t('web.adminOnly'), 'dim'));
      ul.append(li);
      pick.append(new Option(p.title, p.id));
    });
  }

  // Answers arrive with the store's member names, in whichever casing the host serializes them.
  const answerOf = a => ({
    id: field(a, 'id'), title: field(a, 'title'), folder: field(a, 'folder') || '', channels: field(a, 'channels') || [],
    xpath: field(a, 'xPath') || field(a, 'xpath') || a.XPath || '*', filter: field(a, 'filter'), columns: field(a, 'columns') || [],
    customColumns: field(a, 'customColumns'), range: field(a, 'range') || 'all',
  });

  function renderAnswers(answers) {
    S.answers = (answers || []).map(answerOf);
    const ul = $('answerList'), pick = $('scAnswer');
    ul.replaceChildren();
    pick.replaceChildren(new Option(t('web.noAnswer'), ''));
    S.answers.forEach(a => {
      const li = el('li'), link = el('a', (a.folder ? a.folder + ' / ' : '') + a.title); link.href = '#';
      link.title = a.channels.join(', ');
      link.addEventListener('click', e => { e.preventDefault(); openAnswer(a); });
      li.append(link, button(t('web.export'), () => exportAnswer(a.id)), button(t('web.delete'), () => deleteAnswer(a.id)));
      ul.append(li);
      pick.append(new Option(a.title, a.id));
    });
  }

  function openAnswer(a) {
    if (a.columns && a.columns.length) S.columns = a.columns.slice();
    if (a.filter && typeof a.filter === 'object') setFilterForm(a.filter);
    openTarget({ kind: 'answer', name: a.id, names: a.channels, xPath: a.xpath, filter: a.filter || null, title: a.title });
  }

  async function saveAnswer() {
    const tab = activeTab();
    const title = $('answerTitle').value.trim();
    const existing = S.answers.find(a => a.title === title);
    const r = await call('ui.saveAnswer', { answer: {
      id: existing ? existing.id : '', title, folder: $('answerFolder').value.trim(),
      channels: tab && tab.kind !== 'file' ? tab.targets : [], xpath: (S.openReq[S.active] || {}).xPath || '*',
      columns: S.columns, range: $('fRange').value, filter: filterFromForm(), customColumns: S.custom,
    } });
    if (problem(r)) return;
    renderAnswers(r.answers);
    say(f('web.answerSaved', { title }));
  }

  async function deleteAnswer(id) {
    const r = await call('ui.deleteAnswer', { id });
    if (!problem(r)) renderAnswers(r.answers);
  }

  async function exportAnswer(id) {
    const r = await call('ui.exportAnswer', { id });
    if (!problem(r) && r.exported) say(f('web.savedTo', { path: r.path }));
  }

  async function importAnswer() {
    const r = await call('ui.importAnswer');
    if (!problem(r) && r.imported) { renderAnswers(r.answers); say(t('web.imported')); }
  }

  // ── Tabs and opening ───────────────────────────────────────────────────
  const activeTab = () => S.tabs.find(x => x.id === S.active);

  function setTabs(tabs, active) {
    if (tabs) S.tabs = tabs;
    if (active !== undefined) S.active = active;
    const bar = $('tabs');
    bar.replaceChildren();
    S.tabs.forEach(tab => {
      const b = el('span', null, 'tab' + (tab.id === S.active ? ' on' : ''));
      const a = el('a', tab.title || (tab.targets || []).join(', ')); a.href = '#';
      a.title = (tab.machine ? tab.machine + ': ' : '') + (tab.targets || []).join(', ');
      a.addEventListener('click', e => { e.preventDefault(); activateTab(tab.id); });
      b.append(a, button('×', () => closeTab(tab.id)));
      bar.append(b);
    });
    const tab = activeTab();
    $('tabInfo').textContent = tab ? f('web.tabInfo', { count: tab.count, total: tab.total })
      + (tab.filtered ? ' · ' + t('web.filtered') : '') + (tab.live ? ' · ' + t('web.live') : '') : t('web.noTab');
    $('liveToggle').checked = !!(tab && tab.live);
  }

  function fromTabState(r) {
    setTabs(r.tabs, r.activeTab);
    if (r.indexComplete === false) $('tabInfo').textContent += ' · ' + t('web.indexingShort');
    S.offset = 0; S.sel = -1; S.checked.clear(); S.marks.clear();
    loadPage();
  }

  // Every open goes through here; the request is kept per tab so a workspace or a structured
  // filter can open it again.
  async function openTarget(req) {
    const body = Object.assign({ kind: 'channel', name: null, names: null, xPath: null, title: null, filter: null,
      newTab: $('openNewTab').checked, mixed: null, machine: null }, req);
    if (!body.name && body.names && body.names.length) body.name = body.names[0];
    const r = await call('ui.openTarget', body);
    if (r && r.failed && r.canFix) checkFilter();
    // A newer open of the same tab answers for it; this one is superseded and has no tabId.
    if (problem(r) || !r.tabId) return null;
    S.openReq[r.tabId] = Object.assign({}, body, { newTab: true });
    setTabs(r.tabs, r.tabId);
    S.offset = 0; S.sel = -1; S.checked.clear(); S.marks.clear();
    await loadPage();
    return r;
  }

  async function openFile() {
    const r = await call('ui.pickLogFile');
    if (r && r.path) openTarget({ kind: 'file', name: r.path, title: r.path.split(/[\\/]/).pop() });
  }

  function openChecked() {
    const picks = [...document.querySelectorAll('#tree input.pick:checked, #machines input.pick:checked')];
    if (!picks.length) { say(t('web.checkSome'), 'warn'); return; }
    const names = picks.map(p => p.value);
    const machine = picks[0].dataset.machine || null;
    openTarget({ kind: 'channel', name: names[0], names, title: machine ? null : names.join(' + '), machine });
  }

  function openMixed() {
    const mixed = $('mixedList').value.split('\n').map(s => s.trim()).filter(Boolean).map(s => {
      const m = /^(channel|file):(.*)$/i.exec(s);
      return m ? { kind: m[1].toLowerCase(), name: m[2].trim() } : { kind: /[\\/]|\.evtx?$/i.test(s) ? 'file' : 'channel', name: s };
    });
    if (mixed.length) openTarget({ kind: 'mixed', name: mixed[0].name, names: mixed.map(m => m.name), mixed, title: mixed.map(m => m.name.split(/[\\/]/).pop()).join(' + ') });
  }

  async function activateTab(id) {
    const r = await call('ui.activateTab', { id });
    if (r) fromTabState(r);
  }

  async function closeTab(id) {
    const r = await call('ui.closeTab', { id });
    if (!r) return;
    delete S.openReq[id];
    fromTabState(r);
  }

  // ── Rows ───────────────────────────────────────────────────────────────
  function pageInfo() {
    const to = Math.min(S.offset + S.rows.length, S.total);
    $('pageInfo').textContent = f('web.pageInfo', { from: S.total ? S.offset + 1 : 0, to, total: S.total + (S.totalFinal ? '' : '+') });
  }

  async function loadPage() {
    S.limit = Number($('pageSize').value) || 100;
    if (!activeTab()) { S.rows = []; S.total = 0; renderGrid(); pageInfo(); return; }
    const r = await call('ui.getWindow', { offset: Math.max(0, S.offset), limit: S.limit, withDescriptions: true });
    if (!r) return;
    S.offset = r.offset || 0; S.total = r.total || 0; S.totalFinal = r.totalIsFinal !== false;
    S.rows = r.rows || [];
    renderGrid();
    pageInfo();
  }

  // A colour rule's condition is "{Field}=value", "{Field}!=value" or "{Field}~text" over the
  // row's own fields (EventId, Level, Provider, Channel, Computer, User, Task, Description);
  // plain text means the description contains it. The first enabled rule that matches wins.
  const ROW_FIELD = { eventid: 'eventId', id: 'eventId', level: 'level', provider: 'provider', source: 'provider', channel: 'channel',
    computer: 'computer', user: 'user', task: 'task', description: 'description', recordid: 'recordId' };
  function ruleMatches(cond, r) {
    const m = /^\{(\w+)\}\s*(!=|=|~)\s*(.*)$/.exec(cond.trim());
    if (!m) return String(r.description || '').toLowerCase().includes(cond.trim().toLowerCase());
    const value = String(r[ROW_FIELD[m[1].toLowerCase()] || m[1]] ?? '').toLowerCase(), want = m[3].trim().toLowerCase();
    return m[2] === '~' ? value.includes(want) : (value === want) === (m[2] === '=');
  }

  function rowClass(r) {
    const cls = 'lvl' + r.level;
    const rule = S.colorRules.find(c => field(c, 'enabled') !== false && field(c, 'condition') && ruleMatches(field(c, 'condition'), r));
    return { cls, color: rule && field(rule, 'color') };
  }

  function renderGrid() {
    const cols = S.columns.length ? S.columns.filter(c => COLS[c]) : DEFAULT_COLS;
    const head = $('gridHead');
    head.replaceChildren(el('th', '✓'));
    cols.forEach(c => head.append(el('th', colTitle(c))));
    S.custom.forEach(c => head.append(el('th', c.title || c.id)));
    const body = $('gridBody');
    body.replaceChildren();
    S.rows.forEach(r => {
      const tr = el('tr');
      const look = rowClass(r);
      tr.className = look.cls + (r.id === S.sel ? ' sel' : '') + (S.marks.has(r.id) ? ' mark' : '') + (r.recovered ? ' rec' : '');
      if (look.color) tr.style.background = look.color;
      const td = el('td'), box = el('input'); box.type = 'checkbox'; box.checked = S.checked.has(r.id);
      box.addEventListener('click', e => { e.stopPropagation(); if (box.checked) S.checked.add(r.id); else S.checked.delete(r.id); });
      td.append(box); tr.append(td);
      cols.forEach(c => tr.append(el('td', COLS[c][1](r))));
      S.custom.forEach(c => tr.append(el('td', r.custom ? r.custom[c.id] : '')));
      tr.addEventListener('click', () => selectRow(r.id));
      body.append(tr);
    });
  }

  async function goToIndex(index) {
    if (index == null || index < 0) return;
    const offset = Math.floor(index / S.limit) * S.limit;
    if (offset !== S.offset || !S.rows.length) { S.offset = offset; await loadPage(); }
    selectRow(index);
  }

  async function selectRow(index) {
    S.sel = index;
    renderGrid();
    const r = await call('ui.getRow', { index });
    if (!r) return;
    if (!r.found) { $('detailBody').replaceChildren(el('p', t('web.rowGone'))); S.row = null; return; }
    S.row = r;
    renderDetail(r);
  }

  function kv(rows) {
    const table = el('table', null, 'kv');
    rows.filter(([, v]) => v !== null && v !== undefined && v !== '').forEach(([k, v]) => {
      const tr = el('tr'); tr.append(el('th', k), el('td', String(v))); table.append(tr);
    });
    return table;
  }

  function renderDetail(d) {
    const r = d.row;
    const parts = [kv([
      [t('col.time'), fmtTime(r.timeMs)], [t('col.level'), levelName(r.level)], [t('col.id'), r.eventId],
      [t('col.source'), r.provider], [t('col.channel'), r.channel], [t('col.computer'), d.computer],
      [t('col.user'), (r.user || '') + (r.userSid && r.userSid !== r.user ? ' (' + r.userSid + ')' : '')],
      [t('col.task'), r.task], [t('col.record'), r.recordId], [t('col.keywords'), d.keywords],
      [t('col.processId'), d.processId], [t('col.threadId'), d.threadId], [t('web.opcode'), d.opcode],
      [t('web.recovered'), r.recovered ? '✓' : ''],
    ]), el('pre', r.description || t('web.noDescription'), 'desc')];
    if (d.properties && d.properties.length) {
      const ol = el('ol', null, 'props');
      d.properties.forEach(p => ol.append(el('li', typeof p === 'object' ? JSON.stringify(p) : String(p))));
      parts.push(el('h4', t('col.eventData')), ol);
    }
    if (d.xml) {
      const x = el('details'); x.append(el('summary', t('col.xml')), el('pre', d.xml));
      parts.push(x);
    }
    $('detailBody').replaceChildren(...parts);
    $('referenceBody').replaceChildren(...(d.reference ? referenceView(d.reference) : []));
  }

  // The reference explanation: without a licence the full text and parameter meanings are null
  // and fullLocked is set.
  function referenceView(ref) {
    const out = [el('h4', (ref.title || '') + (ref.match ? ' (' + ref.match + ')' : ''))];
    if (ref.short) out.push(el('p', ref.short));
    if (ref.full) out.push(el('pre', ref.full, 'desc'));
    if (ref.fullLocked) { const p = el('p', t('web.fullLocked') + ' ', 'dim'); p.append(button(t('web.buy'), buy)); out.push(p); }
    if (ref.severity) out.push(el('p', t('web.severity') + ': ' + ref.severity));
    if (ref.parameters && ref.parameters.length) {
      const table = el('table', null, 'kv');
      ref.parameters.forEach(p => {
        const tr = el('tr');
        tr.append(el('td', p.index), el('td', p.name || ''), el('td', p.value == null ? '' : String(p.value)),
          el('td', [p.decodedTitle, p.decodedText, p.meaning].filter(Boolean).join(' · ')));
        table.append(tr);
      });
      out.push(table);
    }
    if (ref.alsoFrom && ref.alsoFrom.length) out.push(el('p', t('web.alsoFrom') + ': ' + ref.alsoFrom.map(a => a.provider + ' – ' + a.title).join('; '), 'dim'));
    if (ref.seeAlso && ref.seeAlso.length) out.push(el('p', t('web.seeAlso') + ': ' + [].concat(ref.seeAlso).join(', '), 'dim'));
    if (ref.tags && ref.tags.length) out.push(el('p', [].concat(ref.tags).join(' · '), 'dim'));
    return out;
  }

  async function lookupReference() {
    if (!S.row) { say(t('web.pickRow'), 'warn'); return; }
    const r = await call('ui.getReference', { where: 'reference', eventId: S.row.row.eventId, provider: S.row.row.provider });
    if (!r || problem(r)) return;
    if (!r.available) { $('referenceBody').replaceChildren(el('p', t('web.noReference'))); return; }
    const out = [el('h4', t('web.reference') + (r.match ? ' (' + r.match + ')' : ''))];
    (r.entries || []).forEach(e => out.push(...referenceView(Object.assign({ fullLocked: r.fullLocked }, e, { title: e.provider + ' ' + e.eventId + ': ' + (e.title || '') }))));
    if (!(r.entries || []).length) out.push(el('p', t('web.noReference')));
    $('referenceBody').replaceChildren(...out);
  }

  async function lookupOnline() {
    if (!S.row) { say(t('web.pickRow'), 'warn'); return; }
    const r = await call('ui.lookupOnline', { where: $('lookupWhere').value, eventId: S.row.row.eventId, provider: S.row.row.provider });
    if (r && !r.opened) say(r.error || t('web.failedNoText'), 'error');
  }

  async function copyText(text) {
    const r = await call('ui.copyText', { text });
    if (r && r.ok) say(f('web.copied', { n: r.length }));
    else if (r) say(r.error || t('web.nothingToCopy'), 'warn');
  }

  function rowText() {
    if (!S.row) return '';
    const r = S.row.row;
    return [fmtTime(r.timeMs), levelName(r.level), r.eventId, r.provider, r.channel, r.computer, r.user].join('\t') + '\n' + (r.description || '');
  }

  // ── Filter ─────────────────────────────────────────────────────────────
  const RANGE_MS = { last1h: 3600000, last24h: 86400000, last7d: 604800000, last30d: 2592000000 };
  const dateMs = id => ($(id).value ? new Date($(id).value).getTime() : null);

  // The filter bar as the FilterRequest record takes it; also what presets, answers and
  // workspaces store.
  function filterFromForm() {
    const levels = [...document.querySelectorAll('input[name=lvl]:checked')].map(x => Number(x.value));
    const excl = $('fExclLevels').checked;
    const range = $('fRange').value;
    return {
      levels: excl ? [] : levels, excludeLevels: excl ? levels : [],
      providers: list($('fProviders').value), excludeProviders: list($('fExProviders').value),
      computers: list($('fComputers').value), users: list($('fUsers').value),
      eventIds: $('fIds').value.trim(), range, lastMs: RANGE_MS[range] || null,
      fromUtc: dateMs('fFrom'), toUtc: dateMs('fTo'),
      text: $('fText').value, textIsRegex: $('fRegex').checked, textMatchCase: $('fCase').checked, textExclude: $('fTextExcl').checked,
      auditSuccess: $('fAuditOk').checked, auditFailure: $('fAuditFail').checked,
      data: $('fData').value.split('\n').map(s => s.split('=')).filter(p => p.length > 1 && p[0].trim())
        .map(p => ({ name: p[0].trim(), value: p.slice(1).join('=').trim() })),
    };
  }

  const localInput = ms => (ms == null ? '' : new Date(ms - new Date(ms).getTimezoneOffset() * 60000).toISOString().slice(0, 16));

  function setFilterForm(q) {
    const g = n => field(q, n);
    const levels = (g('levels') || []).concat(g('excludeLevels') || []);
    document.querySelectorAll('input[name=lvl]').forEach(x => { x.checked = levels.includes(Number(x.value)); });
    $('fExclLevels').checked = !!(g('excludeLevels') || []).length;
    $('fProviders').value = (g('providers') || []).join(', ');
    $('fExProviders').value = (g('excludeProviders') || []).join(', ');
    $('fComputers').value = (g('computers') || []).join(', ');
    $('fUsers').value = (g('users') || []).join(', ');
    $('fIds').value = g('eventIds') || '';
    $('fRange').value = g('range') || 'all';
    $('fFrom').value = localInput(g('fromUtc')); $('fTo').value = localInput(g('toUtc'));
    $('fText').value = g('text') || '';
    $('fRegex').checked = !!g('textIsRegex'); $('fCase').checked = !!g('textMatchCase'); $('fTextExcl').checked = !!g('textExclude');
    $('fAuditOk').checked = !!g('auditSuccess'); $('fAuditFail').checked = !!g('auditFailure');
    $('fData').value = (g('data') || []).map(d => field(d, 'name') + '=' + field(d, 'value')).join('\n');
  }

  // Conditions other than text go into the query itself (sources too: the host scans after
  // loading only for wildcards), so they need the log opened again; text alone is applied over
  // the loaded rows.
  function isStructured(q) {
    return q.levels.length || q.excludeLevels.length || q.eventIds || q.lastMs || q.fromUtc || q.toUtc
      || q.providers.length || q.excludeProviders.length
      || q.computers.length || q.users.length || q.auditSuccess || q.auditFailure || q.data.length;
  }

  let checkTimer = 0;
  async function checkFilter() {
    const r = await call('ui.checkFilter', filterFromForm());
    if (!r) return;
    document.querySelectorAll('#filterBar .bad').forEach(x => x.classList.remove('bad'));
    const box = $('filterFeedback');
    if (!r.ok) {
      box.textContent = r.error || t('web.filterBad');
      box.className = 'error';
      const bad = document.querySelector('#filterBar [name=' + (r.error2 || 'none') + ']');
      if (bad) bad.classList.add('bad');
      return;
    }
    box.className = r.matchesNothing ? 'warn' : '';
    box.textContent = (r.matchesNothing ? t('web.matchesNothing') + ' · ' : '')
      + (r.eventIds != null ? f('web.idCount', { n: r.eventIds }) + ' · ' : '') + (r.xpath || '');
  }

  async function applyFilter() {
    const q = filterFromForm();
    const tab = activeTab();
    if (!tab) { checkFilter(); say(t('web.noTab'), 'warn'); return; }
    const prev = S.openReq[S.active];
    if (prev && (isStructured(q) || prev.structured)) {
      // Opened again in the same tab, with the filter part of the query.
      const req = Object.assign({}, prev, { filter: q, newTab: false });
      const r = await openTarget(req);
      if (r) S.openReq[r.tabId].structured = !!isStructured(q);
      return;
    }
    const r = await call('ui.setFilter', q);
    if (!r) return;
    if (r.failed) { $('filterFeedback').textContent = r.error; $('filterFeedback').className = 'error'; checkFilter(); return; }
    if (r.cancelled || r.superseded) return;
    $('scanProgress').textContent = r.visible != null ? f('web.filterApplied', { visible: r.visible, total: r.total, ms: r.elapsedMs }) : '';
    S.offset = 0; S.sel = -1; S.marks.clear();
    const st = await call('ui.activateTab', { id: S.active });
    if (st) setTabs(st.tabs, st.activeTab);
    loadPage();
  }

  function clearFilter() {
    setFilterForm({});
    $('filterFeedback').textContent = '';
    applyFilter();
  }

  // ── Find and count ─────────────────────────────────────────────────────
  const findBody = from => ({ text: $('findText').value, isRegex: $('findRegex').checked, matchCase: $('findCase').checked, from, forward: true });

  async function find(forward) {
    if (!$('findText').value) return;
    const r = await call('ui.find', Object.assign(findBody(S.sel), { forward }));
    if (!r) return;
    if (r.bad) { $('findResult').textContent = r.error || t('web.filterBad'); return; }
    if (r.index < 0) { $('findResult').textContent = r.superseded || r.cancelled ? '' : t('web.notFound'); return; }
    $('findResult').textContent = (r.wrapped ? t('web.wrapped') + ' · ' : '') + f('web.foundAt', { n: r.index + 1, ms: r.elapsedMs });
    goToIndex(r.index);
  }

  async function countMatches() {
    if (!$('findText').value) return;
    const r = await call('ui.countMatches', findBody(0));
    if (!r) return;
    if (r.bad) { $('findResult').textContent = t('web.filterBad'); return; }
    S.marks = new Set(r.marks || []);
    $('findResult').textContent = f('web.countResult', { n: r.count, ms: r.elapsedMs || 0 });
    renderGrid();
  }

  // ── Histogram, sources, summary ────────────────────────────────────────
  async function histogram() {
    const r = await call('ui.getHistogram', { buckets: 120 });
    const box = $('histogram');
    box.replaceChildren();
    if (!r || !r.buckets) { $('histInfo').textContent = t('web.noRows'); return; }
    const max = Math.max(1, ...r.counts);
    const step = (r.endMs - r.startMs) / Math.max(1, r.buckets - 1);
    r.counts.forEach((c, i) => {
      const bar = el('div', null, 'bar');
      bar.style.height = Math.round(c / max * 100) + '%';
      bar.title = fmtTime(r.startMs + i * step) + ' · ' + c;
      bar.addEventListener('click', () => goToIndex(r.firsts[i]));
      box.append(bar);
    });
    $('histInfo').textContent = fmtTime(r.startMs) + ' – ' + fmtTime(r.endMs);
  }

  async function providers() {
    const r = await call('ui.getProviders');
    const ul = $('providerList');
    ul.replaceChildren();
    ((r && r.providers) || []).forEach(p => {
      const li = el('li'), a = el('a', p.name); a.href = '#';
      a.addEventListener('click', e => { e.preventDefault(); $('fProviders').value = list($('fProviders').value).concat(p.name).join(', '); checkFilter(); });
      li.append(a, el('span', ' ' + p.count, 'dim'));
      ul.append(li);
    });
  }

  async function summary() {
    const byColumn = $('sumColumn').value || null;
    const r = await call('ui.getSummary', { by: $('sumBy').value, top: Number($('sumTop').value) || 40, byColumn });
    if (!r || r.superseded || r.cancelled) return;
    const table = el('table', null, 'kv');
    const inZone = r.by === 'day' || r.by === 'hour';
    (r.items || []).forEach(it => {
      const tr = el('tr'), a = el('a', inZone ? fmtTime(it.value) : it.label || it.value); a.href = '#';
      a.addEventListener('click', e => { e.preventDefault(); goToIndex(it.first); });
      const td = el('td'); td.append(a);
      tr.append(td, el('td', it.count));
      table.append(tr);
    });
    $('summaryBody').replaceChildren(el('p', f('web.summaryInfo', { total: r.total || 0, distinct: r.distinct || 0, other: r.other || 0, ms: r.elapsedMs || 0 })), table);
  }

  // ── Filter presets ─────────────────────────────────────────────────────
  function renderFilterPresets(presets) {
    S.filterPresets = presets || [];
    const ul = $('fpList');
    ul.replaceChildren();
    S.filterPresets.forEach(p => {
      const li = el('li', p.name + ' ');
      li.append(button(t('web.apply'), () => { setFilterForm(p.filter || {}); applyFilter(); }),
        button(t('web.export'), () => exportFilterPreset(p)), button(t('web.delete'), () => deleteFilterPreset(p.name)));
      ul.append(li);
    });
  }

  async function getFilterPresets() {
    const r = await call('ui.getFilterPresets');
    if (r) renderFilterPresets(r.presets);
  }

  async function saveFilterPreset() {
    const r = await call('ui.saveFilterPreset', { name: $('fpName').value, filter: filterFromForm() });
    if (!problem(r)) { renderFilterPresets(r.presets); say(f('web.savedTo', { path: r.path })); }
  }

  async function deleteFilterPreset(name) {
    const r = await call('ui.deleteFilterPreset', { name });
    if (!problem(r)) renderFilterPresets(r.presets);
  }

  async function exportFilterPreset(p) {
    const r = await call('ui.exportFilterPreset', { name: p.name, filter: p.filter });
    if (r && r.ok && !problem(r) && r.path) say(f('web.savedTo', { path: r.path }));
  }

  async function importFilterPreset() {
    const r = await call('ui.importFilterPreset');
    if (!r || !r.ok || problem(r)) return;
    setFilterForm(r.preset.filter || {});
    $('fpName').value = r.preset.name;
    say(f('web.presetImported', { name: r.preset.name }));
  }

  // ── Export, print, snapshot ────────────────────────────────────────────
  function renderExportColumns() {
    const box = $('exColumns');
    box.replaceChildren();
    const on = S.columns.length ? S.columns : DEFAULT_COLS;
    EXPORT_COLS.forEach(c => {
      const l = el('label'), x = el('input'); x.type = 'checkbox'; x.value = c; x.checked = on.includes(c);
      l.append(x, ' ' + colTitle(c));
      box.append(l);
    });
    $('sqlBox').hidden = $('exFormat').value !== 'sql';
  }

  const exportColumns = () => [...document.querySelectorAll('#exColumns input:checked')].map(x => x.value);
  const scopeIndices = () => ($('exScope').value === 'selected' ? [...S.checked].sort((a, b) => a - b) : []);
  const sqlRequest = () => ({
    server: $('sqlServer').value, database: $('sqlDatabase').value, table: $('sqlTable').value, windowsAuth: $('sqlWinAuth').checked,
    user: $('sqlUser').value, password: $('sqlPassword').value, truncate: $('sqlTruncate').checked,
  });

  async function exportRows(confirmed) {
    const format = $('exFormat').value;
    const r = await call('ui.export', {
      format, columns: exportColumns(), scope: $('exScope').value, indices: scopeIndices(), subtitle: $('exSubtitle').value,
      path: null, confirmed: !!confirmed, sql: format === 'sql' ? sqlRequest() : null,
    });
    if (!r) return;
    if (r.needsConfirm) {
      if (window.confirm(f('web.confirmExport', { rows: r.rows, limit: r.limit }))) exportRows(true);
      return;
    }
    if (problem(r)) return;
    const parts = [r.path ? f('web.savedTo', { path: r.path }) : '', r.table ? f('web.sqlWritten', r) : '',
      r.rows != null ? f('web.rowsWritten', { n: r.rows }) : '', r.truncated ? t('web.truncated') : '',
      r.trial ? f('web.trialLimited', { n: r.limit }) : ''].filter(Boolean);
    $('exportResult').textContent = parts.join(' · ');
    if (r.trial) say(f('web.trialLimited', { n: r.limit }), 'warn', [[t('web.buy'), buy]]);
  }

  async function testSql() {
    const r = await call('ui.testSql', sqlRequest());
    if (r && !problem(r)) $('exportResult').textContent = r.message || (r.ok ? '✓' : '');
  }

  async function print(preview) {
    const r = await call('ui.print', { columns: exportColumns(), scope: $('exScope').value, indices: scopeIndices(), preview, subtitle: $('exSubtitle').value });
    if (!r || problem(r)) return;
    $('exportResult').textContent = f('web.rowsWritten', { n: r.rows }) + (r.trial ? ' · ' + f('web.trialLimited', { n: r.limit }) : '');
  }

  async function snapshot() {
    const indexes = scopeIndices();
    const r = await call('ui.saveSnapshot', { indexes: indexes.length ? indexes : null, withXml: $('snapXml').checked });
    if (r && !problem(r)) $('exportResult').textContent = f('web.snapshotSaved', { path: r.path, count: r.count, size: r.size });
  }

  // ── Log: properties, save, clear ───────────────────────────────────────
  const logTarget = backup => ({ channel: $('logChannel').value.trim() || null, backup: !!backup });

  async function logProperties() {
    const r = await call('ui.logProperties', logTarget(false));
    if (!r || problem(r)) return;
    $('logResult').replaceChildren(kv(Object.entries(r).filter(([k]) => k !== 'ok')
      .map(([k, v]) => [k, /At$/.test(k) && v ? fmtTime(v) : v])));
  }

  async function saveLogAs() {
    const r = await call('ui.saveLogAs', logTarget(false));
    if (r && !problem(r)) $('logResult').textContent = f('web.logSaved', { path: r.path, size: r.size, ms: r.ms });
  }

  async function clearLog() {
    const target = logTarget($('clearBackup').checked);
    if (!window.confirm(f('web.confirmClear', { name: target.channel || (activeTab() || {}).title || '' }))) return;
    const r = await call('ui.clearLog', target);
    if (!r || problem(r)) return;
    $('logResult').textContent = f('web.logCleared', { channel: r.channel }) + (r.backup ? ' · ' + f('web.savedTo', { path: r.backup }) : '');
    if (activeTab()) loadPage();
  }

  // ── Monitor ────────────────────────────────────────────────────────────
  function renderMonitor(m) {
    if (!m) return;
    S.rules = m.rules || [];
    $('monState').textContent = (m.running ? f('web.monitorRunning', { channels: (m.channels || []).join(', ') }) : t('web.monitorStopped'))
      + ' · ' + f('web.tripCount', { n: m.tripCount || 0 }) + (m.tray ? ' · ' + f('web.trayCount', { n: m.trayNotifications || 0 }) : '');
    const ul = $('ruleList');
    ul.replaceChildren();
    S.rules.forEach(r => {
      const li = el('li'), a = el('a', (r.enabled ? '' : '⏸ ') + r.name); a.href = '#';
      a.addEventListener('click', e => { e.preventDefault(); ruleToForm(r); });
      li.append(a, el('span', ' ' + (r.summary || ''), 'dim'));
      ul.append(li);
    });
    const trips = $('tripList');
    trips.replaceChildren();
    (m.journal || []).forEach(tr => trips.append(el('li', fmtTime(tr.whenUtc) + ' · ' + tr.ruleName + ' · ×' + tr.count
      + (tr.row ? ' · ' + tr.row.channel + ' ' + tr.row.eventId + ' ' + firstLine(tr.row.description) : ''))));
  }

  function ruleToForm(r) {
    $('ruId').value = r.id || ''; $('ruName').value = r.name || ''; $('ruEnabled').checked = r.enabled !== false;
    $('ruChannels').value = (r.channels || []).join(', '); $('ruProviders').value = (r.providers || []).join(', ');
    $('ruIds').value = r.eventIds || ''; $('ruLevels').value = (r.levels || []).join(', ');
    $('ruText').value = r.text || ''; $('ruRegex').checked = !!r.textIsRegex; $('ruCase').checked = !!r.textMatchCase;
    $('ruCount').value = r.thresholdCount || 0; $('ruMinutes').value = r.thresholdMinutes || 10;
    $('ruNotify').checked = r.notify !== false; $('ruSound').checked = r.sound !== false;
  }

  function ruleFromForm() {
    return {
      id: $('ruId').value, name: $('ruName').value, enabled: $('ruEnabled').checked,
      channels: list($('ruChannels').value), providers: list($('ruProviders').value), eventIds: $('ruIds').value,
      levels: ints($('ruLevels').value), text: $('ruText').value, textIsRegex: $('ruRegex').checked, textMatchCase: $('ruCase').checked,
      thresholdCount: Number($('ruCount').value) || 0, thresholdMinutes: Number($('ruMinutes').value) || 0,
      notify: $('ruNotify').checked, sound: $('ruSound').checked,
    };
  }

  // Rules are edited in the page and sent as a whole set; the host gives new rules their ids.
  const ruleWire = r => { const c = Object.assign({}, r); delete c.summary; return c; };

  function setRule() {
    const r = ruleFromForm();
    const i = r.id ? S.rules.findIndex(x => x.id === r.id) : -1;
    if (i >= 0) S.rules[i] = r; else S.rules.push(r);
    saveRules();
  }

  function deleteRule() {
    S.rules = S.rules.filter(x => x.id !== $('ruId').value);
    ruleToForm({});
    saveRules();
  }

  async function saveRules() {
    const r = await call('ui.saveRules', { rules: S.rules.map(ruleWire) });
    if (!r) return;
    if (problem(r)) { getRules(); return; }
    renderMonitor(r.state);
  }

  async function getRules() { renderMonitor(await call('ui.getRules')); }

  async function monitorCommand(command) {
    const r = await call(command);
    if (r && !problem(r)) renderMonitor(r);
  }

  // ── Live ───────────────────────────────────────────────────────────────
  async function setLive(on) {
    const r = await call('ui.setLive', { on });
    if (!r) return;
    $('liveToggle').checked = !!r.live;
    $('liveInfo').textContent = r.message || '';
    if (on && !r.live && r.message) say(r.message, 'warn');
    const st = await call('ui.activateTab', { id: S.active });
    if (st) setTabs(st.tabs, st.activeTab);
    S.offset = 0;
    loadPage();
  }

  // ── Remote machines and network scan ───────────────────────────────────
  function renderMachines() {
    const box = $('machines');
    box.replaceChildren();
    Object.entries(S.machines).forEach(([name, m]) => {
      const d = el('details'); d.open = true;
      const s = el('summary', name + (m.user ? ' (' + m.user + ', ' + m.auth + ')' : '') + ' · ' + f('web.channelCount', { n: m.channelCount }) + ' ');
      s.append(button(t('web.disconnect'), () => disconnect(name)));
      const ul = el('ul', null, 'tree');
      renderTree(ul, m.tree, name);
      d.append(s, ul);
      box.append(d);
    });
  }

  async function connect() {
    const r = await call('ui.connectMachine', { machine: $('rmMachine').value, domain: $('rmDomain').value, user: $('rmUser').value, password: $('rmPassword').value });
    if (!r || problem(r)) return;
    $('rmPassword').value = '';
    S.machines[r.machine] = r;
    renderMachines();
    say(f('web.connected', { machine: r.machine, n: r.channelCount }));
  }

  async function disconnect(machine) {
    const r = await call('ui.disconnectMachine', { machine });
    if (!r) return;
    const still = new Set((r.machines || []).map(m => m.machine));
    Object.keys(S.machines).forEach(k => { if (!still.has(k)) delete S.machines[k]; });
    renderMachines();
    setTabs(r.tabs, (r.tabs || []).some(x => x.id === S.active) ? S.active : ((r.tabs || []).find(x => x.active) || {}).id || 0);
    loadPage();
  }

  async function scanNetwork() {
    $('netHosts').replaceChildren();
    const r = await call('ui.scanNetwork', { subnet: $('nsSubnet').value.trim(), prefix: Number($('nsPrefix').value) || 24, from: $('nsFrom').value.trim(), to: $('nsTo').value.trim() });
    if (!r || problem(r) || !r.hosts) return;
    $('netProgress').textContent = f('web.netDone', { subnet: r.subnet, probed: r.probed, found: r.hosts.length, ms: r.elapsedMs });
    r.hosts.forEach(h => {
      const li = el('li'), a = el('a', (h.name || h.address) + ' ' + h.address); a.href = '#';
      a.addEventListener('click', e => { e.preventDefault(); $('rmMachine').value = h.target || h.address; });
      li.append(a, el('span', ' ' + [h.rpcOpen ? 'RPC' : '', h.smbOpen ? 'SMB' : '', h.replyMs != null ? h.replyMs + ' ms' : ''].filter(Boolean).join(' · '), 'dim'));
      $('netHosts').append(li);
    });
  }

  // ── Deep scan and drives ───────────────────────────────────────────────
  async function deepScan(path) {
    $('deepResult').textContent = t('web.deepScanning');
    const r = await call('ui.deepScan', { path: path || $('deepPath').value.trim() || null });
    $('deepResult').textContent = '';
    if (!r || problem(r) || !r.tabId) return;
    $('deepResult').replaceChildren(kv([[t('web.path'), r.path], [t('web.rows'), r.indexedRows], [t('web.chunks'), r.chunksFound],
      [t('web.badChunks'), r.badChunks], [t('web.dupes'), r.dupes], [t('web.bytes'), r.bytesScanned], [t('web.route'), r.route], ['ms', r.elapsedMs]]));
    if (r.trialLimited) say(f('web.trialLimited', { n: r.trialLimit }), 'warn', [[t('web.buy'), buy]]);
    if (r.suggestOldQuery) say(f('web.bigRecovery', { n: r.suggestOldQueryCap }), 'warn');
    // A recovered tab keeps no open request: its filters are applied over the recovered rows.
    setTabs(r.tabs, r.tabId);
    S.offset = 0; S.sel = -1;
    loadPage();
  }

  async function cancelDeepScan() {
    const r = await call('ui.cancelDeepScan');
    if (r) say(t(r.wasRunning ? 'web.cancelled' : 'web.nothingRunning'));
  }

  async function drives() {
    const r = await call('ui.listDrives');
    const ul = $('driveList');
    ul.replaceChildren();
    if (!r) return;
    if (!r.elevated) ul.append(el('li', t('web.drivesNeedAdmin'), 'warn'));
    (r.drives || []).forEach(d => {
      const li = el('li'), a = el('a', d.label); a.href = '#';
      a.addEventListener('click', e => { e.preventDefault(); $('deepPath').value = d.path; deepScan(d.path); });
      li.append(a);
      ul.append(li);
    });
  }

  // ── Workspaces ─────────────────────────────────────────────────────────
  async function saveWorkspace() {
    const tabs = S.tabs.map(x => S.openReq[x.id] || { kind: x.kind === 'file' ? 'file' : 'channel', name: (x.targets || [])[0], names: x.targets, title: x.title, machine: x.machine || null, newTab: true });
    const r = await call('ui.saveWorkspace', { name: null, activeIndex: Math.max(0, S.tabs.findIndex(x => x.id === S.active)), tabs, columns: S.columns, path: null });
    if (!problem(r) && r.path) say(f('web.wsSaved', { path: r.path, n: r.contexts }));
  }

  async function openWorkspace(path) {
    const r = await call('ui.openWorkspace', { name: null, activeIndex: 0, tabs: null, columns: null, path: path || null });
    if (!r || problem(r) || !r.tabs) return;
    if (r.columns && r.columns.length) S.columns = r.columns;
    const opened = [];
    for (const tab of r.tabs) {
      const o = await openTarget(Object.assign({}, tab, { newTab: true }));
      if (o) opened.push(o.tabId);
    }
    if (opened[r.activeIndex]) activateTab(opened[r.activeIndex]);
    say(f('web.wsOpened', { name: r.name, n: opened.length }));
  }

  // ── Schedules ──────────────────────────────────────────────────────────
  // A picked preset or answer sends its own logs, so the host sees when the task needs highest
  // privileges; columns go only when the reader chose them, so the preset's or answer's own stay.
  const scheduleRequest = () => {
    const picked = S.presets.find(p => p.id === $('scPreset').value) || S.answers.find(a => a.id === $('scAnswer').value);
    return {
      taskName: $('scName').value, kind: $('scKind').value, time: $('scTime').value, day: $('scDay').value,
      channels: picked ? picked.channels || [] : list($('scChannels').value), presetId: $('scPreset').value || null, xPath: $('scXPath').value || null,
      columns: S.columns, last: $('scLast').value || null, reportPath: $('scPath').value,
      format: $('scFormat').value, answerId: $('scAnswer').value || null,
    };
  };

  async function schedule(command) {
    const r = await call(command, scheduleRequest());
    if (!r || problem(r)) return;
    if (command === 'ui.previewSchedule') $('scResult').textContent = r.name + '\n' + r.command + (r.tooLong ? '\n' + t('web.tooLong') : '');
    else if (command === 'ui.createSchedule') $('scResult').textContent = f('web.scheduleCreated', { name: r.taskName }) + '\n' + r.command;
    else $('scResult').textContent = t('web.scheduleDeleted');
  }

  async function pickReportPath() {
    const r = await call('ui.pickReportPath', { format: $('scFormat').value });
    if (r && r.path) $('scPath').value = r.path;
  }

  // ── Settings, licence, file association ────────────────────────────────
  function applySettings(s) {
    if (!s) return;
    S.settings = s;
    S.columns = s.columns || [];
    S.custom = (s.customColumns || []).filter(c => field(c, 'id') && field(c, 'template'))
      .map(c => ({ id: field(c, 'id'), title: field(c, 'title'), template: field(c, 'template'), width: field(c, 'width') }));
    S.colorRules = s.colorRules || [];
    document.body.classList.toggle('dark', !!s.darkTheme);
    document.documentElement.style.fontSize = (s.uiScale || 100) + '%';
    document.documentElement.style.setProperty('--row', (s.rowHeight || 24) + 'px');
    $('stDark').checked = !!s.darkTheme; $('stScale').value = s.uiScale || 100; $('stRowHeight').value = String(s.rowHeight || 24);
    $('stShorten').checked = !!s.shortenNames; $('stStartup').value = s.startup || 'none'; $('stRange').value = s.defaultRange || 'all';
    $('stNotify').checked = !!s.alertNotify; $('stSound').checked = !!s.alertSound; $('stKeep').checked = !!s.keepWatching;
    $('stFolder').value = s.exportFolder || '';
    $('treeEmpty').checked = !!s.showEmptyLogs; $('treeAnalytic').checked = !!s.showAnalyticLogs;
    $('stCustom').value = S.custom.map(c => [c.id, c.title, c.template, c.width].join(' | ')).join('\n');
    $('stColors').value = S.colorRules.length ? JSON.stringify(S.colorRules) : '';
    if (s.sql) {
      const q = n => field(s.sql, n);
      $('sqlServer').value = q('server') || ''; $('sqlDatabase').value = q('database') || ''; $('sqlTable').value = q('table') || '';
      $('sqlWinAuth').checked = q('windowsAuth') !== false; $('sqlUser').value = q('user') || '';
      $('sqlPassword').value = q('password') || ''; $('sqlTruncate').checked = !!q('truncate');
    }
    const cols = $('stColumns');
    cols.replaceChildren(el('span', t('web.columns')));
    const on = S.columns.length ? S.columns : DEFAULT_COLS;
    Object.keys(COLS).forEach(c => {
      const l = el('label'), x = el('input'); x.type = 'checkbox'; x.value = c; x.checked = on.includes(c);
      l.append(x, ' ' + colTitle(c));
      cols.append(l);
    });
    const sc = $('sumColumn');
    sc.replaceChildren(new Option('', ''));
    S.custom.forEach(c => sc.append(new Option(c.title || c.id, c.id)));
    if (!$('fRange').dataset.touched) $('fRange').value = s.defaultRange || 'all';
    setTimeZone(s.timeZoneId);
    renderLicense(s.license);
    renderExportColumns();
  }

  function renderLicense(l) {
    if (!l) return;
    S.licensed = !!l.licensed;
    const text = l.licensed ? f('web.licensed', { email: l.email || '' })
      : l.blocked ? t('web.trialOver') : f('web.trialDays', { left: l.daysLeft, total: l.daysTotal });
    $('licenseState').textContent = text + ' · ' + l.state;
    $('licenseBadge').textContent = l.licensed ? '' : text;
    // Said when the licence state changes (at start, when a key is applied), not on each settings round trip.
    const changed = S.licenseState !== l.state;
    S.licenseState = l.state;
    if (changed && l.showNag && !l.licensed) say(text, 'warn', [[t('web.buy'), buy]]);
  }

  async function loadSettings() { applySettings(await call('ui.getSettings')); }

  async function saveSettings() {
    let colorRules;
    try { colorRules = $('stColors').value.trim() ? JSON.parse($('stColors').value) : []; }
    catch (e) { $('settingsResult').textContent = e.message; return; }
    const customColumns = $('stCustom').value.split('\n').map(s => s.split('|').map(x => x.trim())).filter(p => p[0])
      .map(p => ({ id: p[0].startsWith('custom:') ? p[0] : 'custom:' + p[0], title: p[1] || p[0], template: p[2] || '', width: Number(p[3]) || 0 }));
    const r = await call('ui.saveSettings', {
      darkTheme: $('stDark').checked, uiScale: Number($('stScale').value) || 100, showEmptyLogs: $('treeEmpty').checked,
      showAnalyticLogs: $('treeAnalytic').checked, columns: [...document.querySelectorAll('#stColumns input:checked')].map(x => x.value),
      colorRules, timeZoneId: $('stTimeZone').value, language: $('stLanguage').value, sql: sqlRequest(),
      startup: $('stStartup').value, rowHeight: Number($('stRowHeight').value), defaultRange: $('stRange').value,
      shortenNames: $('stShorten').checked, alertNotify: $('stNotify').checked, alertSound: $('stSound').checked,
      keepWatching: $('stKeep').checked, exportFolder: $('stFolder').value, customColumns,
    });
    if (!r || problem(r)) return;
    if (r.catalog) { catalog = r.catalog; translate(); }
    applySettings(r.settings);
    renderGrid();
    $('settingsResult').textContent = f('web.savedTo', { path: r.file });
  }

  async function timeZones() {
    const r = await call('ui.getTimeZones');
    if (!r) return;
    S.zones = r.zones || [];
    const sel = $('stTimeZone');
    sel.replaceChildren(new Option(f('web.systemZone', { id: r.localId || '' }), ''));
    S.zones.forEach(z => sel.append(new Option(z.displayName || z.id, z.id)));
    sel.value = r.selectedId || '';
    setTimeZone(r.selectedId);
    renderGrid();
  }

  async function applyKey() {
    const r = await call('ui.applyKey', { key: $('lkKey').value.trim(), email: $('lkEmail').value.trim() });
    if (!r) return;
    // An accepted key whose settings file could not be written comes back ok with an error.
    const refused = r.failed || r.ok === false;
    $('keyResult').textContent = r.error || t(refused ? 'web.keyRefused' : 'web.keyAccepted');
    if (!refused) applySettings(r.settings);
  }

  async function buy() {
    const r = await call('ui.openBuyPage');
    if (r && !r.opened) say(r.error || t('web.failedNoText'), 'error');
  }

  async function association(associate) {
    const r = await call('ui.fileAssociation', { associate });
    if (!r || problem(r)) return;
    $('assocState').textContent = t(r.isAssociated ? 'web.associated' : 'web.notAssociated');
  }

  async function pickFolder() {
    const r = await call('ui.pickFolder');
    if (r && !r.cancelled) $('stFolder').value = r.path;
  }

  async function restartElevated() {
    const r = await call('ui.restartElevated');
    if (r && !r.restarted) say(r.error || t('web.failedNoText'), 'error');
  }

  async function exitApp() { await call('ui.exitApp'); }

  // ── Start ──────────────────────────────────────────────────────────────
  async function boot() {
    const b = await call('ui.getBootstrap');
    if (!b) return;
    catalog = b.catalog || {};
    translate();
    $('version').textContent = b.buildStamp || b.appVersion || '';
    S.elevated = !!b.isElevated;
    S.recovery = !!b.recoveryAvailable;
    $('elevated').textContent = S.elevated ? t('web.elevated') : '';
    $('btnRestart').hidden = S.elevated;
    $('lkKey').placeholder = b.licensePrefix || '';
    applySettings(b.settings);
    renderTree($('tree'), b.tree);
    renderPresets(b.presets);
    renderAnswers(b.answers);
    renderMonitor(b.monitor);
    const langs = $('stLanguage');
    langs.replaceChildren(new Option(t('web.systemLanguage'), ''));
    (b.languages || []).forEach(l => langs.append(new Option(l, l)));
    langs.value = (b.settings && b.settings.language) || '';
    setTabs([], 0);
    pageInfo();
    await timeZones();
    if (b.startupPath) openTarget({ kind: 'file', name: b.startupPath, title: b.startupPath.split(/[\\/]/).pop(), newTab: true });
    else if (b.settings && b.settings.startup === 'workspace' && b.settings.lastWorkspace) openWorkspace(b.settings.lastWorkspace);
  }

  const on = (id, ev, fn) => $(id).addEventListener(ev, fn);
  const click = (id, fn) => on(id, 'click', () => fn());
  const whenOpened = (id, fn) => on(id, 'toggle', () => { if ($(id).open) fn(); });

  function wire() {
    click('btnOpenFile', openFile);
    click('btnOpenFileDeep', () => deepScan(null));
    click('btnWsOpen', () => openWorkspace(null));
    click('btnWsSave', saveWorkspace);
    click('btnRestart', restartElevated);
    click('btnExit', exitApp);
    click('btnRefreshTree', () => refreshTree(false));
    click('btnRescanTree', () => refreshTree(true));
    on('treeEmpty', 'change', () => refreshTree(false));
    on('treeAnalytic', 'change', () => refreshTree(false));
    click('btnOpenChecked', openChecked);
    click('btnOpenMixed', openMixed);
    click('btnAnswerImport', importAnswer);
    click('btnAnswerSave', saveAnswer);
    click('btnConnect', connect);
    click('btnNetScan', scanNetwork);
    document.querySelectorAll('#filterBar input, #filterBar textarea, #filterBar select').forEach(x =>
      x.addEventListener('input', () => { clearTimeout(checkTimer); checkTimer = setTimeout(checkFilter, 400); }));
    on('fRange', 'change', () => { $('fRange').dataset.touched = '1'; });
    click('btnCheckFilter', checkFilter);
    click('btnApplyFilter', applyFilter);
    click('btnClearFilter', clearFilter);
    click('btnFindNext', () => find(true));
    click('btnFindPrev', () => find(false));
    on('findText', 'keydown', e => { if (e.key === 'Enter') find(!e.shiftKey); });
    click('btnCount', countMatches);
    on('liveToggle', 'change', () => setLive($('liveToggle').checked));
    click('btnFirst', () => { S.offset = 0; loadPage(); });
    click('btnPrev', () => { S.offset = Math.max(0, S.offset - S.limit); loadPage(); });
    click('btnNext', () => { if (S.offset + S.limit < S.total || !S.totalFinal) { S.offset += S.limit; loadPage(); } });
    click('btnLast', () => { S.offset = Math.max(0, Math.floor((S.total - 1) / S.limit) * S.limit); loadPage(); });
    on('pageSize', 'change', () => { S.offset = 0; loadPage(); });
    click('btnReload', loadPage);
    click('btnCopyRow', () => copyText(rowText()));
    click('btnCopyXml', () => copyText(S.row ? S.row.xml : ''));
    click('btnLookupOnline', lookupOnline);
    click('btnReference', lookupReference);
    click('btnAddIdFilter', () => { if (S.row) { $('fIds').value = String(S.row.row.eventId); checkFilter(); } });
    click('btnHistogram', histogram);
    whenOpened('dHistogram', histogram);
    click('btnProviders', providers);
    whenOpened('dProviders', providers);
    click('btnSummary', summary);
    click('btnFpRefresh', getFilterPresets);
    whenOpened('dFilterPresets', getFilterPresets);
    click('btnFpSave', saveFilterPreset);
    click('btnFpImport', importFilterPreset);
    on('exFormat', 'change', renderExportColumns);
    click('btnExport', () => exportRows(false));
    click('btnTestSql', testSql);
    click('btnPrint', () => print(false));
    click('btnPreview', () => print(true));
    click('btnSnapshot', snapshot);
    click('btnLogProps', logProperties);
    click('btnSaveLog', saveLogAs);
    click('btnClearLog', clearLog);
    click('btnMonRefresh', getRules);
    whenOpened('dMonitor', getRules);
    click('btnMonStart', () => monitorCommand('ui.startMonitor'));
    click('btnMonStop', () => monitorCommand('ui.stopMonitor'));
    click('btnMonClear', () => monitorCommand('ui.clearTrips'));
    click('btnRuleSet', setRule);
    click('btnRuleDel', deleteRule);
    click('btnRulesSave', saveRules);
    click('btnDeepScan', () => deepScan(null));
    click('btnDeepCancel', cancelDeepScan);
    click('btnDrives', drives);
    click('btnScPreview', () => schedule('ui.previewSchedule'));
    click('btnScCreate', () => schedule('ui.createSchedule'));
    click('btnScDelete', () => schedule('ui.deleteSchedule'));
    click('btnScPath', pickReportPath);
    click('btnSettingsSave', saveSettings);
    click('btnSettingsReload', loadSettings);
    click('btnTimeZones', timeZones);
    whenOpened('dSettings', () => association(null));
    click('btnPickFolder', pickFolder);
    click('btnApplyKey', applyKey);
    click('btnBuy', buy);
    click('btnAssocQuery', () => association(null));
    click('btnAssocOn', () => association(true));
    click('btnAssocOff', () => association(false));
  }

  window.addEventListener('error', e => say(String(e.message), 'error'));
  wire();
  if (wv) wv.addEventListener('message', onMessage);
  else say(t('web.noHost'), 'error');
  boot();
})();
