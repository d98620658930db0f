Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSMedRefundReqBLL
    End Class
End Namespace
