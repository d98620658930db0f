Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The CLABSI form; the page only creates it.</summary>
    Public Class NSClabseFormDto
    End Class
End Namespace
