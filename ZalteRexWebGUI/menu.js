// The menu calls that Banner.ascx writes (stm_bm, stm_bp, stm_bpx, stm_ai, stm_aix, stm_ep, stm_em) build a plain bar
// of links with drop-down lists: item arrays hold [type (6 = separator), text, .., .., .., .., .., url, target, .., .., icon].
var stm_items, stm_root, stm_stack, stm_last;
function stm_bm(p, w) { stm_items = {}; stm_root = null; stm_stack = []; stm_last = null; }
function stm_bp(id, p) {
  var m = { id: id, items: [] };
  if (!stm_root) stm_root = m; else if (stm_last) stm_last.sub = m;
  stm_stack.push(m);
}
function stm_bpx(id, tpl, p) { stm_bp(id, p); }
function stm_ep() { stm_stack.pop(); }
function stm_ai(id, a) {
  var it = { a: a.slice(0) };
  stm_items[id] = it; stm_last = it;
  if (stm_stack.length) stm_stack[stm_stack.length - 1].items.push(it);
}
function stm_aix(id, tpl, a) {
  var b = stm_items[tpl] ? stm_items[tpl].a.slice(0) : [];
  for (var i = 0; i < a.length; i++) b[i] = a[i];
  stm_ai(id, b);
}
function stm_esc(s) { return String(s || "").replace(/&/g, "&amp;").replace(/</g, "&lt;").replace(/"/g, "&quot;"); }
function stm_html(m, cls) {
  var h = '<ul class="' + cls + '">';
  for (var i = 0; i < m.items.length; i++) {
    var a = m.items[i].a, sub = m.items[i].sub;
    if (a[0] == 6) { h += '<li class="stm-sep"></li>'; continue; }
    var label = (a[11] ? '<img src="' + stm_esc(a[11]) + '" alt=""> ' : '') + stm_esc(a[1]);
    h += '<li>' + (a[7] ? '<a href="' + stm_esc(a[7]) + '" target="' + stm_esc(a[8] || "_self") + '">' + label + '</a>' : '<span>' + label + '</span>');
    if (sub) h += stm_html(sub, "stm-sub");
    h += '</li>';
  }
  return h + '</ul>';
}
function stm_em() { if (stm_root) document.write(stm_html(stm_root, "stm-bar")); }
// Enter in a text box clicks the given element (Banner's quick search).
function clickElementOnEnter(id, e) {
  var k = e ? (e.keyCode || e.which) : 0;
  if (k != 13) return true;
  var el = document.getElementById(id);
  if (el) el.click();
  return false;
}
