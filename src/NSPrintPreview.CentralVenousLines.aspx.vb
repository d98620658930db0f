' Builds an HTML print-preview fragment of central venous line maintenance records for one patient
' form. The code reads form serial rows first. For each serial it reads that serial's activity
' rows, and for each activity it reads a list of headline rows. The headlines set which recorded
' fields print and in what order. Each printed field becomes a three-cell table row holding a
' label, a colon and a value. All rows are written into one StringBuilder, which is returned as
' the result. Any exception is logged and turns the whole result into Nothing.
#Region "NameSpace"

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain

#End Region
Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Central Venous Line Maintenance"

    ''' <summary>
    ''' Returns the HTML for every activity under every form serial that matches Form, PtNo, IPNo,
    ''' DoCode and the optional FormSlno. When the serial lookup gives an empty table, the result is
    ''' a single "No data found." div. When any step throws, the result is Nothing rather than
    ''' partial HTML. Inputs go unchanged to the business-layer lookups; they are not checked here.
    ''' </summary>
    Public Function LoadCentralVenousLines(ByVal Form As String,
                                        ByVal PtNo As String,
                                        ByVal IPNo As String,
                                        ByVal DoCode As String,
                                        Optional ByVal FormSlno As String = "") As String
        ' One business-layer instance serves all three lookups: form serials, activities per
        ' serial and headlines per activity.
        Dim objLTC As New Cylaza.Mediware.CAS.Domain.LinesAndTubesCareBLL
        ' DtLeft and DtRight are replaced by lookup results inside the loops, so these starting
        ' empty tables are never read.
        Dim DtLeft As New DataTable
        Dim DtRight As New DataTable
        Dim DtmainHead As New DataTable
        Dim strBuilder As New StringBuilder()
        Try
            ' FormSlno defaults to an empty string and is passed through unchanged, so callers can
            ' omit it.
            DtmainHead = objLTC.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            ' Only a non-Nothing table with zero rows takes the no-data branch. A Nothing table
            ' falls to the Else branch, where reading its Rows raises an exception that the Catch
            ' turns into a Nothing return.
            If DtmainHead IsNot Nothing AndAlso DtmainHead.Rows.Count = 0 Then
                strBuilder.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' These two wrapper divs and the single table hold the output of every serial and
                ' activity. They are closed only after the outer loop ends.
                strBuilder.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                strBuilder.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                strBuilder.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                ' Each serial row supplies its LCN_SLNO value, which is used to fetch the
                ' activities recorded under it.
                For mainH As Integer = 0 To DtmainHead.Rows.Count - 1
                    ' The activity rows carry both the header text and every field value printed
                    ' below. The second argument is always "Y" here.
                    DtRight = objLTC.GetCentralVenousLines(DtmainHead.Rows(mainH)("LCN_SLNO").ToString, "Y")
                    ' A serial with no activity rows adds nothing to the table, only the blank
                    ' line appended at the end of this iteration.
                    If DtRight.Rows.Count > 0 Then
                        For Each dr As DataRow In DtRight.Rows
                            ' Only the exact text "Assisted for Insertion" gets the darker header
                            ' colour #0A76DA; every other activity gets #6cb5f8. Both branches
                            ' otherwise produce identical markup.
                            If dr("Activity") = "Assisted for Insertion" Then
                                ' The header cell spans three columns so it lines up over the
                                ' label, colon and value cells of the field rows below it.
                                strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                strBuilder.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                ' The activity name and its date are HTML-encoded, and the date
                                ' floats to the right edge of the header.
                                strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("Activity").ToString()) + "<span style='float:right'>Activity Date: " + HttpUtility.HtmlEncode(dr("LVD_ACTIVITYDATE").ToString) + "")
                                strBuilder.AppendLine("</span></td></tr>")
                            Else
                                strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                strBuilder.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("Activity").ToString()) + "<span style='float:right'>Activity Date: " + HttpUtility.HtmlEncode(dr("LVD_ACTIVITYDATE").ToString) + "")
                                strBuilder.AppendLine("</span></td></tr>")

                            End If

                            ' Headlines are looked up by Form and by the activity's name, so
                            ' different activities can list different fields in a different order.
                            ' The order of these rows is the print order of the fields.
                            DtLeft = objLTC.GetLeftHeadlines(Form, dr("ACTIVITY").ToString())

                            ' Each headline's LTC_SUBDESC text is matched exactly and
                            ' case-sensitively against the fixed labels below. A headline matching
                            ' none of them prints no cells.
                            For Each dr2 As DataRow In DtLeft.Rows
                                If dr2("LTC_SUBDESC").ToString = "Activity done by" Then
                                    ' The row prints when either name is present. LVC_PERFORMEDBY
                                    ' then chooses the name: "D" shows doc_name and "N" shows
                                    ' NR_NAME. Any other code leaves the cell empty.
                                    If IsDBNull(dr("doc_name")) = False Or IsDBNull(dr("NR_NAME")) = False Then

                                        ' Every field row uses the same shape: a 20%-wide label
                                        ' cell, a colon cell and a value cell. The label comes
                                        ' from the headline row and is appended without encoding.
                                        ' The row is opened here and closed after the If chain.
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        ' The performer code is compared as a string, so a DBNull
                                        ' code becomes "" and falls to the empty-cell branch.
                                        If dr("LVC_PERFORMEDBY").ToString() = "D" Then
                                            strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("doc_name").ToString()) + "</td>")
                                        ElseIf dr("LVC_PERFORMEDBY").ToString() = "N" Then
                                            strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("NR_NAME").ToString()) + "</td>")
                                        Else
                                            ' The empty value cell keeps the three-cell layout
                                            ' when the performer code is neither "D" nor "N".
                                            strBuilder.AppendLine("></td>")
                                        End If

                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Bundle compliance" Then
                                    ' Each "Y" flag appends a fixed phrase ending in a comma, in a
                                    ' fixed order. The last phrase has no comma, so it needs no
                                    ' trimming when it is set.
                                    Dim strBundle As String = ""
                                    If dr("LVC_BUNDLECOMPLHANDWASH").ToString() = "Y" Then
                                        strBundle = "Hand washing done,"
                                    End If
                                    If dr("LVC_BUNDLECOMPLAPPRPPE").ToString() = "Y" Then
                                        strBundle = strBundle + "Appropriate PPE used,"
                                    End If
                                    If dr("LVC_BUNDLECOMPLSKINPREP").ToString() = "Y" Then
                                        strBundle = strBundle + "Chlorhexidine (2-4%) skin preparation done,"
                                    End If
                                    If dr("LVC_BUNDLECOMPLWIDEDRAP").ToString() = "Y" Then
                                        strBundle = strBundle + "Wide draping of the patient done,"
                                    End If
                                    If dr("LVC_BUNDLECOMPLALLERGSKINPREP").ToString() = "Y" Then
                                        strBundle = strBundle + "Allergic from chlorhexidine skin preparation"
                                    End If
                                    ' Trailing commas are removed, then a space is added after
                                    ' each remaining comma. With only hand washing and PPE
                                    ' flagged, the string "Hand washing done,Appropriate PPE
                                    ' used," becomes "Hand washing done, Appropriate PPE used".
                                    strBundle = strBundle.TrimEnd(",")
                                    strBundle = strBundle.Replace(",", ", ")
                                    ' An empty string means no flag was "Y", so the Bundle
                                    ' compliance row is left out entirely.
                                    If strBundle <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        ' The value is built only from the fixed phrases above, so
                                        ' it is appended without HTML encoding.
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strBundle + "")
                                        strBuilder.AppendLine("</td>")
                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Type of Line" Then
                                    ' Same flag-to-phrase pattern as bundle compliance, over nine
                                    ' line-type columns. Several types can be flagged at once, and
                                    ' all of them are listed.
                                    Dim strLineType As String = ""
                                    If dr("LVC_LINETYPESINGLE").ToString() = "Y" Then
                                        strLineType = "Single lumen,"
                                    End If
                                    If dr("LVC_LINETYPEDOUBLE").ToString() = "Y" Then
                                        strLineType = strLineType & "Double lumen,"
                                    End If
                                    If dr("LVC_LINETYPETRIPPLE").ToString() = "Y" Then
                                        strLineType = strLineType & "Tripple lumen,"
                                    End If
                                    If dr("LVC_LINETYPECATHPORT").ToString() = "Y" Then
                                        strLineType = strLineType & "Port a cath,"
                                    End If
                                    If dr("LVC_LINETYPEPICCLINE").ToString() = "Y" Then
                                        strLineType = strLineType & "PICC line,"
                                    End If
                                    If dr("LVC_LINETYPEHICKMANCATH").ToString() = "Y" Then
                                        strLineType = strLineType & "Hick man’s catheter,"
                                    End If
                                    If dr("LVC_LINETYPEUMBLICALVENOUSCATH").ToString() = "Y" Then
                                        strLineType = strLineType & "Umblical venous catheter,"
                                    End If
                                    If dr("LVC_LINETYPEDLDSTRAIGHTCATH").ToString() = "Y" Then
                                        strLineType = strLineType & "Dual lumen dialysis catheter straight,"
                                    End If
                                    If dr("LVC_LINETYPEDLDCURVEDCATH").ToString() = "Y" Then
                                        strLineType = strLineType & "Dual lumen dialysis catheter curved"
                                    End If
                                    ' With Single and PICC flagged, the string "Single lumen,PICC
                                    ' line," trims and spaces to "Single lumen, PICC line".
                                    strLineType = strLineType.TrimEnd(",")
                                    strLineType = strLineType.Replace(",", ", ")
                                    ' No line-type flag set means no Type of Line row.
                                    If strLineType <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strLineType + "")
                                        strBuilder.AppendLine("</td>")

                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Catheter size" Then
                                    ' Only DBNull suppresses this row. A non-null empty value
                                    ' still prints a row with an empty value cell.
                                    If IsDBNull(dr("LVC_CATHETERSIZE")) = False Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("LVC_CATHETERSIZE").ToString()) + "</td>")
                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Laterally" Then
                                    ' Right, Left and Umblical are independent flags, so a record
                                    ' can show several of them together, for example "Right,
                                    ' Left".
                                    Dim strLaterally As String = ""
                                    If dr("LVC_LATERALLYRIGHT").ToString() = "Y" Then
                                        strLaterally = "Right,"
                                    End If
                                    If dr("LVC_LATERALLYLEFT").ToString() = "Y" Then
                                        strLaterally = strLaterally & "Left,"
                                    End If
                                    If dr("LVC_LATERALLYUMBLICAL").ToString() = "Y" Then
                                        strLaterally = strLaterally & "Umblical"
                                    End If
                                    ' The final "Umblical" phrase carries no comma, so trimming
                                    ' matters only when it is absent. For example, "Right,"
                                    ' becomes "Right".
                                    strLaterally = strLaterally.TrimEnd(",")
                                    strLaterally = strLaterally.Replace(",", ", ")
                                    If strLaterally <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strLaterally + "")
                                        strBuilder.AppendLine("</td>")

                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Site" Then
                                    ' Same pattern over five site columns. Umbilicus is last and
                                    ' has no trailing comma.
                                    Dim strSite As String = ""
                                    If dr("LVC_SITESUBCLAVIAN").ToString() = "Y" Then
                                        strSite = "Subclavian,"
                                    End If
                                    If dr("LVC_SITEINTERNALJUGULAR").ToString() = "Y" Then
                                        strSite = strSite & "Internal jugular,"
                                    End If
                                    If dr("LVC_SITEFEMORAL").ToString() = "Y" Then
                                        strSite = strSite & "Femoral,"
                                    End If
                                    If dr("LVC_SITEBRACHIAL").ToString() = "Y" Then
                                        strSite = strSite & "Brachial,"
                                    End If
                                    If dr("LVC_SITEUMBILICUS").ToString() = "Y" Then
                                        strSite = strSite & "Umbilicus"
                                    End If

                                    ' With Subclavian and Femoral flagged, the string
                                    ' "Subclavian,Femoral," becomes "Subclavian, Femoral".
                                    strSite = strSite.TrimEnd(",")
                                    strSite = strSite.Replace(",", ", ")
                                    If strSite <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strSite + "")
                                        strBuilder.AppendLine("</td>")
                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Indication for insertion" Then
                                    ' Free-text indication. It is HTML-encoded, and its row is
                                    ' skipped only when the column is DBNull.
                                    If IsDBNull(dr("LVC_INSERTIONINDICATION")) = False Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("LVC_INSERTIONINDICATION").ToString()) + "</td>")
                                    End If

                                ElseIf dr2("LTC_SUBDESC").ToString = "Site assessment" Then
                                    ' Same pattern over ten assessment columns. The first phrase
                                    ' contains its own comma, which the spacing step below also
                                    ' touches.
                                    Dim strSiteAssessment As String = ""

                                    If dr("LVC_SITEASSESSNORMAL").ToString() = "Y" Then
                                        strSiteAssessment = "Normal,clean & intact,"
                                    End If
                                    If dr("LVC_SITEASSESSREDNESS").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Redness,"
                                    End If
                                    If dr("LVC_SITEASSESSLEAKING").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Leaking,"
                                    End If
                                    If dr("LVC_SITEASSESSOOZING").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Oozing,"
                                    End If
                                    If dr("LVC_SITEASSESSBACKFLOWABSENCE").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Absence of back flow,"
                                    End If
                                    If dr("LVC_SITEASSESSDRESSINGDRY").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Dressing dry & intact,"
                                    End If
                                    If dr("LVC_SITEASSESSSWELLING").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Swelling,"
                                    End If
                                    If dr("LVC_SITEASSESSPARTIALLYOUT").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Partially Out,"
                                    End If
                                    If dr("LVC_SITEASSESSKINKED").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Kinked,"
                                    End If
                                    If dr("LVC_SITEASSESSACCIDENTALREMVL").ToString() = "Y" Then
                                        strSiteAssessment = strSiteAssessment & "Accidental Removal"
                                    End If
                                    ' Flagging Normal and Redness gives "Normal,clean &
                                    ' intact,Redness,". Trimming drops the last comma.
                                    strSiteAssessment = strSiteAssessment.TrimEnd(",")
                                    ' Every comma gains a space, including the one inside the
                                    ' first phrase, so the result reads "Normal, clean & intact,
                                    ' Redness".
                                    strSiteAssessment = strSiteAssessment.Replace(",", ", ")
                                    ' No assessment flag set means no Site assessment row.
                                    If strSiteAssessment <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strSiteAssessment + "")
                                        strBuilder.AppendLine("</td>")

                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Site/Canula Care" Then
                                    ' Same pattern over nine care columns. The phrases follow the
                                    ' column order, not the order in which care was given.
                                    Dim strSiteCare As String = ""

                                    If dr("LVC_SITECARELINESECURED").ToString() = "Y" Then
                                        strSiteCare = "Line secured,"
                                    End If
                                    If dr("LVC_SITECARESITECLEANED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Site cleaned,"
                                    End If
                                    If dr("LVC_SITECARETRANSPDRESSAPLLIED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Transparent Dressing Applied,"
                                    End If
                                    If dr("LVC_SITECAREPRESSUREBAGIVFLUID").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Pressure bag & IV fluid connected,"
                                    End If
                                    If dr("LVC_SITECAREDRESSINGCHANGED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Dressing Changed,"
                                    End If
                                    If dr("LVC_SITECARELINEREMOVED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Line Removed,"
                                    End If
                                    If dr("LVC_SITECAREHEMOSTASISACHIEVED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Hemostasis Achieved,"
                                    End If
                                    If dr("LVC_SITECAREDRESSINGAPPLIED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Dressing applied,"
                                    End If
                                    If dr("LVC_SITECAREBIOPETCHAPPLIED").ToString() = "Y" Then
                                        strSiteCare = strSiteCare & "Biopetch Applied"
                                    End If
                                    ' With Site cleaned and Line Removed flagged, the string "Site
                                    ' cleaned,Line Removed," becomes "Site cleaned, Line Removed".
                                    strSiteCare = strSiteCare.TrimEnd(",")
                                    strSiteCare = strSiteCare.Replace(",", ", ")
                                    If strSiteCare <> "" Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + strSiteCare + "")
                                        strBuilder.AppendLine("</td>")
                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Others" Then
                                    ' Free-text remarks, HTML-encoded. The value cell also avoids
                                    ' page breaks, so long remarks stay together when printed.
                                    If IsDBNull(dr("LVC_OTHERREMARKS")) = False Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td>:</td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;'")
                                        strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("LVC_OTHERREMARKS").ToString()) + "</td>")
                                    End If
                                ElseIf dr2("LTC_SUBDESC").ToString = "Activity date and time" Then
                                    ' This repeats the date already shown in the activity header,
                                    ' and only when the headline list asks for it. Its colon cell
                                    ' is padded with spaces, unlike the other rows.
                                    If IsDBNull(dr("LVD_ACTIVITYDATE")) = False Then
                                        strBuilder.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strBuilder.AppendLine("padding-left:10px; width:20%;' >" + dr2("LTC_SUBDESC").ToString + "</td>")
                                        strBuilder.AppendLine("<td> : </td>")
                                        strBuilder.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strBuilder.AppendLine(">" + HttpUtility.HtmlEncode(dr("LVD_ACTIVITYDATE").ToString()) + "</td>")
                                    End If
                                End If

                                ' This runs once per headline, whichever branch ran. Each branch
                                ' that prints opens a row and leaves it open for this line to
                                ' close.
                                strBuilder.AppendLine("</tr>")
                            Next
                            ' A blank full-width spacer row separates one activity's fields from
                            ' the next activity's header.
                            strBuilder.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' Adds only a line break between serials in the HTML source; it adds nothing
                    ' visible to the table.
                    strBuilder.AppendLine()
                Next
                ' The table and both wrapper divs close once, after all serials, matching the
                ' openings made before the loop.
                strBuilder.AppendLine("</table>")
                strBuilder.AppendLine("</div></div>")
            End If


            ' Reached only when no exception occurred, so callers receive either complete HTML or
            ' the no-data div.
            Return strBuilder.ToString()
        Catch ex As Exception
            ' The error is written through the logging helper, prefixed with the method name so
            ' the log shows where it came from.
            Dim objGenFun As New GenFunction()
            objGenFun.AddToLogFile("LoadCentralVenousLines : " + ex.Message, Nothing, "", "")
            ' The partly built HTML is discarded. Callers must handle Nothing as the failure
            ' result, separately from the no-data div.
            Return Nothing
        End Try
    End Function

#End Region

End Class
