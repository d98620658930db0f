' Builds the HTML fragment for a print preview of drain and tube care records. The fragment is
' returned as a string. LinesAndTubesCareBLL supplies three levels of data. First come the form
' serial numbers for the given form, patient and admission. Each serial then yields its activity
' rows, and each activity name yields the subheadings set up for that form. The subheading rows
' control which fields print and in what order. Each match emits a label, colon and value row, and
' the Y/N flag columns are merged into comma-separated lists. An empty serial table gives a "No
' data found." notice, and any exception is logged and turns the result into Nothing.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "CAS"

#Region "LinesAndTubes"
    ''' <summary>
    ''' Returns one HTML string containing a single table inside two wrapper divs, or the no-data
    ''' div. All five arguments go unchanged to GetFormSerialNo, and Form is reused later to look up
    ''' subheadings. FormSlno defaults to an empty string when the caller omits it.
    ''' </summary>
    Function LoadDrainsTubes(ByVal Form As String, ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal FormSlno As String = "") As String
        ' One BLL instance serves all three lookups: serials, activities per serial and
        ' subheadings per activity.
        Dim objLn_LinesBll As New LinesAndTubesCareBLL
        Dim dtLh_SubHead As DataTable = New Data.DataTable
        Dim dtActivities As DataTable = New Data.DataTable
        Dim dtFormSlno As DataTable = New Data.DataTable

        ' Every fragment is added with AppendLine, so the returned markup has line breaks between
        ' pieces; browsers treat these as whitespace only.
        Dim strLines = New System.Text.StringBuilder()
        Try
            ' This table drives the outer loop; each of its rows must carry an LCN_SLNO column.
            dtFormSlno = objLn_LinesBll.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)

            ' The notice is written only when a table comes back with zero rows. Otherwise the
            ' table markup is opened below and closed after the loop.
            If dtFormSlno IsNot Nothing AndAlso dtFormSlno.Rows.Count = 0 Then
                strLines.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' These two divs and the table stay open across every serial and activity, and
                ' they are closed together after the outer loop.
                strLines.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                strLines.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                strLines.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                ' All serials add rows to the same table, so records from several forms print as
                ' one continuous list.
                For i As Integer = 0 To dtFormSlno.Rows.Count - 1

                    ' The LCN_SLNO value is passed as a string together with the literal flag "Y".
                    ' The columns read below (Activity, LDD_ACTIVITYDATE, the LDC_ flags,
                    ' doc_name, NR_NAME) must all exist in the result, or indexing throws and the
                    ' catch block returns Nothing.
                    dtActivities = objLn_LinesBll.GetDrainsTubes(dtFormSlno.Rows(i).Item("LCN_SLNO").ToString, "Y")

                    ' A serial with no activities adds nothing except the blank line appended
                    ' after this block.
                    If dtActivities.Rows.Count > 0 Then

                        ' Each activity prints as a header bar followed by its detail rows and a
                        ' spacer row.
                        For Each rowActivity As DataRow In dtActivities.Rows
                            ' Only the "Assisted for Insertion" activity gets the darker header
                            ' colour; every other activity uses the lighter blue. The two branches
                            ' are otherwise identical, showing the name on the left and the
                            ' activity date floated right.
                            If rowActivity("Activity") = "Assisted for Insertion" Then
                                strLines.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                strLines.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strLines.AppendLine(">" & rowActivity("Activity").ToString & "<span style='float:right'>Activity Date: " & rowActivity("LDD_ACTIVITYDATE").ToString & "")
                                strLines.AppendLine("</span></td></tr>")
                            Else
                                strLines.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                strLines.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strLines.AppendLine(">" & rowActivity("Activity").ToString & "<span style='float:right'>Activity Date: " & rowActivity("LDD_ACTIVITYDATE").ToString & "")
                                strLines.AppendLine("</span></td></tr>")
                            End If
                            ' Subheadings are fetched per activity name, so different activities
                            ' can show different fields. Rows print in the order this table
                            ' returns them, not in the order of the ElseIf chain below.
                            dtLh_SubHead = objLn_LinesBll.GetLeftHeadlines(Form, rowActivity("ACTIVITY").ToString)
                            ' Each subheading is matched by its exact LTC_SUBDESC text. Text that
                            ' matches none of the branches produces no cells.
                            For Each subrow As DataRow In dtLh_SubHead.Rows
                                If subrow("LTC_SUBDESC").ToString = "Type of Tube/Drain" Then
                                    ' Only a database null hides this row. An empty string still
                                    ' prints the label with an empty value cell.
                                    If IsDBNull(rowActivity("LDC_DRAINTUBETYPE")) = False Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        ' Free-text values from the record are HTML-encoded before
                                        ' output.
                                        strLines.AppendLine(">" & Server.HtmlEncode(rowActivity("LDC_DRAINTUBETYPE").ToString) & "</td>")
                                    End If

                                ElseIf subrow("LTC_SUBDESC").ToString = "Activity done by" Then
                                    ' The row shows when either name is present. LDC_PERFORMEDBY
                                    ' then chooses which name to print: "D" prints doc_name and
                                    ' "N" prints NR_NAME. Any other code leaves the cell empty.
                                    If IsDBNull(rowActivity("doc_name")) = False Or IsDBNull(rowActivity("NR_NAME")) = False Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        If (rowActivity("LDC_PERFORMEDBY").ToString = "D") Then
                                            strLines.AppendLine(">" & Server.HtmlEncode(rowActivity("doc_name").ToString) & "</td>")
                                        ElseIf (rowActivity("LDC_PERFORMEDBY").ToString = "N") Then
                                            strLines.AppendLine(">" & Server.HtmlEncode(rowActivity("NR_NAME").ToString) & "</td>")
                                        Else
                                            strLines.AppendLine("></td>")
                                        End If
                                    End If

                                ElseIf (subrow("LTC_SUBDESC").ToString = "Tube/Drain Assessment") Then

                                    ' Each flag column adds its label only when it holds exactly
                                    ' "Y". A null column converts to an empty string and is
                                    ' skipped, as is any other value.
                                    Dim strAsses As String = ""
                                    If rowActivity("LDC_DRAINTUBEASSESSINTACT").ToString = "Y" Then
                                        strAsses = "Intact & Patent,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSKINKED").ToString = "Y" Then
                                        strAsses = strAsses + "Kinked,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSOCCLUDED").ToString = "Y" Then
                                        strAsses = strAsses + "Occluded,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSDISLODGED").ToString = "Y" Then
                                        strAsses = strAsses + "Dislodged,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSADEQUATE").ToString = "Y" Then
                                        strAsses = strAsses + "Draining Adequate,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSNOTDRAINING").ToString = "Y" Then
                                        strAsses = strAsses + "Not Draining,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSINCREASED").ToString = "Y" Then
                                        strAsses = strAsses + "Increased Drain,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSOSCILLATING").ToString = "Y" Then
                                        strAsses = strAsses + "Oscillating,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSTIDALING").ToString = "Y" Then
                                        strAsses = strAsses + "Tidaling,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSLEAKING").ToString = "Y" Then
                                        strAsses = strAsses + "Leaking,"
                                    End If
                                    If rowActivity("LDC_DRAINTUBEASSESSACCIREMVL").ToString = "Y" Then
                                        ' This label is last, so it is added without a trailing
                                        ' comma.
                                        strAsses = strAsses + "Accidental Removal"

                                    End If
                                    ' The comma left by the last label found is removed. For
                                    ' example, Intact=Y, Kinked=Y and Leaking=Y give "Intact &
                                    ' Patent,Kinked,Leaking," and then "Intact &
                                    ' Patent,Kinked,Leaking".
                                    strAsses = strAsses.TrimEnd(",")
                                    ' Inserts a space after each separator, turning the example
                                    ' into "Intact & Patent, Kinked, Leaking". This works only
                                    ' because none of the labels contains a comma itself.
                                    strAsses = strAsses.Replace(",", ", ")
                                    ' When no flag is "Y", the string stays empty and the
                                    ' assessment row is left out completely.
                                    If strAsses <> "" Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strAsses & "")
                                        strLines.AppendLine("</td>")
                                    End If

                                ElseIf (subrow("LTC_SUBDESC").ToString = "Colour of the Drain") Then
                                    ' Same flag-merging pattern with two flags. Bloody alone gives
                                    ' "Bloody," and trims to "Bloody". Both flags give "Bloody,
                                    ' Blood Tinged".
                                    Dim strColour As String = ""
                                    If rowActivity("LDC_DRAINCOLORBLOODY").ToString = "Y" Then
                                        strColour = "Bloody,"
                                    End If
                                    If rowActivity("LDC_DRAINCOLORBLOODTINGED").ToString = "Y" Then
                                        strColour = strColour + "Blood Tinged"
                                    End If

                                    ' Without this trim, a record with only Bloody set would print
                                    ' "Bloody, " with a dangling separator.
                                    strColour = strColour.TrimEnd(",")
                                    strColour = strColour.Replace(",", ", ")
                                    If strColour <> "" Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strColour & "")
                                        strLines.AppendLine("</td>")
                                    End If
                                ElseIf (subrow("LTC_SUBDESC").ToString = "Gauge") Then
                                    ' Same flag-merging pattern over six fluid-description flags,
                                    ' with Yellow last and added without a comma. For example,
                                    ' Serous and Cloudy give "Serous,Cloudy,", which becomes
                                    ' "Serous, Cloudy".
                                    Dim strGauge As String = ""
                                    If rowActivity("LDC_GAUGESEROUS").ToString = "Y" Then
                                        strGauge = "Serous,"
                                    End If
                                    If rowActivity("LDC_GAUGESEROSAGUINOUS").ToString = "Y" Then
                                        strGauge = strGauge + "Serosaguinous,"
                                    End If
                                    If rowActivity("LDC_GAUGESTRAWCOLOURED").ToString = "Y" Then
                                        strGauge = strGauge + "Straw coloured,"
                                    End If
                                    If rowActivity("LDC_GAUGECLEARFLUID").ToString = "Y" Then
                                        strGauge = strGauge + "Clear Fluid,"
                                    End If
                                    If rowActivity("LDC_GAUGECLOUDY").ToString = "Y" Then
                                        strGauge = strGauge + "Cloudy,"
                                    End If
                                    If rowActivity("LDC_GAUGEYELLOW").ToString = "Y" Then
                                        strGauge = strGauge + "Yellow"
                                    End If
                                    ' Trimming comes before replacing, so the final separator is
                                    ' removed rather than turned into ", ".
                                    strGauge = strGauge.TrimEnd(",")
                                    strGauge = strGauge.Replace(",", ", ")
                                    If strGauge <> "" Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strGauge & "")
                                        strLines.AppendLine("</td>")
                                    End If


                                ElseIf (subrow("LTC_SUBDESC").ToString = "Care") Then
                                    ' Same flag-merging pattern for care actions, with Removed
                                    ' last. For example, Flushed and Removed give
                                    ' "Flushed,Removed", which becomes "Flushed, Removed".
                                    Dim strCare As String = ""
                                    If rowActivity("LDC_CAREFLUSHED").ToString = "Y" Then
                                        strCare = "Flushed,"
                                    End If
                                    If rowActivity("LDC_CARESECURED").ToString = "Y" Then
                                        strCare = strCare + "Secured,"
                                    End If
                                    If rowActivity("LDC_CARECONTINUOUSDRAIN").ToString = "Y" Then
                                        strCare = strCare + "Continuous Drainage,"
                                    End If
                                    If rowActivity("LDC_CAREADHESIVECHANGED").ToString = "Y" Then
                                        strCare = strCare + "Adhesive Changed,"
                                    End If
                                    If rowActivity("LDC_CAREREMOVED").ToString = "Y" Then
                                        strCare = strCare + "Removed"
                                    End If
                                    strCare = strCare.TrimEnd(",")
                                    strCare = strCare.Replace(",", ", ")
                                    ' As with the other merged fields, the row appears only when
                                    ' at least one care flag is "Y".
                                    If strCare <> "" Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" & strCare & "")
                                        strLines.AppendLine("</td>")
                                    End If

                                ElseIf (subrow("LTC_SUBDESC").ToString = "Others") Then
                                    ' The remarks are printed HTML-encoded. The pre-wrap style on
                                    ' the cell keeps their line breaks and spacing.
                                    If IsDBNull(rowActivity("LDC_OTHERREMARKS")) = False Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;'><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td>:</td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;'")
                                        strLines.AppendLine(">" & Server.HtmlEncode(rowActivity("LDC_OTHERREMARKS").ToString) & "</td>")
                                    End If

                                ElseIf (subrow("LTC_SUBDESC").ToString = "Activity date and time") Then
                                    ' The activity date also appears in the header bar. This row
                                    ' repeats it only when the activity's subheadings include this
                                    ' entry and the value is not null.
                                    If IsDBNull(rowActivity("LDD_ACTIVITYDATE")) = False Then
                                        strLines.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strLines.AppendLine("padding-left:10px; width:20%;' >" & subrow("LTC_SUBDESC").ToString & "</td>")
                                        strLines.AppendLine("<td> : </td>")
                                        strLines.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strLines.AppendLine(">" & rowActivity("LDD_ACTIVITYDATE").ToString & "</td>")
                                    End If

                                End If
                                ' This closing tag is written after every subheading, whichever
                                ' branch ran and whether or not it opened a row.
                                strLines.AppendLine("</tr>")
                            Next
                            ' A full-width spacer row separates one activity's block from the
                            ' next.
                            strLines.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' Adds only a line break to the output string, once per serial.
                    strLines.AppendLine()
                Next
                ' Closes the single table and both wrapper divs opened before the outer loop.
                strLines.AppendLine("</table>")
                strLines.AppendLine("</div></div>")
            End If
            ' Returned from inside the Try, so an exception raised partway through discards
            ' everything built so far.
            Return strLines.ToString()
        Catch ex As Exception
            ' The log entry records the method name, exception message, request URL and exception
            ' source, and the exception object is passed along too.
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
            ' Callers get Nothing instead of an HTML string when any lookup or row access fails,
            ' so they must handle a null result.
            Return Nothing
        End Try
    End Function
#End Region

#End Region


End Class
