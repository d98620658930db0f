' Renders a patient's recorded tube activities as a single HTML table string for a print preview
' page. The one method asks LinesAndTubesCareBLL for the form serial rows matching the Form, PtNo,
' IPNo, DoCode and optional FormSlno values. For each serial it then fetches the activity rows,
' and for each activity it fetches the list of headings to print. Each heading picks which columns
' of the activity row become a label, colon and value row, and "Y" flag columns are joined into
' comma-separated text. On any exception the error is logged through GenFunction and Nothing is
' returned, so a caller sees one of three results: the no-data message, the table markup, or
' Nothing.
Imports Microsoft.VisualBasic
Imports System.Data

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Security.AccessControl
Imports System.Security
Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text


Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Custom Methods"
    ''' <summary>
    ''' Returns a string of markup meant to be placed into the page as it stands. FormSlno defaults
    ''' to an empty string and is passed unchanged to GetFormSerialNo.
    ''' </summary>
    Public Function LoadNasoOrogastricTube(ByVal Form As String, ByVal PtNo As String, _
                         ByVal IPNo As String, ByVal DoCode As String, Optional ByVal FormSlno As String = "") As String
        Dim objLinesTubes As New LinesAndTubesCareBLL
        Dim dt As New DataTable
        Dim dtFormSerial As New DataTable
        Dim dtHeadingSerial As New DataTable
        Dim strHTML As New StringBuilder
        Dim i As Integer
        Try
            ' Each serial row found here drives one pass of the outer loop, and its LCN_SLNO value
            ' keys the activity query for that pass.
            dtFormSerial = objLinesTubes.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            ' A Nothing result skips the no-data message. The later Rows access then throws, the
            ' Catch block logs it and the function returns Nothing.
            If Not dtFormSerial Is Nothing Then
                If dtFormSerial.Rows.Count = 0 Then
                    strHTML.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
                    Return strHTML.ToString
                End If
            End If
            ' These two divs and the table are closed only after the outer loop. Every row written
            ' below therefore lands in this one table, whatever number of serials and activities
            ' there are.
            strHTML.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
            strHTML.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
            strHTML.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
            For i = 0 To dtFormSerial.Rows.Count - 1
                ' One database query runs per serial row. A serial whose query returns no rows
                ' contributes only the blank line appended after this block.
                dt = objLinesTubes.GetNasoOrogastricTube(dtFormSerial.Rows(i)("LCN_SLNO").ToString, "Y")
                If dt.Rows.Count > 0 Then
                    For Each dRow As DataRow In dt.Rows
                        ' The header colour tells the activities apart: "Assisted for Insertion"
                        ' gets the darker blue bar and every other activity gets the lighter one.
                        ' Both bars span all three columns and show the activity date on the
                        ' right.
                        If dRow("Activity") = "Assisted for Insertion" Then
                            strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                            strHTML.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3' ")
                            strHTML.AppendLine(">" & dRow("Activity").ToString & "<span style='float:right'>Activity Date: " & dRow("LND_ACTIVITYDATE").ToString & "")
                            strHTML.AppendLine("</span></td></tr>")
                        Else
                            strHTML.AppendLine("<tr style='page-break-inside: avoid;'><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                            strHTML.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3' ")
                            strHTML.AppendLine(">" & dRow("Activity").ToString & "<span style='float:right'>Activity Date: " & dRow("LND_ACTIVITYDATE").ToString & "")
                            strHTML.AppendLine("</span></td></tr>")
                        End If
                        Dim dtHeadLines As DataTable
                        ' The headings are looked up per activity row by form and activity name.
                        ' That table, not the row's columns, decides which fields print and in
                        ' what order. A heading whose text matches none of the branches below
                        ' writes nothing but the closing row tag.
                        dtHeadLines = objLinesTubes.GetLeftHeadlines(Form, dRow("ACTIVITY").ToString)

                        For Each LHeadrow As DataRow In dtHeadLines.Rows
                            ' Each of the eight size flags adds its label with a trailing comma,
                            ' except 18F, which has none. For example, with 6F and 10F set the
                            ' value builds "6F,10F,", becomes "6F,10F" after trimming and "6F,
                            ' 10F" after the replace. With no flag set the string stays empty and
                            ' no row is written.
                            If LHeadrow("LTC_SUBDESC").ToString = "Size" Then
                                Dim strSize As String = ""
                                If dRow("LNC_SIZE5F").ToString = "Y" Then
                                    strSize = "5F,"
                                End If
                                If dRow("LNC_SIZE6F").ToString = "Y" Then
                                    strSize = strSize & "6F,"
                                End If
                                If dRow("LNC_SIZE8F").ToString = "Y" Then
                                    strSize = strSize & "8F,"
                                End If
                                If dRow("LNC_SIZE10F").ToString = "Y" Then
                                    strSize = strSize & "10F,"
                                End If
                                If dRow("LNC_SIZE12F").ToString = "Y" Then
                                    strSize = strSize & "12F,"
                                End If
                                If dRow("LNC_SIZE14F").ToString = "Y" Then
                                    strSize = strSize & "14F,"
                                End If
                                If dRow("LNC_SIZE16F").ToString = "Y" Then
                                    strSize = strSize & "16F,"
                                End If
                                If dRow("LNC_SIZE18F").ToString = "Y" Then
                                    strSize = strSize & "18F"
                                End If
                                ' The trim has to come before the replace. Otherwise the trailing
                                ' comma would already have become ", " and would no longer be
                                ' trimmed.
                                strSize = strSize.TrimEnd(",")
                                strSize = strSize.Replace(",", ", ")
                                If strSize <> "" Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strSize & "")
                                    strHTML.AppendLine("</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Inserted Through" Then
                                Dim strInstThru As String = ""
                                If dRow("LNC_INSERTEDTHRUGHRIGHTNOSTRIL").ToString = "Y" Then
                                    strInstThru = "Right Nostril,"
                                End If
                                If dRow("LNC_INSERTEDTHRUGHLEFTNOSTRIL").ToString = "Y" Then
                                    strInstThru = strInstThru & "Left Nostril,"
                                End If
                                If dRow("LNC_INSERTEDTHRUGHORALACTIVITY").ToString = "Y" Then
                                    strInstThru = strInstThru & "Oral Activity"
                                End If
                                strInstThru = strInstThru.TrimEnd(",")
                                strInstThru = strInstThru.Replace(",", ", ")
                                If strInstThru <> "" Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strInstThru & "")
                                    strHTML.AppendLine("</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Tube Placement" Then
                                Dim strTube As String = ""
                                If dRow("LNC_TUBEPLACEINTACT").ToString = "Y" Then
                                    strTube = "Intact & Patent,"
                                End If
                                If dRow("LNC_TUBEPLACESTOMACH").ToString = "Y" Then
                                    strTube = strTube & "Placed in Stomach,"
                                End If
                                If dRow("LNC_TUBEPLACEKINKED").ToString = "Y" Then
                                    strTube = strTube & "Kinked,"
                                End If
                                If dRow("LNC_TUBEPLACEOCCLUSION").ToString = "Y" Then
                                    strTube = strTube & "Occlusion,"
                                End If
                                If dRow("LNC_TUBEPLACEDISLODGED").ToString = "Y" Then
                                    strTube = strTube & "Dislodged,"
                                End If
                                If dRow("LNC_TUBEPLACEACCIDENTALREMOVAL").ToString = "Y" Then
                                    strTube = strTube & "Accidental Removal"
                                End If
                                strTube = strTube.TrimEnd(",")
                                strTube = strTube.Replace(",", ", ")
                                If strTube <> "" Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strTube & "")
                                    strHTML.AppendLine("</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Confirmation" Then
                                Dim strConfirm As String = ""

                                If dRow("LNC_CONFIRMATIONASPIRATION").ToString = "Y" Then
                                    strConfirm = "Aspiration,"
                                End If
                                If dRow("LNC_CONFIRMATIONASCULTATION").ToString = "Y" Then
                                    strConfirm = strConfirm & "Ascultation,"
                                End If
                                If dRow("LNC_CONFIRMATIONXRAY").ToString = "Y" Then
                                    strConfirm = strConfirm & "X ray"
                                End If
                                strConfirm = strConfirm.TrimEnd(",")
                                strConfirm = strConfirm.Replace(",", ", ")
                                If strConfirm <> "" Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" & strConfirm & "")
                                    strHTML.AppendLine("</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Care" Then
                                Dim strCare As String = ""
                                If dRow("LNC_CAREFLUSHED").ToString = "Y" Then
                                    strCare = "Flushed,"
                                End If
                                If dRow("LNC_CARESECURED").ToString = "Y" Then
                                    strCare = strCare & "Secured,"
                                End If
                                If dRow("LNC_CARECONTINUOUSDRAINAGE").ToString = "Y" Then
                                    strCare = strCare & "Continuous Drainage,"
                                End If
                                If dRow("LNC_CAREADHESIVECHANGED").ToString = "Y" Then
                                    strCare = strCare & "Adhesive changed,"
                                End If
                                If dRow("LNC_CAREREMOVED").ToString = "Y" Then
                                    strCare = strCare & "Removed"
                                End If
                                strCare = strCare.TrimEnd(",")
                                strCare = strCare.Replace(",", ", ")
                                If strCare <> "" Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strCare & "")
                                    strHTML.AppendLine("</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Others" Then
                                If Not IsDBNull(dRow("LNC_OTHERREMARKS")) Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;' ")
                                    strHTML.AppendLine(">" & HttpUtility.HtmlEncode(dRow("LNC_OTHERREMARKS").ToString) & "</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Activity date and time" Then
                                If Not IsDBNull(dRow("LND_ACTIVITYDATE")) Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;' >" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td> : </td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                    strHTML.AppendLine(">" & dRow("LND_ACTIVITYDATE").ToString & "</td>")
                                End If
                            ElseIf LHeadrow("LTC_SUBDESC").ToString = "Activity done by" Then
                                ' The row prints when either name column holds a value. The value
                                ' cell itself depends only on LNC_PERFORMEDBY, so a row can print
                                ' with an empty cell.
                                If Not IsDBNull(dRow("doc_name")) Or Not IsDBNull(dRow("NR_NAME")) Then
                                    strHTML.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                    strHTML.AppendLine("padding-left:10px; width:20%;'>" & LHeadrow("LTC_SUBDESC").ToString & "</td>")
                                    strHTML.AppendLine("<td>:</td>")
                                    strHTML.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                    ' "D" selects doc_name and "N" selects NR_NAME. Both names are
                                    ' HTML-encoded. Any other code leaves the cell empty.
                                    If dRow("LNC_PERFORMEDBY").ToString = "D" Then
                                        strHTML.AppendLine(">" & HttpUtility.HtmlEncode(dRow("doc_name").ToString) & "</td>")
                                    ElseIf dRow("LNC_PERFORMEDBY").ToString = "N" Then
                                        strHTML.AppendLine(">" & HttpUtility.HtmlEncode(dRow("NR_NAME").ToString) & "</td>")
                                    Else
                                        strHTML.AppendLine("></td>")
                                    End If
                                End If
                            End If
                            ' This tag is appended after every heading, including headings whose
                            ' branch wrote no opening row because their value was empty or null.
                            strHTML.AppendLine("</tr>")

                        Next
                        ' The spacer row separates consecutive activities in the printed table.
                        strHTML.AppendLine("<tr><td colspan='3'><br></td></tr>")
                    Next
                End If
                ' AppendLine with no argument adds only a line break to the string and no markup.
                strHTML.AppendLine()
            Next
            strHTML.AppendLine("</table>")
            strHTML.AppendLine("</div></div>")
            Return strHTML.ToString
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            ' The log entry records the method name, the exception message, the request's raw URL
            ' and the exception source, and also passes the exception object itself. No details
            ' are shown on the page.
            objGenFunction.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
            ' Nothing is returned here instead of the no-data div or an empty string, so the
            ' caller has to check for it before using the result.
            Return Nothing
        End Try
    End Function
#End Region


End Class
