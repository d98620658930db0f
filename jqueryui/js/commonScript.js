// Script the program's pages share: the page's parameters and its error message.
var paramData = {};

function ShowError(title, message) {
    $('<div class="ShowError"></div>').append($('<b></b>').text(title + ': '), document.createTextNode(message)).prependTo('body');
}

// Intake/output summary: a click on a day's row puts that day's details into #divdetail.
$(document).off('click.intakeOutput').on('click.intakeOutput', '#tbl_InOuthistory tr[data-dsslno]', function () {
    var row = $(this);
    $.ajax({
        type: 'POST',
        url: 'NSPrintPreview.aspx/LoadIntakeOutputDetails',
        contentType: 'application/json; charset=utf-8',
        dataType: 'json',
        data: JSON.stringify({ paramData: { dssslno: String(row.attr('data-dsslno')), ipno: String(ipno), insdate: String(row.attr('data-dsdate')), outlet: String(paramData.outlet) } }),
        success: function (response) { $('#divdetail').html(response.d); }
    });
});

// Intake/output charts: each button of the chart panel shows its chart and hides the others.
$(document).off('click.intakeCharts');
$.each({ '#days': '#divDtChartContainer', '#Summarydays': '#divChartContainer', '#Detailsdays': '#divAllDtChartContainer',
    '.divDtExtChart': '#divDtExtndChartContainer', '.divExtChart': '#divExtndChartContainer' }, function (button, chart) {
    $(document).on('click.intakeCharts', button, function () {
        $('#divDtChartContainer, #divDtExtndChartContainer, #divAllDtChartContainer, #divChartContainer, #divExtndChartContainer').hide();
        $(chart).show();
    });
});
