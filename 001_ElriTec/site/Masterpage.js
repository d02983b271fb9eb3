// Site script of the ElriTec web application (one file for all pages): the main menu of
// Masterpage.master and the client functions that the pages' code-behind writes calls to.

// Application root, taken from this script's own address (it sits in the site's root folder).
var gs_AppRoot = (function () {
    var s = document.getElementsByTagName('script');
    var src = s[s.length - 1].src;
    return src.substring(0, src.lastIndexOf('/') + 1);
})();

// The AJAX handler (AOAjax.ashx, one folder below the root).
var gs_AOAjaxURL = gs_AppRoot + 'Main/AOAjax.ashx';

// Type-ahead: lists the rows of the session-cached table psSnName whose "name |. id" starts with
// (pbMatchByName: whose name part starts with) the text typed; picking one puts its name in the box and
// its id in the box's data-id, which typing in the box again drops.
function GetItems(poInput, poEvent, psSnName, pbMatchByName) {
    var key = poEvent ? (poEvent.keyCode || poEvent.which) : 0;
    if (key == 27 || key == 9) { fp_HideItems(poInput); return; }
    var text = poInput.value;
    if (text == '') { fp_HideItems(poInput); return; }
    var xhr = new XMLHttpRequest();
    xhr.open('GET', gs_AOAjaxURL + '?SnName=' + encodeURIComponent(psSnName) + '&ids=' + encodeURIComponent(text) +
        '&matchbyname=' + (pbMatchByName ? 'true' : 'false') + '&nocache=' + new Date().getTime(), true);
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4 || xhr.status != 200 || poInput.value != text) return;
        var rows;
        try { rows = JSON.parse(xhr.responseText); } catch (e) { return; }
        fp_ShowItems(poInput, rows);
    };
    xhr.send(null);
}

function fp_ShowItems(poInput, paRows) {
    fp_HideItems(poInput);
    if (!paRows || paRows.length == 0) return;
    var list = document.createElement('div');
    list.id = poInput.id + '_items';
    list.style.cssText = 'position:absolute;background:#fff;border:1px solid #888;z-index:1000;max-height:15em;overflow:auto;';
    list.style.left = poInput.getBoundingClientRect().left + window.pageXOffset + 'px';
    list.style.top = poInput.getBoundingClientRect().bottom + window.pageYOffset + 'px';
    for (var i = 0; i < paRows.length; i++) {
        var name = String(paRows[i].ID).split(' |. ')[0];
        var item = document.createElement('div');
        item.style.cssText = 'padding:1px 4px;cursor:pointer;';
        item.appendChild(document.createTextNode(name));
        item.onmousedown = (function (n, id) {
            return function () { poInput.value = n; poInput.setAttribute('data-id', id); fp_HideItems(poInput); if (poInput.onchange) poInput.onchange(); };
        })(name, String(paRows[i].ID).split(' |. ')[1] || '');
        list.appendChild(item);
    }
    document.body.appendChild(list);
    poInput.onblur = function () { fp_HideItems(poInput); };
    poInput.oninput = function () { poInput.removeAttribute('data-id'); };
}

function fp_HideItems(poInput) {
    var list = document.getElementById(poInput.id + '_items');
    if (list) list.parentNode.removeChild(list);
}

// Main menu: marks the active module, from the Page= value the pages pass, else the page's folder,
// and shows the product name the pages register in the hidden field hdnMode.
function fp_InitMenu() {
    var menu = document.getElementById('mainMenu');
    if (!menu) return;
    var m = /[?&]page=([^&]*)/i.exec(location.search);
    var module = m ? decodeURIComponent(m[1]).toLowerCase() : '';
    var folder = location.href.substring(gs_AppRoot.length).split('/')[0].toLowerCase();
    var links = menu.getElementsByTagName('a');
    for (var i = 0; i < links.length; i++) {
        var a = links[i];
        var page = (a.getAttribute('data-page') || '').toLowerCase();
        var on = module ? page != '' && module.indexOf(page) == 0
                        : (a.getAttribute('data-folder') || '').toLowerCase() == folder;
        if (on) { a.style.fontWeight = 'bold'; a.style.textDecoration = 'underline'; }
    }
    var mode = document.getElementById('hdnMode');
    var name = document.getElementById('productName');
    if (mode && name && mode.value) name.innerHTML = mode.value;
}

if (window.addEventListener) window.addEventListener('load', fp_InitMenu, false);

// Opens a page in its own window (the login page's start-up options link).
function OpenCustomizedPage(psURL, psName, psFeatures) {
    var wnd = window.open(psURL, psName, psFeatures);
    if (wnd) wnd.focus();
}

// ---- Home screen (Main/Dashboard.aspx) and chart detail (Main/ChartDetail.aspx) ----

function ShowSecurityMessage(psPrivilege, psModule) {
    alert('You do not have the privilege "' + psPrivilege + '" (' + psModule + '). Please contact your administrator.');
}

function fp_AOAjax(psQuery, pfDone) {
    var xhr = new XMLHttpRequest();
    xhr.open('GET', gs_AOAjaxURL + '?' + psQuery + '&nocache=' + new Date().getTime(), true);
    xhr.onreadystatechange = function () { if (xhr.readyState == 4 && pfDone) pfDone(xhr.status == 200 ? xhr.responseText : null); };
    xhr.send(null);
}

// The checkbox's input (ASP.NET puts onclick on the span around it).
function fp_CheckInput(poEl) { return poEl.tagName == 'INPUT' ? poEl : poEl.getElementsByTagName('input')[0]; }

function fp_ShowWidget(psChkId, pbShow) {
    var w = document.getElementById('w_' + psChkId);
    if (!w) return;
    w.style.display = pbShow ? '' : 'none';
    var f = w.getElementsByTagName('iframe')[0];
    if (pbShow && f && !f.getAttribute('src')) f.src = f.getAttribute('data-src');
}

// Widget on/off: kept in the user's home rows.
function fp_DashboardWidget(poEl) {
    var chk = fp_CheckInput(poEl);
    fp_AOAjax('CustomCall=SAVEDASHBOARDSETTINGS&widget_id=' + chk.id + '&flag_checked=' + (chk.checked ? 1 : 0));
    fp_ShowWidget(chk.id, chk.checked);
}

// Folded widgets: "w_x,w_y" in the user's DashboardState setting.
function fp_FoldWidget(psId, pbNoSave) {
    var w = document.getElementById(psId), b = w.getElementsByTagName('div')[0];
    var folded = b.style.display != 'none';
    for (var el = w.firstChild; el; el = el.nextSibling)
        if (el.nodeType == 1 && el.tagName != 'H3') el.style.display = folded ? 'none' : '';
    w.getElementsByTagName('a')[0].innerHTML = folded ? '[+]' : '[-]';
    if (!pbNoSave) {
        var hdn = document.getElementById('hdnDashboardState');
        var list = hdn.value ? hdn.value.split(',') : [], i = list.indexOf(psId);
        if (folded && i < 0) list.push(psId);
        if (!folded && i >= 0) list.splice(i, 1);
        hdn.value = list.join(',');
        fp_AOAjax('CustomCall=SaveDashboardState&paramValue=' + encodeURIComponent(hdn.value));
    }
    return false;
}

function fp_InitDashboard() {
    var ws = document.getElementsByClassName('widget');
    for (var i = 0; i < ws.length; i++) {
        var id = ws[i].id.substring(2), chk = document.getElementById(id);
        if (chk) fp_ShowWidget(id, chk.checked);
    }
    var st = document.getElementById('hdnDashboardState').value;
    if (st) st.split(',').forEach(function (id) { if (document.getElementById(id)) fp_FoldWidget(id, true); });
    // The grids' sort links sort in place through AOAjax DashBoardWidgetsSort instead of a post back.
    var links = document.querySelectorAll('table[id^="grid_"] th a[href*="Sort$"]');
    for (i = 0; i < links.length; i++) {
        var m = /__doPostBack\('([^']*)','Sort\$([^']*)'\)/.exec(decodeURIComponent(links[i].getAttribute('href')));
        if (m) links[i].onclick = (function (g, x) { return function () { return fp_SortWidget(g, x); }; })(m[1], m[2]);
    }
}

// Reorders a home-screen grid's rows (first cell = row id) in the order the server sorted them.
function fp_SortWidget(psGrid, psSortExpression) {
    fp_AOAjax('CustomCall=DashBoardWidgetsSort&ID=' + psGrid + '&SortExpression=' + encodeURIComponent(psSortExpression), function (text) {
        var rows;
        try { rows = JSON.parse(text).Value; } catch (e) { return; }
        var tbl = document.getElementById(psGrid), byId = {}, trs = tbl.getElementsByTagName('tr'), parent = null;
        for (var i = 0; i < trs.length; i++)
            if (trs[i].cells[0] && trs[i].cells[0].tagName == 'TD') { byId[trs[i].cells[0].textContent.trim()] = trs[i]; parent = trs[i].parentNode; }
        rows.forEach(function (r) { var tr = byId[String(r.ID)]; if (tr) parent.appendChild(tr); });
    });
    return false;
}

function fp_FormatDate(psJsonDate) {
    var m = /Date\((-?\d+)\)/.exec(psJsonDate || '');
    if (!m) return '';
    var d = new Date(parseInt(m[1], 10)), dd = ('0' + d.getDate()).slice(-2), mm = ('0' + (d.getMonth() + 1)).slice(-2);
    var fmt = (document.getElementById('AODateFormat') || {}).value || 'MM/DD/YYYY';
    return fmt.toUpperCase().indexOf('DD') == 0 ? dd + '/' + mm + '/' + d.getFullYear() : mm + '/' + dd + '/' + d.getFullYear();
}

function fp_CheckList(psId, psValues) {
    var l = document.getElementById(psId);
    if (!l) return;
    var vals = (psValues || '').split(','), inp = l.getElementsByTagName('input');
    for (var i = 0; i < inp.length; i++) {
        var lab = l.querySelector('label[for="' + inp[i].id + '"]');
        var v = inp[i].parentNode.getAttribute('ID') || inp[i].value || (lab ? lab.innerHTML : '');
        inp[i].checked = vals.indexOf(v) >= 0;
    }
}

function fp_RadioList(psId, psValue) {
    var inp = document.getElementById(psId).getElementsByTagName('input');
    for (var i = 0; i < inp.length; i++) inp[i].checked = inp[i].value == String(psValue);
}

// Chart filter panel: the chart's saved filters (AOAjax GETFILTERSETTINGS), saved back with btnSaveFilters.
function fp_ShowChartFilters(psChartId, psFlagId) {
    document.getElementById('hdn_charId').value = psChartId;
    ['hdnFilters_Invoicing', 'hdnFilters_Profitability', 'hdnFilters_AR', 'hdnFilters_TE', 'hdnFilters_Hrs',
     'hdnFilters_Realization', 'hdnFilters_ProjPerformance'].forEach(function (id) {
        document.getElementById(id).value = id == psFlagId ? 'True' : '';
    });
    var pp = psChartId == '00000000-0000-0000-0000-000000000000';
    document.getElementById('chkPrincipal').style.display = pp ? 'none' : '';
    document.getElementById('chkPrincipalPP').style.display = pp ? '' : 'none';
    fp_AOAjax('CustomCall=GETFILTERSETTINGS&chart_id=' + psChartId + '&form_name=Dashboard', function (text) {
        var f = {};
        try { if (text && text != '0') f = JSON.parse(text).DashboardChartFilters[0]; } catch (e) { }
        document.getElementById('ChartsDateRange_txtfromdate').value = fp_FormatDate(f.dateFrom);
        document.getElementById('ChartsDateRange_txttodate').value = fp_FormatDate(f.dateTo);
        var rng = document.getElementById('ChartsDateRange_ddlrange');
        if (rng) rng.value = f.filter_range || rng.options[0].value;
        document.getElementById('chkExcludeCM').checked = !!f.flagExcludeCurMonth;
        document.getElementById('chkActiveProjects').checked = f.flagActiveProjects == 1;
        fp_CheckList(pp ? 'chkPrincipalPP' : 'chkPrincipal', f.userfilter);
        fp_CheckList('chkDepartment', f.departmentfilter);
        fp_RadioList('rdlCharge', f.ChargeStatus != null ? f.ChargeStatus : 0);
        fp_RadioList('rdlReimbursable', f.reimbStatus != null ? f.reimbStatus : 0);
        document.getElementById('div5').style.display = '';
    });
    return false;
}

// To-do done from the home screen: the page method Dashboard.fp_CompleteTask("event id,project #,project name,project id").
function CompleteToDo(poEl, psEventId, psProjNum, psProjName, psProjId) {
    var chk = fp_CheckInput(poEl);
    if (!chk.checked) return false;
    var xhr = new XMLHttpRequest();
    xhr.open('POST', location.pathname.replace(/[^\/]*$/, '') + 'Dashboard.aspx/fp_CompleteTask', true);
    xhr.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4) return;
        if (xhr.status == 200) { var tr = chk.parentNode; while (tr.tagName != 'TR') tr = tr.parentNode; tr.parentNode.removeChild(tr); }
        else { chk.checked = false; alert('The to-do could not be completed.'); }
    };
    xhr.send(JSON.stringify({ args: [psEventId, psProjNum, psProjName, psProjId].join(',') }));
    return true;
}

// Chart detail: the visible filters into the hidden fields ChartDetail's save reads.
function fp_ChartDetailFilters() {
    document.getElementById('hdnDateFrom').value = document.getElementById('dateRange_txtfromdate').value;
    document.getElementById('hdnDateTo').value = document.getElementById('dateRange_txttodate').value;
    document.getElementById('hdnExclude').value = document.getElementById('chkExcludeThisMonth').checked ? 'True' : 'False';
    var r = function (id) { var c = document.querySelector('#' + id + ' input:checked'); return c ? c.value : ''; };
    document.getElementById('hdnChargeStatus').value = r('rdlCharge');
    document.getElementById('hdnReimbStatus').value = r('rdlReimbursable');
}

// ---- Projects (Project/): list, project container and its Details/General tabs ----

// Project container: shows a tab's page in the container's frame and marks the tab.
function show_Page(psPage, psTabId, psInnerLink) {
    var f = document.getElementById('ifProject') || document.getElementsByTagName('iframe')[0];
    if (psInnerLink) psPage += (psPage.indexOf('?') < 0 ? '?' : '&') + 'InnerLink=' + encodeURIComponent(psInnerLink);
    if (f) f.src = psPage;
    var tabs = document.getElementsByClassName('tab');
    for (var i = 0; i < tabs.length; i++) tabs[i].style.fontWeight = tabs[i].id == psTabId ? 'bold' : '';
    var hdn = document.getElementById('hdnTabName');
    if (hdn) hdn.value = psTabId;
}

function AlertProjectNotDelete() {
    alert('This project has time/expense slips, invoices or transactions and cannot be deleted.');
}

function AlertProjectTeamMemberDelete() {
    alert('This team member has time/expense slips on this project and cannot be removed.');
}

// "N records" under a grid.
function gf_SetGridTotalRecords(psGridId, pnCount, pnPageSize) {
    var g = document.getElementById(psGridId);
    if (!g) return;
    var el = document.getElementById(psGridId + '_total');
    if (!el) { el = document.createElement('div'); el.id = psGridId + '_total'; g.parentNode.insertBefore(el, g.nextSibling); }
    el.innerHTML = pnCount + ' record(s)';
}

// After a project was assigned to a note/submittal/drawing/RFI: back to that record.
function _openAssignedWindowsURL(psURL) {
    window.location = psURL.replace(/^\s+|\s+$/g, '');
}

// Job-code tree: a click on a node's check box posts back (ProjectDetails' Page_Load picks it up).
function _TreeCheckBoxPostBack(poEvent) {
    var el = (poEvent || window.event).target || (poEvent || window.event).srcElement;
    if (el && el.tagName == 'INPUT' && el.type == 'checkbox') __doPostBack('treeviewJobCodes_TreeNodeCheckChanged', '');
}

// Hides the type-ahead lists of the page.
function _hids() {
    var inp = document.getElementsByTagName('input');
    for (var i = 0; i < inp.length; i++) if (inp[i].type == 'text' && document.activeElement != inp[i]) fp_HideItems(inp[i]);
}

// New sub-phase of a phase in use: on OK the phase's tasks, time and budget move to the sub-phase.
function checkAddSub(psMessage) {
    if (confirm(psMessage)) __doPostBack('fp_addSubPhase', '');
}

function checkIfNodehasInvoice(psMessage) {
    alert(psMessage);
}

// Saved/added notice, shown for a few seconds at the top of the page.
function gf_DisplayUpdateAddMessage(psMessage, psPosition) {
    var el = document.getElementById('gf_UpdateAddMessage');
    if (!el) {
        el = document.createElement('div');
        el.id = 'gf_UpdateAddMessage';
        el.style.cssText = 'position:fixed;top:4px;left:40%;background:#ffd;border:1px solid #888;padding:4px 12px;z-index:1000;';
        document.body.appendChild(el);
    }
    el.innerHTML = psMessage;
    el.style.display = '';
    setTimeout(function () { el.style.display = 'none'; }, 3000);
}

// A document or photo of a contact or project: remove the link only, or the file as well ("id^path").
function BtnCallType(psDocInfo) {
    var hdn = document.getElementById('hdnDocumentId');
    if (hdn) hdn.value = psDocInfo;
    if (!confirm('Remove this document?')) return;
    __doPostBack(confirm('Delete its file as well?') ? 'Both' : 'Link', psDocInfo);
}

function PhotoExists(psMessage) {
    alert(psMessage);
}

// Milestone status: each click moves on to the next status.
function Eventstatus(psId) {
    var t = document.getElementById(psId), list = [' ', 'Pending', 'Achieved'];
    t.value = list[(list.indexOf(t.value) + 1) % list.length];
    return false;
}

// One default row: checking a box clears the others of the grid.
function SelectOnlyOneCheckboxInGrid(psId) {
    var chk = document.getElementById(psId);
    var inp = chk.form.getElementsByTagName('input'), name = psId.substring(psId.lastIndexOf('_') + 1);
    for (var i = 0; i < inp.length; i++)
        if (inp[i] != chk && inp[i].type == 'checkbox' && inp[i].id.substring(inp[i].id.lastIndexOf('_') + 1) == name) inp[i].checked = false;
    return true;
}

// Project details: a changed number or name is checked for duplicates (Project/ProjectAjax.ashx); a
// duplicate is refused with the handler's message and the old value comes back, else the project is saved.
function fp_CheckProjectDuplicate(poInput) {
    var isNum = poInput.id == 'txtPrjNo';
    var old = document.getElementById(isNum ? 'hdnUpdateProjectNo' : 'hdnUpdateProjectName');
    if (old && old.value == poInput.value) return;
    var xhr = new XMLHttpRequest();
    xhr.open('POST', 'ProjectAjax.ashx?LaungFunction=CheckProjectDuplicate', true);
    xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4 || xhr.status != 200) return;
        if (xhr.responseText) { alert(xhr.responseText.replace(/\\n/g, '\n')); if (old) poInput.value = old.value; return; }
        __doPostBack('ChangeProjectNo', '');
    };
    xhr.send((isNum ? 'pnum=' : 'pname=') + encodeURIComponent(poInput.value));
}

// Type-ahead box changed: the picked row's id goes into the hidden field psHiddenName (the page's, or the
// grid row's); text that was not picked (typed, or edited after a pick) is cleared with the id.
function fp_PickToHidden(poInput, psHiddenName) {
    var id = poInput.getAttribute('data-id') || '', inp = poInput.parentNode.getElementsByTagName('input');
    if (!id) poInput.value = '';
    fp_SetVal(psHiddenName, id);
    for (var i = 0; i < inp.length; i++)
        if (inp[i].type == 'hidden' && inp[i].id.slice(-psHiddenName.length) == psHiddenName) inp[i].value = id;
}

// Detail popup of a row (award, publication): the page gets the row's id as pass_id.
function _Open_Popup_Window(psPage, psId, pnWidth, pnHeight) {
    window.open(psPage + '?pass_id=' + encodeURIComponent(psId), '_blank', 'width=' + pnWidth + ',height=' + pnHeight + ',scrollbars=1,resizable=1');
    return false;
}

// Project logs' Add drawing: the time box psId is empty or holds a time (9:30, 9:30 AM, 14:30).
function IsValidTime(psId) {
    var v = document.getElementById(psId).value;
    if (/^\s*$|^\s*([01]?\d|2[0-3]):[0-5]\d(\s*[AaPp][Mm])?\s*$/.test(v)) return true;
    alert('Please enter a valid time.');
    return false;
}

// ---- Contacts (Contact/ContactList.aspx, ContactEdit.aspx and its tabs, ContactAjax.ashx) ----

// Buttons whose click only opens another page (the code sets onclick "window.location=..."): no post-back after it.
function fp_NavigateButtons() {
    var inp = document.getElementsByTagName('input');
    for (var i = 0; i < inp.length; i++) {
        var f = inp[i].onclick;
        if (inp[i].type == 'image' && f && /window\.location\s*=/.test(inp[i].getAttribute('onclick')))
            inp[i].onclick = (function (g) { return function (e) { g.call(this, e); return false; }; })(f);
    }
}
if (window.addEventListener) window.addEventListener('load', fp_NavigateButtons, false);

// POSTs psOperation with the fields of poFields to ContactAjax.ashx; pfDone gets the answer text.
function fp_ContactAjax(psOperation, poFields, pfDone) {
    var body = [], xhr = new XMLHttpRequest();
    for (var k in poFields) body.push(encodeURIComponent(k) + '=' + encodeURIComponent(poFields[k]));
    xhr.open('POST', gs_AppRoot + 'Contact/ContactAjax.ashx?operation=' + psOperation + '&nocache=' + new Date().getTime(), true);
    xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    xhr.onreadystatechange = function () { if (xhr.readyState == 4 && pfDone) pfDone(xhr.status == 200 ? xhr.responseText : ''); };
    xhr.send(body.join('&'));
}

function fp_Val(psId) { var el = document.getElementById(psId); return el ? el.value : ''; }
function fp_SetVal(psId, psValue) { var el = document.getElementById(psId); if (el) el.value = psValue; }

// Contact list: the "active" box puts the contact on or off the user's list.
function ContactActiveInactive(psChkId, psContactId) {
    fp_ContactAjax('SAVECONTACTACTIVEINACTIVE', { hiddenContactId: psContactId, clc_flag_active: document.getElementById(psChkId).checked }, null);
}

// Contact picked for a log/document/e-mail: that record opens.
function _openAssignedWindows(psURL, pnWidth, pnHeight) {
    window.open(psURL.replace(/^\s+|\s+$/g, ''), '_blank', 'width=' + pnWidth + ',height=' + pnHeight + ',scrollbars=1,resizable=1');
}

// Contact card: address tabs from hdnTabName ("Work#Home#..."), the selected one in hdnSelectedTab ("#t2").
function InitialSetup() {
    var div = document.getElementById('addressTabsDiv');
    if (!div) return;
    var names = fp_Val('hdnTabName') == '' ? [] : fp_Val('hdnTabName').split('#'), sel = fp_Val('hdnSelectedTab') || '#t1', html = [];
    for (var i = 0; i < names.length; i++) {
        var n = i + 1;
        html.push('<span' + (sel == '#t' + n ? ' class="tabOn"' : '') + '><a href="#" onclick="fp_ContactTab(' + n + ');return false;">' +
            names[i].replace(/&/g, '&amp;').replace(/</g, '&lt;') + '</a>' +
            (fp_Val('hdncurrentID') ? ' <a href="#" title="rename" onclick="fp_ContactRenameTab(' + n + ');return false;">&#9998;</a>' +
              (n > 1 ? ' <a href="#" title="move left" onclick="fp_ContactSwapTab(' + n + ');return false;">&larr;</a>' : '') +
              (names.length > 1 ? ' <a href="#" title="delete" onclick="fp_ContactDeleteTab(' + n + ');return false;">x</a>' : '') : '') + '</span>');
    }
    div.innerHTML = html.join(' | ');
}

// After a partial post-back the panel is new: draw the tabs again.
function ReassignList() { setTimeout(InitialSetup, 0); }

function fp_ContactEditInit() {
    InitialSetup();
    fp_ContactNameParts();
    initilize();
}

function fp_ContactPostBack(psArgument) {
    __doPostBack('UpdatePanel_contact', psArgument);
}

// Another address tab: the one shown is saved first when its fields were changed.
function fp_ContactTab(pnTab) {
    fp_ContactBeforeSave();
    fp_SetVal('hdnPreviousTab', fp_Val('hdnSelectedTab'));
    fp_SetVal('hdnConfirmTabChange', fp_Val('hdnBufferState') == '1' && confirm('Save the changes of this address?') ? 'true' : 'false');
    fp_ContactPostBack('#t' + pnTab);
}

function fp_ContactTabAddressId(pnTab) {
    var a = fp_Val('hdnTabAddressIds').split('#');
    return a.length >= pnTab * 2 ? a[pnTab * 2 - 1] : '';
}

function fp_ContactAddTab() {
    var dd = document.getElementById('ddtabs'), txt = document.getElementById('txtTabname');
    var name = txt && txt.style.display != 'none' && txt.value != '' ? txt.value : (dd && dd.style.display != 'none' ? dd.value : '');
    if (!name) { alert('Please enter a name for the new address tab.'); return; }
    if (!fp_Val('hdncurrentID')) { alert('Please save the contact first.'); return; }
    fp_ContactPostBack(name.substring(0, 15));
}

function fp_ContactRenameTab(pnTab) {
    var names = fp_Val('hdnTabName').split('#'), name = prompt('New name of the address tab:', names[pnTab - 1]);
    if (!name) return;
    fp_ContactAjax('RENAMEADDRESSTAB', { ContactId: fp_Val('hdncurrentID'), adressid: fp_ContactTabAddressId(pnTab), tab_name: name.substring(0, 15) }, function (r) {
        if (r == '') return;
        names[pnTab - 1] = r;
        fp_SetVal('hdnTabName', names.join('#'));
        var ids = fp_Val('hdnTabAddressIds').split('#');
        ids[pnTab * 2 - 2] = r;
        fp_SetVal('hdnTabAddressIds', ids.join('#'));
        InitialSetup();
    });
}

// Moves a tab one place to the left (the tab numbers of the addresses change).
function fp_ContactSwapTab(pnTab) {
    var ids = fp_Val('hdnTabAddressIds').split('#'), i = (pnTab - 1) * 2;
    var moved = ids.slice(0, i - 2).concat(ids.slice(i, i + 2), ids.slice(i - 2, i), ids.slice(i + 2));
    fp_ContactAjax('SWAPADDRESSTABS', { ContactId: fp_Val('hdncurrentID'), Tabs: moved.join('#') }, function (r) {
        if (r != '') fp_ContactPostBack('#t' + (pnTab - 1));
    });
}

function fp_ContactDeleteTab(pnTab) {
    fp_ContactAjax('CANDELETETAB', { ContactId: fp_Val('hdncurrentID'), AddressId: fp_ContactTabAddressId(pnTab) }, function (r) {
        if (r.indexOf('"yes"') < 0) { alert('This billing address is used by invoices or transactions and cannot be deleted.'); return; }
        if (confirm('Delete this address tab with its communications?')) fp_ContactPostBack('#c' + pnTab);
    });
}

// The name field gives first|middle|last (hdnClc_Name_Display) and the display name in the company's format.
function fp_ContactNameParts() {
    var txt = document.getElementById('txt_name');
    if (!txt) return;
    var p = txt.value.replace(/^\s+|\s+$/g, '').split(/\s+/), first = p[0] || '', last = p.length > 1 ? p[p.length - 1] : '';
    var middle = p.length > 2 ? p.slice(1, p.length - 1).join(' ') : '';
    fp_SetVal('hdnClc_Name_Display', first + '|' + middle + '|' + last);
    var f = fp_Val('hdnContactFormat') || '{firstname} {lastname}';
    f = f.replace('{firstname}', first).replace('{lastname}', last).replace('{first-initial}', first.charAt(0))
         .replace('{last-initial}', last.charAt(0)).replace('{middle-initial}', middle.charAt(0));
    fp_SetVal('hdnFormatedName', f.replace(/\s+/g, ' ').replace(/^[\s,]+|[\s,]+$/g, ''));
    var fn = document.getElementById('txt_firstname');
    if (fn && fn.value == '' && first != '') { fn.value = first; fp_SetVal('txt_middleintial', middle); fp_SetVal('txt_lastname', last); }
}

function fp_ContactBeforeSave() { fp_ContactNameParts(); }

function fp_ContactConfirmDelete() {
    var own = fp_Val('hdnDelContact'), all = fp_Val('hdnDelConatctall');
    if (own == 'false' || all == 'false') { ShowSecurityMessage('Delete', 'Contacts'); return false; }
    return confirm('Are you sure you want to delete the current Contact record?');
}

// Name dialog: first, middle, last name saved at once (SAVENEWCONTACTNAME).
function fp_ContactNameDialog(pbShow) {
    document.getElementById('divNameDialog').style.display = pbShow ? '' : 'none';
    if (!pbShow || !fp_Val('hdncurrentID')) return;
    fp_ContactAjax('SAVENEWCONTACTNAME', { hiddenContactId: fp_Val('hdncurrentID'), IsSave: 'false' }, function (r) {
        var p = r.replace(/^FillDialog\|/, '').split('|');
        fp_SetVal('txtFirstName', p[0] || ''); fp_SetVal('txtMiddleName', p[1] || ''); fp_SetVal('txtLastName', p[2] || '');
    });
}

function fp_ContactNameDialogOk() {
    var f = fp_Val('txtFirstName'), m = fp_Val('txtMiddleName'), l = fp_Val('txtLastName');
    fp_SetVal('txt_name', (f + ' ' + m + ' ' + l).replace(/\s+/g, ' ').replace(/^\s+|\s+$/g, ''));
    fp_ContactNameParts();
    fp_ContactNameDialog(false);
    if (!fp_Val('hdncurrentID')) return;
    fp_ContactAjax('SAVENEWCONTACTNAME', { hiddenContactId: fp_Val('hdncurrentID'), CFN: f, CMI: m, CLN: l, IsSave: 'true', Clc_Name: fp_Val('hdnFormatedName') }, function () {
        fp_SetVal('txtContactNameFull', fp_Val('hdnFormatedName'));
    });
}

// Billing/directory/mailing/sync boxes are saved at once for the address tab shown.
function SaveContactBillingCheckbox(psObjId, psContactId) {
    if (!psContactId) return;
    var chk = document.getElementById(psObjId);
    if (psObjId == 'chkBilling' && !chk.checked && fp_Val('Hidden_chkbilling') != 'no' && fp_Val('Hidden_chkbilling') != '') {
        alert('This contact has projects, invoices or transactions: the billing flag stays set.'); chk.checked = true; return;
    }
    fp_ContactAjax('SAVECONTACTBILLINGCHECKBOX', { hiddenContactId: psContactId, ObjId: psObjId, objFlag: chk.checked, selectedtab: fp_Val('hdnSelectedTab') }, null);
    if (psObjId == 'chkBilling') ShowInvoiceAndTransactionTabs(chk.checked);
}

function ShowInvoiceAndTransactionTabs(pbShow) {
    var ids = ['invoicesTab', 'transactiontab'];
    for (var i = 0; i < ids.length; i++) { var el = document.getElementById(ids[i]); if (el) el.style.visibility = pbShow ? '' : 'hidden'; }
}

// A communication shows its type as grey text until something is typed.
function clear_default_text(poTxt) {
    var dd = poTxt.parentNode.parentNode.getElementsByTagName('select')[0];
    if (dd && poTxt.value == dd.options[dd.selectedIndex].text) poTxt.value = '';
    fp_SetVal('hdnBufferState', '1');
}

// Phone numbers take the company's phone format (#: a digit) when the digits fit it.
function showformat(poTxt) {
    var dd = poTxt.parentNode.parentNode.getElementsByTagName('select')[0];
    if (poTxt.value == '') { if (dd) poTxt.value = dd.options[dd.selectedIndex].text; return; }
    var sys = poTxt.parentNode.parentNode.querySelector('input[id$="hdnSystemId"]'), f = fp_Val('phone_format'), d = poTxt.value.replace(/\D/g, '');
    if (fp_Val('phone_format_flag') == '1' || !sys || '1234'.indexOf(sys.value) < 0 || sys.value == '' || !f) return;
    if (d.length != (f.match(/#/g) || []).length || /[^\d\s().+-]/.test(poTxt.value)) return;
    var j = 0;
    poTxt.value = f.replace(/#/g, function () { return d.charAt(j++); });
}

function ChangeImage(poDd) {
    fp_ContactAjax('GETNEWCOMMUNICATIONTYPE', { Communication_type: poDd.value }, function (r) {
        try { r = JSON.parse(r); } catch (e) { return; }
        var row = poDd.parentNode.parentNode, img = row.querySelector('input[type="image"]'), sys = row.querySelector('input[id$="hdnSystemId"]');
        if (img) img.src = r.URL;
        if (sys) sys.value = r.System_ID;
    });
}

// Swapping two communications: the first click marks a row ("sort^id"), the second posts back.
function fp_ContactMoveComm(psSortAndId) {
    if (fp_Val('hdnSortOrderFirst') == '') { fp_SetVal('hdnSortOrderFirst', psSortAndId); alert('Now click "move" on the row to swap it with.'); return false; }
    return true;
}

function fp_ContactPrintDoc(psKind) {
    fp_SetVal('hdndocPath', fp_Val(psKind == 'imgLabel' ? 'ddLabel' : 'ddEnvelope'));
    __doPostBack(psKind, '');
}

// Record navigation over the contacts of the list (hdnIDcollection: ids separated by "," or "|.").
var ga_ContactIds = [];
function initilize() {
    ga_ContactIds = fp_Val('hdnIDcollection').split(/\|\.|,/);
    var i = ga_ContactIds.indexOf(fp_Val('hdncurrentID')), cur = document.getElementById('lblcurrent');
    if (cur) cur.innerHTML = ga_ContactIds[0] == '' ? '' : (i + 1) + ' of ' + ga_ContactIds.length;
}

function navigate(psDirection) {
    if (ga_ContactIds.length == 0 || ga_ContactIds[0] == '') initilize();
    var i = ga_ContactIds.indexOf(fp_Val('hdncurrentID')), n = ga_ContactIds.length;
    if (n == 0 || ga_ContactIds[0] == '') { location.href = 'ContactEdit.aspx?Page=Contact'; return; }
    i = psDirection == 'P' ? (i <= 0 ? n - 1 : i - 1) : (i + 1) % n;
    location.href = 'ContactEdit.aspx?Page=Contact&ContactId=' + ga_ContactIds[i];
}

// The contact's tabs open in the frame ifContact (InnerLink: the part of the tab to show).
function openContactDetils(psPage, psInnerLink) {
    var f = document.getElementById('ifContact');
    if (!f || !psPage) return;
    if (psInnerLink) psPage += (psPage.indexOf('?') < 0 ? '?' : '&') + 'InnerLink=' + encodeURIComponent(psInnerLink);
    f.src = psPage;
}

// An entry field of a tab page marks itself as changed.
function changeColor(poEl) { poEl.style.backgroundColor = '#ffffe0'; }

// Project tab of a contact: unlinks the project of the row (its id in the row's second, hidden cell).
function fp_Delete(poBtn) {
    if (confirm('Remove this project from the contact?')) __doPostBack('delete', poBtn.parentNode.parentNode.cells[1].innerHTML);
}

// Logs tab of a contact: one of the notes, submittals, drawings and RFIs parts at a time.
function fp_ContactLogShow(psDiv) {
    var ids = ['div_grid_notes', 'div_grid_submittals', 'div_grid_drawings', 'div_grid_RFI'];
    for (var i = 0; i < ids.length; i++) { var el = document.getElementById(ids[i]); if (el) el.style.display = ids[i] == psDiv ? '' : 'none'; }
    fp_SetVal('hdnShowSelectedDiv', psDiv);
}

// Events tab of a contact: date, start, hours and type are needed for a new event.
function validation() {
    alert('Please enter the date, start time, hours and type of the event.');
}

// Miscellaneous tab of a contact: a picture is chosen, then posted back as UploadDoc (the contact's),
// UploadLineItemPic (a new field's), ChangePic or DeletePic (a field's, by row index).
var skipWarning = false, gs_ContactMiscUpload = null;
function fp_ContactMiscUpload(psKind, psArgument) {
    gs_ContactMiscUpload = [psKind, psArgument];
    var f = document.getElementById('fileUploaddocument');
    if (f) f.click();
}
function fp_ContactMiscUploadGo() {
    if (gs_ContactMiscUpload) __doPostBack(gs_ContactMiscUpload[0], gs_ContactMiscUpload[1]);
}
function ChangePhoto(pnRow) { fp_ContactMiscUpload('ChangePic', String(pnRow)); }
function DeletePhoto(pnRow) { if (confirm('Delete the picture of this field?')) __doPostBack('DeletePic', String(pnRow)); }

// Transactions tab of a contact: a new payment (or refund) for the contact and the project chosen.
function fp_ContactNewTransaction(psExtra) {
    window.open('../Billing/TransactionDetail.aspx?TransID=New&RQF=CONTACT&Contact_id=' + fp_Val('hdncontactid') + '&ProjectID=' + fp_Val('hdn_project_Id') + psExtra,
        'TransactionDetail', 'height=765,width=965,scrollbars=1,resizable=1');
}

// ---- Time & Expense (TimeExpense/) ----

// T&E container: shows the tab named in pagename (Time, Expense, TEDetail, TEFilter) in the frame; TEDetail opens the slip in TEID.
function fp_TETab(psPage) {
    var pages = { TIME: 'Time1.aspx', EXPENSE: 'Expense.aspx', TEDETAIL: 'TEDetail.aspx', TEFILTER: 'TEFilter.aspx' };
    var key = (psPage || 'Time').toUpperCase();
    if (!pages[key]) key = 'TIME';
    var url = pages[key], id = document.getElementById('TEID').value;
    if (key == 'TEDETAIL' && id) url += '?SlipID=' + encodeURIComponent(id);
    document.getElementById('pagename').value = psPage;
    document.getElementById('iframeTE').src = url;
    ['Time', 'Expense', 'TEDetail', 'TEFilter'].forEach(function (t) {
        var el = document.getElementById(t);
        if (el) el.className = t.toUpperCase() == key ? 'tabOn' : '';
    });
    return false;
}
function fp_TEInit() { fp_TETab(document.getElementById('pagename').value); }

// T&E pickers: the rows of AOAjax typeAhead (tableName; ID = employee, project or phase; Parent_ID = the row opened) whose
// name starts with the text typed, under the box; a pick puts the name in the box and the id in the hidden field psHiddenId.
// With pbOpen a row that has children (the task list's task types, a task with sub-tasks) opens them instead; pfPicked runs after a pick.
function fp_TEPick(poInput, psHiddenId, psTable, psId, psParentId, pbOpen, pfPicked) {
    document.getElementById(psHiddenId).value = '';
    var text = poInput.value.toLowerCase(), xhr = new XMLHttpRequest();
    xhr.open('GET', gs_AOAjaxURL + '?CustomCall=typeAhead&tableName=' + psTable + '&ID=' + encodeURIComponent(psId || '') +
        (psParentId ? '&Parent_ID=' + encodeURIComponent(psParentId) : '') + '&nocache=' + new Date().getTime(), true);
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4 || xhr.status != 200 || poInput.value.toLowerCase() != text) return;
        var rows = [];
        try { rows = JSON.parse(xhr.responseText).Value || []; } catch (e) { return; }
        fp_HideItems(poInput);
        var list = document.createElement('div');
        list.id = poInput.id + '_items';
        list.style.cssText = 'position:absolute;background:#fff;border:1px solid #888;z-index:1000;max-height:15em;overflow:auto;';
        list.style.left = poInput.getBoundingClientRect().left + window.pageXOffset + 'px';
        list.style.top = poInput.getBoundingClientRect().bottom + window.pageYOffset + 'px';
        rows.forEach(function (r) {
            var pair = String(r.ID || '').split(' |. '), name = String(r.text || pair[0]), id = r.value ? String(r.value).split(' |. ')[0] : pair[1] || '';
            if (name.toLowerCase().indexOf(text) != 0) return;
            var item = document.createElement('div');
            item.style.cssText = 'padding:1px 4px;cursor:pointer;';
            item.appendChild(document.createTextNode(name));
            item.onmousedown = function () {
                fp_HideItems(poInput);
                if (pbOpen && r.haschild == 1) { poInput.value = ''; fp_TEPick(poInput, psHiddenId, psTable, psId, String(r.value), pbOpen); return; }
                poInput.value = name; document.getElementById(psHiddenId).value = id;
                if (pfPicked) pfPicked();
            };
            list.appendChild(item);
        });
        if (list.childNodes.length) document.body.appendChild(list);
        poInput.onblur = function () { fp_HideItems(poInput); };
    };
    xhr.send(null);
}

// Opens a slip in the container's "Time & Charges" tab (TEDetail).
function fp_TEOpenSlip(psId) {
    var p = window.parent;
    if (p && p != window && p.document.getElementById('TEID')) { p.document.getElementById('TEID').value = psId; p.fp_TETab('TEDetail'); }
    else location.href = 'TEDetail.aspx?SlipID=' + encodeURIComponent(psId);
    return false;
}

// Time card: a click on a day (or the week total) shows its slips: "date*div id", then the hidden cmdOneDay.
function fp_TimeDay(psDivId) {
    var day = psDivId.substring(0, 3), lbl = document.getElementById(day + '_Date');
    document.getElementById('HiddenContextDayDate').value = (day == 'Tot' || !lbl ? '#12:00:00 AM#' : lbl.innerHTML) + '*' + psDivId;
    document.getElementById('cmdOneDay').click();
}

// Time card: Edit puts the row's slip into the entry row; btnNew then updates it (HiddenTE_UpdateType other than NEW).
function fp_TimeEditRow(poLink) {
    var d = function (n) { return poLink.getAttribute('data-' + n) || ''; }, set = function (id, v) { document.getElementById(id).value = v; };
    set('Hidden_TEID', d('id')); set('HiddenTE_UpdateType', 'EDIT');
    set('txtSlipDateheader', d('date')); set('txtProjectHeader', d('project')); set('gridTE_HiddenProjectHeader', d('projectid'));
    set('txtPhaseHeader', d('phase')); set('gridTE_HiddenPhaseHeader', d('phaseid')); set('hdnOldPhaseID', d('phaseid'));
    set('txtJobCodeHeader', d('jobcode')); set('gridTE_HiddenJobCodeHeader', d('jobcodeid'));
    set('txttask', d('task')); set('Hiddentask', d('taskid')); set('Hiddenusertaskfortask', d('taskid') ? '1' : '0');
    set('txtDescriptionHeader', d('desc')); set('txtHoursHeader', d('hours'));
    document.getElementById('chkChargeHeader').checked = d('charge') == '1';
    return false;
}

// ---- Calendar (Cal/): container, calendar tab, event details, event list, recurrence, slips ----

// Container (CalendarDetailView): shows the tab hdnSelectedTab in its frame.
function selectTab() { fp_CalTab(fp_Val('hdnSelectedTab') || 'Calendar'); }

function fp_CalTab(psTab) {
    var id = psTab == 'EventDetails' ? fp_Val('hdnEventId') : '';
    var url = psTab + '.aspx?Page=Calendar' + (id ? '&pEventID=' + id : '');
    if (psTab == 'EventDetails' && fp_Val('hdnEventType')) url += '&pEventType=' + encodeURIComponent(fp_Val('hdnEventType'));
    var ctr = /[?&](ContactAttendee|project_id|pSelectedDate)=[^&]*/g, m, q = location.search;
    if (psTab == 'EventDetails') while ((m = ctr.exec(q))) url += '&' + m[0].substring(1);
    document.getElementById('ifCalendar').src = url;
    ['Calendar', 'EventDetails', 'CalendarFilter'].forEach(function (t) {
        var el = document.getElementById(t);
        if (el) el.style.fontWeight = t == psTab ? 'bold' : '';
    });
    document.getElementById('hdnSelectedTab').value = psTab;
    var del = document.getElementById('lnkDelete');
    if (del) del.style.display = psTab == 'EventDetails' && id ? '' : 'none';
    fp_CalCounter();
}

function fp_CalNew() { location.href = 'CalendarDetailView.aspx?Page=Calendar&SelectedTab=EventDetails'; }

function fp_CalIds() { return fp_Val('hdnIDcollection').split(/\|\.|,/).filter(function (s) { return s != '' && s != '#'; }); }

function fp_CalCounter() {
    var ids = fp_CalIds(), i = ids.indexOf(fp_Val('hdncurrentID')), el = document.getElementById('lblcurrent');
    if (el) el.innerHTML = i < 0 ? '' : (i + 1) + ' of ' + ids.length;
}

// Previous/next event of the list the container was opened from (Session EventListIDs).
function fp_CalNavigate(psDirection) {
    var ids = fp_CalIds(), n = ids.length, i = ids.indexOf(fp_Val('hdncurrentID'));
    if (n == 0) return;
    i = psDirection == 'P' ? (i <= 0 ? n - 1 : i - 1) : (i + 1) % n;
    location.href = 'CalendarDetailView.aspx?Page=Calendar&SelectedTab=EventDetails&pEventID=' + ids[i];
}

// Delete dialogs: the container's (current event or whole series), the event list's (row of the
// clicked image: hdnEventId, hdnFlagRptId) and the event details' slip choice (pnlCS).
function ShowConfirmationDialog(poEl) {
    var cs = document.getElementById('pnlCS');
    if (cs) { cs.style.display = 'block'; return false; }
    var dlg = document.getElementById('panel_details'), rpt = '';
    if (poEl && poEl.tagName) {
        var tr = poEl; while (tr && tr.tagName != 'TR') tr = tr.parentNode;
        var h = function (s) { var el = tr.querySelector('input[id$="' + s + '"]'); return el ? el.value : ''; };
        document.getElementById('hiddenEventID').value = h('hdnEventId');
        document.getElementById('hiddenEventRecurrenceID').value = rpt = h('hdnFlagRptId');
    } else {
        if (!fp_Val('hdnEventId')) return false;
        if (fp_Val('hdndeleteEvent') == 'false' || fp_Val('hdndeleteEventothers') == 'false') { ShowSecurityMessage('Delete Calendar Event', 'Calendar'); return false; }
        rpt = fp_Val('hdnRepeating');
    }
    document.getElementById('cmdPnlDeletewholeSeries').style.display = rpt ? '' : 'none';
    dlg.style.display = 'block';
    return false;
}

function ShowDuplicateMessage(pnEventId) {
    if (confirm('Make a copy of this event?')) __doPostBack('fpDuplicateRecord', String(pnEventId));
}

// Event details: the hours (read only; the save and the event's slips take them) follow the start and end times.
function fp_EventHours() {
    var t = function (id) {
        var m = /^(\d{1,2}):(\d{2})\s*([AaPp][Mm])?$/.exec(fp_Val(id).replace(/^\s+|\s+$/g, ''));
        if (!m) return null;
        var h = +m[1] % (m[3] ? 12 : 24) + (m[3] && m[3].toUpperCase() == 'PM' ? 12 : 0);
        return h * 60 + +m[2];
    };
    var s = t('txtStartTime'), e = t('txtEndTime');
    if (s != null && e != null) fp_SetVal('txtHrs', Math.round((e - s) / 60 * 100) / 100);
}

// Event details: opens pages (search/assign) in the container's window.
function fpRedirect(psURL) { window.parent.location = psURL; }

function OnChangeProjectID(psSource) {
    var a = document.getElementById('DDProjectID'), b = document.getElementById('ddProjectName');
    if (a && b) { if (psSource == '1') b.value = a.value; else a.value = b.value; }
}

// Called once an event is loaded or saved: the form as saved, so that leaving it unsaved can be told.
var gs_CalSaved = null, skipWarning = false;
function Save() {
    var f = document.forms[0];
    gs_CalSaved = f ? Array.prototype.map.call(f.elements, function (e) { return e.type == 'checkbox' ? e.checked : e.value; }).join('|') : null;
}

function OpenRepeatEventPopUpWindow(psDate, psStart, psEnd, psEventId, psRecurrenceId, psEnabled, psHours, psDate2) {
    if (psEnabled != 'True' || !psEventId) { alert('Please save the event first.'); return; }
    var url = 'Recurrence.aspx?Event_id=' + psEventId + '&pDate=' + encodeURIComponent(psDate) + '&StartTime=' + encodeURIComponent(psStart) +
        '&EndTime=' + encodeURIComponent(psEnd) + '&duration=' + encodeURIComponent(psHours) + '&isRecurring=' + encodeURIComponent(psRecurrenceId);
    var w = window.open(url, 'Recurrence', 'status=0,top=60,left=100,toolbar=0,width=720,height=560,scrollbars=1,resizable=1');
    if (w) w.focus();
}

// Slip choice of the event details: one team member, or every attendee.
function fp_CalSlips(pbOne) {
    var url = '../Cal/CalendarSlips.aspx?arguments=' + fp_Val('DDProjectID') + ',' + fp_Val('hdnEventId') + (pbOne ? ',True' : '');
    document.getElementById('pnlCS').style.display = 'none';
    var w = window.open(url, 'calenderslipDailogue', 'status=0,top=120,left=70,toolbar=0,width=630,height=350,scrollbars=0,resizable=0');
    if (w) w.focus();
    return false;
}

// Recurrence popup.
function NumericOnly(poEvent) {
    var k = poEvent.which || poEvent.keyCode;
    return k < 32 || (k >= 48 && k <= 57);
}

function fpAsk() {
    if (confirm('This event belongs to a series. Apply the new pattern to the whole series?')) {
        document.getElementById('HiddenOverwriteRecurrence').value = 'Yes';
        __doPostBack('lnkSave', '');
    } else window.close();
}

// Calendar tab: a month, week or day grid of the events of JsonResponse.ashx. Changes go through the
// page methods of Calendar.aspx (POST Calendar.aspx/<method>, JSON).
var gd_CalDate = null, gs_CalView = 'month', ga_CalEvents = [];

function fp_Pad(n) { return ('0' + n).slice(-2); }
function fp_IsoDate(d) { return d.getFullYear() + '-' + fp_Pad(d.getMonth() + 1) + '-' + fp_Pad(d.getDate()); }
function fp_ParseIso(s) { var p = s.split(/[-T:]/); return new Date(+p[0], p[1] - 1, +p[2], +(p[3] || 0), +(p[4] || 0), +(p[5] || 0)); }
function fp_Time24(d) { return fp_Pad(d.getHours()) + ':' + fp_Pad(d.getMinutes()); }

// "dd-MM-yyyy hh:mm:ss tt", the form the page methods parse.
function fp_CalStamp(psDate, psTime) {
    var d = fp_ParseIso(psDate + 'T' + (psTime || '00:00') + ':00'), h = d.getHours() % 12 || 12;
    return fp_Pad(d.getDate()) + '-' + fp_Pad(d.getMonth() + 1) + '-' + d.getFullYear() + ' ' + fp_Pad(h) + ':' + fp_Pad(d.getMinutes()) + ':00 ' + (d.getHours() < 12 ? 'AM' : 'PM');
}

function fp_PageMethod(psMethod, poArgs, pfDone) {
    var xhr = new XMLHttpRequest();
    xhr.open('POST', 'Calendar.aspx/' + psMethod, true);
    xhr.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4) return;
        var r = null;
        try { r = JSON.parse(xhr.responseText).d; } catch (e) { }
        document.getElementById('jsonDiv').innerHTML = '';
        document.getElementById('jsonDiv').appendChild(document.createTextNode(xhr.status == 200 ? String(r) : 'Error ' + xhr.status));
        if (pfDone) pfDone(xhr.status == 200 ? r : null);
    };
    xhr.send(JSON.stringify(poArgs));
}

function fp_CalInit() {
    if (!document.getElementById('calendar') || !document.getElementById('HiddenLastView')) return;
    gs_CalView = fp_Val('HiddenLastView') || 'month';
    var d = fp_CalBoxDate();
    gd_CalDate = isNaN(d.getTime()) ? new Date() : d;
    fp_CalLoad();
}
if (window.addEventListener) window.addEventListener('load', fp_CalInit, false);

// The Go to date box holds the date in the user's format (AODateFormat, MM/DD/YYYY or DD/MM/YYYY).
function fp_CalBoxDate() {
    var p = fp_Val('txtGotoDate').split(/[\/.-]/), dm = (fp_Val('AODateFormat') || 'MM/DD/YYYY').toUpperCase().indexOf('DD') == 0;
    return p.length < 3 ? new Date(NaN) : new Date(parseInt(p[2], 10), (dm ? p[1] : p[0]) - 1, +(dm ? p[0] : p[1]));
}

function fp_CalGoto() {
    var d = fp_CalBoxDate();
    if (!isNaN(d.getTime())) { gd_CalDate = d; fp_CalLoad(); }
}

// First and last day shown.
function fp_CalRange() {
    var d = new Date(gd_CalDate.getFullYear(), gd_CalDate.getMonth(), gd_CalDate.getDate()), sow = parseInt(fp_Val('hdnStartofWeek') || '0', 10) || 0;
    if (gs_CalView == 'agendaDay') return [d, d];
    if (gs_CalView == 'month') d.setDate(1);
    d.setDate(d.getDate() - ((d.getDay() - sow + 7) % 7));
    var e = new Date(d); e.setDate(e.getDate() + (gs_CalView == 'month' ? 41 : 6));
    return [d, e];
}

function fp_CalLoad() {
    var r = fp_CalRange(), xhr = new XMLHttpRequest();
    xhr.open('GET', 'JsonResponse.ashx?start=' + fp_IsoDate(r[0]) + '&end=' + fp_IsoDate(r[1]) + '&nocache=' + new Date().getTime(), true);
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4) return;
        try { ga_CalEvents = JSON.parse(xhr.responseText); } catch (e) { ga_CalEvents = []; }
        fp_CalRender();
    };
    xhr.send(null);
    fp_AOAjax('CustomCall=UpdateSessions&pView=' + gs_CalView + '&pDate=' + encodeURIComponent(fp_IsoDate(gd_CalDate)));
}

function fp_CalStep(pnDir) {
    if (pnDir == 0) gd_CalDate = new Date();
    else if (gs_CalView == 'month') gd_CalDate = new Date(gd_CalDate.getFullYear(), gd_CalDate.getMonth() + pnDir, 1);
    else gd_CalDate.setDate(gd_CalDate.getDate() + pnDir * (gs_CalView == 'agendaWeek' ? 7 : 1));
    fp_CalLoad();
}

function fp_CalSetView(psView) { gs_CalView = psView; fp_CalLoad(); }

function fp_CalRender() {
    var box = document.getElementById('calendar'), r = fp_CalRange(), weekends = document.getElementById('chkShowWeekends');
    var showWE = !weekends || weekends.checked, names = ['Sun', 'Mon', 'Tue', 'Wed', 'Thu', 'Fri', 'Sat'];
    var h = '<div><a href="#" onclick="fp_CalStep(-1);return false;">&lt;</a> <a href="#" onclick="fp_CalStep(0);return false;">today</a> ' +
        '<a href="#" onclick="fp_CalStep(1);return false;">&gt;</a> <b>' + (gs_CalView == 'month' ? (gd_CalDate.getMonth() + 1) + '/' + gd_CalDate.getFullYear() : fp_IsoDate(r[0]) + (gs_CalView == 'agendaDay' ? '' : ' - ' + fp_IsoDate(r[1]))) + '</b> ' +
        '[<a href="#" onclick="fp_CalSetView(\'agendaDay\');return false;">day</a> | <a href="#" onclick="fp_CalSetView(\'agendaWeek\');return false;">week</a> | ' +
        '<a href="#" onclick="fp_CalSetView(\'month\');return false;">month</a>]</div><table><tr>';
    var days = [], d = new Date(r[0]);
    while (d <= r[1]) { days.push(new Date(d)); d.setDate(d.getDate() + 1); }
    var cols = gs_CalView == 'agendaDay' ? 1 : 7;
    for (var c = 0; c < cols; c++) if (showWE || cols == 1 || (days[c].getDay() != 0 && days[c].getDay() != 6)) h += '<th>' + names[days[c].getDay()] + '</th>';
    h += '</tr>';
    for (var i = 0; i < days.length; i++) {
        var day = days[i], iso = fp_IsoDate(day);
        if (i % cols == 0) h += '<tr>';
        if (showWE || cols == 1 || (day.getDay() != 0 && day.getDay() != 6)) {
            h += '<td data-date="' + iso + '" ondragover="event.preventDefault();" ondrop="fp_CalDrop(event, this);"' + (gs_CalView == 'month' && day.getMonth() != gd_CalDate.getMonth() ? ' class="other"' : '') + '>' +
                day.getDate() + ' <a href="#" title="New event" onclick="fp_CalShowAdd(\'' + iso + '\');return false;">+</a>';
            ga_CalEvents.filter(function (ev) { return ev.start.substring(0, 10) == iso; })
                .sort(function (a, b) { return a.start < b.start ? -1 : 1; })
                .forEach(function (ev) {
                    var t = ev.allDay ? '' : ev.start.substring(11, 16) + '-' + ev.end.substring(11, 16) + ' ';
                    h += '<span class="ev" draggable="true" id="ev' + ev.id + '" ondragstart="event.dataTransfer.setData(\'text\', \'' + ev.id + '\');" onclick="fp_CalShowUpdate(' + ev.id + ');" title="' +
                        fp_Html(ev.description + (ev.event_attendees ? ' (' + ev.event_attendees + ')' : '')) + '">' + fp_Html(t + ev.title) + '</span>';
                });
            h += '</td>';
        }
        if (i % cols == cols - 1) h += '</tr>';
    }
    box.innerHTML = h + '</table>';
}

function fp_Html(s) { return String(s == null ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;'); }
function fp_CalFind(pnId) { return ga_CalEvents.filter(function (e) { return e.id == pnId; })[0]; }
function fp_CalSec(pnBit) { return (fp_Val('HiddenSecuritybits') || '').split('|.')[pnBit] != '0'; }
function fp_CalCloseDialogs() { document.getElementById('updatedialog').style.display = 'none'; document.getElementById('addDialog').style.display = 'none'; }
function fp_CalHours(psD1, psT1, psD2, psT2) { return Math.round((fp_ParseIso(psD2 + 'T' + psT2) - fp_ParseIso(psD1 + 'T' + psT1)) / 36000) / 100; }

function fp_CalShowAdd(psDate) {
    fp_CalCloseDialogs();
    document.getElementById('addEventName').value = '';
    document.getElementById('addEventDesc').value = '';
    document.getElementById('addEventStart').value = document.getElementById('addEventEnd').value = psDate;
    document.getElementById('addEventStartTime').value = '09:00';
    document.getElementById('addEventEndTime').value = '10:00';
    document.getElementById('HiddenStartDate').value = psDate;
    document.getElementById('addDialog').style.display = 'block';
}

function fp_CalAdd() {
    var g = function (id) { return document.getElementById(id).value; }, prj = document.getElementById('DDProjectID'), typ = document.getElementById('DDType');
    if (g('addEventName') == '') { alert('Please enter a title.'); return; }
    var ev = {
        title: g('addEventName'), description: g('addEventDesc'),
        start: fp_CalStamp(g('addEventStart'), g('addEventStartTime')), end: fp_CalStamp(g('addEventEnd'), g('addEventEndTime')),
        project_id: prj.value, project_Name: prj.selectedIndex >= 0 ? prj.options[prj.selectedIndex].text : '',
        event_type: typ.selectedIndex >= 0 ? typ.options[typ.selectedIndex].text : '', event_type_id: typ.value,
        alldayflag_chktype: document.getElementById('addEventAllDay').checked ? 'on' : '',
        Duration: fp_CalHours(g('addEventStart'), g('addEventStartTime'), g('addEventEnd'), g('addEventEndTime'))
    };
    fp_PageMethod('addEvent', { improperEvent: ev }, function (id) { fp_CalCloseDialogs(); if (id == -1) alert('The event was not added.'); fp_CalLoad(); });
}

function fp_CalShowUpdate(pnId) {
    var ev = fp_CalFind(pnId);
    fp_CalCloseDialogs();
    document.getElementById('eventId').value = ev.id;
    document.getElementById('eventName').value = ev.title;
    document.getElementById('eventDesc').value = ev.description;
    document.getElementById('eventStart').value = ev.start.substring(0, 10);
    document.getElementById('eventStartTime').value = ev.start.substring(11, 16);
    document.getElementById('eventEnd').value = ev.end.substring(0, 10);
    document.getElementById('eventEndTime').value = ev.end.substring(11, 16);
    document.getElementById('eventAllDay').checked = ev.allDay;
    document.getElementById('DDprojectupdate').value = ev.project_id;
    document.getElementById('DDtypeupdate').value = ev.event_type_id;
    document.getElementById('eventattendees').innerHTML = fp_Html(ev.event_attendees || '');
    document.getElementById('btnDeleteSeries').style.display = ev.recurring == '1' ? '' : 'none';
    document.getElementById('HiddenStartDateUpdate').value = ev.start;
    document.getElementById('updatedialog').style.display = 'block';
}

// Security bits (HiddenSecuritybits): delete own, delete others, edit own, edit others, view own, view others.
function fp_CalAllowed(poEv, pnOwnBit, psWhat) {
    var own = poEv.created_by_id.toLowerCase() == fp_Val('userid').toLowerCase();
    if (fp_CalSec(own ? pnOwnBit : pnOwnBit + 1)) return true;
    ShowSecurityMessage(psWhat + (own ? ' (personal)' : ' (others)'), 'Calendar');
    return false;
}

function fp_CalUpdate() {
    var g = function (id) { return document.getElementById(id).value; }, ev = fp_CalFind(g('eventId'));
    if (!fp_CalAllowed(ev, 2, 'Edit Event Details')) return;
    var prj = document.getElementById('DDprojectupdate'), typ = document.getElementById('DDtypeupdate');
    var allDay = document.getElementById('eventAllDay').checked ? 'on' : '';
    var hrs = fp_CalHours(g('eventStart'), g('eventStartTime'), g('eventEnd'), g('eventEndTime'));
    var upd = {
        id: ev.id, title: g('eventName'), description: g('eventDesc'), Duration: hrs, project_id: prj.value,
        project_Name: prj.selectedIndex >= 0 ? prj.options[prj.selectedIndex].text : '', event_type: typ.selectedIndex >= 0 ? typ.options[typ.selectedIndex].text : '',
        event_type_id: typ.value, alldayflag_chktype: allDay
    };
    fp_PageMethod('UpdateEvent', { cevent: upd }, function () {
        var start = g('eventStart') + 'T' + g('eventStartTime'), end = g('eventEnd') + 'T' + g('eventEndTime');
        if (start == ev.start.substring(0, 16) && end == ev.end.substring(0, 16)) { fp_CalCloseDialogs(); fp_CalLoad(); return; }
        fp_PageMethod('UpdateEventTime', { improperEvent: { id: ev.id, start: fp_CalStamp(g('eventStart'), g('eventStartTime')), end: fp_CalStamp(g('eventEnd'), g('eventEndTime')), Duration: hrs, alldayflag_chktype: allDay } },
            function () { fp_CalCloseDialogs(); fp_CalLoad(); });
    });
}

// An event dropped on another day keeps its times and length.
function fp_CalDrop(poEvent, poCell) {
    poEvent.preventDefault();
    var ev = fp_CalFind(poEvent.dataTransfer.getData('text'));
    if (!ev || !fp_CalAllowed(ev, 2, 'Edit Event Details')) return;
    var s = fp_ParseIso(ev.start), e = fp_ParseIso(ev.end), days = Math.round((fp_ParseIso(poCell.getAttribute('data-date')) - fp_ParseIso(ev.start.substring(0, 10))) / 86400000);
    if (days == 0) return;
    s.setDate(s.getDate() + days); e.setDate(e.getDate() + days);
    fp_PageMethod('UpdateEventTime', { improperEvent: { id: ev.id, start: fp_CalStamp(fp_IsoDate(s), fp_Time24(s)), end: fp_CalStamp(fp_IsoDate(e), fp_Time24(e)), Duration: ev.Duration, alldayflag_chktype: ev.allDay ? '1' : '0' } }, fp_CalLoad);
}

function fp_CalDelete(psOpt) {
    var ev = fp_CalFind(document.getElementById('eventId').value);
    if (!fp_CalAllowed(ev, 0, 'Delete Calendar Event')) return;
    if (!confirm(psOpt == '2' ? 'Delete the whole series?' : 'Delete this event?')) return;
    fp_PageMethod('deleteEvent', { id: ev.id, pOptDeleteSeriesOrEventOnly: psOpt }, function () { fp_CalCloseDialogs(); fp_CalLoad(); });
}

function fp_CalOpenDetails() {
    var ev = fp_CalFind(document.getElementById('eventId').value);
    if (!fp_CalAllowed(ev, 4, 'View Event Details')) return;
    window.parent.location = 'CalendarDetailView.aspx?Page=Calendar&SelectedTab=EventDetails&pEventID=' + ev.id;
}

// ---- Preferences: users, workgroups, company and licence (Preference/Users*, WorkGroup*, Company; Company/) ----

// Help page of a form, in its own window.
function DisplayHelp(psUrl, pbModal) { window.open(gs_AppRoot.replace(/\/$/, '') + psUrl, 'help'); }

function fp_ShowPanel(psId, pbShow) { var el = document.getElementById(psId); if (el) el.style.display = pbShow ? 'block' : 'none'; }

// A click on a user's name or status selects the row: its ">" (Select) link posts back.
function fp_SelRow(pnIndex) {
    var grid = document.getElementById('gridUser'), row = grid ? grid.rows[pnIndex + 1] : null;
    var link = row ? row.querySelector('td.selcol a') : null;
    if (link) link.click();
    return false;
}

// A grid row whose licence box, workgroup, name or default box changed: its hdnRowChanged is marked, and
// hdngridUserUpdated tells the save to write the user list.
function fpSetRowChangedState(poEl) {
    var row = poEl; while (row && row.tagName != 'TR') row = row.parentNode;
    var flag = row ? row.querySelector('input[id$="hdnRowChanged"]') : null;
    if (flag) flag.value = 'RowChanged';
    fp_SetVal('hdngridUserUpdated', 'True');
}

// One default workgroup: checking a row's default box clears the others (their rows are marked changed).
function fnCheckUnCheck(psId) {
    var me = document.getElementById(psId);
    if (!me || !me.checked) return;
    var boxes = document.querySelectorAll('input[id$="chkDefault"]');
    for (var i = 0; i < boxes.length; i++) if (boxes[i] != me && boxes[i].checked) { boxes[i].checked = false; fpSetRowChangedState(boxes[i]); }
}

// New user panel: name^initials^login^password for the code's btnDone.
function fp_AddUserDetails() {
    fp_SetVal('hdnUserDetails', [fp_Val('txtUserName'), fp_Val('txtInital'), fp_Val('txtLoginName'), fp_Val('txtPassword')].join('^'));
}

// Phone and fax take the company's phone format (#: a digit) when the digits fit it.
function fp_phoneformat(poTxt, psHidden) {
    var f = fp_Val('phone_format'), d = poTxt.value.replace(/\D/g, ''), j = 0;
    if (fp_Val('phone_format_flag') == '1' || !f || d.length != (f.match(/#/g) || []).length) return;
    poTxt.value = f.replace(/#/g, function () { return d.charAt(j++); });
}

// After a partial post-back of the user details: the rows' handlers are inline, the type-ahead lists
// are built on each key press, so there is nothing to bind again.
function RebindOnHover() { }
function ReassignAjaxList() { _hids(); }

// ---- Billing (Billing/) ----

// Billing container: shows the tab named in hdnSelTab (projectsTab, Outstanding, History, Drafts) in the frame.
function fp_BillingTab(psTab) {
    var pages = { projectsTab: 'Billing_Projects.aspx', Outstanding: 'Billing_Outstanding.aspx', History: 'Billing_Histoyr.aspx', Drafts: 'Billing_Drafts.aspx' };
    if (!pages[psTab]) psTab = 'projectsTab';
    document.getElementById('hdnSelTab').value = psTab;
    document.getElementById('ifBilling').src = pages[psTab];
    for (var t in pages) { var el = document.getElementById(t); if (el) el.className = t == psTab ? 'tabOn' : ''; }
    return false;
}
// Grid row selection: a row's check box writes True/False into the hidden field beside it.
function fp_SelectRow(poEl) {
    var chk = poEl.tagName == 'INPUT' ? poEl : poEl.getElementsByTagName('input')[0];
    var hdn = (poEl.closest('td') || poEl.parentNode).querySelector('input[type=hidden]');
    if (hdn) hdn.value = chk.checked ? 'True' : 'False';
}

// ---- AJAX handler (Main/AOAjax.ashx): session keep-alive, sync launchers (Main/SyncOptions.aspx, Main/frmQBSync.aspx) ----

// Pages with the main menu keep their session alive while open.
if (window.addEventListener) window.addEventListener('load', function () {
    if (document.getElementById('mainMenu')) setInterval(function () { fp_AOAjax('CustomCall=KeepSessionAlive'); }, 600000);
}, false);

function fp_AOAjaxGet(psQuery) {   // synchronous form of fp_AOAjax, for the steps of a sync
    var xhr = new XMLHttpRequest();
    xhr.open('GET', gs_AOAjaxURL + '?' + psQuery + '&nocache=' + new Date().getTime(), false);
    xhr.send(null);
    return xhr.status == 200 ? xhr.responseText : '';
}

// "Sync now": the server side of a sync for each checked kind, as the desktop sync utility runs it: the clock
// difference, the items changed since the last sync and the deleted items (MER text, rows split by |^|).
function fp_SyncNow() {
    var out = [], v = function (id) { var e = document.getElementById(id); return e ? e.value : ''; };
    var now = new Date(), p = function (n) { return (n < 10 ? '0' : '') + n; };
    fp_AOAjaxGet('CustomCall=SetErrorSystem');
    var diff = fp_AOAjaxGet('CustomCall=CalculateServerToClientTimeDiff&ClientCurrentTime=' + encodeURIComponent(
        p(now.getMonth() + 1) + '/' + p(now.getDate()) + '/' + now.getFullYear() + ' ' + p(now.getHours()) + ':' + p(now.getMinutes()) + ':' + p(now.getSeconds()))) || '0';
    [['chkcontacts', 'Contacts', 'contact', 'hdncontactSyncID'], ['chkemails', 'Emails', 'email', 'hdnmailSyncID'],
     ['chkevents', 'Events', 'event', 'hdneventSyncID']].forEach(function (k) {
        var chk = document.getElementById(k[0]);
        if (!chk || !chk.checked) return;
        var app = v('hdn' + k[1].replace(/s$/, '') + 'SyncApp') || 'Outlook', last = v('hdnLastSync' + k[1]);
        var items = fp_AOAjaxGet('CustomCall=FindItemsToSync&Type=' + k[1] + '&SyncApp=' + encodeURIComponent(app) +
            '&AttachmentsPath=' + encodeURIComponent(v('hdnattachments_' + k[2])) + '&LastSyncDate=' + encodeURIComponent(last) + '&TimeDiffInSeconds=' + diff);
        var syncId = v(k[3]) || 'sync_id_apple';
        var deleted = fp_AOAjaxGet('CustomCall=writeDeletedItems&Type=' + k[1] + '&ContactSyncID=' + syncId + '&EventSyncID=' + syncId +
            '&EmailSyncID=' + syncId + '&ContextSyncApp=' + encodeURIComponent(app));
        var n = function (s) { return s ? s.split('|^|').length - 1 : 0; };
        out.push(k[1] + ': ' + n(items) + ' to sync, ' + n(deleted) + ' deleted');
    });
    if (fp_AOAjaxGet('CustomCall=HasErrors') == 'True') out.push('Errors were logged (Sync/ErrorLog.txt).');
    document.getElementById('divSyncResult').innerHTML = out.join('<br />') || 'Nothing checked to sync.';
}

// QuickBooks links and help: the transfers themselves run in the desktop QuickBooks sync utility.
function fp_QBSync(poLink) {
    alert('"' + (poLink.textContent || poLink.innerText) + '": the QuickBooks transfers run in the QuickBooks sync utility on your computer.');
    return false;
}

// Slip detail (TEDetail.aspx): the project box shows the slip's project, the employee list follows HiddenEmpName.
function fp_TEDetailInit() {
    var prj = document.getElementById('txtProjectName'), pname = document.getElementById('pname');
    if (prj && pname && pname.value) prj.value = pname.value;
    var emp = document.getElementById('ddlteemployee'), id = document.getElementById('HiddenEmpName').value;
    if (emp && id) for (var i = 0; i < emp.options.length; i++) if (emp.options[i].value == id) emp.selectedIndex = i;
}
function fp_TEDetailEmployee(poList) {
    document.getElementById('HiddenEmpName').value = poList.value;
    document.getElementById('txtEmpName').value = poList.value ? poList.options[poList.selectedIndex].text : '';
    fp_TEDetailRate('PROJECT');
}
// The slip's rates in the boxes the save reads (AOAjax RateType), as the page fills them for the preferred project and
// the time card's gf_SetJobCodeRate works them out: PROJECT, the employee's member rate (kept in hdnempRate) and role;
// JOBCODE, the job code's rate, or the member rate where it has none (-1 or 0); both rates for time slips only.
// ACCOUNTCODE, the expense type's amount, quantity, cost rate, markup and employee reimbursable.
function fp_TEDetailRate(psType) {
    var el = function (id) { return document.getElementById(id); }, time = el('optTime').checked;
    var k = { PROJECT: ['HiddenProjectName', 'ProjetID'], JOBCODE: ['HiddenJobCodeName', 'job_code_id'], ACCOUNTCODE: ['ddExpenseType', 'account_id'] }[psType];
    if (!el(k[0]).value) return;
    fp_AOAjax('CustomCall=true&RateType=' + psType + '&userID=' + el('HiddenEmpName').value + '&' + k[1] + '=' + el(k[0]).value, function (text) {
        var r;
        try { r = JSON.parse(text); } catch (e) { return; }
        if (psType == 'PROJECT') {
            el('hdnempRate').value = r.billRate || '';
            for (var i = 0, o = el('ddRole').options; i < o.length; i++) if (r.role ? o[i].text == r.role : r.roleid && o[i].value == r.roleid) el('ddRole').selectedIndex = i;
            if (time) el('txtRate').value = r.billRate || '';
            if (el('HiddenJobCodeName').value) fp_TEDetailRate('JOBCODE');
        } else if (psType == 'JOBCODE') {
            if (time) el('txtRate').value = r.billRate > 0 ? r.billRate : el('hdnempRate').value;
        } else {
            el('txtRate').value = r.billRate; el('txtHours').value = r.quantity;
            el('txtusercostrate').value = el('hiddeniscostrate').value = r.costrate;
            el('chkApplymarkup').checked = r.mark_up; el('chkER').checked = r.emp_reinb;
        }
    });
}
// The slip's tax (AOAjax SLIPTAXDETAIL: the project's tax for the job code or project picked, time or expense) in the
// hidden fields the save reads, rates as percent (the answer's tax1, tax2 are fractions); the tax boxes show them.
function fp_TEDetailTax() {
    var job = document.getElementById('HiddenJobCodeName').value, prj = document.getElementById('HiddenProjectName').value;
    if (!job && !prj) return;
    fp_AOAjax('CustomCall=true&RateType=SLIPTAXDETAIL&userID=' + document.getElementById('HiddenEmpName').value + (job ? '&job_code_id=' + job : '&ProjetID=' + prj) +
        '&isTime=' + document.getElementById('optTime').checked, function (text) {
        var t;
        try { t = JSON.parse(text); } catch (e) { return; }
        document.getElementById('hdntax_method').value = t.tax_method || '';
        document.getElementById('txtapplyPST').value = document.getElementById('hdntax_rate1').value = t.tax1 * 100;
        document.getElementById('txtapplyGST').value = document.getElementById('hdntax_rate2').value = t.tax2 * 100;
    });
}
// A row of the day's slips opens that slip (the page selects row "rowid" on the postback "selctrowid").
function fp_TEDetailSelectRow(pnIndex) {
    document.getElementById('rowid').value = pnIndex;
    __doPostBack('selctrowid', '');
}
// Invoice popup: the code's prompts (no slips / no transactions / missing T&E privilege).
function fp_IntializePrompt(psKind, psReason) {
    var msg = { notransaction: 'No transactions exist for this invoice.', noslips: 'No slips exist for this invoice.' }[psKind];
    alert(msg || ('You do not have the privilege "' + psReason + '". Please contact your administrator.'));
    return false;
}
// Closes a popup after its work is saved and refreshes the page that opened it.
function closeMe() {
    if (window.opener && !window.opener.closed) { try { window.opener.location.reload(); } catch (e) { } }
    window.close();
}

// ---- Documents (DocumentManagement/, FolderList/, Project/ProjectDocuments.aspx) and the user controls ----
// DateTimeRangeSelector.ascx: a range name fills both dates (the days mdlGlobalProcs.gp_selStaticDate gives), written
// in the control's AODateFormat; "-None-" empties them; typing a date turns the range to "Custom".
function fp_DateRange(poList) {
    var p = poList.id.replace(/ddlrange$/, ''), r = poList.value.toUpperCase().replace(/[ -]/g, '');
    var f = document.getElementById(p + 'txtfromdate'), t = document.getElementById(p + 'txttodate');
    var fmt = ((document.getElementById(p + 'AODateFormat') || {}).value || 'MM/DD/YYYY').toUpperCase();
    var out = function (d) { return fmt.replace('YYYY', d.getFullYear()).replace('MM', fp_Pad(d.getMonth() + 1)).replace('DD', fp_Pad(d.getDate())); };
    var n = new Date(), y = n.getFullYear(), m = n.getMonth(), d = n.getDate(), q = m - m % 3, w = d - n.getDay();
    var D = function (yy, mm, dd) { return new Date(yy, mm, dd); };
    var R = { TODAY: [D(y, m, d), D(y, m, d)], YESTERDAY: [D(y, m, d - 1), D(y, m, d - 1)],
        THISWEEK: [D(y, m, w), D(y, m, w + 6)], LASTWEEK: [D(y, m, w - 7), D(y, m, w - 1)], NEXTWEEK: [D(y, m, w + 7), D(y, m, w + 13)],
        THISMONTH: [D(y, m, 1), D(y, m + 1, 0)], LASTMONTH: [D(y, m - 1, 1), D(y, m, 0)], NEXTMONTH: [D(y, m + 1, 1), D(y, m + 2, 0)],
        MONTHTODATE: [D(y, m, 1), D(y, m, d)], THISQUARTER: [D(y, q, 1), D(y, q + 3, 0)], LASTQUARTER: [D(y, q - 3, 1), D(y, q, 0)],
        QUARTERTODATE: [D(y, q, 1), D(y, m, d)], THISYEAR: [D(y, 0, 1), D(y, 11, 31)], LASTYEAR: [D(y - 1, 0, 1), D(y - 1, 11, 31)],
        YEARTODATE: [D(y, 0, 1), D(y, m, d)], LAST7DAYS: [D(y, m, d - 6), D(y, m, d)], LAST30DAYS: [D(y, m, d - 29), D(y, m, d)],
        LAST12MONTHS: [D(y, m - 11, 1), D(y, m + 1, 0)] }[r];
    if (R) { f.value = out(R[0]); t.value = out(R[1]); }
    else if (r == 'NONE') { f.value = ''; t.value = ''; }
}
function fp_DateRangeCustom(poBox) {
    var l = document.getElementById(poBox.id.replace(/txt(from|to)date$/, 'ddlrange'));
    if (l) l.value = 'Custom';
}

// Slip filter (TEFilter.aspx): the bulk-change dialogs.
function lf_showDialog(psId, psMsg) { if (psMsg) { alert(psMsg); return false; } document.getElementById(psId).style.display = 'block'; return false; }
function lf_hideDialog(psId) { document.getElementById(psId).style.display = 'none'; return false; }
// Phase and/or job code dialog: hdnoptionChose 0 both, 1 phase only, 2 job code only.
function lf_showPhJb(psOption) {
    document.getElementById('hdnoptionChose').value = psOption;
    document.getElementById('txtPhase').style.display = psOption == '2' ? 'none' : '';
    document.getElementById('txtjobCode').style.display = psOption == '1' ? 'none' : '';
    return lf_showDialog('divPhJb');
}
// FolderList/folderlist.aspx: the chosen folder (psPath) into the opener's text box psTextBox.
function updateWin(psPath, psTextBox, psName) {
    var o = window.opener && !window.opener.closed ? window.opener.document.getElementById(psTextBox) : null;
    if (o) { o.value = psPath; if (o.onchange) o.onchange(); }
}

// Project logs (ProjectLogs.aspx) and their popups: notes, submittals, drawings, RFIs.
// A popup's "done" calls refreshPage(what) on its opener: the opener posts back with what as the event target.
function refreshPage(psWhat) {
    if (typeof __doPostBack == 'function') __doPostBack(psWhat || '', ''); else window.location.reload();
}
function fp_ShowLogPanel(psPanel) {
    var p = document.getElementsByClassName('logpanel');
    if (!psPanel || !document.getElementById(psPanel)) psPanel = 'pnlNotes';
    for (var i = 0; i < p.length; i++) p[i].style.display = p[i].id == psPanel ? '' : 'none';
    var h = document.getElementById('hdnPanelToShow');
    if (h) h.value = psPanel;
}
// New log item: hdnNew holds the insert rights "notes&drawings&RFIs&submittals" (1 = allowed); the
// new record belongs to the tab's project (hdnProjectIDForSBMTL).
function fp_NewLogItem(psUrl, piRight) {
    var h = document.getElementById('hdnNew');
    if (h && h.value.split('&')[piRight] == '0') { ShowSecurityMessage('Insert', 'Logs'); return; }
    var p = document.getElementById('hdnProjectIDForSBMTL');
    if (p && p.value) psUrl += '&Project_ID=' + encodeURIComponent(p.value);
    window.open(psUrl, 'newwin', 'toolbar=no,menubar=no,scrollbars=yes,resizable=yes,height=660,width=1108,left=80,top=10');
}
// Clears the text boxes named and refreshes the grid through the last box's change.
function clearFilters() {
    var o = null;
    for (var i = 0; i < arguments.length; i++) { var e = document.getElementById(arguments[i]); if (e) { e.value = ''; o = e; } }
    if (o && o.onchange) o.onchange();
}
// Assign mode of a log popup: the page sets gs_LogID (its record), gs_LogPName (its page) and gs_LogCaller;
// the code-behind saves the record first, then calls one of these.
function fp_OpenAssign(psUrl) {
    var w = typeof gs_LogParent != 'undefined' && gs_LogParent ? parent : window;
    w.location = psUrl + '&LogPage=Project&LogID=' + encodeURIComponent(gs_LogID) + '&PName=' + encodeURIComponent(gs_LogPName) + '&_id=' + encodeURIComponent(gs_LogID);
}
function fp_AssignProject() { fp_OpenAssign('../Search/ProjectSearch.aspx?AssignProject=y&caller=' + (typeof gs_LogCaller != 'undefined' ? gs_LogCaller : '')); }
function fp_AssignContacts() { fp_OpenAssign('../Search/ContactSearch.aspx?AssignContact=y'); }
function fp_AssignDocuments() { fp_OpenAssign('../Search/DocumentsSearch.aspx?AssignDocument=y'); }
// A list page with a detail frame (iframe ifBottom, data-page = its page, data-key = the id's query name,
// data-fields = "name:hiddenFieldId,..." added to the query): loads the frame for project psPid and record psId.
function RefreshbottomGrid(psPid, psId) {
    var f = document.getElementById('ifBottom');
    if (!f) return;
    var v = {}, k = [], a = window.location.search ? window.location.search.substring(1).split('&') : [];
    function put(n, x) { if (!(n.toLowerCase() in v)) k.push(n); v[n.toLowerCase()] = [n, x]; }
    for (var i = 0; i < a.length; i++) if (a[i]) { var p = a[i].split('='); put(decodeURIComponent(p[0]), decodeURIComponent((p[1] || '').replace(/\+/g, ' '))); }
    if (psPid) put('Project_ID', psPid);
    if (psId) put(f.getAttribute('data-key'), psId);
    var fl = (f.getAttribute('data-fields') || '').split(',');
    for (var i = 0; i < fl.length; i++) {
        var kv = fl[i].split(':'), e = kv.length == 2 ? document.getElementById(kv[1]) : null;
        if (e) put(kv[0], e.value);
    }
    var q = [];
    for (var i = 0; i < k.length; i++) { var e = v[k[i].toLowerCase()]; q.push(encodeURIComponent(e[0]) + '=' + encodeURIComponent(e[1])); }
    f.src = f.getAttribute('data-page') + '?' + q.join('&');
}
// Project billing tab: sub-tabs by privilege (hdnbillingtab "1&1&0&1&1" in the order below); BillingTab or InnerLink picks one.
var ga_ProjectBillingTabs = [['btnsummary', 'ProjectSummary.aspx', 'Summary'], ['budgetBtn', 'ProjectBugdets.aspx', 'Budget'], ['InvoiceBtn', 'ProjectInvoices.aspx', 'Invoices'],
    ['TransactionBtn', 'ProjectTransaction.aspx', 'Transactions'], ['OptionsBtn', 'projectoptions.aspx', 'Options']];
function fp_ProjectBillingTab(psTab) {
    var flags = (document.getElementById('hdnbillingtab').value || '1&1&1&1&1').split('&');
    ga_ProjectBillingTabs.forEach(function (t, i) {
        var el = document.getElementById(t[0]);
        if (el) { el.style.display = flags[i] == '0' ? 'none' : ''; el.className = t[0] == psTab ? 'tabOn' : ''; }
        if (t[0] == psTab) document.getElementById('ifBilling').src = t[1];
    });
    return false;
}
function fp_ProjectBillingInit() {
    var q = new URLSearchParams(location.search), want = q.get('BillingTab') || q.get('InnerLink') || '';
    var flags = (document.getElementById('hdnbillingtab').value || '1&1&1&1&1').split('&'), tab = null;
    ga_ProjectBillingTabs.forEach(function (t, i) { if (flags[i] != '0' && (t[0] == want || t[2] == want)) tab = t[0]; });
    if (!tab) ga_ProjectBillingTabs.forEach(function (t, i) { if (!tab && flags[i] != '0') tab = t[0]; });
    if (tab) fp_ProjectBillingTab(tab);
}
// Project/ProjectDocuments.aspx: dialogs and the post-backs Project_Documents reads.
function fp_DocShow(psId, pbShow) { document.getElementById(psId).style.display = pbShow ? 'block' : 'none'; }
var gs_DocFolderTarget = '';
function fp_DocFolderDialog(psTarget) { gs_DocFolderTarget = psTarget; fp_SetVal('txtFolder', ''); fp_DocShow('dlgFolder', true); return false; }
function fp_DocFolderOk() {
    var n = fp_Val('txtFolder').replace(/^\s+|\s+$/g, '');
    if (n == '' || /[\\\/:*?"<>|]/.test(n)) { alert('Please enter a folder name without \\ / : * ? " < > |.'); return false; }
    fp_SetVal('hdnNewFolder', n);
    __doPostBack(gs_DocFolderTarget, '');
    return false;
}
function fp_DocTemplateOk() {
    var l = document.getElementById('ddlDocTemplate');
    if (!l || l.selectedIndex < 0) return false;
    fp_SetVal('hdn_PrefDocId', l.value);
    __doPostBack(l.selectedIndex == 0 ? 'All' : 'One', '');
    return false;
}
// a row's check box: "file path*document id^" in taSelecedRowsinfo (the grid's first two cells)
function fp_DocRowCheck(poChk) {
    var tr = poChk.parentNode; while (tr.tagName != 'TR') tr = tr.parentNode;
    var item = tr.cells[1].innerText + '*' + tr.cells[0].innerText + '^', ta = document.getElementById('taSelecedRowsinfo');
    ta.value = poChk.checked ? ta.value + item : ta.value.replace(item, '');
    fp_SetVal('hdnIsrowSelected', ta.value != '' ? 'true' : '');
}
function fp_DocClearRows() {
    document.getElementById('taSelecedRowsinfo').value = '';
    var c = document.querySelectorAll('#grid input[type=checkbox]'); for (var i = 0; i < c.length; i++) c[i].checked = false;
}
// moves the checked documents into the folder chosen in the tree (hdnSelectedMoveFolder "folder^^path^...")
function fp_DocMove() {
    var f = fp_Val('hdnSelectedMoveFolder').split('^')[2];
    if (!f || document.getElementById('taSelecedRowsinfo').value == '') { alert('Check the documents, then choose the folder to move them to.'); return false; }
    fp_SetVal('hdnNodePath', encodeURIComponent(f.replace(/\//g, '\\')).replace(/%5C/gi, '*|*'));
    __doPostBack('MoveDoc', '');
    return false;
}
function deleteReddocsAlert(psPath) { fp_SetVal('hdnStoreDocPath', psPath); fp_DocShow('dlgRedDocs', true); }
function ShowMessage(psMessage) { alert(psMessage); }
// Opens each report window the code lists: "url*name*features" entries joined by "|".
function CallMultipileReports(psUrls, psParameters, pnCount) {
    String(psUrls).split('|').forEach(function (u) { if (u) { var p = u.split('*'); window.open(p[0], p[1] || '_blank', p.slice(2).join(',')); } });
}
// Project billing options: the answer of creating a draft (sDialog, set by the code) and the new-invoice box.
var sDialog = 0;
function fp_OptionsInit() {
    var msg = { 4: 'The project has incomplete slips in this period. Complete them before invoicing.',
        5: 'The project requires slip approval and has unapproved slips in this period.',
        6: 'The project has slips on hold in this period.',
        7: 'There are no invoiceable slips for this selection: choose an invoice template and check the slips and dates.' }[sDialog];
    if (msg) alert(msg);
    // the stored time and expense slip methods come in hdnInvTimeLst / hdnInvExpLst (ProjectOptions.ControlValuesAndTax)
    if (fp_Val('hdnInvTimeLst')) fp_SetVal('invoicetimeslipLst', fp_Val('hdnInvTimeLst'));
    if (fp_Val('hdnInvExpLst')) fp_SetVal('invoiceexpenceLst', fp_Val('hdnInvExpLst'));
}
function fp_OptionsNewInvoice() {
    if (fp_Val('hdnoptNew') == '0') { ShowSecurityMessage('project_options', 'Projects'); return false; }
    if (fp_Val('hdnDraftExists') > 0) { alert('Draft Invoice already there'); return false; }
    document.getElementById('divNewInvoice').style.display = '';
    fp_AOAjax('CustomCall=getInvNo', function (text) {
        var n = text ? JSON.parse(text) : '';
        fp_SetVal('txtInvNum', n); fp_SetVal('hdnInvNo', n); fp_SetVal('hdnCustInvNo', n);
    });
    ['cutofstartdate', 'cutofenddate', 'invoicedate'].forEach(function (k) { fp_SetVal('hdn' + k, fp_Val(k + 'Txt')); });
    return false;
}
function fp_OptionsCancelNewInvoice() {
    if (fp_Val('hdnInvNo')) fp_AOAjax('CustomCall=DecrementInvNum&invNum=' + encodeURIComponent(fp_Val('hdnInvNo')));
    document.getElementById('divNewInvoice').style.display = 'none';
    return false;
}
// Phase grid: the current percent gives the current amount of the phase's budget (and the other way round).
function fp_PhaseRowInputs(poEl) {
    var tr = poEl.closest('tr'), q = function (id) { return tr.querySelector('input[id$="' + id + '"]'); };
    return { pct: q('txtcurrpct'), amt: q('txtcurramt'), hpct: q('hdncurrinvpct'), hamt: q('hdncurramt') };
}
function fp_PhaseCurrPct(poEl) {
    var r = fp_PhaseRowInputs(poEl), budget = parseFloat(poEl.getAttribute('data-budget')) || 0, pct = parseFloat(poEl.value) || 0;
    r.hpct.value = pct / 100; r.amt.value = r.hamt.value = (budget * pct / 100).toFixed(2);
}
function fp_PhaseCurrAmt(poEl) {
    var r = fp_PhaseRowInputs(poEl), budget = parseFloat(r.pct.getAttribute('data-budget')) || 0, amt = parseFloat(poEl.value) || 0;
    r.hamt.value = amt; r.hpct.value = budget ? amt / budget : 0; r.pct.value = budget ? (amt * 100 / budget).toFixed(2) : '';
}

// Opens a document the server keeps on its (the self-hosted office's) disk or network share: the slip's receipt.
function fp_LaunchDoc(psPath) {
    var p = String(psPath || '').replace(/\\/g, '/');
    if (p) window.open(p.indexOf('//') == 0 ? 'file:' + p : 'file:///' + p.replace(/^\/+/, ''), '_blank');
}
// Project slips (ProjectSlips.aspx): time or expense grids; the slip list below shows the choice.
function fp_SlipType(psType) {
    var t = document.getElementById('divTime'), x = document.getElementById('divExpense'), h = document.getElementById('hdnSliptype');
    if (!t || !x) return;
    t.style.display = psType == 'E' ? 'none' : ''; x.style.display = psType == 'E' ? '' : 'none';
    if (h && h.value != psType) { h.value = psType; RefreshbottomGrid(); }
}
// Project checklists (ProjectCheckLists.aspx): a phase's tasks in the lower frame.
function fp_SelectPhase(psPhaseId, psName) {
    document.getElementById('hdnSelectedPhaseId').value = psPhaseId;
    var f = document.getElementById('ifBottom');
    if (f) f.src = 'ProjectCheckListsFilters.aspx?pid=' + encodeURIComponent(psPhaseId) + '&phase_name=' + encodeURIComponent(psName || '');
}
function fp_GridFirstLoad() { var h = document.getElementById('hdnSelectedPhaseId'); if (h && h.value) fp_SelectPhase(h.value, ''); }
// Checklist tasks: clicking a status toggles Pending/Completed into the row's hdnStatus (saved by Save/Done).
function fp_ToggleTaskStatus(poLabel) {
    var s = (poLabel.innerText || poLabel.textContent) == 'Completed' ? 'Pending' : 'Completed';
    poLabel.innerHTML = s;
    var h = poLabel.id.indexOf('txtStatus') >= 0 ? document.getElementById(poLabel.id.replace('txtStatus', 'hdnStatus')) : document.getElementById('hdnStatus');
    if (h) h.value = s;
    var c = document.getElementById('hdnlabelChgd');
    if (c) c.value = 'true';
}
// New main task ('0') needs a task type; a sub task ('1') needs the selected task.
function fp_ValidateNewTask(psSub) {
    var t = document.getElementById('cmbType');
    if (t && !t.value) { alert('Please choose a task type first.'); return false; }
    if (psSub == '1' && !document.getElementById('hdnSelectedTaskId').value) { alert('Please select the main task first.'); return false; }
    return true;
}
function fp_CheckTaskLimits() {
    if ((document.getElementById('hdnSubLimit') || {}).value == '1') alert('A task can have no more than three levels of sub tasks.');
    if ((document.getElementById('hdnUsedinTE') || {}).value == '1') alert('This task has time slips: it cannot get sub tasks.');
}
// Submittal popup: a system status in the history is not deleted; the history keeps its first status.
function check_issystemStatus() { return true; }
function SecurityStatus() { ShowSecurityMessage('Change Submittal Status', 'Submittal'); }
function fp_restorelinks() { }
function fp_RestoreNewState() { }
// A popup whose record is deleted: close it and refresh its opener.
function _RefreshParent() { try { window.opener.refreshPage(''); } catch (e) { } window.close(); }
// Log popups: the contact chosen in ddlprojectContact goes to hdn_contact (and its name to hdnContactName).
function fp_PickContact() {
    var d = document.getElementById('ddlprojectContact');
    if (!d || !d.value || d.value == '00000000-0000-0000-0000-000000000000') { alert('Please choose a contact.'); return false; }
    document.getElementById('hdn_contact').value = d.value;
    var n = document.getElementById('hdnContactName');
    if (n) n.value = d.options[d.selectedIndex].text.split(', ')[0];
    return true;
}

// ---- Report center (ReportCenter/reports.aspx) ----
// The hidden fields the page sets from the Reports privileges: no run (hdnRunReport), no save (hdnSaveModify),
// no sharing (hdnShowChkShared).
function fp_ReportsInit() {
    if (fp_Val('hdnRunReport') == 'false') { var r = document.getElementById('btnRunReport'); if (r) r.style.display = 'none'; }
    if (fp_Val('hdnSaveModify') == 'false') { var s = document.getElementById('btnSaveReport'); if (s) s.style.display = 'none'; }
    if (fp_Val('hdnShowChkShared') == 'false') { var c = document.getElementById('chkSharedReport'); if (c) c.parentNode.style.display = 'none'; }
}
// A changed description is saved on the selected report (ReportAjax SAVEREPORTDESCRIPTION answers true/false).
function fp_SaveReportDescription() {
    var t = document.getElementById('txtDescription');
    if (!t || t.value == fp_Val('hiddenDescriptionOldValue')) return;
    var xhr = new XMLHttpRequest();
    xhr.open('POST', 'ReportAjax.ashx?operation=SAVEREPORTDESCRIPTION&nocache=' + new Date().getTime(), true);
    xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4) return;
        if (xhr.responseText == 'true') { fp_SetVal('hiddenDescriptionOldValue', t.value); gf_DisplayUpdateAddMessage('Saved successfully.'); }
        else alert('The description was not saved.');
    };
    xhr.send('txtDescription=' + encodeURIComponent(t.value));
}
function fp_ShowSaveCustomReport(pbShow) {
    document.getElementById('pnlSaveCustomReport').style.display = pbShow ? '' : 'none';
}
// The custom report's name and shared flag go to the hidden fields the save reads.
function fp_SaveCustomReport() {
    fp_SetVal('hdnCustomReportName', fp_Val('txtCustomName'));
    var c = document.getElementById('chkSharedReport');
    fp_SetVal('hdnFlagPublic', c && c.checked ? '1' : '0');
}
// A report the licensed edition lacks (1: not in Basic, 2: not in Basic or Professional).
function js_FlavourAlert(pnLevel) {
    alert(pnLevel == 1 ? 'This report is not available in the Basic edition.' : 'This report is not available in the Basic and Professional editions.');
}

// Event list: the open and delete images of a row only navigate or open the delete dialog; their
// click must not also post the form back.
document.addEventListener('click', function (e) {
    var t = e.target;
    if (t.tagName == 'INPUT' && t.type == 'image' && /^gridEventList_/.test(t.id) && /window\.location|ShowConfirmationDialog/.test(t.getAttribute('onclick') || '')) e.preventDefault();
}, true);
// Checklist tasks: the selected task, its sort order and parent (for sub task and move up/down).
function fp_SelectTask(psId, psSort, psParent) {
    document.getElementById('hdnSelectedTaskId').value = psId;
    document.getElementById('hdnSortOrder').value = psSort;
    document.getElementById('hdnParentId').value = psParent;
}
// DocumentManagement/Documents.aspx (NewContactDocument): tabs, the folder dialog and create.
function fp_NewDocTab(psTab) {
    fp_SetVal('hdnDocType', psTab);
    document.getElementById('panelquickdocs').style.display = psTab == 'QuickDocks' ? '' : 'none';
    document.getElementById('panelalldocs').style.display = psTab == 'AllDocks' ? '' : 'none';
    document.getElementById('panelattach').style.display = psTab == 'AttachTab' ? '' : 'none';
    return false;
}
function reOpenDocStructureDialog() { fp_DocShow('dlgStructure', true); }
function fp_showAlertIfNodocExists() { fp_DocShow('dlgNoDoc', true); }
// the folder chosen in tvProjectStructure (its value "folder^^path^...") as hdnNodePath, each "/" or "\" written as "*|*"
function fp_NewDocFolderOk() {
    var p = (fp_Val('tvProjectStructure_SelectedValue').split('^')[2] || '').replace(/\//g, '\\');
    fp_SetVal('hdnNodePath', encodeURIComponent(p).replace(/%5C/gi, '*|*'));
    fp_DocShow('dlgStructure', false);
    return false;
}
function fp_NewDocCreate() {
    if (fp_Val('txt_title').replace(/\s/g, '') == '' && fp_Val('hdnDocType') != 'AttachTab') { alert('Please enter a title.'); return false; }
    // opened from a contact (not Page=Project): the page makes the document in the contact's folder (CreateContactDoc)
    if (fp_Val('hdnDocType') != 'AttachTab' && !/[?&]Page=Project(&|$)/i.test(location.search)) { fp_SetVal('hdnCallFrom', 'Contact Document'); __doPostBack('CreateContactDoc', ''); return false; }
    // an attached file from a contact, no project folder chosen: saved into the contact's folder (Save_Attach_Document)
    if (fp_Val('hdnNodePath') == '' && !/[?&]Page=Project(&|$)/i.test(location.search)) { __doPostBack('Save_Attach_Document', ''); return false; }
    return true;
}
// A search form opened from the report center ("Search...") reports how many records it found to the report
// center and closes.
function fp_SetRecordCount(pnCount) {
    var w = window.opener;
    if (w && !w.closed) { var l = w.document.getElementById('lblRecordCount'); if (l) l.innerHTML = pnCount + ' Records found'; }
    window.close();
}

// ---- Search forms (Search/) and result lists (ListForms/) ----
// "Clear": empties the search fields (text, check boxes, radio lists, date ranges) of pnlmain.
function fp_SearchClear() {
    var p = document.getElementById('pnlmain');
    if (!p) return;
    var els = p.getElementsByTagName('input');
    for (var i = 0; i < els.length; i++) {
        if (els[i].type == 'text' || els[i].type == 'hidden') els[i].value = '';
        else if (els[i].type == 'checkbox' || els[i].type == 'radio') els[i].checked = false;
    }
    var sel = p.getElementsByTagName('select');
    for (var j = 0; j < sel.length; j++) sel[j].selectedIndex = 0;
}
// A search opened from the report center: the opener (ReportCenter/reports.aspx) posts back to show the found set.
function fp_SetRecordCount(pnCount) {
    alert(pnCount + ' record(s) found.');
    if (window.opener && !window.opener.closed && window.opener.__doPostBack) window.opener.__doPostBack('', '');
    window.close();
}
// Transaction list: opens a transaction unless hdntransactionEdit names a missing privilege ("0&name").
function fp_TransactionOpen(psTransId) {
    var s = fp_Val('hdntransactionEdit').split('&');
    if (s[0] == '0') { ShowSecurityMessage(s[1], 'Billing & Payments'); return; }
    window.open('../Billing/TransactionDetail.aspx?TransID=' + psTransId + '&RQF=LIST', 'TransactionDetail', 'toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=765,width=965,left=150,top=40');
}

// ---- Preferences shell and settings pages (Preference/Preference.aspx and its frame ifPreference) ----
var sNodeText = '';
// The page a saved node "Group:Page" names (two pages have other file names).
function fp_PrefUrl(psNode) {
    var p = (psNode.split(':')[1] || '');
    if (p == 'BillingDefaults') return 'frmbillingdefaults.aspx';
    if (p == 'DocumentsTemplate') return 'PreferencesTempaletesEditor.aspx';
    // the project module's master lists open for billable projects (ID=1)
    if (p == 'ProjectPhasesJobCodes' || p == 'ProjectTasks' || p == 'ProjectMilestones') return p + '.aspx?ID=1';
    return p + '.aspx';
}
function fp_PrefNode(psNode) { sNodeText = psNode; }
// Opens the page saved last (gf_SetUserPageView sets sNodeText), else the first one the menu shows.
function fp_PrefRestore() {
    var f = document.getElementById('ifPreference');
    if (!f) return;
    if (sNodeText != '') { f.src = fp_PrefUrl(sNodeText); return; }
    var a = document.getElementById('pnlLeft').getElementsByTagName('a');
    for (var i = 0; i < a.length; i++) if (a[i].target == 'ifPreference') { f.src = a[i].getAttribute('href'); return; }
}
// Shows the Users group of the menu (the only group left without the preferences privilege).
function expandUserLst() { var d = document.getElementById('usrdiv'); if (d) d.style.display = 'block'; }
// Marks the selected node of a tree (templates editor).
function ApplyCssSelectNode(psId) {
    var el = document.getElementById(psId);
    if (el) { el.style.fontWeight = 'bold'; el.style.backgroundColor = '#dde8f5'; }
}
// Custom reports: taking a report off the list asks first.
function cfirm(poChk) { return poChk.checked || confirm('Are you sure you want to remove this report?'); }

// ---- Billing II: transaction popup (Billing/TransactionDetail.aspx) and its frame ifTransItems ----
// A retainer is applied to a project (TransactionDetailPojectList), the other types to invoices or projects (TransactionDetailInvoiceList).
function fp_TransType(poRdo) {
    fp_SetVal('selectedtranstype', poRdo.id);
    if (poRdo.id == 'retainerRdo' && fp_Val('hndTransactionTypeStatus') == 'NEW') fp_SetVal('_paymentToRetainer', '1');
    fp_TransFrame();
}
function fp_TransFrame() {
    var f = document.getElementById('ifTransItems');
    if (!f) return;
    var r = document.querySelector('input[name=transtype]:checked');
    if (!fp_Val('selectedtranstype') && r) fp_SetVal('selectedtranstype', r.id);
    if (fp_Val('hdnTransactionAmount') && fp_Val('hndTransactionTypeStatus') == 'NEW' && !parseFloat(fp_Val('amounttoapplyTxt'))) fp_SetVal('amounttoapplyTxt', fp_Val('hdnTransactionAmount'));
    var page = fp_Val('selectedtranstype') == 'retainerRdo' ? 'TransactionDetailPojectList.aspx' : 'TransactionDetailInvoiceList.aspx';
    if (f.src.indexOf(page) < 0) f.src = page;
}
// A new amount keeps what is already applied: to apply = amount - (old amount - old to apply).
function fp_TransAmountFocus(poBox) { poBox.setAttribute('data-old', poBox.value); }
function fp_TransAmount(poBox) {
    var n = function (s) { return parseFloat(String(s).replace(/[^0-9.\-]/g, '')) || 0; };
    var applied = n(poBox.getAttribute('data-old')) - n(fp_Val('amounttoapplyTxt'));
    fp_SetVal('amounttoapplyTxt', (n(poBox.value) - applied).toFixed(2));
}
// The frame posts the popup's fields with its own (transFieldspnl) and hands the amounts left to apply back.
function fp_TransToFrame(poDoc) {
    var set = function (id, v) { var e = poDoc.getElementById(id); if (e) e.value = v; };
    var acct = document.querySelector('#creditaccountlst input:checked');
    set('_transDate', fp_Val('transDate')); set('_transNotes', fp_Val('notesTxt')); set('_transAmount', fp_Val('amountTxt'));
    set('_transAmountApply', fp_Val('amounttoapplyTxt')); set('_transAmountRemaing', fp_Val('amountremaingTxt'));
    set('_transType', fp_Val('selectedtranstype')); set('_paymentToRetainer', fp_Val('_paymentToRetainer'));
    set('hdnTransItemProjectID', fp_Val('hdntranProjectID'));
    set('_transCreditCode', acct ? acct.value : ''); set('_transCreditName', acct ? acct.parentNode.textContent.trim() : '');
}
function fp_TransApply(psGrid, pnRow) {
    parent.fp_TransToFrame(document);
    fp_SetVal('rowid', pnRow); fp_SetVal('gridname', psGrid);
    document.getElementById('btnapplyamount').click();
    return false;
}
function fp_TransFromFrame(poDoc) {
    var a = poDoc.getElementById('_transAmountApply'), r = poDoc.getElementById('_transAmountRemaing');
    if (a && a.value !== '') fp_SetVal('amounttoapplyTxt', a.value);
    if (r && r.value !== '') fp_SetVal('amountremaingTxt', r.value);
}
// Done: an amount is needed; what is left to apply is first allocated to a project (divAllocate, btnallocatfund).
function fp_TransDone() {
    var n = function (s) { return parseFloat(String(s).replace(/[^0-9.\-]/g, '')) || 0; };
    if (n(fp_Val('amountTxt')) == 0) { alert('Please enter an amount.'); return false; }
    if (fp_Val('selectedtranstype') != 'refundRdo' && n(fp_Val('amounttoapplyTxt')) > 0 && document.getElementById('divAllocate').style.display == 'none') {
        fp_SetVal('ddlaccountcode', fp_Val('_creditAcCode'));
        return lf_showDialog('divAllocate');
    }
    return true;
}
function fp_TransDelete() {
    if (fp_Val('hdnDelTran') == '0') { ShowSecurityMessage('Delete Transaction', 'Billing & Payments'); return false; }
    if (fp_Val('hndTransactionTypeStatus') == 'NEW') { window.close(); return false; }
    if (confirm('Delete this transaction and its items?')) __doPostBack('Delete', '');
    return false;
}
// Project billing "Transactions" tab: a new transaction for the project, unless hdntransactionsNew denies it.
function fp_ProjectNewTransaction() {
    if (fp_Val('hdntransactionsNew') == '0') { ShowSecurityMessage('Create Transaction', 'Billing & Payments'); return false; }
    window.open('TransactionDetail.aspx?TransID=New&RQF=PROJECT&ContactID=' + fp_Val('hdnclientid'), 'TransactionDetail', 'height=765,width=965,scrollbars=1,resizable=1');
    return false;
}
// The report viewer window (ReportCenter/ReportView.aspx) is closing: the page closes its report document.
function fp_ReportViewClosing() {
    var l = document.getElementById('lblReportIndex');
    if (l && l.innerHTML && navigator.sendBeacon) navigator.sendBeacon('ReportView.aspx?IsClosing=1&ID=' + encodeURIComponent(l.innerHTML));
}
// Contact defaults: "Move" on a row marks it (its sort order^id into the hidden field), "Move" on another row swaps the two.
function fp_MoveRow(poEl, psHdnFirst, pnSortCell) {
    var row = poEl; while (row && row.tagName != 'TR') row = row.parentNode;
    if (!row || fp_Val(psHdnFirst) != '') return true;
    fp_SetVal(psHdnFirst, row.cells[pnSortCell].innerHTML.replace(/&nbsp;/g, '').trim() + '^' + row.cells[0].innerHTML.trim());
    row.style.backgroundColor = '#dde8f5';
    return false;
}
