Namespace Cylaza.Mediware.CAS.Domain
    Public Class IncidentReportBLL
    End Class
End Namespace
