Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data
Imports System.Globalization
Imports System
Imports System.Text

Imports Cylaza.Mediware.CAS.Domain

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both report builders clear this element's text, so only the heading from the HTML template
    ''' appears on the print.
    ''' </summary>
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' This element receives the finished report HTML. It is assigned only as the last step of a
    ''' successful build, so a failed build leaves no partial report on the page.
    ''' </summary>
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

#Region "To view Med Refund Prescription Details"
    ''' <summary>
    ''' Builds the refund print in stages. It reads the template, lets GenFunction fill in the
    ''' hospital details, and adds a patient header and an item table built from the refund rows. It
    ''' then fills in the doctor fields, the print stamp and the user name, and finally writes the
    ''' result into PrintAreaDiv. Ipno and ReqNo select the refund rows, and _docode selects the
    ''' doctor.
    ''' </summary>
    Private Sub LoadMedRefundDetails(_ptno As String, Ipno As String, _docode As String, Optional ReqNo As String = "")
        Dim Hobj As New HospitalBLL
        Dim PatientObj As New PatientBLL



        Dim DtHospitalInfo As New DataTable
        Dim _sHtml As String = ""

        _sHtml = ""
        Dim divPrintContent1 As New StringBuilder
        Dim divBottomContent1 As New StringBuilder
        Dim DocPath As String
        Dim _bottondetails As String = ""
        Dim Template As String = ""
        Dim filename As String = ""
        Dim sr As StreamReader
        Dim fi As FileInfo
        Dim objSettingBll As New SettingsBLL
        Dim DtPrintSettings As New DataTable
        Dim ChtReportType As Integer = 0

        Try
            spTitle.InnerText = ""

            ' The template is read from the html folder under the application root on every call.
            ' If the file is absent, OpenText throws and the catch below logs it.
            DocPath = Server.MapPath("~") & "\html\"
            Dim _sPrint As String = Request.QueryString("type")
            filename = "MedicineRefundPrint.html"
            fi = New FileInfo(DocPath + filename)

            ' Unlike the IV particulate template, this one is used exactly as read, without
            ' HtmlDecode.
            sr = fi.OpenText()
            _sHtml = sr.ReadToEnd()
            sr.Close()
            Dim GenFunct As New GenFunction

            GenFunct.HospitalInformation(_sHtml, "")

            Dim docdetails As String = ""
            Dim refundDetails As String = ""

            Dim _refundBLL As New NSMedRefundReqBLL
            Dim _dtRefundItems As New DataTable

            ' With no rows returned, refundDetails and the item builder both stay empty. The
            ' [tableIPPatientInfo] and [Details] placeholders then become empty text, while the
            ' doctor and print fields are still filled.
            _dtRefundItems = _refundBLL.LoadMedRefundRequestList(Ipno, ReqNo)
            Dim i As Integer = 1
            If _dtRefundItems.Rows.Count > 0 Then

                Dim _obj As New InPatientBLL
                Dim _dt As New DataTable
                ' The patient lookup uses ipno from the query string, not the Ipno argument. If
                ' that key is absent, ToString on Nothing throws and control goes to the catch.
                ' The header is built only when a patient row is found; the item table is printed
                ' either way.
                _dt = _obj.GetInPatientInfo(Request.QueryString("ipno").ToString)
                If _dt.Rows.Count > 0 Then
                    refundDetails = refundDetails & "<table width='100%' class='CommonTable  TableData' style='margin-top:10px'>"
                    refundDetails = refundDetails & "<tbody>"

                    refundDetails = refundDetails & "<tr>"
                    refundDetails = refundDetails & "<td bgcolor='#F5F5F5' class='style1'>Request No</td>"

                    ' The request number and date are taken from the first refund row only.
                    If Not IsDBNull(_dtRefundItems.Rows(0)("MRQ_SLNO")) Then
                        refundDetails = refundDetails & "<td width='37%'><strong>" & HttpUtility.HtmlEncode(_dtRefundItems.Rows(0)("MRQ_SLNO").ToString) & "</strong></td>"
                    Else
                        refundDetails = refundDetails & "<td width='37%'><strong></strong></td>"
                    End If

                    refundDetails = refundDetails & "<td width='10%' bgcolor='#F5F5F5'>Request Date</td>"

                    If Not IsDBNull(_dtRefundItems.Rows(0)("MRD_DATE")) Then
                        refundDetails = refundDetails & "<td><strong>" & GenFunct.GetDateString(CDate(_dtRefundItems.Rows(0)("MRD_DATE")) _
                                             , "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>"
                    Else
                        refundDetails = refundDetails & "<td><strong></strong></td>"
                    End If

                    refundDetails = refundDetails & "</tr>"

                    refundDetails = refundDetails & "<tr><td bgcolor='#F5F5F5' class='style1'>Patient ID</td>"
                    ' The Patient ID is printed from the request value Pt_No, not from the _ptno
                    ' argument.
                    refundDetails = refundDetails & "<td><strong>" & HttpUtility.HtmlEncode(Request("Pt_No").ToString) & "</strong></td>"
                    refundDetails = refundDetails & "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"
                    If Not IsDBNull(_dt.Rows(0)("PatientName")) Then
                        ' ProperCase capitalises each word before the name is encoded. For
                        ' example, "ABC DEF" becomes "Abc Def".
                        refundDetails = refundDetails & "<td width='37%'><strong>" & HttpUtility.HtmlEncode(StrConv(_dt.Rows(0)("PatientName").ToString, VbStrConv.ProperCase)) _
                                & "</strong></td>"
                    Else
                        refundDetails = refundDetails & "<td width='37%'><strong></strong></td>"
                    End If
                    refundDetails = refundDetails & "</tr>"


                    refundDetails = refundDetails & " <tr>"
                    refundDetails = refundDetails & "<td bgcolor='#F5F5F5' class='style1'>IP No.</td>"
                    ' As in the lookup above, the printed IP number comes from the query string.
                    refundDetails = refundDetails & " <td><strong>" & HttpUtility.HtmlEncode(Request.QueryString("ipno").ToString) & "</strong></td>"
                    refundDetails = refundDetails & "<td bgcolor='#F5F5F5'>Admit Date</td>"
                    If Not IsDBNull(_dt.Rows(0)("AdmitDate")) Then

                        refundDetails = refundDetails & "<td><strong>" & GenFunct.GetDateString(CDate(_dt.Rows(0)("AdmitDate")) _
                                        , "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>"
                    Else
                        refundDetails = refundDetails & "<td><strong></strong></td>"
                    End If

                    refundDetails = refundDetails & "</tr>"
                    refundDetails = refundDetails & " <tr>"
                    refundDetails = refundDetails & "<td bgcolor='#F5F5F5'>Ward Name</td>"
                    If Not IsDBNull(_dt.Rows(0)("NursingStation")) Then
                        refundDetails = refundDetails & " <td><strong>" & HttpUtility.HtmlEncode(_dt.Rows(0)("NursingStation").ToString) & "</strong></td>"
                    Else
                        refundDetails = refundDetails & " <td><strong></strong></td>"
                    End If
                    refundDetails = refundDetails & "<td bgcolor='#F5F5F5'>Bed</td>"
                    If Not IsDBNull(_dt.Rows(0)("BedNo")) Then
                        refundDetails = refundDetails & " <td><strong>" & HttpUtility.HtmlEncode(_dt.Rows(0)("BedNo").ToString) & "</strong></td>"
                    Else
                        refundDetails = refundDetails & " <td><strong></strong></td>"
                    End If

                    refundDetails = refundDetails & "</tr>"
                    refundDetails = refundDetails & " </tbody></table>"

                End If



                ' The header row has four columns: serial number, description, refund quantity and
                ' loose quantity.
                divPrintContent1.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                divPrintContent1.AppendLine("<tr>")
                divPrintContent1.AppendLine("<td class='TableHead' style='font-size:15px !important;'><b>Sl#</b></td>")
                divPrintContent1.AppendLine("<td class='TableHead' style='font-size:15px !important;'><b>Medicine Description</b></td>")
                divPrintContent1.AppendLine("<td class='TableHead' style='font-size:15px !important;'><b>Refund Quantity</b></td>")
                divPrintContent1.AppendLine("<td class='TableHead' style='font-size:15px !important;'><b>Loose Quantity</b></td>")
                divPrintContent1.AppendLine("</tr>")

                Dim SlNo As Integer = 0
                ' Rows are numbered in the order the table returns them, starting at 1. Three rows
                ' print as 1, 2 and 3.
                For Each dr As DataRow In _dtRefundItems.Rows

                    SlNo += 1
                    divPrintContent1.AppendLine("<tr>")
                    divPrintContent1.AppendLine("<td class='TableData'>" & SlNo & "</td>")

                    divPrintContent1.AppendLine("<td class='TableData'>")
                    ' The description is HTML-encoded. A DBNull description leaves only an empty
                    ' line inside the cell.
                    If Not IsDBNull(dr("ITC_desc")) Then
                        divPrintContent1.AppendLine(HttpUtility.HtmlEncode(dr("ITC_desc").ToString))
                    Else
                        divPrintContent1.AppendLine()
                    End If

                    divPrintContent1.AppendLine("</td>")


                    ' Quantities are concatenated in their default string form. A DBNull value
                    ' gives an empty cell.
                    If Not IsDBNull(dr("MRN_QTY")) Then
                        divPrintContent1.AppendLine("<td class='TableData'> " & dr("MRN_QTY") & " </td>")
                    Else
                        divPrintContent1.AppendLine("<td class='TableData'></td>")
                    End If

                    If Not IsDBNull(dr("mrn_loose")) Then
                        divPrintContent1.AppendLine("<td class='TableData'> " & dr("mrn_loose") & " </td>")
                    Else
                        divPrintContent1.AppendLine("<td class='TableData'></td>")
                    End If

                    divPrintContent1.AppendLine("<td class='TableData'>")

                    divPrintContent1.AppendLine("</td>")
                    divPrintContent1.AppendLine("</tr>")

                Next
                divPrintContent1.AppendLine("</table>")
            End If
            ' This replacement runs whether or not refund rows were found, so the placeholder
            ' never survives into the print.
            _sHtml = _sHtml.Replace("[tableIPPatientInfo]", refundDetails)

            Dim _getDoctorname As New DoctorBLL
            Dim _dtDoctorname As New DataTable
            ' The doctor code is placed inside a quoted filter fragment with each single quote
            ' doubled, so a code such as O'B becomes O''B and stays within the literal.
            _dtDoctorname = _getDoctorname.GetDatatable(" A.DO_CODE='" & Replace(_docode, "'", "''") & "'", "", "", "")
            ' When no doctor row is found, none of the four doctor placeholders is replaced, and
            ' they print as literal bracketed text.
            If _dtDoctorname.Rows.Count > 0 Then
                If Not IsDBNull(_dtDoctorname.Rows(0)("SalutAlias")) Then
                    ' Each doctor field is HTML-encoded when present. DBNull replaces its
                    ' placeholder with empty text.
                    _sHtml = _sHtml.Replace("[DSALU]", HttpUtility.HtmlEncode(IIf(Not IsDBNull(_dtDoctorname.Rows(0)("SalutAlias")), _dtDoctorname.Rows(0)("SalutAlias"), "").ToString))
                Else
                    _sHtml = _sHtml.Replace("[DSALU]", "")
                End If
                If Not IsDBNull(_dtDoctorname.Rows(0)("DocName")) Then
                    _sHtml = _sHtml.Replace("[DoctorName]", HttpUtility.HtmlEncode(IIf(Not IsDBNull(_dtDoctorname.Rows(0)("DocName")), _dtDoctorname.Rows(0)("DocName"), "").ToString))
                Else
                    _sHtml = _sHtml.Replace("[DoctorName]", "")
                End If
                If Not IsDBNull(_dtDoctorname.Rows(0)("DocQualification")) Then
                    _sHtml = _sHtml.Replace("[DocQualification]", HttpUtility.HtmlEncode(IIf(Not IsDBNull(_dtDoctorname.Rows(0)("DocQualification")), _dtDoctorname.Rows(0)("DocQualification"), "").ToString))
                Else
                    _sHtml = _sHtml.Replace("[DocQualification]", "")
                End If
                If Not IsDBNull(_dtDoctorname.Rows(0)("DocSpeciality")) Then
                    _sHtml = _sHtml.Replace("[Speciality]", HttpUtility.HtmlEncode(IIf(Not IsDBNull(_dtDoctorname.Rows(0)("DocSpeciality")), _dtDoctorname.Rows(0)("DocSpeciality"), "").ToString))
                Else
                    _sHtml = _sHtml.Replace("[Speciality]", "")
                End If
            End If

            ' The print stamp uses the server clock and includes seconds. The invariant culture
            ' fixes the separators and the AM/PM marker whatever the server culture is.
            _sHtml = _sHtml.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' The user name comes from the session and is proper-cased like the patient name.
            _sHtml = _sHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            ' Hides the divsecClose element in the rendered page, so it is left out of the printed
            ' report.
            GenFunct.RunScript(Me, "$('#divsecClose').hide();", True)

            ' [Details] is replaced after the other placeholders. A medicine description that
            ' contains text such as [PrintDate] is therefore printed as it is and never expanded.
            _sHtml = _sHtml.Replace("[Details]", divPrintContent1.ToString)
            ' The page content is set only here, after every replacement has succeeded.
            PrintAreaDiv.InnerHtml = _sHtml


        Catch ex As Exception
            ' A new GenFunction is created because the instance declared inside the Try block is
            ' not in scope in the Catch. Exceptions are logged with the method name and raw URL
            ' and are not rethrown, and the page shows the load error instead.
            Dim GenFunct As New GenFunction
            GenFunct.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " " & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            GenFunct.RunScript(Me, "ShowError('Error','The report could not be loaded.');", True)
        End Try
    End Sub
#End Region
End Class
