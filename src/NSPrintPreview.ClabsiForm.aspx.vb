' Builds the printable CLABSI (central-line bloodstream infection) form as an HTML string and puts
' it into PrintAreaDiv on the print-preview page. LoadClabsiForm reads an HTML template from the
' site's html folder and fills its bracketed placeholders in a fixed order: the in-patient summary
' table, then the doctor details, print date and user name, and last the [Details] block. It
' builds [Details] from three business-layer lookups: the form header, the lab detail rows and the
' antibiotic history rows. The lab and antibiotic lookups are keyed by the header's serial number.
' HtmlText encodes each database value before it goes into the markup, and GetGender turns a
' one-letter sex code into a word.
Imports System.IO
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports System.Text
Imports System.Globalization
Imports System.Reflection

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Clabsi Form"
    ''' <summary>
    ''' Renders one CLABSI form for the page; the patient table is keyed by the request's IP_NO
    ''' value, the form by _ptno, Ipno and slno, and the doctor block by _docode. Every step runs
    ''' inside one Try, so any exception is logged and PrintAreaDiv is left unassigned, because the
    ''' InnerHtml assignment is the last statement of the Try.
    ''' </summary>
    Private Sub LoadClabsiForm(ByVal _ptno As String, ByVal Ipno As String, ByVal _docode As String, Optional ByVal slno As String = "")
        Dim objHospital As New HospitalBLL()
        Dim objPatient As New PatientBLL()
        Dim dsHospital As New DataTable()
        Dim strHtmlString As String = ""
        Dim strDateFormat As String = ""
        Dim strTime As String = ""
        Dim maxClaimID As Integer = 0
        Dim objSetting As New SettingsBLL()
        Dim dt As New DataTable()
        Dim DynamicStr As New StringBuilder()
        Dim CloseDiv As New StringBuilder()
        Dim objOB As New GenFunction()
        Try
            spTitle.InnerText = ""
            ' The template is loaded from the html folder under the application root, so
            ' NSClabsiform.html must be deployed there or OpenText throws and the whole form is
            ' skipped through the Catch.
            Dim Path As String = Server.MapPath("~") + "\html\"
            Dim type As String
            type = Request.QueryString("type")
            Dim fileName As String = "NSClabsiform.html"
            Dim _FileInfo As New System.IO.FileInfo(Path + fileName)
            Dim _TextReader As IO.StreamReader = _FileInfo.OpenText()
            ' The template is HTML-decoded before any placeholder is replaced, so entities in the
            ' file become literal characters while the values inserted later stay encoded by
            ' HtmlText.
            strHtmlString = Server.HtmlDecode(_TextReader.ReadToEnd())
            _TextReader.Close()
            ' The shared helper gets the template text before any of the placeholders below are
            ' replaced.
            objOB.HospitalInformation(strHtmlString, "")
            Dim StrIPPatientInfo As String = ""
            Dim sPrice As String = ""
            Dim ObjInPatientBLL As New InPatientBLL()
            Dim DtIPPatientInfo As New DataTable()
            Dim strAge As String = ""
            ' Request(...) looks across the query string, form, cookies and server variables; if
            ' IP_NO is empty the table stays empty, the patient block is skipped and
            ' [tableIPPatientInfo] is replaced with an empty string.
            If Request("IP_NO") <> "" Then
                DtIPPatientInfo = ObjInPatientBLL.GetInPatientInfo(Request("IP_NO"))
            End If

            If DtIPPatientInfo.Rows.Count > 0 Then


                ' The age text joins only the non-zero parts, so YearAge 2, MonthAge 0 and DayAge
                ' 5 give "2 Years, 5 Days"; if all three are zero strAge stays empty and the cell
                ' shows just " /" and the gender.
                If DtIPPatientInfo.Rows(0)("YearAge") > 0 Then
                    strAge = DtIPPatientInfo.Rows(0)("YearAge") & " Years"
                End If
                If DtIPPatientInfo.Rows(0)("MonthAge") > 0 Then
                    If strAge <> "" Then
                        strAge += ", "
                    End If
                    strAge = strAge & DtIPPatientInfo.Rows(0)("MonthAge") & " Months"
                End If
                If DtIPPatientInfo.Rows(0)("DayAge") > 0 Then
                    If strAge <> "" Then
                        strAge += ", "
                    End If
                    strAge = strAge & DtIPPatientInfo.Rows(0)("DayAge") & " Days"
                End If
                ' The patient block is a 2x4 grid of label and value cells; every value cell is
                ' written even when its column is DBNull, so the grid keeps its shape.
                StrIPPatientInfo += "<table class='TableData' style='width:98%;margin-left:0%;'>"
                StrIPPatientInfo += "<tr width='10%' bgcolor='#F5F5F5'>"

                StrIPPatientInfo += "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("PatientName")) Then
                    ' ProperCase turns stored capitals into title case, e.g. "WARD NURSE" becomes
                    ' "Ward Nurse", before the name is encoded.
                    StrIPPatientInfo += "<td width='37%'><strong>" & HtmlText(StrConv(DtIPPatientInfo.Rows(0)("PatientName").ToString(), VbStrConv.ProperCase)) & "</strong></td>"
                Else
                    StrIPPatientInfo += "<td width='37%'><strong></strong></td>"
                End If


                StrIPPatientInfo += "<td width='10%' bgcolor='#F5F5F5'>Age/Gender</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("Sex")) Then

                    ' The Sex value is converted to String for GetGender; the age text built above
                    ' is placed before the slash.
                    StrIPPatientInfo += "<td width='37%'><strong>" & strAge & " /" & GetGender(DtIPPatientInfo.Rows(0)("Sex")) & "</strong></td>"
                Else
                    StrIPPatientInfo += "<td width='37%'><strong></strong></td>"
                End If


                StrIPPatientInfo += "</tr>"

                '1st row
                StrIPPatientInfo += " <tr>"

                StrIPPatientInfo += "<td bgcolor='#F5F5F5' class='style1'>IP No.</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("InPatient_ID")) Then
                    StrIPPatientInfo += " <td><strong>" + HtmlText(DtIPPatientInfo.Rows(0)("InPatient_ID")) + "</strong></td>"
                Else
                    StrIPPatientInfo += "<td><strong></strong></td>"
                End If


                StrIPPatientInfo += "<td bgcolor='#F5F5F5'>Admit Date</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("AdmitDate")) Then
                    ' The admit date is cast with CDate and formatted by the helper as
                    ' day/month/year with a 12-hour clock and AM/PM.
                    StrIPPatientInfo += "<td><strong>" + objOB.GetDateString(CDate(DtIPPatientInfo.Rows(0)("AdmitDate")), "dd/MM/yyyy hh:mm:ss tt") + "</strong></td>"
                Else
                    StrIPPatientInfo += "<td><strong></strong></td>"
                End If

                StrIPPatientInfo += "</tr>"


                '2nd row
                StrIPPatientInfo += " <tr>"

                StrIPPatientInfo += "<td bgcolor='#F5F5F5'>Consultant</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("DoctorName")) Then
                    StrIPPatientInfo += " <td><strong>" & HtmlText(DtIPPatientInfo.Rows(0)("DoctorName")) & "</strong></td>"
                Else
                    StrIPPatientInfo += " <td><strong></strong></td>"
                End If

                StrIPPatientInfo += "<td bgcolor='#F5F5F5'>Bed</td>"
                If Not IsDBNull(DtIPPatientInfo.Rows(0)("BedNo")) Then
                    StrIPPatientInfo += " <td><strong>" & HtmlText(DtIPPatientInfo.Rows(0)("BedNo")) & "</strong></td>"
                Else
                    StrIPPatientInfo += " <td><strong></strong></td>"
                End If


                StrIPPatientInfo += "</tr>"


                'end table
                StrIPPatientInfo += "</table>"
            End If

            ' The replace runs whether or not a patient row was found, so the placeholder never
            ' reaches the page; if there was no row it becomes empty.
            strHtmlString = strHtmlString.Replace("[tableIPPatientInfo]", StrIPPatientInfo)
            Dim objClabsiBLL As New NSClabsiFormBLL()
            Dim objClabsiDto As New NSClabsiFormDto()
            Dim antibioticCount As Integer = 0
            Dim slcount As Integer = 0
            Dim CFN_SLNO As String = ""
            Dim dtable As New DataTable()
            Dim dttable As New DataTable()
            ' Only the first returned row is read; its CFN_SLNO is the key for both detail lookups
            ' below.
            dtable = objClabsiBLL.LoadClabsiFormDetailsPrint(_ptno, Ipno, slno)
            If dtable.Rows.Count > 0 Then
                DynamicStr.AppendLine("<div class=''>  <br />")
                DynamicStr.AppendLine("<table id='tblAbhistory' class='TableData FS11 TableDataHover' style='width: 100%;'>")
                ' If no header row comes back or the column is DBNull, CFN_SLNO stays an empty
                ' string, and that empty string is still passed to LoadClabsiDetails and
                ' LoadAntibioticDetails.
                If Not IsDBNull(dtable.Rows(0)("CFN_SLNO")) Then
                    CFN_SLNO = dtable.Rows(0)("CFN_SLNO")

                End If
                If Not IsDBNull(dtable.Rows(0)("CFC_DIAGNOSIS")) Then
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;width:25%;'>Diagnosis</td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;' > : </td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;'>" & HtmlText(dtable.Rows(0)("CFC_DIAGNOSIS")) & "</td>")
                    DynamicStr.AppendLine("</tr>")
                End If
                ' This row is written only when both the insertion date and the place are present;
                ' if either is DBNull the row is left out.
                If Not IsDBNull(dtable.Rows(0)("CFD_DEVICEDATE")) AndAlso Not IsDBNull(dtable.Rows(0)("CFC_DEVICEPLACE")) Then
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;width:25%;'>Date & Place of Device Insertion</td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;' > : </td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;'>" & HtmlText(dtable.Rows(0)("CFD_DEVICEDATE")) & " , " & HtmlText(dtable.Rows(0)("CFC_DEVICEPLACE")) & "</td>")
                    DynamicStr.AppendLine("</tr>")
                End If

                If Not IsDBNull(dtable.Rows(0)("CFN_CENTRALLINEDAYS")) Then
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;width:25%;'>Central line days</td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;' > : </td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;'>" & HtmlText(dtable.Rows(0)("CFN_CENTRALLINEDAYS")) & "</td>")
                    DynamicStr.AppendLine("</tr>")
                End If

                If Not IsDBNull(dtable.Rows(0)("CFD_EVENTDATE")) Then
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;width:25%;'>Date of event</td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;' > : </td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;'>" & HtmlText(dtable.Rows(0)("CFD_EVENTDATE")) & "</td>")
                    DynamicStr.AppendLine("</tr>")
                End If
                If Not IsDBNull(dtable.Rows(0)("CFC_PATIENTHISTORY")) Then
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;width:25%;'>History of the patient</td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;color:black;font-size:14px !important;' > : </td>")
                    DynamicStr.AppendLine("<td style='font-weight:bold;' >" & HtmlText(dtable.Rows(0)("CFC_PATIENTHISTORY")) & "</td>")
                    DynamicStr.AppendLine("</tr>")
                End If

                ' The Criteria heading and the three fixed criteria paragraphs are written
                ' whenever a header row exists, whatever the data columns hold, and they close the
                ' first table.
                DynamicStr.AppendLine("<tr>")
                DynamicStr.AppendLine("<td colspan='3' class='SubText' style='padding-bottom: 16px;font-weight: bold;font-size: 16px !important; color: white;'>Criteria</td>")
                DynamicStr.AppendLine("</tr>")
                DynamicStr.AppendLine("<tr>")
                DynamicStr.AppendLine("<td colspan='3' style='font-weight: bold;font-size: 16px !important;'>Must meet one of the following Criteria</td>")
                DynamicStr.AppendLine("</tr>")
                DynamicStr.AppendLine("<tr>")
                DynamicStr.AppendLine("<td colspan='3' style='font-size: 16px !important;padding-top:10px;'>1. Patient has a recognized pathogen cultured from one or more Blood cultures and organism cultured")
                DynamicStr.AppendLine("from blood is not related to an infection at another site </br></br>")
                DynamicStr.AppendLine("2.Patient has atleast one of the following signs or symptoms Fever,> 38<sup>o</sup>C.Hypothermia, Hypotension and signs ")
                DynamicStr.AppendLine("and symptoms and positive laboratory results are not related to and Infection  at another site  and common skin contaminant is cultured from cultures drawn on seperate occasions </br></br> ")
                DynamicStr.AppendLine("3.Patient <= 1 Yrs. of age has atleast one of the following signs or symptoms ,:Fever > 38 <sup>o</sup>C.Hypothermia ,Apnea,or Bradycardia and signs and symptoms and positive results are not related to an infection at another site.")
                DynamicStr.AppendLine("</td>")
                DynamicStr.AppendLine("</tr>")
                DynamicStr.AppendLine("</table>")
                DynamicStr.AppendLine("</div>")

            End If

            dttable = objClabsiBLL.LoadClabsiDetails(CFN_SLNO)
            ' The lab table is written only when the lookup returns a non-Nothing table that has
            ' rows; otherwise nothing is added, not even an empty header row.
            If dttable IsNot Nothing Then
                If dttable.Rows.Count > 0 Then

                    DynamicStr.AppendLine("<div class=''><br />")
                    DynamicStr.AppendLine("<table id='tblClabsidetl' class='TableData FS11 TableDataHover' style='width: 100%;'>")
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Sl#</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;width:25%;font-size:14px !important;'>Date</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>TLC</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Fever</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Specimen</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Culture Report</td>")
                    DynamicStr.AppendLine("</tr>")


                    Dim AbhistrCount As Integer = 1
                    If dttable IsNot Nothing AndAlso dttable.Rows.Count > 0 Then
                        For Each dr As DataRow In dttable.Rows
                            ' slcount starts at 0 and is raised before it is printed, so the Sl#
                            ' column reads 1, 2, 3 in the order the rows come back.
                            slcount = slcount + 1
                            DynamicStr.AppendLine("<tr>")
                            DynamicStr.AppendLine("<td class='TableData'>" & slcount & "</td>")
                            DynamicStr.AppendLine("<td class='TableData'>")
                            ' Each cell's td tags are written even when the column is DBNull, so
                            ' every row keeps six cells to match the header.
                            If Not IsDBNull(dr("clabsidetldate")) Then
                                DynamicStr.AppendLine(HtmlText(dr("clabsidetldate")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("TLC")) Then
                                DynamicStr.AppendLine(HtmlText(dr("TLC")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("Fever")) Then
                                DynamicStr.AppendLine(HtmlText(dr("Fever")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("Specimen")) Then
                                DynamicStr.AppendLine(HtmlText(dr("Specimen")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("CultureReport")) Then
                                DynamicStr.AppendLine(HtmlText(dr("CultureReport")))
                            End If
                            DynamicStr.AppendLine("</td>")
                            DynamicStr.AppendLine("</tr>")

                        Next
                    End If
                    DynamicStr.AppendLine("</table>")
                    DynamicStr.AppendLine("</div>")
                End If
            End If

            Dim ABhistorydet As New DataTable()
            ' The antibiotic history uses the same CFN_SLNO key as the lab table and follows the
            ' same rule: the section is added only when rows come back.
            ABhistorydet = objClabsiBLL.LoadAntibioticDetails(CFN_SLNO)
            If ABhistorydet IsNot Nothing Then
                If ABhistorydet.Rows.Count > 0 Then
                    DynamicStr.AppendLine("<div style='padding-top:13px;' ><span style='color:black;font-size:16px;font-weight:bold;'>Antibiotic History </span> <br />")
                    DynamicStr.AppendLine("<table id='tblAbhistory' class='TableData FS11 TableDataHover' style='width: 100%;padding-top:10px;'>")
                    DynamicStr.AppendLine("<tr>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Sl#</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;width:25%;font-size:14px !important;'>Date</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Started On</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>Stopped On</td>")
                    DynamicStr.AppendLine("<td class='TableHead'  style='font-weight:bold;font-size:14px !important;'>No.Of Days</td>")
                    DynamicStr.AppendLine("</tr>")
                    Dim AbhistrCount As Integer = 1
                    Dim ABnamelst As String = ""
                    Dim Stndardinstr As String = ""
                    Dim Stndardinend As String = ""
                    Dim STndard As String = ""

                    If ABhistorydet IsNot Nothing AndAlso ABhistorydet.Rows.Count > 0 Then
                        For Each dr As DataRow In ABhistorydet.Rows
                            ' antibioticCount numbers the antibiotic rows on its own, starting at 1,
                            ' separately from the lab table's counter.
                            antibioticCount = antibioticCount + 1
                            DynamicStr.AppendLine("<tr>")
                            DynamicStr.AppendLine("<td class='TableData'>" & antibioticCount & "</td>")
                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("ABDate")) Then
                                DynamicStr.AppendLine(HtmlText(dr("ABDate")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("ABStartedon")) Then
                                DynamicStr.AppendLine(HtmlText(dr("ABStartedon")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            If Not IsDBNull(dr("ABStoppedon")) Then
                                DynamicStr.AppendLine(HtmlText(dr("ABStoppedon")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("<td class='TableData'>")
                            ' Noofdays is printed as stored; the shown code does not compute it
                            ' from the start and stop dates.
                            If Not IsDBNull(dr("Noofdays")) Then
                                DynamicStr.AppendLine(HtmlText(dr("Noofdays")))
                            End If
                            DynamicStr.AppendLine("</td>")

                            DynamicStr.AppendLine("</tr>")
                        Next
                    End If

                    DynamicStr.AppendLine("</table>")
                    DynamicStr.AppendLine("</div>")
                End If
            End If

            Dim objDocBLL As New DoctorBLL()
            Dim dsDoc As New DataTable()

            ' The doctor code goes into a filter string with each single quote doubled, so a code
            ' like AB'C is sent as AB''C inside the quoted literal.
            dsDoc = objDocBLL.GetDatatable(" A.DO_CODE='" & Replace(_docode, "'", "''") & "'", "", "", "")
            ' If no doctor row is found, none of the four Replace calls below run, and [DSALU],
            ' [DoctorName], [DocQualification] and [Speciality] stay in the output as literal
            ' text.
            If dsDoc.Rows.Count > 0 Then


                If Not IsDBNull(dsDoc.Rows(0)("SalutAlias")) Then
                    ' Each doctor field is encoded on its own, and a DBNull field clears its
                    ' placeholder instead of leaving the bracketed tag.
                    strHtmlString = strHtmlString.Replace("[DSALU]", HtmlText(IIf(Not IsDBNull(dsDoc.Rows(0)("SalutAlias")), dsDoc.Rows(0)("SalutAlias"), "")))

                Else
                    strHtmlString = strHtmlString.Replace("[DSALU]", "")
                End If

                If Not IsDBNull(dsDoc.Rows(0)("DocName")) Then
                    strHtmlString = strHtmlString.Replace("[DoctorName]", HtmlText(IIf(Not IsDBNull(dsDoc.Rows(0)("DocName")), dsDoc.Rows(0)("DocName"), "")))

                Else
                    strHtmlString = strHtmlString.Replace("[DoctorName]", "")
                End If

                If Not IsDBNull(dsDoc.Rows(0)("DocQualification")) Then
                    strHtmlString = strHtmlString.Replace("[DocQualification]", HtmlText(IIf(Not IsDBNull(dsDoc.Rows(0)("DocQualification")), dsDoc.Rows(0)("DocQualification"), "")))
                Else
                    strHtmlString = strHtmlString.Replace("[DocQualification]", "")
                End If

                If Not IsDBNull(dsDoc.Rows(0)("DocSpeciality")) Then
                    strHtmlString = strHtmlString.Replace("[Speciality]", HtmlText(IIf(Not IsDBNull(dsDoc.Rows(0)("DocSpeciality")), dsDoc.Rows(0)("DocSpeciality"), "")))

                Else
                    strHtmlString = strHtmlString.Replace("[Speciality]", "")
                End If

            End If
            ' The print time uses the invariant culture, so the AM/PM marker stays in English
            ' whatever the server culture is, e.g. 05/03/2024 02:07:09 PM.
            strHtmlString = strHtmlString.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' The logged-in user's name is taken from session state, converted to title case and
            ' encoded before it replaces [UserName].
            strHtmlString = strHtmlString.Replace("[UserName]", HtmlText(StrConv(Session("UserName"), VbStrConv.ProperCase)))
            ' A jQuery snippet that hides #divsecClose is passed to the helper along with the
            ' page.
            objOB.RunScript(Me, "$('#divsecClose').hide();", True)
            ' [Details] is filled last with everything appended to DynamicStr, in order: header
            ' and criteria, lab rows, antibiotic history. Any section whose lookup returned no
            ' rows is simply absent.
            strHtmlString = strHtmlString.Replace("[Details]", DynamicStr.ToString())
            ' The page shows the result only through this assignment; an exception anywhere above
            ' means the div is never assigned.
            PrintAreaDiv.InnerHtml = strHtmlString
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' request, then execution ends without rethrowing.
            objOB.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Turns a database value into HTML-safe text: Nothing and DBNull give an empty string, and
    ''' anything else goes through CStr and then HtmlEncode, so "&lt;b&gt;" is returned as
    ''' "&amp;lt;b&amp;gt;". Dates therefore print in CStr's format, not in a fixed pattern.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function

    ''' <summary>
    ''' Maps the one-letter codes M, F, T and O to words; any other value, e.g. "X", falls through
    ''' to "Other", the same result as "O".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function

End Class
