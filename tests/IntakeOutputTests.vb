Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Intake/output slip, its day details and the blood sugar chart, through the running site.</summary>
Public Class IntakeOutputTests
    ''' <summary>
    ''' Format slots follow the order that Admission returns: {0} is the IP number, {1} the patient
    ''' number and {2} the doctor code. Callers append CallFrom and, for a single day, Indate in
    ''' dd/MM/yyyy.
    ''' </summary>
    Private Const Slip As String = "Page=INTAKEOUTTAKEPREVIEW&IPNo={0}&PT_NO={1}&DoCode={2}"

    ''' <summary>A doctor, a patient and an admission; returns IP number, patient number and doctor code.</summary>
    Private Shared Function Admission() As String()
        ' Fresh keys keep each test's rows apart from every other test. Index 0 is the IP number,
        ' 1 the patient and 2 the doctor, which matches the Slip slots.
        Dim keys As String() = {Site.NewKey("IP"), Site.NewKey("PT"), Site.NewKey("D")}
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, DOCNAME, DOCQUALIFICATION, DOCSPECIALITY, DEPARTMENTNAME) VALUES (@p0, 'Asha Rao', 'MBBS, MD', 'Medicine', 'general medicine')", keys(2))
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_TITLE, PTC_PTNAME, PTC_SEX, PTD_DOB) VALUES (@p0, 'Mr.', 'john smith', 'M', '1980-02-01')", keys(1))
        Site.Sql("INSERT INTO IP_ADMISSION (IP_NO, PT_NO, DO_CODE, IPD_DATE) VALUES (@p0, @p1, @p2, '2024-12-10 14:05:09')", keys(0), keys(1), keys(2))
        ' The item ids 901 to 904 are fixed rather than keyed, so every test inserts the same
        ' rows. ON CONFLICT DO NOTHING lets each later call pass instead of failing on the
        ' duplicate ids. TwoEntryDay uses 901 and 902; the bladder test uses 903 and 904.
        Site.Sql("INSERT INTO INOUT_ITEM (ITEM_ID, CATEGORY, ITEM) VALUES (901, 'FIRSTIN', 'Water'), (902, 'SECONDIN', 'NS 0.9%'), (903, 'FIRSTIN', 'Glycine'), (904, 'FIRSTOUT', 'Irrigation return') ON CONFLICT DO NOTHING")
        Return keys
    End Function

    ''' <summary>An admission with 15/12/2024 holding two entries and 1000 ml infusion in that nursing day.</summary>
    Private Shared Function TwoEntryDay() As String()
        Dim keys As String() = Admission()
        ' Entries hang off a summary row through its SLNO, so each following INSERT ... SELECT
        ' looks up that day's SLNO by IP number and date. The weights 71 and 70 reappear in the
        ' PNS summary table.
        Site.Sql("INSERT INTO INOUT_SUMMARY (IPNO, INDATE, WEIGHT) VALUES (@p0, '2024-12-14', 71), (@p0, '2024-12-15', 70)", keys(0))
        ' Entry A, at 08:00 on the 15th, has 200 oral water and no output.
        Site.Sql("INSERT INTO INOUT_ENTRY (SLNO, INTAKETIME, ITEM_OR, VALUE_ORA) SELECT SLNO, '2024-12-15 08:00', 901, 200 FROM INOUT_SUMMARY WHERE IPNO = @p0 AND INDATE = '2024-12-15'", keys(0))
        ' Entry B, at 10:00 on the 15th, has 500 parenteral intake and 50 + 20 + 300 = 370 output.
        ' The day therefore totals 700 in and 370 out, a balance of 330.
        Site.Sql("INSERT INTO INOUT_ENTRY (SLNO, INTAKETIME, ITEM_PAR, VALUE_PAR, NGTOUT, OUT_DRAIN1, OUT_URINE) SELECT SLNO, '2024-12-15 10:00', 902, 500, 50, 20, 300 FROM INOUT_SUMMARY WHERE IPNO = @p0 AND INDATE = '2024-12-15'", keys(0))
        ' The 14th gets 100 in and 400 out, a balance of −300, so the single-day slip for the 15th
        ' must leave it out.
        Site.Sql("INSERT INTO INOUT_ENTRY (SLNO, INTAKETIME, ITEM_OR, VALUE_ORA, OUT_URINE) SELECT SLNO, '2024-12-14 09:00', 901, 100, 400 FROM INOUT_SUMMARY WHERE IPNO = @p0 AND INDATE = '2024-12-14'", keys(0))
        ' Only 600 + 400 = 1000 is expected for the 15th, which pins the nursing day. 05:30 on the
        ' 16th still counts toward the 15th, while 06:00 on the 16th (77) does not. The 55 at
        ' 05:00 on the 15th shows up under the 14th in the PNS summary.
        Site.Sql("INSERT INTO INFUSION_TRANSFUSION (IPNO, GIVENTIME, QTY) VALUES (@p0, '2024-12-15 12:00', 600), (@p0, '2024-12-16 05:30', 400), (@p0, '2024-12-16 06:00', 77), (@p0, '2024-12-15 05:00', 55)", keys(0))
        Return keys
    End Function

    ''' <summary>The cells of every table row that has data cells, tags removed.</summary>
    Private Shared Function Rows(ByVal html As String) As List(Of String())
        ' The tempered (?!<tr) token keeps one match from running on into the next row. Rows with
        ' only <th> cells give empty arrays, and the Where drops them, so header rows never shift
        ' the indexes the tests use. Any markup inside a cell is kept, and only surrounding
        ' whitespace is trimmed.
        Return Regex.Matches(html, "<tr[^>]*>((?:(?!<tr).)*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(c) c.Groups(1).Value.Trim()).ToArray()).
            Where(Function(cells) cells.Length > 0).ToList()
    End Function

    ''' <summary>
    ''' The 10:00 entry is listed first with serial 1, so the newest entry comes first. Cell 8 is
    ''' the intake total (500), cell 17 the output total (50 + 20 + 300 = 370) and cell 18 the row
    ''' balance (500 − 370 = 130).
    ''' </summary>
    Private Shared ReadOnly EntryB As String() = {"1", "15/12/2024 10:00 AM", "", "0", "NS 0.9%", "500", "", "0", "500", "50", "20", "0", "0", "0", "300", "", "0", "370", "130"}
    ''' <summary>
    ''' The 08:00 entry comes second. Its balance is 200 − 0 = 200, and 130 + 200 gives the 330 day
    ''' total.
    ''' </summary>
    Private Shared ReadOnly EntryA As String() = {"2", "15/12/2024 08:00 AM", "Water", "200", "", "0", "", "0", "200", "0", "0", "0", "0", "0", "0", "", "0", "0", "200"}

    <Fact>
    Public Sub InTakeSlipShowsEachEntryWithTotalsBalanceAndFooter()
        Dim k As String() = TwoEntryDay()
        ' The fresh outlet key has no NURSE_STATION_PARAM row, so the slip uses the plain column
        ' layout without bladder irrigation.
        Dim html As String = Site.GetPage(Site.SignedIn(outlet:=Site.NewKey("O")), String.Format(Slip, k(0), k(1), k(2)) & "&CallFrom=InTake&Indate=15/12/2024")
        ' Cutting at the intake header means rows from the patient table above never reach index
        ' 0.
        Dim cells As List(Of String()) = Rows(html.Substring(html.IndexOf("thIntakeHead")))
        Assert.Equal(EntryB, cells(0))
        Assert.Equal(EntryA, cells(1))
        Assert.Equal({"Total Intake Output Balance", "330"}, cells(2))
        Assert.Equal({"Total Infusion/Transfusion", "1000"}, cells(3))
        ' The total balance is the entry balance plus the infusions: 330 + 1000 = 1330.
        Assert.Equal({"Total Balance", "1330"}, cells(4))
        ' A hidden copy of the total row also exists. Its 18-column label cell plus the value cell
        ' covers the 19 entry columns.
        Assert.Matches("<tr style='display:none;'>\s*<td colspan='18'[^>]*>Total Balance</td>\s*<td[^>]*>1330</td>", html)
        Assert.Contains("*" & k(1) & "*", html)
        ' The patient name is stored lower case and is printed title-cased with its title.
        Assert.Contains("Name: Mr. John Smith", html)
        Assert.Contains("Doctor: Asha Rao", html)
        ' An admission at 14:05:09 prints in 12-hour form with a lower-case pm on this slip.
        Assert.Contains("Admitted: 10/12/2024 02:05:09 pm", html)
        Assert.Contains("$('#divsecClose').hide();", html)
        ' The InTake call must leave no bracketed [Details] token in the page.
        Assert.DoesNotContain("[Details]", html)
    End Sub

    <Fact>
    Public Sub SummaryRowLoadsThatDayThroughTheWebMethod()
        Dim k As String() = TwoEntryDay()
        Dim client As HttpClient = Site.SignedIn(outlet:=Site.NewKey("O"))
        ' PNS without Indate lists every summary day, and each row carries its summary serial in
        ' data-dsslno.
        Dim html As String = Site.GetPage(client, String.Format(Slip, k(0), k(1), k(2)) & "&CallFrom=PNS")
        ' The serial captured here is the only link to the 15th's summary row that the page method
        ' below needs.
        Dim row As Match = Regex.Match(html, "<tr data-dsslno='(\d+)' data-dsdate='15/12/2024' title='Click the row for viewing details'>")
        Assert.True(row.Success)
        ' The arguments are nested under paramData, and the outlet is another fresh key.
        Dim body As String = "{""paramData"":{""dssslno"":""" & row.Groups(1).Value & """,""ipno"":""" & k(0) & """,""insdate"":""15/12/2024"",""outlet"":""" & Site.NewKey("O") & """}}"
        Dim answer As HttpResponseMessage = client.PostAsync("src/NSPrintPreview.aspx/LoadIntakeOutputDetails", New StringContent(body, Encoding.UTF8, "application/json")).Result
        ' The page method wraps its HTML string in a JSON object under "d". The capture takes that
        ' string, and Regex.Unescape turns its escaped quotes and characters back into markup.
        Dim d As String = Regex.Unescape(Regex.Match(answer.Content.ReadAsStringAsync().Result, "^\{""d"":""(.*)""\}$", RegexOptions.Singleline).Groups(1).Value)
        Assert.StartsWith("<h3 style='text-align: center;'>Intake Output Details on 15/12/2024</h3>", d)
        Dim cells As List(Of String()) = Rows(d)
        ' The page method must produce the same rows and totals as the single-day slip.
        Assert.Equal(EntryB, cells(0))
        Assert.Equal(EntryA, cells(1))
        Assert.Equal({"Total Intake Output Balance", "330"}, cells(2))
        Assert.Equal({"Total Infusion/Transfusion", "1000"}, cells(3))
        Assert.Equal({"Total Balance", "1330"}, cells(4))
        Assert.EndsWith("</table>", d.TrimEnd())
    End Sub

    <Fact>
    Public Sub BloodSugarChartListsTheDaysReadingsInTimeOrder()
        Dim k As String() = Admission()
        ' The lunch reading is inserted before the breakfast reading, so the expected order can
        ' only come from sorting by time. The 2024-03-04 row checks that other dates are kept out.
        Site.Sql("INSERT INTO BLOOD_SUGAR_CHART (IPNO, BSC_DATE, TIME_TYPE, RES_TIME, BLOOD_SUGAR, URINE_KETO, INSU_TYPE, INSU_DOSE, USC_NAME, VERIFYUSER) VALUES" &
                 " (@p0, CURRENT_DATE, 'Before Lunch', '12:30', '180', 'Trace', 'Actrapid', '6 units', 'Nurse A', NULL)," &
                 " (@p0, CURRENT_DATE, 'Before Breakfast', '07:30', '142', 'Negative', 'Actrapid', '4 units', 'Nurse A', 'Nurse B')," &
                 " (@p0, '2024-03-04', 'Bedtime', '21:00', '130', 'Negative', NULL, NULL, 'Nurse C', NULL)", k(0))
        Dim client As HttpClient = Site.SignedIn()
        Dim query As String = "Page=BLOODSUGARCHART&IPNo=" & k(0) & "&PT_NO=" & k(1) & "&DoCode=" & k(2)
        Dim html As String = Site.GetPage(client, query)
        ' The page shows today's readings by default, so the expected date is built in the same
        ' dd/MM/yyyy form.
        Dim today As String = Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Dim cells As List(Of String()) = Rows(html.Substring(html.IndexOf("Blood Sugar</th>")))
        ' Only today's two readings appear, and the March row is excluded.
        Assert.Equal(2, cells.Count)
        Assert.Equal({today, "Before Breakfast", "07:30", "142", "Negative", "Actrapid", "4 units", "Nurse A", "Nurse B"}, cells(0))
        ' A NULL verifying user prints as an empty cell.
        Assert.Equal({today, "Before Lunch", "12:30", "180", "Trace", "Actrapid", "6 units", "Nurse A", ""}, cells(1))
        Assert.Contains("Name: Mr. John Smith", html)

        ' With CallFrom=PNS, InDate chooses the day, and the patient header switches to labels.
        html = Site.GetPage(client, query & "&CallFrom=PNS&InDate=04/03/2024")
        cells = Rows(html.Substring(html.IndexOf("Blood Sugar</th>")))
        ' NULL insulin type and dose print as empty cells.
        Assert.Equal({"04/03/2024", "Bedtime", "21:00", "130", "Negative", "", "", "Nurse C", ""}, cells.Single())
        Assert.Contains("<label id=""lblPatient"" class=""RedRoundBox"">Mr. John Smith</label>", html)
    End Sub

    <Fact>
    Public Sub ChartAndSlipOfADoctorCodeWithNoDoctorStillPrint()
        Dim k As String() = TwoEntryDay()
        Site.Sql("INSERT INTO BLOOD_SUGAR_CHART (IPNO, BSC_DATE, TIME_TYPE, RES_TIME, BLOOD_SUGAR, USC_NAME) VALUES (@p0, CURRENT_DATE, 'Before Breakfast', '07:30', '142', 'Nurse A')", k(0))
        Dim client As HttpClient = Site.SignedIn()
        ' The doctor code here is a new key with no DOCTOR row, and the chart must still list its
        ' reading.
        Dim html As String = Site.GetPage(client, "Page=BLOODSUGARCHART&IPNo=" & k(0) & "&PT_NO=" & k(1) & "&DoCode=" & Site.NewKey("D"))
        Assert.Equal("142", Rows(html.Substring(html.IndexOf("Blood Sugar</th>"))).Single()(3))
        Assert.Contains("Name: Mr. John Smith", html)
        html = Site.GetPage(client, String.Format(Slip, k(0), k(1), Site.NewKey("D")) & "&CallFrom=InTake&Indate=15/12/2024")
        ' The slip still prints its first entry when the doctor lookup finds nothing.
        Assert.Equal(EntryB, Rows(html.Substring(html.IndexOf("thIntakeHead")))(0))
    End Sub

    <Fact>
    Public Sub DayWithoutEntriesSaysNoDetailsFound()
        ' This admission has no summary or entries for the day.
        Dim k As String() = Admission()
        Dim html As String = Site.GetPage(Site.SignedIn(), String.Format(Slip, k(0), k(1), k(2)) & "&CallFrom=InTake&Indate=15/12/2024")
        Assert.Contains("<td>No details found</td>", html)
        ' With no entries, the intake/output table header is not rendered at all.
        Assert.DoesNotContain("thIntakeHead", html)
    End Sub

    <Fact>
    Public Sub OutletWithBladderIrrigationGetsItsColumns()
        Dim k As String() = Admission()
        Dim outlet As String = Site.NewKey("O")
        ' The bladder-irrigation flag is set per outlet, so the page is requested with a client
        ' signed in to that same outlet.
        Site.Sql("INSERT INTO NURSE_STATION_PARAM (OUTLET, SHOWBLADDERIRRGN) VALUES (@p0, true)", outlet)
        Site.Sql("INSERT INTO INOUT_SUMMARY (IPNO, INDATE) VALUES (@p0, '2024-12-15')", k(0))
        Site.Sql("INSERT INTO INOUT_ENTRY (SLNO, INTAKETIME, ITEM_OR, VALUE_ORA, BLADDERINITEM, IN_BLADDERVALUE, OUT_URINE, BLADDEROUTITEM, OUT_BLADDERVALUE)" &
                 " SELECT SLNO, '2024-12-15 09:00', 901, 100, 903, 1000, 200, 904, 1100 FROM INOUT_SUMMARY WHERE IPNO = @p0", k(0))
        Dim html As String = Site.GetPage(Site.SignedIn(outlet:=outlet), String.Format(Slip, k(0), k(1), k(2)) & "&CallFrom=InTake&Indate=15/12/2024")
        ' The flag widens INTAKE to 9 columns and OUTPUT to 11.
        Assert.Contains("<th colspan='9' style='text-align: center; width: 25%;' class='thIntakeHead'>INTAKE</th>", html)
        Assert.Contains("<th colspan='11' style='text-align: center; width: 25%;' class='thOuttakeHead'>OUTPUT</th>", html)
        Dim cells As List(Of String()) = Rows(html.Substring(html.IndexOf("thIntakeHead")))
        ' The intake total is 100 oral + 1000 Glycine = 1100, the output total is 200 urine + 1100
        ' return = 1300, and the balance is 1100 − 1300 = −200.
        Assert.Equal({"1", "15/12/2024 09:00 AM", "Water", "100", "", "0", "", "0", "Glycine", "1000", "1100", "0", "0", "0", "0", "0", "200", "", "0", "Irrigation return", "1100", "1300", "-200"}, cells(0))
        ' The label spans 22 of the 23 cells, the same pattern as 18 of 19 in the plain layout.
        Assert.Contains("<td colspan='22' style='text-align: right;font-weight: bold;'>Total Intake Output Balance</td>", html)
    End Sub

    <Fact>
    Public Sub PnsHidesTheHeaderAndShowsPatientLabelsSummaryAndCharts()
        Dim k As String() = TwoEntryDay()
        Dim html As String = Site.GetPage(Site.SignedIn(), String.Format(Slip, k(0), k(1), k(2)) & "&CallFrom=PNS")
        ' Both spellings of the patient-table marker must be absent in PNS mode.
        Assert.DoesNotContain("Data-pattblStyle", html)
        Assert.DoesNotContain("data-pattblStyle", html)
        Assert.DoesNotContain("*" & k(1) & "*", html)
        ' The patient number moves from the asterisk-wrapped form into a label.
        Assert.Contains("<label id=""lblid"" class=""BlueRoundBox"">" & k(1) & "</label>", html)
        ' The stored sex code M prints as Male.
        Assert.Contains("<label id=""lblSex"">Male</label>", html)
        Assert.Contains("$('#divPatientDet').show();", html)
        ' The slice runs from the history table to the details div, so only summary rows are read.
        Dim summary As List(Of String()) = Rows(html.Substring(html.IndexOf("tbl_InOuthistory"), html.IndexOf("divdetail") - html.IndexOf("tbl_InOuthistory")))
        ' The second cell is not pinned; the test takes its value from the page itself. The
        ' balance column is 700 − 370 = 330 and leaves out the 1000 infusion.
        Assert.Equal({"1", summary(0)(1), "15/12/2024", "70", "700", "370", "1000", "330"}, summary(0))
        ' The 14th is listed after the 15th, with 100 in, 400 out, 55 infused and 100 − 400 =
        ' −300.
        Assert.Equal({"2", summary(1)(1), "14/12/2024", "71", "100", "400", "55", "-300"}, summary(1))
        ' PNS also embeds the details table of the newest day.
        Assert.Contains("<h3 style='text-align: center;'>Intake Output Details on 15/12/2024</h3>", html)
        Assert.Contains("chart.setXMLData( ""<graph caption='' subcaption='Intake Output Summary Chart'", html)
        ' The chart labels days in dd/MM/yy form, newest first, with one intake and one output
        ' value per summary day.
        Assert.Contains("<categories><category Label='15/12/24'/><category Label='14/12/24'/></categories><dataset seriesName='INTAKE' color='66FF33'><set value='700' /> <set value='100' /> </dataset><dataset seriesName='OUTPUT' color='CC0000'><set value='370' /> <set value='400' /> </dataset>", html)
        Assert.Contains("chart.render('divChart');", html)
        ' A second chart with its own output series renders into divAllDtChart.
        Assert.Contains("<dataset seriesName='OUTPUT' color='CC0000'><set value='0' /> <set value='320' /> <set value='400' /> </dataset></graph>"" );chart.render('divAllDtChart');", html)
    End Sub
End Class
