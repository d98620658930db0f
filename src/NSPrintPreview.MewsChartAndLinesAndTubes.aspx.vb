' Builds the printable HTML for the nursing print preview page from a file template under the
' site's html folder, then places the result in PrintAreaDiv. MewsChart reads the patient,
' admission and date range from the query string and gets vital types and distinct reading dates
' from MewsChartBLL. It splits the chart into pages that each hold at most a set number of date
' columns, repeating the patient header on every page. LoadLinesAndTubesCare fills a similar
' template and picks a per-form loader by the Form query value. Both methods log any exception
' through GenFunction.
Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns True once the chart HTML is in PrintAreaDiv, or False after an exception is logged;
    ''' an empty result set still returns True, with no chart content.
    ''' </summary>
    Public Function MewsChart() As Boolean
        Dim htmlTemplate As String = ""
        Dim gen As New GenFunction
        Dim sb As New Text.StringBuilder
        Dim Header1 As New Text.StringBuilder
        Dim fromdate As Date
        Dim ipNo As String = ""
        Dim PT_NO As String = ""
        Dim reader As StreamReader
        Dim ipbl As New IPConsultBLL
        Dim Vitaltype As String = ""
        Dim DoctorCode As String = ""
        Dim allVitalReq As String = "N"
        Dim pageCount As Integer = 0
        ' Sets the maximum number of date columns per printed page: 18 when TotalDateColumnPage is
        ' missing or empty, otherwise its value converted with CInt. A non-numeric value throws,
        ' lands in the Catch and makes the method return False.
        Dim totalcolumns As Integer = CInt(
            IIf(
                IsNothing(Request("TotalDateColumnPage")) Or
                Request("TotalDateColumnPage") = "", 18, Request("TotalDateColumnPage")))
        Dim ToVitalTable As New DataTable
        Dim DistinctDatesTable As New DataTable
        Dim pageDatesTable As New DataTable
        Dim vitaltypeTable As New DataTable
        Dim AdmitDate As String
        Dim error_finding As Boolean
        Dim chartRows As String = ""
        Dim fromstr As String = ""
        Dim todate As Date
        Dim tostr As String = ""
        Dim MewsBLL As New MewsChartBLL
        AdmitDate = ""
        Dim doctorInfo As New DoctorDto
        Dim doctorBusiness As New DoctorBLL
        Dim docCriteria As New Criteria
        error_finding = False
        Dim ds As New DataSet
        Dim setbll As New SettingsBLL
        Try
            sb.Append("")
            Header1.Append("")
            PT_NO = Request("PT_NO")
            ipNo = Request("IPNo")
            DoctorCode = Request("DoCode")
            allVitalReq = Request("allvitalreq")
            'Load template
            Dim FI As New FileInfo(Server.MapPath("~") + "\html\" + "MewsChart.htm")
            reader = FI.OpenText
            htmlTemplate = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()
            Dim dt As DataTable = ipbl.Get_IPAdmissDetails(Request("IPNo"))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Stays blank when the admission lookup finds no row, so [AdmitDate] is later
                ' replaced with an empty string.
                AdmitDate = CDate(dt.Rows(0).Item("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
            End If

            ' Queues a jQuery call that hides the #divsecClose element on the rendered page.
            gen.RunScript(Me, "$('#divsecClose').hide();", True)
            ' The caller's range is used only when both bounds are present. Otherwise the range
            ' runs from 00:00:01 AM today up to now, so a request at 3:15 PM covers 00:00:01 AM to
            ' 3:15 PM of the same day. All values use dd/MM/yyyy hh:mm:ss tt, so supplied strings
            ' must match that format.
            If Request("fromstr") <> "" And Request("tostr") <> "" Then
                fromstr = CStr(Request("fromstr"))
                tostr = CStr(Request("tostr"))
                gen.ConvertToDate(fromstr, fromdate, "dd/MM/yyyy hh:mm:ss tt")
                gen.ConvertToDate(tostr, todate, "dd/MM/yyyy hh:mm:ss tt")
            Else
                fromstr = DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:01 AM"
                gen.ConvertToDate(fromstr, fromdate, "dd/MM/yyyy hh:mm:ss tt")

                tostr = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                gen.ConvertToDate(tostr, todate, "dd/MM/yyyy hh:mm:ss tt")
            End If
            ' The returned set is read by position: table 0 holds the vital rows and table 1 holds
            ' the distinct dates that become chart columns. Table 1 must carry a 1-based rownumber
            ' column for the paging below.
            ds = MewsBLL.GetVitalTypes(ipNo, fromdate, todate, allVitalReq)

            ToVitalTable = ds.Tables(0)
            DistinctDatesTable = ds.Tables(1)
            Dim rDate(DistinctDatesTable.Rows.Count) As Integer
            ' Chart content is produced only when both tables have rows; otherwise sb is cleared
            ' and [Content] becomes empty.
            If DistinctDatesTable.Rows.Count > 0 And ToVitalTable.Rows.Count > 0 Then

                ' Header1 is built once and appended at the top of every page. Its bracketed
                ' placeholders stay literal here and are filled later by replacements on the whole
                ' template. That is why [Content] is inserted before PatientDetails and the
                ' [AdmitDate] and [DoctorName] replacements run: String.Replace then fills every
                ' page's copy.
                Header1.AppendLine("<div class='chartlist'><table width='100%' border='0' class='SlipClass' cellspacing='0' cellpadding='5'>")
                Header1.AppendLine("<tr><td height='72'><table width='100%' border='0' cellspacing='0' cellpadding='0'>")
                Header1.AppendLine("<tr><td width='8%'><img src='../img/HospitalLogo.png' data-logo='[Hospital Name]' /></td>")
                Header1.AppendLine("<td width='50%'><h1 style='font-size: 20px;'>[Hospital Name]</h1><span style='font-size: 14px;'>[HospitalAddress]</span>")
                Header1.AppendLine("</td><td width='50%'></td></tr></table></td></tr><tr></tr></table>")

                Header1.AppendLine("<table width='100%' cellpadding='0' cellspacing='0' class='CommonTable  TableData' border='0' style='padding: 2px;font-size: 12px;'>")
                Header1.AppendLine("<tr>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'>Patient ID</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[PatientID]</strong></td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' width='10%'>Gender / Age</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' width='37%' class='PatientDetails'><strong>[Sex]&nbsp;/ [Age] </strong></td>")
                Header1.AppendLine("</tr>")
                Header1.AppendLine("<tr>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'>Patient Name</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[PatientName]</strong></td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' width='10%'>DOB</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[DOB]</strong></td>")
                Header1.AppendLine("</tr>")
                Header1.AppendLine("<tr>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'>Address</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[Address1]</strong></td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'>Admitted Date</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[AdmitDate]</strong></td>")
                Header1.AppendLine("</tr>")
                Header1.AppendLine("<tr>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'></td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[Address2]</strong></td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5'>Doctor Name</td>")
                Header1.AppendLine("<td bgcolor='#F5F5F5' class='PatientDetails'><strong>[DoctorName]</td>")
                Header1.AppendLine("</tr>")
                Header1.AppendLine("</table><center>")
                Header1.AppendLine("<div style='color: white; font-weight: bold; background-color: rgb(39,147,246); width: 100%;padding: 2px;'><h2>Modified Early Warning Score (MEWS) Chart</h2></div><br />")

                ' When there are no more dates than the column limit, the whole date table is
                ' rendered as a single page.
                If DistinctDatesTable.Rows.Count <= (totalcolumns) Then
                    sb.AppendLine(Header1.ToString())
                    sb.AppendLine("<div id='div_mewschart'><table id='tblvitaltype' class='mewsdata table'><tbody>")
                    chartRows = MewsBLL.GetContentToDisplay(ToVitalTable, DistinctDatesTable, error_finding)


                    sb.AppendLine(chartRows)

                    sb.AppendLine("</tbody></table></div></center></div>")
                Else
                    ' Takes the ceiling of dates divided by columns. For example, 36 dates at 18
                    ' columns has no remainder and gives 2 pages, while 40 dates gives Floor(2.22
                    ' + 1) = 3.
                    pageCount = CInt(IIf(DistinctDatesTable.Rows.Count Mod (totalcolumns) = 0, CInt(Math.Floor((DistinctDatesTable.Rows.Count) / (totalcolumns))),
                                                 CInt(Math.Floor(((DistinctDatesTable.Rows.Count) / (totalcolumns)) + 1))))
                    ' tostart and toLast bound the rownumber window for each page. With the
                    ' default of 18, the pages cover rows 1-18, 19-36 and 37-54, and the last
                    ' window may reach past the final row.
                    Dim tostart As Integer = 1
                    Dim toLast As Integer = totalcolumns
                    For pcount As Integer = 1 To pageCount

                        ' CopyToDataTable throws on an empty selection, so each window must match
                        ' at least one rownumber. A break in the numbering would end the method in
                        ' the Catch.
                        pageDatesTable = DistinctDatesTable.Select("rownumber >= " & tostart & " and rownumber<=" & toLast).CopyToDataTable()
                        ' The next window starts right after this page's last row. For example,
                        ' after page 2 at 18 columns, tostart becomes 37 and toLast becomes 54.
                        tostart = (pcount * totalcolumns) + 1
                        toLast = toLast + totalcolumns

                        sb.AppendLine(Header1.ToString())
                        sb.AppendLine("<div id='div_mewschart'><table id='tblvitaltype' class='mewsdata table'><tbody>")
                        ' Each page is rendered against the full vital table, but only with its
                        ' own slice of dates.
                        chartRows = MewsBLL.GetContentToDisplay(ToVitalTable, pageDatesTable, error_finding)


                        sb.AppendLine(chartRows)

                        sb.AppendLine("</tbody></table></div></center></div>")
                    Next

                End If
            Else
                sb.Clear()
            End If



            htmlTemplate = htmlTemplate.Replace("[Content]", sb.ToString)
            gen.HospitalInformation(htmlTemplate, "")
            Dim HosCode As String = ""

            If Not IsNothing(Request("MhCode")) AndAlso Request("MhCode") <> "" Then
                HosCode = CStr(Request("MhCode"))
            Else
                HosCode = CStr(Session("hoCode"))
            End If
            PatientDetails(htmlTemplate)

            htmlTemplate = htmlTemplate.Replace("[AdmitDate]", AdmitDate)

            docCriteria.Add("DoCode", "=", Request("DoCode"), "")
            ' The first doctor matching DoCode is used; with none, the doctor name is blank.
            doctorInfo = If(doctorBusiness.Retrieve(docCriteria).ElementAtOrDefault(0), New DoctorDto)
            ' The stored name is HTML-encoded so that any markup characters in it show as text. A
            ' DoCode that matches no doctor uses a new DoctorDto.
            htmlTemplate = htmlTemplate.Replace("[DoctorName]", Server.HtmlEncode(doctorInfo.DocName.ToString()))

            ' The flag is set only after the page content is assigned, so a failure at any earlier
            ' step leaves the result False.
            PrintAreaDiv.InnerHtml = htmlTemplate
            MewsChart = True
        Catch ex As Exception
            ' Records the method name, exception message, request URL and exception source.
            gen.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
            MewsChart = False
        End Try

    End Function

    ''' <summary>
    ''' Fills the lines and tubes care template and passes it through HospitalInformation and
    ''' PatientDetails. It then adds the admission date, the HTML-encoded form name and the section
    ''' built by the loader that matches Form, and puts the result in PrintAreaDiv. Exceptions are
    ''' logged and not rethrown.
    ''' </summary>
    Private Function LoadLinesAndTubesCare() As String
        Dim objLinesAndTubesCareBLL As New LinesAndTubesCareBLL
        Dim objLinesAndTubesCareDto As New LinesAndTubesCareDto()
        Dim htmlTemplate As String = ""
        Dim tblAssessment As New DataTable()
        Dim objIpconsultBll As New IPConsultBLL
        Dim gen As New GenFunction
        Dim sb As New Text.StringBuilder
        Dim forName As String = ""
        Dim reader As StreamReader
        Dim patientid As String = ""
        Dim ipCode As String = ""
        Dim DoctorCode As String = ""
        Dim formSlno As String = ""
        Dim setbll As New SettingsBLL
        sb.Append("")

        Try
            patientid = Request("PT_NO")
            ipCode = Request("IPNo")
            DoctorCode = Request("DoCode")
            ' FormSlno is optional; when it is absent, an empty string is passed to the per-form
            ' loader.
            If Not IsNothing(Request("FormSlno")) Then
                formSlno = Request("FormSlno")
            End If
            spTitle.InnerText = "Lines and Tubes Care"
            'Load template
            Dim FI As New FileInfo(Server.MapPath("~") + "\html\" + "LinesAndTubesCare.htm")
            reader = FI.OpenText
            htmlTemplate = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()
            ' Unlike in MewsChart, these calls run before [Details] is inserted, so they work on
            ' the template text alone.
            gen.HospitalInformation(htmlTemplate, "")
            PatientDetails(htmlTemplate)
            Dim HosCode As String = ""

            If Not IsNothing(Request("MhCode")) AndAlso Request("MhCode") <> "" Then
                HosCode = CStr(Request("MhCode"))
            Else
                HosCode = CStr(Session("hoCode"))
            End If
            Dim dt As DataTable = objIpconsultBll.Get_IPAdmissDetails(Request("IPNo"))

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' [AdmitDate] stays in the output unreplaced when no admission row is found.
                Dim AdmitDate As String = CDate(dt.Rows(0).Item("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
                htmlTemplate = htmlTemplate.Replace("[AdmitDate]", AdmitDate)
            End If
            gen.RunScript(Me, "$('#divsecClose').hide();", True)
            htmlTemplate = htmlTemplate.Replace("[FormName]", Server.HtmlEncode(Request("Form")))

            ' Matching is case-insensitive but needs the exact names, spelling included. A Form
            ' value that matches none of them leaves [Details] untouched.
            If Request("Form").ToUpper = "PERIPHERAL LINE" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadPeripheralLines(Request("Form"), patientid, ipCode, DoctorCode, formSlno))

            ElseIf Request("Form").ToUpper = "CENTRAL VENOUS LINES" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadCentralVenousLines(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            ElseIf Request("Form").ToUpper = "ARTERIAL LINE" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadArterialLine(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            ElseIf Request("Form").ToUpper = "NASO/OROGASTRIC TUBE" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadNasoOrogastricTube(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            ElseIf Request("Form").ToUpper = "URINARY CATHETRAL" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadUrinaryCatheter(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            ElseIf Request("Form").ToUpper = "DRAINS/ TUBES" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadDrainsTubes(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            ElseIf Request("Form").ToUpper = "ENDOTRACHEAL TUBE CARE" Then
                htmlTemplate = htmlTemplate.Replace("[Details]", LoadEndotrachealTubeCare(Request("Form"), patientid, ipCode, DoctorCode, formSlno))
            End If


            PrintAreaDiv.InnerHtml = htmlTemplate
        Catch ex As Exception
            ' A separate GenFunction is created for logging, using the same message layout as
            ' MewsChart.
            Dim gen1 As New GenFunction
            gen1.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
        End Try
    End Function
End Class
