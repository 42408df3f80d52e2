// Client functions of the user, role, permission, options and search pages.
function el(id) { return document.getElementById(id); }
// UserDetail: a role's hourly rate (array roleRates, in the order of the Roles list) fills the rate box.
function changeRoleRate() {
  var r = el('Roles'), h = el('HourlyRate');
  if (r && h && typeof roleRates != 'undefined' && r.selectedIndex >= 0) h.value = roleRates[r.selectedIndex];
}
// RoleDetails: the permission pane and the role whose permissions a new role copies.
function hidePanel(id) { var p = el(id); if (p) p.style.display = 'none'; }
function showPanel(id) { onChangeRole(); var p = el(id); if (p) p.style.display = 'block'; }
function onChangeRole() {
  var d = el('ddlCopyPerm'), f = el('perm');
  if (d && f && d.selectedIndex >= 0) f.src = 'helper_permView.aspx?type=1&id=' + d.value;
}
// EditSecurity: "all" implies "own"; clearing "own" clears "all".
function pair(id) {
  var m = /^(chb\w+?)(All|Own)(\w+)$/.exec(id);
  return m ? { all: el(m[1] + 'All' + m[3]), own: el(m[1] + 'Own' + m[3]) } : null;
}
function checkOthers(id) {
  var p = pair(id), c = el(id); if (!p || !c) return;
  if (c.checked && p.own && c == p.all) p.own.checked = true;
  if (!c.checked && p.all && c == p.own) p.all.checked = false;
}
function checkProjects(id) { checkOthers(id); }
function checkTEs(id) { checkOthers(id); }
function checkOwnProject(id) {
  var c = el(id), v = el('chbViewOwnProjs'), a = el('chbViewAllProjs');
  if (c && c.checked && v && !v.disabled && !(a && a.checked)) v.checked = true;
}
function checkOwnItems(id) { }
function checkOthers_PE(id) { checkOthers('PermEditor_' + id); }
function checkProjects_PE(id) { checkOthers('PermEditor_' + id); }
function checkTEs_PE(id) { checkOthers('PermEditor_' + id); }
function checkOwnProject_PE(id) { }
// UserOptions: account fields only when the SMTP server needs an account.
function toggleSMTPFields() {
  var c = el('checkBoxPerformAccount'), on = c && c.checked;
  if (el('textBoxAccount')) el('textBoxAccount').disabled = !on;
  if (el('textBoxPwd')) el('textBoxPwd').disabled = !on;
}
// Search: messages and dates in the calendar's format (%d, %m, %Y, %y).
function WriteMessage(id, text) { var d = el(id); if (d) d.innerHTML = text; }
function ClearMessage(id) { WriteMessage(id, ''); }
function parseDate(val, fmt) {
  var parts = val.split(/[^0-9]+/), keys = fmt.match(/%[a-zA-Z]/g) || [], d = 1, m = 1, y = 1970;
  if (parts.length < keys.length) return null;
  for (var i = 0; i < keys.length; i++) {
    var n = parseInt(parts[i], 10); if (isNaN(n)) return null;
    if (keys[i] == '%d' || keys[i] == '%e') d = n;
    else if (keys[i] == '%m') m = n;
    else if (keys[i] == '%Y') y = n;
    else if (keys[i] == '%y') y = 2000 + n;
  }
  var r = new Date(y, m - 1, d);
  return (r.getMonth() == m - 1 && r.getDate() == d) ? r : null;
}
function ValidateDate(val, fmt, msg, id) {
  if (val == '' || parseDate(val, fmt)) return true;
  WriteMessage(id, msg); return false;
}
function CompareDate(from, to, fmt) {
  var a = parseDate(from, fmt), b = parseDate(to, fmt);
  return !a || !b || a <= b;
}
