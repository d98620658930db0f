Namespace Cylaza.Mediware.CAS.Domain
    Public Class IntakeOutputBLL
    End Class
End Namespace
