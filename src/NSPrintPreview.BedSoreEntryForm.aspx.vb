' Builds the printable bed sore entry form for an inpatient and places it in the page's print
' area. The method reads an HTML template from the site's html folder and fills its bracketed
' tokens in order: hospital details first, then a demographics table, then the bed sore sections,
' then the doctor block, and last the print date and user name. Each bed sore section is built in
' one shared StringBuilder, put in place of its token, and cleared before the next section starts.
' The finished string is assigned to PrintAreaDiv only at the very end, and any exception along
' the way is logged.
Imports System
Imports System.Data
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Globalization
Imports System.Text
Imports System.IO

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "IPBed Sore Entry Form Print"
    ''' <summary>
    ''' Fills the bed sore template for one record. _ptno, Ipno and slno pick the bed sore row
    ''' through LoadBedSoresDetailsforPrint, where slno defaults to an empty string when not given.
    ''' _docode selects the doctor shown in the footer. The demographics table is not keyed by Ipno:
    ''' it uses the IP_NO request value.
    ''' </summary>
    Private Sub LoadBedSoreEntryForm(ByVal _ptno As String, ByVal Ipno As String, ByVal _docode As String, Optional ByVal slno As String = "")
        ' Several of these locals (hbll, pbll, sb1, sBll, objLogo, sbm and others) are declared
        ' here for the whole method, so their scope covers both the Try body and the Catch.
        Dim hbll As New Cylaza.Mediware.CAS.Domain.HospitalBLL
        Dim pbll As New Cylaza.Mediware.CAS.Domain.PatientBLL
        Dim dtHospital As New DataTable
        Dim strHtml As String = ""
        ' sb is shared by every bed sore section below. Each section appends to it, reads it with
        ' ToString for its Replace, and then clears it, so a missed Clear would carry one
        ' section's markup into the next.
        Dim sb As New System.Text.StringBuilder
        Dim sb1 As New System.Text.StringBuilder
        Dim sBll As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim fname As String = ""
        Dim hname As String = ""
        Dim fheight As Integer = 0
        Dim val As String = ""
        Dim filename As String = ""
        Dim ftype As String = ""
        Dim fheight1 As Integer = 0
        Dim objLogo As New DataTable
        Dim sbm As New System.Text.StringBuilder
        Dim gn As New GenFunction
        Try
            ' Empties the title span so that no earlier text shows above the print area.
            spTitle.InnerText = ""
            Dim yourFile As FileInfo
            Dim ReadFile As StreamReader
            Dim srpath As String = ""
            Dim strcontent As String = ""
            ' Server.MapPath("~") gives the physical root of the application, so the template is
            ' read from the html folder under that root.
            srpath = Server.MapPath("~") & "\html\"
            val = Request.QueryString("type")
            Dim Filename1 = "NSBedSoresentryform.html"
            yourFile = New FileInfo(srpath & Filename1)
            ReadFile = yourFile.OpenText()
            ' The template text is HTML-decoded on load, so any entities it holds become literal
            ' characters before tokens are searched and replaced.
            strHtml = Server.HtmlDecode(ReadFile.ReadToEnd)
            ' The reader is closed by hand. An exception thrown by ReadToEnd or HtmlDecode jumps
            ' to the Catch before this line runs.
            ReadFile.Close()
            ' Hospital details are applied to the template before any patient data is added.
            gn.HospitalInformation(strHtml, "")
            Dim strTodate As String = ""
            Dim strFromDate As String = ""
            Dim ename As String = ""
            ''Inpatient demographics Details
            Dim str As String
            Dim ipbll As New Cylaza.Mediware.CAS.Domain.InPatientBLL
            Dim IPDS As New DataTable
            Dim Sage As String = ""
            ' Request("IP_NO") looks through the query string, form, cookies and server variables.
            ' A missing key compares equal to "" in VB, so IPDS stays an empty table and the
            ' demographics table is skipped.
            If Request("IP_NO") <> "" Then
                IPDS = ipbll.GetInPatientInfo(Request.Item("IP_NO"))
            End If
            ' Only the first row of the inpatient lookup is used. With no rows, str is never
            ' assigned.
            If IPDS.Rows.Count > 0 Then
                ''Patient information Details
                If IPDS.Rows(0)("YearAge") > 0 Then
                    Sage = IPDS.Rows(0)("YearAge") & " Years"
                End If
                If IPDS.Rows(0)("MonthAge") > 0 Then
                    If Sage <> "" Then
                        Sage = Sage & ", "
                    End If
                    Sage = Sage & IPDS.Rows(0)("MonthAge") & " Months"
                End If
                If IPDS.Rows(0)("DayAge") > 0 Then
                    If Sage <> "" Then
                        Sage = Sage & ", "
                    End If
                    Sage = Sage & IPDS.Rows(0)("DayAge") & " Days"
                End If
                ' Sets up a two-row-pair table with four columns: a label and a value for each of
                ' two fields per row.
                str = "<table class='TableData' style='width:98%;margin-left:0%;'>"
                str = str & "<tr width='10%' bgcolor='#F5F5F5'>"

                str = str & "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"
                If Not IsDBNull(IPDS.Rows(0)("PatientName")) Then
                    ' StrConv with vbProperCase capitalises the first letter of each word and
                    ' lowers the rest, so "ABC XYZ" prints as "Abc Xyz". The result is then
                    ' HTML-encoded.
                    str = str & "<td width='37%'><strong>" & Server.HtmlEncode(StrConv(IPDS.Rows(0)("PatientName").ToString, vbProperCase)) & "</strong></td>"
                Else
                    str = str & "<td width='37%'><strong></strong></td>"
                End If
                str = str & "<td width='10%' bgcolor='#F5F5F5'>Age/Gender</td>"
                If Not IsDBNull(IPDS.Rows(0)("Sex")) Then
                    ' Sage is built only from numbers and fixed words, so it goes in without
                    ' HtmlEncode. The gender text comes from GetGender.
                    str = str & "<td width='37%'><strong>" & Sage & " /" & GetGender(IPDS.Rows(0)("Sex")) & "</strong></td>"
                Else
                    str = str & "<td width='37%'><strong></strong></td>"
                End If
                str = str & "</tr>"


                str = str & " <tr>"
                str = str & "<td bgcolor='#F5F5F5' class='style1'>IP No.</td>"
                If Not IsDBNull(IPDS.Rows(0)("InPatient_ID")) Then
                    str = str & " <td><strong>" & Server.HtmlEncode(IPDS.Rows(0)("InPatient_ID").ToString) & "</strong></td>"
                Else
                    str = str & "<td><strong></strong></td>"
                End If
                str = str & "<td bgcolor='#F5F5F5'>Admit Date</td>"
                If Not IsDBNull(IPDS.Rows(0)("AdmitDate")) Then
                    ' The admit date is formatted through GenFunction.GetDateString with a
                    ' day-first pattern, a 12-hour clock and an AM/PM designator.
                    str = str & "<td><strong>" & gn.GetDateString(CDate(IPDS.Rows(0)("AdmitDate")), "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>"
                Else
                    str = str & "<td><strong></strong></td>"
                End If

                str = str & "</tr>"
                str = str & " <tr>"
                str = str & "<td bgcolor='#F5F5F5'>Consultant</td>"
                If Not IsDBNull(IPDS.Rows(0)("DoctorName")) Then
                    str = str & " <td><strong>" & Server.HtmlEncode(IPDS.Rows(0)("DoctorName").ToString) & "</strong></td>"
                Else
                    str = str & " <td><strong></strong></td>"
                End If
                str = str & "<td bgcolor='#F5F5F5'>Bed</td>"
                If Not IsDBNull(IPDS.Rows(0)("BedNo")) Then
                    str = str & " <td><strong>" & Server.HtmlEncode(IPDS.Rows(0)("BedNo").ToString) & "</strong></td>"
                Else
                    str = str & " <td><strong></strong></td>"
                End If

                str = str & "</tr>"
                str = str & "</table>"
            End If
            ' When no inpatient row was found, str is Nothing. String.Replace with a null
            ' replacement removes the token, so the patient table area is left blank.
            strHtml = strHtml.Replace("[tableIPPatientInfo]", str)
            ''Bed sorebed
            Dim NSBedSoreBll As New Cylaza.Mediware.CAS.Domain.NSBedSoresentryformBLL
            Dim NSBedSoreDto As New Cylaza.Mediware.CAS.Core.NSBedSoresentryformDto
            Dim dtBedSore As New DataTable
            ' Loads the bed sore record for this patient, inpatient number and serial number.
            ' Every section below reads only row 0.
            dtBedSore = NSBedSoreBll.LoadBedSoresDetailsforPrint(_ptno, Ipno, slno)
            If dtBedSore.Rows.Count > 0 Then
                If Not IsDBNull(dtBedSore.Rows(0)("BSC_DIAGNOSIS")) Then
                    sb.AppendLine("<td class='HeadText' style='width:20%;' ><h1 class='HeadText'> Diagnosis</h1>   </td>")
                    sb.AppendLine("<td class='HeadText' > :  </td>")
                    sb.AppendLine("<td class='SubTextStyle'style='width:100% !important;' >  " & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_DIAGNOSIS").ToString) & " </td>")
                    ' The search text includes the two spaces in front of the token, so it matches
                    ' only where the template has that exact prefix, and the spaces are replaced
                    ' along with the token.
                    strHtml = strHtml.Replace("  [Diagnosis]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("  [Diagnosis]", "")
                End If
                sb.Clear()

                ' The patient history follows the same pattern as the diagnosis: a heading cell, a
                ' colon cell and an encoded value cell, or removal of the token when the column is
                ' DBNull.
                If Not IsDBNull(dtBedSore.Rows(0)("BSC_HISTORYOFPATIENT")) Then
                    sb.AppendLine("<td class='HeadText' >  <h1 class='HeadText'> History  of the patient</h1>  </td>")
                    sb.AppendLine("<td class='HeadText' > :  </td>")
                    sb.AppendLine("<td class='SubTextStyle' >  " & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_HISTORYOFPATIENT").ToString) & " </td>")
                    strHtml = strHtml.Replace("  [Historyofthepatient]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("  [Historyofthepatient]", "")
                End If
                sb.Clear()

                ' When a Braden Scale Score is present, an "Assessment" subheading row comes in
                ' front of the score row. The subheading therefore appears only when a score is
                ' stored.
                If Not IsDBNull(dtBedSore.Rows(0)("BSN_BRADENSCALESCORE")) Then
                    sb.AppendLine("<tr> ")
                    sb.AppendLine("<td  style='height:12px;' colspan='2'>  <h1 class='SubText'> Assessment</h1>  </td>")
                    sb.AppendLine("</tr> ")
                    sb.AppendLine("<td class='HeadText' style='width:40%;' >  <h1 class='HeadText'> Braden Scale Score</h1>  </td>")
                    sb.AppendLine("<td class='HeadText' > :  </td>")
                    sb.AppendLine("<td class='SubTextStyle' >  " & Server.HtmlEncode(dtBedSore.Rows(0)("BSN_BRADENSCALESCORE").ToString) & " </td>")
                    strHtml = strHtml.Replace(" [BradenScaleScore]", sb.ToString)
                Else
                    strHtml = strHtml.Replace(" [BradenScaleScore]", "")
                End If
                sb.Clear()

                If Not IsDBNull(dtBedSore.Rows(0)("BSC_DAILYSKININSPECTION")) Then
                    ' A stored False prints "Yes" and a stored True prints "No". The token is
                    ' replaced with whatever sb holds at that point.
                    If dtBedSore.Rows(0)("BSC_DAILYSKININSPECTION") = False Then
                        sb.AppendLine("<td class='HeadText' >  <h1 class='HeadText'> Daily Skin Inspection</h1>  </td>")
                        sb.AppendLine("<td class='HeadText' > :  </td>")
                        sb.AppendLine("<td class='SubTextStyle'>  Yes </td>")
                    ElseIf dtBedSore.Rows(0)("BSC_DAILYSKININSPECTION") = True Then
                        sb.AppendLine("<td class='HeadText' >  <h1 class='HeadText'> Daily Skin Inspection</h1>  </td>")
                        sb.AppendLine("<td class='HeadText' > :  </td>")
                        sb.AppendLine("<td class='SubTextStyle'> No </td>")
                    Else
                        strHtml = strHtml.Replace(" [DailySkinInspection]", "")
                    End If
                    ' This Replace searches for the token without a leading space, unlike the
                    ' DBNull branch below, which searches with one.
                    strHtml = strHtml.Replace("[DailySkinInspection]", sb.ToString)
                Else
                    strHtml = strHtml.Replace(" [DailySkinInspection]", "")
                End If

                sb.Clear()
                ' The Location of Wound table is emitted only if at least one of the ten side
                ' flags (five sites, RT and LT each) is True. Otherwise the token is removed.
                If (dtBedSore.Rows(0)("BSC_SACRUMRT") = True) Or (dtBedSore.Rows(0)("BSC_SACRUMLT") = True) Or (dtBedSore.Rows(0)("BSC_TROCHANTERRT") = True) Or (dtBedSore.Rows(0)("BSC_TROCHANTERLT") = True) Or (dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSRT") = True) Or (dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSLT") = True) Or (dtBedSore.Rows(0)("BSC_ISCHIUMRT") = True) Or (dtBedSore.Rows(0)("BSC_ISCHIUMLT") = True) Or (dtBedSore.Rows(0)("BSC_ELBOWRT") = True) Or (dtBedSore.Rows(0)("BSC_ELBOWLT") = True) Then
                    sb.AppendLine("<table id='TblLocationofwound' class='TableData' style='width:50%;margin-left:0%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;' colspan='2' ><h1 class='SubText'>Location of Wound </h1></td>")
                    sb.AppendLine("<td></td>")
                    sb.AppendLine("<td></td>")
                    sb.AppendLine("</tr>")
                    ' Each site gets a row when either of its sides is set. An unset side still
                    ' emits an empty cell so the RT and LT columns stay aligned. For example,
                    ' Sacrum with RT True and LT False gives the cells "Sacrum", "RT" and an empty
                    ' cell.
                    If (dtBedSore.Rows(0)("BSC_SACRUMRT") = True) Or (dtBedSore.Rows(0)("BSC_SACRUMLT") = True) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;'>Sacrum</td>")
                        If dtBedSore.Rows(0)("BSC_SACRUMRT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>RT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        If dtBedSore.Rows(0)("BSC_SACRUMLT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>LT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        sb.AppendLine("</tr>")

                    End If
                    ' Same row rule for Trochanter: a row appears when either side is set, with RT
                    ' and LT cells in fixed positions.
                    If (dtBedSore.Rows(0)("BSC_TROCHANTERRT") = True) Or (dtBedSore.Rows(0)("BSC_TROCHANTERLT") = True) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;'>Trochanter</td>")
                        If dtBedSore.Rows(0)("BSC_TROCHANTERRT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>RT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        If dtBedSore.Rows(0)("BSC_TROCHANTERLT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>LT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        sb.AppendLine("</tr>")

                    End If
                    ' Same row rule for Lateral malleolus.
                    If (dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSRT") = True) Or (dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSLT") = True) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;'>Lateral malleolus</td>")
                        If dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSRT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>RT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        If dtBedSore.Rows(0)("BSC_LATERALMALLEOLUSLT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>LT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        sb.AppendLine("</tr>")

                    End If
                    ' Same row rule for Ischium.
                    If (dtBedSore.Rows(0)("BSC_ISCHIUMRT") = True) Or (dtBedSore.Rows(0)("BSC_ISCHIUMLT") = True) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;'>Ischium</td>")
                        If dtBedSore.Rows(0)("BSC_ISCHIUMRT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>RT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        If dtBedSore.Rows(0)("BSC_ISCHIUMLT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>LT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        sb.AppendLine("</tr>")

                    End If
                    ' Same row rule for Elbow. It is the last site before the table is closed.
                    If (dtBedSore.Rows(0)("BSC_ELBOWRT") = True) Or (dtBedSore.Rows(0)("BSC_ELBOWLT") = True) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='SubTextStyle' align='left' style='width:40%;'>Elbow</td>")
                        If dtBedSore.Rows(0)("BSC_ELBOWRT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>RT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        If dtBedSore.Rows(0)("BSC_ELBOWLT") = True Then
                            sb.AppendLine("<td class='SubTextStyle'>LT</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("</table>")
                    ' The wound table replaces the token, including its leading space.
                    strHtml = strHtml.Replace(" [Locationofwound]", sb.ToString)
                Else
                    strHtml = strHtml.Replace(" [Locationofwound]", "")
                End If
                sb.Clear()

                ''Patient Developed pressure ulcer
                If Not IsDBNull(dtBedSore.Rows(0)("BSN_PRESSUREULCER")) Then
                    ' Puts the stored number into a sentence. A value of 4 prints as "Patient
                    ' developed pressure ulcer 4 days after admission." The value is encoded and
                    ' its text is otherwise left as stored.
                    sb.AppendLine("<td class='HeadText' colspan='6'> Patient developed pressure ulcer &nbsp; " & Server.HtmlEncode(dtBedSore.Rows(0)("BSN_PRESSUREULCER").ToString) & " &nbsp; days after admission. </td>")
                    strHtml = strHtml.Replace(" [Pressureulcer]", sb.ToString)
                Else
                    strHtml = strHtml.Replace(" [Pressureulcer]", "")
                End If
                sb.Clear()
                ' The size row is built when either the length or the width is present. For
                ' example, length 3 with no width gives "Size | Length | : | 3 cm" followed by two
                ' empty cells where the width would be.
                If Not IsDBNull(dtBedSore.Rows(0)("BSN_LENGTH")) Or Not IsDBNull(dtBedSore.Rows(0)("BSN_WIDTH")) Then
                    If Not IsDBNull(dtBedSore.Rows(0)("BSN_LENGTH")) Then
                        sb.AppendLine("<td class='' style='height:15px;'> <h1 class='SubText' style='width:30;'>Size </h1></td>")
                        sb.AppendLine("<td class='HeadText'>Length</td>")
                        sb.AppendLine("<td class='SubTextStyle'>:</td>")
                        sb.AppendLine("<td class='SubTextStyle'> " & Server.HtmlEncode(dtBedSore.Rows(0)("BSN_LENGTH").ToString) & " cm </td>")
                    Else
                        sb.AppendLine("<td ></td>")
                        sb.AppendLine("<td> </td>")
                    End If
                    If Not IsDBNull(dtBedSore.Rows(0)("BSN_WIDTH")) Then
                        sb.AppendLine("<td class='HeadText'>Width</td>")
                        sb.AppendLine("<td class='SubTextStyle'>:</td>")
                        sb.AppendLine("<td class='SubTextStyle'> " & Server.HtmlEncode(dtBedSore.Rows(0)("BSN_WIDTH").ToString) & " cm </td>")
                    Else
                        sb.AppendLine("<td ></td>")
                        sb.AppendLine("<td> </td>")
                    End If
                    strHtml = strHtml.Replace(" [LengthWidth]", sb.ToString)
                Else
                    strHtml = strHtml.Replace(" [LengthWidth]", "")
                End If

                sb.Clear()
                ' The Stage table lists one row for each stage flag that is True. More than one
                ' stage can print if several flags are set. With no flag set, the token is
                ' removed.
                If (dtBedSore.Rows(0)("BSC_STAGE1") = True) Or (dtBedSore.Rows(0)("BSC_STAGE2") = True) Or (dtBedSore.Rows(0)("BSC_STAGE3") = True) Or (dtBedSore.Rows(0)("BSC_STAGE4") = True) Then
                    sb.AppendLine("<table id='TblStage' class='' style='width:98%;margin-left:0%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='' align='left' style='width:30%;' colspan='2' ><h1 class='SubText' style='width:30;'>Stage </h1></td>")
                    sb.AppendLine("</tr>")
                    If dtBedSore.Rows(0)("BSC_STAGE1") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'> Stage1</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_STAGE2") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'> Stage2</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_STAGE3") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>  Stage3</td>")
                        sb.AppendLine("</tr>")

                    End If
                    If dtBedSore.Rows(0)("BSC_STAGE4") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'> Stage4</td>")
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("</table>")
                    strHtml = strHtml.Replace("[Stage]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("[Stage]", "")
                End If
                sb.Clear()
                ' The Surrounding Skin table appears when any of the skin flags is True. Each True
                ' flag adds its own labelled row.
                If (dtBedSore.Rows(0)("BSC_DARK") = True) Or (dtBedSore.Rows(0)("BSC_DISCOLORED") = True) Or (dtBedSore.Rows(0)("BSC_ERYTHEMATOUS") = True) Or (dtBedSore.Rows(0)("BSC_INTACT") = True) Or (dtBedSore.Rows(0)("BSC_SWOLLEN") = True) Or (dtBedSore.Rows(0)("BSC_CHKSKINOTHER") = True) Or (dtBedSore.Rows(0)("BSC_CHKSKINOTHER") = True) Then
                    sb.AppendLine("<table id='TblSorroundingSkin' class='' style='width:98%;margin-left:0%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='' align='left' style='width:40%;' colspan='2' ><h1 class='SubText'>Surrounding Skin </h1></td>")
                    sb.AppendLine("</tr>")
                    If dtBedSore.Rows(0)("BSC_DARK") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Dark</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_DISCOLORED") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Discolored</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_ERYTHEMATOUS") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Erythematous</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_INTACT") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Intact</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_SWOLLEN") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Swollen</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' When the "other" checkbox is set, the free text in BSC_SKINOTHER is shown
                    ' after "OTHER :". If that text is DBNull, the row just reads "Other".
                    If dtBedSore.Rows(0)("BSC_CHKSKINOTHER") = True Then
                        If Not IsDBNull(dtBedSore.Rows(0)("BSC_SKINOTHER")) Then
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>OTHER : " & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_SKINOTHER").ToString) & "</td>")
                            sb.AppendLine("</tr>")
                        Else
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Other  </td>")
                            sb.AppendLine("</tr>")
                        End If
                    End If
                    sb.AppendLine("</table>")

                    strHtml = strHtml.Replace("[SorroundingSkin]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("[SorroundingSkin]", "")
                End If
                sb.Clear()
                ' The Contributing Factors table uses the same rule as Surrounding Skin: a header
                ' row, then one row per True flag.
                If dtBedSore.Rows(0)("BSC_BEDRIDDEN") = True Or dtBedSore.Rows(0)("BSC_MOVMENTRESTRICTED") = True Or dtBedSore.Rows(0)("BSC_URINARYINCONTINENCE") = True Or dtBedSore.Rows(0)("BSC_NUTRITION") = True Or dtBedSore.Rows(0)("BSC_PRONOUNCEBONY") = True Or dtBedSore.Rows(0)("BSC_CHKCONTFACTSOTHER") = True Then
                    sb.AppendLine("<table class='' id='TblContributingfactors' style='width:98%;margin-left:0%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='' align='left' style='width:40%;' colspan='2' ><h1 class='SubText'>Contributing Factors </h1></td>")
                    sb.AppendLine("</tr>")
                    If dtBedSore.Rows(0)("BSC_BEDRIDDEN") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Bedridden</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_MOVMENTRESTRICTED") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Movement Restricted</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_URINARYINCONTINENCE") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Urinary/Incontinence</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_NUTRITION") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Nutrition</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If dtBedSore.Rows(0)("BSC_PRONOUNCEBONY") = True Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Pronounce Bony Prominences</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The "other" contributing factor shows BSC_CONTFACTSOTHER when present and
                    ' falls back to a plain "Other" label.
                    If dtBedSore.Rows(0)("BSC_CHKCONTFACTSOTHER") = True Then
                        If Not IsDBNull(dtBedSore.Rows(0)("BSC_CONTFACTSOTHER")) Then
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'> OTHER : " & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_CONTFACTSOTHER").ToString) & "</td>")
                            sb.AppendLine("</tr>")
                        Else
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' align='left' style='width:40%;font-weight:bold;color:black;'>Other  </td>")
                            sb.AppendLine("</tr>")
                        End If
                    End If
                    sb.AppendLine("</table>")
                    strHtml = strHtml.Replace("[ContributingFactos]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("[ContributingFactos]", "")
                End If
                sb.Clear()
                ' Treatment and Preventions is driven by four free-text columns rather than flags.
                ' The table appears when any of them is non-null. Each non-null column adds a
                ' label, colon and value row.
                If Not IsDBNull(dtBedSore.Rows(0)("BSC_POSITIONCHANGING")) Or Not IsDBNull(dtBedSore.Rows(0)("BSC_PRESSUREREDUCTION")) Or Not IsDBNull(dtBedSore.Rows(0)("BSC_ANYOTHER")) Or Not IsDBNull(dtBedSore.Rows(0)("BSC_PATIENTOUTCOME")) Then
                    sb.AppendLine("<table id='TblTreatment' class='' style='width:100%;margin-left:0%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='' align='left' style='width:40%;' colspan='2' ><h1 class='SubText'>Treatment and Preventions </h1></td>")
                    sb.AppendLine("</tr>")
                    If Not IsDBNull(dtBedSore.Rows(0)("BSC_POSITIONCHANGING")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='HeadText align='left' style='width:40%;font-weight:bold;'>Position Changing</td>")
                        sb.AppendLine("<td style='font-weight:bold;color:black;' > : </td>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:100%;font-weight:bold;color:black;'>" & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_POSITIONCHANGING").ToString) & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dtBedSore.Rows(0)("BSC_PRESSUREREDUCTION")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='HeadText align='left' style='width:40%;font-weight:bold;'>Pressure Reduction Devices</td>")
                        sb.AppendLine("<td style='font-weight:bold;color:black;'> : </td>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:100%;font-weight:bold;color:black;'>" & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_PRESSUREREDUCTION").ToString) & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dtBedSore.Rows(0)("BSC_ANYOTHER")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='HeadText align='left' style='width:40%;font-weight:bold;'>Any Other</td>")
                        sb.AppendLine("<td style='font-weight:bold;color:black;'> : </td>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:100%;font-weight:bold;color:black;'>" & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_ANYOTHER").ToString) & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The Patient Outcome label cell uses the HeadText class with its own align
                    ' attribute, unlike the three rows above it.
                    If Not IsDBNull(dtBedSore.Rows(0)("BSC_PATIENTOUTCOME")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='HeadText' align='left' style='width:40%;'>Patient Outcome</td>")
                        sb.AppendLine("<td style='font-weight:bold;color:black;'> : </td>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:100%;font-weight:bold;color:black;'>" & Server.HtmlEncode(dtBedSore.Rows(0)("BSC_PATIENTOUTCOME").ToString) & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("</table>")
                    strHtml = strHtml.Replace("[TreatmentandPrevention]", sb.ToString)
                Else
                    strHtml = strHtml.Replace("[TreatmentandPrevention]", "")
                End If
                sb.Clear()
            Else
                ' With no bed sore record, each section token is removed. These searches use the
                ' bare tokens without leading spaces.
                strHtml = strHtml.Replace("[Stage]", "")
                strHtml = strHtml.Replace("[SorroundingSkin]", "")
                strHtml = strHtml.Replace("[ContributingFactos]", "")
                strHtml = strHtml.Replace("[TreatmentandPrevention]", "")
                strHtml = strHtml.Replace("[LengthWidth]", "")
                strHtml = strHtml.Replace("[Pressureulcer]", "")
                strHtml = strHtml.Replace("[Locationofwound]", "")
                strHtml = strHtml.Replace("[DailySkinInspection]", "")
                strHtml = strHtml.Replace("[BradenScaleScore]", "")
                strHtml = strHtml.Replace("[Historyofthepatient]", "")
                strHtml = strHtml.Replace("[Diagnosis]", "")
            End If
            ''Doctor Information
            Dim doctorbll As New Cylaza.Mediware.CAS.Domain.DoctorBLL
            Dim dtDoctor As New DataTable
            ' Builds a filter on DO_CODE, doubling any single quote in _docode inside the quoted
            ' literal. For example, D'01 becomes D''01. The other three arguments are passed as
            ' empty strings.
            dtDoctor = doctorbll.GetDatatable(" A.DO_CODE='" & Replace(_docode, "'", "''") & "'", "", "", "")
            ' There is no Else here. When no doctor row matches, [DSALU], [DoctorName],
            ' [DocQualification] and [Speciality] are left in the output exactly as written in the
            ' template.
            If dtDoctor.Rows.Count > 0 Then
                ' The salutation, name, qualification and speciality each come from row 0. Each
                ' one is HTML-encoded when present, or replaced with an empty string when DBNull.
                If Not IsDBNull(dtDoctor.Rows(0)("SalutAlias")) Then
                    strHtml = strHtml.Replace("[DSALU]", Server.HtmlEncode(dtDoctor.Rows(0)("SalutAlias").ToString))
                Else
                    strHtml = strHtml.Replace("[DSALU]", "")
                End If
                If Not IsDBNull(dtDoctor.Rows(0)("DocName")) Then
                    strHtml = strHtml.Replace("[DoctorName]", Server.HtmlEncode(dtDoctor.Rows(0)("DocName").ToString))
                Else
                    strHtml = strHtml.Replace("[DoctorName]", "")
                End If
                If Not IsDBNull(dtDoctor.Rows(0)("DocQualification")) Then
                    strHtml = strHtml.Replace("[DocQualification]", Server.HtmlEncode(dtDoctor.Rows(0)("DocQualification").ToString))
                Else
                    strHtml = strHtml.Replace("[DocQualification]", "")
                End If
                If Not IsDBNull(dtDoctor.Rows(0)("DocSpeciality")) Then
                    strHtml = strHtml.Replace("[Speciality]", Server.HtmlEncode(dtDoctor.Rows(0)("DocSpeciality").ToString))
                Else
                    strHtml = strHtml.Replace("[Speciality]", "")
                End If
            End If

            ' The invariant culture keeps the slashes and the AM/PM designator the same whatever
            ' the server's culture. For example, a time of 14:07:09 prints as 02:07:09 PM.
            strHtml = strHtml.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' The logged-in user name is read from session, proper-cased the same way as the
            ' patient name, and HTML-encoded.
            strHtml = strHtml.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), vbProperCase)))
            ' Passes GenFunction.RunScript a jQuery snippet that hides the element with id
            ' divsecClose on the client.
            gn.RunScript(Me, "$('#divsecClose').hide();", True)
            ' By this point sb has been cleared, or was never filled when there was no bed sore
            ' record. So sb is empty and [Details] is removed.
            strHtml = strHtml.Replace("[Details]", sb.ToString)
            ' This is the only place the page output is set. An exception anywhere above leaves
            ' PrintAreaDiv unchanged.
            PrintAreaDiv.InnerHtml = strHtml
        Catch ex As Exception
            Dim gnn As New GenFunction
            ' Logs the method name, the exception message and the raw request URL, together with
            ' the exception object. The exception is not rethrown, so the request carries on.
            gnn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region


End Class
