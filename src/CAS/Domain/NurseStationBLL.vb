Namespace Cylaza.Mediware.CAS.Domain
    Public Class NurseStationBLL
    End Class
End Namespace
