Imports System.IO
Imports System.Text
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the printable blood transfusion monitoring form by loading an HTML template from disk
    ''' and replacing its bracketed placeholders with hospital, patient, transfusion, vital sign,
    ''' doctor and print details. It then writes the result into PrintAreaDiv. Any exception is
    ''' logged and reported through a client-side error script, so the caller never sees it. The
    ''' transfusion rows are looked up by the Pt_No query value, the Ipno argument and the optional
    ''' bag number. The IP_NO query value drives the vitals, and _docode selects the doctor.
    ''' </summary>
    Private Sub LoadBloodTransFusMonitoring(ByVal _ptno As String, ByVal Ipno As String, ByVal _docode As String, Optional ByVal _Bagno As String = "")
        Dim objHosp As HospitalBLL = New HospitalBLL()
        Dim objPatient As PatientBLL = New PatientBLL()
        Dim dtHospitalDetails As DataTable = New DataTable()
        Dim sHtml As String = ""
        Dim objset As SettingsBLL = New SettingsBLL()
        Dim sb As StringBuilder = New StringBuilder()
        Dim doctorDetails As StringBuilder = New StringBuilder()
        Dim objGenFunction As GenFunction = New GenFunction()
        Try
            '1 Load Hospital Form Details
            spTitle.InnerText = ""
            ' Server.MapPath("~") gives the application root on disk, so templates are expected in
            ' an html folder directly under it.
            Dim sPath As String = Server.MapPath("~") + "\html\"
            Dim sFileName As String = ""
            Dim [type] As String = ""
            Dim fname As String = ""

            Dim strgetsodcount As String
            strgetsodcount = ""
            [type] = Request.QueryString("type")
            ' The template name is fixed here; the type query value read above does not choose a
            ' different form.
            sFileName = "NSBloodTransFusMonitForm.html"
            fname = [String].Concat(sPath, sFileName)

            '2.1 Read Html file for current form
            Dim fInfo As FileInfo = New FileInfo(fname)
            ' OpenText reads the template as UTF-8 text; a missing file throws here and falls
            ' through to the Catch block, which shows the error message instead of the form.
            Dim sr As StreamReader = fInfo.OpenText
            ' The whole template is HTML-decoded before any placeholder is filled, so
            ' entity-encoded brackets in the file become real placeholders. Values inserted
            ' afterwards are not decoded again.
            sHtml = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            '2.2 Hospital Information
            objGenFunction.HospitalInformation(sHtml, "")
            Dim strStatus = ""
            ' The patient header placeholder is replaced with the markup returned by
            ' GenerateIpPatientInfo in this page class, passing an empty argument.
            sHtml = sHtml.Replace("[tableIPPatientInfo]", GenerateIpPatientInfo(""))

            '2.3 Patient Information
            Dim objBloodTM As NSBloodTransfusionMonitoringBLL = New NSBloodTransfusionMonitoringBLL()
            Dim dtTransfusion As DataTable = New DataTable()
            ' The header fields below (consent, component, groups, instructions, bag data and
            ' reactions) are all read from the first returned row only. The per-reading loop
            ' further down walks every row.
            dtTransfusion = objBloodTM.LoadBloodTMDetailsForPrint(Request("Pt_No"), Ipno, _Bagno)
            If (dtTransfusion.Rows.Count > 0) Then
                ' Consent is stored as a number: 1 prints Yes and 0 prints No. Any other value,
                ' for example 2, leaves the field blank.
                If (dtTransfusion.Rows(0)("BMC_CONTRANTAKEN") = 1) Then
                    sHtml = sHtml.Replace("[ConsentForTransfusion]", "Yes")
                ElseIf (dtTransfusion.Rows(0)("BMC_CONTRANTAKEN") = 0) Then
                    sHtml = sHtml.Replace("[ConsentForTransfusion]", "No")
                Else
                    sHtml = sHtml.Replace("[ConsentForTransfusion]", "")
                End If
                ' Each text column is HTML-encoded before insertion so that characters such as <
                ' or & in stored text cannot break the form markup. A DBNull value becomes a
                ' single space so the cell keeps its height.
                If Not (IsDBNull(dtTransfusion.Rows(0)("BCC_COMPONENTNAME"))) Then
                    sHtml = sHtml.Replace("[TypeOfBloodComppnent]", HttpUtility.HtmlEncode(dtTransfusion.Rows(0)("BCC_COMPONENTNAME").ToString()))
                Else
                    sHtml = sHtml.Replace("[TypeOfBloodComppnent]", " ")
                End If
                If Not (IsDBNull(dtTransfusion.Rows(0)("BLDGROUPNAME"))) Then
                    sHtml = sHtml.Replace("[BloodGroup]", HttpUtility.HtmlEncode(dtTransfusion.Rows(0)("BLDGROUPNAME").ToString()))
                Else
                    sHtml = sHtml.Replace("[BloodGroup]", " ")
                End If
                If Not (IsDBNull(dtTransfusion.Rows(0)("BMC_FOLLOWINSTRUCT"))) Then
                    sHtml = sHtml.Replace("[SpecialInstrn]", HttpUtility.HtmlEncode(dtTransfusion.Rows(0)("BMC_FOLLOWINSTRUCT").ToString()))
                Else
                    sHtml = sHtml.Replace("[SpecialInstrn]", " ")
                End If

                ' The bag number column decides whether the bag-specific fields are filled at all.
                ' When it is DBNull, collection date, expiry date and bag blood group are blanked
                ' even if those columns hold values.
                If Not (IsDBNull(dtTransfusion.Rows(0)("BMC_BAGNO"))) Then
                    sHtml = sHtml.Replace("[bagno]", HttpUtility.HtmlEncode(dtTransfusion.Rows(0)("BMC_BAGNO").ToString()))
                    If Not (IsDBNull(dtTransfusion.Rows(0)("BMD_BAGDATEOFCOLLECTION"))) Then
                        ' The stored date is turned into a string, parsed back with CDate under
                        ' the current culture, and then handed to GetDateString with the format
                        ' dd/MM/yyyy. Day 5 of month 3, for example, is requested as 05/03
                        ' followed by the four-digit year.
                        sHtml = sHtml.Replace("[dateofcollection]", objGenFunction.GetDateString(CDate(dtTransfusion.Rows(0)("BMD_BAGDATEOFCOLLECTION").ToString()), "dd/MM/yyyy"))
                    Else
                        sHtml = sHtml.Replace("[dateofcollection]", "")
                    End If
                    If Not (IsDBNull(dtTransfusion.Rows(0)("BMD_BAGDATEOFEXPIRY"))) Then
                        sHtml = sHtml.Replace("[dateofexpiry]", objGenFunction.GetDateString(CDate(dtTransfusion.Rows(0)("BMD_BAGDATEOFEXPIRY").ToString()), "dd/MM/yyyy"))
                    Else
                        sHtml = sHtml.Replace("[dateofexpiry]", "")
                    End If
                    ' The bag's own blood group goes to [bldgrp], separate from the patient's
                    ' group placed in [BloodGroup] above.
                    If Not (IsDBNull(dtTransfusion.Rows(0)("BAGBLDGROUP"))) Then
                        sHtml = sHtml.Replace("[bldgrp]", HttpUtility.HtmlEncode(dtTransfusion.Rows(0)("BAGBLDGROUP").ToString()))
                    Else
                        sHtml = sHtml.Replace("[bldgrp]", "")
                    End If
                Else
                    sHtml = sHtml.Replace("[bagno]", "")
                    sHtml = sHtml.Replace("[dateofcollection]", "")
                    sHtml = sHtml.Replace("[dateofexpiry]", "")
                    sHtml = sHtml.Replace("[bldgrp]", "")
                End If

                ' The opening table tag is written to sb whether or not any reaction is flagged.
                ' The same builder is inserted again at [Details] near the end of the method.
                sb.AppendLine("<table class='TableData' style='width:98%;margin-left:0%;'>")
                ' The reaction section is built only when at least one of the nine reaction flags
                ' equals 1. Otherwise the [Chkdetails] placeholder is simply cleared.
                If (dtTransfusion.Rows(0)("BMC_CHILLS") = 1 Or dtTransfusion.Rows(0)("BMC_DYSPNOEA") = 1 _
               Or dtTransfusion.Rows(0)("BMC_FEVER") = 1 Or dtTransfusion.Rows(0)("BMC_HEMOGLOBINURIA") = 1 _
               Or dtTransfusion.Rows(0)("BMC_HYPOTENSION") = 1 Or dtTransfusion.Rows(0)("BMC_OLIGURIAANURIA") = 1 _
               Or dtTransfusion.Rows(0)("BMC_PAINATTRANSFUSION") = 1 Or dtTransfusion.Rows(0)("BMC_SHOCK") = 1 Or dtTransfusion.Rows(0)("BMC_URTICARIA") = 1) Then
                    ' The header cell spans 12 columns and is followed by an empty spacer row, so
                    ' the reaction cells below start on a fresh row.
                    sb.AppendLine("<th class='TableHead' align='left' style='width:40%;font-size: medium;' colspan='12'><b>In Case of any reaction,</b></th><th></th></tr><tr><td></td><td></td></tr>")
                    ' Reaction cells are laid out in two fixed rows. Chills opens the first row
                    ' and Hypotension closes it; Oliguria/Anuria opens the second row and
                    ' Urticaria closes it. Each flagged reaction adds a label cell followed by an
                    ' empty cell.
                    If (dtTransfusion.Rows(0)("BMC_CHILLS") = 1) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Chills</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_DYSPNOEA") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Dyspnoea</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_FEVER") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Fever</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_HEMOGLOBINURIA") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Hemoglobinuria</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_HYPOTENSION") = 1) Then
                        ' Hypotension alone gets a 30px left padding, which offsets it from the
                        ' other cells in the first row.
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;padding-left:30px;'>Hypotension</td>")
                        sb.AppendLine("<td></td></tr>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_OLIGURIAANURIA") = 1) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Oliguria/Anuria</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_PAINATTRANSFUSION") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Pain at Site of Transfusion</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_SHOCK") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Shock</td>")
                        sb.AppendLine("<td></td>")
                    End If
                    If (dtTransfusion.Rows(0)("BMC_URTICARIA") = 1) Then
                        sb.AppendLine("<td class='TableData' align='left' style='width:40%;'>Urticaria</td>")
                        sb.AppendLine("<td></td></tr>")
                    End If
                    ' The reaction markup replaces every occurrence of [Chkdetails] in one call,
                    ' because String.Replace substitutes all matches.
                    sHtml = sHtml.Replace("[Chkdetails]", sb.ToString)
                Else
                    sHtml = sHtml.Replace("[Chkdetails]", "")
                End If
                sHtml = sHtml.Replace("[Chkdetails]", sb.ToString)

                ' Each row carries a reading number in BMN_CNT. Values 1 to 7 map to the seven
                ' numbered slots in the template, and rows with DBNull or any other count are
                ' ignored.
                For Each dr As DataRow In dtTransfusion.Rows

                    If Not (IsDBNull(dr("BMN_CNT"))) Then
                        ' Because Replace removes the placeholder once it has been filled, the
                        ' first row for a given count wins. A later row with the same count finds
                        ' nothing left to replace.
                        If (dr("BMN_CNT") = 1) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time1]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time1]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                ' Pulse, temperature and respiration are passed straight to
                                ' Replace and converted to strings implicitly, unlike time and BP,
                                ' which go through ToString and HtmlEncode.
                                sHtml = sHtml.Replace("[Pulse1]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse1]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP1]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP1]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature1]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature1]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration1]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration1]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 2) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time2]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time2]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse2]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse2]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP2]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP2]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature2]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature2]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration2]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration2]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 3) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time3]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time3]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse3]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse3]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP3]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP3]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature3]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature3]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration3]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration3]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 4) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time4]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time4]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse4]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse4]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP4]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP4]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature4]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature4]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration4]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration4]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 5) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time5]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time5]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse5]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse5]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP5]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP5]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature5]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature5]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration5]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration5]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 6) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time6]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time6]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse6]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse6]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP6]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP6]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature6]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature6]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration6]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration6]", "")
                            End If
                        ElseIf (dr("BMN_CNT") = 7) Then
                            If Not (IsDBNull(dr("BMD_TIME"))) Then
                                sHtml = sHtml.Replace("[Time7]", HttpUtility.HtmlEncode(dr("BMD_TIME").ToString()))
                            Else
                                sHtml = sHtml.Replace("[Time7]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_PULSE"))) Then
                                sHtml = sHtml.Replace("[Pulse7]", dr("BMN_PULSE"))
                            Else
                                sHtml = sHtml.Replace("[Pulse7]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_BP"))) Then
                                sHtml = sHtml.Replace("[BP7]", HttpUtility.HtmlEncode(dr("BMN_BP").ToString()))
                            Else
                                sHtml = sHtml.Replace("[BP7]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_TEMP"))) Then
                                sHtml = sHtml.Replace("[Temperature7]", dr("BMN_TEMP"))
                            Else
                                sHtml = sHtml.Replace("[Temperature7]", "")
                            End If
                            If Not (IsDBNull(dr("BMN_RESP"))) Then
                                sHtml = sHtml.Replace("[Respiration7]", dr("BMN_RESP"))
                            Else
                                sHtml = sHtml.Replace("[Respiration7]", "")
                            End If
                        End If
                    End If
                Next
                ' Slots with no reading print blank.
                For slot As Integer = 1 To 7
                    ' The five field names must match the placeholder stems used in the loop
                    ' above, so that [Time3], [Pulse3] and so on are all built and cleared.
                    For Each field As String In {"Time", "Pulse", "BP", "Temperature", "Respiration"}
                        sHtml = sHtml.Replace("[" & field & slot & "]", "")
                    Next
                Next
            Else
                ' With no transfusion rows, every transfusion, reading and bag placeholder is
                ' cleared so that no bracketed text appears on the printed form.
                sHtml = sHtml.Replace("[ConsentForTransfusion]", "")
                sHtml = sHtml.Replace("[TypeOfBloodComppnent]", "")
                sHtml = sHtml.Replace("[BloodGroup]", "")
                sHtml = sHtml.Replace("[SpecialInstrn]", "")
                sHtml = sHtml.Replace("[Chkdetails]", "")
                sHtml = sHtml.Replace("[Pulse1]", "")
                sHtml = sHtml.Replace("[Time1]", "")
                sHtml = sHtml.Replace("[BP1]", "")
                sHtml = sHtml.Replace("[Temperature1]", "")
                sHtml = sHtml.Replace("[Respiration1]", "")
                sHtml = sHtml.Replace("[Time2]", "")
                sHtml = sHtml.Replace("[Pulse2]", "")
                sHtml = sHtml.Replace("[BP2]", "")
                sHtml = sHtml.Replace("[Temperature2]", "")
                sHtml = sHtml.Replace("[Respiration2]", "")
                sHtml = sHtml.Replace("[Time3]", "")
                sHtml = sHtml.Replace("[Pulse3]", "")
                sHtml = sHtml.Replace("[BP3]", "")
                sHtml = sHtml.Replace("[Temperature3]", "")
                sHtml = sHtml.Replace("[Respiration3]", "")
                sHtml = sHtml.Replace("[Time4]", "")
                sHtml = sHtml.Replace("[Pulse4]", "")
                sHtml = sHtml.Replace("[BP4]", "")
                sHtml = sHtml.Replace("[Temperature4]", "")
                sHtml = sHtml.Replace("[Respiration4]", "")
                sHtml = sHtml.Replace("[Time5]", "")
                sHtml = sHtml.Replace("[Pulse5]", "")
                sHtml = sHtml.Replace("[BP5]", "")
                sHtml = sHtml.Replace("[Temperature5]", "")
                sHtml = sHtml.Replace("[Respiration5]", "")
                sHtml = sHtml.Replace("[Time6]", "")
                sHtml = sHtml.Replace("[Pulse6]", "")
                sHtml = sHtml.Replace("[BP6]", "")
                sHtml = sHtml.Replace("[Temperature6]", "")
                sHtml = sHtml.Replace("[Respiration6]", "")
                sHtml = sHtml.Replace("[Time7]", "")
                sHtml = sHtml.Replace("[Pulse7]", "")
                sHtml = sHtml.Replace("[BP7]", "")
                sHtml = sHtml.Replace("[Temperature7]", "")
                sHtml = sHtml.Replace("[Respiration7]", "")
                sHtml = sHtml.Replace("[bagno]", "")
                sHtml = sHtml.Replace("[dateofcollection]", "")
                sHtml = sHtml.Replace("[dateofexpiry]", "")
                sHtml = sHtml.Replace("[bldgrp]", "")
            End If
            'VITALS
            Dim objDischargeNotes As DischargeTransNotesBll = New DischargeTransNotesBll()
            Dim nursestation As NurseStationBLL = New NurseStationBLL()
            Dim dtVitals As DataTable = New DataTable()
            ' Vitals are keyed on the IP_NO request value rather than the Ipno argument, and only
            ' the first returned row is used.
            dtVitals = objDischargeNotes.LoadVitals(Request("IP_NO"))
            If (dtVitals.Rows.Count > 0) Then
                If Not (IsDBNull(dtVitals.Rows(0)("Temperature"))) Then
                    ' Units are appended to the stored number; a temperature of 37, for example,
                    ' prints as 37 followed by two spaces and the Celsius sign.
                    sHtml = sHtml.Replace("[Temperature]", dtVitals.Rows(0)("Temperature") & "  ℃")
                Else
                    sHtml = sHtml.Replace("[Temperature]", "")
                End If
                If Not (IsDBNull(dtVitals.Rows(0)("Pulse"))) Then
                    ' [Pulse] and [Temperature] are distinct from the numbered [Pulse1] and
                    ' [Temperature1] placeholders because the closing bracket follows the name
                    ' directly, so the two sets never overwrite each other.
                    sHtml = sHtml.Replace("[Pulse]", dtVitals.Rows(0)("Pulse") & "  / Min")
                Else
                    sHtml = sHtml.Replace("[Pulse]", "")
                End If
                If Not (IsDBNull(dtVitals.Rows(0)("Respiration"))) Then
                    sHtml = sHtml.Replace("[RespRate]", dtVitals.Rows(0)("Respiration") & "  / Min")
                Else
                    sHtml = sHtml.Replace("[RespRate]", "")
                End If
                If Not (IsDBNull(dtVitals.Rows(0)("SPO2"))) Then
                    sHtml = sHtml.Replace("[Spo2]", dtVitals.Rows(0)("SPO2"))
                Else
                    sHtml = sHtml.Replace("[Spo2]", "")
                End If
                If Not (IsDBNull(dtVitals.Rows(0)("SBP"))) Then
                    ' Only the SBP column is printed for [BP], with mmHg appended. SPO2 above is
                    ' printed without a unit.
                    sHtml = sHtml.Replace("[BP]", dtVitals.Rows(0)("SBP") & "  mmHg")
                Else
                    sHtml = sHtml.Replace("[BP]", "")
                End If
            Else
                sHtml = sHtml.Replace("[Temperature]", "")
                sHtml = sHtml.Replace("[Pulse]", "")
                sHtml = sHtml.Replace("[RespRate]", "")
                sHtml = sHtml.Replace("[Spo2]", "")
                sHtml = sHtml.Replace("[BP]", "")

            End If

            Dim objDoctor As DoctorBLL = New DoctorBLL()
            Dim dtDoctor As DataTable = New DataTable()
            ' The doctor filter is passed as a raw condition string, so single quotes in the code
            ' are doubled to keep the literal intact. A code of AB'C becomes 'AB''C'. Only the
            ' first matching doctor row is used.
            dtDoctor = objDoctor.GetDatatable(" A.DO_CODE='" & Replace(_docode, "'", "''") & "'", "", "", "")
            If (dtDoctor.Rows.Count > 0) Then
                If Not (IsDBNull(dtDoctor.Rows(0)("SalutAlias"))) Then
                    ' The IIf repeats the DBNull check of the enclosing If, so in this branch it
                    ' always yields the column value. That value is then encoded for HTML.
                    sHtml = sHtml.Replace("[DSALU]", HttpUtility.HtmlEncode(IIf(Not (IsDBNull(dtDoctor.Rows(0)("SalutAlias"))), dtDoctor.Rows(0)("SalutAlias"), "").ToString()))
                Else
                    sHtml = sHtml.Replace("[DSALU]", "")
                End If
                If Not (IsDBNull(dtDoctor.Rows(0)("DocName"))) Then
                    sHtml = sHtml.Replace("[DoctorName]", HttpUtility.HtmlEncode(IIf(Not (IsDBNull(dtDoctor.Rows(0)("DocName"))), dtDoctor.Rows(0)("DocName"), "").ToString()))
                Else
                    sHtml = sHtml.Replace("[DoctorName]", "")
                End If
                If Not (IsDBNull(dtDoctor.Rows(0)("DocQualification"))) Then
                    sHtml = sHtml.Replace("[DocQualification]", HttpUtility.HtmlEncode(IIf(Not (IsDBNull(dtDoctor.Rows(0)("DocQualification"))), dtDoctor.Rows(0)("DocQualification"), "").ToString()))
                Else
                    sHtml = sHtml.Replace("[DocQualification]", "")
                End If
                If Not (IsDBNull(dtDoctor.Rows(0)("DocSpeciality"))) Then
                    sHtml = sHtml.Replace("[Speciality]", HttpUtility.HtmlEncode(IIf(Not (IsDBNull(dtDoctor.Rows(0)("DocSpeciality"))), dtDoctor.Rows(0)("DocSpeciality"), "").ToString()))
                Else
                    sHtml = sHtml.Replace("[Speciality]", "")
                End If
            End If


            '2.6 Print Date and Print User
            sHtml = sHtml.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The session user name is converted to proper case; NURSE ONE, for example, prints as
            ' Nurse One.
            sHtml = sHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))

            ' A jQuery snippet is registered to hide the element with id divsecClose once the page
            ' loads on the client.
            objGenFunction.RunScript(Me, "$('#divsecClose').hide();", True)

            'Details
            sHtml = sHtml.Replace("[Details]", sb.ToString())
            ' 4 Write html to Div
            PrintAreaDiv.InnerHtml = sHtml
        Catch ex As Exception
            ' The log entry records the method name via reflection, the exception message and the
            ' raw request URL. The exception object is also passed along to the logger.
            objGenFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The user sees only a generic message, while the exception details go to the log file
            ' written above.
            objGenFunction.RunScript(Me, "ShowError('Error','The report could not be loaded.');", True)
        End Try
    End Sub

End Class
