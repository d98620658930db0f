Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSBedSoresentryformBLL
        ''' <summary>The bed-sore records of an admission, only the given one when a serial number is passed.</summary>
        Public Function LoadBedSoresDetailsforPrint(ByVal ptNo As String, ByVal ipNo As String, ByVal slNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT * FROM NS_BEDSORE WHERE PT_NO = @p0 AND IP_NO = @p1 AND (COALESCE(CAST(@p2 AS text), '') = '' OR BSN_SLNO = CAST(@p2 AS text)) ORDER BY BSN_SLNO DESC", ptNo, ipNo, slNo)
        End Function
    End Class
End Namespace
