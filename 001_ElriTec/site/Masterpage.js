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
// (pbMatchByName: whose name part starts with) the text typed; picking one puts its name in the box.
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
        item.onmousedown = (function (n) {
            return function () { poInput.value = n; fp_HideItems(poInput); if (poInput.onchange) poInput.onchange(); };
        })(name);
        list.appendChild(item);
    }
    document.body.appendChild(list);
    poInput.onblur = function () { fp_HideItems(poInput); };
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

// Project photo: remove the link only, or the file as well ("id^path" of the photo).
function BtnCallType(psDocInfo) {
    if (!confirm('Remove this photo from the project?')) return;
    __doPostBack(confirm('Delete the photo file as well?') ? 'Both' : 'Link', psDocInfo);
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

// Detail popup of a row (award, publication): the page gets the row's id as pass_id.
function _Open_Popup_Window(psPage, psId, pnWidth, pnHeight) {
    window.open(psPage + '?pass_id=' + encodeURIComponent(psId), '_blank', 'width=' + pnWidth + ',height=' + pnHeight + ',scrollbars=1,resizable=1');
    return false;
}
