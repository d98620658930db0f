Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSClabseFormBLL
    End Class
End Namespace
