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
