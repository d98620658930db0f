Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Model
Imports Cylaza.Mediware.CAS.Mapper
Imports System.Text
Imports System.DateTime
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Globalization
Imports System.Globalization.DateTimeFormatInfo
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Linq.Enumerable
Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds the intake and output print page for one in-patient and places it in PrintAreaDiv. It
    ''' loads the IntakeOuttakeSlip.html template and fills the header in one of two ways: from the
    ''' hospital and patient details, or, when CallFrom is PNS, by hiding those parts and filling
    ''' the page's own patient labels. It then replaces [Details] with generated HTML. The CallFrom
    ''' value decides which summary is read and what extra markup is built; only PNS gets the
    ''' per-day summary table and the chart panels. The function has no return type and no Return,
    ''' so callers receive Nothing; its result is the page content.
    ''' </summary>
    Private Function LoadIntakeOutTake()
        Dim IntakeOutputDto As New Cylaza.Mediware.CAS.Core.IntakeOutputDto
        Dim IntakeOutputBLL As New Cylaza.Mediware.CAS.Domain.IntakeOutputBLL
        Dim Fn As New GenFunction
        Dim dtIntakeOut As New DataTable
        Dim slipHtml As String = ""
        Dim IntakeOuttakeSlip As FileInfo
        Dim path As String = ""
        Dim myFile As StreamReader
        Dim InOuttakeHtml As New StringBuilder
        InOuttakeHtml.Append("")

        Dim dtInoutEntry As New DataTable
        Dim objPatientBLL As New PatientBLL
        Dim NurseStationDto As New NurseStationDto
        Dim NurseStationBLL As New NurseStationBLL
        Try
            ' The title is set before anything that can fail, so it still shows when the Catch
            ' leaves the print area without content.
            spTitle.InnerText = "Intake Output Details"


            ' The template is read from the html folder under the application root and HTML
            ' decoded once, before any placeholder is filled. Item and doctor names inserted later
            ' are HTML encoded separately.
            path = Server.MapPath("~") & "\html\"
            IntakeOuttakeSlip = New FileInfo(path & "IntakeOuttakeSlip.html")
            myFile = IntakeOuttakeSlip.OpenText()
            slipHtml = Server.HtmlDecode(myFile.ReadToEnd())
            myFile.Close()
            ' The nurse station parameters for the session's OutletCode supply SHOWBLADDERIRRGN.
            ' That flag adds the bladder irrigation cells to the header rows, to every data row
            ' and to the footer colspans. All three places test the same flag, so the columns stay
            ' aligned.
            NurseStationDto = NurseStationBLL.GetNurseParam(Session("OutletCode"))
            ' A missing CallFrom reads as Nothing, and Visual Basic compares Nothing as equal to
            ' an empty string. So it takes this non-PNS branch here, and later the final Else of
            ' the summary selection.
            If Request("CallFrom") <> "PNS" Then
                Fn.HospitalInformation(slipHtml, "")
                PatientDetails(slipHtml)
            Else
                ' For PNS, the template's marker attributes are turned into inline display:none
                ' styles. The hospital block, logo and print date stay in the markup but are not
                ' shown. For example, an element carrying Data-pattbllogo ends up with
                ' style='display:none;'.
                slipHtml = slipHtml.Replace("Data-pattblStyle", "style='display:none;'")
                slipHtml = slipHtml.Replace("[Hospital Name]", "")
                slipHtml = slipHtml.Replace("[HospitalAddress]", String.Empty)
                slipHtml = slipHtml.Replace("*[PatientID]*", String.Empty)
                slipHtml = slipHtml.Replace("Data-pattbllogo", "style='display:none;'")
                slipHtml = slipHtml.Replace("data-printedate", "style='display:none;'")
            End If
            Dim IPConsultDto As New Cylaza.Mediware.CAS.Core.IPConsultDto
            Dim IPConsultbll As New Cylaza.Mediware.CAS.Domain.IPConsultBLL
            Dim doctorDto As New DoctorDto
            Dim doctorbll As New DoctorBLL
            Dim criteria As New Criteria
            IPConsultDto = IPConsultbll.GetIPConsultation(Request("IPNo"), Request("pt_no"), Request("DoCode"), System.DateTime.Now, "", "", Date.MinValue)
            ' Admission rows are read for the IPNo, and only the first row's IPD_DATE is used
            ' further down.
            Dim dtAdmiss As DataTable = IPConsultbll.Get_IPAdmissDetails(Request("IPNo"))
            criteria.Add("DoCode", "=", Request("DoCode"), "")
            ' ElementAtOrDefault(0) gives Nothing when no doctor matches DoCode. The If then falls
            ' back to an empty DoctorDto, so the property reads below do not hit a null reference.
            doctorDto = If(doctorbll.Retrieve(criteria).ElementAtOrDefault(0), New DoctorDto)
            Dim AdmitDate As String
            If Request("CallFrom") <> "PNS" Then
                slipHtml = slipHtml.Replace("[DoctorName]", Server.HtmlEncode(doctorDto.DocName))

                slipHtml = slipHtml.Replace("[DocQualification]", Server.HtmlEncode(doctorDto.DocQualification))
                slipHtml = slipHtml.Replace("[Speciality]", Server.HtmlEncode(doctorDto.Speciality))
                If dtAdmiss IsNot Nothing AndAlso dtAdmiss.Rows.Count > 0 Then
                    ' The admission date is formatted without a culture, so its separators and
                    ' AM/PM marker follow the server's current culture. Without an admission row,
                    ' the [AdmitDate] placeholder is not replaced here.
                    AdmitDate = CDate(dtAdmiss.Rows(0).Item("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
                    slipHtml = slipHtml.Replace("[AdmitDate]", AdmitDate)
                End If

            Else
                slipHtml = slipHtml.Replace("data-pattblStyle", "style='display:none;'")
                ' PNS fills the page's own patient labels instead of the template header. PT_NO is
                ' read through Request, which searches the query string, form, cookies and server
                ' variables in turn.
                dtIntakeOut = objPatientBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
                lblid.InnerText = Request("PT_NO")
                ' Rows(0) expects at least one patient row; with none, the exception goes to the
                ' Catch, which logs it and shows the error message. Dots are stripped from the
                ' title before ". " is added, so a title of "DR." and a name "A B" become "Dr. A
                ' B" after ProperCase.
                lblPatient.InnerText = StrConv(dtIntakeOut.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") + ". " & dtIntakeOut.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)
                lblAge.InnerText = dtIntakeOut.Rows(0).Item("PtAge").ToString()


                lblSex.InnerText = GetGender(dtIntakeOut.Rows(0).Item("PTC_SEX"))
                Fn.RunScript(Me, "$('#divPatientDet').show();", True)
            End If
            ' The patient table read for PNS is emptied here. Every branch below assigns
            ' dtIntakeOut again before it is read.
            dtIntakeOut.Clear()
            ' The summary source depends on CallFrom. PNS and PR read today's summary with False,
            ' InTake reads the day given in Indate with True, and any other value reads today with
            ' True. Only PNS also builds the day-summary table that follows.
            If Request("CallFrom") = "PNS" Then
                ' The fresh DTO holds only INDATE and IPNO at this point. SLNO is set later from
                ' the first summary row, and the same DTO instance feeds the chart queries further
                ' down.
                IntakeOutputDto = New IntakeOutputDto
                IntakeOutputDto.INDATE = System.DateTime.Now.Date
                IntakeOutputDto.IPNO = Request("IPNo")
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, False)

                If Not dtIntakeOut Is Nothing Then
                    If dtIntakeOut.Rows.Count > 0 Then
                        InOuttakeHtml.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder LGShadow W98'>")
                        InOuttakeHtml.AppendLine("<h3 style='text-align: center;'>Intake Output Summary</h3>")
                        InOuttakeHtml.AppendLine("<table id='tbl_InOuthistory' class='TableData CommonTable' style='margin-left: 0px; margin-top: 0px;width: 100%;'>")
                        InOuttakeHtml.AppendLine("<tr>")
                        InOuttakeHtml.AppendLine("<th style='width: 5%'> Sl#</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 16%;display:none;'> Service#</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 16%'> Date</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 5%'> Weight#</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 16%'> Intake</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 16%'> Output</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 10%'> Inf/Trans Qty</th>")
                        InOuttakeHtml.AppendLine("<th style='width: 16%'>  Fluid Balance</th>")
                        InOuttakeHtml.AppendLine("</tr>")
                        ' Both added columns are given no type, so DataColumnCollection.Add
                        ' creates them as String columns. The infusion quantity and balance are
                        ' stored as text and printed as they are.
                        dtIntakeOut.Columns.Add("INFTRANSQTY")
                        dtIntakeOut.Columns.Add("TOTALBALANCE")
                        Dim sln As Integer = 1
                        ' Each summary day becomes one table row, numbered from 1 by sln rather
                        ' than by the stored SLNO. SLNO goes only into a hidden cell and the
                        ' data-dsslno attribute.
                        For Each drInout As DataRow In dtIntakeOut.Rows
                            Dim INFTRANSQTY As Double = 0
                            If Not IsDBNull(drInout("INDATE")) Then
                                Dim dtInDate As DateTime
                                Dim dtFrom As DateTime
                                Dim dateenddt As DateTime
                                Dim dateToNext As DateTime
                                Dim dateenddtnext As String
                                Dim datestartdt As String
                                ' A day's infusion window runs from 06:00:00 AM on INDATE to
                                ' 05:59:00 AM on the next day. For INDATE D the range is D
                                ' 06:00:00 AM to D+1 05:59:00 AM. The start string is built from
                                ' INDATE's own text, while the end string is rebuilt from the
                                ' parsed date plus one day.
                                datestartdt = drInout("INDATE") & " 06:00:00 AM"
                                Fn.ConvertToDate(drInout("INDATE"), dtInDate, "dd/MM/yyyy")
                                dateToNext = dtInDate.AddDays(1)
                                dateenddtnext = dateToNext.ToString("dd/MM/yyyy") & " 05:59:00 AM"
                                Fn.ConvertToDate(datestartdt, dtFrom, "dd/MM/yyyy hh:mm:ss tt")
                                Fn.ConvertToDate(dateenddtnext, dateenddt, "dd/MM/yyyy hh:mm:ss tt")

                                ' Here IpNo is read from the query string only, and if it is
                                ' absent, Trim raises and the whole page goes to the Catch. Query
                                ' string keys ignore case, so IPNo in the URL also matches.
                                INFTRANSQTY = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), dtFrom, dateenddt, False)

                                drInout("INFTRANSQTY") = INFTRANSQTY
                                ' TOTALBALANCE is a straight copy of BALANCE. The infusion
                                ' quantity sits in its own column and is not added into the
                                ' balance.
                                drInout("TOTALBALANCE") = drInout("BALANCE")
                            Else
                                ' A row without INDATE gets no infusion lookup and shows 0 in that
                                ' column.
                                drInout("INFTRANSQTY") = 0
                                drInout("TOTALBALANCE") = drInout("BALANCE")
                            End If

                            ' The data attributes carry the row's stored serial number and date
                            ' for client script, alongside the tooltip inviting a click.
                            InOuttakeHtml.AppendLine("<tr data-dsslno='" & drInout("SLNO") & "' data-dsdate='" & drInout("INDATE") & "' title='Click the row for viewing details'>")
                            InOuttakeHtml.AppendLine("<td>" & sln & "</td>")
                            InOuttakeHtml.AppendLine("<td style='display:none;'>" & drInout("SLNO") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("INDATE") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("WEIGHT") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("INTAKE_SUM") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("OUTPUT_SUM") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("INFTRANSQTY") & "</td>")
                            InOuttakeHtml.AppendLine("<td>" & drInout("TOTALBALANCE") & "</td>")

                            InOuttakeHtml.AppendLine("</tr>")
                            sln = sln + 1
                        Next
                        InOuttakeHtml.AppendLine("</table>")
                        InOuttakeHtml.AppendLine("</div>")
                    End If
                End If
                ' This div is left open for the detail table built below and closed after it. As a
                ' result, the PNS summary and the detail table sit in separate panels.
                InOuttakeHtml.AppendLine("<div id='divdetail' class='TSDashBoard SixtyPerW LGBorder LGShadow W98'>")

            ElseIf Request("CallFrom") = "PR" Then
                IntakeOutputDto.IPNO = Request("IPNo")
                IntakeOutputDto.INDATE = System.DateTime.Now.Date
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, False)
            ElseIf Request("CallFrom") = "InTake" Then
                IntakeOutputDto.IPNO = Request("IPNo")
                If Request("Indate") <> "" Then
                    Fn.ConvertToDate(Request("Indate"), IntakeOutputDto.INDATE, "dd/MM/yyyy")
                End If
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, True)
            Else
                IntakeOutputDto.IPNO = Request("IPNo")
                IntakeOutputDto.INDATE = System.DateTime.Now.Date
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, True)

            End If
            ' With zero rows, only a "No details found" row is written, and the shared closing
            ' tags after the branch close its table. A Nothing table writes neither branch.
            If dtIntakeOut IsNot Nothing AndAlso dtIntakeOut.Rows.Count = 0 Then
                InOuttakeHtml.AppendLine("<table class='TableData CommonTable' style='width:100%;'>")
                InOuttakeHtml.AppendLine("<tr>")
                InOuttakeHtml.AppendLine("<td>No details found</td>")
                InOuttakeHtml.AppendLine("</tr>")
            ElseIf dtIntakeOut IsNot Nothing AndAlso dtIntakeOut.Rows.Count > 0 Then
                If Request("CallFrom") = "PNS" Then
                    ' For PNS, the heading shows the date of the first summary row. That same
                    ' row's SLNO selects the entries listed below it.
                    InOuttakeHtml.AppendLine("<h3 style='text-align: center;'>Intake Output Details on " & dtIntakeOut.Rows(0).Item("INDATE") & "</h3>")
                End If
                InOuttakeHtml.AppendLine("<table class='TableData CommonTable' style='width:100%;'>")
                InOuttakeHtml.AppendLine("<tr style='cursor: none;'>")
                InOuttakeHtml.AppendLine("<th rowspan='3' style='text-align: center; width: 1%;'>Sl#</th>")
                InOuttakeHtml.AppendLine("<th rowspan='3' style='text-align: center; width: 8%;'>DATE TIME &nbsp</th>")
                ' The INTAKE heading spans oral, parenteral and other at two cells each plus one
                ' total, which makes 7, or 9 with the two bladder cells. OUTPUT spans NGT 1, drain
                ' 4, urine 1, other 2 and total 1, which makes 9, or 11 with bladder. Adding Sl#,
                ' date and balance, the table is 19 or 23 columns wide.
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th colspan='9' style='text-align: center; width: 25%;' class='thIntakeHead'>INTAKE</th>")
                Else
                    InOuttakeHtml.AppendLine("<th colspan='7' style='text-align: center; width: 25%;' class='thIntakeHead'>INTAKE</th>")
                End If
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th colspan='11' style='text-align: center; width: 25%;' class='thOuttakeHead'>OUTPUT</th>")
                Else
                    InOuttakeHtml.AppendLine("<th colspan='9' style='text-align: center; width: 25%;' class='thOuttakeHead'>OUTPUT</th>")
                End If
                InOuttakeHtml.AppendLine("<th  style='text-align: center; width: 5%;' rowspan='3'>BALANCE</th>")
                InOuttakeHtml.AppendLine("</tr>")
                InOuttakeHtml.AppendLine("<tr style='cursor: none;'>")
                InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>ORAL</th>")
                InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>PARENTERAL</th>")
                InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>OTHER</th>")
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>Bladder Irrgn(ml)</th>")
                End If
                InOuttakeHtml.AppendLine("<th style='text-align: center; width: 5%;'>InTake</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center; width: 2%;'>NGT</th>")
                InOuttakeHtml.AppendLine("<th colspan='4' style='text-align: center; width: 20%;'>DRAIN</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center; width: 2%;'>URINE</th>")
                InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>OTHER</th>")
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th colspan='2' style='text-align: center; width: 10%;'>Bladder Irrgn(ml)</th>")
                End If
                InOuttakeHtml.AppendLine("<th style='text-align: center; width: 5%;'>Output</th>")
                InOuttakeHtml.AppendLine("</tr>")
                ' The third header row names the leaf cells in the order the data rows write them:
                ' the item and ml pairs, the intake total, then the output cells ending with the
                ' output total.
                InOuttakeHtml.AppendLine("<tr style='cursor: none;'>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                    InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                End If
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>Total</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>1</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>2</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>3</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>4</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                If NurseStationDto.SHOWBLADDERIRRGN = True Then
                    InOuttakeHtml.AppendLine("<th  style='text-align: center'>Item</th>")
                    InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>ml</th>")
                End If
                InOuttakeHtml.AppendLine("<th  style='text-align: center;width: 3%;'>Total</th>")

                InOuttakeHtml.AppendLine("</tr>")

                ' Only the first summary row's SLNO is used, so the detail table lists the entries
                ' of that single summary record.
                IntakeOutputDto.SLNO = dtIntakeOut.Rows(0).Item("SLNO")
                If Request("CallFrom") <> "" Then
                    If Request("CallFrom") = "PR" Then
                        ' Entries are sorted newest first by IntakeTime. The Length check comes
                        ' first because CopyToDataTable throws when it is given no rows. If
                        ' nothing matches, dtInoutEntry stays the empty table created at the
                        ' start. PR passes True to the entry query; every other caller passes
                        ' False.
                        If IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, True).Select("", "IntakeTime desc").Length > 0 Then
                            dtInoutEntry = IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, True).Select("", "IntakeTime desc").CopyToDataTable()
                        End If
                    Else
                        If IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").Length > 0 Then
                            dtInoutEntry = IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").CopyToDataTable()
                        End If
                    End If
                Else
                    If IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").Length > 0 Then
                        dtInoutEntry = IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").CopyToDataTable()
                    End If
                End If
                ' The close section is hidden when the entry table and the summary both have fewer
                ' than 8 rows. Neither table can be Nothing here, so And evaluating both sides
                ' does no harm.
                If dtInoutEntry.Rows.Count < 8 And dtIntakeOut.Rows.Count < 8 Then
                    Fn.RunScript(Me, "$('#divsecClose').hide();", True)
                End If

                ''' LOAD INTAKEOUTTAKE ENTRY BY DATE
                If dtInoutEntry IsNot Nothing AndAlso dtInoutEntry.Rows.Count > 0 Then
                    ''' Intake Output Details shown here
                    Dim TotOutTakeBalance As Double = 0
                    ' Each entry becomes one row whose cells follow the three header rows. The
                    ' per-row sums are declared inside the loop and start at zero for every entry;
                    ' only TotOutTakeBalance carries over from row to row.
                    For PtIndex As Integer = 0 To dtInoutEntry.Rows.Count - 1

                        Dim intakeItemOr As Double = 0
                        Dim intakeItemPar As Double = 0
                        Dim intakeItemOth As Double = 0
                        Dim outNgt As Double = 0
                        Dim outDrain As Double = 0
                        Dim outUrine As Double = 0
                        Dim outAddlVal As Double = 0
                        Dim subTotIn As Double = 0
                        Dim rowBalance As Double = 0
                        Dim bladderValueIn As Double = 0
                        Dim bladderValueOut As Double = 0
                        Dim subTotOut As Double = 0
                        InOuttakeHtml.AppendLine("<tr style='cursor: none;'>")
                        InOuttakeHtml.AppendLine("<td >" & PtIndex + 1 & "</td>")

                        InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" & dtInoutEntry.Rows(PtIndex).Item("INTIME") & "</td>")
                        Dim orItmVal As String = ""
                        Dim orValue As String = ""
                        ' GetInOutItem turns an item code into its display name. A null code, or a
                        ' code with no match, leaves the cell empty. Names are HTML encoded, while
                        ' the ml values are written as they come.
                        If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("ITEM_OR")) Then
                            Dim orItm As DataTable = IntakeOutputBLL.GetInOutItem("", "", "FIRSTIN", "1", dtInoutEntry.Rows(PtIndex).Item("ITEM_OR").ToString(), "")
                            orItmVal = If(orItm.Rows.Count > 0, orItm.Rows(0).Item("ITEM"), "")
                        Else
                            orItmVal = ""
                        End If
                        orValue = dtInoutEntry.Rows(PtIndex).Item("VALUE_ORA")
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" + Server.HtmlEncode(orItmVal) + "</td>")
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" + orValue + "</td>")
                        intakeItemOr += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("VALUE_ORA"))
                        Dim parItmVal As String = ""
                        Dim parValue As String = ""
                        If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("ITEM_PAR")) Then
                            Dim parItm As DataTable = IntakeOutputBLL.GetInOutItem("", "", "SECONDIN", "1", dtInoutEntry.Rows(PtIndex).Item("ITEM_PAR").ToString(), "")
                            parItmVal = If(parItm.Rows.Count > 0, parItm.Rows(0).Item("ITEM"), "")
                        Else
                            parItmVal = ""
                        End If
                        parValue = dtInoutEntry.Rows(PtIndex).Item("VALUE_PAR")
                        InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" + Server.HtmlEncode(parItmVal) + "</td>")
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" + parValue + "</td>")
                        intakeItemPar += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("VALUE_PAR"))
                        Dim othItmVal As String = ""
                        Dim othValue As String = ""
                        If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("ITEM_OTH")) Then
                            Dim othItm As DataTable = IntakeOutputBLL.GetInOutItem("", "", "THIRDIN", "1", dtInoutEntry.Rows(PtIndex).Item("ITEM_OTH").ToString(), "")
                            othItmVal = If(othItm.Rows.Count > 0, othItm.Rows(0).Item("ITEM"), "")
                        Else
                            othItmVal = ""
                        End If
                        othValue = dtInoutEntry.Rows(PtIndex).Item("VALUE_OTH")
                        InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" + Server.HtmlEncode(othItmVal) + "</td>")
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" + othValue + "</td>")
                        intakeItemOth += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("VALUE_OTH"))
                        ' The bladder pair is written only when the flag is on, matching the two
                        ' extra header cells. When the flag is off, bladderValueIn stays 0 and
                        ' drops out of the subtotal.
                        If NurseStationDto.SHOWBLADDERIRRGN = True Then
                            Dim iBladderitem As String = ""
                            Dim iBladderInval As Double = 0
                            If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("BLADDERINITEM")) Then
                                Dim iBladderItm As DataTable = IntakeOutputBLL.GetInOutItem("", "", "FIRSTIN", "1", dtInoutEntry.Rows(PtIndex).Item("BLADDERINITEM").ToString(), "")
                                iBladderitem = If(iBladderItm.Rows.Count > 0, iBladderItm.Rows(0).Item("ITEM"), "")
                            Else
                                iBladderitem = ""
                            End If
                            iBladderInval = dtInoutEntry.Rows(PtIndex).Item("IN_BLADDERVALUE")
                            InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" + Server.HtmlEncode(iBladderitem) + "</td>")
                            InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & iBladderInval & "</td>")

                            bladderValueIn += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("IN_BLADDERVALUE"))
                        End If
                        ' This is the row's intake subtotal. With oral 200, parenteral 500, other
                        ' 100 and bladder off, the cell shows 800.
                        subTotIn = intakeItemOr + intakeItemPar + intakeItemOth + bladderValueIn
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & subTotIn & "</td>")
                        ' The NGT cell shows NGTOUT only, while outNgt adds both NGTOUT and
                        ' OUT_NGT, so the row balance counts both columns.
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("NGTOUT") & "</td>")
                        outNgt += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("NGTOUT"))
                        outNgt += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_NGT"))
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN1") & "</td>")
                        outDrain += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN1"))
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN2") & "</td>")
                        outDrain += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN2"))
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN3") & "</td>")
                        outDrain += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN3"))
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN4") & "</td>")
                        outDrain += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_DRAIN4"))
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & dtInoutEntry.Rows(PtIndex).Item("OUT_URINE") & "</td>")
                        outUrine += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_URINE"))

                        Dim othOutItmVal As String = ""
                        Dim othOutValue As String = ""
                        Dim addlItm As New DataTable
                        ' A null other-output code, or one with no matching item, gives an empty
                        ' item cell.
                        If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("OUT_OTHITEM")) Then
                            addlItm = IntakeOutputBLL.GetInOutItem("", "", "FOURTHOUT", "1", dtInoutEntry.Rows(PtIndex).Item("OUT_OTHITEM"), "")
                            If addlItm.Rows.Count > 0 Then
                                othOutItmVal = addlItm.Rows(0).Item("ITEM")
                            Else
                                othOutItmVal = ""
                            End If
                        Else
                            othOutItmVal = ""
                        End If
                        othOutValue = dtInoutEntry.Rows(PtIndex).Item("OUT_OTHVALUE")
                        Dim oRemarks As String = "'"
                        If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("IOC_REMARKS")) Then
                            oRemarks = dtInoutEntry.Rows(PtIndex).Item("IOC_REMARKS")
                        Else
                            oRemarks = ""
                        End If
                        InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" + Server.HtmlEncode(othOutItmVal) + "</td>")
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" + othOutValue + "</td>")

                        If NurseStationDto.SHOWBLADDERIRRGN = True Then
                            Dim OBladderitem As String = ""
                            Dim OBladderoutval As Double = 0
                            If Not IsDBNull(dtInoutEntry.Rows(PtIndex).Item("BLADDEROUTITEM")) Then
                                Dim oBladderItm As DataTable = IntakeOutputBLL.GetInOutItem("", "", "FIRSTOUT", "1", dtInoutEntry.Rows(PtIndex).Item("BLADDEROUTITEM").ToString(), "")
                                OBladderitem = If(oBladderItm.Rows.Count > 0, oBladderItm.Rows(0).Item("ITEM"), "")
                            Else
                                OBladderitem = ""
                            End If
                            OBladderoutval = dtInoutEntry.Rows(PtIndex).Item("OUT_BLADDERVALUE")
                            InOuttakeHtml.AppendLine("<td style='padding-left: 5px;'>" + Server.HtmlEncode(OBladderitem) + "</td>")
                            InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & OBladderoutval & "</td>")

                            bladderValueOut += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_BLADDERVALUE"))
                        End If
                        ' outAddlVal is only added after this line, so the output subtotal uses
                        ' othOutValue directly. Visual Basic converts that string to a number for
                        ' the addition.
                        subTotOut = outNgt + outDrain + outUrine + othOutValue + bladderValueOut

                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & subTotOut & "</td>")

                        outAddlVal += Convert.ToDouble(dtInoutEntry.Rows(PtIndex).Item("OUT_OTHVALUE"))
                        ' The row balance is intake minus output. Continuing the example: NGTOUT
                        ' 50, OUT_NGT 0, drains 20, 0, 0 and 0, urine 300 and other 30 give an
                        ' output of 400. The balance is then 800 − 400 = 400.
                        rowBalance = intakeItemOr + intakeItemPar + intakeItemOth + bladderValueIn - (outNgt + outDrain + outUrine + outAddlVal + bladderValueOut)
                        InOuttakeHtml.AppendLine("<td style='text-align: right;'>" & rowBalance & "</td>")
                        InOuttakeHtml.AppendLine("</tr>")
                        ' The running total of row balances feeds the first footer row. Added to
                        ' the infusion total, it also feeds the hidden total row.
                        TotOutTakeBalance += rowBalance
                    Next

                    ' The label colspan of 18 or 22 plus the value cell gives the same 19 or 23
                    ' columns as the header.
                    InOuttakeHtml.AppendLine("<tr>")
                    If NurseStationDto.SHOWBLADDERIRRGN = True Then
                        InOuttakeHtml.AppendLine("<td colspan='22' style='text-align: right;font-weight: bold;'>Total Intake Output Balance</td>")
                    Else
                        InOuttakeHtml.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;'>Total Intake Output Balance</td>")
                    End If

                    InOuttakeHtml.AppendLine("<td style='text-align: right;font-weight: bold;'>" & TotOutTakeBalance & "</td>")
                    InOuttakeHtml.AppendLine("</tr>")
                    ' The infusion total uses a 24-hour window that starts at 06:00 AM. curdate is
                    ' the current time written out and parsed back with the same pattern, then
                    ' compared against today 06:00 and tomorrow 06:00.
                    Dim curdate As String = Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                    Dim nxtdate As DateTime
                    Dim nxtdateEndTime As String
                    Dim dayStartTime As String
                    Dim curDatetime, curDatetimeEnd As DateTime

                    nxtdate = Now.AddDays(1)
                    nxtdateEndTime = nxtdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    dayStartTime = Now().ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                    Fn.ConvertToDate(nxtdateEndTime, curDatetimeEnd, "dd/MM/yyyy hh:mm:ss tt")
                    Fn.ConvertToDate(dayStartTime, curDatetime, "dd/MM/yyyy hh:mm:ss tt")
                    Fn.ConvertToDate(curdate, nxtdate, "dd/MM/yyyy hh:mm:ss tt")

                    ' This picks the window that contains the current time. At 14:00 the window is
                    ' today 06:00 AM to tomorrow 06:00 AM. At 03:00 the current time is before
                    ' today's 06:00, so the Else uses yesterday 06:00 AM to today 06:00 AM.
                    If curDatetime <= nxtdate And nxtdate < curDatetimeEnd Then
                        nxtdate = Date.Now
                        dayStartTime = nxtdate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                        Fn.ConvertToDate(dayStartTime, curDatetime, "dd/MM/yyyy hh:mm:ss tt")
                        nxtdate = Date.Now.AddDays(1)
                        nxtdateEndTime = nxtdate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                        Fn.ConvertToDate(nxtdateEndTime, curDatetimeEnd, "dd/MM/yyyy hh:mm:ss tt")
                    Else
                        nxtdate = Date.Now.AddDays(-1)
                        dayStartTime = nxtdate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                        Fn.ConvertToDate(dayStartTime, curDatetime, "dd/MM/yyyy hh:mm:ss tt")
                        nxtdate = Date.Now
                        nxtdateEndTime = nxtdate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                        Fn.ConvertToDate(nxtdateEndTime, curDatetimeEnd, "dd/MM/yyyy hh:mm:ss tt")
                    End If

                    ' The window just chosen is used for PR (with True), for any CallFrom value
                    ' not listed, and when CallFrom is empty. PNS and InTake replace it with the
                    ' 06:00-to-06:00 window of the day shown.
                    Dim TotInfQty As Double = 0
                    If Request("CallFrom") <> "" Then
                        If Request("CallFrom") = "PR" Then
                            TotInfQty = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), curDatetime, curDatetimeEnd, True)
                        ElseIf Request("CallFrom") = "PNS" Then
                            ' For PNS, the window follows the first summary row's INDATE, which is
                            ' the day named in the heading.
                            dayStartTime = dtIntakeOut.Rows(0).Item("INDATE") & " 06:00:00 AM"
                            Fn.ConvertToDate(dayStartTime, curDatetime, "dd/MM/yyyy hh:mm:ss tt")
                            nxtdate = curDatetime.AddDays(1)
                            nxtdateEndTime = nxtdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                            Fn.ConvertToDate(nxtdateEndTime, curDatetimeEnd, "dd/MM/yyyy hh:mm:ss tt")
                            TotInfQty = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), curDatetime, curDatetimeEnd, False)
                        ElseIf Request("CallFrom") = "InTake" Then
                            ' InTake parses Indate with the same pattern used for its summary
                            ' query, so the window covers the day shown in the table.
                            If Request("Indate") <> "" Then
                                Fn.ConvertToDate(Request("Indate"), IntakeOutputDto.INDATE, "dd/MM/yyyy")
                            End If
                            dayStartTime = IntakeOutputDto.INDATE.ToString("dd/MM/yyyy") & " 06:00:00 AM"
                            Fn.ConvertToDate(dayStartTime, curDatetime, "dd/MM/yyyy hh:mm:ss tt")
                            nxtdate = curDatetime.AddDays(1)
                            nxtdateEndTime = nxtdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00:00 AM"
                            Fn.ConvertToDate(nxtdateEndTime, curDatetimeEnd, "dd/MM/yyyy hh:mm:ss tt")
                            TotInfQty = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), curDatetime, curDatetimeEnd, False)
                        Else
                            TotInfQty = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), curDatetime, curDatetimeEnd, False)
                        End If
                    Else
                        TotInfQty = IntakeOutputBLL.GetTotalInfusionTransQty(Request.QueryString("IpNo").Trim(), curDatetime, curDatetimeEnd, False)
                    End If
                    InOuttakeHtml.AppendLine("<tr>")
                    If NurseStationDto.SHOWBLADDERIRRGN = True Then
                        InOuttakeHtml.AppendLine("<td colspan='22' style='text-align: right;font-weight: bold;'>Total Infusion/Transfusion</td>")
                    Else
                        InOuttakeHtml.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;'>Total Infusion/Transfusion</td>")
                    End If
                    InOuttakeHtml.AppendLine("<td style='text-align: right;font-weight: bold;'>" & TotInfQty & "</td>")
                    InOuttakeHtml.AppendLine("</tr>")
                    ' This row is hidden. It holds the balance total plus the infusion total.
                    InOuttakeHtml.AppendLine("<tr style='display:none;'>")
                    InOuttakeHtml.AppendLine("<td colspan='18' style='text-align: right;font-weight: bold;'>Total Balance</td>")
                    InOuttakeHtml.AppendLine("<td style='text-align: right;font-weight: bold;'>" & TotOutTakeBalance + TotInfQty & "</td>")
                    InOuttakeHtml.AppendLine("</tr>")
                End If
            End If
            InOuttakeHtml.AppendLine("</table>")
            InOuttakeHtml.AppendLine("</div>")
            ' Only PNS builds the chart panels. Each chart is written as XML text into the page
            ' and also passed, with the id of its target div, to one of the chart helpers.
            If Request("CallFrom") = "PNS" Then
                IntakeOutputDto.IPNO = Request("IPNo")
                InOuttakeHtml.AppendLine("<div id='divInOutSmChart' class='TSDashBoard SixtyPerW LGBorder LGShadow W98' >")
                ' The View today(s), View Summary and View Details tabs sit above the chart
                ' containers built below.
                InOuttakeHtml.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder LGShadow W98 divSelectable'><div id='days' class='DivViewAllDays OneDays divSelectable' style='margin-left: 10px;'>View today(s)</div>")
                InOuttakeHtml.AppendLine("<div id='Summarydays' class='DivViewDetailsAllDays AllDays divSelectable' style='margin-left: 115px;'>View Summary </div>")
                InOuttakeHtml.AppendLine("<div id='Detailsdays' class='DivViewDetailsAllDays detailsDays divSelectable' style='margin-left: 226px;'>View Details </div></div>")

                InOuttakeHtml.AppendLine("<h4 style=''><img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'> ")
                InOuttakeHtml.AppendLine("<input type='button' id='BtnShow' style='visibility: hidden' class='NewButton'/></h4>")

                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divDtChartContainer' style='width:80%; padding-top: 16px; padding-left:100px'>")
                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divDtChart' style='width:90%; margin-top: 10px;'>")
                InOuttakeHtml.AppendLine("</div>")
                ''' INTAKE OUTPUT DETAILS CHART
                Dim strXML As String = ""
                Dim IntakeChart As String = ""
                Dim OuttakeChart As String = ""
                Dim FN1 As New GenFunction
                Dim dtChart As DataTable = Nothing
                Dim count As Integer = 1
                Dim subCaption As String = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "
                Dim dtInoutEntryChart As New DataTable
                ' The chart query reuses the same DTO, whose INDATE is still today's date from the
                ' PNS branch, this time with the True flag. The first returned row's SLNO chooses
                ' the entries.
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, True)
                If dtIntakeOut IsNot Nothing AndAlso dtIntakeOut.Rows.Count > 0 Then
                    IntakeOutputDto.SLNO = dtIntakeOut.Rows(0).Item("SLNO")
                    If IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").Length > 0 Then
                        dtInoutEntryChart = IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").CopyToDataTable()
                    End If
                    '''  BIND TO CHART  '''
                    If dtInoutEntryChart.Rows.Count > 0 Then

                        ' The chart XML holds a categories list of time labels, followed by an
                        ' INTAKE and an OUTPUT dataset with one set per category. Labels and
                        ' values are appended in the same loop so they stay aligned.
                        strXML = "<graph caption='' subcaption='Intake Output Details Chart' " + _
                   " xAxisName='Date' yAxisName='Values' showNames='1' showValues='1' decimalPrecision='0' formatNumberScale='0'  " + subCaption + " >"

                        IntakeChart = "<dataset seriesName='INTAKE' color='66FF33'>"

                        OuttakeChart = "<dataset seriesName='OUTPUT' color='CC0000'>"

                        strXML += "<categories>"
                        dtChart = dtInoutEntryChart.Select("", "IntakeTime desc").CopyToDataTable()
                        count = 1
                        Dim itotal As Integer = 0
                        Dim ototal As Integer = 0
                        ' Entries are read oldest first by INSLNO and cut off after five, so this
                        ' chart shows the earliest five entries of the day.
                        For Each dr As DataRow In dtChart.Select("", "INSLNO asc")
                            If count <= 5 Then
                                strXML += "<category Label='" + FN1.GetDateString(dr("IntakeTime"), "dd/MM/yy hh:mm tt") + "'/>"

                                ' Chart totals are held in Integer variables, so fractional values
                                ' are rounded. Intake counts oral, parenteral and other. Output
                                ' counts urine, the four drains, OUT_NGT and the other value,
                                ' without the bladder columns or NGTOUT.
                                itotal = dr("VALUE_ORA") + dr("VALUE_PAR") + dr("VALUE_OTH")
                                ototal = dr("OUT_URINE") + dr("OUT_DRAIN1") + dr("OUT_DRAIN2") + dr("OUT_DRAIN3") + dr("OUT_DRAIN4") + dr("OUT_NGT") + dr("OUT_OTHVALUE")


                                IntakeChart += "<set value='" & itotal & "' /> "
                                OuttakeChart += "<set value='" & ototal & "' /> "
                                count = count + 1
                            Else
                                Exit For
                            End If
                        Next
                        strXML += "</categories>"

                        IntakeChart += "</dataset>"

                        OuttakeChart += "</dataset>"
                        strXML += IntakeChart + OuttakeChart + "</graph>"
                        InOuttakeHtml.AppendLine(strXML)
                    End If
                    InOuttakeHtml.AppendLine(GetChartAll("MSline", "100%", "250px", "divDtChart", strXML))
                    If dtChart IsNot Nothing AndAlso dtChart.Rows.Count > 0 Then
                        ' ShowAll is made visible only when there are more than five entries, that
                        ' is when the chart above left some out. Otherwise the button is still
                        ' written but hidden.
                        If dtChart.Select("", "IntakeTime desc").Count() > 5 Then
                            InOuttakeHtml.AppendLine("<div class='NewButton divDtExtChart' style='width: 8%;float: right;margin-top: -17%;margin-right: 2%;border: 0;text-align: center;'>ShowAll <img src='../Img/Next.png'/> </div>")
                        Else
                            InOuttakeHtml.AppendLine("<div class='NewButton divDtExtChart' style='visibility: hidden;'>ShowAll <img src='../Img/Next.png'/> </div>")
                        End If
                    Else
                        InOuttakeHtml.AppendLine("<div class='NewButton divDtExtChart' style='visibility: hidden;'>ShowAll <img src='../Img/Next.png'/> </div>")
                    End If

                    InOuttakeHtml.AppendLine("</div>")

                    InOuttakeHtml.AppendLine("<div class='DashContent' ID='divDtExtndChartContainer' style='width:80%; padding-top: 16px; padding-left:100px'>")
                    InOuttakeHtml.AppendLine("<div class='DashContent' ID='divDtExtndChart' style='width:100%; margin-top: 10px;'>")
                    InOuttakeHtml.AppendLine("</div>")
                    strXML = ""
                    IntakeChart = ""
                    OuttakeChart = ""
                    subCaption = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "
                    ' The extended detail chart repeats the same two series for every entry, with
                    ' no five-entry cut, and targets divDtExtndChart.
                    If dtInoutEntryChart.Rows.Count > 0 Then
                        strXML = "<graph caption='' subcaption='Intake Output Details Chart' " + _
                   " xAxisName='Date' yAxisName='Values' showNames='1' showValues='1' decimalPrecision='0' formatNumberScale='0'  " + subCaption + " >"

                        IntakeChart = "<dataset seriesName='INTAKE' color='66FF33'>"

                        OuttakeChart = "<dataset seriesName='OUTPUT' color='CC0000'>"

                        strXML += "<categories>"
                        dtChart = dtInoutEntryChart.Select("", "IntakeTime desc").CopyToDataTable()
                        For Each dr As DataRow In dtChart.Select("", "INSLNO asc")
                            strXML += "<category Label='" + FN1.GetDateString(dr("IntakeTime"), "dd/MM/yy hh:mm tt") + "'/>"

                            Dim itotalall As Integer = 0
                            Dim ototalall As Integer = 0

                            itotalall = dr("VALUE_ORA") + dr("VALUE_PAR") + dr("VALUE_OTH")
                            ototalall = dr("OUT_URINE") + dr("OUT_DRAIN1") + dr("OUT_DRAIN2") + dr("OUT_DRAIN3") + dr("OUT_DRAIN4") + dr("OUT_NGT") + dr("OUT_OTHVALUE")


                            IntakeChart += "<set value='" & itotalall & "' /> "
                            OuttakeChart += "<set value='" & ototalall & "' /> "
                        Next
                        strXML += "</categories>"

                        IntakeChart += "</dataset>"

                        OuttakeChart += "</dataset>"
                        strXML += IntakeChart + OuttakeChart + "</graph>"
                        InOuttakeHtml.AppendLine(strXML)
                    End If
                    InOuttakeHtml.AppendLine(GetChartExtndAll("MSline", "100%", "250px", "divDtExtndChart", strXML))
                Else
                    Fn.RunScript(Me, "$('#divExtChart').hide();", True)
                    Fn.RunScript(Me, "$('#divDtExtChart').hide();", True)
                    InOuttakeHtml.AppendLine(GetChartAll("MSline", "100%", "250px", "divDtChart", strXML))
                End If
                InOuttakeHtml.AppendLine("</div>")
                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divAllDtChartContainer' style='width:80%; padding-top: 16px; padding-left:100px'>")
                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divAllDtChart' style='width:100%; margin-top: 10px;'>")
                InOuttakeHtml.AppendLine("</div>")
                strXML = ""
                IntakeChart = ""
                OuttakeChart = ""
                subCaption = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "
                ' Summary days where both sums are zero are skipped. Up to five remaining days are
                ' taken in ROWSLNO order, and every entry of each day becomes a category, so this
                ' chart can hold more than five points.
                dtIntakeOut = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, False)
                If dtIntakeOut.Rows.Count > 0 AndAlso dtIntakeOut.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").Length > 0 Then
                    count = 1

                    strXML = "<graph caption='' subcaption='Intake Output Details Chart' " + _
               " xAxisName='Date' yAxisName='Values' showNames='1' showValues='1' decimalPrecision='0' formatNumberScale='0'  " + subCaption + " >"

                    IntakeChart = "<dataset seriesName='INTAKE' color='66FF33'>"

                    OuttakeChart = "<dataset seriesName='OUTPUT' color='CC0000'>"

                    strXML += "<categories>"

                    For Each dr As DataRow In dtIntakeOut.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "ROWSLNO asc")
                        If count <= 5 Then
                            ' SLNO is switched to each summary day before that day's entries are
                            ' fetched.
                            IntakeOutputDto.SLNO = dr("SLNO")
                            If IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").Length > 0 Then
                                dtInoutEntryChart = IntakeOutputBLL.GetInoutEntryDetails(IntakeOutputDto, False).Select("", "IntakeTime desc").CopyToDataTable()
                            End If
                            '''  BIND TO CHART  '''
                            If dtInoutEntryChart.Rows.Count > 0 Then
                                dtChart = dtInoutEntryChart.Select("", "IntakeTime desc").CopyToDataTable()
                                Dim itotal As Integer = 0
                                Dim ototal As Integer = 0
                                For Each drChart As DataRow In dtChart.Select("", "INSLNO asc")
                                    strXML += "<category Label='" + FN1.GetDateString(drChart("IntakeTime"), "dd/MM/yy hh:mm tt") + "'/>"

                                    itotal = drChart("VALUE_ORA") + drChart("VALUE_PAR") + drChart("VALUE_OTH")
                                    ototal = drChart("OUT_URINE") + drChart("OUT_DRAIN1") + drChart("OUT_DRAIN2") + drChart("OUT_DRAIN3") + drChart("OUT_DRAIN4") + drChart("OUT_NGT") + drChart("OUT_OTHVALUE")


                                    IntakeChart += "<set value='" & itotal & "' /> "
                                    OuttakeChart += "<set value='" & ototal & "' /> "

                                Next
                            End If
                            count = count + 1
                        Else
                            Exit For
                        End If
                    Next
                    strXML += "</categories>"

                    IntakeChart += "</dataset>"

                    OuttakeChart += "</dataset>"
                    strXML += IntakeChart + OuttakeChart + "</graph>"
                    InOuttakeHtml.AppendLine(strXML)
                End If
                InOuttakeHtml.AppendLine(GetChartAllDetails("MSline", "100%", "250px", "divAllDtChart", strXML))

                InOuttakeHtml.AppendLine("</div>")
                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divChartContainer' style='width:80%;  padding-top: 16px; padding-left:100px'>")
                InOuttakeHtml.AppendLine("<div class='DashContent' ID='divChart' style='width:90%; margin-top: 10px;'>")
                InOuttakeHtml.AppendLine("</div>")
                ''' INTAKE OUTPUT SUMMARY CHART
                strXML = ""
                IntakeChart = ""
                OuttakeChart = ""
                subCaption = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "
                Dim dtInoutSummaryChart As New DataTable
                ' INDATE is set to today again before reading the summary for the overall chart,
                ' which has one category per day.
                IntakeOutputDto.INDATE = Date.Now.Date
                dtInoutSummaryChart = IntakeOutputBLL.GetInOutSummary(IntakeOutputDto, False)
                If dtInoutSummaryChart.Rows.Count > 0 AndAlso dtInoutSummaryChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").Length > 0 Then
                    strXML = "<graph caption='' subcaption='Intake Output Summary Chart' " + _
               " xAxisName='Date' yAxisName='Values' showNames='1' showValues='1' decimalPrecision='0' formatNumberScale='0'  " + subCaption + " >"

                    IntakeChart = "<dataset seriesName='INTAKE' color='66FF33'>"

                    OuttakeChart = "<dataset seriesName='OUTPUT' color='CC0000'>"

                    strXML += "<categories>"
                    count = 1
                    dtChart = dtInoutSummaryChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").CopyToDataTable()
                    ' Days are taken in ROWSLNO order and stop after five. Each INDATE string is
                    ' parsed as dd/MM/yyyy and relabelled dd/MM/yy, and the day's INTAKE_SUM and
                    ' OUTPUT_SUM become the two values.
                    For Each dr As DataRow In dtChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "ROWSLNO asc")
                        If count <= 5 Then
                            Dim dtCurrDate As DateTime
                            FN1.ConvertToDate(dr("INDATE"), dtCurrDate, "dd/MM/yyyy")

                            strXML += "<category Label='" + FN1.GetDateString(dtCurrDate, "dd/MM/yy") + "'/>"

                            IntakeChart += "<set value='" & dr("INTAKE_SUM") & "' /> "
                            OuttakeChart += "<set value='" & dr("OUTPUT_SUM") & "' /> "
                            count = count + 1
                        Else
                            Exit For
                        End If
                    Next

                    strXML += "</categories>"
                    IntakeChart += "</dataset>"
                    OuttakeChart += "</dataset>"
                    strXML += IntakeChart + OuttakeChart + "</graph>"
                    InOuttakeHtml.AppendLine(strXML)

                    InOuttakeHtml.AppendLine(GetChart("MSline", "100%", "250px", "divChart", strXML))

                    ' As with the detail chart, ShowAll appears only when more than five non-empty
                    ' days exist.
                    If dtInoutSummaryChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").Count() > 5 Then
                        InOuttakeHtml.AppendLine("<div class='NewButton divExtChart' style='width: 8%;float: right;margin-top: -17%;margin-right: 2%;border: 0;text-align: center;'>ShowAll <img src='../Img/Next.png'/> </div>")
                    Else
                        InOuttakeHtml.AppendLine("<div class='NewButton divExtChart' style='visibility: hidden;'>ShowAll <img src='../Img/Next.png'/> </div>")
                    End If

                    InOuttakeHtml.AppendLine("</div>")

                    InOuttakeHtml.AppendLine("<div class='DashContent' ID='divExtndChartContainer' style='width:80%; padding-top: 16px; padding-left:100px'>")
                    InOuttakeHtml.AppendLine("<div class='DashContent' ID='divExtndChart' style='width:100%; margin-top: 10px;'>")
                    InOuttakeHtml.AppendLine("</div>")
                    strXML = ""
                    IntakeChart = ""
                    OuttakeChart = ""
                    subCaption = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "

                    ' The extended summary chart plots every non-empty day without the five-day
                    ' limit.
                    If dtInoutSummaryChart.Rows.Count > 0 AndAlso dtInoutSummaryChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").Length > 0 Then
                        strXML = "<graph caption='' subcaption='Intake Output Summary Chart' " + _
                   " xAxisName='Date' yAxisName='Values' showNames='1' showValues='1' decimalPrecision='0' formatNumberScale='0'  " + subCaption + " >"

                        IntakeChart = "<dataset seriesName='INTAKE' color='66FF33'>"

                        OuttakeChart = "<dataset seriesName='OUTPUT' color='CC0000'>"

                        strXML += "<categories>"

                        dtChart = dtInoutSummaryChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "INDATE desc").CopyToDataTable()
                        For Each drAll As DataRow In dtChart.Select("INTAKE_SUM<>0 or OUTPUT_SUM<>0", "ROWSLNO asc")

                            Dim dtCurrDate As DateTime
                            FN1.ConvertToDate(drAll("INDATE"), dtCurrDate, "dd/MM/yyyy")

                            strXML += "<category Label='" + FN1.GetDateString(dtCurrDate, "dd/MM/yy") + "'/>"

                            IntakeChart += "<set value='" & drAll("INTAKE_SUM") & "' /> "
                            OuttakeChart += "<set value='" & drAll("OUTPUT_SUM") & "' /> "
                        Next
                        strXML += "</categories>"
                        IntakeChart += "</dataset>"
                        OuttakeChart += "</dataset>"
                        strXML += IntakeChart + OuttakeChart + "</graph>"
                        InOuttakeHtml.AppendLine(strXML)
                    End If
                    InOuttakeHtml.AppendLine(GetExtndChart("MSline", "100%", "250px", "divExtndChart", strXML))
                    InOuttakeHtml.AppendLine("</div>")

                Else
                    ' Without any non-empty summary day, the chart helper is called with the empty
                    ' strXML.
                    InOuttakeHtml.AppendLine(GetChart("MSline", "100%", "250px", "divChart", strXML))
                End If
                ''' ADDITIONAL JS SCRIPT FOR PRINT
                Fn.RunScript(Me, "$('#divDtChartContainer').hide();", True)
                Fn.RunScript(Me, "$('#divDtExtndChartContainer').hide();", True)
                Fn.RunScript(Me, "$('#divExtndChartContainer').hide();", True)
                Fn.RunScript(Me, "$('#divAllDtChartContainer').hide();", True)
                Fn.RunScript(Me, "$('#divChartContainer').show();", True)
                InOuttakeHtml.AppendLine("</div>")
            End If

            ' The built detail and chart markup replaces the [Details] placeholder, and only then
            ' is the page content set. A failure anywhere above therefore leaves PrintAreaDiv
            ' unchanged.
            slipHtml = slipHtml.Replace("[Details]", InOuttakeHtml.ToString())

            PrintAreaDiv.InnerHtml = slipHtml
        Catch ex As Exception
            ' A new GenFunction logs the method name, message and URL, and ShowError is queued for
            ' the browser. The user then sees an error message rather than an empty print area
            ' with no explanation.
            Dim objfun As New GenFunction()
            objfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl(), ex, "", "")
            objfun.RunScript(Me, "ShowError('Error','The report could not be loaded.');", True)
        End Try
    End Function
End Class
