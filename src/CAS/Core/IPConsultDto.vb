Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Built by IPConsultBLL.GetIPConsultation from the first admission row; strings start as
    ''' Nothing.
    ''' </summary>
    Public Class IPConsultDto
        Public Property IPNO As String
        Public Property PT_NO As String
        Public Property DO_CODE As String
        Public Property IPD_DATE As Date
    End Class
End Namespace
