Namespace Cylaza.Mediware.CAS.Domain
    Public Class UTIEntryBLL
    End Class
End Namespace
