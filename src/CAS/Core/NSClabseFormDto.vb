Namespace Cylaza.Mediware.CAS.Core
    Public Class NSClabseFormDto
    End Class
End Namespace
