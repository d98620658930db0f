''' <summary>
''' Microbiology and histopathology requests, IV particulate report, blood transfusion monitoring and
''' medicine refund, each run through the page with rows of its own.
''' </summary>
Public Class LabTransfusionRefundTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own signed-in client and
    ''' fresh keys.
    ''' </summary>
    Private ReadOnly Client As HttpClient = Site.SignedIn()
    Private ReadOnly PtNo As String = Site.NewKey("P")
    Private ReadOnly IpNo As String = Site.NewKey("IP")
    Private ReadOnly DoCode As String = Site.NewKey("D")

    ''' <summary>A patient admitted 05/03/2024 14:05:09 to Ward A, room 4, bed 12, and a doctor.</summary>
    Public Sub New()
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, SALUTALIAS, DOCNAME, DOCQUALIFICATION, DOCSPECIALITY) VALUES (@p0, 'Dr.', 'Ann Lee', 'MBBS', 'Pathology')", DoCode)
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_TITLE, PTC_PTNAME) VALUES (@p0, 'Mr.', 'JOHN SMITH')", PtNo)
        ' The values are positional: IP number, patient, doctor, admission time, ward, room and
        ' bed.
        Site.Sql("INSERT INTO IP_ADMISSION VALUES (@p0, @p1, @p2, @p3, 'Ward A', 'Room 4', '12')", IpNo, PtNo, DoCode, New Date(2024, 3, 5, 14, 5, 9))
    End Sub

    ''' <summary>
    ''' The patient header is shared by the microbiology, histopathology, IV particulate and
    ''' transfusion tests that call this helper.
    ''' </summary>
    Private Shared Sub AssertPatientTable(ByVal html As String)
        ' The name is stored upper case and is printed title-cased.
        Assert.Contains("<strong>Mr. John Smith</strong>", html)
        ' Here the admission time prints with an upper-case PM, unlike the lower-case pm on the
        ' intake slip.
        Assert.Contains("<strong>05/03/2024 02:05:09 PM</strong>", html)
        ' The table must end right after the bed cell, followed by a single line feed.
        Assert.Contains("<td><strong>12</strong></td></tr> </tbody></table>" & vbLf, html)
    End Sub

    <Fact>
    Public Sub MicrobiologyRequestShowsTypeNotesSpecimensAndPatient()
        Dim req As String = Site.NewKey("PR")
        ' Specimen descriptions start with the request key, so the LIKE below picks up only this
        ' test's two specimens.
        Site.Sql("INSERT INTO MICRO_SPECIMEN (DESCRIPTION, MS_TYPE) VALUES (@p0, 'Culture'), (@p1, 'Smear')", req & "Blood", req & "Pus")
        ' The positional values include the urgency code E, notes containing angle brackets, and
        ' the antibiotic. The E is expected to tick EMERGENCY and leave URGENT unticked.
        Site.Sql("INSERT INTO MICRO_REQUEST VALUES (@p0, 'MIC', @p1, @p2, 'E', 'fever <3 days>', 'ceftriaxone', @p3)", req, PtNo, IpNo, New Date(2024, 3, 5, 9, 5, 0))
        ' Each matching specimen is linked to the request with a remark made of "r-" plus its
        ' description.
        Site.Sql("INSERT INTO MICRO_REQUEST_SPECIMEN SELECT @p0, 'MIC', MS_SLNO, 'r-' || DESCRIPTION FROM MICRO_SPECIMEN WHERE DESCRIPTION LIKE @p0 || '%'", req)
        Dim html As String = Site.GetPage(Client, "Page=MICROBIOLOGY&ptno=" & PtNo & "&Pt_No=" & PtNo & "&ipno=" & IpNo & "&pdcode=MIC&Prslno=" & req & "&docode=" & DoCode)
        Assert.Contains("<h3>MICROBIOLOGY LABORATORY</h3>", html)
        Assert.Contains(">05/03/2024 09:05 AM</td>", html)
        Assert.Contains("<img src='../img/Unticked.png' style='height: 16px;margin-left: 15px;' border='0'/>URGENT<img src='../img/Ticked.png' style='height: 16px;margin-left: 15px;' border='0'/>EMERGENCY", html)
        Assert.Contains(">ceftriaxone</td>", html)
        ' The angle brackets in the notes must come out HTML-encoded.
        Assert.Contains(">fever &lt;3 days&gt;</td>", html)
        Assert.Contains(">1 </td><td style='word-wrap:break-word;' align='left'> " & req & "Blood</td><td nowrap style='text-align: left;border-right: 1px solid;white-space: initial;' > r-" & req & "Blood</td>", html)
        Assert.Contains(">2 </td><td style='word-wrap:break-word;' align='left'> " & req & "Pus</td>", html)
        ' With no special specimens, that section is left out.
        Assert.DoesNotContain("SPECIAL SPECIMENS", html)
        ' Clinical diagnosis stays blank for a microbiology request.
        Assert.Contains("<p>Clinical Diagnosis: </p>", html)
        ' The doctor line here leaves out the Dr. alias, while the transfusion and refund pages
        ' include it.
        Assert.Contains("<p>Doctor: Ann Lee MBBS Pathology</p>", html)
        AssertPatientTable(html)
    End Sub

    <Fact>
    Public Sub HistopathologyRequestShowsSectionsAndSpecimenLines()
        Dim req As String = Site.NewKey("PR")
        ' Only two specimen lines, PA_SPEC1 and PA_SPEC2, are filled, and the surgery date carries
        ' no time.
        Site.Sql("INSERT INTO PATHOLOGY_REQUEST (PR_SLNO, PD_CODE, NPD_CODE, PT_NO, IP_NO, DO_CODE, PA_HISTORY, PA_CLINICAL, SURGERY_DATE, PA_SPECMEN, PA_SPEC1, PA_SPEC2)" &
                 " VALUES (@p0, 'HIS', 'N1', @p1, @p2, @p3, 'Lump', 'Fibroadenoma?', @p4, 'Breast', 'Left breast lump', 'Axillary node')", req, PtNo, IpNo, DoCode, New Date(2024, 3, 5))
        Dim html As String = Site.GetPage(Client, "Page=HISTOPATHOLOGY&ptno=" & PtNo & "&Pt_No=" & PtNo & "&ipno=" & IpNo & "&pdcode=HIS&Prslno=" & req & "&NpdCode=N1&docode=" & DoCode)
        Assert.Contains("<h3>HISTOPATHOLOGY LABORATORY</h3>", html)
        Assert.Contains("<p>Clinical Diagnosis: Fibroadenoma?</p>", html)
        Assert.Contains("History & Clinical Findings", html)
        ' This request must not render a radiology section.
        Assert.DoesNotContain("Radiology Findings", html)
        Assert.Contains("Operation date: </h4>05/03/2024</td>", html)
        Assert.Contains("Tissue Specimen", html)
        ' Specimen lines are numbered in order, and the expected spacing of each line is matched
        ' exactly as it appears.
        Assert.Contains("<b>1</b>&nbsp;&nbsp;&nbsp;&nbsp; Left breast lump</div>", html)
        Assert.Contains("<b>2</b>&nbsp;&nbsp&nbsp;&nbsp; Axillary node</div>", html)
        ' A third line must not appear, since only two specimens were given.
        Assert.DoesNotContain("<b>3</b>", html)
        AssertPatientTable(html)
    End Sub

    <Fact>
    Public Sub HistopathologyWithoutRequestBlanksClinicalDiagnosis()
        ' A request serial with no PATHOLOGY_REQUEST row still renders the page, with a blank
        ' diagnosis.
        Dim html As String = Site.GetPage(Client, "Page=HISTOPATHOLOGY&ptno=" & PtNo & "&Pt_No=" & PtNo & "&ipno=" & IpNo & "&pdcode=HIS&Prslno=" & Site.NewKey("PR") & "&NpdCode=N1&docode=" & DoCode)
        Assert.Contains("<p>Clinical Diagnosis: </p>", html)
    End Sub

    ''' <summary>
    ''' The status argument fills IPC_STATUS, which the two tests use to switch the pharmacy block
    ''' off (N) or on (Y).
    ''' </summary>
    Private Function IvReport(ByVal status As String) As String
        Dim slno As String = Site.NewKey("IV")
        ' The lower-case text values are expected back upper-cased, and the Y flags come back as
        ' YES or as action lines.
        Site.Sql("INSERT INTO IV_PARTICULATE (IPN_SLNO, PT_NO, IP_NO, IPC_SOLUTION, IPC_BATCHNO, IPC_MEDICINEADDED, IPC_MEDICINE, IPD_STARTTIME, IPC_ACTIONDISCONTINUE, IPC_ACTIONSEAL," &
                 " IPD_DATE, IPC_STATUS, IPC_RECEIVEPERSON, IPD_RECEIPTDATE, IPC_SUPERVISORINFORM, IPC_FINALREPORT) VALUES (@p0, @p1, @p2, 'ns 500ml', 'b12', 'Y', 'kcl', @p3, 'Y', 'Y', @p4, @p5, 'ravi', @p6, 'Y', 'bottle replaced')",
                 slno, PtNo, IpNo, New Date(2024, 3, 5, 8, 0, 0), New Date(2024, 3, 5, 10, 0, 0), status, New Date(2024, 3, 6, 11, 7, 0))
        Return Site.GetPage(Client, "Page=IVPARTICULATEREPORT&Pt_No=" & PtNo & "&ipno=" & IpNo & "&IpnSlno=" & slno)
    End Function

    <Fact>
    Public Sub IvParticulateReportShowsSolutionMedicineTimesAndActions()
        Dim html As String = IvReport("N")
        Assert.Contains("<h3>REPORTING FOR PARTICULATE MATTER IN I/V BOTTLES</h3>", html)
        ' The stored value ns 500ml prints upper-cased.
        Assert.Contains(">NS 500ML</td>", html)
        Assert.Contains(">B12</td>", html)
        Assert.Contains("Medicine added </td><td>&nbsp:&nbsp</td><td colspan='3'>YES</td>", html)
        Assert.Contains("Name of the Medicine </td><td>&nbsp:&nbsp</td><td colspan='3'>KCL</td>", html)
        Assert.Contains("<td colspan='3'>05/03/2024 08:00 AM</td>", html)
        ' Each action flag set to Y adds its own line to the actions cell.
        Assert.Contains("<td colspan='3'>Discontinue I/v solution </br>Seal the Bottle </br></td>", html)
        ' IPD_DATE is the report time, 10:00, which is separate from the 08:00 start time.
        Assert.Contains("Date & Time : 05/03/2024 10:00 AM</td>", html)
        ' Status N leaves out the pharmacy block.
        Assert.DoesNotContain("PHARMACY", html)
        AssertPatientTable(html)
    End Sub

    <Fact>
    Public Sub IvParticulateReportWithPharmacyStatusShowsPharmacyBlock()
        Dim html As String = IvReport("Y")
        Assert.Contains("PHARMACY", html)
        ' The receiving person is printed upper-cased, like the other free-text values.
        Assert.Contains(">RAVI</td>", html)
        Assert.Contains(">06/03/2024 11:07 AM</td>", html)
        Assert.Contains("Supervisor Informed </td><td>&nbsp:&nbsp</td><td colspan='3'>YES</td>", html)
        Assert.Contains(">BOTTLE REPLACED</td>", html)
    End Sub

    ''' <summary>
    ''' The withReadings argument decides whether the reading slots get data. Vitals are inserted in
    ''' both cases.
    ''' </summary>
    Private Function Transfusion(ByVal withReadings As Boolean) As String
        Dim slno As String = Site.NewKey("T")
        Dim bag As String = Site.NewKey("B")
        ' Consent 1 prints Yes. The special instruction contains < and & to check HTML encoding.
        ' Chills and fever are set, while shock is not.
        Site.Sql("INSERT INTO BLOOD_TRANSFUSION (BMN_SLNO, PT_NO, IP_NO, BMC_CONTRANTAKEN, BCC_COMPONENTNAME, BLDGROUPNAME, BMC_FOLLOWINSTRUCT, BMC_BAGNO," &
                 " BMD_BAGDATEOFCOLLECTION, BMD_BAGDATEOFEXPIRY, BAGBLDGROUP, BMC_CHILLS, BMC_FEVER) VALUES (@p0, @p1, @p2, 1, 'PRBC', 'B+', 'Slow if Hb < 10 & rising', @p3, @p4, @p5, 'B+', 1, 1)",
                 slno, PtNo, IpNo, bag, New Date(2024, 3, 1), New Date(2024, 4, 5))
        If withReadings Then
            Site.Sql("INSERT INTO BLOOD_TRANSFUSION_READING VALUES (@p0, 1, '10:00', 82, '120/80', 98.6, 18), (@p0, 2, '10:15', 88, '118/76', 99.1, 20)", slno)
        End If
        ' The two vitals rows fall on 5 March and 4 March. The expected figures (98.6, 80, 18, 98,
        ' 120) come from the later one.
        Site.Sql("INSERT INTO NS_VITALS VALUES (@p0, @p1, 98.6, 80, 18, 98, 120), (@p0, @p2, 97.0, 70, 16, 97, 110)", IpNo, New Date(2024, 3, 5, 8, 0, 0), New Date(2024, 3, 4, 8, 0, 0))
        ' The IP number is passed both as IP_NO and as ipno.
        Return Site.GetPage(Client, "Page=BLOODTRANSFUSMONPREVIEW&PT_NO=" & PtNo & "&IP_NO=" & IpNo & "&ipno=" & IpNo & "&DoCode=" & DoCode & "&BAGNO=" & bag)
    End Function

    <Fact>
    Public Sub BloodTransfusionShowsBagReactionsReadingsVitalsAndDoctor()
        Dim html As String = Transfusion(True)
        Assert.Contains("<td>Consent for transfusion</td><td>Yes</td>", html)
        Assert.Contains("<td>Type of blood component</td><td>PRBC</td>", html)
        Assert.Contains("<td>Special instructions</td><td>Slow if Hb &lt; 10 &amp; rising</td>", html)
        Assert.Contains("<td>Date of collection</td><td>01/03/2024</td>", html)
        Assert.Contains("<td>Date of expiry</td><td>05/04/2024</td>", html)
        Assert.Contains("In Case of any reaction,", html)
        Assert.Contains(">Chills</td>", html)
        Assert.Contains(">Fever</td>", html)
        Assert.DoesNotContain(">Shock</td>", html)
        Assert.Contains("<tr><td>1</td><td>10:00</td><td>82</td><td>120/80</td><td>98.6</td><td>18</td></tr>", html)
        Assert.Contains("<tr><td>2</td><td>10:15</td><td>88</td><td>118/76</td><td>99.1</td><td>20</td></tr>", html)
        ' Slots with no reading still print as numbered empty rows, up to at least 7.
        Assert.Contains("<tr><td>3</td><td></td><td></td><td></td><td></td><td></td></tr>", html)
        Assert.Contains("<tr><td>7</td><td></td><td></td><td></td><td></td><td></td></tr>", html)
        ' Temperature carries the ℃ sign, and pulse and respiration carry / Min.
        Assert.Contains("<td>98.6  ℃</td><td>Pulse</td><td>80  / Min</td><td>Respiration</td><td>18  / Min</td>", html)
        Assert.Contains("<td>SpO2</td><td>98</td><td>BP</td><td>120  mmHg</td>", html)
        Assert.Contains("<p>Doctor: Dr. Ann Lee MBBS Pathology</p>", html)
        AssertPatientTable(html)
    End Sub

    <Fact>
    Public Sub BloodTransfusionWithoutReadingsLeavesSlotsBlank()
        Dim html As String = Transfusion(False)
        Assert.Contains("<td>Consent for transfusion</td><td>Yes</td>", html)
        Assert.Contains("<tr><td>1</td><td></td><td></td><td></td><td></td><td></td></tr>", html)
        ' No bracketed reading tokens may be left unfilled.
        Assert.DoesNotContain("[Time", html)
        Assert.DoesNotContain("[Respiration", html)
    End Sub

    <Fact>
    Public Sub BloodTransfusionWithoutBagNumberShowsTheNewestBagAlone()
        ' A complete bag is seeded first. The bare bag added next, dated an hour ahead, must win
        ' as the newest.
        Transfusion(True)
        Dim bag As String = Site.NewKey("B")
        Site.Sql("INSERT INTO BLOOD_TRANSFUSION (BMN_SLNO, PT_NO, IP_NO, BMC_BAGNO, BMD_DATE) VALUES (@p0, @p1, @p2, @p3, now() + interval '1 hour')", Site.NewKey("T"), PtNo, IpNo, bag)
        Dim query As String = "Page=BLOODTRANSFUSMONPREVIEW&PT_NO=" & PtNo & "&IP_NO=" & IpNo & "&ipno=" & IpNo & "&DoCode=" & DoCode
        ' A raw GET is used to read the response headers. The page must declare utf-8, which the ℃
        ' sign elsewhere relies on.
        Dim response As HttpResponseMessage = Client.GetAsync("src/NSPrintPreview.aspx?" & query).Result
        Assert.Equal("utf-8", response.Content.Headers.ContentType.CharSet)
        Dim html As String = response.Content.ReadAsStringAsync().Result
        Assert.Contains("<td>Bag no</td><td>" & bag & "</td>", html)
        Assert.Contains("<tr><td>1</td><td></td><td></td><td></td><td></td><td></td></tr>", html)
        ' The newest bag has no reaction flags, so the reaction block is omitted.
        Assert.DoesNotContain("In Case of any reaction,", html)
        ' A bag number with no row leaves the bag cell empty and must leave no bracketed tokens
        ' behind.
        html = Site.GetPage(Client, query & "&BAGNO=" & Site.NewKey("B"))
        Assert.Contains("<td>Bag no</td><td></td>", html)
        Assert.DoesNotContain("[SpecialInstrn]", html)
        Assert.DoesNotContain("[Chkdetails]", html)
    End Sub

    Private Function Refund(ByVal withItems As Boolean) As String
        Dim reqNo As String = Site.NewKey("R")
        ' The positional values are request number, IP number and request time.
        Site.Sql("INSERT INTO MED_REFUND_REQUEST VALUES (@p0, @p1, @p2)", reqNo, IpNo, New Date(2024, 3, 5, 9, 5, 0))
        If withItems Then
            ' Each item row holds a serial, a description and two quantities, and each prints in
            ' its own TableData cell.
            Site.Sql("INSERT INTO MED_REFUND_ITEM VALUES (@p0, 1, 'Paracetamol 500mg', 10, 0), (@p0, 2, 'Ceftriaxone 1g', 2, 1)", reqNo)
        End If
        Return Site.GetPage(Client, "Page=MEDICINEREFUNDREPORT&PT_NO=" & PtNo & "&ipno=" & IpNo & "&DoCode=" & DoCode & "&ReqNo=" & reqNo)
    End Function

    <Fact>
    Public Sub MedicineRefundShowsRequestPatientWardAndItems()
        Dim html As String = Refund(True)
        Assert.Contains("<h3>MEDICINE REFUND REQUEST</h3>", html)
        ' The request time prints with seconds.
        Assert.Contains("Request Date</td><td><strong>05/03/2024 09:05:00 AM</strong>", html)
        Assert.Contains("Patient ID</td><td><strong>" & PtNo & "</strong>", html)
        Assert.Contains("<strong>Mr. John Smith</strong>", html)
        Assert.Contains("Admit Date</td><td><strong>05/03/2024 02:05:09 PM</strong>", html)
        ' The ward and bed close the patient table, followed by a line feed.
        Assert.Contains("Ward Name</td> <td><strong>Ward A</strong></td><td bgcolor='#F5F5F5'>Bed</td> <td><strong>12</strong></td></tr> </tbody></table>" & vbLf, html)
        ' Each cell is separated by line feeds, and the quantities are padded with a space on each
        ' side.
        Assert.Contains("<td class='TableData'>1</td>" & vbLf & "<td class='TableData'>" & vbLf & "Paracetamol 500mg" & vbLf & "</td>" & vbLf & "<td class='TableData'> 10 </td>" & vbLf & "<td class='TableData'> 0 </td>", html)
        Assert.Contains("<td class='TableData'>2</td>" & vbLf & "<td class='TableData'>" & vbLf & "Ceftriaxone 1g" & vbLf & "</td>" & vbLf & "<td class='TableData'> 2 </td>" & vbLf & "<td class='TableData'> 1 </td>", html)
        Assert.Contains("<p>Doctor: Dr. Ann Lee MBBS Pathology</p>", html)
    End Sub

    <Fact>
    Public Sub MedicineRefundWithoutItemsShowsNoTables()
        Dim html As String = Refund(False)
        Assert.Contains("<h3>MEDICINE REFUND REQUEST</h3>", html)
        ' A request without items renders neither the patient table nor the item table, and leaves
        ' no bracketed token.
        Assert.DoesNotContain("[tableIPPatientInfo]", html)
        Assert.DoesNotContain("Request No", html)
        Assert.DoesNotContain("Medicine Description", html)
        ' The doctor line is printed even when there are no items.
        Assert.Contains("<p>Doctor: Dr. Ann Lee MBBS Pathology</p>", html)
    End Sub
End Class
