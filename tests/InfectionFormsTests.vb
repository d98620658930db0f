Imports System.Text.RegularExpressions

''' <summary>Bed sore, surgical site infection, UTI and CLABSI forms, each run through the page with its own rows.</summary>
Public Class InfectionFormsTests
    ''' <summary>A doctor, a patient and an admission of 15/03/2024 10:05:09; returns patient, admission and doctor keys.</summary>
    Private Shared Function NewAdmission() As String()
        ' Each key gets its own prefix; the doctor key is what every page request passes as
        ' DoCode.
        Dim pt As String = Site.NewKey("P"), ip As String = Site.NewKey("IP"), doc As String = Site.NewKey("D")
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, SALUTALIAS, DOCNAME, DOCQUALIFICATION, DOCSPECIALITY) VALUES (@p0, 'Dr.', 'Anna Rao', 'MBBS', 'Surgery')", doc)
        ' The name is stored upper-case; the surgical site page is expected to print it after the
        ' title, title-cased.
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_TITLE, PTC_PTNAME, PTC_SEX, PTD_DOB) VALUES (@p0, 'Mr', 'JOHN SMITH', 'M', @p1)", pt, New Date(1979, 1, 15))
        ' Admission time and bed number are what the previews print in their headers.
        Site.Sql("INSERT INTO IP_ADMISSION (IP_NO, PT_NO, DO_CODE, IPD_DATE, BEDNO) VALUES (@p0, @p1, @p2, @p3, 'B12')", ip, pt, doc, New Date(2024, 3, 15, 10, 5, 9))
        Return {pt, ip, doc}
    End Function

    ''' <summary>
    ''' The text is escaped so it matches literally; for example Count(html, "&lt;table") also
    ''' counts opening tags with attributes, so comparing it with the "&lt;/table&gt;" count shows
    ''' whether the tables are balanced.
    ''' </summary>
    Private Shared Function Count(ByVal html As String, ByVal text As String) As Integer
        Return Regex.Matches(html, Regex.Escape(text)).Count
    End Function

    <Fact>
    Public Sub BedSoreFormShowsItsRecord()
        Dim keys As String() = NewAdmission()
        Dim sl As String = Site.NewKey("B")
        ' Sacrum right and elbow left set true should each put a side marker in its own column;
        ' the stage, intact and other flags should produce their labels, with the other text after
        ' "OTHER :".
        Site.Sql("INSERT INTO NS_BEDSORE (BSN_SLNO, PT_NO, IP_NO, BSC_DIAGNOSIS, BSC_HISTORYOFPATIENT, BSN_BRADENSCALESCORE, BSC_DAILYSKININSPECTION, BSC_SACRUMRT, BSC_ELBOWLT," &
                 " BSN_PRESSUREULCER, BSN_LENGTH, BSC_STAGE2, BSC_INTACT, BSC_CHKCONTFACTSOTHER, BSC_CONTFACTSOTHER, BSC_POSITIONCHANGING)" &
                 " VALUES (@p0, @p1, @p2, 'Sacral ulcer', 'Bedridden 3 weeks', 12, false, true, true, 3, 2.5, true, true, true, 'Sedation', '2 hourly')", sl, keys(0), keys(1))
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=BEDSCORESPREVIEW&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&SlNo=" & sl)
        ' Sex 'M' is expected to print as Male next to the age.
        Assert.Contains("<strong>45 Years, 2 Months /Male</strong>", html)
        Assert.Contains("<strong>15/03/2024 10:05:09 AM</strong>", html)
        ' Equal counts of opening and closing table tags catch template rows that leave a table
        ' unclosed.
        Assert.Equal(Count(html, "<table"), Count(html, "</table>"))
        Assert.Contains(">  Sacral ulcer </td>", html)
        Assert.Contains(">  Bedridden 3 weeks </td>", html)
        Assert.Contains(">  12 </td>", html)
        Assert.Contains(">  Yes </td>", html)
        ' RT fills the first side cell and leaves the second empty; the elbow row below reverses
        ' this for LT.
        Assert.Matches("Sacrum</td>\s*<td class='SubTextStyle'>RT</td>\s*<td></td>", html)
        Assert.Matches("Elbow</td>\s*<td></td>\s*<td class='SubTextStyle'>LT</td>", html)
        Assert.Contains("pressure ulcer &nbsp; 3 &nbsp; days", html)
        Assert.Contains("> 2.5 cm </td>", html)
        Assert.Contains("> Stage2</td>", html)
        Assert.Contains(">Intact</td>", html)
        Assert.Contains("> OTHER : Sedation</td>", html)
        Assert.Contains(">2 hourly</td>", html)
        Assert.Contains("<p>Dr. Anna Rao MBBS Surgery</p>", html)
        Assert.Contains("$('#divsecClose').hide();", html)
    End Sub

    <Fact>
    Public Sub BedSoreWithoutRecordBlanksItsTokens()
        Dim keys As String() = NewAdmission()
        ' A fresh key has no bed sore row, so the header still prints from the admission while
        ' every field token must be removed.
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=BEDSCORESPREVIEW&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&SlNo=" & Site.NewKey("B"))
        Assert.Contains("<strong>B12</strong>", html)
        For Each token As String In {"[Diagnosis]", "[Historyofthepatient]", "[BradenScaleScore]", "[DailySkinInspection]", "[Locationofwound]",
                                     "[Pressureulcer]", "[LengthWidth]", "[Stage]", "[SorroundingSkin]", "[ContributingFactos]", "[TreatmentandPrevention]"}
            Assert.DoesNotContain(token, html)
        Next
        ' The Diagnosis caption itself disappears, not just its token.
        Assert.DoesNotContain("Diagnosis", html)
    End Sub

    <Fact>
    Public Sub SurgicalSiteInfectionShowsOneBlockPerRecord()
        Dim keys As String() = NewAdmission()
        Dim req As String = Site.NewKey("R"), surgery1 As String = Site.NewKey("S"), surgery2 As String = Site.NewKey("S")
        Site.Sql("INSERT INTO NS_SSI_SURGERY VALUES (@p0, 'Appendectomy'), (@p1, 'Hernia repair')", surgery1, surgery2)
        ' Codes 'S', 'A' and 'E' are expected as Superficial, During Admission and Elective, and
        ' the three 'Y' flags as Purulent Drainage, Fever and Positive culture.
        Site.Sql("INSERT INTO NS_SURGICALSITEINFECTION (SIN_REQNO, SIN_SLNO, PT_NO, IP_NO, SRC_CODE, SIC_EVENT, SIC_DRAINAGE, SIC_FEVER, SIC_POSITIVECULTURE, SIC_DETECT, SIC_SURGERYTYPE, SIC_SURGERYDURATION, SID_PDDATE)" &
                 " VALUES (@p0, 1, @p1, @p2, @p3, 'S', 'Y', 'Y', 'Y', 'A', 'E', '2 hrs', @p4)", req, keys(0), keys(1), surgery1, New Date(2026, 11, 14, 9, 30, 0))
        ' The second record shares the request number with serial 2 and a different surgery; only
        ' event 'D' and detection 'P' are set, expected as Deep and Post-Discharge.
        Site.Sql("INSERT INTO NS_SURGICALSITEINFECTION (SIN_REQNO, SIN_SLNO, PT_NO, IP_NO, SRC_CODE, SIC_EVENT, SIC_DETECT) VALUES (@p0, 2, @p1, @p2, @p3, 'D', 'P')", req, keys(0), keys(1), surgery2)
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=SURGICALSITEINFECTION&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&ReqNo=" & req)
        Assert.Contains("<td>" & keys(0) & "</td><td>Patient Name</td><td>Mr. John Smith</td>", html)
        ' Details runs from the first dashboard div to the "Printed on" footer, so the header
        ' tables stay out of the balance counts; if either marker is missing, IndexOf returns -1
        ' and Substring throws or cuts the wrong span.
        Dim details As String = html.Substring(html.IndexOf("<div><div class='TSDashBoard"), html.IndexOf("Printed on") - html.IndexOf("<div><div class='TSDashBoard"))
        Assert.Equal(2, Count(details, ">Surgical Procedure<"))
        Assert.Equal(Count(details, "<div"), Count(details, "</div>"))
        Assert.Equal(Count(details, "<table"), Count(details, "</table>"))
        Assert.Matches("Date of Procedure</td></tr>\s*<tr><td [^>]*>14/11/2026 09:30:00</td>", details)
        ' (?s) lets .* cross lines, so the order of fields within and across both blocks is
        ' checked.
        Assert.Matches("(?s)Appendectomy.*<b>Superficial</b>.*>Purulent Drainage,Fever<.*>Positive culture<.*<b>During Admission</b>.*<b>Elective</b>.*>2 hrs<" &
                       ".*Hernia repair.*<b>Deep</b>.*<b>Post-Discharge</b>", details)
        ' With an unknown doctor key both blocks still appear, so the records are found by request
        ' number rather than by DoCode.
        html = Site.GetPage(Site.SignedIn(), "Page=SURGICALSITEINFECTION&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & Site.NewKey("D") & "&ReqNo=" & req)
        Assert.Equal(2, Count(html, ">Surgical Procedure<"))
    End Sub

    <Fact>
    Public Sub SurgicalSiteInfectionWithoutRequestShowsNoData()
        Dim keys As String() = NewAdmission()
        ' No ReqNo parameter is sent at all, which should produce the no-data message instead of
        ' an unfilled Details token.
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=SURGICALSITEINFECTION&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2))
        Assert.Contains("<b>There is no data available.</b>", html)
        Assert.DoesNotContain("[Details]", html)
    End Sub

    ''' <summary>A UTI request with two lab rows and an antibiotic; returns the admission keys and the request number.</summary>
    Private Shared Function NewUtiRequest() As String()
        Dim keys As String() = NewAdmission()
        Dim req As String = Site.NewKey("U")
        Site.Sql("INSERT INTO NS_UTI_ENTRY (UEN_REQNO, PT_NO, IP_NO, UEC_DIAGNOSIS, UED_DEVICEDATE, UEC_ANYAGEFEVER, UEC_URGENCY, UEC_BLOODCULTURE) VALUES (@p0, @p1, @p2, 'UTI', @p3, 'Y', 'Y', 'Y')",
                 req, keys(0), keys(1), New Date(2024, 3, 14, 9, 0, 0))
        ' Lab rows are keyed by patient and admission, not by request; the TLC1 row carries a
        ' numeric value and the UCS1 row a text result.
        Site.Sql("INSERT INTO NS_UTI_LABRESULT VALUES (@p0, @p1, 'TLC1', @p2, NULL, 11000), (@p0, @p1, 'UCS1', @p3, 'E. coli', NULL)", keys(0), keys(1), New Date(2024, 3, 15, 8, 0, 0), New Date(2024, 3, 16, 21, 30, 0))
        Site.Sql("INSERT INTO NS_UTI_ANTIBIOTIC VALUES (@p0, 1, 'Ceftriaxone', @p1, NULL, 3)", req, New Date(2024, 3, 16, 10, 0, 0))
        Return {keys(0), keys(1), keys(2), req}
    End Function

    <Fact>
    Public Sub UtiFormShowsLabResultsByMappedProcedure()
        Dim keys As String() = NewUtiRequest()
        ' Nine more TLC1 rows follow; the last, d = 25, stores 9000 + 25 = 9025, which is
        ' asserted, so later rows must not be cut off.
        For d As Integer = 17 To 25
            Site.Sql("INSERT INTO NS_UTI_LABRESULT VALUES (@p0, @p1, 'TLC1', @p2, NULL, @p3)", keys(0), keys(1), New Date(2024, 3, d, 8, 0, 0), 9000 + d)
        Next
        ' The text's < and & must appear encoded in the page.
        Site.Sql("INSERT INTO NS_UTI_LABRESULT VALUES (@p0, @p1, 'UCS1', @p2, 'Pus cells < 5/hpf & no casts', NULL)", keys(0), keys(1), New Date(2024, 3, 26, 8, 0, 0))
        Site.Sql("DELETE FROM NS_UTI_PROCEDURE")
        ' TLC1 is mapped twice, ids 1 and 3, yet the header expects Total count only once before
        ' Urine culture, so a duplicate code must not add a column.
        Site.Sql("INSERT INTO NS_UTI_PROCEDURE VALUES (1, 'TLC1', 'Total count'), (2, 'UCS1', 'Urine culture & sensitivity'), (3, 'TLC1', 'Total count')")
        ' The Finally block empties the procedure table even when an assertion fails, so this
        ' mapping does not carry over to later reads of the table.
        Try
            Dim html As String = Site.GetPage(Site.SignedIn(), "Page=UTIFORMENTRY&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&ReqNo=" & keys(3))
            Assert.Matches("Diagnosis</td></tr>\s*<tr><td[^>]*>UTI</td>", html)
            Assert.Contains(">14/03/2024 09:00:00 AM</td>", html)
            Assert.Contains(">Fever ( > 38° C),Urgency</td>", html)
            Assert.Contains(">Blood culture</td>", html)
            Assert.Matches("<b>Date</b></td>\s*<td[^>]*><label[^>]*>Total count</label></td>\s*<td[^>]*><label[^>]*>Urine culture &amp; sensitivity</label></td>\s*</tr>", html)
            ' Each date row puts a value under the column of its procedure code; a TLC1 row leaves
            ' the urine culture cell empty.
            Assert.Matches("15/03/2024 08:00:00 AM\s*</td>\s*<td[^>]*>\s*11000\s*</td>\s*<td[^>]*>\s*</td>\s*</tr>", html)
            Assert.Matches("16/03/2024 09:30:00 PM\s*</td>\s*<td[^>]*>\s*</td>\s*<td[^>]*>\s*E. coli\s*</td>\s*</tr>", html)
            Assert.Matches("25/03/2024 08:00:00 AM\s*</td>\s*<td[^>]*>\s*9025\s*</td>\s*<td[^>]*>\s*</td>\s*</tr>", html)
            ' The result text sits in the second column because UCS1 maps to the second distinct
            ' procedure.
            Assert.Matches("26/03/2024 08:00:00 AM\s*</td>\s*<td[^>]*>\s*</td>\s*<td[^>]*>\s*Pus cells &lt; 5/hpf &amp; no casts\s*</td>\s*</tr>", html)
            Assert.Matches(">\s*Ceftriaxone\s*</td>\s*<td[^>]*>\s*16/03/2024 10:00:00 AM\s*</td>\s*<td[^>]*>\s*</td>\s*<td[^>]*>\s*3\s*</td>", html)
        Finally
            Site.Sql("DELETE FROM NS_UTI_PROCEDURE")
        End Try
    End Sub

    <Fact>
    Public Sub UtiWithoutMappedProceduresShowsFixedLabHeaders()
        Dim keys As String() = NewUtiRequest()
        ' With no mapping the page falls back to four fixed headers and prints each date without
        ' value cells, so 11000 never appears.
        Site.Sql("DELETE FROM NS_UTI_PROCEDURE")
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=UTIFORMENTRY&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&ReqNo=" & keys(3))
        ' "Urine < RE ME" is expected as raw text here, unlike mapped names, which are encoded.
        Assert.Matches("<b>Date</b></td>\s*<td[^>]*><b>TLC</b></td>\s*<td[^>]*><b>Urine < RE ME</b></td>\s*<td[^>]*><b>Urine C/s</b></td>\s*<td[^>]*><b>Blood C/s</b></td>", html)
        Assert.Matches("15/03/2024 08:00:00 AM\s*</td>\s*</tr>", html)
        Assert.DoesNotContain("11000", html)
    End Sub

    <Fact>
    Public Sub ClabsiFormShowsLabRowsAndAntibiotics()
        Dim keys As String() = NewAdmission()
        Dim sl As String = Site.NewKey("C")
        Site.Sql("INSERT INTO NS_CLABSI_FORM (CFN_SLNO, PT_NO, IP_NO, CFC_DIAGNOSIS, CFD_DEVICEDATE, CFC_DEVICEPLACE, CFN_CENTRALLINEDAYS) VALUES (@p0, @p1, @p2, 'Sepsis', @p3, 'R IJV', 4)",
                 sl, keys(0), keys(1), New Date(2024, 3, 14))
        ' Two detail rows, serials 1 and 2, each with a count stored as text, a 'Y'/'N' flag, a
        ' specimen and a result.
        Site.Sql("INSERT INTO NS_CLABSI_DETAIL VALUES (@p0, 1, @p1, '12000', 'Y', 'Blood', 'S. aureus'), (@p0, 2, @p2, '9000', 'N', 'Blood', 'No growth')", sl, New Date(2024, 3, 15), New Date(2024, 3, 16))
        ' The first date is bound twice, so the antibiotic row shows the same date in two cells
        ' before the second date and the value 5.
        Site.Sql("INSERT INTO NS_CLABSI_ANTIBIOTIC VALUES (@p0, 1, @p1, @p1, @p2, 5)", sl, New Date(2024, 3, 15), New Date(2024, 3, 20))
        Dim html As String = Site.GetPage(Site.SignedIn(), "Page=CLABSIFORMPREVIEW&PT_NO=" & keys(0) & "&IP_NO=" & keys(1) & "&DoCode=" & keys(2) & "&SlNo=" & sl)
        Assert.Contains("<strong>15/03/2024 10:05:09 AM</strong>", html)
        Assert.Equal(Count(html, "<table"), Count(html, "</table>"))
        Assert.Contains("<td style='font-weight:bold;'>Sepsis</td>", html)
        ' The device date and its place are joined with " , " in one cell.
        Assert.Contains("<td style='font-weight:bold;'>14/03/2024 , R IJV</td>", html)
        Assert.Contains("<td style='font-weight:bold;'>4</td>", html)
        Assert.Matches(">1</td>\s*<td[^>]*>\s*15/03/2024\s*</td>\s*<td[^>]*>\s*12000\s*</td>\s*<td[^>]*>\s*Y\s*</td>\s*<td[^>]*>\s*Blood\s*</td>\s*<td[^>]*>\s*S. aureus\s*</td>", html)
        Assert.Matches(">2</td>\s*<td[^>]*>\s*16/03/2024\s*</td>\s*<td[^>]*>\s*9000\s*</td>\s*<td[^>]*>\s*N\s*</td>\s*<td[^>]*>\s*Blood\s*</td>\s*<td[^>]*>\s*No growth\s*</td>", html)
        ' Singleline mode makes this match the antibiotic row after the Antibiotic History heading
        ' rather than detail row 1, which also starts with ">1</td>".
        Assert.Matches("(?s)Antibiotic History.*>1</td>\s*<td[^>]*>\s*15/03/2024\s*</td>\s*<td[^>]*>\s*15/03/2024\s*</td>\s*<td[^>]*>\s*20/03/2024\s*</td>\s*<td[^>]*>\s*5\s*</td>", html)
        Assert.Contains("<p>Dr. Anna Rao MBBS Surgery</p>", html)
    End Sub
End Class
