Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        ''' <summary>The patient's registration row, with the age in years as PtAge.</summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.*, COALESCE(EXTRACT(YEAR FROM AGE(CURRENT_DATE, P.PTD_DOB))::int, 0) AS PtAge FROM PATIENT P WHERE P.PT_NO = @p0", ptNo)
        End Function
    End Class
End Namespace
