// Client functions the project, task, message and attachment pages call (their code-behinds write the calls).
var flag = '2';
function popup(url, name) { var w = window.open(url, name, 'width=720,height=520,resizable=yes,scrollbars=yes'); if (w) w.focus(); }
function OpenAttachments(id, type) { popup('Attachments.aspx?id=' + id + '&type=' + type, 'attachments'); }
function OpenMsgBoard(id, type) { popup('MessageBoard.aspx?id=' + id + '&type=' + type, 'msgboard'); }
function OpenMessages(id) { popup('ProjectMessages.aspx?id=' + id, 'messages'); }
function btnDuplicate_Click(id) {
  var n = prompt('Name of the new project:', '');
  if (n == null || n == '') return false;
  document.getElementById('projName').value = n;
  document.getElementById('hProjID').value = id;
  document.getElementById('doDuplicate').value = 'true';
  return true;
}
function byId(id) { return document.getElementById(id); }
function PercentCompleteCheck_PD() {
  var p = byId('tbPercent'); if (p && p.value != '' && (isNaN(p.value) || p.value < 0 || p.value > 100)) p.value = '';
}
function PercentCompleteCheck_TDWithMessage(msg) {
  var p = byId('taskProgress'); if (p && p.value == '100' && !confirm(msg)) p.value = '99';
}
function toggleBillingOptions() {
  var c = byId('chkBillable'), on = c && c.checked, ids = ['rbtnHourly', 'rbtnFixed', 'Amount'];
  for (var i = 0; i < ids.length; i++) { var e = byId(ids[i]); if (e) e.style.opacity = on ? 1 : 0.4; }
}
function BillingEnabler(n) {
  var h = byId('projectBilling_spanHourly'), f = byId('projectBilling_spanFixed');
  if (h) h.disabled = n != 2; if (f) f.disabled = n != 3;
}
function PrepareControls() { flag = '0'; }
// NotificationDetails: Add copies the users selected under "All users" to "Added", Remove takes the selected ones off
// it; each change is noted in inputAddedUsers / inputRemovedUsers as "<user id>-<order of the change>", the order in
// which the code-behind applies them.
var userChanges = 0;
function addUsers() {
  var all = byId('listBoxBrowseUsers'), added = byId('listBoxAddedUsers'), f = document.forms[0];
  for (var i = 0; i < all.options.length; i++) {
    var o = all.options[i], found = false;
    for (var j = 0; j < added.options.length; j++) if (added.options[j].value == o.value) found = true;
    if (!o.selected || found) continue;
    added.options[added.options.length] = new Option(o.text, o.value);
    f.inputAddedUsers.value += ' ' + o.value + '-' + userChanges++;
    f.checkBoxManageUsers.checked = true;
  }
}
function removeUsers() {
  var added = byId('listBoxAddedUsers'), f = document.forms[0];
  for (var i = added.options.length - 1; i >= 0; i--)
    if (added.options[i].selected) { f.inputRemovedUsers.value += ' ' + added.options[i].value + '-' + userChanges++; added.remove(i); }
}
