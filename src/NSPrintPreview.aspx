<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="NSPrintPreview.aspx.vb" Inherits="NS_NSPrintPreview" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
    <link href="../CSS/bluestyle.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/StyleReport.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="../jqueryui/js/jquery-1.9.0.js"></script>
    <link href="../CSS/EMRStyle.css" rel="stylesheet" type="text/css" />
    <script src="../jqueryui/js/date.js" type="text/javascript"></script>
    <script src="../jqueryui/js/commonScript.js" type="text/javascript"></script>
    
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <script src="../jqueryui/js/jquery-ui-1.10.0.custom.js" type="text/javascript"></script>
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet"
        type="text/css" />
    <script type="text/javascript" src="../jqueryui/js/commonScript.js"></script>
    <script type="text/javascript" src="../jqueryui/FusionCharts/FusionCharts.js"></script>
    <link href="../ckeditor/contents.css" rel="stylesheet" type="text/css" />
    <!-- Fav and touch icons -->
    <link rel="shortcut icon" href="../img/favicon.ico" />
    <script type="text/javascript">

     
        $(document).ready(function () {
           if ('<%=Request("Popup")%>' == 'Y') {                
                $('.TitleDisplay,#imgbtnclose,#divTools').hide();
                $('#PGBorder').css({ 'margin-top': '0px' });
            }

            if ('<%=Request("CallFrom")%>' == "PR") {
                $('#imgbtnclose').hide();
            }
            if ('<%=Request("CallFrom")%>' == "PNS") {
                $('#imgPrint').hide();
            }

            if ('<%=Request("Page")%>' == "PATIENTINFOFROM") {
                if ('<%=Request("Hidval")%>' == 1) {
                    $('.TitleDisplay').hide();
                    $('#imgbtnclose').hide();
                    $('#imgbottomClose').hide();
                }
            }
            if ('<%=Request("Page")%>' == "PATIENTINFOFROM") {
                    window.parent.$("#btnDialogClose").click();
                    if ('<%=Request("Hidval")%>' == "" && '<%=Request("Page")%>' == "INCIDENTREPORT") {
                    window.parent.$("#DivMainPage").show();
                    var slno = '<%=Request("slno")%>'
                    window.parent.$("#CallingPageDiv").attr("src", "IncidentReport.aspx?Module=NS&CMenuUniqueId=&slno=<%=Request("slno")%>");

                }
                else if ('<%=Request("Page")%>' == "INCIDENTREPORTPRINT" ||'<%=Request("Page")%>' == "ROUTECAUSE" ) {
                    window.parent.$("#CallingPageDiv").dialog('destroy');

                }
                else if ('<%=Request("Page")%>' == "MICROBIOLOGY" || '<%=Request("Page")%>' == "CULTURESENS") {
                    parent.$("#divDialog").dialog("destroy");
                }
                return false;
            }

        });
        $('body').on('click', '#imgbottomClose', '', function () {
                if ('<%=Request("CallFrom")%>' == "PNS") {
                    if ('<%=Request("Cmodule")%>' == "NS") {
                        window.location.href = '../NS/PatientMenu.aspx?pt_no=' + '<%=Request("pt_no")%>' + "&Ipno=" + '<%=Request("Ipno")%>' + "&DoCode=" + '<%=Request("DoCode")%>' + "&AdmitDate=" + '<%=Request("AdmitDate")%>' + "&IpcCurStatus=" + '<%=Request("IpcCurStatus")%>';
                    } else {
                        window.location.href = '../EMR/IPConsult.aspx?pt_no=' + '<%=Request("pt_no")%>' + "&Ipno=" + '<%=Request("Ipno")%>' + "&DoCode=" + '<%=Request("DoCode")%>' + "&AdmitDate=" + '<%=Request("AdmitDate")%>';
                    }
                   
                    return false;
                }

            });
            $('body').on('click', '#imgbottomClose', '', function () {
                if ('<%=Request("CallFrom")%>' == "PNS") {
                    window.location.href = '../EMR/IPConsult.aspx?pt_no=' + '<%=Request("pt_no")%>' + "&Ipno=" + '<%=Request("Ipno")%>' + "&DoCode=" + '<%=Request("DoCode")%>' + "&AdmitDate=" + '<%=Request("AdmitDate")%>';
            }
           
            return false;
        });
    </script>

    <script type="text/javascript">
        var i = 0, j = 0, totalCols = 0, status = 0;
        var jsonResult = [];
        var jsonNew = [];
        var fillColor = "";
        var Result = "";
        var visitDate = "";
        var visitDateDisp = "";
        var triggeredFrom = "";
        var ipno = '<%=Request("ipno")%>';
                paramData.outlet = '<%=Session("outlet")%>';
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <div class="TitleDisplay">
        <span id="spTitle" runat="server">Print Preview</span></div>
    <div id="PGBorder" style="">
        <div id="divPatientDet" style="position: absolute; right: 33%; margin: -31px; z-index: 30;
            font-size: 14px; display: none;">
            <label id="lblid" runat="server" class="BlueRoundBox">
            </label>
            &nbsp;
            <label id="lblPatient" runat="server" class="RedRoundBox">
            </label>
            &nbsp;
            <label id="lblAge" runat="server">
            </label>
            &nbsp;
            <label id="lblSex" runat="server">
            </label>
        </div>
        <div id="divTools" class="tblReportTools" style="vertical-align: middle; position: fixed; right: 2%; top: 42px; margin-right: 1%;">
            <a href="javascript:window.print();">
                <img id="imgPrint" runat="server" alt="Print" title="Print Report" src="../Img/Icon_Print.jpg" style="border: none;" /></a>
            
            <img id="imgbtnclose" alt="Close" title="Close" src="../img/Icon_Close.jpg" style="border: none;"
                onclick="" />
        </div>
        <div id="PrintAreaDiv" runat="server" style="display: block;width:99.9%;box-sizing:border-box">
            <asp:GridView ID="grdList" runat="server" CssClass="CommonTable" AutoGenerateColumns="false"
                GridLines="None" Width="100%" EmptyDataRowStyle-HorizontalAlign="Center">
            </asp:GridView>
        </div>
    </div>
    </form>
</body>
</html>
