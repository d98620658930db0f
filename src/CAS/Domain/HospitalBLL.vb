Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The hospital master; the page only creates it.</summary>
    Public Class HospitalBLL
    End Class
End Namespace
