// Script of the home screen (Dashboard.aspx): the functions its server code names in the markup it
// writes (CompleteToDo, ShowSecurityMessage), the chart filter box, and the panels shown by the
// check boxes of the "Show:" bar.

// A permission the user lacks: says so (the click that called it is cancelled by its caller).
function ShowSecurityMessage(action, module) {
    alert('You do not have permission to ' + action + ' (' + module + ').\nPlease contact your System Administrator.');
}

// A to-do's check box: marks the to-do done through the page method fp_CompleteTask
// ("event id,project number,project name,project id") and takes its row off the list.
function CompleteToDo(box, eventId, projectNumber, projectName, projectId) {
    if (!box.checked) return true;
    PageMethods.fp_CompleteTask([eventId, projectNumber, projectName, projectId].join(','),
        function () {
            var row = box;
            while (row && row.tagName !== 'TR') row = row.parentNode;
            if (row) row.style.display = 'none';
        },
        function (error) {
            box.checked = false;
            alert(error.get_message());
        });
    return true;
}

// Opens the filter box for one chart: the chart's id and its hdnFilters_<key> flag go with the save.
function OpenChartFilters(key, chartId) {
    var keys = ['Invoicing', 'Profitability', 'AR', 'TE', 'Hrs', 'Realization'];
    for (var i = 0; i < keys.length; i++)
        document.getElementById('hdnFilters_' + keys[i]).value = keys[i] === key ? 'True' : '';
    document.getElementById('hdn_charId').value = chartId;
    document.getElementById('chartFilters').style.display = 'block';
    return false;
}

// Each check box of the "Show:" bar (a span with data-panel around the input) shows or hides its panel.
function ShowPanels() {
    var boxes = document.querySelectorAll('span[data-panel]');
    for (var i = 0; i < boxes.length; i++) {
        var input = boxes[i].getElementsByTagName('input')[0];
        var panel = document.getElementById(boxes[i].getAttribute('data-panel'));
        if (input && panel) panel.style.display = input.checked ? '' : 'none';
    }
}

window.addEventListener('load', function () {
    ShowPanels();
    var boxes = document.querySelectorAll('span[data-panel] input');
    for (var i = 0; i < boxes.length; i++) boxes[i].addEventListener('change', ShowPanels);
});
