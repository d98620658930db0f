Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the printable unusual incident report for the record identified by slno. It reads an
    ''' HTML template from disk, fills its bracketed placeholders from the first row returned by
    ''' UnusualIncidentBLL.LoadReports, and places the finished markup in PrintAreaDiv. Any
    ''' exception is logged and reported to the client as plain text instead of the report.
    ''' </summary>
    Private Sub LoadUnusualIncidentReport(ByVal slno As String)
        Dim objUnusual As Cylaza.Mediware.CAS.Domain.HospitalBLL = New Cylaza.Mediware.CAS.Domain.HospitalBLL
        Dim _dtHospitalTable As DataTable = New DataTable
        Dim strHtmlString As String = ""
        Dim htmltext As String
        Dim _UnusualincidentBLL As Cylaza.Mediware.CAS.Domain.UnusualIncidentBLL
        Dim _SettingsBLL As Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim strBuildString As New Text.StringBuilder()
        Dim strMemberCode As String
        Dim strMemberDesc As String
        Dim strServiceName As String
        Dim _Datatable As DataTable
        Dim intCount As Integer = 0
        Dim strhtml As String = ""

        ' The single GenFunction instance is used for the hospital header, for date formatting and
        ' for the client script, so it must be created before the Try block uses it.
        Dim _GenFunction As GenFunction = New GenFunction
        Try
            ' spTitle is emptied so that no title text appears above the printed area; the report
            ' heading comes from the template's [Heading] placeholder instead.
            spTitle.InnerText = ""
            ' Templates live in the html folder under the application root, so the physical path
            ' is built from Server.MapPath("~"), not from the page's own folder.
            Dim strMainPath As String = Server.MapPath("~") & "\html\"
            Dim file As New System.IO.FileInfo(strMainPath & "UnusualIncident.html")

            Dim objStream As System.IO.StreamReader
            objStream = file.OpenText()
            ' The whole template is HTML-decoded before any placeholder is replaced, so entities
            ' written in the template become literal characters. Values that are HTML-encoded
            ' further down are inserted after this step and are therefore never decoded again.
            strHtmlString = Server.HtmlDecode(objStream.ReadToEnd())

            objStream.Close()


            ' The template string is handed to HospitalInformation before the report-specific
            ' placeholders below are filled.
            _GenFunction.HospitalInformation(strHtmlString, "")


            strHtmlString = strHtmlString.Replace("[Heading]", "UNUSUAL INCIDENT REPORT")
            strHtmlString = strHtmlString.Replace("[Subtitle]", "(As Per  Hospital Records)")
            _UnusualincidentBLL = New Cylaza.Mediware.CAS.Domain.UnusualIncidentBLL
            ' LoadReports is called with slno exactly as received.
            _Datatable = _UnusualincidentBLL.LoadReports(slno)
            ' Only row 0 is read, so any extra rows for the same slno are ignored. When no row
            ' comes back, every report placeholder from [DOINC] to [COMMENTS] stays in the output
            ' as literal bracketed text, and only [PrintDate] is replaced.
            If _Datatable.Rows.Count > 0 Then
                ' One column feeds two placeholders: UID_DATEOFINCI is formatted once with a
                ' day/month/year pattern for the date and once with a 24-hour HH:mm:ss pattern for
                ' the time. The report date below follows the same pattern with UID_DATEOFREPORT.
                strHtmlString = strHtmlString.Replace("[DOINC]", _GenFunction.GetDateString(_Datatable.Rows(0).Item("UID_DATEOFINCI"), "dd/MM/yyyy"))
                strHtmlString = strHtmlString.Replace("[TIMEOFINCE]", _GenFunction.GetDateString(_Datatable.Rows(0).Item("UID_DATEOFINCI"), "HH:mm:ss"))
                strHtmlString = strHtmlString.Replace("[DOREP]", _GenFunction.GetDateString(_Datatable.Rows(0).Item("UID_DATEOFREPORT"), "dd/MM/yyyy"))
                strHtmlString = strHtmlString.Replace("[TIMEOFREPO]", _GenFunction.GetDateString(_Datatable.Rows(0).Item("UID_DATEOFREPORT"), "HH:mm:ss"))
                ' Each free-text column follows the same rule: DBNull blanks its placeholder, and
                ' any other value is converted to a string and HTML-encoded so that characters
                ' such as < or & in the entered text display literally instead of becoming markup.
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_INCIDESC")) Then
                    strHtmlString = strHtmlString.Replace("[Des]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_INCIDESC"))))
                Else
                    strHtmlString = strHtmlString.Replace("[Des]", "")
                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_INCIIMMREMACTTAKEN")) Then
                    strHtmlString = strHtmlString.Replace("[TAKEN]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_INCIIMMREMACTTAKEN"))))
                Else
                    strHtmlString = strHtmlString.Replace("[TAKEN]", "")
                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("Hsdoc")) Then
                    strHtmlString = strHtmlString.Replace("[DOC]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("Hsdoc"))))
                Else
                    strHtmlString = strHtmlString.Replace("[DOC]", "")
                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("Registrar")) Then
                    strHtmlString = strHtmlString.Replace("[REG]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("Registrar"))))
                Else
                    strHtmlString = strHtmlString.Replace("[REG]", "")
                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("Physician")) Then
                    strHtmlString = strHtmlString.Replace("[PHY]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("Physician"))))
                Else
                    strHtmlString = strHtmlString.Replace("[PHY]", "")


                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRACTIONAPP")) Then
                    strHtmlString = strHtmlString.Replace("[APPRO]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRACTIONAPP"))))
                Else
                    strHtmlString = strHtmlString.Replace("[APPRO]", "")

                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRCAUSEINCI")) Then
                    strHtmlString = strHtmlString.Replace("[CAUSE]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRCAUSEINCI"))))
                Else
                    strHtmlString = strHtmlString.Replace("[CAUSE]", "")

                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRINCIREPEATED")) Then
                    strHtmlString = strHtmlString.Replace("[REPEATED]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRINCIREPEATED"))))
                Else
                    strHtmlString = strHtmlString.Replace("[REPEATED]", "")

                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRINDRESPOSIBLE")) Then
                    strHtmlString = strHtmlString.Replace("[RESPONSIBLE]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRINDRESPOSIBLE"))))
                Else
                    strHtmlString = strHtmlString.Replace("[RESPONSIBLE]", "")

                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRFURCOMMENTS")) Then
                    strHtmlString = strHtmlString.Replace("[FURTHER]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRFURCOMMENTS"))))
                Else
                    strHtmlString = strHtmlString.Replace("[FURTHER]", "")

                End If
                If Not IsDBNull(_Datatable.Rows(0).Item("UIC_SRNUREDUCOMMENTS")) Then
                    strHtmlString = strHtmlString.Replace("[COMMENTS]", Server.HtmlEncode(Convert.ToString(_Datatable.Rows(0).Item("UIC_SRNUREDUCOMMENTS"))))
                Else
                    strHtmlString = strHtmlString.Replace("[COMMENTS]", "")

                End If
            End If
            ' The print stamp uses the invariant culture with a 12-hour clock and an AM/PM marker.
            ' For example, 14:05:09 is printed as 02:05:09 PM, whatever the server's regional
            ' settings are.
            strHtmlString = strHtmlString.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' A jQuery call is registered to hide the element divsecClose on the client when the
            ' print preview renders.
            _GenFunction.RunScript(Me, "$('#divsecClose').hide();", True)
            ' InnerHtml takes the string as raw markup, so only the fields encoded above are
            ' escaped. The template and the formatted dates are emitted exactly as they are.
            PrintAreaDiv.InnerHtml = strHtmlString

        Catch ex As Exception
            ' A fresh GenFunction is created for logging because the one in the Try block may be
            ' the cause of the failure.
            Dim _objGenFunction As New GenFunction
            ' The log entry combines the current method name, the exception message and the raw
            ' request URL, and passes the exception itself along with two empty strings.
            _objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Only a short text message is written to the response. PrintAreaDiv keeps whatever
            ' content it had before the failure.
            Response.Write("Failed to Load LoadIncdentreport")
        End Try
    End Sub

    ' Load Microbiology Requests 
    Private Sub LoadMicrobiologyRequests()
        ' Builds the microbiology laboratory request print. The patient's requested specimens are
        ' read using query-string keys; a header table, a numbered direct smear and culture table
        ' and a lettered special specimens table are then rendered into the [DETAILS] placeholder,
        ' and the requesting doctor's details are added last.
        Dim _MicroBiologyBLL As New Cylaza.Mediware.CAS.Domain.MicroBiologyBLL
        Dim _DtSpecimens As New DataTable
        Dim strHtmlString As String = ""
        Dim _PatientBLL As Cylaza.Mediware.CAS.Domain.PatientBLL = New Cylaza.Mediware.CAS.Domain.PatientBLL
        Dim strBuildString As New Text.StringBuilder()
        Dim _DtIPPatientInfo As DataTable
        Dim _GenFunction As GenFunction
        Dim _HospitalBLL As Cylaza.Mediware.CAS.Domain.HospitalBLL
        Dim _InPatientBLL As Cylaza.Mediware.CAS.Domain.InPatientBLL
        Dim _DtDoctor As DataTable
        Dim strDocCode As String = ""
        Dim _DtDocDetails As DataTable = New DataTable
        Dim strContent1 As String = ""
        Dim strhtml As String = ""
        Dim _DoctorBLL As Cylaza.Mediware.CAS.Domain.DoctorBLL
        Dim _CareDeskBLL As Cylaza.Mediware.CAS.Domain.CareDeskBLL
        Dim strCondition As String
        Try


            Dim strMainPath As String = Server.MapPath("~") & "\html\"
            ' This method uses the shared LabTestRequests.html template, and the [Head]
            ' replacement below turns it into the microbiology variant.
            Dim file As New System.IO.FileInfo(strMainPath & "LabTestRequests.html")
            Dim objStream As System.IO.StreamReader
            objStream = file.OpenText()
            strHtmlString = Server.HtmlDecode(objStream.ReadToEnd())
            objStream.Close()
            strHtmlString = strHtmlString.Replace("[Head]", "MICROBIOLOGY LABORATORY")
            _GenFunction = New GenFunction
            ' [Head] is set before HospitalInformation receives the template, following the same
            ' order as the incident report.
            _GenFunction.HospitalInformation(strHtmlString, "")
            Dim strPatienttext As String = ""
            ' GenerateIpPatientInfo is called with an empty string, and its returned markup
            ' replaces the [tableIPPatientInfo] placeholder.
            strPatienttext = GenerateIpPatientInfo("")
            strHtmlString = strHtmlString.Replace("[tableIPPatientInfo]", strPatienttext)
            ' [Clinical] is blanked because the clinical notes are rendered inside the request
            ' header table built below.
            strHtmlString = strHtmlString.Replace("[Clinical]", "")
            Dim _Datatable As New DataTable
            ' The patient's specimen rows are selected by the pdcode, ptno, ipno and Prslno query
            ' values. A missing key arrives as Nothing from Request.QueryString and is passed on
            ' unchanged.
            _DtSpecimens = _MicroBiologyBLL.GetSpecimens(Request.QueryString("pdcode"), Request.QueryString("ptno"), Request.QueryString("ipno"), Request.QueryString("Prslno"), "")
            _Datatable = _MicroBiologyBLL.GetMicroBiologySpecimens()

            Dim ReqDate As String = ""
            Dim RequestType As String = ""
            Dim strClinicalNotes As String = ""
            Dim stranti As String = ""
            If _DtSpecimens IsNot Nothing Then
                If _DtSpecimens.Rows.Count > 0 Then
                    ' Request type, clinical notes, antibiotics and request date are taken from
                    ' the first specimen row only. Each stays an empty string when that row holds
                    ' DBNull or when no rows exist.
                    Dim dr As DataRow = _DtSpecimens.Rows(0)
                    If Not IsDBNull(dr.Item("PMC_REQTYPE")) Then
                        RequestType = dr.Item("PMC_REQTYPE")

                    End If
                    If Not IsDBNull(dr.Item("PMC_CLINICALNOTES")) Then
                        strClinicalNotes = dr.Item("PMC_CLINICALNOTES")

                    End If
                    If Not IsDBNull(dr.Item("PMC_ANTIBIOTIC")) Then
                        stranti = dr.Item("PMC_ANTIBIOTIC")

                    End If
                    If Not IsDBNull(dr.Item("PMD_REQDATE")) Then
                        ' The request date uses a 12-hour pattern with AM/PM and no seconds,
                        ' unlike the 24-hour times in the incident report.
                        ReqDate = _GenFunction.GetDateString(dr.Item("PMD_REQDATE"), "dd/MM/yyyy hh:mm tt")
                    End If

                End If
            End If
            strBuildString.AppendLine(" <table  style='margin-top: 15px;border: 1px solid #000000;color: black;height: 35px;width: 100%;' class='' cellspacing='0' cellpadding='5'>")
            strBuildString.AppendLine("<tr style='height: 30px;'><td style='width: 7%;border-bottom: 1px solid;'>Requested Date:</td>")
            strBuildString.AppendLine("<td style='width: 8%;border-right: 1px solid;border-bottom: 1px solid;'>" & ReqDate & "</td>")
            strBuildString.AppendLine("<td style='width: 7%;border-bottom: 1px solid;'>Requested Type:</td><td style='width: 15%;border-right: 1px solid;border-bottom: 1px solid;'>")
            ' The three known codes R, U and E each tick exactly one of the ROUTINE, URGENT and
            ' EMERGENCY images. For any other value, including an empty one, no checkbox images
            ' are written.
            If RequestType = "R" Then
                strBuildString.AppendLine("<img src='../img/Ticked.png' style='height: 16px;' border='0'/>ROUTINE<img src='../img/Unticked.png' style='height: 16px;margin-left: 15px;' border='0'/>URGENT<img src='../img/Unticked.png' style='height: 16px;margin-left: 15px;' border='0'/>EMERGENCY</td>")
            ElseIf RequestType = "U" Then
                strBuildString.AppendLine("<img src='../img/Unticked.png' style='height: 16px;' border='0'/>ROUTINE<img src='../img/Ticked.png' style='height: 16px;margin-left: 15px;' border='0'/>URGENT<img src='../img/Unticked.png' style='height: 16px;margin-left: 15px;' border='0'/>EMERGENCY</td>")
            ElseIf RequestType = "E" Then
                strBuildString.AppendLine("<img src='../img/Unticked.png' style='height: 16px;' border='0'/>ROUTINE<img src='../img/Unticked.png' style='height: 16px;margin-left: 15px;' border='0'/>URGENT<img src='../img/Ticked.png' style='height: 16px;margin-left: 15px;' border='0'/>EMERGENCY</td>")
            End If
            strBuildString.AppendLine("<td style='width: 7%;border-bottom: 1px solid;'>ANTIBIOTICS USED:</td>")
            ' Antibiotics and clinical notes are HTML-encoded because they are free text. ReqDate
            ' is inserted as formatted.
            strBuildString.AppendLine("<td style='width: 20%;border-bottom: 1px solid;'>" & Server.HtmlEncode(stranti) & "</td></tr>")
            strBuildString.AppendLine("<tr style='height: 30px;'><td>CLINICAL NOTES:</td><td colspan='5'>" & Server.HtmlEncode(strClinicalNotes) & "</td></tr>")
            strBuildString.AppendLine("</table>")
            ' Both tables are fetched again with the same arguments. The two section blocks below
            ' use these copies, and the special specimens block relies on _DtSpecimens from this
            ' call.
            _Datatable = _MicroBiologyBLL.GetMicroBiologySpecimens()
            _DtSpecimens = _MicroBiologyBLL.GetSpecimens(Request.QueryString("pdcode"), Request.QueryString("ptno"), Request.QueryString("ipno"), Request.QueryString("Prslno"), "")
            ' The smear and culture section is emitted only when both the master specimen list and
            ' the patient's specimen rows are non-empty.
            If _Datatable IsNot Nothing AndAlso _Datatable.Rows.Count > 0 And _DtSpecimens IsNot Nothing AndAlso _DtSpecimens.Rows.Count > 0 Then
                Dim prevtype As String = ""
                Dim desc As String = ""
                Dim intcountVal As Integer = 0
                strBuildString.Append("<div id='DivTemplate' style='margin-top: 15px;' align='left'><h4 class='PrintSubTitle' style='width: 25%'><span style='color:red;'>*</span> FOR DIRECT SMEAR & CULTURE</h4> </div>")
                strBuildString.Append("<table style='width: 84%;margin-bottom:10px;margin-left: 8%;margin-top: 15px;table-layout: fixed;border: 1px solid;' id='tblTemplates' border='0' cellspacing='0' cellpadding='2' class='TableData FS11 TableDataHover'>")
                strBuildString.Append("<thead>")
                strBuildString.Append("<tr class='' style='color:#fff;background-color: #999494;padding: 5px;font-size: 14px;'>")
                strBuildString.Append("<th style='width: 4%; height: 18px;' nowrap='nowrap'>SI#</th>")
                strBuildString.Append("<th style='width: 20%; height: 18px;' align='left'>Description</th>")
                strBuildString.Append("<th style='width: 25%; height: 18px;' align='left'>Remark</th>")
                strBuildString.Append("</tr>")
                strBuildString.Append("</thead>")
                strBuildString.Append("<tbody style='width: 100%'>")
                For Each dr1 As DataRow In _Datatable.Rows
                    ' A master specimen row is listed only if the patient has a specimen row whose
                    ' PMN_SLNO equals its SLNO_SPECIMENS. The value is concatenated into a
                    ' DataTable.Select filter, so it is compared unquoted.
                    If _DtSpecimens IsNot Nothing AndAlso _DtSpecimens.Rows.Count > 0 AndAlso _DtSpecimens.Select("PMN_SLNO=" & dr1("SLNO_SPECIMENS")).Count > 0 Then
                        If Not IsDBNull(dr1("DESCRIPTION")) Then
                            desc = dr1("DESCRIPTION")
                        Else
                            desc = ""
                        End If
                        ' If several specimen rows match, only the first one supplies the remark.
                        Dim dr2 As DataRow() = _DtSpecimens.Select("PMN_SLNO=" & dr1("SLNO_SPECIMENS"))
                        strBuildString.Append("<tr class='TableData'>")
                        strBuildString.Append("<td nowrap style='text-align: center;'>")

                        ' The serial number advances only when type differs from the previous
                        ' listed row, so consecutive rows of one type share a single number shown
                        ' on the first of them. For types A, A, B the first column reads 1, blank,
                        ' 2. This grouping depends on the master list already being ordered by
                        ' type.
                        If Not prevtype = dr1("type") Then
                            intcountVal = intcountVal + 1
                            strBuildString.Append("" & intcountVal & " </td>")
                        Else
                            strBuildString.Append("</td>")
                        End If
                        strBuildString.Append("<td style='word-wrap:break-word;' align='left'> ")
                        strBuildString.Append("" & desc & "</td>")
                        ' Convert.ToString turns a DBNull remark into an empty string, and the
                        ' remark is encoded because it is user-entered text.
                        strBuildString.Append("<td nowrap style='text-align: left;border-right: 1px solid;white-space: initial;' > " & Server.HtmlEncode(Convert.ToString(dr2(0).Item("PMC_REMARKS"))) & "</td></tr>")
                        ' prevtype is updated only for rows that were actually listed, so skipped
                        ' master rows do not affect the numbering.
                        prevtype = dr1("type")
                    End If
                Next
                strBuildString.Append("</tbody>")

                strBuildString.Append("</table>")

                strBuildString.Append("</div >")
            End If


            ' The special specimens list is matched against the same patient rows, this time
            ' through SLNO_SPECIAL.
            _Datatable = _MicroBiologyBLL.GetMicroBiologySpecialSpecimens()
            If _Datatable IsNot Nothing AndAlso _Datatable.Rows.Count > 0 And _DtSpecimens IsNot Nothing AndAlso _DtSpecimens.Rows.Count > 0 Then
                Dim prevtype As String = ""
                Dim desc As String = ""
                Dim intcountVal As Integer = 0
                Dim strhead As String = ""
                Dim intSplcount As Integer = 1
                For Each dr1 As DataRow In _Datatable.Rows
                    If _DtSpecimens IsNot Nothing AndAlso _DtSpecimens.Rows.Count > 0 AndAlso _DtSpecimens.Select("PMN_SLNO=" & dr1("SLNO_SPECIAL")).Count > 0 Then
                        ' strhead makes the section heading and table header appear once, just
                        ' before the first matching special specimen, so no heading is printed
                        ' when nothing matches.
                        If strhead = "" Then
                            strBuildString.Append("<div id='DivTemplate' style='margin: 2%;' align='left'><h4 class='PrintSubTitle' style='width: 20%;margin-top: 15px;'><span style='color:red;'>*</span> SPECIAL SPECIMENS </h4> </div>")
                            strBuildString.Append("<table style='    border: 1px solid;width: 80%;margin-bottom:10px;margin-left: 10%;margin-top: 15px;table-layout: fixed;' id='tblTemplates' border='0' cellspacing='0' cellpadding='2' class='TableData FS11 TableDataHover'>")
                            strBuildString.Append("<thead>")
                            strBuildString.Append("<tr class='' style='color:#fff;background-color: #999494;padding: 5px;font-size: 14px;' >")
                            strBuildString.Append("<th style='width: 10%; height: 18px;' nowrap='nowrap'></th>")
                            strBuildString.Append("<th style='width: 4%; height: 18px;' nowrap='nowrap'>SI#</th>")
                            strBuildString.Append("<th style='width: 20%; height: 18px;' align='left'>Description</th>")
                            strBuildString.Append("<th style='width: 25%; height: 18px;' align='left'>Remark</th>")
                            strBuildString.Append("</tr>")
                            strBuildString.Append("</thead>")
                            strBuildString.Append("<tbody>")
                            strhead = "Y"
                        End If

                        If Not IsDBNull(dr1("DESCRIPTION")) Then
                            desc = dr1("DESCRIPTION")
                        Else
                            desc = ""
                        End If
                        Dim dr2 As DataRow() = _DtSpecimens.Select("PMN_SLNO=" & dr1("SLNO_SPECIAL"))
                        strBuildString.Append("<tr class='TableData'>")

                        ' On a change of type, the label restarts at character code 65 ("A") and
                        ' the type name is printed in the first column. Later rows of the same
                        ' type advance the code. For types X, X, Y the rows read X/A, blank/B,
                        ' Y/A.
                        If Not prevtype = dr1("type") Then
                            intcountVal = 65
                            strBuildString.Append("<td><h4 class='' style='font-weight: bold;font-size: 12px;'>&nbsp;&nbsp;" & dr1("type") & "</h4>  </td>")
                        Else
                            strBuildString.Append("<td></td>")
                            intcountVal = intcountVal + 1
                        End If
                        ' Chr converts the running code to its letter, so 65 becomes A and 66
                        ' becomes B.
                        strBuildString.Append("<td nowrap style='width: 22px; text-align: center;'>" & Chr(intcountVal) & "</td>")
                        strBuildString.Append("<td style='width: 215px; word-wrap:break-word;' align='left'> ")
                        strBuildString.Append("" & desc & "</td>")
                        strBuildString.Append("<td nowrap style='width: 39px; text-align: left;' > " & Server.HtmlEncode(Convert.ToString(dr2(0).Item("PMC_REMARKS"))) & "</td>")
                        prevtype = dr1("type")
                    End If

                Next
                strBuildString.Append("</tbody>")
                strBuildString.Append("</table>")
                strBuildString.Append("</div >")
            End If
            ' Both specimen sections and the header table are combined into one block that
            ' replaces [DETAILS].
            strHtmlString = strHtmlString.Replace("[DETAILS]", strBuildString.ToString())
            strHtmlString = strHtmlString.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The session user name is shown in proper case, so "WARD NURSE" prints as "Ward
            ' Nurse".
            strHtmlString = strHtmlString.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            _DoctorBLL = New Cylaza.Mediware.CAS.Domain.DoctorBLL
            _DtDocDetails = New DataTable
            ' The docode query value has its single quotes doubled before being embedded in the
            ' quoted filter, so AB'C becomes AB''C.
            _DtDocDetails = _DoctorBLL.GetDatatable(" A.DO_CODE='" & Replace(Request.QueryString("docode"), "'", "''") & "'", "", "", "")
            ' Doctor placeholders are filled only when a doctor row is found. Otherwise
            ' [DoctorName], [DocQualification] and [Speciality] remain as literal text in the
            ' print.
            If _DtDocDetails.Rows.Count > 0 Then
                If Not IsDBNull(_DtDocDetails.Rows(0).Item("DocName")) Then
                    ' Each doctor field is blanked when DBNull and HTML-encoded otherwise,
                    ' matching the treatment of the incident report fields.
                    strHtmlString = strHtmlString.Replace("[DoctorName]", Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(_DtDocDetails.Rows(0).Item("DocName")), _DtDocDetails.Rows(0).Item("DocName"), ""))))
                Else
                    strHtmlString = strHtmlString.Replace("[DoctorName]", "")
                End If
                If Not IsDBNull(_DtDocDetails.Rows(0).Item("DocQualification")) Then

                    strHtmlString = strHtmlString.Replace("[DocQualification]", Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(_DtDocDetails.Rows(0).Item("DocQualification")), _DtDocDetails.Rows(0).Item("DocQualification"), ""))))
                Else
                    strHtmlString = strHtmlString.Replace("[DocQualification]", "")

                End If
                If Not IsDBNull(_DtDocDetails.Rows(0).Item("DocSpeciality")) Then

                    strHtmlString = strHtmlString.Replace("[Speciality]", Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(_DtDocDetails.Rows(0).Item("DocSpeciality")), _DtDocDetails.Rows(0).Item("DocSpeciality"), ""))))
                Else
                    strHtmlString = strHtmlString.Replace("[Speciality]", "")
                End If
            End If
            ' The close control is hidden through the same client script as in the incident
            ' report, then the finished markup replaces the print area.
            _GenFunction.RunScript(Me, "$('#divsecClose').hide();", True)
            PrintAreaDiv.InnerHtml = strHtmlString
        Catch ex As Exception
            Dim _objGenFunction As New GenFunction
            ' Failures are logged in the same format as in LoadUnusualIncidentReport, with the
            ' method name, the message and the raw URL.
            _objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' As with the incident report, only a text notice reaches the client, and the print
            ' area is left untouched.
            Response.Write("Failed to Load LoadLabRequests")
        End Try
    End Sub
End Class
