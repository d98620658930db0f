' Builds the print preview for an I/V particulate matter report. An HTML template is read from the
' site's html folder. The hospital details, a heading, a patient header table and a details table
' are put into its bracketed placeholders, and the result becomes the inner HTML of the print
' area. IVparticulateReport drives this and calls GenerateIpPatientInfo for the header; both read
' Pt_No and ipno from the current request, so they must run in the request that carries those
' values. Only the first row of the loaded report data is printed, and exceptions in either method
' are logged through GenFunction rather than rethrown.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core.Classes
Imports System.Reflection
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.IO

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "IV Particulate Reporting"
    ''' <summary>
    ''' This method is used to Generate IvParticulate Reporting
    ''' </summary>
    Private Sub IVparticulateReport(ByVal slno As String)
        ' slno picks one saved report for the patient and is passed straight to
        ' Loadpreviousdetails together with Pt_No and ipno from the request.
        Dim objhospital As New HospitalBLL
        Dim htmlData, sHeader, HTMLDATA2 As String
        Dim genFun As GenFunction

        Dim dtPrint As New DataTable
        Dim sb, url, pharp_type, pharp_fullname, pharno As String
        Dim objSetBll As New SettingsBLL
        Dim str As String

        HTMLDATA2 = ""
        pharno = ""
        pharp_fullname = ""

        Dim objIVPbll As New Cylaza.Mediware.CAS.Domain.IvParticulateBLL
        Dim sno As Integer
        Dim sr As StreamReader
        Dim ScriptNos As String = ""
        ' sb collects the details table and str collects the action-taken lines. Both start empty,
        ' so if no row is found, [DETAILS] is replaced with nothing.
        sb = ""
        str = ""
        htmlData = ""
        sno = 0
        pharp_type = ""
        url = ""
        genFun = New GenFunction
        sHeader = ""

        Try
            ' The title span is cleared so that only the template's own heading appears on the
            ' preview.
            spTitle.InnerText = ""

            ' The path is built from the application root mapped to disk, so
            ' IvparticulateReporting.html must be in the html folder directly under the site root.
            ' If the file is missing, an exception is raised and handled by the catch below.
            Dim htmlFolder As String = Server.MapPath("~") & "\html\"
            Dim templateFile As New IO.FileInfo(htmlFolder & "IvparticulateReporting.html")
            sr = templateFile.OpenText()
            ' Entities in the template are decoded once here, before any data is inserted. Values
            ' added later are encoded by the code below and so stay encoded in the final HTML.
            htmlData = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            genFun.HospitalInformation(htmlData, "")
            htmlData = htmlData.Replace("[Heading]", "REPORTING FOR PARTICULATE MATTER IN I/V BOTTLES")
            ' The patient header is built as a separate table. If that call fails it returns
            ' Nothing, and String.Replace with a null replacement simply removes [PATIENTDETAILS],
            ' so the report still prints without the header.
            htmlData = htmlData.Replace("[PATIENTDETAILS]", GenerateIpPatientInfo(""))
            ' Request looks up Pt_No and ipno across query string, form, cookies and server
            ' variables. The returned table is read only through row 0, so any further rows are
            ' ignored.
            dtPrint = objIVPbll.Loadpreviousdetails(Request("Pt_No"), Request("ipno"), slno)

            ' With no rows, sb stays empty, and the page shows just the heading, the patient
            ' header and the print date.
            If dtPrint.Rows.Count > 0 Then
                sb &= "<table style=width:100%;'><tr>"
                sb &= "<td style='width:250px;vertical-align: top;'>I/v solution name</td><td style='vertical-align: top;'>&nbsp:&nbsp</td>"

                If (Not IsDBNull(dtPrint.Rows(0)("ipc_solution"))) Then
                    ' Upper-casing is applied to the raw value and encoding comes last, so the
                    ' entities that HtmlEncode produces reach the page unchanged.
                    sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' >" & Server.HtmlEncode(dtPrint.Rows(0)("ipc_solution").ToString().ToUpper()) & "</td>"
                Else
                    sb &= "<td></td>"
                End If
                sb &= "<td style='width:60px;vertical-align: top;'>Batch No : </td>"

                If (Not IsDBNull(dtPrint.Rows(0)("IPC_BATCHNO"))) Then
                    sb &= "<td style='word-wrap:break-word;max-width:100%;white-space:normal;vertical-align: top;'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_BATCHNO").ToString().ToUpper()) & "</td>"
                Else
                    sb &= "<td> </td></tr>"
                End If

                sb &= "<tr><td style='width:110px;'>Company name </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPC_COMPANY"))) Then
                    sb &= "<td colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_COMPANY").ToString().ToUpper()) & "</td></tr>"
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If

                sb &= "<tr><td style='width:150px;'>Medicine added </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPC_MEDICINEADDED"))) Then
                    ' Only a trimmed value of exactly Y prints YES and adds a Name of the Medicine
                    ' row. Any other non-null value, such as N or an empty string, prints NO
                    ' without that extra row.
                    sb &= "<td colspan='3'>" & IIf(dtPrint.Rows(0)("IPC_MEDICINEADDED").ToString().Trim() = "Y", "YES", "NO") & "</td></tr>"
                    If (dtPrint.Rows(0)("IPC_MEDICINEADDED").ToString().Trim() = "Y") Then
                        ' MEDICINE is not checked for DBNull, but DBNull.ToString returns an empty
                        ' string, so a missing name prints an empty cell.
                        sb &= "<tr><td>Name of the Medicine </td><td>&nbsp:&nbsp</td><td colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("MEDICINE").ToString().ToUpper()) & "</td></tr>"
                    End If
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If

                sb &= "<tr><td>Time i/v solution started </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPD_STARTTIME"))) Then
                    ' Date-times use the invariant culture and a 12-hour clock with an AM/PM
                    ' marker, day first. For example, 14:05 prints as 02:05 PM whatever the
                    ' server's culture is.
                    sb &= "<td colspan='3'>" & CDate(dtPrint.Rows(0)("IPD_STARTTIME")).ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "</td></tr>"
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If

                sb &= "<tr><td style='width:150px;'>Time particles noticed </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPD_PARTICLENOTICED"))) Then
                    sb &= "<td colspan='3'>" & CDate(dtPrint.Rows(0)("IPD_PARTICLENOTICED")).ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "</td></tr>"
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If

                sb &= "<tr><td style='width:300px;'>Name of the person who started the i/v </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPC_STARTEDPERSON"))) Then
                    sb &= "<td colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_STARTEDPERSON").ToString().ToUpper()) & "</td></tr>"
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If

                sb &= "<tr><td style='width:150px;'>Name of the person who noticed the particle </td><td>&nbsp:&nbsp</td>"
                If (Not IsDBNull(dtPrint.Rows(0)("IPC_NOTICEDPERSON"))) Then
                    sb &= "<td colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_NOTICEDPERSON").ToString().ToUpper()) & "</td></tr>"
                Else
                    sb &= "<td colspan='3'></td></tr>"
                End If
                ' Each of the four action flags equal to Y adds one line, ending in a break tag,
                ' in a fixed order. For example, with only the discontinue and inform flags set,
                ' the cell shows two lines: Discontinue I/v solution, then Inform the Supervisor
                ' and the Doctor. With no flags set, the cell is empty.
                If dtPrint.Rows(0)("IPC_ACTIONDISCONTINUE") = "Y" Then
                    str &= "Discontinue I/v solution </br>"
                End If
                If dtPrint.Rows(0)("IPC_ACTIONSEAL") = "Y" Then
                    str &= "Seal the Bottle </br>"
                End If
                If dtPrint.Rows(0)("IPC_ACTIONSENDNS") = "Y" Then
                    str &= "Send the Bottle/set/form to The Nursing Office </br>"
                End If
                If dtPrint.Rows(0)("IPC_ACTIONINFORM") = "Y" Then
                    str &= "Inform the Supervisor and the Doctor</br>"
                End If
                sb &= "<td style='vertical-align:top'>Action Taken </td><td>&nbsp:&nbsp</td>"
                sb &= " <td colspan='3'>" & str & "</td></tr>"
                sb &= " <tr><td colspan='5'></td></tr>"

                sb &= " <tr><td colspan='5'></td></tr>"
                ' The entry date is converted with CDate and has no DBNull check, so this column
                ' must hold a value for the details table to render.
                sb &= "<tr><td style='width:150px;'>Date & Time : " & CDate(dtPrint.Rows(0)("IPD_DATE")).ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "</td><td></td>"
                sb &= " <td colspan='3' style='float:right;'>Signature</td></tr>"

                ' The pharmacy section, with its own sub-heading, fields and second signature
                ' line, is added only when IPC_STATUS equals Y. Otherwise the table ends after the
                ' first signature row.
                If dtPrint.Rows(0)("IPC_STATUS") = "Y" Then
                    sb &= " <tr><td colspan='4'><div class='SubText'> PHARMACY </div></td></tr>"
                    sb &= " <tr><td>Name of the person receiving the bottle </td> <td>&nbsp:&nbsp</td>  "
                    If (Not IsDBNull(dtPrint.Rows(0)("IPC_RECEIVEPERSON"))) Then
                        sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_RECEIVEPERSON").ToString().ToUpper()) & "</td>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= " <tr><td>Date and time of receipt </td> <td>&nbsp:&nbsp</td>  "
                    If (Not IsDBNull(dtPrint.Rows(0)("IPD_RECEIPTDATE"))) Then
                        sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' colspan='3'>" & CDate(dtPrint.Rows(0)("IPD_RECEIPTDATE")).ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "</td></tr>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= " <tr><td>Action taken </td> <td>&nbsp:&nbsp</td>  "
                    If (Not IsDBNull(dtPrint.Rows(0)("IPC_PHARMACYACTION"))) Then
                        sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_PHARMACYACTION").ToString().ToUpper()) & "</td>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= "<tr><td style='width:150px;'>Supervisor Informed </td><td>&nbsp:&nbsp</td>"
                    If (Not IsDBNull(dtPrint.Rows(0)("IPC_SUPERVISORINFORM"))) Then
                        ' As with the medicine flag, only a trimmed Y prints YES, and any other
                        ' non-null value prints NO.
                        sb &= "<td colspan='3'>" & IIf(dtPrint.Rows(0)("IPC_SUPERVISORINFORM").ToString().Trim() = "Y", "YES", "NO") & "</td></tr>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= " <tr><td>Final Report </td> <td>&nbsp:&nbsp</td>  "
                    If (Not IsDBNull(dtPrint.Rows(0)("IPC_FINALREPORT"))) Then
                        sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_FINALREPORT").ToString().ToUpper()) & "</td>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= " <tr><td>Inform the Nursing Office </td> <td>&nbsp:&nbsp</td>  "
                    If (Not IsDBNull(dtPrint.Rows(0)("IPC_NSINFORM"))) Then
                        sb &= "<td style='word-wrap:break-word;max-width:80%;white-space:normal;' colspan='3'>" & Server.HtmlEncode(dtPrint.Rows(0)("IPC_NSINFORM").ToString().ToUpper()) & "</td>"
                    Else
                        sb &= "<td colspan='3'></td></tr>"
                    End If
                    sb &= " <tr><td colspan='5'></td></tr>"

                    sb &= "<tr><td style='width:150px;'></td><td></td>"
                    sb &= " <td colspan='3' style='float:right;'>Signature</td></tr>"
                    sb &= " <tr><td colspan='5' ></td></tr>"
                End If


                sb &= "</table>"
            End If


            ' The print timestamp comes from the server clock at render time and includes seconds,
            ' unlike the dates taken from the record.
            htmlData = htmlData.Replace("[DETAILS]", sb)
            htmlData = htmlData.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The script hides the element with id divsecClose on the rendered page. It is only
            ' queued on success, because the catch path skips this line.
            genFun.RunScript(Me, "$('#divsecClose').hide();", True)
            ' The finished document is assigned as raw inner HTML, so any text value that must
            ' show literally has to be encoded before it is inserted above.
            PrintAreaDiv.InnerHtml = htmlData

        Catch ex As Exception
            ' Exceptions are logged with the method name and raw URL and are not rethrown. A
            ' missing template, a missing row field or a failed load all end here, and the page
            ' says the report could not be loaded.
            genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            genFun.RunScript(Me, "ShowError('Error','The report could not be loaded.');", True)

        End Try


    End Sub

    ''' <summary>
    ''' Builds the patient header table from the request's Pt_No and ipno and returns it as a
    ''' string. It returns Nothing when an exception has been caught and logged.
    ''' </summary>
    Public Function GenerateIpPatientInfo(Optional ByVal type As String = "") As String
        Dim objInPatientBLL As New InPatientBLL
        ' Each variable in this declaration gets its own new empty DataTable. So when no admission
        ' is found, dtPatientInfo still has zero rows, and the check further down closes the table
        ' instead of failing.
        Dim dtPatientInfo, dtAdmissions As New DataTable
        Dim sb As String = ""
        Dim genFunc As New GenFunction
        Dim dtTemp As New DataTable
        Dim htmlData As String = ""
        Dim dtprocess As New DataTable

        Try

            sb = ""

            sb &= "<table width='100%' class='CommonTable  TableData' style='margin-top:10px;padding:0px'>"
            sb &= "<tbody><tr>"
            ' The Patient ID label is always written. Its value cell is added only in the branches
            ' below that actually fetch patient data.
            sb &= "<td bgcolor='#F5F5F5' class='style1'>Patient ID</td>"
            'Gettinf patient info from Inpatientinfo and also from ip_admission table because data is differnt

            If Request("ipno") Is Nothing Then
                ' Without ipno, the admissions are listed by Pt_No and the IP_NO of the first row
                ' returned is used. Which admission that is depends on the row order
                ' GetPatientAdmissionsList gives.
                dtAdmissions = objInPatientBLL.GetPatientAdmissionsList(Request("Pt_No"))
                If dtAdmissions.Rows.Count > 0 Then
                    dtPatientInfo = objInPatientBLL.GetInPatientInfo(dtAdmissions.Rows(0)("IP_NO").ToString())

                    sb &= "<td><strong>" & Server.HtmlEncode(Request("Pt_No").ToString()) & "</strong></td>"
                End If
            Else
                ' When ipno is present, the header data is fetched directly for that admission,
                ' with the value read from the query string.
                dtPatientInfo = objInPatientBLL.GetInPatientInfo(Request.QueryString("ipno").ToString())
                sb &= "<td><strong>" & Server.HtmlEncode(Request("Pt_No").ToString()) & "</strong></td>"
            End If


            ' For example, with no ipno and no admissions, only the Patient ID label cell exists,
            ' and the Else below closes the row and the table, giving a one-cell header.
            If dtPatientInfo.Rows.Count > 0 Then
                sb &= "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"

                If (Not IsDBNull(dtPatientInfo.Rows(0)("PatientName"))) Then
                    ' Proper case capitalises the first letter of each word and lowers the rest,
                    ' so a name stored in capitals prints in mixed case.
                    sb &= "<td width='37%'><strong>" & Server.HtmlEncode(StrConv(dtPatientInfo.Rows(0)("PatientName").ToString(), VbStrConv.ProperCase)) & "</strong></td>"
                Else
                    sb &= "<td width='37%'><strong></strong></td>"
                End If
                sb &= "</tr>"
                'Spearte rowData
                sb &= " <tr>"
                sb &= "<td bgcolor='#F5F5F5' class='style1'>IP No.</td>"
                ' The IP number printed is the one of the admission row found.
                sb &= " <td><strong>" & Server.HtmlEncode(dtPatientInfo.Rows(0)("InPatient_ID").ToString()) & "</strong></td>"
                sb &= "<td bgcolor='#F5F5F5'>Admit Date</td>"
                If (Not IsDBNull(dtPatientInfo.Rows(0)("AdmitDate"))) Then
                    ' The admit date is formatted through GetDateString with a pattern that
                    ' includes seconds, unlike the dates in the report body.
                    sb &= "<td><strong>" & genFunc.GetDateString(CDate(dtPatientInfo.Rows(0)("AdmitDate")), "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>"
                Else
                    sb &= "<td><strong></strong></td>"
                End If

                sb &= "</tr>"
                'Spearte rowData
                sb &= " <tr>"
                sb &= "<td bgcolor='#F5F5F5'>Room</td>"
                If (Not IsDBNull(dtPatientInfo.Rows(0)("RMC_DESC"))) Then
                    sb &= " <td><strong>" & Server.HtmlEncode(dtPatientInfo.Rows(0)("RMC_DESC").ToString()) & "</strong></td>"
                Else
                    sb &= " <td><strong></strong></td>"
                End If

                sb &= "<td bgcolor='#F5F5F5'>Bed</td>"
                If (Not IsDBNull(dtPatientInfo.Rows(0)("BedNo"))) Then
                    sb &= " <td><strong>" & Server.HtmlEncode(dtPatientInfo.Rows(0)("BedNo").ToString()) & "</strong></td>"
                Else
                    sb &= " <td><strong></strong></td>"
                End If

                sb &= "</tr>"


                sb &= " </tbody></table>"

            Else
                sb &= "</tr> </tbody></table>"
            End If

            ' Assigning to the function name sets the return value. On success, both branches
            ' above end with a closed tbody and table.
            GenerateIpPatientInfo = sb
        Catch ex As Exception
            genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On failure, the partial HTML built so far is discarded and Nothing is returned after
            ' the exception is logged.
            GenerateIpPatientInfo = Nothing
        End Try
    End Function

#End Region

End Class
