// Client functions the time-log and report pages call.
function $id(id) { return document.getElementById(id); }
function WriteMessage(id, text) { var e = $id(id); if (e) { e.innerHTML = text; e.style.display = ''; } }
function ClearMessage(id) { var e = $id(id); if (e) { e.innerHTML = ''; e.style.display = 'none'; } }
function parseByFormat(s, fmt) {
  var p = fmt.match(/%[a-zA-Z]/g) || [], v = s.match(/\d+/g) || [], d = 1, m = 1, y = 1970;
  if (v.length < 3) return null;
  for (var i = 0; i < p.length && i < v.length; i++) {
    var c = p[i].charAt(1).toLowerCase();
    if (c == 'd' || c == 'e') d = +v[i]; else if (c == 'm') m = +v[i]; else if (c == 'y') { y = +v[i]; if (y < 100) y += 2000; }
  }
  var r = new Date(y, m - 1, d);
  return (r.getMonth() == m - 1 && r.getDate() == d) ? r : null;
}
function ValidateDate(s, fmt, err, msgId) { if (parseByFormat(s, fmt)) return true; WriteMessage(msgId, err); return false; }
function CompareDate(from, to, fmt) { var a = parseByFormat(from, fmt), b = parseByFormat(to, fmt); return !a || !b || a <= b; }
// Shows the rows of one report type: elements with class "rtype0" / "rtype1".
function ChangeType(t) {
  var all = document.getElementsByTagName('*');
  for (var i = 0; i < all.length; i++) {
    var c = ' ' + all[i].className + ' ';
    if (c.indexOf(' rtype0 ') >= 0) all[i].style.display = t == 0 ? '' : 'none';
    if (c.indexOf(' rtype1 ') >= 0) all[i].style.display = t == 1 ? '' : 'none';
  }
}
function SetTaskValue() { var l = $id('TaskList'), h = $id('TaskValue'); if (l && h) h.value = l.disabled || l.selectedIndex < 0 ? '' : l.value; }
function SetPercentCompleted() {
  SetTaskValue();
  var l = $id('TaskList'), p = $id('tbPercent');
  if (!l || !p || typeof taskIDs == 'undefined') return;
  for (var i = 0; i < taskIDs.length; i++) if (taskIDs[i] == l.value) { p.value = taskPCs[i]; return; }
}
function CheckAllItems(id, on) {
  var h = $id(id), t = h; while (t && t.tagName != 'TABLE') t = t.parentNode;
  var bs = t ? t.getElementsByTagName('input') : [];
  for (var i = 0; i < bs.length; i++) if (bs[i].type == 'checkbox' && bs[i] != h) bs[i].checked = on;
}
function uncheckAllItem(box, id) { if (!box.checked) { var h = $id(id); if (h) h.checked = false; } }
// Custom report editor: a sort order may be chosen once per field.
function DDLInit() { var s = document.getElementsByTagName('select'); for (var i = 0; i < s.length; i++) if (s[i].id.indexOf('listSortOrder') >= 0) s[i].setAttribute('data-old', s[i].value); }
function DDLOnChange(id) {
  var me = $id(id), s = document.getElementsByTagName('select');
  if (!me) return;
  for (var i = 0; i < s.length; i++)
    if (s[i] != me && s[i].id.indexOf('listSortOrder') >= 0 && me.value != '0' && s[i].value == me.value) s[i].value = me.getAttribute('data-old') || '0';
  DDLInit();
}
