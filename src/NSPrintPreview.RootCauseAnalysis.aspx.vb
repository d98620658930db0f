' Builds the printable root cause analysis slip for one incident from an HTML template stored
' under the application's html folder. The template is read once, and then each bracketed
' placeholder such as [IncidentNo] is replaced, in a fixed order, with an HTML-encoded value from
' the first incident row, a heading caption, or an empty string. Repeating sections (incident
' types, corrective actions, RCA team members and FTP-hosted attachment images) are built as HTML
' tables in StringBuilders and spliced in whole. When a section has no data, a jQuery snippet is
' registered that hides its container on the client. The filled markup ends up in PrintAreaDiv,
' and any failure outside the attachment block is only written to the log file.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Fills PrintAreaDiv for the incident identified by SerialNo. The same value drives every data
    ''' lookup and also names the FTP folder of attachments. When no incident row comes back,
    ''' PrintAreaDiv is left untouched, but the hidediv script is still registered.
    ''' </summary>
    Private Sub LoadRootCauseAnalysisReport(SerialNo As String)
        Dim sHTMLCode As String = ""
        ' gfunc is used only to register client scripts, while gen handles the hospital header and
        ' error logging; both are separate GenFunction instances.
        Dim gfunc As New GenFunction
        Dim dt As New DataTable
        Dim objPatientBLL As New PatientBLL
        Dim dtPatient As New DataTable
        Dim objHospitalBLL As New HospitalBLL
        Dim dtLocDetails As New DataTable
        Dim objIncidentBLL As New IncidentReportBLL
        Dim dtClassify As New DataTable
        ' The four FTP/web path variables start empty, which makes the attachment block below load
        ' them from the hospital settings.
        Dim FtpImagePath As String = ""
        Dim FtpUserName As String = ""
        Dim FtpPassword As String = ""
        Dim WebImagePath As String = ""
        Dim gen As New GenFunction
        Dim Moduletype As String = ""
        Dim dtable As New DataTable
        dtable.Columns.Add("FileName")
        dtable.Columns.Add("VirtualPath")
        Dim objSettingBLL As New SettingsBLL
        Dim hosSettingInfo As New HospitalSettingsDto
        Try
            ' Server.MapPath("~") gives the physical application root, so the template is expected
            ' at <root>\html\RootCauseAnalysisSlip.html. If that file is missing, OpenText throws,
            ' the outer Catch logs it and nothing is rendered.
            Dim sFilePath As String = String.Format("{0}\html\", Server.MapPath("~"))
            Dim fin As FileInfo = New FileInfo(String.Format("{0}RootCauseAnalysisSlip.html", sFilePath))
            Dim templateReader As StreamReader = fin.OpenText()
            ' The whole template is HTML-decoded once, before any substitution. Values inserted
            ' afterwards are therefore never decoded; each one is encoded individually at the
            ' point of insertion.
            sHTMLCode = Server.HtmlDecode(templateReader.ReadToEnd())
            templateReader.Close()
            ' Runs before any incident placeholder is touched, on the freshly decoded template
            ' text.
            gen.HospitalInformation(sHTMLCode, "")
            ' Hospital settings are fetched once up front; only the FTP and web image paths and
            ' the FTP credentials are read from them later.
            hosSettingInfo = objSettingBLL.GetHospitalSettings()
            Dim dv As DataView
            ' The serial number is the only real filter: both dates are DateTime.MinValue, the
            ' strings are empty and the flag is False. Only the first returned row is used for
            ' every single-value placeholder.
            dt = objIncidentBLL.GetIncidentReport(SerialNo, DateTime.MinValue, DateTime.MinValue, "", "", "", "", False)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim drHos As DataRow = dt.Rows(0)
                ' Every field follows the same rule: the placeholder gets the encoded value when
                ' the column is not DBNull and an empty string otherwise. That way no bracketed
                ' tag survives into the output. String.Replace substitutes every occurrence, so a
                ' tag repeated in the template is filled everywhere.
                If Not IsDBNull(drHos("IRC_INCIDNO")) Then
                    sHTMLCode = sHTMLCode.Replace("[IncidentNo]", Server.HtmlEncode(drHos("IRC_INCIDNO")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IncidentNo]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRD_DATE")) Then
                    Dim dtEvent As DateTime = drHos("IRD_DATE")
                    ' Invariant culture keeps the AM/PM designator and separators independent of
                    ' the server's culture. A time of 14:05:09, for example, prints as 02:05:09 PM
                    ' after the day/month/year part.
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[IncidentDate]", evntdate)
                    ' [IncidentTime] is blanked because the date string above already carries the
                    ' time.
                    sHTMLCode = sHTMLCode.Replace("[IncidentTime]", String.Empty)
                Else
                    sHTMLCode = sHTMLCode.Replace("[IncidentTime]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IncidentDate]", String.Empty)
                End If
                If Not IsDBNull(drHos("HLC_LOCATION")) Then
                    sHTMLCode = sHTMLCode.Replace("[IncidentLoc]", Server.HtmlEncode(drHos("HLC_LOCATION")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IncidentLoc]", String.Empty)
                End If
                ' Patient captions and values appear only when a patient number exists. The
                ' patient name is checked only inside this branch, so a name without a number is
                ' never printed.
                If Not IsDBNull(drHos("PT_NO")) Then
                    sHTMLCode = sHTMLCode.Replace("[Personal]", "Patinet No:")
                    sHTMLCode = sHTMLCode.Replace("[PatDetails]", Server.HtmlEncode(drHos("PT_NO")))
                    If Not IsDBNull(drHos("IRC_PERSONDETAILS")) Then
                        sHTMLCode = sHTMLCode.Replace("[CappatientName]", "Patient Name:")
                        sHTMLCode = sHTMLCode.Replace("[patientName]", Server.HtmlEncode(drHos("IRC_PERSONDETAILS")))
                    Else
                        sHTMLCode = sHTMLCode.Replace("[CappatientName]", String.Empty)
                        sHTMLCode = sHTMLCode.Replace("[patientName]", String.Empty)
                    End If
                Else
                    sHTMLCode = sHTMLCode.Replace("[Personal]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[PatDetails]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[CappatientName]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[patientName]", String.Empty)
                End If
                ' Same nesting for staff: the employee name and designation are shown only when
                ' the employee alias is present. Otherwise all six employee placeholders are
                ' cleared together.
                If Not IsDBNull(drHos("IRC_EMPALIAS")) Then
                    sHTMLCode = sHTMLCode.Replace("[CapEmpNo]", "Employee No:")
                    sHTMLCode = sHTMLCode.Replace("[EmpNo]", Server.HtmlEncode(drHos("IRC_EMPALIAS")))
                    If Not IsDBNull(drHos("IRC_EMPNAME")) Then
                        sHTMLCode = sHTMLCode.Replace("[CapEmppatientName]", "Employee Name:")
                        sHTMLCode = sHTMLCode.Replace("[EmppatientName]", Server.HtmlEncode(drHos("IRC_EMPNAME")))
                    Else
                        sHTMLCode = sHTMLCode.Replace("[CapEmppatientName]", String.Empty)
                        sHTMLCode = sHTMLCode.Replace("[EmppatientName]", String.Empty)
                    End If
                    If Not IsDBNull(drHos("IRC_EMPDESIG")) Then
                        sHTMLCode = sHTMLCode.Replace("[CapDesignation]", "Designation:")
                        sHTMLCode = sHTMLCode.Replace("[EmpDesignation]", Server.HtmlEncode(drHos("IRC_EMPDESIG")))
                    Else
                        sHTMLCode = sHTMLCode.Replace("[CapDesignation]", String.Empty)
                        sHTMLCode = sHTMLCode.Replace("[EmpDesignation]", String.Empty)
                    End If
                Else
                    sHTMLCode = sHTMLCode.Replace("[CapEmpNo]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[EmpNo]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[CapEmppatientName]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[EmppatientName]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[CapDesignation]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[EmpDesignation]", String.Empty)
                End If
                ' The "Others" caption and its text appear or vanish as a pair, so the template
                ' never shows a caption with no value.
                If Not IsDBNull(drHos("IRC_OTHRDETAIL")) Then
                    sHTMLCode = sHTMLCode.Replace("[capOthers]", "Others")
                    sHTMLCode = sHTMLCode.Replace("[Others]", Server.HtmlEncode(drHos("IRC_OTHRDETAIL")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capOthers]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[Others]", String.Empty)
                End If
                ' Classification rows for this incident carry a main type code (IM_CODE), its
                ' description (IMC_Desc) and one subtype description (IDC_DESC) per row, so a code
                ' with several subtypes appears on several rows.
                dtClassify = objIncidentBLL.LoadIncidents("", "", SerialNo)
                If dtClassify IsNot Nothing AndAlso dtClassify.Rows.Count > 0 Then
                    Dim sbTypeIncidentDtls = New StringBuilder
                    sHTMLCode = sHTMLCode.Replace("[Incclassification]", "Types of incidents")
                    Dim dtClass As DataTable
                    dv = dtClassify.DefaultView
                    ' ToTable(True, "IM_CODE") keeps one row per distinct code. Each distinct code
                    ' becomes one cell of the three-column grid built below.
                    dtClass = dv.ToTable(True, "IM_CODE")
                    sbTypeIncidentDtls.AppendLine("<table style='width:100%;'>")
                    sbTypeIncidentDtls.AppendLine("<tr>")
                    ' Cells are laid out three to a row: a row opens before every third index
                    ' (3, 6, 9, ...) and, but for the last row, closes after indexes 2, 5, 8 and
                    ' so on. The last row is closed after the loop.
                    For itr = 0 To dtClass.Rows.Count - 1
                        If itr > 0 And itr Mod 3 = 0 Then
                            sbTypeIncidentDtls.AppendLine("<tr>")
                        End If
                        sbTypeIncidentDtls.AppendLine("<td style='width:30%;vertical-align:top;'>")
                        sbTypeIncidentDtls.AppendLine("<table>")
                        Dim strIMCode As String = ""
                        Dim dr As DataRow = dtClass.Rows(itr)
                        Dim arrCheck As DataRow()
                        Dim dr1 As DataRow
                        Dim SubClass As String = ""
                        ' Gathers every classification row that shares the current cell's code.
                        ' All rows in arrCheck therefore have the same IM_CODE.
                        arrCheck = dtClassify.Select("IM_CODE='" & dr("IM_CODE") & "'")
                        For Each dr1 In arrCheck
                            ' Rows missing the code, the main description or the subtype
                            ' description are skipped entirely and contribute nothing to the cell.
                            If Not IsDBNull(dr1("IM_CODE")) AndAlso Not IsDBNull(dr1("IMC_Desc")) AndAlso Not IsDBNull(dr1("IDC_DESC")) Then
                                ' strIMCode starts empty, so the first complete row prints the
                                ' bold header. Because every row here shares one code, every later
                                ' row takes the Else branch.
                                If strIMCode <> dr1("IM_CODE") Then
                                    sbTypeIncidentDtls.AppendLine("<tr>")
                                    sbTypeIncidentDtls.AppendLine("<td  class='TableHead tdHead'>" & Server.HtmlEncode(dr1("IMC_Desc")) & "</td>")
                                    sbTypeIncidentDtls.AppendLine("</tr>")
                                    Dim arrCheck1 As DataRow()
                                    arrCheck1 = dtClassify.Select("IM_CODE='" & dr1("IM_CODE") & "'")
                                    ' A code with exactly one subtype shows it under the header as
                                    ' a starred line. With two or more subtypes nothing is printed
                                    ' here, and the list is produced on the next row by the Else
                                    ' branch.
                                    If arrCheck1 IsNot Nothing AndAlso arrCheck1.Length = 1 Then
                                        sbTypeIncidentDtls.AppendLine("<tr>")
                                        sbTypeIncidentDtls.AppendLine("<td ><span style='font-weight:bold;' class='tdcontent'>*</span>" & Server.HtmlEncode(dr1("IDC_DESC")) & "</td>")
                                        sbTypeIncidentDtls.AppendLine("</tr>")
                                    End If
                                    strIMCode = dr1("IM_CODE")
                                    SubClass = ""
                                Else
                                    Dim arrCheck1 As DataRow()
                                    arrCheck1 = dtClassify.Select("IM_CODE='" & dr1("IM_CODE") & "'")
                                    ' SubClass was reset to empty when the header was written, so
                                    ' the comma list is produced only once per code. Example:
                                    ' subtypes A, B and C give the header on the first row,
                                    ' "*A,B,C," on the second, and nothing further on the third.
                                    If arrCheck1 IsNot Nothing And SubClass = "" Then
                                        sbTypeIncidentDtls.AppendLine("<tr>")
                                        SubClass = "*"
                                        For Each drstr As DataRow In arrCheck1
                                            ' The list re-reads every row for the code, including
                                            ' ones the completeness check above skipped.
                                            ' Convert.ToString turns a DBNull subtype into an
                                            ' empty string, so such a row adds only a comma.
                                            SubClass = SubClass & Server.HtmlEncode(Convert.ToString(drstr("IDC_DESC"))) & ","
                                        Next
                                        sbTypeIncidentDtls.AppendLine("<td class='tdcontent'>" & SubClass & "</td>")
                                        sbTypeIncidentDtls.AppendLine("</tr>")
                                    End If
                                    strIMCode = dr1("IM_CODE")
                                End If
                            End If
                        Next
                        sbTypeIncidentDtls.AppendLine("</table>")
                        sbTypeIncidentDtls.AppendLine("</td>")
                        ' With exactly three codes, index 2 is the last one, so the row is not
                        ' closed here. The closing tag after the loop closes it instead, which
                        ' keeps the markup to a single </tr>.
                        If itr Mod 3 = 2 And itr < dtClass.Rows.Count - 1 Then
                            sbTypeIncidentDtls.AppendLine("</tr>")
                        End If
                    Next
                    sbTypeIncidentDtls.AppendLine("</tr>")
                    sbTypeIncidentDtls.AppendLine("</table>")
                    ' The grid is inserted as raw markup. The descriptions inside it were already
                    ' encoded one by one, so the builder output itself must not be encoded again.
                    sHTMLCode = sHTMLCode.Replace("[Incidents]", sbTypeIncidentDtls.ToString)
                Else
                    sHTMLCode = sHTMLCode.Replace("[Incclassification]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[Incidents]", String.Empty)
                    ' Besides clearing the tags, the section's container cell is hidden
                    ' client-side through jQuery, so an empty heading row does not appear on the
                    ' printout.
                    gfunc.RunScript(Me, "$('#tdclassification').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_INCIDENTDESC")) Then
                    sHTMLCode = sHTMLCode.Replace("[capIncidentDesc]", "Description of incidents")
                    sHTMLCode = sHTMLCode.Replace("[IncidentDesc]", Server.HtmlEncode(drHos("IRC_INCIDENTDESC")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capIncidentDesc]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IncidentDesc]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdCapIncident').css('display','none');", True)
                End If
                ' The editing employee's name takes precedence over the original reporter's. The
                ' reporter's name is used only when no edit name exists.
                If Not IsDBNull(drHos("IRC_EDITEMPNAME")) Then
                    sHTMLCode = sHTMLCode.Replace("[ReportedBy]", Server.HtmlEncode(drHos("IRC_EDITEMPNAME")))
                ElseIf Not IsDBNull(drHos("IRC_REPORTEMPNAME")) Then
                    sHTMLCode = sHTMLCode.Replace("[ReportedBy]", Server.HtmlEncode(drHos("IRC_REPORTEMPNAME")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[ReportedBy]", String.Empty)
                End If
                ' Designation follows the same precedence as the reporter name: the editor's
                ' designation first, then the reporter's, then empty.
                If Not IsDBNull(drHos("IRC_EDITEMPDESIG")) Then
                    sHTMLCode = sHTMLCode.Replace("[Designation]", Server.HtmlEncode(drHos("IRC_EDITEMPDESIG")))
                ElseIf Not IsDBNull(drHos("IRC_REPEMPDESIG")) Then
                    sHTMLCode = sHTMLCode.Replace("[Designation]", Server.HtmlEncode(drHos("IRC_REPEMPDESIG")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[Designation]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_REPORTHLLOCATION")) Then
                    sHTMLCode = sHTMLCode.Replace("[RepDesignation]", Server.HtmlEncode(drHos("IRC_REPORTHLLOCATION")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[RepDesignation]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_REPORTEMCODE")) Then
                    sHTMLCode = sHTMLCode.Replace("[RepEmpNo]", Server.HtmlEncode(drHos("IRC_REPORTEMCODE")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[RepEmpNo]", String.Empty)
                End If
                ' The reported date uses the same invariant dd/MM/yyyy hh:mm:ss tt format as the
                ' incident date, so all dates on the slip look alike.
                If Not IsDBNull(drHos("IRD_REPORTEDDATE")) Then
                    Dim dtEvent As DateTime = drHos("IRD_REPORTEDDATE")
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[DateTime]", evntdate)
                Else
                    sHTMLCode = sHTMLCode.Replace("[DateTime]", String.Empty)
                End If


                ' When no immediate correction is recorded, its caption, its value and its
                ' container cell are all removed.
                If Not IsDBNull(drHos("IRC_IMMEDIATECORRECTION")) Then
                    sHTMLCode = sHTMLCode.Replace("[capImmedCorrection]", "Immediate correction taken")
                    sHTMLCode = sHTMLCode.Replace("[ImmdCorrection]", Server.HtmlEncode(drHos("IRC_IMMEDIATECORRECTION")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capImmedCorrection]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[ImmdCorrection]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdCapCoorection').css('display','none');", True)

                End If
                ' The head-of-department block (name, designation, department, employee code,
                ' date) is filled field by field, each independently blanked when null.
                If Not IsDBNull(drHos("IRC_HODNAME")) Then
                    sHTMLCode = sHTMLCode.Replace("[HODName]", Server.HtmlEncode(drHos("IRC_HODNAME")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[HODName]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_HODDESIG")) Then
                    sHTMLCode = sHTMLCode.Replace("[ImmdDesignation]", Server.HtmlEncode(drHos("IRC_HODDESIG")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[ImmdDesignation]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_HODHLLOCATION")) Then
                    sHTMLCode = sHTMLCode.Replace("[ImmdDepartment]", Server.HtmlEncode(drHos("IRC_HODHLLOCATION")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[ImmdDepartment]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_HODEMCODE")) Then
                    sHTMLCode = sHTMLCode.Replace("[ImmdEmpNo]", Server.HtmlEncode(drHos("IRC_HODEMCODE")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[ImmdEmpNo]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRD_HODDATE")) Then
                    Dim dtEvent As DateTime = drHos("IRD_HODDATE")
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[ImmdDateTime]", evntdate)
                Else
                    sHTMLCode = sHTMLCode.Replace("[ImmdDateTime]", String.Empty)
                End If
                ' The partly filled template is shown at this point. If any later step throws,
                ' this intermediate markup stays on the page with its remaining placeholders as
                ' they are, while the outer Catch logs the error.
                PrintAreaDiv.InnerHtml = sHTMLCode
                If Not IsDBNull(drHos("IRC_RECEIVEDEMPNAME")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECEIVEDEMPNAME]", Server.HtmlEncode(drHos("IRC_RECEIVEDEMPNAME")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECEIVEDEMPNAME]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_RECEIVEDEMCODE")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECEIVEDEMCODE]", Server.HtmlEncode(drHos("IRC_RECEIVEDEMCODE")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECEIVEDEMCODE]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_RECVDEMPDESIG")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECVDEMPDESIG]", Server.HtmlEncode(drHos("IRC_RECVDEMPDESIG")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_RECVDEMPDESIG]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRD_RECVDDATETIME")) Then
                    Dim dtEvent As DateTime = drHos("IRD_RECVDDATETIME")
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[IRD_RECVDDATETIME]", evntdate)
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRD_RECVDDATETIME]", String.Empty)
                End If
                ' The classification text is built by appending ",label" for each flag equal to
                ' "Y". A flag that is DBNull or holds any other value adds nothing.
                Dim strClassification As String = ""
                If Not IsDBNull(drHos("IRC_ADVERSEEVENT")) Then
                    If drHos("IRC_ADVERSEEVENT") = "Y" Then strClassification = "Adverse Event"
                End If
                If Not IsDBNull(drHos("IRC_NEARMISS")) Then
                    If drHos("IRC_NEARMISS") = "Y" Then strClassification &= ",Near Miss"
                End If
                If Not IsDBNull(drHos("IRC_SENTIENIELEVENT")) Then
                    If drHos("IRC_SENTIENIELEVENT") = "Y" Then strClassification &= ",Senteinel Event"
                End If
                If Not IsDBNull(drHos("IRC_NOHARMERROR")) Then
                    If drHos("IRC_NOHARMERROR") = "Y" Then strClassification &= ",No Harm Errors"
                End If
                If Not IsDBNull(drHos("IRC_MEDICATIONERROR")) Then
                    If drHos("IRC_MEDICATIONERROR") = "Y" Then strClassification &= ",Medication Errors"
                End If
                If Not IsDBNull(drHos("IRC_INCCLASSIFOTHER")) Then
                    If drHos("IRC_INCCLASSIFOTHER") = "Y" Then strClassification &= ",Others"
                End If
                If Not IsDBNull(drHos("IRC_INCIDENTCLASSFOTHERS")) Then
                    ' The free-text "other" classification is appended only when the Others flag
                    ' is "Y". It is encoded here because strClassification is later inserted
                    ' without further encoding.
                    If drHos("IRC_INCCLASSIFOTHER") = "Y" Then strClassification &= "," & Server.HtmlEncode(drHos("IRC_INCIDENTCLASSFOTHERS"))
                End If

                ' Strips the leading comma left by the append pattern. Example: only the near-miss
                ' and medication flags set gives ",Near Miss,Medication Errors", which becomes
                ' "Near Miss,Medication Errors".
                strClassification = strClassification.TrimStart(","c)
                ' An empty result removes the caption, the value and the container cell together.
                If strClassification <> "" Then
                    sHTMLCode = sHTMLCode.Replace("[capClassification]", "Classification of Incidents")
                    sHTMLCode = sHTMLCode.Replace("[classification]", strClassification)
                Else
                    sHTMLCode = sHTMLCode.Replace("[capClassification]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[classification]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapClassifctn').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_INCIDENTCLASSFREMARKS")) Then
                    sHTMLCode = sHTMLCode.Replace("[capRemarks]", "Remarks")
                    sHTMLCode = sHTMLCode.Replace("[IRC_INCIDENTCLASSFREMARKS]", Server.HtmlEncode(drHos("IRC_INCIDENTCLASSFREMARKS")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capRemarks]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_INCIDENTCLASSFREMARKS]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapRemarks').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_REFERENCE")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_REFERENCE]", Server.HtmlEncode(drHos("IRC_REFERENCE")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_REFERENCE]", String.Empty)
                End If

                ' Unlike most date fields, a missing RCA date also hides its container cell, not
                ' just the text.
                If Not IsDBNull(drHos("IRD_RCADATE")) Then
                    Dim dtEvent As DateTime = drHos("IRD_RCADATE")
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[IRD_RCADATE]", evntdate)
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRD_RCADATE]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdRCADATE').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_EVENTDETAIL")) Then
                    sHTMLCode = sHTMLCode.Replace("[capEventDetails]", "Event Details")
                    sHTMLCode = sHTMLCode.Replace("[IRC_EVENTDETAIL]", Server.HtmlEncode(drHos("IRC_EVENTDETAIL")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capEventDetails]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_EVENTDETAIL]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_SEQUENCEOFEVENT")) Then
                    sHTMLCode = sHTMLCode.Replace("[capSeqEvent]", "Expected sequence of event")
                    sHTMLCode = sHTMLCode.Replace("[IRC_SEQUENCEOFEVENT]", Server.HtmlEncode(drHos("IRC_SEQUENCEOFEVENT")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capSeqEvent]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_SEQUENCEOFEVENT]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapSequence').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_DEVIATION")) Then
                    sHTMLCode = sHTMLCode.Replace("[capDeviation]", "Any deviation from the expected sequence")
                    sHTMLCode = sHTMLCode.Replace("[IRC_DEVIATION]", Server.HtmlEncode(drHos("IRC_DEVIATION")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capDeviation]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_DEVIATION]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapDeviation').css('display','none');", True)
                End If
                ' The cause-and-effect caption and text appear together; when the column is null,
                ' the whole cause section cell is hidden.
                If Not IsDBNull(drHos("IRC_CAUSEEFFECTDIA")) Then
                    sHTMLCode = sHTMLCode.Replace("[capCauseEffectDiagram]", "Root cause analysis report")
                    sHTMLCode = sHTMLCode.Replace("[IRC_CAUSEEFFECTDIA]", Server.HtmlEncode(drHos("IRC_CAUSEEFFECTDIA")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capCauseEffectDiagram]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_CAUSEEFFECTDIA]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapcause').css('display','none');", True)
                End If

                ' The attachment listing has its own Try, so an FTP failure only hides the
                ' attachments section. The rest of the report is still rendered.
                Try
                    ' FtpImagePath is still empty at this point, so the paths and credentials
                    ' always come from the hospital settings loaded earlier.
                    If FtpImagePath = "" Then
                        FtpImagePath = hosSettingInfo.FtpImagePath
                        FtpUserName = hosSettingInfo.FtpUserName
                        FtpPassword = hosSettingInfo.FtpPassword
                        WebImagePath = hosSettingInfo.WebImagePath
                    End If
                    Moduletype = "Quality/"
                    ' Attachments live in a per-incident folder. A serial number 42, for example,
                    ' is listed at <FtpImagePath>/Quality/42/ and its images are linked from
                    ' <WebImagePath>/Quality/42/.
                    Dim sUploadedPath As String = Moduletype & SerialNo & "/"
                    ' Trailing slashes are trimmed so that joining with "/" does not produce a
                    ' double slash when the configured path already ends in one.
                    FtpImagePath = FtpImagePath.TrimEnd("/"c)
                    WebImagePath = WebImagePath.TrimEnd("/"c)
                    Dim sImgPath As String = WebImagePath & "/" & sUploadedPath
                    Dim ftpRequest As FtpWebRequest = DirectCast(WebRequest.Create(FtpImagePath & "/" & sUploadedPath), FtpWebRequest)

                    ' ListDirectoryDetails returns one text line per directory entry in the
                    ' server's listing format. The lines are split on Environment.NewLine below,
                    ' and blank entries are dropped.
                    ftpRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails
                    ' The credentials are read straight from the settings object rather than from
                    ' the local copies made above; both hold the same values here.
                    ftpRequest.Credentials = New NetworkCredential(hosSettingInfo.FtpUserName, hosSettingInfo.FtpPassword)
                    ' Passive mode with binary transfer and no SSL is used for this listing
                    ' request.
                    ftpRequest.UsePassive = True
                    ftpRequest.UseBinary = True
                    ftpRequest.EnableSsl = False
                    Dim ftpResponse As FtpWebResponse = DirectCast(ftpRequest.GetResponse, FtpWebResponse)
                    Dim lstFiles As New List(Of String)()
                    Using reader As StreamReader = New StreamReader(ftpResponse.GetResponseStream)
                        lstFiles = reader.ReadToEnd.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).ToList
                    End Using
                    ftpResponse.Close()
                    ' An empty folder takes the same path as a failed listing: the caption and tag
                    ' are cleared and the attachments cell is hidden.
                    If lstFiles.Count > 0 Then
                        Dim sbAttachmentDtls As New StringBuilder
                        sHTMLCode = sHTMLCode.Replace("[capAttachments]", "Attachments")
                        sbAttachmentDtls.AppendLine("        <div id='DivFileList' style='width:100%;padding-left:4px;'>")
                        sbAttachmentDtls.AppendLine("<table style='width:100%;' class='tableimg'>")
                        For Each sLine As String In lstFiles
                            ' The fourth space-separated token of each listing line is taken as
                            ' the file name. A name containing spaces keeps only its first word,
                            ' and a line with fewer than four tokens throws, which the Catch below
                            ' turns into a hidden attachments section.
                            Dim sFilesArr As String() = sLine.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                            sbAttachmentDtls.AppendLine("<tr>")
                            sbAttachmentDtls.AppendLine("<td class='TableData'>")
                            ' Each file is shown as an image input whose source is the web URL,
                            ' not the FTP path. The browser therefore loads images from the web
                            ' image location, which is expected to mirror the FTP folder.
                            sbAttachmentDtls.AppendLine(" <input  style='margin-left:10px;max-width:595px;max-height:542px;' class='imgupload' type='image' src='" & Server.HtmlEncode(sImgPath & sFilesArr(3)) & "' id='' />")
                            sbAttachmentDtls.AppendLine("</td>")
                            sbAttachmentDtls.AppendLine("</tr>")
                        Next
                        sbAttachmentDtls.AppendLine("</table>")
                        sbAttachmentDtls.AppendLine("</div>")
                        ' Makes the cause heading container visible whenever at least one
                        ' attachment is listed, regardless of whether cause-and-effect text
                        ' exists.
                        gfunc.RunScript(Me, "$('#divcausehead').css('display','block');", True)
                        sHTMLCode = sHTMLCode.Replace("[capCauseEffectDiagram]", "Root cause analysis report")
                        sHTMLCode = sHTMLCode.Replace("[ATTACHMENTS]", sbAttachmentDtls.ToString)
                    Else
                        sHTMLCode = sHTMLCode.Replace("[capAttachments]", String.Empty)
                        sHTMLCode = sHTMLCode.Replace("[ATTACHMENTS]", String.Empty)
                        gfunc.RunScript(Me, "$('#tdcapAttachments').css('display','none');", True)
                    End If
                Catch ex As Exception
                    ' Any exception in the listing, including a missing folder, the response, or
                    ' the token indexing above, clears the attachment tags and hides the section.
                    sHTMLCode = sHTMLCode.Replace("[capAttachments]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[ATTACHMENTS]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapAttachments').css('display','none');", True)
                End Try

                Dim dtPA As DataTable
                ' Corrective and preventive action rows expect slno, ActionRecm, Responsibility,
                ' DueDate, Remarks and Status columns. Null optional columns become empty cells,
                ' so every row keeps six cells and stays aligned with the header.
                dtPA = objIncidentBLL.GetPrevActions(SerialNo)
                If dtPA IsNot Nothing AndAlso dtPA.Rows.Count > 0 Then
                    Dim sbPrevActions = New StringBuilder
                    sbPrevActions.AppendLine("<table style='width:100%;'>")
                    sbPrevActions.AppendLine("<tr class='TableHead'>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Sl No.</td>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Actions Recommended</td>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Responsibility</td>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Due date</td>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Remarks</td>")
                    sbPrevActions.AppendLine("<td class='tdHead'>Status</td>")
                    sbPrevActions.AppendLine("</tr>")
                    For Each dr As DataRow In dtPA.Rows
                        sbPrevActions.AppendLine("<tr class='TableData'>")
                        sbPrevActions.AppendLine("<td>" & Server.HtmlEncode(dr("slno")) & "</td>")
                        If Not IsDBNull(dr("ActionRecm")) Then
                            sbPrevActions.AppendLine("<td>" & Server.HtmlEncode(dr("ActionRecm")) & "</td>")
                        Else
                            sbPrevActions.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Responsibility")) Then
                            sbPrevActions.AppendLine("<td>" & Server.HtmlEncode(dr("Responsibility")) & "</td>")
                        Else
                            sbPrevActions.AppendLine("<td></td>")
                        End If
                        ' Due dates use the same invariant format as the other dates on the slip.
                        If Not IsDBNull(dr("DueDate")) Then
                            Dim dtEvent As DateTime = dr("DueDate")
                            Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                            sbPrevActions.AppendLine("<td>" & evntdate & "</td>")
                        Else
                            sbPrevActions.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Remarks")) Then
                            sbPrevActions.AppendLine("<td>" & Server.HtmlEncode(dr("Remarks")) & "</td>")
                        Else
                            sbPrevActions.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Status")) Then
                            ' A status of "Y" shows "Completed"; any other non-null value shows
                            ' "Pending"; null shows an empty cell.
                            sbPrevActions.AppendLine("<td>" & IIf(dr("Status") = "Y", "Completed", "Pending") & "</td>")
                        Else
                            sbPrevActions.AppendLine("<td></td>")
                        End If
                        sbPrevActions.AppendLine("</tr>")
                    Next
                    sbPrevActions.AppendLine("</table>")
                    sHTMLCode = sHTMLCode.Replace("[capPreventiveActions]", "Corrective and preventive actions recommended")
                    sHTMLCode = sHTMLCode.Replace("[prevActions]", sbPrevActions.ToString)
                Else
                    sHTMLCode = sHTMLCode.Replace("[capPreventiveActions]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[prevActions]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdcapPreventive').css('display','none');", True)
                End If
                Dim dtRCATM As DataTable
                ' RCA team rows are rendered as a four-column table (serial number, member id,
                ' name, designation), with null fields as empty cells.
                dtRCATM = objIncidentBLL.GetRCATeamMembers(SerialNo)
                If dtRCATM IsNot Nothing AndAlso dtRCATM.Rows.Count > 0 Then
                    Dim sbRCATeamMem = New StringBuilder
                    sbRCATeamMem.AppendLine("<table style='width:100%;'>")
                    sbRCATeamMem.AppendLine("<tr class='TableHead'>")
                    sbRCATeamMem.AppendLine("<td class='tdHead'>Sl No.</td>")
                    sbRCATeamMem.AppendLine("<td class='tdHead'>Member Id</td>")
                    sbRCATeamMem.AppendLine("<td class='tdHead'>Name </td>")
                    sbRCATeamMem.AppendLine("<td class='tdHead'>Designation</td>")
                    sbRCATeamMem.AppendLine("</tr>")
                    For Each dr As DataRow In dtRCATM.Rows
                        sbRCATeamMem.AppendLine("<tr class='TableData'>")
                        sbRCATeamMem.AppendLine("<td>" & Server.HtmlEncode(dr("slno")) & "</td>")
                        If Not IsDBNull(dr("RcaMemberId")) Then
                            sbRCATeamMem.AppendLine("<td>" & Server.HtmlEncode(dr("RcaMemberId")) & "</td>")
                        Else
                            sbRCATeamMem.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("RcaMembers")) Then
                            sbRCATeamMem.AppendLine("<td>" & Server.HtmlEncode(dr("RcaMembers")) & "</td>")
                        Else
                            sbRCATeamMem.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Designation")) Then
                            sbRCATeamMem.AppendLine("<td>" & Server.HtmlEncode(dr("Designation")) & "</td>")
                        Else
                            sbRCATeamMem.AppendLine("<td></td>")
                        End If
                        sbRCATeamMem.AppendLine("</tr>")
                    Next
                    sbRCATeamMem.AppendLine("</table>")
                    sHTMLCode = sHTMLCode.Replace("[capRCAteamMembers]", "RCA team members")
                    sHTMLCode = sHTMLCode.Replace("[RCATeam]", sbRCATeamMem.ToString)
                Else
                    sHTMLCode = sHTMLCode.Replace("[capRCAteamMembers]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[RCATeam]", String.Empty)
                    ' With no team members, the caption, the table tag and the container cell are
                    ' all removed.
                    gfunc.RunScript(Me, "$('#tdcapRCA').css('display','none');", True)
                End If
                ' The verification block (verifier name, employee code, remarks, designation,
                ' date) is filled last; only missing remarks also hide a container cell.
                If Not IsDBNull(drHos("IRC_VERIFIEDBY")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDBY]", Server.HtmlEncode(drHos("IRC_VERIFIEDBY")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDBY]", String.Empty)
                End If

                If Not IsDBNull(drHos("IRC_VERIFIEDBYEMPCODE")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDBYEMPCODE]", Server.HtmlEncode(drHos("IRC_VERIFIEDBYEMPCODE")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDBYEMPCODE]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRC_VERIFIEDREMARKS")) Then
                    sHTMLCode = sHTMLCode.Replace("[capQARemarks]", "Verification remarks")
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDREMARKS]", Server.HtmlEncode(drHos("IRC_VERIFIEDREMARKS")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[capQARemarks]", String.Empty)
                    sHTMLCode = sHTMLCode.Replace("[IRC_VERIFIEDREMARKS]", String.Empty)
                    gfunc.RunScript(Me, "$('#tdQAcapRemarks').css('display','none');", True)
                End If
                If Not IsDBNull(drHos("IRC_VERIFIEDEMPDESIG")) Then
                    sHTMLCode = sHTMLCode.Replace("[IRC_Designation]", Server.HtmlEncode(drHos("IRC_VERIFIEDEMPDESIG")))
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRC_Designation]", String.Empty)
                End If
                If Not IsDBNull(drHos("IRD_VERIFIEDDATE")) Then
                    Dim dtEvent As DateTime = drHos("IRD_VERIFIEDDATE")
                    Dim evntdate As String = dtEvent.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    sHTMLCode = sHTMLCode.Replace("[IRD_VERIFIEDDATE]", evntdate)
                Else
                    sHTMLCode = sHTMLCode.Replace("[IRD_VERIFIEDDATE]", String.Empty)
                End If
                ' The fully substituted markup replaces the intermediate copy shown earlier. This
                ' assignment is reached only when an incident row was found and no step threw.
                PrintAreaDiv.InnerHtml = sHTMLCode
            End If
            ' Registered after the incident block whether or not a row was found. It is skipped
            ' only when an exception jumps to the Catch.
            gfunc.RunScript(Me, "hidediv();", True)
        Catch ex As Exception
            ' The log entry records the method name, exception message, request URL and exception
            ' source. Nothing is shown to the user, and PrintAreaDiv keeps whatever it held when
            ' the error occurred.
            gen.AddToLogFile("Method Name : " & MethodBase.GetCurrentMethod.Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
        End Try
    End Sub
End Class
