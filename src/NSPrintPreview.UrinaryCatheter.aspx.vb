' Builds the printable HTML fragment for urinary catheter entries in the nurse screen print
' preview. LoadUrinaryCatheter asks LinesAndTubesCareBLL for the form serial rows of a patient and
' admission. For each serial it fetches the catheter activity records and, for each activity, the
' list of headline labels to print. Each headline label picks which record columns are gathered
' into one label, colon and value table row, so the headline table decides both which rows appear
' and their order. The markup is returned as one string for the page to place in its output, and
' failures are logged and return Nothing.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Drawing
Imports System.Math
Imports Microsoft.VisualBasic
Imports Cylaza.Mediware.CAS.Domain
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Cylaza.Mediware.CAS.Domain.PatientBLL
Imports System.Web.Services
Imports System.Configuration.ConfigurationManager
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Partial Class NS_NSPrintPreview

    Inherits System.Web.UI.Page

#Region "Nurse Screen Common Functions"
#Region "Nursing Care tab"
#Region "Line & Tubes Care"

    ''' <summary>
    ''' Parameters go straight to GetFormSerialNo, and Form is also reused to look up headlines for
    ''' each activity. Returns one of three results: a single no-data div, the full table markup, or
    ''' Nothing when any step throws. FormSlno defaults to an empty string and is forwarded
    ''' unchanged.
    ''' </summary>
    Public Function LoadUrinaryCatheter(ByVal Form As String, ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal FormSlno As String = "") As String
        Dim objBll As New LinesAndTubesCareBLL
        Dim dtUrinary As New DataTable
        Dim dtHeadlines As New DataTable
        Dim dtFormSerial As New DataTable
        Dim strContent As New StringBuilder
        ' drUrinary and drHeadlines are declared once here and reused as the loop variables of the
        ' nested For Each loops below.
        Dim drUrinary, drHeadlines As DataRow


        Try
            ' Only a returned table with zero rows leads to the no-data message; any other result
            ' goes on to build the table.
            dtFormSerial = objBll.GetFormSerialNo(Form, PtNo, IPNo, DoCode, FormSlno)
            If dtFormSerial IsNot Nothing AndAlso dtFormSerial.Rows.Count = 0 Then
                ' In this case the no-data div is the whole output and no table markup is opened.
                strContent.AppendLine("<div id='divNoData' class='NoData'><b>No data found.</b></div>")
            Else
                ' These two divs and the table stay open across all serials, so every activity of
                ' every serial lands in one table.
                strContent.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden; width:100%;'>")
                strContent.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                strContent.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")

                ' Each serial row supplies an LCN_SLNO key, and records for different serials are
                ' appended in the order GetFormSerialNo returns them.
                For i As Integer = 0 To dtFormSerial.Rows.Count - 1
                    ' The same dtUrinary variable is overwritten for each serial, so the loop
                    ' below reads only the current serial's records.
                    dtUrinary = objBll.GetUrinaryCatheter(dtFormSerial.Rows(i).Item("LCN_SLNO").ToString, "Y")
                    ' A serial with no records adds nothing but the blank line appended after this
                    ' block.
                    If dtUrinary.Rows.Count > 0 Then
                        For Each drUrinary In dtUrinary.Rows
                            ' Header colour depends on an exact, case-sensitive match. Only the
                            ' activity text Assisted for Insertion gets the darker blue bar, and
                            ' every other activity gets the lighter one. colspan 3 lets the header
                            ' span the label, colon and value columns of the rows below.
                            If drUrinary.Item("Activity") = "Assisted for Insertion" Then
                                strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#0A76DA; padding:3px; color:#fff; font-weight:bold; ")
                                strContent.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3' ")
                                ' Activity and date are written as their ToString text without
                                ' HTML encoding, and the date sits in a right-floated span inside
                                ' the same cell.
                                strContent.AppendLine(">" + drUrinary.Item("Activity").ToString + "<span style='float:right'>Activity Date: " + drUrinary.Item("LUD_ACTIVITYDATE").ToString + "")
                                strContent.AppendLine("</span></td></tr>")
                            Else
                                strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='background-color:#6cb5f8; padding:3px; color:#fff; font-weight:bold; ")
                                strContent.AppendLine("border-bottom:1px solid #317589; padding-right:15px;' colspan='3'")
                                strContent.AppendLine(">" + drUrinary.Item("Activity").ToString + "<span style='float:right'>Activity Date: " + drUrinary.Item("LUD_ACTIVITYDATE").ToString + "")
                                strContent.AppendLine("</span></td></tr>")
                            End If

                            ' Headlines are looked up per activity, so different activities can
                            ' print different sets of fields. The loop below follows the row order
                            ' of this table.
                            dtHeadlines = objBll.GetLeftHeadlines(Form, drUrinary.Item("ACTIVITY").ToString)

                            For Each drHeadlines In dtHeadlines.Rows
                                ' Size collects eleven size flags in a fixed ascending order.
                                ' Example: with only LUC_SIZE8F and LUC_SIZE12F set to Y, the text
                                ' grows to 8F,12F, then TrimEnd drops the trailing comma and
                                ' Replace adds spaces, giving 8F, 12F.
                                If drHeadlines.Item("LTC_SUBDESC").ToString = "Size" Then
                                    Dim StrSize As String = ""
                                    If drUrinary.Item("LUC_SIZE5F").ToString = "Y" Then
                                        StrSize = "5F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE6F").ToString = "Y" Then
                                        StrSize = StrSize + "6F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE8F").ToString = "Y" Then
                                        StrSize = StrSize + "8F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE10F").ToString = "Y" Then
                                        StrSize = StrSize + "10F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE12F").ToString = "Y" Then
                                        StrSize = StrSize + "12F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE14F").ToString = "Y" Then
                                        StrSize = StrSize + "14F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE16F").ToString = "Y" Then
                                        StrSize = StrSize + "16F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE18F").ToString = "Y" Then
                                        StrSize = StrSize + "18F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE20F").ToString = "Y" Then
                                        StrSize = StrSize + "20F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE22F").ToString = "Y" Then
                                        StrSize = StrSize + "22F,"
                                    End If
                                    If drUrinary.Item("LUC_SIZE24F").ToString = "Y" Then
                                        ' The last option carries no comma. TrimEnd below still
                                        ' strips the comma left by an earlier option when this
                                        ' flag is not Y.
                                        StrSize = StrSize + "24F"
                                    End If
                                    ' Commas are added bare and spaced only after trimming, so no
                                    ' trailing separator or space survives.
                                    StrSize = StrSize.TrimEnd(",")
                                    StrSize = StrSize.Replace(",", ", ")
                                    ' A label with no Y flags prints no cells at all, although the
                                    ' closing tr after this If chain is still appended.
                                    If StrSize <> "" Then
                                        ' Every value row has the same three cells: a 20 percent
                                        ' wide label from LTC_SUBDESC, a colon, and the wrapped
                                        ' value. The row is closed after the If chain.
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + StrSize + "")
                                        strContent.AppendLine("</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Type of catheter" Then
                                    Dim StrType As String = ""
                                    If drUrinary.Item("LUC_CATHETERTYPEFOLEY").ToString = "Y" Then
                                        StrType = "Foley’s catheter,"
                                    End If
                                    If drUrinary.Item("LUC_CATHETERTYPESILICON").ToString = "Y" Then
                                        StrType = StrType + "Silicon,"
                                    End If
                                    If drUrinary.Item("LUC_CATHETERTYPESILICONCOATED").ToString = "Y" Then
                                        StrType = StrType + "Silicon coated,"
                                    End If
                                    If drUrinary.Item("LUC_CATHETERTYPEPLAINRUBBER").ToString = "Y" Then
                                        StrType = StrType + "Plain rubber catheter"
                                    End If
                                    StrType = StrType.TrimEnd(",")
                                    StrType = StrType.Replace(",", ", ")
                                    If StrType <> "" Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + StrType + "")
                                        strContent.AppendLine("</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Lumen" Then
                                    Dim StrLumen As String = ""
                                    If drUrinary.Item("LUC_LUMENSINGLE").ToString = "Y" Then
                                        StrLumen = "Single,"
                                    End If
                                    If drUrinary.Item("LUC_LUMENDOUBLE").ToString = "Y" Then
                                        StrLumen = StrLumen + "Double,"
                                    End If
                                    If drUrinary.Item("LUC_LUMENTRIPLE").ToString = "Y" Then
                                        StrLumen = StrLumen + "Triple"
                                    End If
                                    StrLumen = StrLumen.TrimEnd(",")
                                    StrLumen = StrLumen.Replace(",", ", ")
                                    If StrLumen <> "" Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + StrLumen + "")
                                        strContent.AppendLine("</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Care" Then
                                    Dim StrCare As String = ""
                                    If drUrinary.Item("LUC_CARESTRICTASEPTICTECHNIQUE").ToString = "Y" Then
                                        StrCare = "Strict aseptic technique followed,"
                                    End If
                                    If drUrinary.Item("LUC_CAREIMMEDIATEDRAIN").ToString = "Y" Then
                                        StrCare = StrCare + "Immediate drain of urine inflated balloon,"
                                    End If
                                    If drUrinary.Item("LUC_CARESECURED").ToString = "Y" Then
                                        StrCare = StrCare + "Secured the catheter appropriately,"
                                    End If
                                    If drUrinary.Item("LUC_CARECONTINUOUSDRAINBAG").ToString = "Y" Then
                                        StrCare = StrCare + "Continuous drainage bag connected,"
                                    End If
                                    If drUrinary.Item("LUC_CAREHANGEDBLADDER").ToString = "Y" Then
                                        StrCare = StrCare + "Hanged below the level of bladder,"
                                    End If
                                    If drUrinary.Item("LUC_CARECATHETER").ToString = "Y" Then
                                        StrCare = StrCare + "Catheter care given,"
                                    End If
                                    If drUrinary.Item("LUC_CAREPERINEAL").ToString = "Y" Then
                                        StrCare = StrCare + "Perineal care given,"
                                    End If
                                    If drUrinary.Item("LUC_CARECATHREMOVED").ToString = "Y" Then
                                        StrCare = StrCare + "Removed the catheter,"
                                    End If
                                    If drUrinary.Item("LUC_CAREBLADDERIRRIGATION").ToString = "Y" Then
                                        StrCare = StrCare + "Continuous bladder irrigation,"
                                    End If
                                    If drUrinary.Item("LUC_CARECLAMPED").ToString = "Y" Then
                                        StrCare = StrCare + "Clamped after instillation of medications,"
                                    End If
                                    If drUrinary.Item("LUC_CAREURINEDRAIN").ToString = "Y" Then
                                        StrCare = StrCare + "Drain of urine noted at inflated balloon"
                                    End If
                                    StrCare = StrCare.TrimEnd(",")
                                    StrCare = StrCare.Replace(",", ", ")
                                    If StrCare <> "" Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;'>" + StrCare + "")
                                        strContent.AppendLine("</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Reason for Removal" Then
                                    Dim StrRemove As String = ""
                                    If drUrinary.Item("LUC_REMOVALREASONDRORDER").ToString = "Y" Then
                                        StrRemove = "Doctors order,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONPTREFUSED").ToString = "Y" Then
                                        StrRemove = StrRemove + "Patient refused to continue,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONTUBEOCCLUSION").ToString = "Y" Then
                                        StrRemove = StrRemove + "Tube occlusion,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONSTRICTIOMONTR").ToString = "Y" Then
                                        StrRemove = StrRemove + "Strict intake output monitoring stopped,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONDUECHANGE").ToString = "Y" Then
                                        StrRemove = StrRemove + "Due for change,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONACCIDTLREMVL").ToString = "Y" Then
                                        StrRemove = StrRemove + "Accidental removal,"
                                    End If
                                    If drUrinary.Item("LUC_REMOVALREASONREMVDBFPOSTOP").ToString = "Y" Then
                                        StrRemove = StrRemove + "Removed before 48 hours of post OP"
                                    End If
                                    StrRemove = StrRemove.TrimEnd(",")
                                    StrRemove = StrRemove.Replace(",", ", ")
                                    If StrRemove <> "" Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' >" + StrRemove + "")
                                        strContent.AppendLine("</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Others" Then
                                    If Not IsDBNull(drUrinary.Item("LUC_OTHERREMARKS")) Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;page-break-inside: avoid;'")
                                        strContent.AppendLine(">" + HttpUtility.HtmlEncode(drUrinary.Item("LUC_OTHERREMARKS").ToString) + "</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Activity date and time" Then
                                    If Not IsDBNull(drUrinary.Item("LUD_ACTIVITYDATE")) Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;' >" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td> : </td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px;padding-left:10px;' ")
                                        strContent.AppendLine(">" + drUrinary.Item("LUD_ACTIVITYDATE").ToString + "</td>")
                                    End If
                                ElseIf drHeadlines.Item("LTC_SUBDESC").ToString = "Activity done by" Then
                                    ' The row appears when either name is present. LUC_PERFORMEDBY
                                    ' then picks the doctor name for "D" or the nurse name for
                                    ' "N". Any other code leaves the cell empty.
                                    If (Not IsDBNull(drUrinary.Item("doc_name")) Or Not IsDBNull(drUrinary.Item("NR_NAME"))) Then
                                        strContent.AppendLine("<tr style='page-break-inside: avoid;' ><td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; ")
                                        strContent.AppendLine("padding-left:10px; width:20%;'>" + drHeadlines.Item("LTC_SUBDESC").ToString + "</td>")
                                        strContent.AppendLine("<td>:</td>")
                                        strContent.AppendLine("<td style='white-space: pre-wrap;word-wrap: break-word;padding-top:5px; padding-left:10px;' ")
                                        ' NR_name below differs in case from NR_NAME in the test
                                        ' above. DataRow lookup by name falls back to a
                                        ' case-insensitive match, so both refer to the same column
                                        ' when no other column differs only in case.
                                        If drUrinary.Item("LUC_PERFORMEDBY").ToString = "D" Then
                                            strContent.AppendLine(">" + HttpUtility.HtmlEncode(drUrinary.Item("doc_name").ToString) + "</td>")
                                        ElseIf drUrinary.Item("LUC_PERFORMEDBY").ToString = "N" Then
                                            strContent.AppendLine(">" + HttpUtility.HtmlEncode(drUrinary.Item("NR_name").ToString) + "</td>")
                                        Else
                                            strContent.AppendLine("></td>")
                                        End If
                                    End If
                                End If
                                ' Appended once per headline whether or not a branch opened a row,
                                ' including labels that match none of the branches.
                                strContent.AppendLine("</tr>")
                            Next
                            ' An empty spanning row separates consecutive activity records in the
                            ' printout.
                            strContent.AppendLine("<tr><td colspan='3'><br></td></tr>")
                        Next
                    End If
                    ' Adds only a line break to the markup, separating serials in the source with
                    ' no visible effect.
                    strContent.AppendLine("")
                Next
                ' The table and its two divs are closed only in the branch that opened them.
                strContent.AppendLine("</table>")
                strContent.AppendLine("</div></div>")
            End If
            ' Both branches reach here, so the caller gets either the no-data div or the full
            ' table.
            Return strContent.ToString

        Catch objExp As Exception
            ' Any exception in the lookups or while building discards the partial markup. The log
            ' entry records the method name, message, requested URL and source.
            Dim objFile As New GenFunction
            objFile.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & objExp.Message & " Exception Path : " & Request.RawUrl & " Exception Source : " & objExp.Source, objExp, "", "")
            ' Callers receive Nothing rather than an empty string when an error occurred, so they
            ' must handle it before writing the result to the page.
            Return Nothing
        End Try
    End Function

#End Region
#End Region
#End Region
End Class
