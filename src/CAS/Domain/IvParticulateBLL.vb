Namespace Cylaza.Mediware.CAS.Domain
    Public Class IvParticulateBLL
    End Class
End Namespace
