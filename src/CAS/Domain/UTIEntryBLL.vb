Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class UTIEntryBLL
        ''' <summary>The UTI entry of a request.</summary>
        Public Function LoadPrevUTIEntryView(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal reqNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT * FROM NS_UTI_ENTRY WHERE PT_NO = @p0 AND IP_NO = @p1 AND UEN_REQNO = @p2", ptNo, ipNo, reqNo)
        End Function

        ''' <summary>The lab results recorded for an admission, oldest first.</summary>
        Public Function LoadMappedProcedureResults(ByVal ptNo As String, ByVal ipNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT TSD_ENTDATE, PD_CODE, TSC_RESULT, TSN_RESULT FROM NS_UTI_LABRESULT WHERE PT_NO = @p0 AND IP_NO = @p1 ORDER BY TSD_ENTDATE", ptNo, ipNo)
        End Function

        ''' <summary>The antibiotics given under a UTI request, in entry order.</summary>
        Public Function LoadPrevUTIAntibioEntry(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal reqNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.UAC_NAME, A.UAD_STARTDATE, A.UAD_STOPDATE, A.UAC_DAYS FROM NS_UTI_ANTIBIOTIC A JOIN NS_UTI_ENTRY E ON E.UEN_REQNO = A.UEN_REQNO" &
                " WHERE E.PT_NO = @p0 AND E.IP_NO = @p1 AND A.UEN_REQNO = @p2 ORDER BY A.UAN_SLNO", ptNo, ipNo, reqNo)
        End Function

        ''' <summary>The lab procedures set up as the UTI form's result columns, in column order.</summary>
        Public Function LoadMappedProcedures() As DataTable
            Return DataAccess.GetDataTable("SELECT PD_CODE AS ProCode, PD_DESC AS ProDesc FROM NS_UTI_PROCEDURE ORDER BY UPN_ORDER")
        End Function
    End Class
End Namespace
