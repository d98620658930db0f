Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Every property starts as an empty string, so none reads as Nothing unless assigned.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property FtpImagePath As String = ""
        Public Property FtpUserName As String = ""
        Public Property FtpPassword As String = ""
        Public Property WebImagePath As String = ""
    End Class
End Namespace
