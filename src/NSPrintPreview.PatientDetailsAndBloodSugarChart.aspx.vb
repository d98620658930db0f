' Builds the printable Blood Sugar Chart for an inpatient by loading an HTML template from the
' site's html folder, filling its bracketed placeholders and putting the result into PrintAreaDiv.
' LoadBloodSugarChart drives the work and, except when CallFrom is "PNS", calls PatientDetails to
' fill the patient and doctor fields. On the "PNS" path the template's patient and header blocks
' are hidden, and the page's own labels show the patient instead. The chart rows for one day come
' from NurseStationBLL and are rendered as an HTML table that replaces the [Details] placeholder.
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports System.Web.HttpServerUtility
Imports System.Reflection


Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page


#Region "Patients Details"

    ''' <summary>
    ''' Fills the patient placeholders from the first row returned for the PT_NO request value, then
    ''' the doctor placeholders when DoCode is given. The template text is passed ByRef, so the
    ''' caller's string holds every replacement. If no patient row is found, the patient
    ''' placeholders stay in the text untouched. String.Replace swaps every occurrence, so a
    ''' placeholder used twice in the template is filled in both places.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean

        Dim _PatientBLL As New PatientBLL
        Dim ds As New DataTable
        Dim _Criteria As New Criteria
        Dim _DoctorDto As New DoctorDto
        Dim _DoctorBLL As New DoctorBLL

        ' Only row 0 is read below, so if the lookup returns more than one row, the extra rows are
        ' ignored.
        ds = _PatientBLL.GetPatientById(Request.Item("PT_NO"), "", "", "", "")
        If ds.Rows.Count > 0 Then
            _FileData = _FileData.Replace("[PatientID]", HtmlText(ds.Rows(0).Item("PT_NO")))
            ' Any dot is stripped from the title and then ". " is added back, so the name always
            ' has exactly one dot after the title before proper-casing. For example, title "MR."
            ' and name "JOHN SMITH" give "MR. JOHN SMITH", which becomes "Mr. John Smith".
            _FileData = _FileData.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(ds.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") + ". " + ds.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)))
            ' The comma separator is added only when both address parts are present. Otherwise the
            ' two are joined directly, and a DBNull part's ToString adds nothing. For example, "12
            ' Main St" with a null second line gives "12 Main St".
            If Not IsDBNull(ds.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(ds.Rows(0).Item("PTC_LOADD2")) Then
                _FileData = _FileData.Replace("[Address1]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_LOADD1").ToString + "," + ds.Rows(0).Item("PTC_LOADD2").ToString))
            Else
                _FileData = _FileData.Replace("[Address1]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_LOADD1").ToString + ds.Rows(0).Item("PTC_LOADD2").ToString))
            End If
            If Not IsDBNull(ds.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(ds.Rows(0).Item("PTC_LOADD4")) Then
                _FileData = _FileData.Replace("[Address2]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_LOADD3").ToString + "," + ds.Rows(0).Item("PTC_LOADD4").ToString))
            Else
                _FileData = _FileData.Replace("[Address2]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_LOADD3").ToString + ds.Rows(0).Item("PTC_LOADD4").ToString))
            End If
            _FileData = _FileData.Replace("[Sex]", GetGender(ds.Rows(0).Item("PTC_SEX")))
            _FileData = _FileData.Replace("[Age]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PtAge").ToString))
            Dim strDate As String
            If IsDBNull(ds.Rows(0).Item("PTD_DOB")) Then
                strDate = ""
            Else
                ' Dates are written as dd/MM/yyyy with the invariant culture, so the output does
                ' not depend on the server's regional settings.
                strDate = CDate(ds.Rows(0).Item("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If
            _FileData = _FileData.Replace("[DOB]", strDate)
            _FileData = _FileData.Replace("[Home]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_LOPHONE").ToString))
            _FileData = _FileData.Replace("[Work]", HtmlText(ds.Rows(0).Item("PTC_WORKPHONE")))
            _FileData = _FileData.Replace("[Email]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_EMAIL").ToString))
            _FileData = _FileData.Replace("[Mobile]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_MOBILE").ToString))
            _FileData = _FileData.Replace("[Occupation]", HttpUtility.HtmlEncode(ds.Rows(0).Item("Occupation").ToString))
            _FileData = _FileData.Replace("[MStatus]", HttpUtility.HtmlEncode(ds.Rows(0).Item("MarritalStatus").ToString))
            _FileData = _FileData.Replace("[Religion]", HttpUtility.HtmlEncode(ds.Rows(0).Item("Religion").ToString))
            _FileData = _FileData.Replace("[Nationality]", HttpUtility.HtmlEncode(ds.Rows(0).Item("PTC_Nationality").ToString))
            _FileData = _FileData.Replace("[NextKin]", HttpUtility.HtmlEncode(ds.Rows(0).Item("NextOfKin").ToString))
            ' The ", " prefix is added only when both next of kin and relation have text, so the
            ' template reads "Name, Relation". When there is no kin name, the relation is shown on
            ' its own without a leading comma.
            If ds.Rows(0).Item("NextOfKin").ToString <> "" And ds.Rows(0).Item("KinRelation").ToString <> "" Then
                _FileData = _FileData.Replace("[Relation]", ", " + HttpUtility.HtmlEncode(ds.Rows(0).Item("KinRelation").ToString))
            Else
                _FileData = _FileData.Replace("[Relation]", HttpUtility.HtmlEncode(ds.Rows(0).Item("KinRelation").ToString))
            End If
            _FileData = _FileData.Replace("[SourceOfInromation]", HttpUtility.HtmlEncode(ds.Rows(0).Item("SourceOfInformation").ToString))
            ' A null registration date leaves the field blank.
            _FileData = _FileData.Replace("[RegDate]", IIf(IsDBNull(ds.Rows(0).Item("PTD_DATE")), "", CDate(ds.Rows(0).Item("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)))
            ' The print stamp uses a 12-hour clock with AM/PM, for example "05/03/2024 02:07:09
            ' PM".
            _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The printing user's name comes from the session and is proper-cased before encoding.
            _FileData = _FileData.Replace("[UserName]", HttpUtility.HtmlEncode(StrConv(Session("UserName"), VbStrConv.ProperCase)))
        End If


        ' Len of a missing request value is 0 in VB, so the doctor lookup is skipped when DoCode
        ' is absent or empty, and the doctor placeholders are left for the caller to handle.
        If Len(Request.Item("DoCode")) > 0 Then
            With _Criteria
                .Add("DoCode", "=", Request.Item("DoCode"), "")
            End With
            ' If no doctor matches, a new DoctorDto is used, so the placeholders get that object's
            ' default property values.
            _DoctorDto = If(_DoctorBLL.Retrieve(_Criteria).ElementAtOrDefault(0), New DoctorDto)
            _FileData = _FileData.Replace("[DoctorName]", HttpUtility.HtmlEncode(_DoctorDto.DocName))
            _FileData = _FileData.Replace("[DocQualification]", HttpUtility.HtmlEncode(_DoctorDto.DocQualification))
            _FileData = _FileData.Replace("[Speciality]", HttpUtility.HtmlEncode(_DoctorDto.Speciality))
            _FileData = _FileData.Replace("[Department]", "Department of " + HttpUtility.HtmlEncode(StrConv(_DoctorDto.DepartmentName, VbStrConv.ProperCase)))
        End If

        ' The result is always True, and the caller shown here does not read it.
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Loads the template, fills the header for the calling context, reads the chart for one date
    ''' and writes the finished HTML into PrintAreaDiv. The steps run in order on the same _FileData
    ''' string. Any exception is logged, and PrintAreaDiv is left unset because that assignment is
    ''' the last step in the Try block.
    ''' </summary>
    Private Function LoadBloodSugarChart()

        Dim _NurseStationBLL As New NurseStationBLL
        Dim _GenFunction As New GenFunction
        Dim ds As New DataTable
        Dim _FileData As String = ""
        Dim _StringBuilder As New StringBuilder()
        _StringBuilder.Append("")
        Dim _PatientBLL As New PatientBLL

        Try
            spTitle.InnerText = "Blood Sugar Chart"
            Dim _Path = String.Concat(Server.MapPath("~"), "\html\")
            Dim templateFile As New System.IO.FileInfo(String.Concat(_Path, "IntakeOuttakeSlip.html"))
            Dim objStreamReader1 As StreamReader
            objStreamReader1 = templateFile.OpenText
            ' The template text is HTML-decoded before use, so any entity-encoded markup in the
            ' file becomes literal markup before the placeholders are replaced.
            _FileData = Server.HtmlDecode(objStreamReader1.ReadToEnd)
            objStreamReader1.Close()

            ' Request.Item searches the query string, form, cookies and server variables, so
            ' CallFrom can arrive by any of them. Any value other than "PNS", including none,
            ' takes the full-header path.
            If Request.Item("CallFrom") <> "PNS" Then
                _GenFunction.HospitalInformation(_FileData, "")
                PatientDetails(_FileData)
            Else
                ' The "PNS" path swaps marker attributes for an inline display:none style, which
                ' hides the patient table, logo and print date in the printed output. It also
                ' blanks the hospital name, address and asterisk-wrapped patient ID.
                _FileData = _FileData.Replace("Data-pattblStyle", "style='display:none;'")
                _FileData = _FileData.Replace("[Hospital Name]", "")
                _FileData = _FileData.Replace("[HospitalAddress]", String.Empty)
                _FileData = _FileData.Replace("*[PatientID]*", String.Empty)
                _FileData = _FileData.Replace("Data-pattbllogo", "style='display:none;'")
                _FileData = _FileData.Replace("data-printedate", "style='display:none;'")
            End If

            Dim _IPConsultDto As New IPConsultDto
            Dim _IPConsultBLL As New IPConsultBLL
            Dim _DoctorDto As New DoctorDto
            Dim _DoctorBLL As New DoctorBLL
            Dim _Criteria As New Criteria
            Dim _IPAdmissDetailsDt As Data.DataTable

            _IPConsultDto = _IPConsultBLL.GetIPConsultation(Request.Item("IPNo"), Request.Item("pt_no"), Request.Item("DoCode"), DateTime.Now, "", "", Nothing)
            _IPAdmissDetailsDt = _IPConsultBLL.Get_IPAdmissDetails(Request.Item("IPNo"))

            'Doctor
            With _Criteria
                ' This is the same DoCode lookup that PatientDetails does; on the full-header path
                ' that call has already replaced the doctor placeholders whenever DoCode was
                ' given.
                .Add("DoCode", "=", Request.Item("DoCode"), "")
            End With

            _DoctorDto = If(_DoctorBLL.Retrieve(_Criteria).ElementAtOrDefault(0), New DoctorDto)

            ' On the full-header path, the doctor replacements here only matter for placeholders
            ' still in the text, which happens when DoCode was empty and PatientDetails skipped
            ' its doctor block.
            If Request.Item("CallFrom") <> "PNS" Then
                _FileData = _FileData.Replace("[DoctorName]", HttpUtility.HtmlEncode(_DoctorDto.DocName))
                _FileData = _FileData.Replace("[DocQualification]", HttpUtility.HtmlEncode(_DoctorDto.DocQualification))
                _FileData = _FileData.Replace("[Speciality]", HttpUtility.HtmlEncode(_DoctorDto.Speciality))
                If Not _IPAdmissDetailsDt Is Nothing AndAlso _IPAdmissDetailsDt.Rows.Count > 0 Then
                    ' The admission date and time are formatted as dd/MM/yyyy hh:mm:ss tt. No
                    ' culture is passed here, so the current culture supplies the separators and
                    ' AM/PM text.
                    _FileData = _FileData.Replace("[AdmitDate]", CDate(_IPAdmissDetailsDt.Rows(0)("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt"))
                End If
            Else
                ' The "PNS" path shows the patient in the page's own labels and then reveals
                ' divPatientDet with a client script, instead of filling the template's patient
                ' table.
                _FileData = _FileData.Replace("data-pattblStyle", "style='display:none;'")
                ds = _PatientBLL.GetPatientById(Request.Item("PT_NO"), "", "", "", "")
                lblid.InnerText = Request.Item("PT_NO")
                lblPatient.InnerText = StrConv(ds.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") + ". " + ds.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)
                lblAge.InnerText = ds.Rows(0).Item("PtAge").ToString
                lblSex.InnerText = GetGender(ds.Rows(0).Item("PTC_SEX"))
                _GenFunction.RunScript(Me, "$('#divPatientDet').show();", True)
            End If

            ' This replacement fills [AdmitDate] on the "PNS" path. On the other path the earlier
            ' replacement has already consumed the placeholder, so this finds nothing to change.
            If Not _IPAdmissDetailsDt Is Nothing AndAlso _IPAdmissDetailsDt.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[AdmitDate]", CDate(_IPAdmissDetailsDt.Rows(0)("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt"))
            End If
            _FileData = _FileData.Replace("[Heading]", "Blood Sugar Chart")
            Dim _InDateChart As Date

            ds.Clear()
            _StringBuilder.AppendLine("<table class='TableData CommonTable' style='width:100%;'>")
            ' Only the "PNS" path honours an InDate request value, parsed as dd/MM/yyyy. In VB,
            ' comparing a string with Nothing treats Nothing as empty, so a missing or empty
            ' InDate falls back to today's date, as does every other caller.
            If Request.Item("CallFrom") <> "" AndAlso Request.Item("CallFrom") = "PNS" Then
                If Request.Item("InDate") <> Nothing Then
                    _GenFunction.ConvertToDate(Request.Item("InDate"), _InDateChart, "dd/MM/yyyy")
                Else
                    _InDateChart = DateTime.Now.Date
                End If
            Else
                _InDateChart = DateTime.Now.Date
            End If

            ds = _NurseStationBLL.GetBloodSugarChart(Request.Item("IPNO"), _InDateChart, False)
            ' The table has three outcomes. A null result gives an empty table, no rows gives a
            ' single "No details found" cell, and rows give the two header rows followed by one
            ' data row per record.
            If Not ds Is Nothing AndAlso ds.Rows.Count = 0 Then
                _StringBuilder.AppendLine("<tr>")
                _StringBuilder.AppendLine("<td>No details found</td>")
                _StringBuilder.AppendLine("</tr>")

            ElseIf Not ds Is Nothing AndAlso ds.Rows.Count > 0 Then
                ' The two header rows span nine columns. In the first row, TIME and Insulin each
                ' span two columns, and the second row puts Type and Dose under the two Insulin
                ' columns. For example, 1 + 2 + 1 + 1 + 2 + 1 + 1 = 9, which matches the nine th
                ' cells in the second row.
                _StringBuilder.AppendLine("<tr style='font-size: 14px;'>")
                _StringBuilder.AppendLine("<th  style='text-align: center; width: 1%;'>Date</th>")
                _StringBuilder.AppendLine("<th colspan='2' style='text-align: center; width: 16%;'>TIME &nbsp</th>")
                _StringBuilder.AppendLine("<th  style='text-align: center; width: 10%;'>Blood Sugar</th>")
                _StringBuilder.AppendLine("<th style='text-align: center; width: 10%;'>Urine Ketones</th>")
                _StringBuilder.AppendLine("<th  style='text-align: center; width: 20%;'  colspan='2' >Insulin</th>")
                _StringBuilder.AppendLine("<th  style='text-align: center; width: 10%;'>Name</th>")
                _StringBuilder.AppendLine("<th  style='text-align: center; width: 10%;'>Verified User Name</th>")
                _StringBuilder.AppendLine("</tr>")
                _StringBuilder.AppendLine("<tr style='font-size: 14px;'>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th style='text-align: center; width: 10%;'>Type</th>")
                _StringBuilder.AppendLine("<th style='text-align: center; width: 10%;'>Dose</th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("<th></th>")
                _StringBuilder.AppendLine("</tr>")

                ' Each record writes exactly nine cells in header order: date, time type, result
                ' time, blood sugar, urine ketones, insulin type, dose, name and verifier. A null
                ' column still writes an empty cell, so later values stay under the right heading.
                For Each row As DataRow In ds.Rows
                    _StringBuilder.AppendLine("<tr>")
                    If Not IsDBNull(row("BSC_DATE")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("BSC_DATE")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("TIME_TYPE")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("TIME_TYPE")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("RES_TIME")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("RES_TIME")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("BLOOD_SUGAR")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("BLOOD_SUGAR")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("URINE_KETO")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("URINE_KETO")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("INSU_TYPE")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center; width: 10%;'>" & HtmlText(row("INSU_TYPE")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("INSU_DOSE")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center; width: 10%;'>" & HtmlText(row("INSU_DOSE")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("USC_NAME")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("USC_NAME")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(row("VERIFYUSER")) Then
                        _StringBuilder.AppendLine("<td style='text-align: center;'>" & HtmlText(row("VERIFYUSER")) & "</td>")
                    Else
                        _StringBuilder.AppendLine("<td></td>")
                    End If

                    _StringBuilder.AppendLine("</tr>")
                Next
            End If

            _StringBuilder.AppendLine("</table>")
            ' The whole table, including the "No details found" case, replaces the [Details]
            ' placeholder in the template.
            _FileData = _FileData.Replace("[Details]", _StringBuilder.ToString())
            Me.PrintAreaDiv.InnerHtml = _FileData
        Catch ex As Exception
            Dim _GenFunction1 As _
             New GenFunction
            ' The log entry records the method name, the exception message and the raw request
            ' URL, which makes it possible to tell which patient or IP number request failed.
            _GenFunction1.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function

End Class
