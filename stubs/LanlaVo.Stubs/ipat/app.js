// Stand-in for the IPAT betting app (pw_890_i.cgi), used for running and testing the program; not the real service.
// One page with hash routes: #!/ (menu), #!/bet/basic (entry), #!/bet/list (cart),
// #!/win5/home, #!/win5/all, #!/win5/list. The ng-* / vm.* names are plain attributes that the
// program's automation looks for; this script wires them by hand. Purchases go to POST /stub/ipat/purchase.
'use strict';

const S = {
  user: '', limit: 0, date: '', venues: [], win5: [], renderNo: 0,
  vi: 0, rno: 0, type: '単勝', method: '通常', rep: false, unit: '1', cart: [],
  w5: [[], [], [], [], []], w5unit: '1', w5list: [], busy: false
};
const TYPES = ['単勝', '複勝', '枠連', '馬連', 'ワイド', '馬単', '３連複', '３連単'];
const PAIR = ['通常', 'ボックス', 'フォーメーション', 'ながし'];
const METHODS = {
  '単勝': [], '複勝': [], '枠連': PAIR, '馬連': PAIR, 'ワイド': PAIR,
  '馬単': ['通常', 'ボックス', 'フォーメーション', '１着ながし', '２着ながし'],
  '３連複': ['通常', 'ボックス', 'フォーメーション', '軸１頭ながし', '軸２頭ながし'],
  '３連単': ['通常', 'ボックス', 'フォーメーション', '１着ながし', '２着ながし', '３着ながし',
            '１・２着ながし', '１・３着ながし', '２・３着ながし']
};
const V = document.getElementById('view');
const $ = (sel, root) => (root || document).querySelector(sel);
const esc = s => String(s).replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
const yen = n => String(n).replace(/\B(?=(\d{3})+(?!\d))/g, ',');
const ordered = t => t === '馬単' || t === '３連単';
const frames = t => t === '枠連';

// ---------- combinations (as the site counts them) ----------
function pairs(a, b, same) {
  const out = [];
  for (const x of a) for (const y of b) {
    if (x === y && !same) continue;
    const k = Math.min(x, y) + '-' + Math.max(x, y);
    if (!out.includes(k)) out.push(k);
  }
  return out;
}
function ord2(a, b) {
  const out = [];
  for (const x of a) for (const y of b) if (x !== y && !out.includes(x + '-' + y)) out.push(x + '-' + y);
  return out;
}
function trios(a, b, c) {
  const out = [];
  for (const x of a) for (const y of b) for (const z of c) {
    if (x === y || y === z || x === z) continue;
    const k = [x, y, z].sort((p, q) => p - q).join('-');
    if (!out.includes(k)) out.push(k);
  }
  return out;
}
function ord3(a, b, c) {
  const out = [];
  for (const x of a) for (const y of b) for (const z of c) {
    if (x === y || y === z || x === z) continue;
    const k = x + '-' + y + '-' + z;
    if (!out.includes(k)) out.push(k);
  }
  return out;
}
function expand(t, m, cols, rep) {
  const [a = [], b = [], c = []] = cols;
  switch (m) {
    case '通常':
      if (t === '単勝' || t === '複勝') return a.map(String);
      if (t === '馬単') return a.length === 1 && b.length === 1 ? ord2(a, b) : [];
      if (t === '３連単') return a.length === 1 && b.length === 1 && c.length === 1 ? ord3(a, b, c) : [];
      if (t === '３連複') return a.length === 3 ? trios([a[0]], [a[1]], [a[2]]) : [];
      if (frames(t) && rep) return a.length === 1 ? [a[0] + '-' + a[0]] : [];
      return a.length === 2 ? pairs([a[0]], [a[1]], false) : [];
    case 'ボックス':
      if (t === '馬単') return ord2(a, a);
      if (t === '３連単') return ord3(a, a, a);
      return t === '３連複' ? trios(a, a, a) : pairs(a, a, false);
    case 'フォーメーション':
      if (t === '３連単') return ord3(a, b, c);
      if (t === '３連複') return trios(a, b, c);
      return t === '馬単' ? ord2(a, b) : pairs(a, b, frames(t));
    case 'ながし': return a.length === 1 ? pairs(a, b, frames(t)) : [];
    case '１着ながし': return a.length !== 1 ? [] : t === '馬単' ? ord2(a, b) : ord3(a, b, b);
    case '２着ながし': return a.length !== 1 ? [] : t === '馬単' ? ord2(b, a) : ord3(b, a, b);
    case '３着ながし': return a.length === 1 ? ord3(b, b, a) : [];
    case '１・２着ながし': return a.length === 1 && b.length === 1 ? ord3(a, b, c) : [];
    case '１・３着ながし': return a.length === 1 && b.length === 1 ? ord3(a, c, b) : [];
    case '２・３着ながし': return a.length === 1 && b.length === 1 ? ord3(c, a, b) : [];
    case '軸１頭ながし': return a.length === 1 ? trios(a, b, b) : [];
    case '軸２頭ながし': return a.length === 2 ? trios([a[0]], [a[1]], b) : [];
  }
  return [];
}
// Column headings of the entry table for a type and method.
function colHeads(t, m) {
  const one = frames(t) ? '枠番' : '馬番';
  if (m === 'ボックス') return [one];
  if (m === '通常') return t === '馬単' ? ['1着', '2着'] : t === '３連単' ? ['1着', '2着', '3着'] : [one];
  if (m === 'フォーメーション') {
    if (t.startsWith('３')) return ordered(t) ? ['1着', '2着', '3着'] : ['1頭目', '2頭目', '3頭目'];
    return ordered(t) ? ['1着', '2着'] : ['1頭目', '2頭目'];
  }
  const three = { '１・２着ながし': ['軸(1着)', '軸(2着)', '相手'], '１・３着ながし': ['軸(1着)', '軸(3着)', '相手'],
                  '２・３着ながし': ['軸(2着)', '軸(3着)', '相手'] };
  return three[m] || ['軸', '相手'];
}
// One column: no{N} / frameNo{W}; several: horse{col}_no{N} / horse{col}_frameNo{W}.
function inputId(t, nCols, col, no) {
  if (nCols === 1) return (frames(t) ? 'frameNo' : 'no') + no;
  return 'horse' + col + (frames(t) ? '_frameNo' : '_no') + no;
}

// ---------- state, routes, dialogs ----------
async function api(url, body) {
  const r = await fetch(url, body === undefined ? { cache: 'no-store' }
    : { method: 'POST', headers: { 'Content-Type': 'application/json' }, body: JSON.stringify(body) });
  if (r.status === 401) { location.href = '/'; throw new Error('not logged in'); }
  return r.json();
}
async function loadState() {
  const s = await api('/stub/ipat/state');
  Object.assign(S, { user: s.user, limit: s.limit, date: s.date, venues: s.venues, win5: s.win5 });
  $('#user').textContent = 'ログイン中: ' + s.user;
}
const route = () => location.hash.replace(/^#!?/, '') || '/';
function go(hash) { if (location.hash === hash) render(); else location.hash = hash; }
let shownHash = null;
function render() {
  shownHash = location.hash;
  closeDialogs();
  S.renderNo++;
  const r = route();
  if (r === '/bet/basic') return viewBet();
  if (r === '/bet/list') return viewCart();
  if (r === '/win5/home') return viewWin5Home();
  if (r === '/win5/all') return viewWin5All();
  if (r === '/win5/list') return viewWin5List();
  return viewHome();
}
function showModal(html) {
  closeDialogs();
  const d = document.createElement('div');
  d.className = 'modal';
  d.setAttribute('role', 'dialog');
  d.innerHTML = '<div class="modal-dialog">' + html + '</div>';
  document.body.appendChild(d);
}
function showErrorWindow(text, buttons) {
  closeDialogs();
  const d = $('error-window .dialog');
  $('.dialog-body-contents', d).textContent = text;
  $('.dialog-footer', d).innerHTML = buttons.map((b, i) => `<button type="button" data-i="${i}">${esc(b[0])}</button>`).join('');
  d.actions = buttons.map(b => b[1]);
  d.classList.remove('ng-hide');
}
function closeDialogs() {
  document.querySelectorAll('.modal').forEach(m => m.remove());
  const d = $('error-window .dialog');
  d.classList.add('ng-hide');
  $('.dialog-body-contents', d).textContent = '';
  $('.dialog-footer', d).innerHTML = '';
}
const race = () => S.venues[S.vi].races.find(r => r.no === S.rno);
const raceOf = leg => S.venues.find(v => v.name === leg.venue).races.find(r => r.no === leg.raceNo);
const itemYen = it => it.combos.length * it.unit * 100;
const cartTotal = () => S.cart.reduce((s, it) => s + itemYen(it), 0);
const w5Points = legs => legs.reduce((p, l) => p * l.length, 1);
const w5Total = () => S.w5list.reduce((s, e) => s + w5Points(e.legs) * e.unit * 100, 0);
const unitOf = s => /^\s*\d{1,5}\s*$/.test(s || '') ? parseInt(s, 10) : 0;

// ---------- menu ----------
async function viewHome() {
  const no = S.renderNo;
  V.innerHTML = '';
  try { await loadState(); } catch (e) { return; }
  if (no !== S.renderNo) return;
  V.innerHTML = `<main class="ipat-home"><h1>投票メニュー</h1>
    <table class="account"><tr><td>購入限度額</td><td>${yen(S.limit)}円</td></tr></table>
    <div class="menus">
      <button type="button" ng-click="vm.goBetBasic()"><img src="/2017/img/bet-menu-normal.svg" width="120" height="60" alt=""><span>通常投票</span></button>
      <button type="button" ng-click="vm.goWin5()"><img src="/2017/img/bet-menu-win5.svg" width="120" height="60" alt=""><span>WIN5</span></button>
    </div><p>${esc(S.date)} 発売分</p></main>`;
  if (S.cart.length || S.w5list.length) {
    showModal(`<div class="modal-body">購入予定リストの内容をすべて破棄して投票メニューに戻ります。よろしいですか？</div>
      <div class="modal-footer"><button type="button" ng-click="vm.close()">キャンセル</button>
      <button type="button" class="btn-ok" ng-click="vm.discard()">OK</button></div>`);
  }
}

// ---------- bet entry ----------
function viewBet() {
  if (!S.venues.length) { V.innerHTML = '<main class="ipat-bet-basic"><p>発売中のレースはありません。</p></main>'; return; }
  S.vi = Math.min(S.vi, S.venues.length - 1);
  const v = S.venues[S.vi];
  if (!v.races.some(r => r.no === S.rno)) S.rno = (v.races.find(r => r.sale === '発売中') || v.races[0]).no;
  const methods = METHODS[S.type];
  if (!methods.includes(S.method)) S.method = '通常';
  const opt = (value, text, on) => `<option value="${esc(value)}"${on ? ' selected' : ''}>${esc(text)}</option>`;
  V.innerHTML = `<main class="ipat-bet-basic"><h2>馬券の入力</h2>
    <div class="bet-head">
      <label>競馬場 <select id="bet-basic-place">${S.venues.map((x, i) => opt(i, x.name, i === S.vi)).join('')}</select></label>
      <label>レース <select id="bet-basic-race">${v.races.map(r => opt(r.no, r.no + 'R ' + r.time + (r.sale === '発売中' ? '' : '（' + r.sale + '）'), r.no === S.rno)).join('')}</select></label>
      <label>式別 <select id="bet-basic-type">${TYPES.map(t => opt(t, t, t === S.type)).join('')}</select></label>
      ${methods.length ? `<label>方式 <select id="bet-basic-method">${methods.map(m => opt(m, m, m === S.method)).join('')}</select></label>` : ''}
    </div>
    <div id="racecard-box"></div>
    <div class="bet-foot"><span id="bet-points">0点</span>
      <label id="select-list-amount-unit" for="bet-unit">金額</label>
      <input type="text" id="bet-unit" ng-model="vm.nUnit" aria-labelledby="select-list-amount-unit" size="5" value="${esc(S.unit)}">×100円
      <button type="button" ng-click="vm.onClear()">クリア</button>
      <button type="button" class="btn-set" ng-click="vm.onSet()" disabled>セット</button></div>
    <div class="actions"><button type="button" ng-click="vm.openBetList()"><img src="/2017/img/icon-bet-list.svg" width="40" height="20" alt="">
      購入予定リスト（<span id="cart-count">${S.cart.length}</span>件）</button></div>
    <div id="bet-msg"></div></main>`;
  renderCard();
}
function renderCard() {
  const r = race(), t = S.type, heads = colHeads(t, S.method), n = heads.length;
  const cells = (no, off, run) => heads.map((_, i) => {
    const id = inputId(t, n, i + 1, no);
    return `<td class="select"><input type="checkbox" id="${id}" data-col="${i + 1}" data-no="${no}"${off ? ' disabled' : ''}>` +
           `<label for="${id}"><span class="check"></span></label></td>`;
  }).join('');
  let rows = '', repOk = false;
  if (frames(t)) {
    for (let w = 1; w <= 8; w++) {
      const hs = r.horses.filter(h => h.waku === w);
      if (!hs.length) continue;
      const run = hs.filter(h => !h.scratched).length;
      if (run >= 2) repOk = true;
      rows += `<tr ng-repeat="frame in vm.oaRacecardFrames"><td class="frame-no"><span>${w}</span></td><td>` +
        hs.map(h => esc(h.no + ' ' + h.name) + (h.scratched ? '（取消）' : '')).join('<br>') + '</td>' +
        cells(w, run === 0 || (S.rep && run < 2)) + '</tr>';
    }
  } else {
    for (const h of r.horses) {
      rows += `<tr ng-repeat="horse in vm.oaRacecard"${h.scratched ? ' class="scratched"' : ''}><td class="waku"><span>${h.waku}</span></td>` +
        `<td class="racer-no"><span>${h.no}</span></td><td class="racer-name">${esc(h.name)}${h.scratched ? '（取消）' : ''}</td>` +
        cells(h.no, h.scratched) + '</tr>';
    }
  }
  const rep = frames(t) && S.method === '通常'
    ? `<button type="button" class="btn-repdigit${S.rep ? ' on-small' : ''}" ng-click="vm.selectedRepdigit()"${repOk ? '' : ' disabled'}>ゾロ目</button>` : '';
  $('#racecard-box').innerHTML = `<div class="race-name">${esc(S.venues[S.vi].name)} ${r.no}R ${esc(r.time)} ${esc(r.name)} [${esc(r.sale)}]</div>${rep}
    <table class="racecard"><thead><tr>${frames(t) ? '<th>枠</th><th>馬</th>' : '<th>枠</th><th>馬番</th><th>馬名</th>'}
    ${heads.map(h => `<th>${esc(h)}</th>`).join('')}</tr></thead><tbody>${rows}</tbody></table>`;
  refresh();
}
// The current selection's combinations; a same-bracket 枠連 pair needs two runners in that bracket.
function combosNow() {
  const runners = w => race().horses.filter(h => h.waku === w && !h.scratched).length;
  return expand(S.type, S.method, readCols(), S.rep).filter(k => {
    const [x, y] = k.split('-');
    return !frames(S.type) || x !== y || runners(+x) >= 2;
  });
}
function readCols() {
  const cols = colHeads(S.type, S.method).map(() => []);
  document.querySelectorAll('#racecard-box input[type=checkbox]').forEach(x => {
    if (x.checked && !x.disabled) cols[x.dataset.col - 1].push(+x.dataset.no);
  });
  return cols.map(c => c.sort((p, q) => p - q));
}
function refresh() {
  const set = $('button[ng-click="vm.onSet()"]');
  if (set) {
    const combos = combosNow();
    $('#bet-points').textContent = combos.length + '点';
    set.disabled = !(combos.length > 0 && unitOf($('#bet-unit').value) > 0);
  }
  const w5set = $('button[ng-click="vm.setBetList()"]');
  if (w5set) {
    const pts = w5Points(S.w5), u = unitOf($('#win5-all-amount').value);
    $('#win5-points').textContent = `${pts}点 ${yen(pts * u * 100)}円`;
    w5set.disabled = !(pts > 0 && u > 0);
  }
  const buy = $('button[ng-click="vm.clickPurchase()"]'), total = $('input[ng-model="vm.cAmountTotal"]');
  if (buy && total) {
    const want = route() === '/win5/list' ? w5Total() : cartTotal();
    const v = total.value.replace(/[,\s]/g, '');
    buy.disabled = !(want > 0 && /^\d+$/.test(v) && +v === want);
  }
}
function setSelection() {
  const cols = readCols(), combos = combosNow(), unit = unitOf($('#bet-unit').value);
  if (!combos.length || !unit) return;
  const r = race();
  S.cart.push({ venue: S.venues[S.vi].name, raceNo: r.no, type: S.type, method: S.method, cols, combos, unit });
  $('#cart-count').textContent = S.cart.length;
  $('#bet-msg').textContent = `購入予定リストに追加しました（${S.cart.length}件）`;
  S.rep = false;
  renderCard();
}

// ---------- cart ----------
function viewCart() {
  const list = S.cart.map((it, i) => `<tr><td>${esc(it.venue)}</td><td>${it.raceNo}R</td><td>${esc(it.type)}</td>
      <td>${esc(it.method)}</td><td class="combos">${esc(it.combos.slice(0, 30).join(' ') + (it.combos.length > 30 ? ' …' : ''))}</td>
      <td>${it.combos.length}点</td><td>${yen(it.unit * 100)}円</td><td>${yen(itemYen(it))}円</td>
      <td><button type="button" ng-click="vm.onDelete()" data-i="${i}">削除</button></td></tr>`).join('');
  V.innerHTML = `<main class="ipat-bet-list"><h2>購入予定リスト</h2>
    <table class="bet-list"><thead><tr><th>競馬場</th><th>レース</th><th>式別</th><th>方式</th><th>組番</th><th>点数</th>
      <th>1点</th><th>金額</th><th></th></tr></thead>
      <tbody>${list || '<tr><td colspan="9">購入予定はありません。</td></tr>'}</tbody></table>
    <div class="total">合計 <span class="number" ng-bind="vm.getCalcTotalAmount() | number">${yen(cartTotal())}</span>円</div>
    <div class="total-input"><label id="cart-amount-total-unit">合計金額の入力</label>
      <input type="text" ng-model="vm.cAmountTotal" aria-labelledby="cart-amount-total-unit" size="10">円</div>
    <div class="actions"><button type="button" ng-click="vm.backToBet()">入力に戻る</button>
      <button type="button" class="btn btn-lg btn-primary" ng-click="vm.clickPurchase()" disabled>購入する</button></div></main>`;
}
async function buyCart() {
  if (S.busy) return;
  S.busy = true;
  const total = cartTotal();
  let res;
  try {
    res = await api('/stub/ipat/purchase', { kind: 'normal', total, items: S.cart.map(it =>
      ({ venue: it.venue, raceNo: it.raceNo, type: it.type, method: it.method, combos: it.combos, unit: it.unit })) });
  } catch (e) { res = { ok: false, message: 'エラー: 通信できませんでした。' }; }
  S.busy = false;
  if (res.ok) {
    S.cart = [];
    S.limit = res.limit;
    showModal(`<div class="modal-header">投票結果</div><div class="modal-body"><p>投票を受け付けました。</p>
      <p>受付番号: ${esc(res.receiptNo)}</p><p>合計 ${yen(res.total)}円</p></div>
      <div class="modal-footer"><button type="button" class="btn btn-success" ng-click="vm.continueBet()">続けて投票する</button></div>`);
  } else {
    showModal(`<div class="modal-header">投票できませんでした</div><div class="modal-body">${esc(res.message)}</div>
      <div class="modal-footer"><button type="button" ng-click="vm.close()">閉じる</button></div>`);
  }
}

// ---------- WIN5 ----------
function viewWin5Home() {
  const ok = S.win5.length === 5;
  V.innerHTML = `<main class="ipat-win5-home"><h2>WIN5</h2>${ok ? '' : '<p>本日の WIN5 の発売はありません。</p>'}
    <div class="menu-content">${ok ? S.win5.map(l => `<div class="menu">
      <div class="race"><span class="leg">${l.leg}レース目</span> <span class="title">${esc(l.venue)}${l.raceNo}R</span> <span class="name">${esc(l.name)}</span></div>
      <div class="race-info"><div class="race-info-heading">発走時刻</div><div class="race-info-body">${esc(l.time)}</div></div>
      <div class="race-info"><div class="race-info-heading">出走頭数</div><div class="race-info-body">${raceOf(l).horses.filter(h => !h.scratched).length}頭</div></div>
      </div>`).join('') : ''}</div>
    <div class="actions">${ok ? '<button type="button" ng-click="vm.goWin5All()">完全セレクト</button>' : ''}
      <button type="button" ng-click="vm.goHome()">メニューへ</button></div></main>`;
}
function viewWin5All() {
  if (S.win5.length !== 5) { V.innerHTML = '<main class="ipat-win5-all"><p>本日の WIN5 の発売はありません。</p></main>'; return; }
  V.innerHTML = `<main class="ipat-win5-all"><h2>WIN5 完全セレクト</h2><div class="win5-race-list">${S.win5.map((l, i) =>
    `<div class="race"><div class="race-head">${l.leg}レース目 ${esc(l.venue)}${l.raceNo}R ${esc(l.name)}</div><div class="horses">` +
    raceOf(l).horses.map(h => `<button type="button" class="btn-win5${S.w5[i].includes(h.no) ? ' on' : ''}" data-leg="${i}" ` +
      `data-no="${h.no}" ng-click="vm.toggleHorse()"${h.scratched ? ' disabled' : ''}>${h.no}</button>`).join('') + '</div></div>').join('')}</div>
    <div class="win5-foot"><span id="win5-points"></span>
      <label for="win5-all-amount">金額</label> <input type="text" id="win5-all-amount" size="5" value="${esc(S.w5unit)}">×100円
      <button type="button" ng-click="vm.setBetList()" disabled>セット</button>
      <button type="button" ng-click="vm.onShowBetList()"${S.w5list.length ? '' : ' disabled'}>入力終了</button>
      <span>購入予定 ${S.w5list.length}件</span></div></main>`;
  refresh();
}
function viewWin5List() {
  const total = w5Total(), over = total > 1000000;
  const list = S.w5list.map(e => '<tr>' + e.legs.map(l => `<td>${l.join(',')}</td>`).join('') +
    `<td>${w5Points(e.legs)}点</td><td>${yen(e.unit * 100)}円</td><td>${yen(w5Points(e.legs) * e.unit * 100)}円</td></tr>`).join('');
  V.innerHTML = `<main class="ipat-win5-list"><h2>WIN5 購入予定リスト</h2><win5-bet-list-cart><div class="content">
    <table class="bet-list"><thead><tr>${S.win5.map(l => `<th>${esc(l.venue)}${l.raceNo}R</th>`).join('')}<th>点数</th><th>1点</th><th>金額</th></tr></thead>
      <tbody>${list || '<tr><td colspan="8">購入予定はありません。</td></tr>'}</tbody></table>
    <div class="total">合計金額 <span class="number">${yen(total)}</span>円</div>
    <div class="list-error-100${over ? '' : ' ng-hide'}">1回の投票で購入できる上限（1,000,000円）を超えています。</div>
    <div class="total-input"><label>合計金額の入力</label> <input type="text" ng-model="vm.cAmountTotal" size="10">円</div>
    <div class="actions"><button type="button" ng-click="vm.clickCancelPurchase()">取消</button>
      ${over ? '' : '<button type="button" class="btn btn-lg btn-primary" ng-click="vm.clickPurchase()" disabled>購入する</button>'}</div>
    </div></win5-bet-list-cart></main>`;
}
async function buyWin5() {
  closeDialogs();
  if (S.busy) return;
  S.busy = true;
  let res;
  try {
    res = await api('/stub/ipat/purchase', { kind: 'win5', total: w5Total(), entries: S.w5list });
  } catch (e) { res = { ok: false, message: 'エラー: 通信できませんでした。' }; }
  S.busy = false;
  if (!res.ok) { showErrorWindow(res.message, [['OK', closeDialogs]]); return; }
  S.w5list = [];
  S.limit = res.limit;
  V.innerHTML = `<main class="ipat-win5-result"><h2>投票を受け付けました</h2><p>受付番号: ${esc(res.receiptNo)}</p>
    <p>合計 ${yen(res.total)}円</p><button type="button" class="btn btn-success" ng-click="vm.goWin5()">続けて投票する</button></main>`;
}

// ---------- wiring ----------
const ACTIONS = {
  'vm.goHome()': () => go('#!/'),
  'vm.goBetBasic()': () => { S.type = '単勝'; S.method = '通常'; S.rep = false; go('#!/bet/basic'); },
  'vm.goWin5()': () => go('#!/win5/home'),
  'vm.goWin5All()': () => go('#!/win5/all'),
  'vm.close()': closeDialogs,
  'vm.discard()': () => { S.cart = []; S.w5list = []; closeDialogs(); },
  'vm.onClear()': () => { S.rep = false; renderCard(); },
  'vm.selectedRepdigit()': () => { S.rep = !S.rep; renderCard(); },
  'vm.onSet()': setSelection,
  'vm.openBetList()': () => go('#!/bet/list'),
  'vm.backToBet()': () => go('#!/bet/basic'),
  'vm.onDelete()': b => { S.cart.splice(+b.dataset.i, 1); viewCart(); },
  'vm.clickPurchase()': () => {
    if (route() === '/win5/list') {
      showErrorWindow(`WIN5 合計 ${yen(w5Total())}円 を購入します。よろしいですか？`, [['キャンセル', closeDialogs], ['OK', buyWin5]]);
    } else {
      showModal(`<div class="modal-header">購入の確認</div><div class="modal-body">合計 ${yen(cartTotal())}円（${S.cart.length}件）を購入します。よろしいですか？</div>
        <div class="modal-footer"><button type="button" ng-click="vm.close()">キャンセル</button>
        <button type="button" class="btn-ok" ng-click="vm.dismiss()">OK</button></div>`);
    }
  },
  'vm.dismiss()': b => { b.disabled = true; buyCart(); },
  'vm.continueBet()': () => { S.type = '単勝'; S.method = '通常'; S.rep = false; go('#!/bet/basic'); },
  'vm.toggleHorse()': b => {
    const leg = S.w5[+b.dataset.leg], no = +b.dataset.no, at = leg.indexOf(no);
    if (at >= 0) leg.splice(at, 1); else leg.push(no);
    b.classList.toggle('on', at < 0);
  },
  'vm.setBetList()': () => {
    const unit = unitOf($('#win5-all-amount').value);
    if (w5Points(S.w5) === 0 || !unit) return;
    S.w5list.push({ legs: S.w5.map(l => l.slice().sort((p, q) => p - q)), unit });
    S.w5 = [[], [], [], [], []];
    viewWin5All();
  },
  'vm.onShowBetList()': () => go('#!/win5/list'),
  'vm.clickCancelPurchase()': () => { S.w5list = []; go('#!/win5/home'); }
};
document.addEventListener('click', e => {
  const footer = e.target.closest('error-window .dialog-footer button');
  if (footer) { footer.closest('.dialog').actions[+footer.dataset.i](); return; }
  const b = e.target.closest('[ng-click]');
  if (b && !b.disabled && ACTIONS[b.getAttribute('ng-click')]) ACTIONS[b.getAttribute('ng-click')](b);
  refresh();
});
document.addEventListener('change', e => {
  const t = e.target;
  if (t.id === 'bet-basic-place') { S.vi = +t.value; viewBet(); }
  else if (t.id === 'bet-basic-race') { S.rno = +t.value; renderCard(); }
  else if (t.id === 'bet-basic-type') { S.type = t.value; S.method = '通常'; S.rep = false; viewBet(); }
  else if (t.id === 'bet-basic-method') { S.method = t.value; S.rep = false; renderCard(); }
  refresh();
});
document.addEventListener('input', e => {
  if (e.target.id === 'bet-unit') S.unit = e.target.value;
  if (e.target.id === 'win5-all-amount') S.w5unit = e.target.value;
  refresh();
});
window.addEventListener('hashchange', render);
// Going to the very same URL (e.g. …/pw_890_i.cgi#!/ again) does not reload the page and fires only
// popstate: show the view again so the menu reads the limit afresh.
window.addEventListener('popstate', () => { if (location.hash === shownHash) render(); });
loadState().then(render, () => {});
