// Client functions of the admin pages (frmNewdatabase, frmOtherSettings).

// Shows the page's "please wait" text while a database is being created or opened; the button's post-back goes on.
function ShowLoadingImage(msg) {
    var div = document.getElementById('divLoading');
    if (!div) return;
    document.getElementById('spnLoading').innerHTML = msg;
    div.style.display = 'block';
}

// Opens a help page in its own window. Help pages are found below the site root.
function DisplayHelp(page, modal, productMode) {
    var w = window.open(page, 'Help', 'status=0,top=20,left=70,toolbar=0,width=800,height=600,scrollbars=1,resizable=1');
    if (w) w.focus();
}

// Once the company file is set up: shows the message, if any, then returns to the application's start page
// (Default.aspx, one level above /Admin; with flag 1, a new company file, Default.aspx?DBMode=NEW), in the window
// that opened the admin pages when there is one.
function fp_Redirect(flag, msg) {
    if (msg) alert(msg);
    var url = window.location.href.replace(/\/Admin\/[^\/]*$/i, '/Default.aspx' + (flag == 1 ? '?DBMode=NEW' : ''));
    if (window.opener && !window.opener.closed) {
        window.opener.location.href = url;
        window.close();
    } else {
        window.location.href = url;
    }
}

// folderlist.aspx (the main application's folder picker): the chosen folder (psPath) into the opener's text box.
function updateWin(psPath, psTextBox, psName) {
    var o = window.opener && !window.opener.closed ? window.opener.document.getElementById(psTextBox) : null;
    if (o) { o.value = psPath; if (o.onchange) o.onchange(); }
}
