' Builds the printable Surgical Site Infection report for a print-preview page.
' LoadSurgicalSiteInfection reads an HTML template from the application's html folder and lets
' PatientDetails and the hospital and doctor lookups fill their placeholders. It then turns each
' infection row loaded for the patient, admission, doctor and request number into a block of
' nested tables, and that block replaces the [Details] placeholder. Free-text and date columns go
' through HtmlField, which blanks DBNull and HTML-encodes the rest, while coded columns are mapped
' to fixed labels. The finished string goes to PrintAreaDiv.InnerHtml; any exception along the way
' is logged instead, and PrintAreaDiv keeps whatever it held before.
#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.IO
Imports System.Web.UI
Imports System.Web.SessionState
#End Region

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


#Region "Surgical Site Infection"
    ''' <summary>
    ''' Fills the print area with the infection report. Output is built in a fixed order: template
    ''' text, patient details, hospital header, doctor placeholders, then the per-record detail
    ''' markup. The four parameters only select the infection rows. The patient, hospital and doctor
    ''' lookups read PT_NO, Mhcode and Docode from the request instead.
    ''' </summary>
    Private Sub LoadSurgicalSiteInfection(ByVal _ptno As String, ByVal Ipno As String, ByVal _docode As String, ByVal ReqNo As String)
        Dim strHTML As String = ""
        Dim dtSsiInfo As New DataTable
        Dim strVisit As New StringBuilder
        Dim sysSettings As New HospitalSettingsDto
        Dim spptBLL As New SettingsBLL
        Dim genFun As New GenFunction
        Dim hospdt As New DataTable
        Dim hospBLL As New HospitalBLL
        Dim criteria As New Criteria
        Dim formname As String = ""
        Dim ptbll As New PatientBLL
        Dim dtpatinfo As New DataTable
        Dim gen As New GenFunction
        Dim ssibll As New SurgicalSiteInfectionBLL
        Try
            ' Patient lookup keyed on the PT_NO request value, not on _ptno. Its row count only
            ' decides at the check further down whether the hospital header is filled in.
            dtpatinfo = ptbll.GetPatientById(Request("PT_NO"), "", "", "", "")
            ' One row per recorded infection event. The rows are loaded even when ReqNo is empty,
            ' although the loop below then never reads them.
            dtSsiInfo = ssibll.LoadPrevSurgicalSiteInfections(_ptno, Ipno, _docode, ReqNo)
            sysSettings = spptBLL.GetHospitalSettings()

            spTitle.InnerText = "Surgical Site Infection"
            ' Server.MapPath("~") gives the application's physical root, so the template is read
            ' from an html folder beneath it. A missing file makes OpenText throw, which lands in
            ' the Catch block, so nothing is rendered.
            Dim directory As String = String.Concat(Server.MapPath("~"), "\html\")
            Dim fileInfoObj As New FileInfo(directory & "NSSurgicalSiteInfection.html")

            Dim objStreamReader As StreamReader
            objStreamReader = fileInfoObj.OpenText()
            ' Entity-encoded text in the template is decoded once, before any placeholder is
            ' replaced. Values inserted afterwards are encoded separately and are therefore not
            ' decoded again.
            strHTML = Server.HtmlDecode(objStreamReader.ReadToEnd())
            objStreamReader.Close()

            ' Runs against the raw template before the hospital, doctor and [Details]
            ' substitutions below.
            Call PatientDetails(strHTML)

            ' The hospital header is only filled when the PT_NO lookup returned at least one row.
            ' Otherwise its placeholders stay as written in the template.
            If dtpatinfo.Rows.Count > 0 Then
                gen.HospitalInformation(strHTML, Request("Mhcode"))
            End If

            Dim doctor As New DoctorDto
            Dim docBLL As New DoctorBLL()
            ' In VB, comparing a String with Nothing treats Nothing as an empty string. So a
            ' missing Docode and an empty Docode both skip this block, and the doctor placeholders
            ' then stay in the output unreplaced.
            If Request("Docode") <> Nothing Then
                criteria.Add("DoCode", "=", Request("Docode"), "")
                ' Only the first matching doctor is used; with none, the placeholders are blanked.
                ' Doctor fields are HTML-encoded because they go into InnerHtml.
                doctor = If(docBLL.Retrieve(criteria).ElementAtOrDefault(0), doctor)
                strHTML = strHTML.Replace("[DoctorName]", HttpUtility.HtmlEncode(doctor.DocName.ToString()))
                strHTML = strHTML.Replace("[DocQualification]", HttpUtility.HtmlEncode(doctor.DocQualification.ToString()))
                strHTML = strHTML.Replace("[Speciality]", HttpUtility.HtmlEncode(doctor.Speciality.ToString()))
            End If
            strVisit.Clear()
            Dim strWriter As StringWriter = New StringWriter()
            Dim htmlWriter As HtmlTextWriter = New HtmlTextWriter(strWriter)
            Dim strDynamic As String = String.Empty
            ' An empty ReqNo always produces the no-data message. A non-empty ReqNo that matches
            ' no rows yields an empty [Details] section instead, with no message.
            If ReqNo <> "" Then

                If dtSsiInfo.Rows.Count > 0 Then

                    ' Each row becomes one outer block, opened by the three lines below and closed
                    ' after the last field. The sub-blocks for signs and for laboratory results
                    ' are appended inside it as self-closed div/table groups.
                    For i As Integer = 0 To dtSsiInfo.Rows.Count - 1
                        strVisit.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                        strVisit.AppendLine("<div class='W40 FLM10'>")
                        strVisit.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                        ' VB's IIf evaluates both branches, so HtmlField runs even when the column
                        ' is DBNull. It returns an empty string in that case rather than failing.
                        ' The heading below is only written when the value cell was built.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SRC_DESC")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SRC_DESC")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Surgical Procedure</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        ' The procedure date is rendered via CStr inside HtmlField, so a DateTime
                        ' value takes the current culture's default format. Any time part is shown
                        ' only when it is not midnight.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SID_PDDATE")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SID_PDDATE")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Date of Procedure</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        Dim evedetails As String = String.Empty
                        ' Event codes are compared exactly: S, D and O map to Superficial, Deep
                        ' and Organ. Any other value, including DBNull (whose ToString is empty)
                        ' or a lowercase letter, leaves evedetails empty, and the whole Event
                        ' Details section is omitted.
                        If dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_EVENT").ToString() = "S" Then
                            evedetails = "Superficial"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_EVENT").ToString() = "D" Then
                            evedetails = "Deep"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_EVENT").ToString() = "O" Then
                            evedetails = "Organ"
                        Else
                            evedetails = String.Empty
                        End If
                        If evedetails <> String.Empty Then
                            ' Builds a two-column label/value row. The check that follows wraps it
                            ' in an inner table under its own heading. The same pattern repeats
                            ' for Detected, Type of Surgery, Prosthetic Implant and Multiple
                            ' procedures.
                            strDynamic = strDynamic & "<tr><td>Event Details:</td><td><b>" & evedetails & "</b></td></tr>"
                        End If
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='Subtitle'>Event Details</td></tr>")
                            strVisit.AppendLine("<tr><td style='padding-top:5px;color:#000000;'><table>" & strDynamic & "</table></td></tr>")
                        End If
                        strDynamic = String.Empty
                        ' Each symptom flag counts only when its column is exactly "Y"; "N",
                        ' DBNull or any other text adds nothing. Labels are appended in this fixed
                        ' order, each with a trailing comma, so a row with pain and fever gives
                        ' "Pain or tenderness,Fever,".
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_DRAINAGE").ToString() = "Y", "Purulent Drainage,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PAIN").ToString() = "Y", "Pain or tenderness,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_LOCALIZED").ToString() = "Y", "Localized Swelling/Induration,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_REDNESS").ToString() = "Y", "Redness,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_FEVER").ToString() = "Y", "Fever,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_INCISION").ToString() = "Y", "Incision deliberately opened by surgeon/gaping,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_WOUND").ToString() = "Y", "Wound spontaneously dehisces,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ABSCESS").ToString() = "Y", "Abscess,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_HEPOTHERMIA").ToString() = "Y", "Hepothermia,", "")
                        ' Emits the Signs & Symptoms sub-block only when at least one flag was
                        ' "Y".
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strVisit.AppendLine("<div class='W40 FLM10'>")
                            strVisit.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            strVisit.AppendLine("<tr><td class='Subtitle'>Specific Criteria Used</td></tr>")
                            strVisit.AppendLine("<tr><td class='SubHeadStyle'>Signs & Symptoms:</td></tr>")
                            ' Removes the last character, which is always the trailing comma of
                            ' the last label appended. For example, "Redness,Fever," (14
                            ' characters) becomes Substring(0, 13) = "Redness,Fever". Length is at
                            ' least 1 here because of the non-empty check above.
                            strVisit.AppendLine("<tr><td style='white-space: pre;padding-top:5px;color:#000000;' >" & strDynamic.Substring(0, strDynamic.Length - 1) & "</td></tr>")
                            strVisit.AppendLine("</table>")
                            strVisit.AppendLine("</div>")
                            strVisit.AppendLine("</div>")
                        End If
                        strDynamic = String.Empty
                        ' Laboratory flags follow the same exact-"Y" rule and comma-join as the
                        ' symptoms. Each label is a fixed string, so no encoding is needed.
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_POSITIVECULTURE").ToString() = "Y", "Positive culture,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_POSITIVEBLOOD").ToString() = "Y", "Positive blood culture,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_BLOODCULTURENOTDONE").ToString() = "Y", "Blood culture not done,", "")
                        strDynamic = strDynamic & IIf(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ORGANISMSNOTDETECT").ToString() = "Y", "No organisms detected in blood,", "")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strVisit.AppendLine("<div class='W40 FLM10'>")
                            strVisit.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            strVisit.AppendLine("<tr><td class='Subtitle'>Laboratory</td></tr>")
                            ' Same trailing-comma trim as the symptoms line: "Positive
                            ' culture,Abscess," style lists lose only their final comma.
                            strVisit.AppendLine("<tr><td style='white-space: pre;padding-top:5px;color:#000000;' >" & strDynamic.Substring(0, strDynamic.Length - 1) & "</td></tr>")
                            strVisit.AppendLine("</table>")
                            strVisit.AppendLine("</div>")
                            strVisit.AppendLine("</div>")
                        End If
                        strDynamic = String.Empty
                        Dim detectdetails As String = String.Empty
                        ' Detection codes A, P and R map to During Admission, Post-Discharge and
                        ' Re-Admission. Any other value hides the Detected section entirely.
                        If dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_DETECT").ToString() = "A" Then
                            detectdetails = "During Admission"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_DETECT").ToString() = "P" Then
                            detectdetails = "Post-Discharge"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_DETECT").ToString() = "R" Then
                            detectdetails = "Re-Admission"
                        Else
                            detectdetails = String.Empty
                        End If
                        If detectdetails <> String.Empty Then
                            strDynamic = strDynamic & "<tr><td>Detected:</td><td><b>" & detectdetails & "</b></td></tr>"
                        End If
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='Subtitle'>Detected</td></tr>")
                            strVisit.AppendLine("<tr><td style='padding-top:5px;color:#000000;'><table>" & strDynamic & "</table></td></tr>")
                        End If
                        ' This heading is written for every record unconditionally, even if none
                        ' of the fields after it has a value.
                        strVisit.AppendLine("<tr><td class='SubHeadStyle'>Other Related Information:</td></tr>")
                        strDynamic = String.Empty
                        Dim surgerydetails As String = String.Empty
                        ' Only E and G are recognised; G is shown as Emergency. Anything else
                        ' suppresses the Type of Surgery section.
                        If dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYTYPE").ToString() = "E" Then
                            surgerydetails = "Elective"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYTYPE").ToString() = "G" Then
                            surgerydetails = "Emergency"
                        Else
                            surgerydetails = String.Empty
                        End If
                        If surgerydetails <> String.Empty Then
                            strDynamic = strDynamic & "<tr><td>Type of Surgery:</td><td><b>" & surgerydetails & "</b></td></tr>"
                        End If
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='Subtitle'>Type of Surgery</td></tr>")
                            strVisit.AppendLine("<tr><td style='padding-top:5px;color:#000000;'><table>" & strDynamic & "</table></td></tr>")
                        End If
                        strDynamic = String.Empty
                        ' Free-text fields from here on share one pattern. A DBNull column
                        ' produces no heading and no cell. A non-null value is encoded by
                        ' HtmlField and shown in a pre-formatted cell, so line breaks entered in
                        ' the text are kept on print.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYDURATION")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYDURATION")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Duration of Surgery</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_REDO")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_REDO")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Whether Redo</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty

                        Dim prosdetails As String = String.Empty
                        ' Only Y and N are shown, as Yes and No. Any other value, including
                        ' DBNull, leaves the Prosthetic Implant section out.
                        If dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PROSTHETICIMPLANT").ToString() = "Y" Then
                            prosdetails = "Yes"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PROSTHETICIMPLANT").ToString() = "N" Then
                            prosdetails = "No"
                        Else
                            prosdetails = String.Empty
                        End If
                        If prosdetails <> String.Empty Then
                            strDynamic = strDynamic & "<tr><td>Prosthetic Implant:</td><td><b>" & prosdetails & "</b></td></tr>"
                        End If
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='Subtitle'>Prosthetic Implant</td></tr>")
                            strVisit.AppendLine("<tr><td style='padding-top:5px;color:#000000;'><table>" & strDynamic & "</table></td></tr>")
                        End If
                        strDynamic = String.Empty

                        Dim procdetails As String = String.Empty
                        ' Same Y/N mapping as the prosthetic implant field; unrecognised values
                        ' hide the section.
                        If dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_MULTIPROCEDURES").ToString() = "Y" Then
                            procdetails = "Yes"
                        ElseIf dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_MULTIPROCEDURES").ToString() = "N" Then
                            procdetails = "No"
                        Else
                            procdetails = String.Empty
                        End If
                        If procdetails <> String.Empty Then
                            strDynamic = strDynamic & "<tr><td>Multiple surgical procedures through same incision:</td><td><b>" & procdetails & "</b></td></tr>"
                        End If
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='Subtitle'>Multiple surgical procedures through same incision</td></tr>")
                            strVisit.AppendLine("<tr><td style='padding-top:5px;color:#000000;'><table>" & strDynamic & "</table></td></tr>")
                        End If
                        strDynamic = String.Empty
                        ' The Risk Factor sub-heading is written only when the DM column is
                        ' non-null. If DM is DBNull, the following risk items (Glycosylated Hb,
                        ' Obesity, Anemia and so on) still appear under their own titles, but
                        ' without that sub-heading.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_RISKFACTORDM")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_RISKFACTORDM")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td class='SubHeadStyle'>Risk Factor:</td></tr>")
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Risk Factor: DM</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_GLYCOSYLATEDHB")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_GLYCOSYLATEDHB")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Glycosylated Hb</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_OBESITY")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_OBESITY")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Obesity</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANEMIA")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANEMIA")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Anemia</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_CONCURRENTINFECT")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_CONCURRENTINFECT")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Any Concurrent Infection</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PREOPERATIVESTAY")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PREOPERATIVESTAY")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Long pre-operative stay</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_HAIRREMOVAL")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_HAIRREMOVAL")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Hair Removal: Clipping/Shaving</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYROUTINE")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGERYROUTINE")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Surgery done during routine hours/after 5 pm</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_OBSTETRICS")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_OBSTETRICS")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Booked/Unbooked (OBSTETRICS)</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANTIPROPHYLAXIS")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANTIPROPHYLAXIS")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Antibiotic prophylaxis: Antibiotic given</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PROPHYLAXISTIMING")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PROPHYLAXISTIMING")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Timing of prophylaxis</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        ' The team name fields and the onset date use the SubHeadStyle class, so
                        ' they print as section headings rather than as the Subtitle items used
                        ' for the risk factors.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGICALDOCTEAM")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGICALDOCTEAM")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Names of surgical doctors team</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGICALNURSETEAM")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_SURGICALNURSETEAM")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Names of surgical nurses team</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANAESTHESIATEAM")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANAESTHESIATEAM")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Names of anaesthesia team</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        ' The onset date goes through the same CStr conversion as the procedure
                        ' date, so the two print in the same format.
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SID_ONSETDATE")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SID_ONSETDATE")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='SubHeadStyle'>Date of onset of symptoms</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PATIENTHISTORY")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PATIENTHISTORY")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>History of the patient</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANTIBIOGRAM")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_ANTIBIOGRAM")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Antibiogram [Received during the hospital stay]</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_READMISSION")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_READMISSION")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Any Re-admission [Yes/No]</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        strDynamic = String.Empty
                        strDynamic = IIf(IsDBNull(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PATIENTOUTCOME")), "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HtmlField(dtSsiInfo.AsEnumerable().ElementAtOrDefault(i).Item("SIC_PATIENTOUTCOME")) & "</td></tr>")
                        If strDynamic <> String.Empty Then
                            strVisit.AppendLine("<tr><td  class='Subtitle'>Patient outcome</td></tr>")
                            strVisit.AppendLine(strDynamic)
                        End If
                        ' Closes the table and the two divs opened at the top of this record,
                        ' keeping each record's markup balanced before the next iteration starts.
                        strVisit.AppendLine("</table>")
                        strVisit.AppendLine("</div>")
                        strVisit.AppendLine("</div>")
                    Next
                End If
            Else
                ' Shown only for an empty ReqNo, regardless of how many rows the lookup returned.
                strVisit.AppendLine("<div id='divNoData' class='NoData'><b>There is no data available.</b></div>")
            End If
            ' [Details] is replaced last, after the patient, hospital and doctor substitutions.
            ' Text inside the generated record markup is therefore never scanned for those earlier
            ' placeholders.
            strHTML = strHTML.Replace("[Details]", strVisit.ToString())
            strVisit.Clear()
            ' Reached only when every earlier step succeeded. An exception anywhere above skips
            ' this assignment.
            PrintAreaDiv.InnerHtml = strHTML
        Catch ex As Exception
            ' Logs the method name, the exception message and the raw request URL, then swallows
            ' the exception. The page still renders, but PrintAreaDiv keeps its previous content.
            gen.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing and DBNull both return an empty string before CStr is reached. CStr on DBNull.Value
    ''' would throw, and every IIf caller evaluates this function even for DBNull columns. Other
    ''' values are converted with CStr and HTML-encoded, so a note such as "&lt;5 days" is written
    ''' as "&amp;lt;5 days" and cannot inject markup into the InnerHtml output.
    ''' </summary>
    Private Function HtmlField(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return String.Empty
        End If
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function

#End Region


End Class
