Namespace Cylaza.Mediware.CAS.Core
    Public Class NurseStationDto
    End Class
End Namespace
