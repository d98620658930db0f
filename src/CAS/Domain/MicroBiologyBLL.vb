Namespace Cylaza.Mediware.CAS.Domain
    Public Class MicroBiologyBLL
    End Class
End Namespace
