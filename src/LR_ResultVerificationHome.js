// Client side of the result verification page: the functions that the server code names.

function ShowError(title, message) {
    alert(title + ': ' + message);
}

// Keeps the search mode that the user chose across postbacks.
function setcmbsel() {
    var mode = sessionStorage.getItem('cmbWiseSelection');
    if (mode) $('#cmbWiseSelection').val(mode);
}

function PageMethodFailed(error) {
    ShowError('Error', error.get_message());
}

// Y when the check box is checked, else N, as the page methods take their flags.
function CheckedFlag(selector) {
    return $(selector).is(':checked') ? 'Y' : 'N';
}

// The procedure groups checked in the chooser, comma-separated.
function CheckedProcedureGroups() {
    return $('#divNurseStationSel li').filter(function () {
        return $(this).find('input').is(':checked');
    }).map(function () { return $(this).attr('data-nscode'); }).get().join(',');
}

function LoadDocHome() {
    var mode = $('#cmbWiseSelection').val(), id = $.trim($('#txtID').val());
    var paramData = {
        pg_Code: CheckedProcedureGroups(),
        BillNo: (mode == 'BW' || mode == 'SR') ? id : '',
        Pt_No: mode == 'PW' ? id : '',
        SampNo: mode == 'SW' ? id : '',
        DblVeri: CheckedFlag('#chkDoubleVeri'),
        ProResult: CheckedFlag('#chkProresult'),
        HeadID: ''
    };
    PageMethods.DrawResult(paramData, function (html) { $('#DivResultVerification').html(html); }, PageMethodFailed);
}

function showcheckalltbl() {
    var paramData = {
        pdCode: $('#hdnpdcode').val(),
        BmcSlno: $('#hdnbillno').val(),
        DblVeri: $('#hdndblver').val(),
        ProResult: $('#hdnproresult').val(),
        mainpdCode: ''
    };
    PageMethods.DrawCheckAllTbl(paramData, function (html) {
        if ($('#DivCheckAll').length == 0) $('<div id="DivCheckAll"></div>').appendTo('#DivContent');
        $('#DivCheckAll').html(html).show();
    }, PageMethodFailed);
}

function SelectAllTest(chk) {
    $('.chkAcc').prop('checked', chk.checked);
}

function InsertDoctor(name, code) {
    $('#txtDoctor').val(name);
    $('#hidDocCode').val(code);
}

function InsertLabTest(name, code) {
    $('#txtTestName').val(name);
    $('#hidTestCode').val(code);
}

function InsertInsCompany(name, code, type) {
    $('#txtInsu').val(name);
    $('#hidInsCode').val(code);
}

function InsertCustomer(name, code) {
    $('#txtCust').val(name);
    $('#hidCustCode').val(code);
}

function InsertTechnicians(name, code, ctrl) {
    $('#' + ctrl).val(name).attr('data-ltcode', code);
}

$(document).on('change', '#cmbWiseSelection', function () {
    sessionStorage.setItem('cmbWiseSelection', $(this).val());
});

$(document).on('click', '#btnSearchVeri', LoadDocHome);

// The chooser's Ok: the checked groups go to the server, which stores them and reloads the grid.
$(document).on('click', '#btnNurseOk', function () {
    $('#hdnNSCode').val(CheckedProcedureGroups());
    $('#BtntempLoadHome').click();
});

$(document).on('click', '#ChkAll', function () {
    $('#divNurseStationSel li input').prop('checked', this.checked);
});

// The grid's check-all icon: the server reads these fields and answers with showcheckalltbl().
$(document).on('click', '.BtnCheckALL', function () {
    $('#hdnpdcode').val($(this).closest('td').attr('data-pdcode'));
    $('#hdnbillno').val($(this).attr('data-bmcslno'));
    $('#hdndblver').val(CheckedFlag('#chkDoubleVeri'));
    $('#hdnproresult').val(CheckedFlag('#chkProresult'));
    $('#btndummy').click();
});
