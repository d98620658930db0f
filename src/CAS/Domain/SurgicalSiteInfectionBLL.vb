Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class SurgicalSiteInfectionBLL
        ''' <summary>The infection records of a surgical site infection request, in entry order, with the surgery's description.</summary>
        Public Function LoadPrevSurgicalSiteInfections(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal reqNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SRC_DESC, I.* FROM NS_SURGICALSITEINFECTION I LEFT JOIN NS_SSI_SURGERY S ON S.SRC_CODE = I.SRC_CODE" &
                " WHERE I.PT_NO = @p0 AND I.IP_NO = @p1 AND I.SIN_REQNO = @p2 ORDER BY I.SIN_SLNO", ptNo, ipNo, reqNo)
        End Function
    End Class
End Namespace
