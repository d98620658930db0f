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
            For Each c As String() In criteria.Items
                where.Add(Fields(c(0)) & " " & c(1) & " @p" & values.Count)
                values.Add(c(2))
            Next
            Dim dt As DataTable = DataAccess.GetDataTable(SelectDoctor & If(where.Count > 0, " WHERE " & String.Join(" AND ", where), ""), values.ToArray())
            Return dt.AsEnumerable().Select(Function(r) New DoctorDto With {
                .DocName = Convert.ToString(r("DOCNAME")), .DocQualification = Convert.ToString(r("DOCQUALIFICATION")),
                .Speciality = Convert.ToString(r("DOCSPECIALITY")), .DepartmentName = Convert.ToString(r("DEPARTMENTNAME"))}).ToList()
        End Function

        ''' <summary>The doctors that meet a WHERE condition on the doctor table, aliased A.</summary>
        Public Function GetDatatable(ByVal where As String, ByVal orderBy As String, ByVal a As String, ByVal b As String) As DataTable
            Return DataAccess.GetDataTable(SelectDoctor & " WHERE " & where)
        End Function
    End Class
End Namespace
