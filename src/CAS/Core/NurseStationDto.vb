Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Holds a single flag, False until a caller sets it True.
    ''' </summary>
    Public Class NurseStationDto
        Public Property SHOWBLADDERIRRGN As Boolean = False
    End Class
End Namespace
