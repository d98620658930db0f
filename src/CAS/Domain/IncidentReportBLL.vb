Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class IncidentReportBLL
        ''' <summary>The incident report of a serial number with its location; the page narrows by nothing else.</summary>
        Public Function GetIncidentReport(ByVal serialNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal unused1 As String,
                                          ByVal unused2 As String, ByVal unused3 As String, ByVal unused4 As String, ByVal unusedFlag As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT R.*, L.HLC_LOCATION FROM INCIDENT_REPORT R LEFT JOIN HOSPITAL_LOCATION L ON L.HL_CODE = R.HL_CODE WHERE R.IR_SLNO = @p0", serialNo)
        End Function

        ''' <summary>The incident types ticked on a report: category code and caption with each detail.</summary>
        Public Function LoadIncidents(ByVal unused1 As String, ByVal unused2 As String, ByVal serialNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.IM_CODE, M.IMC_DESC AS IMC_Desc, D.IDC_DESC FROM INCIDENT_REPORT_DETAIL D JOIN INCIDENT_MASTER M ON M.IM_CODE = D.IM_CODE" &
                " WHERE D.IR_SLNO = @p0 ORDER BY D.IRD_ID", serialNo)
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
