Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSBedSoresentryformBLL
    End Class
End Namespace
