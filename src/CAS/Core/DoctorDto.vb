Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Filled by DoctorBLL.Retrieve; Convert.ToString turns a database null into an empty string.
    ''' </summary>
    Public Class DoctorDto
        Public Property DocName As String = ""
        Public Property DocQualification As String = ""
        Public Property Speciality As String = ""
        Public Property DepartmentName As String = ""
    End Class
End Namespace
