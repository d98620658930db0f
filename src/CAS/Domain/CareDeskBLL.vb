Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The care desk; the page only declares and creates it.</summary>
    Public Class CareDeskBLL
    End Class
End Namespace
