' Builds the HTML fragment that a print preview uses to show peripheral line care records for one
' form, patient, admission and doctor code. The serial rows from GetFormSerialNo drive the outer
' loop, and each serial's LCN_SLNO fetches its activity rows through GetPeripheralLines. Each
' activity row gets a coloured header band. GetLeftHeadlines, keyed by the form and that
' activity's text, then supplies the sub-heading labels, and each label it knows becomes a
' label/colon/value row filled from that same activity row. Groups of "Y" flag columns are joined
' into comma-separated lists. Any exception is logged and the function returns Nothing instead of
' markup.
Imports System.Data
Imports System.Text
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain


Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Peripheral Line Details"
    'Peripheral Left head
    Public Function LoadPeripheralLines(ByVal Form As String, ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal FormSlno As String = "") As String
        ' All three lookups (form serials, activities, sub-headings) go through this one business
        ' object.
        Dim objLines As New LinesAndTubesCareBLL
        ' These three empty tables are placeholders only; each is replaced by the table a BLL call
        ' returns before any of its rows are read.
        Dim rcvdActivity As New DataTable
        Dim rcvdDs As New DataTable
        Dim ds As New DataTable
        Dim strbuild As New StringBuilder
        Try
            Dim i As Integer
            ' FormSlno defaults to "" when the caller omits it and is passed on unchanged; each
            ' returned row must carry an LCN_SLNO column for the loop below.
            ds = objLines.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            ' Only an empty, non-null table gives the no-data message. A Nothing result falls to
            ' the Else branch, where reading ds.Rows throws, and the Catch block then returns
            ' Nothing.
            If Not ds Is Nothing AndAlso ds.Rows.Count = 0 Then
                strbuild.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' The two divs and the table opened here are closed in reverse order at the end of
                ' the Else branch. Every row emitted below lives in this single three-column
                ' table.
                strbuild.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                strbuild.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                strbuild.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                ' Runs one pass per form serial row. A serial with no activity rows adds only the
                ' bare newline at the end of the loop body.
                For i = 0 To ds.Rows.Count - 1
                    ' The "Y" argument is passed as written; rcvdActivity is overwritten on each
                    ' pass, so only the current serial's activities are read.
                    rcvdActivity = objLines.GetPeripheralLines(ds.Rows(i)("LCN_SLNO").ToString, "Y")
                    If rcvdActivity.Rows.Count > 0 Then
                        ' Each activity row yields a header band, then zero or more detail rows,
                        ' then a spacer row.
                        For Each rcvdDr As DataRow In rcvdActivity.Rows
                            ' Only an Activity value exactly equal to "Insertion" gets the darker
                            ' blue band (#0A76DA). Every other value gets the lighter #6cb5f8
                            ' band, and the two branches are otherwise identical.
                            If rcvdDr("Activity") = "Insertion" Then
                                ' colspan='3' stretches the band over the label, colon and value
                                ' columns, and page-break-inside: avoid keeps the band from
                                ' splitting across printed pages.
                                strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                strbuild.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                ' The activity name and date are HTML-encoded, and the date is
                                ' floated to the right edge of the band.
                                strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("Activity").ToString) + "<span style='float:right'>Activity Date: " + HttpUtility.HtmlEncode(rcvdDr("LPD_ACTIVITYDATE").ToString) + "")
                                strbuild.AppendLine("</span></td></tr>")
                            Else
                                strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                strbuild.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("Activity").ToString) + "<span style='float:right'>Activity Date: " + HttpUtility.HtmlEncode(rcvdDr("LPD_ACTIVITYDATE").ToString) + "")
                                strbuild.AppendLine("</span></td></tr>")
                            End If

                            ' Which detail rows appear, and in what order, comes from this table
                            ' for the given form and activity. The code below only maps the
                            ' LTC_SUBDESC labels it recognises onto columns of the activity row.
                            rcvdDs = objLines.GetLeftHeadlines(Form, rcvdDr("ACTIVITY").ToString())
                            ' At most one branch below writes an opening row per sub-heading. A
                            ' label that matches no branch writes nothing, yet the closing tag
                            ' after the If chain is still appended.
                            For Each rcvdDr1 As Data.DataRow In rcvdDs.Rows
                                ' Labels are matched by exact, case-sensitive text, so any change
                                ' in the label wording makes that row drop out silently.
                                If rcvdDr1("LTC_SUBDESC").ToString() = "Activity date and time" Then
                                    ' When the date is DBNull, no row is opened, but the shared
                                    ' closing "</tr>" is still written for this sub-heading.
                                    If Not IsDBNull(rcvdDr("LPD_ACTIVITYDATE")) Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        ' The label cell writes LTC_SUBDESC without HtmlEncode;
                                        ' only the value cells taken from the activity row are
                                        ' encoded.
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("LPD_ACTIVITYDATE").ToString) + "</td>")
                                    End If

                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Activity done by" Then
                                    ' The person's name comes from the nr_name column of the
                                    ' activity row and is skipped entirely when null.
                                    If Not IsDBNull(rcvdDr("nr_name")) Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("nr_name").ToString) + "</td>")
                                    End If

                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Site" Then
                                    ' Each site flag equal to "Y" appends its fixed name plus a
                                    ' comma, in a fixed order. Leg comes last and adds no comma,
                                    ' and any value other than "Y" (including DBNull, whose text
                                    ' is "") counts as unset.
                                    Dim Sitecnt As String = ""
                                    If rcvdDr("LPC_SITEHAND").ToString() = "Y" Then
                                        Sitecnt = "Hand,"
                                    End If
                                    If rcvdDr("LPC_SITEFOREARM").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Fore arm,"
                                    End If
                                    If rcvdDr("LPC_SITEANTECUBITAL").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Antecubital,"
                                    End If
                                    If rcvdDr("LPC_SITEUPPERARM").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Upper arm,"
                                    End If
                                    If rcvdDr("LPC_SITEFOOT").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Foot,"
                                    End If
                                    If rcvdDr("LPC_SITESCALP").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Scalp,"
                                    End If
                                    If rcvdDr("LPC_SITEDIGITAL").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Digital,"
                                    End If
                                    If rcvdDr("LPC_SITETHUMB").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Thumb,"
                                    End If
                                    If rcvdDr("LPC_SITEEJV").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "EJV,"
                                    End If
                                    If rcvdDr("LPC_SITELEFTSUBCLAVIAN").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Left subclavian,"
                                    End If
                                    If rcvdDr("LPC_SITELEG").ToString() = "Y" Then
                                        Sitecnt = Sitecnt + "Leg"
                                    End If
                                    ' Worked example: Hand and Foot flagged gives "Hand,Foot,",
                                    ' TrimEnd makes it "Hand,Foot", and Replace makes it "Hand,
                                    ' Foot". Leg alone gives "Leg", and no flags give "", which
                                    ' skips the row.
                                    Sitecnt = Sitecnt.TrimEnd(",")
                                    Sitecnt = Sitecnt.Replace(",", ", ")
                                    If Sitecnt <> "" Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        ' Sitecnt is built only from the fixed literals above, so
                                        ' it is inserted without encoding.
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & Sitecnt & "")
                                        strbuild.AppendLine("</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Laterality" Then
                                    ' The same flag-to-list pattern is used for laterality: both
                                    ' flags set gives "Left,Right", which becomes "Left, Right";
                                    ' only Left gives "Left," trimmed to "Left".
                                    Dim latecnt As String = ""
                                    If rcvdDr("LPC_LATERALITYLEFT").ToString() = "Y" Then
                                        latecnt = "Left,"
                                    End If
                                    If rcvdDr("LPC_LATERALITYRIGHT").ToString() = "Y" Then
                                        latecnt = latecnt + "Right"
                                    End If
                                    latecnt = latecnt.TrimEnd(",")
                                    latecnt = latecnt.Replace(",", ", ")
                                    If latecnt <> "" Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & latecnt & "")
                                        strbuild.AppendLine("</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Gauge" Then
                                    ' Gauge flags append in ascending order, for example G 18 and
                                    ' G 20 set gives "G 18,G 20,", which becomes "G 18, G 20". G
                                    ' 26 is last and adds no comma.
                                    Dim gaucnt As String = ""
                                    If rcvdDr("LPC_GAUGEG14").ToString() = "Y" Then
                                        gaucnt = "G 14,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG16").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 16,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG18").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 18,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG20").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 20,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG22").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 22,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG24").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 24,"
                                    End If
                                    If rcvdDr("LPC_GAUGEG26").ToString() = "Y" Then
                                        gaucnt = gaucnt + "G 26"
                                    End If

                                    ' TrimEnd removes every trailing comma, and Replace then adds
                                    ' one space after each remaining comma.
                                    gaucnt = gaucnt.TrimEnd(",")
                                    gaucnt = gaucnt.Replace(",", ", ")
                                    If gaucnt <> "" Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & gaucnt & "")
                                        strbuild.AppendLine("</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Site assessment for Phlebitis" Then

                                    ' The score text is compared exactly with "0" through "5". Any
                                    ' other value, including DBNull (text "") or "6", contributes
                                    ' no score text, but the complication flags below are still
                                    ' appended.
                                    Dim phlcnt As String = ""
                                    If rcvdDr("LPN_SITEASSESSSCORE").ToString() = "0" Then
                                        phlcnt = "0 Healthy and Intact,"
                                    ElseIf rcvdDr("LPN_SITEASSESSSCORE").ToString() = "1" Then
                                        phlcnt = "1 Slight pain or Redness,"
                                    ElseIf rcvdDr("LPN_SITEASSESSSCORE").ToString() = "2" Then
                                        phlcnt = "2 Pale, Erythema, Swelling (Any two of the Signs),"
                                    ElseIf rcvdDr("LPN_SITEASSESSSCORE").ToString() = "3" Then
                                        phlcnt = "3 Pale, Erythema, Swelling, Induration (All of the 3 Signs),"
                                    ElseIf rcvdDr("LPN_SITEASSESSSCORE").ToString() = "4" Then
                                        phlcnt = "4 Pale, Erythema, Swelling, Induration, Palpable Venous Cord (All of the 3 Signs),"
                                    ElseIf rcvdDr("LPN_SITEASSESSSCORE").ToString() = "5" Then
                                        phlcnt = "5 Pale, Erythema, Swelling, Induration, Palpable Venous Cord, Pyrexia (All of the 3 Signs),"
                                    End If
                                    ' Complication flags follow the score text. For example, score
                                    ' "1" with Kinked gives "1 Slight pain or Redness,Kinked,"
                                    ' and, after trimming and spacing, "1 Slight pain or Redness,
                                    ' Kinked".
                                    If rcvdDr("LPC_SITEASSESSLEAKING").ToString() = "Y" Then
                                        phlcnt = phlcnt + "Leaking,"
                                    End If
                                    If rcvdDr("LPC_SITEASSESSPARTIALLYOUT").ToString() = "Y" Then
                                        phlcnt = phlcnt + "Partially Out,"
                                    End If
                                    If rcvdDr("LPC_SITEASSESSKINKED").ToString() = "Y" Then
                                        phlcnt = phlcnt + "Kinked,"
                                    End If
                                    If rcvdDr("LPC_SITEASSESSACCIDENTREMOVAL").ToString() = "Y" Then
                                        phlcnt = phlcnt + "Accidental Removal"
                                    End If
                                    phlcnt = phlcnt.TrimEnd(",")
                                    phlcnt = phlcnt.Replace(",", ", ")
                                    ' The row is written when either a known score or at least one
                                    ' flag produced text.
                                    If phlcnt <> "" Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & phlcnt & "")
                                        strbuild.AppendLine("</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "VIP Score" Then
                                    ' The VIP score is printed as its raw encoded text and is
                                    ' omitted only when the column is DBNull.
                                    If Not IsDBNull(rcvdDr("LPN_VIPSCORE")) Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("LPN_VIPSCORE").ToString) + "</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Site/Canula Care" Then
                                    ' This branch reads the same LPC_SITE* columns as the Site
                                    ' branch, so when both labels are returned the two rows show
                                    ' identical lists.
                                    Dim sitecare As String = ""
                                    If rcvdDr("LPC_SITEHAND").ToString() = "Y" Then
                                        sitecare = "Hand,"
                                    End If
                                    If rcvdDr("LPC_SITEFOREARM").ToString() = "Y" Then
                                        sitecare = sitecare + "Fore arm,"
                                    End If
                                    If rcvdDr("LPC_SITEANTECUBITAL").ToString() = "Y" Then
                                        sitecare = sitecare + "Antecubital,"
                                    End If
                                    If rcvdDr("LPC_SITEUPPERARM").ToString() = "Y" Then
                                        sitecare = sitecare + "Upper arm,"
                                    End If
                                    If rcvdDr("LPC_SITEFOOT").ToString() = "Y" Then
                                        sitecare = sitecare + "Foot,"
                                    End If
                                    If rcvdDr("LPC_SITESCALP").ToString() = "Y" Then
                                        sitecare = sitecare + "Scalp,"
                                    End If
                                    If rcvdDr("LPC_SITEDIGITAL").ToString() = "Y" Then
                                        sitecare = sitecare + "Digital,"
                                    End If
                                    If rcvdDr("LPC_SITETHUMB").ToString() = "Y" Then
                                        sitecare = sitecare + "Thumb,"
                                    End If
                                    If rcvdDr("LPC_SITEEJV").ToString() = "Y" Then
                                        sitecare = sitecare + "EJV,"
                                    End If
                                    If rcvdDr("LPC_SITELEFTSUBCLAVIAN").ToString() = "Y" Then
                                        sitecare = sitecare + "Left subclavian,"
                                    End If
                                    If rcvdDr("LPC_SITELEG").ToString() = "Y" Then
                                        sitecare = sitecare + "Leg"
                                    End If
                                    sitecare = sitecare.TrimEnd(",")
                                    sitecare = sitecare.Replace(",", ", ")
                                    If sitecare <> "" Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" & sitecare & "")
                                        strbuild.AppendLine("</td>")
                                    End If
                                ElseIf rcvdDr1("LTC_SUBDESC").ToString() = "Others" Then
                                    ' Free-text remarks are HTML-encoded before output, and the
                                    ' row is skipped only for DBNull, so an empty string still
                                    ' prints an empty value cell.
                                    If Not IsDBNull(rcvdDr("LPC_OTHERREMARKS")) Then
                                        strbuild.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strbuild.AppendLine("padding-left:10px; width:20%;' >" + rcvdDr1("LTC_SUBDESC").ToString + "</td>")
                                        strbuild.AppendLine("<td> : </td>")
                                        strbuild.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;'")
                                        strbuild.AppendLine(">" + HttpUtility.HtmlEncode(rcvdDr("LPC_OTHERREMARKS").ToString) + "</td>")
                                    End If
                                End If

                                ' This closes the row for every sub-heading, including labels
                                ' whose branch wrote nothing, so a skipped or unmatched label
                                ' leaves a lone "</tr>" in the output.
                                strbuild.AppendLine("</tr>")
                            Next

                            ' A blank full-width spacer row separates one activity's block from
                            ' the next.
                            strbuild.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' With no argument, AppendLine adds only a line break between serial groups,
                    ' so it adds nothing visible to the table.
                    strbuild.AppendLine()
                Next
                ' The table and both divs are closed only on the data path; the no-data path
                ' returns just its single div.
                strbuild.AppendLine("</table>")
                strbuild.AppendLine("</div></div>")
            End If
            ' On success the caller always receives a string, either the table markup or the
            ' no-data div.
            Dim strPage As String = strbuild.ToString()
            Return strPage
        Catch ex As Exception
            ' Logging uses the page's Request, so this method is meant to run during a live page
            ' request.
            Dim objGenFun As New GenFunction
            ' The log entry joins the method name, exception message, raw request URL and
            ' exception source, and also passes the exception object itself.
            objGenFun.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception Name: " + ex.Message + " Exception Path : " + Request.RawUrl + " Exception Source : " + ex.Source, ex, "", "")
            ' On any failure the function returns Nothing rather than an empty string, so callers
            ' must check for Nothing before using the result as markup.
            Return Nothing
        End Try
    End Function
#End Region

End Class
