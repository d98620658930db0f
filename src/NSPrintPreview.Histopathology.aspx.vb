' Builds a printable histopathology request form for the page's print area. An HTML template is
' read from the site's html folder, and its bracketed placeholders are replaced with a fixed
' heading, patient information, the request's free-text sections and the requesting doctor's
' details. The request data comes from request values passed to
' MicroBiologyBLL.GetPathologyRequest, and only its first row is printed. The finished markup goes
' into PrintAreaDiv. Any exception is logged instead of shown.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

#Region "Methods"
#Region "Private Method"

    ''' <summary>
    ''' Works in a fixed order: load the template, fill the header placeholders, build the [DETAILS]
    ''' table from the request row, add the print date and user, then add the doctor fields. Each
    ''' step edits strGetPage, and the result is assigned to the page only at the very end.
    ''' </summary>
    Private Sub LoadHistopathologyRequests()
        Try
            Dim patient As New PatientBLL()
            Dim hospital As New HospitalBLL()
            Dim resultDatatable As New DataTable
            Dim strHTMLPage = String.Empty
            Dim strGetPage = String.Empty
            Dim objInpatientBLL As New InPatientBLL
            Dim Body = ""
            Dim dataTable1 As New DataTable
            Dim objDoctorBLL As New DoctorBLL
            Dim objGeneralFunction As New GenFunction
            Dim objExternalTest As New CareDeskBLL
            Dim Details = ""

            'Getting the Requests from html page.

            Dim strfilepath As String
            Dim Strformatpath As String

            ' Server.MapPath("~") gives the application's physical root, so the template must sit
            ' at html\LabTestRequests.html under it. A missing file throws here and ends up in the
            ' Catch, where it is only logged.
            Strformatpath = Server.MapPath("~") & "\html\"
            strfilepath = Strformatpath & "LabTestRequests.html"
            Dim fl As System.IO.FileInfo = New System.IO.FileInfo(strfilepath)
            Dim sr As System.IO.StreamReader = fl.OpenText
            ' The whole template is HTML-decoded before any placeholder is replaced, so entities
            ' in the template become plain characters.
            strGetPage = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            strGetPage = strGetPage.Replace("[Head]", "HISTOPATHOLOGY LABORATORY")


            Call objGeneralFunction.HospitalInformation(strGetPage, "")
            Dim tableIPPatientInfo As String = ""
            ' The patient block is generated with an empty argument and dropped in wholesale at
            ' [tableIPPatientInfo].
            tableIPPatientInfo = GenerateIpPatientInfo("")
            strGetPage = strGetPage.Replace("[tableIPPatientInfo]", tableIPPatientInfo)

            Dim histoRepository As New MicroBiologyBLL
            Dim dtHistoRequest As DataTable
            ' All six keys are read through Request(...), so they can come from the query string,
            ' form, cookies or server variables. A key that is absent arrives as Nothing.
            dtHistoRequest = histoRepository.GetPathologyRequest(Request("ptno"), Request("ipno"), Request("pdcode"), Request("docode"), Request("Prslno"), Request("NpdCode"))
            ' With no result or no rows, Body stays empty, so [DETAILS] is replaced with nothing
            ' and the form prints without request sections.
            If dtHistoRequest IsNot Nothing AndAlso dtHistoRequest.Rows.Count > 0 Then
                Body = Body & "<table class='tblContent'> " & "<tr>" & "<td style=''></td>" & "</tr>"
                ' Only the first row is used; any further rows returned for the same keys are
                ' ignored.
                Dim drRow = dtHistoRequest.Rows(0)


                ' Each section is written only when its column is not DBNull. An empty string
                ' still emits the heading with a blank body. Every database value passes through
                ' HtmlEncode so stored text cannot inject markup.
                If Not IsDBNull(drRow.Item("PA_HISTORY")) Then
                    Body = Body & " <tr> " & "<td style='width: 5%;height: 35px;'></td>" &
                           "<td><h4 class='Subtittle' style='width: 225px;margin-top: 15px;font-weight: bold'> History & Clinical Findings </h4></td></tr>"
                    Body = Body & " <tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("PA_HISTORY").ToString) & " </div> </td></tr>"
                    Body = Body & "<tr><td style='height: 10px'></td></tr>"
                End If

                If Not IsDBNull(drRow.Item("PA_RADIOLOGY")) Then
                    Body = Body & " <tr>" & "<td style='width: 5%;height: 35px;'></td>" &
                           "<td><h4 class='Subtittle' style='width: 165px;margin-top: 15px;font-weight: bold'> Radiology Findings </h4></td></tr>"
                    Body = Body & "<tr><td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("PA_RADIOLOGY").ToString) & " </div></td> </tr>"
                    Body = Body & "<tr><td style='height: 10px'></td></tr>"
                End If

                If Not IsDBNull(drRow.Item("PA_ENDOSCOPY")) Then

                    Body = Body & " <tr>" & "<td style='width: 5%;height: 35px;'></td>" &
                           "<td><h4 class='Subtittle' style='width: 360px;margin-top: 15px;font-weight: bold'> Endoscopy/Laparoscopy/Surgical Findings </h4></td></tr>"
                    Body = Body & " <tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("PA_ENDOSCOPY").ToString) & "</div></td></tr>"
                    Body = Body & "<tr><td style='height: 10px'></td></tr>"
                End If

                ' [Clinical] is filled here; an empty PA_CLINICAL leaves it blank.
                strGetPage = strGetPage.Replace("[Clinical]", Server.HtmlEncode(drRow.Item("PA_CLINICAL").ToString))
                If Not IsDBNull(drRow.Item("PA_CLINICAL")) Then
                    Body = Body & " <tr>" & "<td style='width: 5%;height: 35px;'></td>" &
                           "<td><h4 class='Subtittle' style='width: 595px;margin-top: 15px;font-weight: bold'> Clinical Diagnosis (if no diagnosis, please provide relevent details) </h4></td> </tr>"
                    Body = Body & " <tr>" & "<td style='width: 5%'></td>"
                    Body = Body & " <td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("PA_CLINICAL").ToString) & " </div></td></tr>"
                    Body = Body & " <tr><td style='height: 10px'></td></tr>"
                End If

                If Not IsDBNull(drRow.Item("SURGERY_DATE")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%;height: 35px;'></td>"
                    Dim surgerydate As String
                    surgerydate = objGeneralFunction.GetDateString(drRow.Item("SURGERY_DATE"), "dd/MM/yyyy")
                    ' Unlike the other sections, the heading and the formatted date share one
                    ' cell, so the date prints on the heading's line rather than in an indented
                    ' div below it.
                    Body = Body & " <td > <h4 class='Subtittle' style='width: 140px;margin-top: 15px;font-weight: bold'> Operation date: </h4>" & surgerydate & "</td></tr>"
                    Body = Body & "<tr><td style='height: 10px'></td></tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPECMEN")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%;height: 35px;'></td>"
                    Body = Body & "<td><h4 class='Subtittle' style='width: 150px;margin-top: 15px;font-weight: bold'> Tissue Specimen </h4></td> </tr>"
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("PA_SPECMEN").ToString) & "</div></td> </tr>"
                    Body = Body & "<tr><td style='height: 10px'></td></tr>"

                End If
                ' The nine PA_SPECn columns print as numbered lines with no heading of their own.
                ' Each number is fixed to its column, so if only PA_SPEC2 and PA_SPEC5 have values
                ' the list reads 2 then 5. The Tissue Specimen heading above them appears only
                ' when PA_SPECMEN itself is not DBNull.
                If Not IsDBNull(drRow.Item("PA_SPEC1")) Then

                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>1</b>&nbsp;&nbsp;&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC1").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC2")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>2</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC2").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC3")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>3</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC3").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC4")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>4</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC4").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC5")) Then

                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>5</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC5").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC6")) Then

                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>6</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC6").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC7")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>7</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC7").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC8")) Then

                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>8</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC8").ToString) & "</div></td> </tr>"
                End If
                If Not IsDBNull(drRow.Item("PA_SPEC9")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%'></td>"
                    Body = Body & "<td><div style='margin-left: 32px;word-wrap: break-word;width: 90%;'><b>9</b>&nbsp;&nbsp&nbsp;&nbsp; " & Server.HtmlEncode(drRow.Item("PA_SPEC9").ToString) & "</div></td> </tr>"
                End If
                ' Comments is the last section, so no spacer row follows it before the closing
                ' table tag.
                If Not IsDBNull(drRow.Item("COMMENTS")) Then
                    Body = Body & "<tr>" & "<td style='width: 5%;height: 35px;'></td>"
                    Body = Body & "<td><h4 class='Subtittle' style='width: 160px;margin-top: 15px;font-weight: bold'> Comments (if any) </h4></td></tr>"
                    Body = Body & " <tr> <td style='width: 5%'></td>"
                    Body = Body & " <td> <div style='margin-left: 32px;word-wrap: break-word;width: 90%;'> " & Server.HtmlEncode(drRow.Item("COMMENTS").ToString) & "</div> </td></tr>"
                End If

                Body = Body & "</table>"
            End If
            ' This clears [Clinical] when no request row was found. When a row existed, the
            ' placeholder was already replaced inside the If, and this call changes nothing.
            strGetPage = strGetPage.Replace("[Clinical]", "")

            strGetPage = strGetPage.Replace("[DETAILS]", Body)

            ' InvariantCulture fixes the separators and the AM/PM designator regardless of the
            ' server's culture, giving a 12-hour time such as 03:07:09 PM.
            strGetPage = strGetPage.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))

            ' The session user name is converted to proper case before encoding, so "JOHN SMITH"
            ' prints as "John Smith".
            strGetPage = strGetPage.Replace("[UserName]", Server.HtmlEncode(StrConv(Session("UserName"), vbProperCase)))
            Dim objdoctor As New DoctorBLL
            Dim dtdoctor As New DataTable

            ' The doctor filter is built as SQL text, with each single quote in docode doubled.
            ' For example, a code D'7 becomes A.DO_CODE='D''7'. A missing docode gives
            ' A.DO_CODE=''.
            dtdoctor = objdoctor.GetDatatable(" A.DO_CODE='" & If(Request("docode"), "").Replace("'", "''") & "'", "", "", "")
            ' When no doctor row is returned, none of the three replacements below run, so
            ' [DoctorName], [DocQualification] and [Speciality] stay in the output as written in
            ' the template.
            If dtdoctor.Rows.Count > 0 Then
                ' A DBNull name is replaced with an empty string. Otherwise the value is
                ' HTML-encoded. The qualification and speciality fields below follow the same
                ' pattern.
                If Not IsDBNull(dtdoctor.Rows(0)("DocName")) Then
                    strGetPage = strGetPage.Replace("[DoctorName]", Server.HtmlEncode(IIf(Not IsDBNull(dtdoctor.Rows(0)("DocName")), dtdoctor.Rows(0)("DocName"), "").ToString()))
                Else
                    strGetPage = strGetPage.Replace("[DoctorName]", "")
                End If

                If Not IsDBNull(dtdoctor.Rows(0)("DocQualification")) Then
                    strGetPage = strGetPage.Replace("[DocQualification]", Server.HtmlEncode(IIf(Not IsDBNull(dtdoctor.Rows(0)("DocQualification")), dtdoctor.Rows(0)("DocQualification"), "").ToString()))
                Else
                    strGetPage = strGetPage.Replace("[DocQualification]", "")
                End If

                If Not IsDBNull(dtdoctor.Rows(0)("DocSpeciality")) Then
                    strGetPage = strGetPage.Replace("[Speciality]", Server.HtmlEncode(IIf(Not IsDBNull(dtdoctor.Rows(0)("DocSpeciality")), dtdoctor.Rows(0)("DocSpeciality"), "").ToString()))
                Else
                    strGetPage = strGetPage.Replace("[Speciality]", "")
                End If
            End If
            ' Registers client script that uses jQuery to hide the element with id divsecClose
            ' when the page loads.
            objGeneralFunction.RunScript(Me, "$('#divsecClose').hide();", True)
            ' The generated markup is assigned only after every step succeeds. If any earlier step
            ' throws, PrintAreaDiv keeps whatever it held before.
            PrintAreaDiv.InnerHtml = strGetPage

        Catch ex As Exception
            ' The exception is logged with the method name, its message and the raw request URL,
            ' then swallowed. The page still renders, just without the generated form.
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                          " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region
#End Region
End Class
