Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        ''' <summary>
        ''' The patient's registration row, with the age in years as PtAge. The page passes "" for the
        ''' other arguments, which are not read.
        ''' </summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal unused1 As String, ByVal unused2 As String, ByVal unused3 As String, ByVal unused4 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.*, COALESCE(EXTRACT(YEAR FROM AGE(CURRENT_DATE, P.PTD_DOB))::int, 0) AS PtAge FROM PATIENT P WHERE P.PT_NO = @p0", ptNo)
        End Function
    End Class
End Namespace
