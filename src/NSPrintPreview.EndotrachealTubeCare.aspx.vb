' Builds the HTML fragment that a print preview shows for endotracheal tube care records, as one
' string. The single function asks LinesAndTubesCareBLL for the form serial numbers that match the
' form, patient, IP and doctor keys. For each serial it loads the activity rows, and for each
' activity it loads the headline labels that belong to that form and activity. Every label picks
' one field group from the activity row and writes it as a label : value table row; checkbox
' groups of "Y" flags are merged into one comma-separated list. The caller gets the markup, a
' no-data div when no serial matches, or Nothing if any step throws.
Imports System.Web.UI
Imports System.IO
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Text

Partial Class NS_NSPrintPreview

    Inherits System.Web.UI.Page

#Region " One"
    ''' <summary>
    ''' Returns the whole fragment as one string. FormSlno is optional and defaults to empty; it is
    ''' passed on to GetFormSerialNo unchanged. Output rows follow the row order of the three
    ''' lookups: serials, then activities within a serial, then headline labels within an activity.
    ''' </summary>
    Public Function LoadEndotrachealTubeCare(ByVal Form As String, ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal FormSlno As String = "") As String
        Dim LeftHeadData As DataTable
        Dim EndotrachealTubeCareData As DataTable
        ' Holds the serial rows that drive the outer loop. Only the LCN_SLNO column is read from
        ' each row.
        Dim FormSerialNo As DataTable
        ' One BLL instance serves all three lookups for the whole call: GetFormSerialNo,
        ' GetEndotrachealTubeCare and GetLeftHeadlines.
        Dim objLinesAndTubesBll As LinesAndTubesCareBLL
        objLinesAndTubesBll = New LinesAndTubesCareBLL
        LeftHeadData = New DataTable
        EndotrachealTubeCareData = New DataTable
        FormSerialNo = New DataTable


        ' All markup goes into this builder in document order. Nothing is written to the response
        ' here; the caller decides what to do with the returned string.
        Dim strFormdetals As New StringBuilder
        ' Any exception inside the block, from a lookup or from reading a missing column, ends the
        ' build. The partial markup is dropped and the catch returns Nothing.
        Try


            ' The five arguments are passed through unchanged. The rows that come back decide how
            ' many activity blocks the outer loop writes.
            FormSerialNo = objLinesAndTubesBll.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            ' Only a non-null table with zero rows produces the no-data message. A Nothing table
            ' goes to the Else branch, where reading its Rows throws, so the catch returns
            ' Nothing.
            If FormSerialNo IsNot Nothing AndAlso FormSerialNo.Rows.Count = 0 Then
                strFormdetals.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' The opening wrappers are written once, before the loop. All activity blocks from
                ' every serial therefore share one outer div pair and one table.
                strFormdetals.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                strFormdetals.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                ' There are three columns per row: label, a colon cell, and value. The activity
                ' header rows span all three through colspan='3'.
                strFormdetals.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                For K As Integer = 0 To FormSerialNo.Rows.Count - 1
                    ' Loads the activity rows for one serial. The serial is read as text from
                    ' LCN_SLNO, and the second argument is always the literal "Y".
                    EndotrachealTubeCareData = objLinesAndTubesBll.GetEndotrachealTubeCare(FormSerialNo.Rows(K)("LCN_SLNO").ToString(), "Y")
                    ' If a serial has no activity rows, its header, its label rows and its spacer
                    ' row are all skipped.
                    If EndotrachealTubeCareData.Rows.Count > 0 Then

                        ' Each activity row becomes one block: a coloured header row, then one row
                        ' for each matching headline label, then a spacer row.
                        For Each DataRowItem As DataRow In EndotrachealTubeCareData.Rows
                            If DataRowItem("Activity") = "Assisted for Insertion" Then
                                strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                strFormdetals.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                ' The activity name and date are HTML-encoded here. Both also sit
                                ' inside the right-floated span, so the date shows on the header
                                ' even when no "Activity date and time" label follows.
                                strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("Activity").ToString()) + "<span style='float:right'>Activity Date: " + Server.HtmlEncode(DataRowItem("LED_ACTIVITYDATE").ToString()) + "")
                                strFormdetals.AppendLine("</span></td></tr>")

                            Else
                                ' This is the same header markup as the branch above. Only the
                                ' background colour differs.
                                strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                strFormdetals.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("Activity").ToString()) + "<span style='float:right'>Activity Date: " + Server.HtmlEncode(DataRowItem("LED_ACTIVITYDATE").ToString()) + "")
                                strFormdetals.AppendLine("</span></td></tr>")
                            End If
                            LeftHeadData = objLinesAndTubesBll.GetLeftHeadlines(Form, DataRowItem("ACTIVITY").ToString())

                            For Each DataRowItem1 As DataRow In LeftHeadData.Rows
                                ' Each branch compares the label text exactly, including spaces
                                ' and case. So "VAP Bundle Compliance " and "Reason for Removal "
                                ' only match labels that end with that trailing space.
                                If DataRowItem1("LTC_SUBDESC").ToString() = "Readiness prior Insertion" Then
                                    Dim Readiness As String = ""
                                    If (DataRowItem("LEC_READINESSSEDATED").ToString() = "Y") Then
                                        Readiness = "Sedated,"
                                    End If
                                    If (DataRowItem("LEC_READINESSAPPROPRIATE").ToString() = "Y") Then
                                        Readiness = Readiness + "Appropriate ET tube, Laryngoscope & other accessories,"
                                    End If
                                    If (DataRowItem("LEC_READINESSSUCTION").ToString() = "Y") Then
                                        Readiness = Readiness + "Suction,"
                                    End If
                                    If (DataRowItem("LEC_READINESSAMBUCONNECTED").ToString() = "Y") Then
                                        Readiness = Readiness + "Ambu connected Oxygen,"
                                    End If
                                    If (DataRowItem("LEC_READINESSVENTILATORSTANDBY").ToString() = "Y") Then
                                        Readiness = Readiness + "Ventilator stand by,"
                                    End If
                                    ' "Not applicable" replaces whatever was gathered above
                                    ' instead of being added to it. With Sedated and NA both "Y",
                                    ' the value is just "Not applicable".
                                    If (DataRowItem("LEC_READINESSNA").ToString() = "Y") Then
                                        Readiness = "Not applicable"
                                    End If
                                    Readiness = Readiness.TrimEnd(",")
                                    ' Adding the space after each comma comes second. If it came
                                    ' first, a trailing ", " would survive, because TrimEnd(",")
                                    ' would stop at the space.
                                    Readiness = Readiness.Replace(",", ", ")
                                    If Readiness <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + Readiness + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If

                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Activity done by" Then
                                    ' The row is written when either name is present. The name
                                    ' shown depends on LEC_PERFORMEDBY: "D" prints InsertBy and
                                    ' "N" prints NR_NAME. Any other code leaves the cell empty.
                                    If Not IsDBNull(DataRowItem("InsertBy")) Or Not IsDBNull(DataRowItem("NR_NAME")) Then
                                        ' The label cell writes LTC_SUBDESC as it comes from the
                                        ' headline table. Every label row in this method writes it
                                        ' the same way.
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        ' The value cell's closing ">" is written inside each
                                        ' branch, so the opening td tag stays whole whichever
                                        ' branch runs.
                                        If DataRowItem("LEC_PERFORMEDBY").ToString() = "D" Then
                                            strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("InsertBy").ToString()) + "")
                                        ElseIf DataRowItem("LEC_PERFORMEDBY").ToString() = "N" Then
                                            strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("NR_NAME").ToString()) + "")
                                        Else
                                            ' Closes the td tag with an empty value when
                                            ' LEC_PERFORMEDBY is neither "D" nor "N", for example
                                            ' when it is empty or DBNull.
                                            strFormdetals.AppendLine(">")
                                        End If
                                        strFormdetals.AppendLine("</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Indication for insertion" Then
                                    ' This is a free-text field. The row appears only when the
                                    ' column is not DBNull; an empty string still writes a row
                                    ' with an empty value.
                                    If Not IsDBNull(DataRowItem("LEC_INSERTIONINDICATION")) Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("LEC_INSERTIONINDICATION").ToString()) + "</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Site of insertion" Then
                                    ' Oral/Nasal and Cuffed/Uncuffed are read as four separate
                                    ' flags. Any mix of them can appear together, in this fixed
                                    ' order.
                                    Dim InsertionSite As String = ""
                                    If (DataRowItem("LEC_INSERTIONSITEORAL").ToString() = "Y") Then
                                        InsertionSite = "Oral,"
                                    End If
                                    If (DataRowItem("LEC_INSERTIONSITENASAL").ToString() = "Y") Then
                                        InsertionSite = InsertionSite + "Nasal,"
                                    End If
                                    If (DataRowItem("LEC_INSERTIONSITECUFFED").ToString() = "Y") Then
                                        InsertionSite = InsertionSite + "Cuffed,"
                                    End If
                                    If (DataRowItem("LEC_INSERTIONSITEUNCUFFED").ToString() = "Y") Then
                                        ' Uncuffed, the last entry, is added without a comma. The
                                        ' TrimEnd below then has nothing to remove when it is the
                                        ' final one, and the output is the same as if a comma had
                                        ' been added.
                                        InsertionSite = InsertionSite + "Uncuffed"
                                    End If
                                    ' For example, Oral and Cuffed give "Oral,Cuffed," which
                                    ' becomes "Oral, Cuffed".
                                    InsertionSite = InsertionSite.TrimEnd(",")
                                    InsertionSite = InsertionSite.Replace(",", ", ")
                                    If InsertionSite <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + InsertionSite + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If

                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Size" Then
                                    ' Size is printed as stored, HTML-encoded, with no unit added.
                                    ' A DBNull size writes no row.
                                    If Not IsDBNull(DataRowItem("LEC_SIZE")) Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'")
                                        strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("LEC_SIZE").ToString()) + "</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Lip Level" Then
                                    ' Lip level follows the same rule as Size: the row appears
                                    ' only when the column is not DBNull, and the value is
                                    ' encoded.
                                    If Not IsDBNull(DataRowItem("LEC_LIPLEVEL")) Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'")
                                        strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("LEC_LIPLEVEL").ToString()) + "</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Placement confirmed by" Then
                                    ' The five confirmation flags are listed in fixed order. A row
                                    ' with Auscultation and O2 saturation set gives "Auscultation,
                                    ' O2 saturation".
                                    Dim PlacementConfirmed As String = ""
                                    If (DataRowItem("LEC_PLACECONFIRMEDAUSCULTATION").ToString() = "Y") Then
                                        PlacementConfirmed = "Auscultation,"
                                    End If
                                    If (DataRowItem("LEC_PLACECONFIRMEDBYCHESTXRAY").ToString() = "Y") Then
                                        PlacementConfirmed = PlacementConfirmed + "Chest X ray,"
                                    End If
                                    If (DataRowItem("LEC_PLACECONFIRMEDCAPNOGRAPHY").ToString() = "Y") Then
                                        PlacementConfirmed = PlacementConfirmed + "Capnography,"
                                    End If
                                    If (DataRowItem("LEC_PLACECONFIRMEDBILATCHESTMV").ToString() = "Y") Then
                                        PlacementConfirmed = PlacementConfirmed + "Bilateral Chest movement,"
                                    End If
                                    If (DataRowItem("LEC_PLACECONFIRMEDO2SATURATION").ToString() = "Y") Then
                                        ' The last entry carries no comma, as with Uncuffed above.
                                        PlacementConfirmed = PlacementConfirmed + "O2 saturation"
                                    End If
                                    ' Trimming and spacing work as in the readiness group.
                                    PlacementConfirmed = PlacementConfirmed.TrimEnd(",")
                                    PlacementConfirmed = PlacementConfirmed.Replace(",", ", ")
                                    If PlacementConfirmed <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + PlacementConfirmed + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Care" Then
                                    ' There are nine care flags, each appended in fixed order.
                                    ' Unlike readiness, no entry here replaces the others.
                                    Dim Care As String = ""
                                    If (DataRowItem("LEC_CARETUBESECURED").ToString() = "Y") Then
                                        Care = "Tube secured,"
                                    End If
                                    If (DataRowItem("LEC_CARESUCTIONED").ToString() = "Y") Then
                                        Care = Care + "Suctioned,"
                                    End If
                                    If (DataRowItem("LEC_CAREVENTILATORCONNECTED").ToString() = "Y") Then
                                        Care = Care + "Ventilator connected,"
                                    End If
                                    If (DataRowItem("LEC_CAREORALCARE").ToString() = "Y") Then
                                        Care = Care + "Oral care,"
                                    End If
                                    If (DataRowItem("LEC_CARESUBGLOTTICSUCTION").ToString() = "Y") Then
                                        Care = Care + "Subglottic suction,"
                                    End If
                                    If (DataRowItem("LEC_CARECUFFDEFLATED").ToString() = "Y") Then
                                        Care = Care + "Cuff deflated,"
                                    End If
                                    If (DataRowItem("LEC_CAREOROPHARYNGEALSUCTION").ToString() = "Y") Then
                                        Care = Care + "Oropharyngeal suction,"
                                    End If
                                    If (DataRowItem("LEC_CAREO2BYFACEMASK").ToString() = "Y") Then
                                        ' The text is appended exactly as written. It is display
                                        ' text only and is not checked against anything.
                                        Care = Care + "O2 by face mask after removal of endotracheal removal,"
                                    End If
                                    If (DataRowItem("LEC_CAREFOWLERPOSITION").ToString() = "Y") Then
                                        ' The last care entry has no trailing comma. It uses a
                                        ' typographic apostrophe, which goes out unencoded because
                                        ' the value is not HTML-encoded.
                                        Care = Care + "Fowler’s position"
                                    End If
                                    ' For example, Tube secured and Oral care give "Tube
                                    ' secured,Oral care," which becomes "Tube secured, Oral care".
                                    Care = Care.TrimEnd(",")
                                    Care = Care.Replace(",", ", ")
                                    If Care <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + Care + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "VAP Bundle Compliance " Then
                                    Dim Compliance As String = ""
                                    If (DataRowItem("LEC_VAPBUNDLEBEDELEVATION").ToString() = "Y") Then
                                        Compliance = "30-degree Head of Bed Elevation,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEMOUTHWASH").ToString() = "Y") Then
                                        Compliance = Compliance + "Chlorhexidine mouth wash,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEDAILYSEDATION").ToString() = "Y") Then
                                        Compliance = Compliance + "Daily Sedation Vacation & assessment of readiness to extubate,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEPROTONPUMP").ToString() = "Y") Then
                                        Compliance = Compliance + "Proton pump inhibitors,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLH2RECEPTORE").ToString() = "Y") Then
                                        Compliance = Compliance + "H2 receptor Antagonist,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEANTACID").ToString() = "Y") Then
                                        Compliance = Compliance + "Antacid,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLELOWMOLECULARWT").ToString() = "Y") Then
                                        Compliance = Compliance + "Low Molecular Weight Peparin Prophylaxis,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEUNFRACTIONHEPARIN").ToString() = "Y") Then
                                        Compliance = Compliance + "Unfractionated Heparin,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEOTHRBLOODTHINNERS").ToString() = "Y") Then
                                        Compliance = Compliance + "Other blood thinners,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLETEDAPPLIED").ToString() = "Y") Then
                                        Compliance = Compliance + "TED applied,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEDVTPUMP").ToString() = "Y") Then
                                        Compliance = Compliance + "DVT pump,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLEFREQUENTPOSCHANGE").ToString() = "Y") Then
                                        Compliance = Compliance + "Frequent Position change,"
                                    End If
                                    If (DataRowItem("LEC_VAPBUNDLENA").ToString() = "Y") Then
                                        Compliance = Compliance + "Not Applicable"
                                    End If
                                    ' The compliance text is trimmed and spaced as the other
                                    ' groups are, before the empty check.
                                    Compliance = Compliance.TrimEnd(",")
                                    Compliance = Compliance.Replace(",", ", ")
                                    If Compliance <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + Compliance + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Details" Then
                                    ' Remarks are free text. They are HTML-encoded, and this row
                                    ' alone also puts page-break-inside: avoid on the value cell.
                                    If Not IsDBNull(DataRowItem("LEC_OTHERREMARKS")) Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;' ")
                                        strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("LEC_OTHERREMARKS").ToString()) + "</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Reason for Removal " Then
                                    ' There are four removal flags. "Not applicable" is appended,
                                    ' not substituted, so it can appear after other reasons.
                                    Dim Removal As String = ""
                                    If (DataRowItem("LEC_REMOVALREASONSPNDBREATHING").ToString() = "Y") Then
                                        Removal = "Spontaneous breathing,"
                                    End If
                                    If (DataRowItem("LEC_REMOVALREASONACCIDTLREMVL").ToString() = "Y") Then
                                        Removal = Removal + "Accidental removal,"
                                    End If
                                    If (DataRowItem("LEC_REMOVALREASONRPLCEWITHTUBE").ToString() = "Y") Then
                                        Removal = Removal + "Replacing with tracheostomy tube,"
                                    End If
                                    If (DataRowItem("LEC_REMOVALREASONNA").ToString() = "Y") Then
                                        Removal = Removal + "Not applicable"
                                    End If
                                    ' For example, Spontaneous breathing and Accidental removal
                                    ' give "Spontaneous breathing, Accidental removal".
                                    Removal = Removal.TrimEnd(",")
                                    Removal = Removal.Replace(",", ", ")
                                    If Removal <> "" Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        strFormdetals.AppendLine("<td>:</td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + Removal + "")
                                        strFormdetals.AppendLine("</td>")
                                    End If
                                ElseIf DataRowItem1("LTC_SUBDESC").ToString() = "Activity date and time" Then
                                    If Not IsDBNull(DataRowItem("LED_ACTIVITYDATE")) Then
                                        strFormdetals.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strFormdetals.AppendLine("padding-left:10px; width:20%;' >" + DataRowItem1("LTC_SUBDESC").ToString() + "</td>")
                                        ' This colon cell has spaces around the colon. The other
                                        ' label rows use "<td>:</td>".
                                        strFormdetals.AppendLine("<td> : </td>")
                                        strFormdetals.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strFormdetals.AppendLine(">" + Server.HtmlEncode(DataRowItem("LED_ACTIVITYDATE").ToString()) + "</td>")
                                    End If
                                End If
                                ' Runs after every headline label, whether or not a branch above
                                ' wrote a row for it.
                                strFormdetals.AppendLine("</tr>")
                            Next
                            ' An empty full-width row after each activity block separates it from
                            ' the next block in the shared table.
                            strFormdetals.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' Adds only a line break to the text after each serial. It does not change how
                    ' the HTML renders.
                    strFormdetals.AppendLine()
                Next
                ' The table and its two divs are closed only in this branch. The no-data branch
                ' writes just its own div.
                strFormdetals.AppendLine("</table>")
                strFormdetals.AppendLine("</div></div>")
            End If

            ' Returns the built markup. On this path the result is never Nothing; an empty match
            ' yields the no-data div.
            Return strFormdetals.ToString()
        Catch ex As Exception
            ' The log line records the method name, the exception message, the request's raw URL
            ' and the exception source, and passes the exception itself.
            Dim objGenFun As GenFunction = New GenFunction
            objGenFun.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & ex.Source, ex, "", "")
            ' Callers must handle Nothing as the failure result, since the success paths always
            ' return a string.
            Return Nothing
        End Try

    End Function
#End Region

#Region " Two"
#End Region

End Class
