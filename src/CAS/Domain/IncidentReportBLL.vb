Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class IncidentReportBLL
        ''' <summary>
        ''' Incident reports with their location, newest first. An empty text, Date.MinValue or False
        ''' leaves that filter out.
        ''' </summary>
        Public Function GetIncidentReport(ByVal serialNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal incidentNo As String,
                                          ByVal locationCode As String, ByVal ptNo As String, ByVal empAlias As String, ByVal verifiedOnly As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT R.*, L.HLC_LOCATION FROM INCIDENT_REPORT R LEFT JOIN HOSPITAL_LOCATION L ON L.HL_CODE = R.HL_CODE" &
                " WHERE (@p0 = '' OR R.IR_SLNO = @p0) AND (CAST(@p1 AS timestamp) IS NULL OR R.IRD_DATE >= CAST(@p1 AS timestamp))" &
                " AND (CAST(@p2 AS timestamp) IS NULL OR R.IRD_DATE < CAST(@p2 AS timestamp) + interval '1 day')" &
                " AND (@p3 = '' OR R.IRC_INCIDNO = @p3) AND (@p4 = '' OR R.HL_CODE = @p4) AND (@p5 = '' OR R.PT_NO = @p5)" &
                " AND (@p6 = '' OR R.IRC_EMPALIAS = @p6) AND (NOT @p7 OR R.IRD_VERIFIEDDATE IS NOT NULL) ORDER BY R.IRD_DATE DESC",
                If(serialNo, ""), If(fromDate = Date.MinValue, Nothing, CObj(fromDate)), If(toDate = Date.MinValue, Nothing, CObj(toDate)),
                If(incidentNo, ""), If(locationCode, ""), If(ptNo, ""), If(empAlias, ""), verifiedOnly)
        End Function

        ''' <summary>The incident types ticked on a report: category code and caption with each detail.</summary>
        Public Function LoadIncidents(ByVal imCode As String, ByVal idcDesc As String, ByVal serialNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.IM_CODE, M.IMC_DESC AS IMC_Desc, D.IDC_DESC FROM INCIDENT_REPORT_DETAIL D JOIN INCIDENT_MASTER M ON M.IM_CODE = D.IM_CODE" &
                " WHERE D.IR_SLNO = @p2 AND (@p0 = '' OR D.IM_CODE = @p0) AND (@p1 = '' OR D.IDC_DESC = @p1) ORDER BY D.IRD_ID",
                If(imCode, ""), If(idcDesc, ""), serialNo)
        End Function

        ''' <summary>The corrective and preventive actions of a report, Status 'Y' when completed.</summary>
        Public Function GetPrevActions(ByVal serialNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PA_SLNO AS slno, PAC_ACTIONRECM AS ActionRecm, PAC_RESPONSIBILITY AS Responsibility, PAD_DUEDATE AS DueDate," &
                " PAC_REMARKS AS Remarks, PAC_STATUS AS Status FROM INCIDENT_PREV_ACTION WHERE IR_SLNO = @p0 ORDER BY PA_SLNO", serialNo)
        End Function

        ''' <summary>The root cause analysis team of a report.</summary>
        Public Function GetRCATeamMembers(ByVal serialNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT RT_SLNO AS slno, RTC_MEMBERID AS RcaMemberId, RTC_MEMBERNAME AS RcaMembers, RTC_DESIGNATION AS Designation" &
                " FROM INCIDENT_RCA_TEAM WHERE IR_SLNO = @p0 ORDER BY RT_SLNO", serialNo)
        End Function
    End Class
End Namespace
