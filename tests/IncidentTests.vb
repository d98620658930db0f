Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Unusual incident, incident report print and root cause analysis, with attachments listed by the
''' document FTP stand-in (started here when it is not running).
''' </summary>
Public Class IncidentTests
    ''' <summary>A placeholder left in the page (the hospital's are filled only when the database has a hospital).</summary>
    Private Const Placeholder As String = "\[(?!Hospital)[A-Za-z_ ]+\]"
    ''' <summary>
    ''' Root climbs four directories above the test binary folder, so the stubs and Documents paths
    ''' resolve against the project tree rather than the build output.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))

    ''' <summary>Starts stubs/ftpserver.py as start.sh does, unless something already answers on its port.</summary>
    Private Shared Sub EnsureFtp()
        ' Up to 21 connection attempts 250 ms apart give the server about five seconds to start
        ' listening; if every attempt fails the loop simply ends and the test goes on without
        ' raising an error here.
        For i As Integer = 0 To 20
            Try
                ' A successful connect means something already listens on port 2121, so the method
                ' returns at once and the client is disposed on the way out.
                Using c As New TcpClient("127.0.0.1", 2121)
                    Return
                End Using
            Catch ex As SocketException
                ' Only the first failed attempt launches the Python script, passing the port, the
                ' Documents folder and the two remaining arguments, so repeated failures never
                ' start a second process.
                If i = 0 Then Process.Start("/usr/bin/python3", String.Join(" ", Path.Combine(Root, "stubs", "ftpserver.py"), "2121", Path.Combine(Root, "Documents"), "docs", "docs"))
                Threading.Thread.Sleep(250)
            End Try
        Next
    End Sub

    ''' <summary>An incident report row with a location; the employee and HOD columns stay empty.</summary>
    Private Shared Function NewIncident(ByVal ptNo As String, ByVal personName As String) As String
        ' The same key serves as the incident serial, the location code (HL_CODE is bound to @p0
        ' too) and the suffix of the incident number, so the report joins to the location row
        ' inserted just below.
        Dim slno As String = Site.NewKey("IR")
        Site.Sql("INSERT INTO HOSPITAL_LOCATION VALUES (@p0, 'Ward A')", slno)
        ' Adverse event 'N' with near miss 'Y' is what the root cause page shows as Near Miss; a
        ' Nothing ptNo or personName binds as a database null, which the empty-caption test relies
        ' on.
        Site.Sql("INSERT INTO INCIDENT_REPORT (IR_SLNO, IRC_INCIDNO, IRD_DATE, HL_CODE, PT_NO, IRC_PERSONDETAILS, IRC_INCIDENTDESC, IRC_REPORTEMPNAME," &
                 " IRC_REPEMPDESIG, IRD_REPORTEDDATE, IRC_ADVERSEEVENT, IRC_NEARMISS) VALUES (@p0, @p1, @p2, @p0, @p3, @p4, 'Patient slipped', 'Nurse A'," &
                 " 'Staff Nurse', @p5, 'N', 'Y')", slno, "INC/" & slno, New Date(2024, 3, 5, 14, 7, 9), ptNo, personName, New Date(2024, 3, 5, 15, 0, 0))
        Return slno
    End Function

    ''' <summary>The filled template, from the print area on.</summary>
    Private Shared Function PrintArea(ByVal page As String) As String
        ' Markup before the PrintAreaDiv element is dropped so assertions see only the filled
        ' template; if the id is absent, IndexOf returns -1 and Substring throws, failing the
        ' test.
        Return page.Substring(page.IndexOf("id=""PrintAreaDiv"""))
    End Function

    <Fact>
    Public Sub UnusualIncidentShowsItsDatesDoctorsAndComments()
        Dim slno As String = Site.NewKey("UI")
        ' Both doctor codes are the key plus a one-letter suffix, and the incident row builds the
        ' same concatenations so the page can resolve each name.
        Site.Sql("INSERT INTO DOCTOR (DO_CODE, DOCNAME) VALUES (@p0 || 'H', 'Dr. House'), (@p0 || 'P', 'Dr. Phy')", slno)
        Site.Sql("INSERT INTO UNUSUAL_INCIDENT (UI_SLNO, UID_DATEOFINCI, UID_DATEOFREPORT, UIC_INCIDESC, UIC_INCIIMMREMACTTAKEN, UIC_HSDOCODE, UIC_PHYDOCODE," &
                 " UIC_SRCAUSEINCI) VALUES (@p0, @p1, @p2, 'Fell <from> bed', 'Lifted back', @p0 || 'H', @p0 || 'P', 'Wet floor')",
                 slno, New Date(2024, 3, 5, 14, 5, 9), New Date(2024, 3, 6, 9, 10, 11))
        Dim page As String = PrintArea(Site.GetPage(Site.SignedIn(), "Page=INCIDENTREPORT&slno=" & slno))
        ' The description's angle brackets must come out HTML-encoded, and each date and time is
        ' expected in its own cell, times in 24-hour form.
        For Each text As String In {"UNUSUAL INCIDENT REPORT", "(As Per  Hospital Records)", "<td>05/03/2024</td>", "<td>14:05:09</td>", "<td>06/03/2024</td>",
                                    "<td>09:10:11</td>", "Fell &lt;from&gt; bed", "Lifted back", "Dr. House", "Dr. Phy", "Wet floor", "$('#divsecClose').hide();"}
            Assert.Contains(text, page)
        Next
        ' Placeholder matches a bracketed token such as [Name] but skips any starting with
        ' Hospital, so every other unfilled template token fails the test.
        Assert.DoesNotMatch(Placeholder, page)
    End Sub

    <Fact>
    Public Sub IncidentPrintShowsTwoCategoriesInTheGrid()
        Dim slno As String = NewIncident("P001", "John Smith")
        Site.Sql("INSERT INTO INCIDENT_MASTER VALUES (@p0 || 'M', 'Medication'), (@p0 || 'F', 'Fall')", slno)
        ' Two details fall under the M category and one under F; the grid should join
        ' same-category descriptions into one comma-terminated cell.
        Site.Sql("INSERT INTO INCIDENT_REPORT_DETAIL (IR_SLNO, IM_CODE, IDC_DESC) VALUES (@p0, @p0 || 'M', 'Wrong dose'), (@p0, @p0 || 'M', 'Wrong time'), (@p0, @p0 || 'F', 'Slip')", slno)
        Dim page As String = PrintArea(Site.GetPage(Site.SignedIn(), "Page=INCIDENTREPORTPRINT&slno=" & slno))
        ' The caption is matched with the page's own spelling "Patinet", and times here are
        ' expected in 12-hour form with AM/PM.
        For Each text As String In {"INC/" & slno, "05/03/2024 02:07:09 PM", "Ward A", "Patinet No:</td><td>P001", "Patient Name:</td><td>John Smith",
                                    "Types of incidents", "Patient slipped", "Nurse A", "Staff Nurse", "05/03/2024 03:00:00 PM", "$('#tdCapCoorection').css('display','none');"}
            Assert.Contains(text, page)
        Next
        ' Checks both content and order: the Medication heading, then a row holding both its
        ' descriptions, then the Fall heading with its single detail after a span marker.
        Assert.Matches("tdHead'>Medication</td>\s*</tr>\s*<tr>\s*<td class='tdcontent'>\*Wrong dose,Wrong time,</td>[\s\S]*tdHead'>Fall</td>[\s\S]*\*</span>Slip</td>", page)
        Assert.DoesNotMatch(Placeholder, page)
    End Sub

    <Fact>
    Public Sub IncidentWithoutPatientOrEmployeeLeavesTheirCaptionsEmpty()
        Dim slno As String = NewIncident(Nothing, Nothing)
        Dim page As String = PrintArea(Site.GetPage(Site.SignedIn(), "Page=INCIDENTREPORTPRINT&slno=" & slno))
        Assert.Contains("INC/" & slno, page)
        For Each text As String In {"Patinet No:", "Patient Name:", "Employee Name:"}
            Assert.DoesNotContain(text, page)
        Next
        ' Exactly three rows of four empty cells are expected in the print area when the patient
        ' and employee values are null.
        Assert.Equal(3, Regex.Matches(page, "<tr><td></td><td></td><td></td><td></td></tr>").Count)
        Assert.Contains("$('#tdclassification').css('display','none');", page)
        Assert.DoesNotMatch(Placeholder, page)
    End Sub

    <Fact>
    Public Sub RootCauseAnalysisListsActionsTeamAndTheAttachmentFromFtp()
        ' The root cause page lists attachments through the FTP server, so it must be running
        ' before the page is requested.
        EnsureFtp()
        Dim slno As String = NewIncident("P001", "John Smith")
        ' Action 1 has a date and flag 'Y' and is expected as Completed; action 2 has flag 'N' and
        ' no date and is expected as Pending.
        Site.Sql("INSERT INTO INCIDENT_PREV_ACTION VALUES (@p0, 1, 'Retrain', 'Nurse head', @p1, NULL, 'Y'), (@p0, 2, 'Audit', 'QA', NULL, NULL, 'N')", slno, New Date(2024, 4, 1))
        Site.Sql("INSERT INTO INCIDENT_RCA_TEAM VALUES (@p0, 1, 'E10', 'Mary', 'QA Lead')", slno)
        Site.Sql("INSERT INTO INCIDENT_MASTER VALUES (@p0 || 'M', 'Medication')", slno)
        ' The null middle description still yields an empty entry, giving "Wrong dose,,Wrong
        ' time," with two adjacent commas.
        Site.Sql("INSERT INTO INCIDENT_REPORT_DETAIL (IR_SLNO, IM_CODE, IDC_DESC) VALUES (@p0, @p0 || 'M', 'Wrong dose'), (@p0, @p0 || 'M', NULL), (@p0, @p0 || 'M', 'Wrong time')", slno)
        ' The FTP server was started on the Documents folder, so a file placed here is expected as
        ' an attachment linked under /Documents/Quality/ plus the key.
        Dim folder As String = Path.Combine(Root, "Documents", "Quality", slno)
        Directory.CreateDirectory(folder)
        ' Only the listing and the link are checked, not the image content, so a tiny file is
        ' enough.
        File.WriteAllBytes(Path.Combine(folder, "scan1.jpg"), {255, 216, 255, 217})
        Dim page As String = PrintArea(Site.GetPage(Site.SignedIn(), "Page=ROUTECAUSE&slno=" & slno))
        For Each text As String In {"INC/" & slno, "<div>Near Miss</div>", "<td>1</td>", "<td>Retrain</td>", "<td>01/04/2024 12:00:00 AM</td>", "<td>Completed</td>",
                                    "<td>2</td>", "<td>Audit</td>", "<td>Pending</td>", "<td>E10</td>", "<td>Mary</td>", "<td>QA Lead</td>",
                                    "<b>Attachments</b>", "<td class='tdcontent'>*Wrong dose,,Wrong time,</td>", "type='image' src='/Documents/Quality/" & slno & "/scan1.jpg'", "$('#divcausehead').css('display','block');",
                                    "$('#tdRCADATE').css('display','none');", "hidediv();"}
            Assert.Contains(text, page)
        Next
        ' Exactly one imgupload element shows the single file is listed once.
        Assert.Equal(1, Regex.Matches(page, "class='imgupload'").Count)
        Assert.DoesNotMatch(Placeholder, page)
    End Sub

    <Fact>
    Public Sub RootCauseAnalysisWithoutAttachmentFolderHidesTheSection()
        EnsureFtp()
        Dim slno As String = NewIncident("P001", "John Smith")
        Dim page As String = PrintArea(Site.GetPage(Site.SignedIn(), "Page=ROUTECAUSE&slno=" & slno))
        Assert.Contains("INC/" & slno, page)
        ' With no folder, actions, team or categories, each of these section captions must be
        ' hidden by the page script.
        For Each id As String In {"tdcapAttachments", "tdcapPreventive", "tdcapRCA", "tdclassification", "tdQAcapRemarks"}
            Assert.Contains("$('#" & id & "').css('display','none');", page)
        Next
        Assert.DoesNotContain("imgupload", page)
        ' The cause heading is shown by script only when there is content, so its absence is
        ' asserted too.
        Assert.DoesNotContain("$('#divcausehead').css('display','block');", page)
        Assert.DoesNotMatch(Placeholder, page)
    End Sub
End Class
