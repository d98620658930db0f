Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' IntakeOutputBLL reads IPNO and INDATE for summaries, SLNO for entries.
    ''' </summary>
    Public Class IntakeOutputDto
        Public Property SLNO As String = ""
        Public Property IPNO As String = ""
        Public Property INDATE As Date
    End Class
End Namespace
