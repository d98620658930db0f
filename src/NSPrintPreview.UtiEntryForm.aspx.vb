Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Reflection
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the UTI form print preview and writes it into PrintAreaDiv. It loads an HTML
    ''' template, fills the patient, hospital and doctor placeholders, and renders each saved UTI
    ''' entry for the request as stacked dashboard blocks: clinical details, two symptom groups,
    ''' laboratory findings, a lab-results grid, risk factors, an antibiogram table and the outcome.
    ''' The assembled markup then replaces the [Details] placeholder. Nothing is returned. A failure
    ''' is logged, and the preview area is not filled.
    ''' </summary>
    Private Sub LoadUTIEntry(_ptno As String, Ipno As String, _docode As String, ReqNo As String)
        Dim oUTIEntry As New DataTable
        Dim oPatientInfo As DataTable
        Dim oPro As DataTable
        Dim oLab As New DataTable
        Dim oAnti As New DataTable
        Dim oPal As DataTable
        ' stData holds the whole template text. Each placeholder replacement below produces a new
        ' string that is assigned back to it, and the final text becomes the content of
        ' PrintAreaDiv.
        Dim stData As String = ""
        Dim oGeneralFunction As GenFunction
        Dim oHospitalBLL As HospitalBLL
        Dim oPatientBLL As PatientBLL
        Dim iLab As Integer
        ' strCurrentRequest collects only the body that replaces [Details]. The template around it
        ' is handled separately through stData.
        Dim strCurrentRequest As StringBuilder
        Dim oHospst As SettingsBLL
        Dim oHospstDto As HospitalSettingsDto
        Dim oUTIEntryBLL As UTIEntryBLL
        ' These four flags record which procedure columns got a header in the lab grid. A flag is
        ' set to 1 only when its header cell is written. The data rows later write a cell for the
        ' second, third and fourth columns only when the matching flag is 1, so those body cells
        ' stay in step with the header.
        Dim FirstProcShown As Integer
        Dim SecondProcShown As Integer
        Dim ThirdProcShown As Integer
        Dim FourthProcShown As Integer
        Dim GeneralFunction As GenFunction

        ' strData is reused by every section. Each block resets it, builds either a value row or a
        ' joined symptom line into it, and tests it for emptiness to decide whether the section
        ' heading prints at all.
        Dim strData As String = String.Empty
        strCurrentRequest = New StringBuilder
        oHospstDto = New HospitalSettingsDto
        oHospst = New SettingsBLL
        GeneralFunction = New GenFunction
        oPro = New DataTable
        oPal = New DataTable
        oHospitalBLL = New HospitalBLL
        ' The criteria object is filled only inside the doctor block below, and only with the
        ' doctor code, so the doctor lookup matches on that single field.
        Dim oCriteria As New Cylaza.Mediware.CAS.Core.Criteria
        Dim strSQL As String = ""
        oPatientBLL = New PatientBLL
        oPatientInfo = New DataTable
        oGeneralFunction = New GenFunction
        oUTIEntryBLL = New UTIEntryBLL
        ' All four column flags start at 0 here. A procedure that is skipped because of a null
        ' description or a repeated code therefore never gets data cells in the grid.
        FirstProcShown = 0
        SecondProcShown = 0
        ThirdProcShown = 0
        FourthProcShown = 0
        Dim UTIIndex As Integer = 0
        iLab = 0
        Try


            ' The patient row is fetched by the PT_NO query-string value rather than by the _ptno
            ' parameter. Its only use below is the row-count test that decides whether hospital
            ' information is filled in.
            oPatientInfo = oPatientBLL.GetPatientById(Request("PT_NO"), "", "", "", "")

            ' The UTI entries and antibiotic rows are keyed on the four parameters. The lab
            ' results are keyed on the PT_NO and IP_NO query-string values. The mapped procedure
            ' list takes no key, so the grid columns come from the same list whichever patient is
            ' shown.
            oUTIEntry = oUTIEntryBLL.LoadPrevUTIEntryView(_ptno, Ipno, _docode, ReqNo)
            oLab = oUTIEntryBLL.LoadMappedProcedureResults(Request("PT_NO"), Request("IP_NO"))
            oAnti = oUTIEntryBLL.LoadPrevUTIAntibioEntry(_ptno, Ipno, _docode, ReqNo)
            oPro = oUTIEntryBLL.LoadMappedProcedures


            oHospstDto = oHospst.GetHospitalSettings()
            ' The title is set before the template is read, so it is in place even when a later
            ' step fails and the Catch skips the rest.
            spTitle.InnerText = "UTI Form Preview"


            ' The template is read from the html folder under the application root.
            ' Server.HtmlDecode runs over the whole file, so encoded entities in the template
            ' become literal characters before the bracketed placeholders are replaced.
            Dim strHTMLFolderPath As String = Server.MapPath("~") & "\html\"
            Dim objStreamReader As StreamReader
            Dim objFileInfo As New FileInfo(strHTMLFolderPath & "NSUTIEntryFormPreview.html")
            ' A missing template throws here. Control then goes to the Catch, so PrintAreaDiv is
            ' never assigned.
            objStreamReader = objFileInfo.OpenText()
            stData = Server.HtmlDecode(objStreamReader.ReadToEnd())
            objStreamReader.Close()

            ' PatientDetails gets the template text before the hospital and doctor placeholders
            ' are replaced below.
            PatientDetails(stData)

            ' HospitalInformation is called only when the patient lookup returned at least one
            ' row. It is passed the Mhcode query-string value.
            If oPatientInfo.Rows.Count > 0 Then
                oGeneralFunction.HospitalInformation(stData, Request("Mhcode"))

            End If

            Dim oDocAdd As New DoctorDto
            Dim oDocBLL = New DoctorBLL

            ' Visual Basic treats Nothing as an empty string when it compares strings. Both a
            ' missing Docode and an empty one therefore skip the doctor block, and the doctor
            ' placeholders are not replaced.
            If Request("Docode") <> Nothing Then
                oCriteria.Add("DoCode", "=", Request("Docode"), "")

                ' ElementAtOrDefault returns Nothing when no doctor matches the code. The If
                ' operator then keeps the freshly created DoctorDto, so the three replacements
                ' below read that object's properties rather than a missing one.
                oDocAdd = If(oDocBLL.Retrieve(oCriteria).ElementAtOrDefault(0), oDocAdd)
                ' Name, qualification and speciality are HTML-encoded before they replace their
                ' placeholders, so any markup characters in them print as text.
                stData = stData.Replace("[DoctorName]", HttpUtility.HtmlEncode(oDocAdd.DocName.ToString()))
                stData = stData.Replace("[DocQualification]", HttpUtility.HtmlEncode(oDocAdd.DocQualification.ToString()))
                stData = stData.Replace("[Speciality]", HttpUtility.HtmlEncode(oDocAdd.Speciality.ToString()))

            End If


            ' Clearing the builder here makes the [Details] body start empty.
            strCurrentRequest.Clear()

            Dim swrittertemp1 As New System.IO.StringWriter()
            Dim hwritertemp1 As New System.Web.UI.HtmlTextWriter(swrittertemp1)

            ' An empty ReqNo produces the no-data message instead of entry blocks. A non-empty
            ' ReqNo with no saved entries produces neither, so [Details] is replaced with an empty
            ' string.
            If ReqNo <> "" Then

                If oUTIEntry.Rows.Count > 0 Then

                    ' Each saved entry row becomes its own run of blocks, in the fixed order
                    ' below. Two entries print one after the other, each with its own headings.
                    For UTIIndex = 0 To oUTIEntry.Rows.Count - 1

                        ' Each section sits in a dashboard div, an inner div and a borderless
                        ' full-width table. The three are closed together after the section's last
                        ' row.
                        strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")

                        strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                        strCurrentRequest.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                        ' IIf evaluates both of its result arguments, but Convert.ToString turns
                        ' DBNull into an empty string, so building the cell for a null column
                        ' cannot fail. Only DBNull hides the section. A stored empty string still
                        ' prints the Diagnosis heading over a blank row. The text is HTML-encoded,
                        ' and white-space: pre keeps its line breaks.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_DIAGNOSIS")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_DIAGNOSIS"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Diagnosis</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        ' Brief history follows the same rule: the heading prints whenever the
                        ' column is not DBNull, and the text is encoded before it is appended.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_BRIEFHISTORY")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_BRIEFHISTORY"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Brief History</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        ' Because IIf evaluates both of its arguments, CDate would run on a DBNull
                        ' value and throw. This outer IsDBNull test is what keeps a null device
                        ' date from sending the whole preview into the Catch.
                        If Not IsDBNull(oUTIEntry(UTIIndex)("UED_DEVICEDATE")) Then
                            ' Dates are formatted as dd/MM/yyyy hh:mm:ss tt with the invariant
                            ' culture, so the output does not change with the server culture. A
                            ' time of 14:05 prints as 02:05:00 PM.
                            strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UED_DEVICEDATE")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & CDate(oUTIEntry(UTIIndex)("UED_DEVICEDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td></tr>")
                            If (strData <> String.Empty) Then
                                strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Date of device insertion</td></tr>")
                                strCurrentRequest.AppendLine(strData)
                            End If
                        End If

                        strData = String.Empty
                        ' The event date uses the same outer guard and the same invariant
                        ' twelve-hour format as the device date.
                        If Not IsDBNull(oUTIEntry(UTIIndex)("UED_EVENTDATE")) Then
                            strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UED_EVENTDATE")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & CDate(oUTIEntry(UTIIndex)("UED_EVENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td></tr>")
                            If (strData <> String.Empty) Then
                                strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Date of event</td></tr>")
                                strCurrentRequest.AppendLine(strData)
                            End If
                        End If

                        strData = String.Empty
                        ' Catheter days are printed exactly as stored and converted to text, with
                        ' no calculation from the device and event dates above.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_CATHETERDAYS")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_CATHETERDAYS"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Number of catheter days</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        ' Event type and transfer text are encoded free text. Each shows its
                        ' heading only when its column is not DBNull.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_EVENTTYPE")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_EVENTTYPE"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Event Types</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_PATIENTTRANSFERTO")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_PATIENTTRANSFERTO"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Patient is transferred To/From</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If
                        ' These three lines close the first section's table and its two divs. They
                        ' run even when none of its seven fields printed, so an entry with only
                        ' nulls still leaves an empty block.
                        strCurrentRequest.AppendLine("</table>")
                        strCurrentRequest.AppendLine("</div>")
                        strCurrentRequest.AppendLine("</div>")


                        strData = String.Empty
                        ' Each set symptom adds its label with a trailing comma, in this fixed
                        ' order whatever order the symptoms were chosen in. Only an exact "Y"
                        ' counts, and a DBNull flag turns into an empty string and is skipped.
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_ANYAGEFEVER").ToString() = "Y", "Fever ( > 38° C),", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_URGENCY").ToString() = "Y", "Urgency,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_FREQUENCY").ToString() = "Y", "Frequency,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_ANYAGEDYSURIA").ToString() = "Y", "Dysuria,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_SUPRAPUBICTENDERNESS").ToString() = "Y", "Suprapubic Tenderness,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_COSTVERTEBRALANGLE").ToString() = "Y", "Cost Vertebral Angle,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_PAINORTENDERNESS").ToString() = "Y", "Pain or Tenderness,", "")
                        ' The group appears only when at least one flag is set. Substring drops
                        ' the last character, which is always the trailing comma of the last
                        ' label. With Urgency and Dysuria set, "Urgency,Dysuria," becomes
                        ' "Urgency,Dysuria". No space is added after the commas.
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                            strCurrentRequest.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            strCurrentRequest.AppendLine("<tr><td class='Subtitle'>Patient of any age</td></tr>")
                            ' The labels are fixed text and go into the cell unencoded.
                            ' white-space: pre keeps the joined line from wrapping.
                            strCurrentRequest.AppendLine("<tr><td style='white-space: pre;padding-top:5px;color:#000000;' >" & strData.Substring(0, strData.Length - 1) & "</td></tr>")
                            strCurrentRequest.AppendLine("</table>")
                            strCurrentRequest.AppendLine("</div>")
                            strCurrentRequest.AppendLine("</div>")
                        End If

                        strData = String.Empty
                        ' The below-one-year group uses its own flags in the same join-and-trim
                        ' pattern. Fever and dysuria have separate columns here, so each can print
                        ' in both groups when both flags are set.
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_BELOWAGEFEVER").ToString() = "Y", "Fever ( > 38° C),", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_HYPOTHERMIA").ToString() = "Y", "Hypothermia,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_APNEA").ToString() = "Y", "Apnea,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_BRADYCARDIA").ToString() = "Y", "Bradycardia,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_VOMITING").ToString() = "Y", "Vomiting,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_BELOWAGEDYSURIA").ToString() = "Y", "Dysuria,", "")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                            strCurrentRequest.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            strCurrentRequest.AppendLine("<tr><td class='Subtitle'>Patient below 1 year of age</td></tr>")
                            strCurrentRequest.AppendLine("<tr><td style='white-space: pre;padding-top:5px;color:#000000;' >" & strData.Substring(0, strData.Length - 1) & "</td></tr>")
                            strCurrentRequest.AppendLine("</table>")
                            strCurrentRequest.AppendLine("</div>")
                            strCurrentRequest.AppendLine("</div>")
                        End If

                        strData = String.Empty
                        ' Laboratory findings are joined and trimmed the same way. Every label,
                        ' including the last one, ends in a comma, so Substring always removes
                        ' exactly that comma.
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_BLOODCULTURE").ToString() = "Y", "Blood culture,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_POSITIVECULTURE").ToString() = "Y", "Positive Culture With > 10" & ChrW(&H9D) & ChrW(&H9D) & ChrW(&HAD) & ChrW(&HAD) & " CFU/ml With Not More Than 2 Species of Micro-Organism,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_MICROORGANISM").ToString() = "Y", "Micro-Organism Seen on Gram Stain of Unspun Urine,", "")
                        strData = strData & IIf(oUTIEntry(UTIIndex)("UEC_ONEPOSITIVECULTURE").ToString() = "Y", "1 Positive Culture With > 10³ CFU/ml & < 10 CFU/ml With Not More Than 2 Species of Micro-Organisms,", "")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                            strCurrentRequest.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            strCurrentRequest.AppendLine("<tr><td class='Subtitle'>Laboratory Findings</td></tr>")
                            strCurrentRequest.AppendLine("<tr><td style='white-space: pre;padding-top:5px;color:#000000;' >" & strData.Substring(0, strData.Length - 1) & "</td></tr>")
                            strCurrentRequest.AppendLine("</table>")
                            strCurrentRequest.AppendLine("</div>")
                            strCurrentRequest.AppendLine("</div>")
                        End If

                        ' oLab is loaded once, before the entry loop, so the same lab grid is
                        ' repeated under every UTI entry. iLab stores its row count, which bounds
                        ' the row loop below.
                        If oLab.Rows.Count > 0 Then
                            iLab = oLab.Rows.Count


                            strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strCurrentRequest.AppendLine("<tr><td class='SubHeadStyle'>Lab Results</td></tr>")
                            strCurrentRequest.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                            If oLab.Rows.Count > 0 Then


                                ' The four codes start empty. A column whose header is never
                                ' written keeps an empty code, so no lab row can match it.
                                Dim index As Integer = 0
                                Dim strProID1 As String = ""
                                Dim strProID2 As String = ""
                                Dim strProID3 As String = ""
                                Dim strProID4 As String = ""
                                Dim iCount1 As Integer = 0
                                ' The grid header always starts with a Date column. Procedure
                                ' columns follow in the order of the mapped procedure rows.
                                strCurrentRequest.AppendLine("<table class='TableData FS11 TableDataHover' style='width:90%;'>")
                                strCurrentRequest.AppendLine("<tr>")
                                strCurrentRequest.AppendLine("<td style='width:15%;' class='TableHead'><b>Date</b></td>")

                                ' Only the first four rows of the mapped procedure list can become
                                ' columns. Later rows are visited by the loop but match none of
                                ' the index tests. A row with a null ProDesc adds no column and
                                ' leaves its code empty.
                                If oPro.Rows.Count > 0 Then
                                    index = oPro.Rows.Count
                                    For i As Integer = 0 To index - 1

                                        If Not IsDBNull(oPro.Rows(i)("ProDesc")) Then
                                            ' The first procedure gets a column whenever its
                                            ' description is present. Its code in strProID1 is
                                            ' what the first data column matches against.
                                            If i = 0 Then
                                                strProID1 = oPro.Rows(i)("ProCode").ToString
                                                strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><label id='lblFirstProc' style='font-weight:bold;' runat='server'>" & HttpUtility.HtmlEncode(oPro.Rows(i)("ProDesc").ToString) & "</label></td>")
                                                FirstProcShown = 1
                                            End If
                                            ' A later procedure gets a column only if its code
                                            ' differs from the codes read from the rows before it.
                                            ' For codes A, A, B, the second row is dropped and B
                                            ' becomes the second visible column. This keeps the
                                            ' codes of the shown columns distinct, so each lab row
                                            ' can fill at most one procedure cell.
                                            If i = 1 Then
                                                strProID2 = oPro.Rows(i)("ProCode").ToString
                                                If strProID2 <> strProID1 Then
                                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><label id='lblSecondProc' style='font-weight:bold;' runat='server'>" & HttpUtility.HtmlEncode(oPro.Rows(i)("ProDesc").ToString) & "</label></td>")
                                                    SecondProcShown = 1
                                                End If
                                            End If
                                            ' The third procedure is compared against both earlier
                                            ' codes, and the fourth against all three. An empty
                                            ' earlier code, from a null description, never blocks
                                            ' a later one.
                                            If i = 2 Then
                                                strProID3 = oPro.Rows(i)("ProCode").ToString
                                                If strProID3 <> strProID2 And strProID3 <> strProID1 Then
                                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><label id='lblThirdProc' style='font-weight:bold;' runat='server'>" & HttpUtility.HtmlEncode(oPro.Rows(i)("ProDesc").ToString) & "</label></td>")
                                                    ThirdProcShown = 1
                                                End If
                                            End If
                                            If i = 3 Then
                                                strProID4 = oPro.Rows(i)("ProCode").ToString
                                                If strProID4 <> strProID3 And strProID4 <> strProID2 And strProID4 <> strProID1 Then
                                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><label id='lblThirdProc' style='font-weight:bold;' runat='server'>" & HttpUtility.HtmlEncode(oPro.Rows(i)("ProDesc").ToString) & "</label></td>")
                                                    FourthProcShown = 1
                                                End If
                                            End If
                                        End If
                                    Next
                                Else
                                    ' With no mapped procedures, four fixed headings are written.
                                    ' No procedure code or flag is set, though, so each data row
                                    ' below carries only its Date cell.
                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><b>TLC</b></td>")
                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><b>Urine < RE ME</b></td>")
                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><b>Urine C/s</b></td>")
                                    strCurrentRequest.AppendLine("<td style='width:20%;' class='TableHead'><b>Blood C/s</b></td>")
                                End If

                                strCurrentRequest.AppendLine("</tr>")

                                ' One grid row is written per lab result row, in the order the
                                ' results were returned.
                                For j As Integer = 0 To iLab - 1

                                    strCurrentRequest.AppendLine("<tr>")
                                    strCurrentRequest.AppendLine("<td style='width:15%;padding-left:3px;' class='TableData'>")
                                    ' A null entry date leaves the Date cell empty. Every branch
                                    ' of the index chain formats the date the same way, so each
                                    ' row's date has the same invariant form whatever its
                                    ' position.
                                    If Not IsDBNull(oLab.Rows(j)("TSD_ENTDATE")) Then
                                        If j = 0 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 1 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 2 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 3 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 4 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 5 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 6 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 7 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        ElseIf j = 8 Then
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        Else
                                            strCurrentRequest.AppendLine(CDate(oLab.Rows(j)("TSD_ENTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                        End If
                                    End If
                                    strCurrentRequest.AppendLine("</td>")

                                    ' The first result column depends on strProID1 being non-empty
                                    ' rather than on FirstProcShown. Both are set together when
                                    ' the first header is written, so they agree.
                                    If strProID1 <> String.Empty Then
                                        strCurrentRequest.AppendLine("<td style='width:15%;padding-left:3px;' class='TableData'>")
                                        ' A value goes into a column only when the row's PD_CODE
                                        ' equals that column's procedure code and at least one of
                                        ' the two results is present. Otherwise the cell is still
                                        ' written, but empty, so the row keeps one cell per shown
                                        ' column. With columns A and B, a row whose code is B
                                        ' leaves A blank and fills B.
                                        If strProID1 = oLab.Rows(j)("PD_CODE").ToString() AndAlso ((Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Or (Not IsDBNull(oLab.Rows(j)("TSN_RESULT")))) Then

                                            If j = 0 Then
                                                ' The text result wins over the numeric one. When
                                                ' both are present, TSC_RESULT prints, and
                                                ' TSN_RESULT prints only when TSC_RESULT is null. As
                                                ' with the dates, every index branch does the same
                                                ' thing.
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 1 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 2 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 3 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 4 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 5 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 6 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 7 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 8 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            Else
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            End If
                                        End If
                                        strCurrentRequest.AppendLine("</td>")
                                    End If


                                    ' The second column repeats the first column's matching
                                    ' against strProID2. It is written only when SecondProcShown
                                    ' is 1, so a procedure dropped as a repeated code gets no
                                    ' header and no cells.
                                    If SecondProcShown = 1 Then
                                        strCurrentRequest.AppendLine("<td style='width:15%;padding-left:3px;' class='TableData'>")
                                        If strProID2 = oLab.Rows(j)("PD_CODE").ToString() AndAlso ((Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Or (Not IsDBNull(oLab.Rows(j)("TSN_RESULT")))) Then

                                            If j = 0 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 1 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 2 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 3 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 4 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 5 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 6 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 7 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 8 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            Else
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            End If
                                        End If
                                        strCurrentRequest.AppendLine("</td>")
                                    End If


                                    ' The third column works the same way against strProID3,
                                    ' guarded by ThirdProcShown.
                                    If ThirdProcShown = 1 Then
                                        strCurrentRequest.AppendLine("<td style='width:15%;padding-left:3px;' class='TableData'>")
                                        If strProID3 = oLab.Rows(j)("PD_CODE").ToString() AndAlso ((Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Or (Not IsDBNull(oLab.Rows(j)("TSN_RESULT")))) Then

                                            If j = 0 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 1 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 2 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 3 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 4 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 5 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 6 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 7 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 8 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            Else
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            End If
                                        End If
                                        strCurrentRequest.AppendLine("</td>")
                                    End If


                                    ' The fourth column matches strProID4 and is guarded by
                                    ' FourthProcShown, which is set only when that code differs
                                    ' from all three earlier codes.
                                    If FourthProcShown = 1 Then
                                        strCurrentRequest.AppendLine("<td style='width:15%;padding-left:3px;' class='TableData'>")
                                        If strProID4 = oLab.Rows(j)("PD_CODE").ToString() AndAlso ((Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Or (Not IsDBNull(oLab.Rows(j)("TSN_RESULT")))) Then

                                            If j = 0 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 1 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 2 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 3 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 4 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 5 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 6 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 7 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            ElseIf j = 8 Then
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            Else
                                                If (Not IsDBNull(oLab.Rows(j)("TSC_RESULT"))) Then
                                                    strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(oLab.Rows(j)("TSC_RESULT").ToString()))
                                                Else
                                                    strCurrentRequest.AppendLine(oLab.Rows(j)("TSN_RESULT").ToString())
                                                End If
                                            End If
                                        End If
                                        strCurrentRequest.AppendLine("</td>")
                                    End If

                                    ' Each grid row is closed after the Date cell and whichever
                                    ' procedure cells were written.
                                    strCurrentRequest.AppendLine("</tr>")


                                Next
                                ' These lines close the grid table and its surrounding divs. They
                                ' sit inside the row-count test, so without lab rows none of the
                                ' grid markup is emitted.
                                strCurrentRequest.AppendLine("</table>")
                                strCurrentRequest.AppendLine("</div>")
                                strCurrentRequest.AppendLine("</div>")


                            End If

                        End If

                        ' The risk-factor section uses the same heading-plus-value rows as the
                        ' first section, with a left margin added to its table.
                        strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                        strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                        strCurrentRequest.AppendLine("<table style='width:100%;border:none;margin-left:5px;' cellspacing='0' cellpadding='0'>")

                        strData = String.Empty
                        ' DM is encoded free text. As with the other fields, only DBNull hides the
                        ' heading.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_DM")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_DM"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>DM:</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If
                        ' An empty row follows the DM section and the Any Other section even when
                        ' the section itself was skipped.
                        strCurrentRequest.AppendLine("<tr></tr>")


                        strData = String.Empty
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_ANYOTHER")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_ANYOTHER"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Any Other</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If
                        strCurrentRequest.AppendLine("<tr></tr>")

                        strData = String.Empty
                        ' Re-catheterization, previous hospitalization and prolonged stay each
                        ' print as stored and encoded, under their own heading, whenever the
                        ' column is not DBNull.
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_RECATHETERIZATION")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_RECATHETERIZATION"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Re-Catheterization</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_PREVIOUSHISTORY")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_PREVIOUSHISTORY"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Previous History of Hospitalization</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strData = String.Empty
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_PROLONGSTAY")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_PROLONGSTAY"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Prolong Stay</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        ' The risk-factor table and its two divs are closed together after the
                        ' last of these fields.
                        strCurrentRequest.AppendLine("</table>")
                        strCurrentRequest.AppendLine("</div>")
                        strCurrentRequest.AppendLine("</div>")

                        ' This div and table wrap the antibiogram. They are opened and then closed
                        ' further down whether or not any antibiotic rows exist.
                        strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                        strCurrentRequest.AppendLine("<table style='width:100%;border:none;margin-left:5px;' cellspacing='0' cellpadding='0'>")


                        ' oAnti is loaded once for the request, so the same antibiotic rows are
                        ' listed under every UTI entry. With no rows, only the empty wrapper is
                        ' written.
                        If oAnti.Rows.Count > 0 Then

                            strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                            strCurrentRequest.AppendLine("<tr><td class='SubHeadStyle'>Antibiogram</td></tr>")
                            strCurrentRequest.AppendLine("<div class='DashContent' style='margin-bottom: 0px;' >")
                            If oAnti.Rows.Count > 0 Then


                                ' The antibiotic table has four fixed columns: name, start, stop
                                ' and day count. Their header widths match the body cells below.
                                strCurrentRequest.AppendLine("<table class='TableData FS11 TableDataHover' style='width:90%;margin-left:5px;'>")
                                strCurrentRequest.AppendLine("<tr>")

                                strCurrentRequest.AppendLine("<td style='width:30%;' class='TableHead'><b>Name</b></td>")
                                strCurrentRequest.AppendLine("<td style='width:25%;' class='TableHead'><b>Started On</b></td>")
                                strCurrentRequest.AppendLine("<td style='width:25%;' class='TableHead'><b>Stopped On</b></td>")
                                strCurrentRequest.AppendLine("<td style='width:15%;' class='TableHead'><b>No. of Days</b></td>")

                                strCurrentRequest.AppendLine("</tr>")


                                ' Each antibiotic gets one row. A null column leaves its cell
                                ' empty, so the four-column layout holds for partial records.
                                For Each dr As DataRow In oAnti.Rows

                                    strCurrentRequest.AppendLine("<tr>")
                                    strCurrentRequest.AppendLine("<td style='width:30%;max-width:150px;word-wrap:break-word;white-space:normal;padding-left:3px;' class='TableData'>")
                                    If Not IsDBNull(dr("UAC_NAME")) Then
                                        ' Names and day counts are encoded text. The day count
                                        ' prints as stored rather than being worked out from the
                                        ' start and stop dates.
                                        strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(Convert.ToString(dr("UAC_NAME"))))
                                    End If
                                    strCurrentRequest.AppendLine("</td>")
                                    strCurrentRequest.AppendLine("<td style='width:25%;max-width:150px;word-wrap:break-word;white-space:normal;padding-left:3px;' class='TableData'>")
                                    If Not IsDBNull(dr("UAD_STARTDATE")) Then
                                        ' The start and stop dates use the same invariant
                                        ' twelve-hour format as the dates in the other sections.
                                        strCurrentRequest.AppendLine(CDate(dr("UAD_STARTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                    End If
                                    strCurrentRequest.AppendLine("</td>")
                                    strCurrentRequest.AppendLine("<td style='width:25%;max-width:150px;word-wrap:break-word;white-space:normal;padding-left:3px;' class='TableData'>")
                                    If Not IsDBNull(dr("UAD_STOPDATE")) Then
                                        strCurrentRequest.AppendLine(CDate(dr("UAD_STOPDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                                    End If
                                    strCurrentRequest.AppendLine("</td>")
                                    strCurrentRequest.AppendLine("<td style='width:15%;max-width:150px;word-wrap:break-word;white-space:normal;padding-left:3px;' class='TableData'>")
                                    If Not IsDBNull(dr("UAC_DAYS")) Then
                                        strCurrentRequest.AppendLine(HttpUtility.HtmlEncode(Convert.ToString(dr("UAC_DAYS"))))
                                    End If
                                    strCurrentRequest.AppendLine("</td>")
                                    strCurrentRequest.AppendLine("</tr>")
                                Next
                                strCurrentRequest.AppendLine("</table>")
                                strCurrentRequest.AppendLine("</div>")
                                strCurrentRequest.AppendLine("</div>")
                            End If

                        End If


                        ' These close the wrapper table and div opened before the antibiogram.
                        strCurrentRequest.AppendLine("</table>")
                        strCurrentRequest.AppendLine("</div>")


                        ' The outcome section comes last for each entry. It is written as its own
                        ' block even when the outcome is null, in which case only the empty table
                        ' and divs are emitted.
                        strCurrentRequest.AppendLine("<div class='TSDashBoard SixtyPerW W98'>")
                        strCurrentRequest.AppendLine("<div class='W40 FLM10'>")
                        strCurrentRequest.AppendLine("<table style='width:100%;border:none;margin-left:5px;' cellspacing='0' cellpadding='0'>")
                        strData = String.Empty
                        strData = IIf(IsDBNull(oUTIEntry(UTIIndex)("UEC_PATIENTOUTCOME")) = True, "", "<tr><td style='white-space: pre;word-wrap: break-word;padding-top:5px;color:#000000;' >" & HttpUtility.HtmlEncode(Convert.ToString(oUTIEntry(UTIIndex)("UEC_PATIENTOUTCOME"))) & "</td></tr>")
                        If (strData <> String.Empty) Then
                            strCurrentRequest.AppendLine("<tr><td  class='Subtitle'>Patient Out-Come</td></tr>")
                            strCurrentRequest.AppendLine(strData)
                        End If

                        strCurrentRequest.AppendLine("</table>")
                        strCurrentRequest.AppendLine("</div>")
                        strCurrentRequest.AppendLine("</div>")

                    Next
                End If
            Else

                ' The no-data message goes only into the [Details] slot, so the patient, hospital
                ' and doctor parts of the template still print around it.
                strCurrentRequest.AppendLine("<div id='divNoData' class='NoData'><b>There is no data available.</b></div>")

            End If


            ' The assembled body replaces the [Details] placeholder. The builder is then cleared,
            ' and the finished page is written into PrintAreaDiv as raw HTML, which is why the
            ' free-text values above are encoded before they are appended.
            stData = stData.Replace("[Details]", strCurrentRequest.ToString())
            strCurrentRequest.Clear()
            PrintAreaDiv.InnerHtml = stData


        Catch ex As Exception
            ' The exception is logged with the method name, message and request URL, and then
            ' swallowed, so the page itself still renders. PrintAreaDiv is assigned only as the
            ' last step of the Try, so any failure leaves it without the preview.
            oGeneralFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

End Class
