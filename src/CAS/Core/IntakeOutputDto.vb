Namespace Cylaza.Mediware.CAS.Core
    Public Class IntakeOutputDto
    End Class
End Namespace
