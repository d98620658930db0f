Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class DoctorBLL
        Private Const SelectDoctor As String = "SELECT A.DO_CODE, A.SALUTALIAS, A.DOCNAME, A.DOCQUALIFICATION, A.DOCSPECIALITY, A.DEPARTMENTNAME FROM DOCTOR A"
        Private Shared ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"DoCode", "A.DO_CODE"}}

        ''' <summary>The doctors that meet every condition of the criteria.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of DoctorDto)
            Dim where As New List(Of String)
            Dim values As New List(Of Object)
            For Each condition As String() In criteria.Items
                where.Add(Fields(condition(0)) & " " & condition(1) & " @p" & values.Count)
                values.Add(condition(2))
            Next
            Dim dt As DataTable = DataAccess.GetDataTable(SelectDoctor & If(where.Count > 0, " WHERE " & String.Join(" AND ", where), ""), values.ToArray())
            Return dt.AsEnumerable().Select(Function(r) New DoctorDto With {
                .DocName = Convert.ToString(r("DOCNAME")), .DocQualification = Convert.ToString(r("DOCQUALIFICATION")),
                .Speciality = Convert.ToString(r("DOCSPECIALITY")), .DepartmentName = Convert.ToString(r("DEPARTMENTNAME"))}).ToList()
        End Function

        ''' <summary>
        ''' The doctors that meet a WHERE condition on the doctor table, aliased A. The page passes "" for
        ''' the other arguments, which are not read.
        ''' </summary>
        Public Function GetDatatable(ByVal where As String, ByVal orderBy As String, ByVal unused1 As String, ByVal unused2 As String) As DataTable
            Return DataAccess.GetDataTable(SelectDoctor & " WHERE " & where)
        End Function
    End Class
End Namespace
