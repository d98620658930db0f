Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The bed-sore entry form; the page only creates it.</summary>
    Public Class NSBedSoresentryformDto
    End Class
End Namespace
