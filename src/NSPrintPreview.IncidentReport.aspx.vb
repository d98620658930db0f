' Builds a printable HTML view of one incident report and puts it into PrintAreaDiv. It reads an
' HTML template from the site's html folder and passes it to objGen.HospitalInformation. It then
' fills the template's bracketed placeholders from the first row returned for the serial number. A
' second query supplies the incident classifications, which are rendered as a nested table grid of
' three cells per row. Sections with no data get emptied placeholders, and some also get a client
' script that hides their cell. Any exception is logged and the print area is left as it was.
Imports System.IO
Imports System.Text
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.SessionState
Imports System.Web.UI.HtmlControls
Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' SerialNo is the only value passed to both queries. When the report query returns no rows, no
    ''' placeholder is filled and PrintAreaDiv is not written.
    ''' </summary>
    Private Sub LoadIncidentReport(ByVal SerialNo As String)
        Dim strHtml As String = ""
        Dim strpath As String
        Dim oInciDt As DataTable = New DataTable
        Dim objGen As GenFunction = New GenFunction()
        Dim strBuild As StringBuilder = New StringBuilder
        Dim fileInput As FileInfo
        Dim templateReader As StreamReader
        Dim ohospital As HospitalBLL = New HospitalBLL()
        Dim dtHospital As DataTable = New DataTable
        Dim oInciDetail As DataTable = New DataTable
        Dim objInc As IncidentReportBLL = New IncidentReportBLL()
        Dim dvInc As DataView
        Dim drRow As DataRow
        Dim dtclassify As DataTable
        Dim sIDate As DateTime
        Dim sDate As String
        Dim Incidentclassify As StringBuilder
        strBuild.Append("")
        Dim dvrowIn As DataRow
        Dim sTotfields As String
        Dim dr As DataRow
        Dim drDesc As DataRow()
        Dim i As Integer

        Dim drChkBox As DataRow()
        Dim rwChk As DataRow
        Dim dRepDt As DateTime
        Dim sRepDate As String
        Dim dCoorDt As DateTime
        Dim sCoorDate As String

        Try
            ' The template path is the application's physical root plus html\IncidentReport.html.
            ' A missing or unreadable file throws, and the Catch block logs it.
            strpath = Server.MapPath("~") & "\html\"
            fileInput = New FileInfo(strpath + "IncidentReport.html")

            templateReader = fileInput.OpenText()
            ' The whole template is HTML-decoded once, before any field values are inserted, so
            ' values put in later are not decoded.
            strHtml = Server.HtmlDecode(templateReader.ReadToEnd())
            templateReader.Close()
            objGen.HospitalInformation(strHtml)

            ' Only the first row of the result is used, even if the query returns more than one.
            oInciDt = objInc.GetIncidentReport(SerialNo, Nothing, Nothing, "", "", "", "", False)
            If oInciDt IsNot Nothing AndAlso oInciDt.Rows.Count > 0 Then
                drRow = oInciDt.Rows(0)

                ' Every placeholder is replaced in both branches so that no bracket tokens remain
                ' in the printed page. String.Replace changes every occurrence of a token, not
                ' just the first.
                If Not IsDBNull(drRow("IRC_INCIDNO")) Then
                    strHtml = strHtml.Replace("[IncidentNo]", HtmlText(drRow("IRC_INCIDNO")))
                Else
                    strHtml = strHtml.Replace("[IncidentNo]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRD_DATE")) Then
                    ' The column value is assigned straight to a DateTime, so this relies on the
                    ' DataRow holding a date-compatible value.
                    sIDate = drRow("IRD_DATE")
                    ' The invariant culture gives a fixed 12-hour format: a time of 14:05:09
                    ' renders as "02:05:09 PM" after the day/month/year part. The date and time
                    ' share this one string, so [IncidentTime] is always emptied.
                    sDate = sIDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
                    strHtml = strHtml.Replace("[IncidentDate]", sDate)
                    strHtml = strHtml.Replace("[IncidentTime]", String.Empty)

                Else
                    strHtml = strHtml.Replace("[IncidentTime]", String.Empty)
                    strHtml = strHtml.Replace("[IncidentDate]", String.Empty)
                End If


                If Not IsDBNull(drRow("HLC_LOCATION")) Then
                    strHtml = strHtml.Replace("[IncidentLoc]", HtmlText(drRow("HLC_LOCATION")))
                Else
                    strHtml = strHtml.Replace("[IncidentLoc]", String.Empty)
                End If
                ' Patient captions appear only when a patient number exists. The name caption also
                ' needs the name column, so a patient number with no name shows only the number
                ' line.
                If Not IsDBNull(drRow("PT_NO")) Then
                    strHtml = strHtml.Replace("[Personal]", "Patinet No:")
                    strHtml = strHtml.Replace("[PatDetails]", HtmlText(drRow("PT_NO")))
                    If Not IsDBNull(drRow("IRC_PERSONDETAILS")) Then
                        strHtml = strHtml.Replace("[CappatientName]", "Patient Name:")
                        strHtml = strHtml.Replace("[patientName]", HtmlText(drRow("IRC_PERSONDETAILS")))
                    Else
                        strHtml = strHtml.Replace("[CappatientName]", String.Empty)
                        strHtml = strHtml.Replace("[patientName]", String.Empty)
                    End If
                Else
                    strHtml = strHtml.Replace("[Personal]", String.Empty)
                    strHtml = strHtml.Replace("[PatDetails]", String.Empty)
                    strHtml = strHtml.Replace("[CappatientName]", String.Empty)
                    strHtml = strHtml.Replace("[patientName]", String.Empty)
                End If

                ' The employee block follows the same pattern. Name and designation each appear
                ' only if the employee number is present and their own column is non-null.
                If Not IsDBNull(drRow("IRC_EMPALIAS")) Then
                    strHtml = strHtml.Replace("[CapEmpNo]", "Employee No:")
                    strHtml = strHtml.Replace("[EmpNo]", HtmlText(drRow("IRC_EMPALIAS")))
                    If Not IsDBNull(drRow("IRC_EMPNAME")) Then
                        strHtml = strHtml.Replace("[CapEmppatientName]", "Employee Name:")
                        strHtml = strHtml.Replace("[EmppatientName]", HtmlText(drRow("IRC_EMPNAME")))
                    Else
                        strHtml = strHtml.Replace("[CapEmppatientName]", String.Empty)
                        strHtml = strHtml.Replace("[EmppatientName]", String.Empty)
                    End If
                    If Not IsDBNull(drRow("IRC_EMPDESIG")) Then
                        strHtml = strHtml.Replace("[CapDesignation]", "Designation:")
                        strHtml = strHtml.Replace("[EmpDesignation]", HtmlText(drRow("IRC_EMPDESIG")))
                    Else
                        strHtml = strHtml.Replace("[CapDesignation]", String.Empty)
                        strHtml = strHtml.Replace("[EmpDesignation]", String.Empty)
                    End If
                Else
                    strHtml = strHtml.Replace("[CapEmpNo]", String.Empty)
                    strHtml = strHtml.Replace("[EmpNo]", String.Empty)
                    strHtml = strHtml.Replace("[CapEmppatientName]", String.Empty)
                    strHtml = strHtml.Replace("[EmppatientName]", String.Empty)
                    strHtml = strHtml.Replace("[CapDesignation]", String.Empty)
                    strHtml = strHtml.Replace("[EmpDesignation]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRC_OTHRDETAIL")) Then
                    strHtml = strHtml.Replace("[capOthers]", "Others")
                    strHtml = strHtml.Replace("[Others]", HtmlText(drRow("IRC_OTHRDETAIL")))
                Else
                    strHtml = strHtml.Replace("[capOthers]", String.Empty)
                    strHtml = strHtml.Replace("[Others]", String.Empty)
                End If
                ' The classification rows are read per code through the IM_CODE, IMC_Desc and
                ' IDC_DESC columns.
                oInciDetail = objInc.LoadIncidents("", "", SerialNo)

                If oInciDetail IsNot Nothing AndAlso oInciDetail.Rows.Count > 0 Then
                    Dim sMaster As String
                    Incidentclassify = New StringBuilder
                    strHtml = strHtml.Replace("[Incclassification]", "Types of incidents")
                    dvInc = oInciDetail.DefaultView
                    ' ToTable with distinct set to True keeps one row per IM_CODE, so each
                    ' distinct code becomes one grid cell.
                    dtclassify = dvInc.ToTable(True, "IM_CODE")

                    Incidentclassify.AppendLine("<table style='width:100%;'>")
                    Incidentclassify.AppendLine("<tr>")
                    For i = 0 To dtclassify.Rows.Count - 1
                        ' Cells are laid out three per row. A new row opens before every third
                        ' index (3, 6, 9, ...), and each row but the last closes after index 2, 5,
                        ' 8 and so on. The closing tag written after the loop ends the last row.
                        ' For 7 codes the rows hold 3, 3 and 1 cells.
                        If i > 0 And i Mod 3 = 0 Then
                            Incidentclassify.AppendLine("<tr>")
                        End If
                        Incidentclassify.AppendLine("<td style='width:30%;vertical-align:top;'>")
                        Incidentclassify.AppendLine("<table>")
                        sMaster = ""
                        ' Takes the i-th distinct code, which decides which detail rows go into
                        ' this cell.
                        dvrowIn = dtclassify.AsEnumerable()(i)
                        sTotfields = ""
                        ' Every row in this loop shares the same code, so after the first
                        ' qualifying row the Else branch handles the rest.
                        For Each dr In oInciDetail.Select("IM_CODE='" & dvrowIn("IM_CODE") & "'")
                            If Not IsDBNull(dr("IM_CODE")) AndAlso Not IsDBNull(dr("IMC_Desc")) AndAlso Not IsDBNull(dr("IDC_DESC")) Then

                                ' sMaster is reset to empty for each cell, so the first qualifying
                                ' row of a code always writes its heading.
                                If sMaster <> dr("IM_CODE") Then
                                    Incidentclassify.AppendLine("<tr>")
                                    Incidentclassify.AppendLine("<td  class='TableHead tdHead'>" & HtmlText(dr("IMC_Desc")) & "</td>")
                                    Incidentclassify.AppendLine("</tr>")
                                    ' The count includes rows with null descriptions. A code is
                                    ' treated as single-valued only when it has exactly one row in
                                    ' total.
                                    drDesc = oInciDetail.Select("IM_CODE='" & dr("IM_CODE") & "'")
                                    ' A code with one row shows its heading and one starred
                                    ' description. With rows A, B and C, the heading comes first,
                                    ' and the second row then triggers the Else branch, which
                                    ' writes "*A,B,C," with a trailing comma.
                                    If drDesc IsNot Nothing AndAlso drDesc.Length = 1 Then
                                        Incidentclassify.AppendLine("<tr>")
                                        Incidentclassify.AppendLine("<td ><span style='font-weight:bold;' class='tdcontent'>*</span>" & HtmlText(dr("IDC_DESC")) & "</td>")
                                        Incidentclassify.AppendLine("</tr>")

                                    End If
                                    sMaster = dr("IM_CODE")
                                    ' Clearing sTotfields lets the Else branch write the joined
                                    ' list for this code.
                                    sTotfields = ""
                                Else
                                    drChkBox = oInciDetail.Select("IM_CODE='" & dr("IM_CODE") & "'")
                                    ' Select returns an array rather than Nothing, so the check
                                    ' that counts here is sTotfields being empty. Once the list is
                                    ' written, sTotfields starts with "*", so the remaining rows
                                    ' of the code add nothing more.
                                    If drChkBox IsNot Nothing = True And sTotfields = "" Then
                                        Incidentclassify.AppendLine("<tr>")
                                        sTotfields = "*"
                                        For Each rwChk In drChkBox

                                            ' This loop takes every row of the code, including
                                            ' those skipped by the null check above. A row with a
                                            ' null description adds an empty entry, because
                                            ' HtmlText turns DBNull into an empty string.
                                            sTotfields = sTotfields & HtmlText(rwChk("IDC_DESC")) & ","

                                        Next
                                        ' All descriptions of the code go into a single cell as
                                        ' one comma-joined string.
                                        Incidentclassify.AppendLine("<td class='tdcontent'>" & sTotfields & "</td>")
                                        Incidentclassify.AppendLine("</tr>")

                                    End If
                                    sMaster = dr("IM_CODE")
                                End If
                            End If
                        Next
                        Incidentclassify.AppendLine("</table>")
                        Incidentclassify.AppendLine("</td>")
                        If i Mod 3 = 2 And i < dtclassify.Rows.Count - 1 Then
                            Incidentclassify.AppendLine("</tr>")
                        End If

                    Next

                    Incidentclassify.AppendLine("</tr>")
                    Incidentclassify.AppendLine("</table>")
                    ' The whole grid replaces one placeholder. The "Types of incidents" caption
                    ' was set just before.
                    strHtml = strHtml.Replace("[Incidents]", Incidentclassify.ToString)
                Else
                    ' With no classification rows, the text is emptied and a client script hides
                    ' the #tdclassification cell so no empty section shows in the browser.
                    strHtml = strHtml.Replace("[Incclassification]", String.Empty)
                    strHtml = strHtml.Replace("[Incidents]", String.Empty)
                    objGen.RunScript(Me, "$('#tdclassification').css('display','none');", True)
                End If

                ' When the description is missing, #tdCapIncident is hidden as well as emptied.
                If Not IsDBNull(drRow("IRC_INCIDENTDESC")) Then
                    strHtml = strHtml.Replace("[capIncidentDesc]", "Description of incidents")
                    strHtml = strHtml.Replace("[IncidentDesc]", HtmlText(drRow("IRC_INCIDENTDESC")))
                Else
                    strHtml = strHtml.Replace("[capIncidentDesc]", String.Empty)
                    strHtml = strHtml.Replace("[IncidentDesc]", String.Empty)
                    objGen.RunScript(Me, "$('#tdCapIncident').css('display','none');", True)
                End If

                ' The editing employee's name takes priority over the reporting employee's name.
                If Not IsDBNull(drRow("IRC_EDITEMPNAME")) Then
                    strHtml = strHtml.Replace("[ReportedBy]", HtmlText(drRow("IRC_EDITEMPNAME")))
                ElseIf Not IsDBNull(drRow("IRC_REPORTEMPNAME")) Then
                    strHtml = strHtml.Replace("[ReportedBy]", HtmlText(drRow("IRC_REPORTEMPNAME")))
                Else
                    strHtml = strHtml.Replace("[ReportedBy]", String.Empty)
                End If

                ' The designation is chosen on its own, separately from the name. A record with an
                ' editor name but only a reporter designation shows the editor's name with the
                ' reporter's designation.
                If Not IsDBNull(drRow("IRC_EDITEMPDESIG")) Then
                    strHtml = strHtml.Replace("[Designation]", HtmlText(drRow("IRC_EDITEMPDESIG")))
                ElseIf Not IsDBNull(drRow("IRC_REPEMPDESIG")) Then
                    strHtml = strHtml.Replace("[Designation]", HtmlText(drRow("IRC_REPEMPDESIG")))
                Else
                    strHtml = strHtml.Replace("[Designation]", String.Empty)
                End If


                ' The [RepDesignation] placeholder receives the reporter's location column, while
                ' [Designation] above holds the designation itself.
                If Not IsDBNull(drRow("IRC_REPORTHLLOCATION")) Then
                    strHtml = strHtml.Replace("[RepDesignation]", HtmlText(drRow("IRC_REPORTHLLOCATION")))
                Else
                    strHtml = strHtml.Replace("[RepDesignation]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRC_REPORTEMCODE")) Then
                    strHtml = strHtml.Replace("[RepEmpNo]", HtmlText(drRow("IRC_REPORTEMCODE")))
                Else
                    strHtml = strHtml.Replace("[RepEmpNo]", String.Empty)
                End If


                ' The reported date uses the same invariant 12-hour format as the incident date.
                If Not IsDBNull(drRow("IRD_REPORTEDDATE")) Then

                    dRepDt = drRow("IRD_REPORTEDDATE")
                    sRepDate = dRepDt.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
                    strHtml = strHtml.Replace("[DateTime]", sRepDate)

                Else
                    strHtml = strHtml.Replace("[DateTime]", String.Empty)
                End If


                ' When no immediate correction is recorded, #tdCapCoorection is hidden along with
                ' the emptied caption and text.
                If Not IsDBNull(drRow("IRC_IMMEDIATECORRECTION")) Then
                    strHtml = strHtml.Replace("[capImmedCorrection]", "Immediate correction taken")
                    strHtml = strHtml.Replace("[ImmdCorrection]", HtmlText(drRow("IRC_IMMEDIATECORRECTION")))
                Else
                    strHtml = strHtml.Replace("[capImmedCorrection]", String.Empty)
                    strHtml = strHtml.Replace("[ImmdCorrection]", String.Empty)
                    objGen.RunScript(Me, "$('#tdCapCoorection').css('display','none');", True)
                End If

                ' The head-of-department fields fill their own placeholders independently, each
                ' emptied when its column is null.
                If Not IsDBNull(drRow("IRC_HODNAME")) Then
                    strHtml = strHtml.Replace("[HODName]", HtmlText(drRow("IRC_HODNAME")))
                Else
                    strHtml = strHtml.Replace("[HODName]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRC_HODDESIG")) Then
                    strHtml = strHtml.Replace("[ImmdDesignation]", HtmlText(drRow("IRC_HODDESIG")))
                Else
                    strHtml = strHtml.Replace("[ImmdDesignation]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRC_HODHLLOCATION")) Then
                    strHtml = strHtml.Replace("[ImmdDepartment]", HtmlText(drRow("IRC_HODHLLOCATION")))
                Else
                    strHtml = strHtml.Replace("[ImmdDepartment]", String.Empty)
                End If

                If Not IsDBNull(drRow("IRC_HODEMCODE")) Then
                    strHtml = strHtml.Replace("[ImmdEmpNo]", HtmlText(drRow("IRC_HODEMCODE")))
                Else
                    strHtml = strHtml.Replace("[ImmdEmpNo]", String.Empty)
                End If

                ' The head-of-department date uses the same invariant format as the other record
                ' dates.
                If Not IsDBNull(drRow("IRD_HODDATE")) Then
                    dCoorDt = drRow("IRD_HODDATE")
                    sCoorDate = dCoorDt.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
                    strHtml = strHtml.Replace("[ImmdDateTime]", sCoorDate)

                Else
                    strHtml = strHtml.Replace("[ImmdDateTime]", String.Empty)
                End If


                ' The print time comes from the server clock and, unlike the record dates, uses
                ' the current thread culture rather than the invariant culture.
                strHtml = strHtml.Replace("[printDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                ' This is the only point where the page output is set, and it happens only after
                ' every placeholder has been handled.
                PrintAreaDiv.InnerHtml = strHtml
            End If
        Catch ex As Exception
            ' A fresh GenFunction is used for logging. The entry records the method name,
            ' exception message, request URL and exception source.
            objGen = New GenFunction
            objGen.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex)
        End Try
    End Sub


End Class
