// Script of the contact and project panels (Contact/Contact_Invoice, Contact/Contact_Transaction,
// Project/ProjectGeneral): the functions their markup calls. Lists.js gives ShowSecurityMessage and the dialogs.

function PN_Value(id) {
    var box = document.getElementById(id);
    return box ? box.value : '';
}

// Contact_Invoice: generate an invoice. With one active project of the contact (hdn_project_Id set by the
// page) the button posts at once; with several, the project is chosen first.
function CI_Generate() {
    if (PN_Value('hdnCanCreateInv') !== 'True') { ShowSecurityMessage('Create Invoice', 'Billing & Payments'); return false; }
    if (PN_Value('hdn_project_Id')) return true;
    if (!document.getElementById('ddlAssignProject').options.length) { alert('The contact has no active project to invoice.'); return false; }
    return lf_showDialog('divAssignProject');
}
function CI_ChooseProject() {
    document.getElementById('hdn_project_Id').value = PN_Value('ddlAssignProject');
    lf_hideDialog('divAssignProject');
    document.getElementById('btnGenerateInvoice').click();
    return false;
}

// Contact_Transaction: a new transaction of one of the contact's projects, and the refund of the balance.
function CT_OpenTransaction(projectId, extra) {
    lf_hideDialog('divAssignProject');
    var w = window.open('../Billing/TransactionDetail.aspx?Contact_id=' + encodeURIComponent(PN_Value('hdncontactid')) +
        '&ProjectID=' + encodeURIComponent(projectId || '') + (extra || '') + '&cancel=Contact_Transaction.aspx&requestFrom=../Contact/ContactEdit.aspx',
        'TransactionDetail', 'toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=765,width=965,left=85,top=140');
    if (w) w.focus();
    return false;
}
function CT_NewTransaction() {
    if (PN_Value('hdnCanCreateTran') !== 'True') { ShowSecurityMessage('Create Transaction', 'Billing & Payments'); return false; }
    if (PN_Value('hdn_project_Id')) return CT_OpenTransaction(PN_Value('hdn_project_Id'));
    return lf_showDialog('divAssignProject');
}
function CT_Refund() {
    if (PN_Value('hdnCanCreateTran') !== 'True') { ShowSecurityMessage('Create Transaction', 'Billing & Payments'); return false; }
    if (PN_Value('hdnrefunmsg') === '1' && !confirm('This contact still has unpaid invoices. Refund anyway?')) return false;
    return CT_OpenTransaction(PN_Value('hdn_project_Id'), '&TransType=Refund&Amount=' + encodeURIComponent(PN_Value('hdnrefundamount')));
}

// ProjectGeneral: the team members ticked in the team grid go to the page as "^"-joined ids.
function PG_TeamChoice() {
    var ids = [], boxes = document.querySelectorAll('input.teamMember');
    for (var i = 0; i < boxes.length; i++) if (boxes[i].checked) ids.push(boxes[i].value);
    if (!ids.length) { alert('Tick the team members first.'); return false; }
    document.getElementById('hdnActiveInactive').value = ids.join('^');
    return true;
}
