Namespace Cylaza.Mediware.CAS.Domain
    Public Class LinesAndTubesCareBLL
    End Class
End Namespace
