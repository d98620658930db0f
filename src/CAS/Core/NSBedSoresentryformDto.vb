Namespace Cylaza.Mediware.CAS.Core
    Public Class NSBedSoresentryformDto
    End Class
End Namespace
