Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Conditions for a BLL's Retrieve: field, operator and value, all joined with AND.</summary>
    Public Class Criteria
        Public ReadOnly Items As New List(Of String())

        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As String, ByVal conjunction As String)
            Items.Add({field, op, value})
        End Sub
    End Class
End Namespace
