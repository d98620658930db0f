' Builds a printable HTML fragment of arterial line care records for one patient form and returns
' it as a string. GetFormSerialNo supplies the form serial rows; for each serial, GetArterialLine
' supplies activity rows, and each activity gets a coloured header row followed by label, colon
' and value rows. The labels and their order come from GetLeftHeadlines for the form and activity,
' and each label picks which activity columns fill its value. Multi-choice fields stored as
' separate "Y" flag columns are joined into comma-separated text. All output builds up in one
' StringBuilder, and any exception is logged and turns the result into Nothing.
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Nursing Lines & Tube Printing"
    ''' <summary>
    ''' Returns the HTML string, a "No data found" block when the serial lookup gives an empty
    ''' table, or Nothing when any step throws. FormSlno defaults to an empty string and is passed
    ''' straight through to GetFormSerialNo together with the other keys.
    ''' </summary>
    Public Function LoadArterialLine(ByVal Form As String, ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String,
   Optional ByVal FormSlno As String = "") As String
        ' One business-layer object serves all three lookups, so every query in this method goes
        ' through the same instance.
        Dim objLTB As New LinesAndTubesCareBLL
        Dim dtFormSerial As New DataTable
        Dim dtActivities As New DataTable
        Dim dtHeadlines As New DataTable
        Dim sbPrint As New StringBuilder
        Try
            ' Each returned row carries LCN_SLNO, which the loop below uses to fetch that serial's
            ' activities.
            dtFormSerial = objLTB.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            Dim strprint As String
            Dim dr As DataRow
            Dim drHeadline As DataRow
            Dim index As Integer
            ' When dtFormSerial is Nothing this test is False, so the Else branch runs. Only an empty
            ' table produces the "No data found" block.
            If Not dtFormSerial Is Nothing AndAlso dtFormSerial.Rows.Count = 0 Then
                ' Only this block is returned in the empty case; no table markup is written, so
                ' the caller gets a fragment without the wrapper divs.
                sbPrint.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' Two wrapper divs and a single table enclose the records of every serial number,
                ' and all of them are closed after the outer loop ends.
                sbPrint.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                sbPrint.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                sbPrint.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                ' Serial numbers are printed in the order the lookup returns them, and their
                ' activities follow one another inside the same table with no separator between
                ' serials.
                For index = 0 To dtFormSerial.Rows.Count - 1
                    ' The serial number is read with ToString, so a DBNull value becomes an empty
                    ' string instead of raising an error.
                    dtActivities = objLTB.GetArterialLine(dtFormSerial.Rows(index)("LCN_SLNO").ToString(), "Y")
                    ' A serial with no activities adds nothing to the table apart from the empty
                    ' line appended after this check.
                    If dtActivities.Rows.Count > 0 Then
                        For Each dr In dtActivities.Rows
                            ' "Assisted for Insertion" gets the darker header colour and every
                            ' other activity gets the lighter one. The two branches differ only in
                            ' background colour, and both print the activity name and its date on
                            ' the right.
                            If dr("Activity") = "Assisted for Insertion" Then
                                ' The td's style attribute is split across several AppendLine
                                ' calls, so line breaks fall inside the tag; HTML reads them as
                                ' whitespace, and the tag closes at the ">" that starts the next
                                ' call.
                                sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                sbPrint.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                sbPrint.AppendLine(">" & Server.HtmlEncode(dr("Activity").ToString()) & "<span style='float:right'>Activity Date: " & Server.HtmlEncode(dr("LAD_ACTIVITYDATE").ToString()) & "")
                                sbPrint.AppendLine("</span></td></tr>")
                            Else
                                sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                sbPrint.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                sbPrint.AppendLine(">" & Server.HtmlEncode(dr("Activity").ToString()) & "<span style='float:right'>Activity Date: " & Server.HtmlEncode(dr("LAD_ACTIVITYDATE").ToString()) & "")
                                sbPrint.AppendLine("</span></td></tr>")
                            End If

                            ' Headlines are fetched again for every activity row, since the set of
                            ' labels depends on both the form and the activity name.
                            dtHeadlines = objLTB.GetLeftHeadlines(Form, dr("ACTIVITY").ToString())
                            ' Detail rows appear in the order the headlines are returned. A label
                            ' that matches none of the exact-text branches below writes no row
                            ' content.
                            For Each drHeadline In dtHeadlines.Rows
                                If drHeadline("LTC_SUBDESC").ToString() = "Type of Line" Then
                                    ' The row is skipped only when the column is DBNull. An empty
                                    ' string still prints a label with a blank value.
                                    If Not IsDBNull(dr("LAC_LINETYPE")) Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'")
                                        sbPrint.AppendLine(">" & Server.HtmlEncode(dr("LAC_LINETYPE").ToString()) & "</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Laterality" Then
                                    ' Three flag columns are each compared with "Y". Any other
                                    ' value, DBNull included (it gives "" through ToString),
                                    ' leaves that option out.
                                    Dim strLat As String = ""
                                    If dr("LAC_LATERALITYRIGHT").ToString() = "Y" Then
                                        strLat = "Right,"
                                    End If
                                    If dr("LAC_LATERALITYLEFT").ToString() = "Y" Then
                                        strLat = strLat & "Left,"
                                    End If
                                    If dr("LAC_LATERALITYUMBILICAL").ToString() = "Y" Then
                                        strLat = strLat & "Umbilical"
                                    End If
                                    ' Every item except the last gets a trailing comma, so the
                                    ' text can end in a comma whenever the last flag is unset. For
                                    ' example, Right only gives "Right," and then "Right"; Right
                                    ' with Umbilical gives "Right,Umbilical" and then "Right,
                                    ' Umbilical".
                                    strLat = strLat.TrimEnd(",")
                                    strLat = strLat.Replace(",", ", ")
                                    ' When no flag is set the string is empty and the whole
                                    ' Laterality row is left out.
                                    If strLat <> "" Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strLat & "")
                                        sbPrint.AppendLine("</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Site" Then
                                    ' Five site flags are joined in a fixed order, no matter which
                                    ' order they were recorded in. For example, Radial and Femoral
                                    ' give "Radial,Femoral," and then "Radial, Femoral" after the
                                    ' trim and replace below.
                                    Dim strSite As String = ""
                                    If dr("LAC_SITERADIAL").ToString() = "Y" Then
                                        strSite = "Radial,"
                                    End If
                                    If dr("LAC_SITEFEMORAL").ToString() = "Y" Then
                                        strSite = strSite & "Femoral,"
                                    End If
                                    If dr("LAC_SITEUMBILICUS").ToString() = "Y" Then
                                        strSite = strSite & "Umbilicus,"
                                    End If
                                    If dr("LAC_SITEBRACHIAL").ToString() = "Y" Then
                                        strSite = strSite & "Brachial,"
                                    End If
                                    If dr("LAC_SITEDORSALISPEDIS").ToString() = "Y" Then
                                        strSite = strSite & "Dorsalis pedis"
                                    End If
                                    strSite = strSite.TrimEnd(",")
                                    strSite = strSite.Replace(",", ", ")
                                    If strSite <> "" Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strSite & "")
                                        sbPrint.AppendLine("</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Indication for insertion" Then
                                    ' The label is written unencoded and the value is
                                    ' HTML-encoded, as in the other single-value rows.
                                    If Not IsDBNull(dr("LAC_INSERTIONINDICATION")) Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        sbPrint.AppendLine(">" & Server.HtmlEncode(dr("LAC_INSERTIONINDICATION").ToString()) & "</td>")
                                    End If
                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Activity done by" Then
                                    ' The row is written if either name is present, but the value
                                    ' comes from LAC_PERFORMEDBY. "D" prints the doctor name and
                                    ' "N" prints the nurse name. Any other code leaves the cell empty.
                                    If Not IsDBNull(dr("doc_name")) Or Not IsDBNull(dr("NR_NAME")) Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        ' The performer code is compared with exact,
                                        ' case-sensitive text, so "d" or "n" fall through to the
                                        ' empty cell.
                                        If dr("LAC_PERFORMEDBY").ToString() = "D" Then
                                            sbPrint.AppendLine(">" & Server.HtmlEncode(dr("doc_name").ToString()) & "</td>")
                                        ElseIf dr("LAC_PERFORMEDBY").ToString() = "N" Then
                                            sbPrint.AppendLine(">" & Server.HtmlEncode(dr("NR_name").ToString()) & "</td>")
                                        Else
                                            sbPrint.AppendLine("></td>")
                                        End If

                                    End If
                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Site assessment" Then
                                    ' Ten assessment flags are joined in the fixed order below.
                                    ' For example, Normal alone gives "Normal,Clean & Intact," and
                                    ' ends up as "Normal, Clean & Intact".
                                    Dim strSiteass As String = ""
                                    If dr("LAC_SITEASSESSNORMAL").ToString() = "Y" Then
                                        strSiteass = "Normal,Clean & Intact,"
                                    End If
                                    If dr("LAC_SITEASSESSREDNESS").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Redness,"
                                    End If
                                    If dr("LAC_SITEASSESSLEAKING").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Leaking,"
                                    End If
                                    If dr("LAC_SITEASSESSOOZING").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Oozing,"
                                    End If
                                    If dr("LAC_SITEASSESSBACKFLOWABSENCE").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Absence of back flow,"
                                    End If
                                    If dr("LAC_SITEASSESSDRYINTACTDRESS").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Dressing dry & intact,"
                                    End If
                                    If dr("LAC_SITEASSESSSWELLING").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Swelling,"
                                    End If

                                    If dr("LAC_SITEASSESSPARTIALLYOUT").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Partially Out,"
                                    End If
                                    If dr("LAC_SITEASSESSKINKED").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Kinked,"
                                    End If
                                    If dr("LAC_SITEASSESSACCIDENLREMOVAL").ToString() = "Y" Then
                                        strSiteass = strSiteass & "Accidental Removal"
                                    End If

                                    ' The first literal has no space after its inner comma, as the
                                    ' Replace below adds one after every comma, inside it as well as
                                    ' between items.
                                    strSiteass = strSiteass.TrimEnd(",")
                                    strSiteass = strSiteass.Replace(",", ", ")
                                    ' A row is written only when at least one assessment flag is
                                    ' "Y".
                                    If strSiteass <> "" Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strSiteass & "")
                                        sbPrint.AppendLine("</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Site/Line Care" Then
                                    ' Nine care flags are joined in the same way as the site and
                                    ' assessment lists. For example, Line Secured with Dressing
                                    ' applied gives "Line Secured,Dressing applied" and then "Line
                                    ' Secured, Dressing applied".
                                    Dim strSiteCare As String = ""
                                    If dr("LAC_SITECARELINESECURED").ToString() = "Y" Then
                                        strSiteCare = "Line Secured,"
                                    End If
                                    If dr("LAC_SITECARESITECLEANED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Site Cleaned,"
                                    End If
                                    If dr("LAC_SITECARETRANSPDRESSAPPLIED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Transparent Dressing Applied,"
                                    End If
                                    If dr("LAC_SITECAREINTERMITTENTFLUSH").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Intermittent Flushing,"
                                    End If
                                    If dr("LAC_SITECAREPRESSUREBAGIVFLUID").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Pressure bag & IV fluid connected,"
                                    End If
                                    If dr("LAC_SITECAREDRESSINGCHANGED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Dressing changed,"
                                    End If
                                    If dr("LAC_SITECARELINEREMOVED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Line removed,"
                                    End If
                                    If dr("LAC_SITECAREHEMOSTASISACHIEVED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Hemostasis achieved,"
                                    End If
                                    If dr("LAC_SITECAREDRESSINGAPPLIED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Dressing applied"
                                    End If
                                    ' The trim must run before the replace. Otherwise a trailing
                                    ' comma would first become ", " and TrimEnd(",") would no
                                    ' longer remove it.
                                    strSiteCare = strSiteCare.TrimEnd(",")
                                    strSiteCare = strSiteCare.Replace(",", ", ")
                                    If strSiteCare <> "" Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & strSiteCare & "")
                                        sbPrint.AppendLine("</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Others" Then
                                    ' Free-text remarks are HTML-encoded and printed only when the
                                    ' column is not DBNull.
                                    If Not IsDBNull(dr("LAC_OTHERREMARKS")) Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;'>" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td>:</td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;'")
                                        sbPrint.AppendLine(">" & Server.HtmlEncode(dr("LAC_OTHERREMARKS").ToString()) & "</td>")
                                    End If

                                ElseIf drHeadline("LTC_SUBDESC").ToString() = "Activity date and time" Then
                                    ' This row repeats the same date already shown in the activity
                                    ' header, and it appears only when the headline list includes
                                    ' this label.
                                    If Not IsDBNull(dr("LAD_ACTIVITYDATE")) Then
                                        sbPrint.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        sbPrint.AppendLine("padding-left:10px; width:20%;' >" & drHeadline("LTC_SUBDESC").ToString() & "</td>")
                                        sbPrint.AppendLine("<td> : </td>")
                                        sbPrint.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        sbPrint.AppendLine(">" & Server.HtmlEncode(dr("LAD_ACTIVITYDATE").ToString()) & "</td>")
                                    End If

                                End If
                                ' Appended once for each headline, whichever branch ran and
                                ' whether or not that branch opened a row.
                                sbPrint.AppendLine("</tr>")
                            Next
                            ' A blank full-width row separates one activity block from the next.
                            sbPrint.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' Appends only a line break to the builder's text, which adds no visible
                    ' content to the HTML.
                    sbPrint.AppendLine()

                Next
                ' The table and both wrapper divs close here, after every serial and activity has
                ' been written.
                sbPrint.AppendLine("</table>")
                sbPrint.AppendLine("</div></div>")
            End If

            ' The whole builder becomes the return value, so a caller receives either the complete
            ' fragment or, through the Catch, Nothing.
            strprint = sbPrint.ToString()
            Return strprint
        Catch objExp As Exception

            ' The log entry records the method name, exception message, requested URL and
            ' exception source, and the exception object itself is passed along as well.
            Dim objFXLog As New GenFunction
            objFXLog.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & objExp.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & objExp.Source, objExp, "", "")
            ' Nothing is returned rather than any partial HTML built before the failure, so
            ' callers must handle a Nothing result separately from the "No data found" block.
            Return Nothing
        End Try

    End Function

#End Region

End Class
