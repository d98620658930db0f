Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPConsultBLL
        ''' <summary>The admission as a consultation Dto; Nothing when there is no such admission.</summary>
        Public Function GetIPConsultation(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal consultDate As Date, ByVal unused1 As String, ByVal unused2 As String, ByVal unusedDate As Date) As IPConsultDto
            ' Only ipNo narrows the lookup; ptNo, doCode and consultDate are accepted but unread,
            ' so the Dto shows the stored admission.
            Dim dt As DataTable = Get_IPAdmissDetails(ipNo)
            If dt.Rows.Count = 0 Then Return Nothing
            ' Reads the first row only; IPNO comes from the argument, the other three from that
            ' row.
            Return New IPConsultDto With {.IPNO = ipNo, .PT_NO = Convert.ToString(dt.Rows(0)("PT_NO")), .DO_CODE = Convert.ToString(dt.Rows(0)("DO_CODE")), .IPD_DATE = CDate(dt.Rows(0)("IPD_DATE"))}
        End Function

        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            ' Matches on IP_NO alone, giving an empty table when no admission has that number.
            Return DataAccess.GetDataTable("SELECT IP_NO, PT_NO, DO_CODE, IPD_DATE FROM IP_ADMISSION WHERE IP_NO = @p0", ipNo)
        End Function
    End Class
End Namespace
