Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The CLABSI form; the page only creates it.</summary>
    Public Class NSClabsiFormDto
    End Class
End Namespace
