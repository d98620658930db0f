Imports System.Text.RegularExpressions

''' <summary>The MEWS chart and the seven lines and tubes care forms, through the page.</summary>
Public Class MewsLinesTubesTests
    ''' <summary>
    ''' Colour codes that AssertActivity expects just before a semicolon in an activity bar's style.
    ''' In these tests only the insertion activity is checked against Dark, and every later activity
    ''' against Light.
    ''' </summary>
    Private Const Dark As String = "#0A76DA"
    Private Const Light As String = "#6cb5f8"

    ''' <summary>A new patient, admission and doctor; returns the keys.</summary>
    Private Shared Function NewAdmission() As (PtNo As String, IpNo As String, DoCode As String)
        ' Tuple elements here are unnamed, so Item1, Item2 and Item3 map by position to PtNo, IpNo
        ' and DoCode in the return type. Each key comes from NewKey, so repeated runs add new rows
        ' rather than clashing.
        Dim keys = (NewKey("P"), NewKey("IP"), NewKey("D"))
        ' The doctor's name inserted here is what pages print under Doctor Name, and for any
        ' activity whose doer is stored by doctor code.
        Sql("INSERT INTO DOCTOR (DO_CODE, DOCNAME) VALUES (@p0, 'Ravi Kumar')", keys.Item3)
        ' The two phone numbers and the next of kin with relation are what the lines and tubes
        ' header assertions look for.
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX, PTD_DOB, PTC_LOPHONE, PTC_WORKPHONE, NEXTOFKIN, KINRELATION)" &
            " VALUES (@p0, 'John Smith', 'M', '1980-05-01', '044-2211', '044-9000', 'Mary Smith', 'Wife')", keys.Item1)
        ' The admission row refers to the doctor and patient keys inserted above. Its date and
        ' time is what the MEWS header prints as Admitted Date.
        Sql("INSERT INTO IP_ADMISSION (IP_NO, PT_NO, DO_CODE, IPD_DATE) VALUES (@p0, @p1, @p2, '2025-12-10 09:15')", keys.Item2, keys.Item1, keys.Item3)
        Return keys
    End Function

    ''' <summary>The page's text: tags and the white space around them become one space.</summary>
    Private Shared Function Text(ByVal html As String) As String
        ' Runs of tags and surrounding white space collapse into one space, so
        ' "<td>a</td>\n<td>b</td>" becomes " a b ". Callers pad expected text with spaces so that
        ' a match must start and end on word boundaries.
        Return Regex.Replace(html, "(\s*<[^>]+>\s*)+", " ")
    End Function

    ''' <summary>A vital type with score ranges {from, to, score, ...}; returns its code.</summary>
    Private Shared Function NewVital(ByVal description As String, ByVal order As Integer, ParamArray ranges() As Integer) As String
        ' The ranges must come in whole triples. A count that is not a multiple of three makes the
        ' loop index past the end.
        Dim code As String = NewKey("V")
        Sql("INSERT INTO MEWS_VITALTYPE VALUES (@p0, @p1, @p2)", code, description, order)
        ' Each step of three writes one MEWS_SCORE row. For example, 0, 8, 2, 9, 14, 0, 15, 20, 1
        ' gives three bands: 0–8 scoring 2, 9–14 scoring 0 and 15–20 scoring 1.
        For i As Integer = 0 To ranges.Length - 1 Step 3
            Sql("INSERT INTO MEWS_SCORE VALUES (@p0, @p1, @p2, @p3)", code, ranges(i), ranges(i + 1), ranges(i + 2))
        Next
        Return code
    End Function

    ''' <summary>
    ''' The time is passed as text and cast to timestamp by the database, so it must use a form the
    ''' database parses, such as "yyyy-MM-dd HH:mm".
    ''' </summary>
    Private Shared Sub Reading(ByVal ipNo As String, ByVal code As String, ByVal time As String, ByVal value As Decimal)
        Sql("INSERT INTO MEWS_VITALENTRY (IP_NO, MVC_CODE, MED_DATE, MEN_VALUE) VALUES (@p0, @p1, CAST(@p2 AS timestamp), @p3)", ipNo, code, time, value)
    End Sub

    Private Shared Function MewsPage(ByVal a As (PtNo As String, IpNo As String, DoCode As String), ByVal extra As String) As String
        ' The from and to window is day/month/year with 12-hour times and spans all reading days
        ' the tests use. The extra text is appended unchanged, so it must begin with "&".
        Return GetPage(SignedIn(), "Page=MEWSCHART&PT_NO=" & a.PtNo & "&IPNo=" & a.IpNo & "&DoCode=" & a.DoCode &
                       "&fromstr=14/12/2025 12:00:01 AM&tostr=16/12/2025 11:59:59 PM" & extra)
    End Function

    <Fact>
    Public Sub MewsChartShowsReadingsAndScoresOfTwoDates()
        Dim a = NewAdmission()
        ' Respiratory rate scores 16 as 1 (band 15–20) and 12 as 0 (band 9–14).
        Dim rr As String = NewVital("Respiratory Rate", 1, 0, 8, 2, 9, 14, 0, 15, 20, 1)
        ' Heart rate scores 105 as 1 (band 101–110) and 120 as 2 (band 111–129).
        Dim hr As String = NewVital("Heart Rate", 2, 51, 100, 0, 101, 110, 1, 111, 129, 2)
        Reading(a.IpNo, rr, "2025-12-14 08:00", 16) : Reading(a.IpNo, hr, "2025-12-14 08:00", 105)
        Reading(a.IpNo, rr, "2025-12-15 21:30", 12) : Reading(a.IpNo, hr, "2025-12-15 21:30", 120)
        Dim html As String = MewsPage(a, "")
        Assert.Contains("Modified Early Warning Score (MEWS) Chart", html)
        Assert.Contains(" John Smith DOB 01/05/1980 ", Text(html))
        Assert.Contains(" Admitted Date 10/12/2025 09:15:00 am Doctor Name Ravi Kumar ", Text(html))
        Assert.Contains("<tr><th>Date</th><th>14/12/2025</th><th>15/12/2025</th></tr>", html)
        ' A reading stored at 21:30 is printed as 09:30 PM.
        Assert.Contains("<tr><th>Time</th><th>08:00 AM</th><th>09:30 PM</th></tr>", html)
        ' The class name carries each reading's band score.
        Assert.Contains("<tr><td>Respiratory Rate</td><td class='mewsscore1'>16</td><td class='mewsscore0'>12</td></tr>", html)
        Assert.Contains("<tr><td>Heart Rate</td><td class='mewsscore1'>105</td><td class='mewsscore2'>120</td></tr>", html)
        ' Each column's MEWS score is the sum of its band scores: 1 + 1 = 2 for the first date and
        ' 0 + 2 = 2 for the second.
        Assert.Contains("<tr><th>MEWS Score</th><th>2</th><th>2</th></tr>", html)
        ' A doctor key with no DOCTOR row still yields the same totals, so the scoring does not
        ' depend on the doctor passed.
        Assert.Contains("<tr><th>MEWS Score</th><th>2</th><th>2</th></tr>", MewsPage((a.PtNo, a.IpNo, NewKey("D")), ""))
    End Sub

    <Fact>
    Public Sub MewsChartWithMoreDatesThanColumnsGivesOneBlockPerPage()
        Dim a = NewAdmission()
        ' A single band from 0 to 99 scoring 0, so only the layout is under test.
        Dim rr As String = NewVital("Respiratory Rate", 1, 0, 99, 0)
        Reading(a.IpNo, rr, "2025-12-14 08:00", 16) : Reading(a.IpNo, rr, "2025-12-15 08:00", 18) : Reading(a.IpNo, rr, "2025-12-16 08:00", 20)
        ' With three dates and two columns per block, the page needs two blocks: two dates, then
        ' one.
        Dim html As String = MewsPage(a, "&TotalDateColumnPage=2")
        Assert.Equal(2, Regex.Matches(html, "Modified Early Warning Score \(MEWS\) Chart").Count)
        ' Each block repeats both the chart title and its own vital-type table.
        Assert.Equal(2, Regex.Matches(html, "id='tblvitaltype'").Count)
        Assert.Contains("<tr><th>Date</th><th>14/12/2025</th><th>15/12/2025</th></tr>", html)
        Assert.Contains("<tr><th>Date</th><th>16/12/2025</th></tr>", html)
    End Sub

    <Fact>
    Public Sub MewsChartWithoutMasterDataShowsTheWarning()
        Dim a = NewAdmission()
        ' This empties the score bands of every vital type, not just this test's, so the page
        ' finds no scoring data at all.
        Sql("DELETE FROM MEWS_SCORE")
        Dim html As String = MewsPage(a, "")
        Assert.Contains("ShowError('Warning','Please Configure MEWS Master Data To View Mews Chart');", html)
        ' When the warning is shown, no vital-type table is rendered.
        Assert.DoesNotContain("tblvitaltype", html)
    End Sub

    ''' <summary>
    ''' Puts one form on a new admission with its activities and the headlines of each, and returns the
    ''' page. An activity is {table, prefix, activity, date, "headline|headline", column, value, ...}.
    ''' </summary>
    Private Shared Function FormPage(ByVal form As String, ParamArray activities As Object()()) As String
        ' Each call makes its own admission. This keeps exactly one LT_FORM row per admission,
        ' which the sub-select below relies on.
        Dim a = NewAdmission()
        ' The form row is written only when there are activities. With none, the page finds no
        ' form for the admission.
        If activities.Length > 0 Then Sql("INSERT INTO LT_FORM (LCC_FORMNAME, PT_NO, IP_NO) VALUES (@p0, @p1, @p2)", form, a.PtNo, a.IpNo)
        For Each act As Object() In activities
            Dim p As String = CStr(act(1))
            ' Column names are built from the prefix, so "LP" gives LPC_ACTIVITY and
            ' LPD_ACTIVITYDATE.
            Dim columns As String = "LCN_SLNO, " & p & "C_ACTIVITY, " & p & "D_ACTIVITYDATE"
            ' @p0 to @p2 take the admission, the activity and the date. The form's LCN_SLNO is
            ' looked up by admission rather than passed.
            Dim values As String = "(SELECT LCN_SLNO FROM LT_FORM WHERE IP_NO = @p0), @p1, CAST(@p2 AS timestamp)"
            Dim args As New List(Of Object) From {a.IpNo, act(2), act(3)}
            ' Column/value pairs start after the headline string, at index 5, and are read two at
            ' a time.
            For i As Integer = 5 To act.Length - 1 Step 2
                columns &= ", " & CStr(act(i))
                ' The next placeholder number equals the argument count before Add, so the first
                ' pair gets @p3.
                values &= ", @p" & args.Count
                ' Any prefix & "C_DOCODE" column receives the admission's doctor key whatever
                ' value was given. This is why the tests pass "" there and expect the doctor's
                ' name on the page.
                args.Add(If(CStr(act(i)) = p & "C_DOCODE", a.DoCode, act(i + 1)))
            Next
            ' Table and column names are spliced into the SQL text; only the values are
            ' parameters.
            Sql("INSERT INTO " & CStr(act(0)) & " (" & columns & ") VALUES (" & values & ")", args.ToArray())
            ' Headlines are split on "|" with their spaces kept, so "VAP Bundle Compliance " keeps
            ' its trailing space.
            Dim headlines As String() = CStr(act(4)).Split("|"c)
            For i As Integer = 0 To headlines.Length - 1
                ' The position i + 1 orders the headlines within the activity. A row that clashes
                ' with an existing one, such as one left by an earlier run for the same form,
                ' activity and position, is skipped instead of failing.
                Sql("INSERT INTO LT_HEADLINE VALUES (@p0, @p1, @p2, @p3) ON CONFLICT DO NOTHING", form, act(2), i + 1, headlines(i))
            Next
        Next
        ' DoCode is sent empty. The form name is escaped because names such as "Drains/ Tubes"
        ' hold a slash and spaces.
        Return GetPage(SignedIn(), "Page=LINESANDTUBESCARE&PT_NO=" & a.PtNo & "&IPNo=" & a.IpNo & "&DoCode=&Form=" & Uri.EscapeDataString(form))
    End Function

    ''' <summary>Asserts the activity's bar in its colour, followed by the given field lines in order.</summary>
    Private Shared Sub AssertActivity(ByVal html As String, ByVal colour As String, ByVal activity As String, ByVal activityDate As String, ByVal fields As String)
        ' The colour is matched unescaped; the dark and light codes hold no regex metacharacters.
        ' "[^>]*" lets other style text follow the semicolon while staying inside the same tag.
        Assert.Matches(colour & ";[^>]*>" & Regex.Escape(activity & "<span style='float:right'>Activity Date: " & activityDate), html)
        ' The padded spaces force the fields to follow the bar's title directly and to end at a
        ' word boundary, in the given order.
        Assert.Contains(" " & activity & " Activity Date: " & activityDate & " " & fields & " ", Text(html))
    End Sub

    <Fact>
    Public Sub PeripheralLine()
        ' Several "Y" flags under one headline are joined with ", ". SITEHAND and SITEFOOT give
        ' "Hand, Foot", and the two gauges give "G 18, G 20".
        Dim html As String = FormPage("Peripheral Line",
            {"LT_PERIPHERALLINE", "LP", "Insertion", "2025-12-15 10:30", "Activity date and time|Activity done by|Site|Laterality|Gauge",
             "LPC_NURSENAME", "Asha Nair", "LPC_SITEHAND", "Y", "LPC_SITEFOOT", "Y", "LPC_LATERALITYLEFT", "Y", "LPC_GAUGEG18", "Y", "LPC_GAUGEG20", "Y"},
            {"LT_PERIPHERALLINE", "LP", "Site Assessment", "2025-12-16 08:00", "Site assessment for Phlebitis|VIP Score",
             "LPN_SITEASSESSSCORE", 2, "LPC_SITEASSESSKINKED", "Y", "LPN_VIPSCORE", 1})
        Assert.Contains("Lines and Tubes Care", html)
        Assert.Contains(" Peripheral Line ", Text(html))
        ' Both phone numbers are printed side by side, before Email.
        Assert.Contains(" Phone 044-2211 044-9000 Email ", Text(html))
        Assert.Contains(" Next of Kin Mary Smith, Wife Source of Information ", Text(html))
        AssertActivity(html, Dark, "Insertion", "15/12/2025 10:30 AM",
            "Activity date and time : 15/12/2025 10:30 AM Activity done by : Asha Nair Site : Hand, Foot Laterality : Left Gauge : G 18, G 20")
        AssertActivity(html, Light, "Site Assessment", "16/12/2025 08:00 AM",
            "Site assessment for Phlebitis : 2 Pale,  Erythema,  Swelling (Any two of the Signs), Kinked VIP Score : 1")
        ' The activity tables must be closed before the "Printed on" footer.
        Assert.Matches("</table>\s*</div>\s*</div>\s*<p>Printed on", html)
    End Sub

    <Fact>
    Public Sub CentralVenousLines()
        ' PERFORMEDBY "N" makes the page show the stored nurse name as the doer.
        Dim html As String = FormPage("Central Venous Lines",
            {"LT_CENTRALVENOUSLINE", "LV", "Assisted for Insertion", "2025-12-15 11:00", "Activity done by|Type of Line|Site|Site assessment|Catheter size",
             "LVC_PERFORMEDBY", "N", "LVC_NURSENAME", "Asha Nair", "LVC_LINETYPETRIPPLE", "Y", "LVC_SITEFEMORAL", "Y",
             "LVC_SITEASSESSNORMAL", "Y", "LVC_SITEASSESSDRESSINGDRY", "Y", "LVC_CATHETERSIZE", "7 Fr"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 11:00 AM",
            "Activity done by : Asha Nair Type of Line : Tripple lumen Site : Femoral Site assessment : Normal, clean & intact, Dressing dry & intact Catheter size : 7 Fr")
    End Sub

    <Fact>
    Public Sub ArterialLine()
        ' PERFORMEDBY "D" with the doctor code makes the page show the doctor's name instead.
        Dim html As String = FormPage("Arterial Line",
            {"LT_ARTERIALLINE", "LA", "Assisted for Insertion", "2025-12-15 12:00", "Type of Line|Site|Activity done by|Site assessment",
             "LAC_LINETYPE", "Arterial cannula", "LAC_SITERADIAL", "Y", "LAC_PERFORMEDBY", "D", "LAC_DOCODE", "", "LAC_SITEASSESSNORMAL", "Y"},
            {"LT_ARTERIALLINE", "LA", "Line Care", "2025-12-16 12:00", "Site/Line Care|Others",
             "LAC_SITECARELINESECURED", "Y", "LAC_SITECAREINTERMITTENTFLUSH", "Y", "LAC_OTHERREMARKS", "Flushed well"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 12:00 PM",
            "Type of Line : Arterial cannula Site : Radial Activity done by : Ravi Kumar Site assessment : Normal, Clean & Intact")
        AssertActivity(html, Light, "Line Care", "16/12/2025 12:00 PM", "Site/Line Care : Line Secured, Intermittent Flushing Others : Flushed well")
        Assert.Matches("</table>\s*</div>\s*</div>\s*<p>Printed on", html)
    End Sub

    <Fact>
    Public Sub NasoOrogastricTube()
        Dim html As String = FormPage("Naso/Orogastric Tube",
            {"LT_NASOOROGASTRICTUBE", "LN", "Assisted for Insertion", "2025-12-15 09:00", "Size|Inserted Through|Confirmation|Activity done by",
             "LNC_SIZE12F", "Y", "LNC_INSERTEDTHRUGHRIGHTNOSTRIL", "Y", "LNC_CONFIRMATIONASPIRATION", "Y", "LNC_CONFIRMATIONXRAY", "Y",
             "LNC_PERFORMEDBY", "N", "LNC_NURSENAME", "Asha Nair"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 09:00 AM",
            "Size : 12F Inserted Through : Right Nostril Confirmation : Aspiration, X ray Activity done by : Asha Nair")
        Assert.Matches("</table>\s*</div>\s*</div>\s*<p>Printed on", html)
    End Sub

    <Fact>
    Public Sub UrinaryCatheter()
        Dim html As String = FormPage("Urinary Cathetral",
            {"LT_URINARYCATHETER", "LU", "Assisted for Insertion", "2025-12-15 09:00", "Size|Type of catheter|Lumen|Activity done by",
             "LUC_SIZE14F", "Y", "LUC_CATHETERTYPESILICON", "Y", "LUC_LUMENDOUBLE", "Y", "LUC_PERFORMEDBY", "D", "LUC_DOCODE", ""},
            {"LT_URINARYCATHETER", "LU", "Catheter Care", "2025-12-16 09:00", "Care|Activity done by",
             "LUC_CARECATHETER", "Y", "LUC_PERFORMEDBY", "", "LUC_NURSENAME", "Asha Nair"},
            {"LT_URINARYCATHETER", "LU", "Removal", "2025-12-17 18:00", "Reason for Removal|Activity date and time",
             "LUC_REMOVALREASONDRORDER", "Y", "LUC_REMOVALREASONDUECHANGE", "Y"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 09:00 AM",
            "Size : 14F Type of catheter : Silicon Lumen : Double Activity done by : Ravi Kumar")
        AssertActivity(html, Light, "Removal", "17/12/2025 06:00 PM",
            "Reason for Removal : Doctors order, Due for change Activity date and time : 17/12/2025 06:00 PM")
        ' Here PERFORMEDBY is "" while a nurse name is stored, and the expected field ends empty
        ' after "Activity done by :".
        AssertActivity(html, Light, "Catheter Care", "16/12/2025 09:00 AM", "Care : Catheter care given Activity done by :")
        ' The value cell for the doer has attributes but no content.
        Assert.Matches("Activity done by</td>\s*<td>:</td>\s*<td [^<>]*></td>\s*</tr>", html)
        Assert.Matches("</table>\s*</div>\s*</div>\s*<p>Printed on", html)
    End Sub

    <Fact>
    Public Sub DrainsTubes()
        Dim html As String = FormPage("Drains/ Tubes",
            {"LT_DRAINTUBE", "LD", "Assisted for Insertion", "2025-12-15 09:00", "Type of Tube/Drain|Tube/Drain Assessment|Care|Activity done by",
             "LDC_DRAINTUBETYPE", "Chest drain", "LDC_DRAINTUBEASSESSINTACT", "Y", "LDC_DRAINTUBEASSESSOSCILLATING", "Y",
             "LDC_CARESECURED", "Y", "LDC_PERFORMEDBY", "N", "LDC_NURSENAME", "Asha Nair"},
            {"LT_DRAINTUBE", "LD", "Drain Care", "2025-12-16 09:00", "Care|Activity done by",
             "LDC_CAREFLUSHED", "Y", "LDC_PERFORMEDBY", "", "LDC_NURSENAME", "Asha Nair"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 09:00 AM",
            "Type of Tube/Drain : Chest drain Tube/Drain Assessment : Intact & Patent, Oscillating Care : Secured Activity done by : Asha Nair")
        AssertActivity(html, Light, "Drain Care", "16/12/2025 09:00 AM", "Care : Flushed Activity done by :")
        Assert.Matches("Activity done by</td>\s*<td>:</td>\s*<td [^<>]*></td>\s*</tr>", html)
    End Sub

    <Fact>
    Public Sub EndotrachealTubeCare()
        ' Two headlines carry trailing spaces; the expected text still shows single spaces around
        ' them.
        Dim html As String = FormPage("Endotracheal Tube Care",
            {"LT_ENDOTRACHEALTUBE", "LE", "Assisted for Insertion", "2025-12-15 09:00",
             "Readiness prior Insertion|Activity done by|Size|VAP Bundle Compliance |Reason for Removal ",
             "LEC_READINESSSEDATED", "Y", "LEC_READINESSAPPROPRIATE", "Y", "LEC_PERFORMEDBY", "D", "LEC_DOCODE", "", "LEC_SIZE", "7.5",
             "LEC_VAPBUNDLEBEDELEVATION", "Y", "LEC_VAPBUNDLENA", "Y", "LEC_REMOVALREASONSPNDBREATHING", "Y"})
        AssertActivity(html, Dark, "Assisted for Insertion", "15/12/2025 09:00 AM",
            "Readiness prior Insertion : Sedated, Appropriate ET tube,  Laryngoscope & other accessories Activity done by : Ravi Kumar Size : 7.5 " &
            "VAP Bundle Compliance : 30-degree Head of Bed Elevation, Not Applicable Reason for Removal : Spontaneous breathing")
    End Sub

    <Fact>
    Public Sub FormWithoutRecordsShowsNoData()
        ' No activities means no form row, so the page takes its empty-data path.
        Dim html As String = FormPage("Arterial Line")
        Assert.Contains("<div id='divNoData' class='NoData'><b>No data found.</b></div>", html)
        ' No activity bar is drawn when there is no data.
        Assert.DoesNotContain("Activity Date:", html)
    End Sub
End Class
