' Builds the intake and output section of a nursing print preview, plus helpers that emit chart
' scripts. The page method reads one patient's intake/output entries for a chosen day and the
' outlet's nurse-station settings. It returns an HTML table string with one row per entry, per-row
' intake, output and balance, and footer rows for the day's balance and the infusion/transfusion
' total over a 6 AM to 6 AM window. The bladder irrigation setting adds two column pairs, so every
' header, data and footer branch must produce the same column count. The chart helpers each return
' a script block that draws a FusionCharts chart from XML into a div under its own fixed chart id.
#Region "Namespaces"
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.Services
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.DataTableExtensions


#End Region

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Intake Output"
    ''' <summary>
    ''' Expects the keys dssslno, ipno, insdate and outlet in paramData; a missing key makes the
    ''' dictionary lookup throw. Being a shared WebMethod, it can be called from page script and
    ''' touches no page instance state. The result is an HTML fragment: a heading plus a table. When
    ''' there are no entry rows and no infusion quantity, only the closing table tag is returned.
    ''' </summary>
    <WebMethod()> Public Shared Function LoadIntakeOutputDetails(ByVal paramData As Dictionary(Of String, String)) As String

        Dim objIntakeOutputBLL As New IntakeOutputBLL
        Dim ODTInOut As New DataTable
        Dim objIO As New IntakeOutputDto
        Dim sWholeMessage As New StringBuilder
        Dim objclsDB As New ClassDbFunctions
        Dim nursestationDto As New NurseStationDto
        Dim nursestationBLL As New NurseStationBLL

        Dim dThisDate As Date
        Dim sThisDate_UKF As String
        Dim sTodate As String
        Dim sFromdate As String
        Dim totInfTransQty As Double = 0
        Dim sToDateTime As Date
        Dim sFromDateTime As Date


        objIO.SLNO = paramData("dssslno").ToString()
        objIO.IPNO = paramData("ipno").ToString()
        ' INDATE is filled only for a non-empty insdate. The same text is later joined with a time
        ' and parsed with a dd/MM/yyyy pattern, so insdate has to be in day/month/year form.
        If paramData("insdate").ToString() <> "" Then
            objclsDB.ConvertToDate(paramData("insdate").ToString(), objIO.INDATE, "dd/MM/yyyy")

        End If
        ' An empty filter selects every row, and the sort puts the newest IntakeTime first, so Sl#
        ' 1 is the latest entry. The length check is needed because CopyToDataTable throws on an
        ' empty sequence. With no rows, ODTInOut stays the empty table made above and is never
        ' Nothing. The lookup runs twice, once for the check and once for the copy.
        If objIntakeOutputBLL.GetInoutEntryDetails(objIO, False).Select("", "IntakeTime desc").Length > 0 Then
            ODTInOut = objIntakeOutputBLL.GetInoutEntryDetails(objIO, False).Select("", "IntakeTime desc").CopyToDataTable()
        End If

        ' Of the outlet's nurse-station settings, only SHOWBLADDERIRRGN is used; it switches the
        ' bladder irrigation columns on or off throughout the table.
        nursestationDto = nursestationBLL.GetNurseParam(paramData("outlet"))

        sThisDate_UKF = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
        sTodate = DateTime.Now.AddDays(1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
        sFromdate = DateTime.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
        ' This replaces the today-based values from the two lines above. The window then runs from
        ' insdate at 6 AM to the next day at 6 AM. For an insdate D, sFromDateTime is D 06:00:00
        ' AM and sToDateTime is D+1 06:00:00 AM.
        sFromdate = paramData("insdate").ToString() & " 06:00:00 AM"
        objclsDB.ConvertToDate(sFromdate, sFromDateTime, "dd/MM/yyyy hh:mm:ss tt")
        sTodate = sFromDateTime.AddDays(1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
        objclsDB.ConvertToDate(sTodate, sToDateTime, "dd/MM/yyyy hh:mm:ss tt")
        ' The infusion/transfusion quantity for the trimmed ipno inside that window. It takes part
        ' in the test below, so a day with infusions but no entries still gets a table.
        totInfTransQty = objIntakeOutputBLL.GetTotalInfusionTransQty(paramData("ipno").Trim, sFromDateTime, sToDateTime, False)

        ' And/AndAlso bind tighter than Or, so this reads as (entries exist) Or (infusion quantity
        ' > 0).
        If ODTInOut IsNot Nothing AndAlso ODTInOut.Rows.Count > 0 Or totInfTransQty > 0 Then

            sWholeMessage.AppendLine("<h3 style='text-align: center;'>Intake Output Details on " & HttpUtility.HtmlEncode(paramData("insdate").ToString()) & "</h3>")
            sWholeMessage.AppendLine("<table class='TableData CommonTable' style='width:100%;'>")
            sWholeMessage.AppendLine("<tr style='cursor: none;'>")
            ' Sl#, DATE TIME and BALANCE each span all three header rows. The table has 19
            ' columns, or 23 with bladder irrigation, and the footers rely on that by spanning 18
            ' or 22 and leaving the last cell under BALANCE.
            sWholeMessage.AppendLine("<th rowspan='3' style='text-align: center; width: 1%;'>Sl#</th>")
            sWholeMessage.AppendLine("<th rowspan='3' style='text-align: center; width: 8%;'>DATE TIME &nbsp</th>")

            ' INTAKE covers three item/ml pairs, an optional bladder pair and a total: 7 columns,
            ' or 9.
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th colspan='9' style='text-align: center; width: 25%;' class='thIntakeHead'>INTAKE</th>")
            Else
                sWholeMessage.AppendLine("<th colspan='7' style='text-align: center; width: 25%;' class='thIntakeHead'>INTAKE</th>")
            End If
            ' OUTPUT covers NGT, four drains, urine, an other item/ml pair, an optional bladder
            ' pair and a total: 9 columns, or 11.
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th colspan='11' style='text-align: center; width: 25%;' class='thOuttakeHead'>OUTPUT</th>")
            Else
                sWholeMessage.AppendLine("<th colspan='9' style='text-align: center; width: 25%;' class='thOuttakeHead'>OUTPUT</th>")
            End If
            sWholeMessage.AppendLine("<th  style='text-align: center; width: 5%;' rowspan='3'>BALANCE</th>")
            sWholeMessage.AppendLine("</tr>")

            sWholeMessage.AppendLine("<tr style='cursor: none;'>")
            sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>ORAL</th>")
            sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>PARENTERAL</th>")
            sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>OTHER</th>")
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>Bladder Irrgn(ml)</th>")
            End If
            sWholeMessage.AppendLine("<th style='text-align: center; width: 5%;'>InTake</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center; width: 2%;'>NGT</th>")
            sWholeMessage.AppendLine("<th colspan='4' style='text-align: center; width: 20%;'>DRAIN</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center; width: 2%;'>URINE</th>")
            sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>OTHER</th>")
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>Bladder Irrgn(ml)</th>")
            End If
            sWholeMessage.AppendLine("<th style='text-align: center; width: 5%;'>Output</th>")
            sWholeMessage.AppendLine("</tr>")

            ' The leaf headers, in the exact order the data cells are written below. The ml after
            ' the intake Total is the NGT column, 1 to 4 are the drains, and the next ml is urine.
            sWholeMessage.AppendLine("<tr style='cursor: none;'>")

            sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
                sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            End If
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>Total</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>1</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>2</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>3</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>4</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")

            sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            If nursestationDto.SHOWBLADDERIRRGN = True Then
                sWholeMessage.AppendLine("<th  style='text-align: center'>Item</th>")
                sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
            End If
            sWholeMessage.AppendLine("<th  style='text-align: center;width: 3%;'>Total</th>")
            sWholeMessage.AppendLine("</tr>")

            ' Only iTotalBalance_UKF runs across rows. The other totals are reset at the top of
            ' each row, so despite the += they hold one entry's values.
            Dim iTotalBalance_UKF As Double
            Dim sTotalBalance_UKF, sTotalBladderIrrgn_UKF As Double
            Dim sTotOralVal_UKF, sTotParVal_UKF, sTotOthVal_UKF, sTotTotInDet_UKF As Double
            Dim sTotalOutVal_UKF, sTotalNGT_UKF, sTotalDrainVal_UKF, sTotalUrineVal_UKF, sTotOutOthVal_UKF, sTotOutBladderIrrgn_UKF As Double
            If ODTInOut IsNot Nothing AndAlso ODTInOut.Rows.Count > 0 Then
                iTotalBalance_UKF = 0

                For ikv = 0 To ODTInOut.Rows.Count - 1
                    'LOOP FOR GET VALUES
                    sTotOralVal_UKF = 0
                    sTotParVal_UKF = 0
                    sTotOthVal_UKF = 0
                    sTotalNGT_UKF = 0
                    sTotalDrainVal_UKF = 0
                    sTotalUrineVal_UKF = 0
                    sTotOutOthVal_UKF = 0
                    sTotalBalance_UKF = 0
                    sTotalBladderIrrgn_UKF = 0
                    sTotOutBladderIrrgn_UKF = 0
                    sTotTotInDet_UKF = 0
                    sTotalOutVal_UKF = 0

                    ' Each entry row writes its cells in header order: 19 cells, or 23 with
                    ' bladder irrigation. Concatenating INTIME with "" turns the field into text
                    ' for HtmlEncode.
                    sWholeMessage.AppendLine("<tr style='cursor: none;'>")
                    sWholeMessage.AppendLine("<td >" & ikv + 1 & "</td>")
                    sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode("" & ODTInOut.Rows(ikv)("INTIME")) & "</td>")
                    'INTAKE

                    'ORAL
                    Dim strInTakeMaster_UKF As String = ""
                    Dim strInTakeOralVal As String = ""
                    ' This reads as "value is not null". An item id that matches no active item
                    ' prints a blank name.
                    If If(IsDBNull(ODTInOut.Rows(ikv)("ITEM_OR")), False, True) Then
                        ' Oral item names are looked up under the FIRSTIN code, and the first
                        ' returned row's ITEM column is shown.
                        Dim dtOrItem As DataTable = objIntakeOutputBLL.GetInOutItem("", "", "FIRSTIN", "1", ODTInOut.Rows(ikv)("ITEM_OR").ToString(), "")
                        strInTakeMaster_UKF = If(dtOrItem.Rows.Count > 0, dtOrItem.Rows(0)("ITEM"), "")
                    Else
                        strInTakeMaster_UKF = ""
                    End If

                    strInTakeOralVal = ODTInOut.Rows(ikv)("VALUE_ORA")
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & HttpUtility.HtmlEncode(strInTakeMaster_UKF) & "</td>")
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & HttpUtility.HtmlEncode(strInTakeOralVal) & "</td>")

                    ' Adding to a total just reset to zero amounts to plain assignment; this is
                    ' the entry's oral amount.
                    sTotOralVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("VALUE_ORA"))
                    'End of Oral Value

                    'PARENTERAL
                    Dim strInTakePar As String = ""
                    Dim strInTakeParVal As String = ""
                    If If(IsDBNull(ODTInOut.Rows(ikv)("ITEM_PAR")), False, True) Then
                        ' Parenteral items use the SECONDIN code, and other intake items below use
                        ' THIRDIN.
                        Dim dtParItem As DataTable = objIntakeOutputBLL.GetInOutItem("", "", "SECONDIN", "1", ODTInOut.Rows(ikv)("ITEM_PAR").ToString(), "")
                        strInTakePar = If(dtParItem.Rows.Count > 0, dtParItem.Rows(0)("ITEM"), "")
                    Else
                        strInTakePar = ""
                    End If

                    strInTakeParVal = ODTInOut.Rows(ikv)("VALUE_PAR")
                    sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode(strInTakePar) & "</td>")
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & HttpUtility.HtmlEncode(strInTakeParVal) & "</td>")

                    sTotParVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("VALUE_PAR"))
                    'End of Parenteral Value

                    'OTHER
                    Dim strInTakeOth As String = ""
                    Dim strInTakeOthVal As String = ""
                    If If(IsDBNull(ODTInOut.Rows(ikv)("ITEM_OTH")), False, True) Then
                        Dim dtOthItem As DataTable = objIntakeOutputBLL.GetInOutItem("", "", "THIRDIN", "1", ODTInOut.Rows(ikv)("ITEM_OTH").ToString(), "")
                        strInTakeOth = If(dtOthItem.Rows.Count > 0, dtOthItem.Rows(0)("ITEM"), "")
                    Else
                        strInTakeOth = ""
                    End If

                    strInTakeOthVal = ODTInOut.Rows(ikv)("VALUE_OTH")
                    sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode(strInTakeOth) & "</td>")
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & HttpUtility.HtmlEncode(strInTakeOthVal) & "</td>")

                    sTotOthVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("VALUE_OTH"))
                    ''End of TotOtherIn Value

                    'Bladder Irrgn intake
                    If nursestationDto.SHOWBLADDERIRRGN = True Then
                        ' This block runs only with the bladder setting on, so its two cells line
                        ' up with the optional header pair. The intake bladder item is looked up
                        ' under FIRSTIN, the same code as oral items.
                        Dim sStrInTakeBladderItem As String = ""
                        Dim iInTakeBladder As Double = 0.0
                        If If(IsDBNull(ODTInOut.Rows(ikv)("BLADDERINITEM")), False, True) Then
                            Dim dtInBladderItem As DataTable = objIntakeOutputBLL.GetInOutItem("", "", "FIRSTIN", "1", ODTInOut.Rows(ikv)("BLADDERINITEM").ToString(), "")
                            sStrInTakeBladderItem = If(dtInBladderItem.Rows.Count > 0, dtInBladderItem.Rows(0)("ITEM"), "")
                        Else
                            sStrInTakeBladderItem = ""
                        End If

                        iInTakeBladder = ODTInOut.Rows(ikv)("IN_BLADDERVALUE")

                        sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode(sStrInTakeBladderItem) & "</td>")
                        sWholeMessage.AppendLine("<td style='text-align: right;'>" & iInTakeBladder & "</td>")

                        sTotalBladderIrrgn_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("IN_BLADDERVALUE"))
                    End If
                    'End of Bladder Irrgn intake
                    sTotTotInDet_UKF = sTotOralVal_UKF + sTotParVal_UKF + sTotOthVal_UKF + sTotalBladderIrrgn_UKF
                    ' The row's intake total is oral + parenteral + other + bladder. Bladder stays
                    ' 0 when the setting is off, because it is reset per row and never added to.
                    ' Example: 200 + 500 + 0 + 0 = 700.
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & sTotTotInDet_UKF & "</td>")
                    'OUTPUT

                    'NGT
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("NGTOUT") & "</td>")
                    ' The NGT cell shows only NGTOUT, but the NGT total also adds OUT_NGT, so both
                    ' columns feed the output total and the balance. Example: NGTOUT 50 and
                    ' OUT_NGT 20 show 50 and count as 70.
                    sTotalNGT_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("NGTOUT"))

                    sTotalNGT_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_NGT"))
                    'End of NGT Value


                    'DRAIN
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("OUT_DRAIN1") & "</td>")
                    ' The four drain cells are shown one by one and summed into a single drain
                    ' total.
                    sTotalDrainVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_DRAIN1"))
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("OUT_DRAIN2") & "</td>")
                    sTotalDrainVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_DRAIN2"))
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("OUT_DRAIN3") & "</td>")
                    sTotalDrainVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_DRAIN3"))
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("OUT_DRAIN4") & "</td>")
                    sTotalDrainVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_DRAIN4"))
                    'End of Drain Values

                    'URINE
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & ODTInOut.Rows(ikv)("OUT_URINE") & "</td>")
                    sTotalUrineVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_URINE"))
                    'End of Urine Value

                    'OTHER
                    Dim sStrOutOth As String = ""
                    Dim sStrOutOthVal As String = ""
                    Dim strOutRemarks As String
                    Dim dtOutItem As New DataTable
                    If If(IsDBNull(ODTInOut.Rows(ikv)("OUT_OTHITEM")), False, True) Then

                        ' Like the other lookups, this one checks the row count, so an unknown
                        ' item id prints a blank name instead of throwing.
                        dtOutItem = objIntakeOutputBLL.GetInOutItem("", "", "FOURTHOUT", "1", ODTInOut.Rows(ikv)("OUT_OTHITEM"), "")
                        If dtOutItem.Rows.Count > 0 Then
                            sStrOutOth = dtOutItem.Rows(0)("ITEM")
                        Else
                            sStrOutOth = ""
                        End If
                    Else
                        sStrOutOth = ""
                    End If

                    sStrOutOthVal = ODTInOut.Rows(ikv)("OUT_OTHVALUE")
                    strOutRemarks = "'"

                    If If(IsDBNull(ODTInOut.Rows(ikv)("IOC_REMARKS")), False, True) Then
                        strOutRemarks = ODTInOut.Rows(ikv)("IOC_REMARKS")
                    Else
                        strOutRemarks = ""
                    End If

                    sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode(sStrOutOth) & "</td>")
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & HttpUtility.HtmlEncode(sStrOutOthVal) & "</td>")
                    'End of OutOth value

                    'Bladder Irrgn Output
                    If nursestationDto.SHOWBLADDERIRRGN = True Then
                        Dim sStrOutBladderItem As String = ""
                        Dim iOutBladder As Double = 0.0
                        If If(IsDBNull(ODTInOut.Rows(ikv)("BLADDEROUTITEM")), False, True) Then
                            ' Output bladder items are looked up under FIRSTOUT.
                            Dim dtOutBladderItem As DataTable = objIntakeOutputBLL.GetInOutItem("", "", "FIRSTOUT", "1", ODTInOut.Rows(ikv)("BLADDEROUTITEM").ToString(), "")
                            sStrOutBladderItem = If(dtOutBladderItem.Rows.Count > 0, dtOutBladderItem.Rows(0)("ITEM"), "")
                        Else
                            sStrOutBladderItem = ""
                        End If

                        iOutBladder = ODTInOut.Rows(ikv)("OUT_BLADDERVALUE")
                        sWholeMessage.AppendLine("<td style='padding-left: 5px;'>" & HttpUtility.HtmlEncode(sStrOutBladderItem) & "</td>")
                        sWholeMessage.AppendLine("<td style='text-align: right;'>" & iOutBladder & "</td>")

                        sTotOutBladderIrrgn_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_BLADDERVALUE"))
                    End If
                    'End of Bladder Irrgn output
                    'End of OUTPUT

                    sTotalOutVal_UKF = sTotalNGT_UKF + sTotalDrainVal_UKF + sTotalUrineVal_UKF + CDbl(sStrOutOthVal) + sTotOutBladderIrrgn_UKF
                    ' The row's output total is NGT (both columns) + drains + urine + other +
                    ' bladder out. Example: 70 + 0 + 300 + 30 + 0 = 400.
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & sTotalOutVal_UKF & "</td>")

                    ' This accumulates only after the output total is written, so the balance
                    ' below gets the other-output amount from this variable. The total above takes
                    ' the same field through CDbl.
                    sTotOutOthVal_UKF += Convert.ToDouble(ODTInOut.Rows(ikv)("OUT_OTHVALUE"))
                    'End of Total Output Value

                    'Balance
                    sTotalBalance_UKF = sTotOralVal_UKF + sTotParVal_UKF + sTotOthVal_UKF + sTotalBladderIrrgn_UKF - (sTotalNGT_UKF + sTotalDrainVal_UKF + sTotalUrineVal_UKF + sTotOutOthVal_UKF + sTotOutBladderIrrgn_UKF)
                    ' The row balance is intake minus output over the same fields as the two row
                    ' totals. Example: 700 − 400 = 300.
                    sWholeMessage.AppendLine("<td style='text-align: right;'>" & sTotalBalance_UKF & "</td>")
                    sWholeMessage.AppendLine("</tr>")

                    ' Row balances are summed into the day's figure printed in the footer.
                    iTotalBalance_UKF += sTotalBalance_UKF
                Next ikv

                ' The label spans every column except the last, so the total sits under BALANCE.
                sWholeMessage.AppendLine("<tr>")
                If nursestationDto.SHOWBLADDERIRRGN = True Then
                    sWholeMessage.AppendLine("<td colspan='22' style='text-align: right;font-weight: bold;' class='clsIntakeBlance'>Total Intake Output Balance</td>")
                Else
                    sWholeMessage.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;' class='clsIntakeBlance'>Total Intake Output Balance</td>")
                End If
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>" & iTotalBalance_UKF & "</td>")
                sWholeMessage.AppendLine("</tr>")
                objclsDB.ConvertToDate(sTodate, sToDateTime, "dd/MM/yyyy hh:mm:ss tt")
                objclsDB.ConvertToDate(sFromdate, sFromDateTime, "dd/MM/yyyy hh:mm:ss tt")
                objclsDB.ConvertToDate(sThisDate_UKF, dThisDate, "dd/MM/yyyy hh:mm:ss tt")
                If sFromDateTime <= dThisDate And dThisDate < sToDateTime Then

                    sFromdate = DateTime.Now.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    objclsDB.ConvertToDate(sFromdate, sFromDateTime, "dd/MM/yyyy hh:mm:ss tt")

                    sTodate = DateTime.Now.AddDays(1).Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    objclsDB.ConvertToDate(sTodate, sToDateTime, "dd/MM/yyyy hh:mm:ss tt")
                Else

                    sFromdate = DateTime.Now.AddDays(-1).Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    objclsDB.ConvertToDate(sFromdate, sFromDateTime, "dd/MM/yyyy hh:mm:ss tt")

                    sTodate = DateTime.Now.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    objclsDB.ConvertToDate(sTodate, sToDateTime, "dd/MM/yyyy hh:mm:ss tt")
                End If
                ' The window is rebuilt from insdate, replacing the dates computed just above. The
                ' infusion total shown is therefore taken over the same 6 AM to 6 AM span as the
                ' one tested before the table was built.
                totInfTransQty = 0
                sFromdate = paramData("insdate") & " 06:00:00 AM"
                objclsDB.ConvertToDate(sFromdate, sFromDateTime, "dd/MM/yyyy hh:mm:ss tt")
                sTodate = sFromDateTime.AddDays(1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 06:00:00 AM"
                objclsDB.ConvertToDate(sTodate, sToDateTime, "dd/MM/yyyy hh:mm:ss tt")
                totInfTransQty = objIntakeOutputBLL.GetTotalInfusionTransQty(paramData("ipno").Trim, sFromDateTime, sToDateTime, False)

                sWholeMessage.AppendLine("<tr>")
                If nursestationDto.SHOWBLADDERIRRGN = True Then
                    sWholeMessage.AppendLine("<td colspan='22' style='text-align: right;font-weight: bold;' class='clsInfusionBlance'>Total Infusion/Transfusion</td>")
                Else
                    sWholeMessage.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;' class='clsInfusionBlance'>Total Infusion/Transfusion</td>")
                End If
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>" & totInfTransQty & "</td>")
                sWholeMessage.AppendLine("</tr>")
                ' This row stays in the markup but is hidden. It holds the day's row balances plus
                ' the infusion quantity. Example: 300 + 1000 = 1300.
                sWholeMessage.AppendLine("<tr style='display:none;'>")
                sWholeMessage.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;'>Total Balance</td>")
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>" & iTotalBalance_UKF + totInfTransQty & "</td>")
                sWholeMessage.AppendLine("</tr>")
            End If
            ' This branch covers a day with infusions but no entry rows; ODTInOut is an empty
            ' table here, never Nothing. The intake balance prints 0, and the total balance equals
            ' the infusion quantity because there are no row balances to add. The colspan follows
            ' the bladder setting, 22 or 18.
            If ODTInOut.Rows.Count = 0 And totInfTransQty > 0 Then
                sWholeMessage.AppendLine("<tr>")
                sWholeMessage.AppendLine("<td colspan='" & If(nursestationDto.SHOWBLADDERIRRGN, 22, 18) & "' style='text-align: right;font-weight: bold;' class='clsIntakeBlance'>Total Intake Output Balance</td>")
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>0</td>")
                sWholeMessage.AppendLine("</tr>")
                sWholeMessage.AppendLine("<tr>")
                sWholeMessage.AppendLine("<td colspan='" & If(nursestationDto.SHOWBLADDERIRRGN, 22, 18) & "' style='text-align: right;font-weight: bold;' class='clsInfusionBlance'>Total Infusion/Transfusion</td>")
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>" & totInfTransQty & "</td>")
                sWholeMessage.AppendLine("</tr>")
                sWholeMessage.AppendLine("<tr>")
                sWholeMessage.AppendLine("<td colspan='" & If(nursestationDto.SHOWBLADDERIRRGN, 22, 18) & "' style='text-align: right;font-weight: bold;' class='clsInfusionBlance'>Total Balance</td>")
                sWholeMessage.AppendLine("<td style='text-align: right;font-weight: bold;'>" & totInfTransQty & "</td>")
                sWholeMessage.AppendLine("</tr>")
            End If
        End If
        ' The closing tag is added on every path, including when no table was opened.
        sWholeMessage.AppendLine("</table>")
        ' Assigning to the function name sets the return value.
        LoadIntakeOutputDetails = sWholeMessage.ToString

    End Function

    ''' <summary>
    ''' Returns a script block that switches FusionCharts to its JavaScript renderer, builds a chart
    ''' and renders it into the div. Any chart already registered as ChartId_flash is disposed
    ''' first, so a repeated call replaces the chart instead of clashing over the id.
    ''' </summary>
    Private Function GetChart(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sString As String = ""
        sString = "<script type='text/javascript'>  "

        sString += "FusionCharts.setCurrentRenderer('javascript');"


        sString += "if (FusionCharts('ChartId_flash')) FusionCharts('ChartId_flash').dispose();"

        sString += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flash', '" & sWidth & "', '" & sHeight & "', '0', '1');"

        ' sXml is placed inside a double-quoted script string without escaping. The XML must
        ' therefore use single-quoted attributes and contain no double quotes or line breaks, or
        ' the script breaks. The type, size and div values are likewise inserted unescaped inside
        ' single quotes.
        sString += "chart.setXMLData( """ & sXml & """ );"


        ' The element with id sDivId must already be on the page when this script runs.
        sString += "chart.render('" & sDivId & "');"
        sString += "</script>"
        Return sString
    End Function
    ''' <summary>
    ''' Works the same as GetChart but owns the id ChartId_flashAll, so its chart can sit beside the
    ''' others and only replaces its own earlier instance.
    ''' </summary>
    Private Function GetChartAll(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sString As String = ""
        sString = "<script type='text/javascript'>  "

        sString += "FusionCharts.setCurrentRenderer('javascript');"


        sString += "if (FusionCharts('ChartId_flashAll')) FusionCharts('ChartId_flashAll').dispose();"

        sString += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flashAll', '" & sWidth & "', '" & sHeight & "', '0', '1');"

        sString += "chart.setXMLData( """ & sXml & """ );"


        sString += "chart.render('" & sDivId & "');"
        sString += "</script>"
        Return sString
    End Function
    ''' <summary>
    ''' Works the same as GetChart under the id ChartId_flashAllDetails.
    ''' </summary>
    Private Function GetChartAllDetails(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sString As String = ""
        sString = "<script type='text/javascript'>  "

        sString += "FusionCharts.setCurrentRenderer('javascript');"


        sString += "if (FusionCharts('ChartId_flashAllDetails')) FusionCharts('ChartId_flashAllDetails').dispose();"

        sString += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flashAllDetails', '" & sWidth & "', '" & sHeight & "', '0', '1');"

        sString += "chart.setXMLData( """ & sXml & """ );"


        sString += "chart.render('" & sDivId & "');"
        sString += "</script>"
        Return sString
    End Function
    ''' <summary>
    ''' Works the same as GetChart under the id ChartId_flashExtnd.
    ''' </summary>
    Private Function GetChartExtndAll(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sString As String = ""
        sString = "<script type='text/javascript'>  "

        sString += "FusionCharts.setCurrentRenderer('javascript');"


        sString += "if (FusionCharts('ChartId_flashExtnd')) FusionCharts('ChartId_flashExtnd').dispose();"

        sString += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flashExtnd', '" & sWidth & "', '" & sHeight & "', '0', '1');"

        sString += "chart.setXMLData( """ & sXml & """ );"


        sString += "chart.render('" & sDivId & "');"
        sString += "</script>"
        Return sString
    End Function
    ''' <summary>
    ''' Works the same as GetChart under the id ChartId_flashExtndAll.
    ''' </summary>
    Private Function GetExtndChart(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sString As String = ""
        sString = "<script type='text/javascript'>  "

        sString += "FusionCharts.setCurrentRenderer('javascript');"


        sString += "if (FusionCharts('ChartId_flashExtndAll')) FusionCharts('ChartId_flashExtndAll').dispose();"

        sString += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flashExtndAll', '" & sWidth & "', '" & sHeight & "', '0', '1');"

        sString += "chart.setXMLData( """ & sXml & """ );"


        sString += "chart.render('" & sDivId & "');"
        sString += "</script>"
        Return sString
    End Function
#End Region

End Class
