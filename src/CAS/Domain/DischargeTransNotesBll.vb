Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class DischargeTransNotesBll
        ''' <summary>The vital signs taken during an admission, latest first.</summary>
        Public Function LoadVitals(ByVal ipNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT VTD_DATE, TEMPERATURE, PULSE, RESPIRATION, SPO2, SBP FROM NS_VITALS WHERE IP_NO = @p0 ORDER BY VTD_DATE DESC", ipNo)
        End Function
    End Class
End Namespace
