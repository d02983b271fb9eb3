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

// Project photo: remove the link only, or the file as well ("id^path" of the photo).
function BtnCallType(psDocInfo) {
    var hdn = document.getElementById('hdnDocumentId');
    if (hdn) hdn.value = psDocInfo;
    if (!confirm(hdn ? 'Remove this document from the contact?' : 'Remove this photo from the project?')) return;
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

// ---- Contacts (Contact/ContactList.aspx, ContactEdit.aspx and its tabs, ContactAjax.ashx) ----

// Buttons whose click only opens another page (the code sets onclick "window.location=..."): no post-back after it.
function fp_NavigateButtons() {
    var inp = document.getElementsByTagName('input');
    for (var i = 0; i < inp.length; i++) {
        var f = inp[i].onclick;
        if (inp[i].type == 'image' && f && /window\.location\s*=|window\.open\(/.test(inp[i].getAttribute('onclick')))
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
    for (var i = 0; i < ids.length; i++) { var el = document.getElementById(ids[i]); if (el && el.style.display != 'none' || el && pbShow) el.style.visibility = pbShow ? '' : 'hidden'; }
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
