Namespace Cylaza.Mediware.CAS.Domain
    Public Class DischargeTransNotesBll
    End Class
End Namespace
