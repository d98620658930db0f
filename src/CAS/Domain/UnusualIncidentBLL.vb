Namespace Cylaza.Mediware.CAS.Domain
    Public Class UnusualIncidentBLL
    End Class
End Namespace
