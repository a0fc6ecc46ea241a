// Script of the list pages (Cal/CalendarFilter, Cal/EventList, ListForms/InvoiceList, TimeExpense/TEList,
// Preferences/UsersQuickView) and of the report window (ReportCenter/ReportView): the functions their
// server code names in the script it writes, and the few the markup calls.

// A permission the user lacks: says so (the click that called it is cancelled by its caller).
function ShowSecurityMessage(action, module) {
    alert('You do not have permission to ' + action + ' (' + module + ').\nPlease contact your System Administrator.');
}

// The number of rows of a list, shown in the element "<grid id>Total".
function gf_SetGridTotalRecords(gridId, total) {
    var box = document.getElementById(gridId + 'Total');
    if (box) box.innerHTML = 'Records: ' + total;
}

// A message after a save, in the page's element "divMessage" (or an alert where it has none).
function gf_DisplayUpdateAddMessage(message) {
    var box = document.getElementById('divMessage');
    if (box) { box.innerHTML = message; box.style.display = 'block'; } else alert(message);
}

// Shows / hides a dialog (a div of the page). Both return false, so that a link calling them goes nowhere.
function lf_showDialog(id) {
    document.getElementById(id).style.display = 'block';
    return false;
}
function lf_hideDialog(id) {
    document.getElementById(id).style.display = 'none';
    return false;
}

// Shows or hides a menu of links under its caption.
function ToggleMenu(id) {
    var menu = document.getElementById(id);
    menu.style.display = menu.style.display === 'block' ? 'none' : 'block';
    return false;
}

// The value of the hidden field of a grid row whose id ends in name.
function RowField(row, name) {
    var inputs = row.getElementsByTagName('input');
    for (var i = 0; i < inputs.length; i++)
        if (inputs[i].id.slice(-name.length) === name) return inputs[i].value;
    return '';
}

// EventList: the delete icon of a row opens the delete dialog for its event (and its series, if it repeats).
function ShowConfirmationDialog(icon) {
    var row = icon;
    while (row.tagName !== 'TR') row = row.parentNode;
    var recurrence = RowField(row, 'hdnFlagRptId');
    document.getElementById('hiddenEventID').value = RowField(row, 'hdnEventId');
    document.getElementById('hiddenEventRecurrenceID').value = recurrence;
    document.getElementById('cmdPnlDeletewholeSeries').style.display = recurrence ? '' : 'none';
    return lf_showDialog('divDeleteEvent');
}

// EventList: the duplicate icon of a row; the page makes the copy on the postback fpDuplicateRecord.
function ShowDuplicateMessage(eventId) {
    if (confirm('Do you want to duplicate this event?')) __doPostBack('fpDuplicateRecord', String(eventId));
}

// CalendarFilter: clears the date range; the form then posts back and the list follows.
function ClearDateFilter() {
    document.getElementById('txtFromDate').value = '';
    document.getElementById('txtdateto').value = '';
    return true;
}

// TEList: the slip chosen in the list (for duplicate and delete).
function TE_Select(box) {
    document.getElementById('teselectedid').value = box.value;
}

// TEList: a delete needs a chosen slip and the user's yes.
function TE_ConfirmDelete() {
    if (!document.getElementById('teselectedid').value) { alert('Choose a slip first.'); return false; }
    return confirm('Do you want to delete the chosen slip?');
}

// TEList: the phase / job code dialog (option 0 both, 1 phase, 2 job code) for the listed slips, which
// must be of one project; its lists are the project's phases and job codes (PhaseJobCodeList.ashx).
function TE_ShowPhaseJobCode(option) {
    var project = document.getElementById('hdnProjectID').value;
    var message = document.getElementById('lblphjbMsg');
    document.getElementById('hdnoptionChose').value = option;
    document.getElementById('rowPhase').style.display = option === '2' ? 'none' : '';
    document.getElementById('rowJobCode').style.display = option === '1' ? 'none' : '';
    message.innerHTML = '';
    if (!project || project === 'MoreThanOne') {
        message.innerHTML = 'The listed slips must all be of one project.';
        document.getElementById('hdnoptionChose').value = '';
    } else {
        var request = new XMLHttpRequest();
        request.open('GET', 'PhaseJobCodeList.ashx?pid=' + encodeURIComponent(project));
        request.onload = function () {
            var lists = JSON.parse(request.responseText);
            TE_FillChoices('selPhase', lists.phases, 'txtPhase', 'newPhaseID');
            TE_FillChoices('selJobCode', lists.jobcodes, 'txtjobCode', 'newJobCode');
        };
        request.send();
    }
    return lf_showDialog('divPhJb');
}

// Fills a list of choices ({id, name}); choosing one writes its name and id into the dialog's fields.
function TE_FillChoices(listId, choices, textId, valueId) {
    var list = document.getElementById(listId);
    list.options.length = 1;
    for (var i = 0; i < choices.length; i++) list.options.add(new Option(choices[i].name, choices[i].id));
    list.onchange = function () {
        document.getElementById(textId).value = list.selectedIndex > 0 ? list.options[list.selectedIndex].text : '';
        document.getElementById(valueId).value = list.value;
    };
}

// UsersQuickView: keeps the chosen range ("name,from,to") and refreshes the list on the postback lnkRefresh.
function fp_RefreshRange(selectorId) {
    var range = document.getElementById(selectorId + '_ddlRange');
    document.getElementById('hdnRange').value = range.value + ',' +
        document.getElementById(selectorId + '_txtFromDate').value + ',' +
        document.getElementById(selectorId + '_txtToDate').value;
    __doPostBack('lnkRefresh', '');
    return false;
}

// ReportView: when the report window closes, the page is asked to close its report (ID: its index).
function ReportView_Closing() {
    var index = document.getElementById('lblReportIndex');
    if (!index || !index.innerHTML) return;
    var url = 'ReportView.aspx?IsClosing=1&ID=' + encodeURIComponent(index.innerHTML);
    if (navigator.sendBeacon) navigator.sendBeacon(url);
    else { var request = new XMLHttpRequest(); request.open('GET', url, false); request.send(); }
}
