Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Database-side helpers; date parsing is GenFunction's.</summary>
    Public Class ClassDbFunctions
        ''' <summary>
        ''' Creates a new GenFunction on each call, so parsing is exact and culture-invariant, and
        ''' result keeps its value on failure.
        ''' </summary>
        Public Function ConvertToDate(ByVal value As String, ByRef result As Date, ByVal format As String) As Boolean
            Return New GenFunction().ConvertToDate(value, result, format)
        End Function
    End Class
End Namespace
