Namespace Cylaza.Mediware.CAS.Domain
    Public Class MewsChartBLL
    End Class
End Namespace
