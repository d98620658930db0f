Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSClabsiFormBLL
        ''' <summary>The CLABSI forms of an admission (only the given one when a serial number is passed), dates as dd/mm/yyyy text.</summary>
        Public Function LoadClabsiFormDetailsPrint(ByVal ptNo As String, ByVal ipNo As String, ByVal slNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CFN_SLNO, CFC_DIAGNOSIS, TO_CHAR(CFD_DEVICEDATE, 'DD/MM/YYYY') AS CFD_DEVICEDATE, CFC_DEVICEPLACE, CFN_CENTRALLINEDAYS," &
                " TO_CHAR(CFD_EVENTDATE, 'DD/MM/YYYY') AS CFD_EVENTDATE, CFC_PATIENTHISTORY FROM NS_CLABSI_FORM" &
                " WHERE PT_NO = @p0 AND IP_NO = @p1 AND (COALESCE(CAST(@p2 AS text), '') = '' OR CFN_SLNO = CAST(@p2 AS text)) ORDER BY CFN_SLNO DESC", ptNo, ipNo, slNo)
        End Function

        ''' <summary>The lab rows of a CLABSI form, in entry order.</summary>
        Public Function LoadClabsiDetails(ByVal slNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT TO_CHAR(CDD_DATE, 'DD/MM/YYYY') AS clabsidetldate, CDC_TLC AS TLC, CDC_FEVER AS Fever, CDC_SPECIMEN AS Specimen, CDC_CULTUREREPORT AS CultureReport" &
                " FROM NS_CLABSI_DETAIL WHERE CFN_SLNO = @p0 ORDER BY CDN_SLNO", slNo)
        End Function

        ''' <summary>The antibiotic history of a CLABSI form, in entry order.</summary>
        Public Function LoadAntibioticDetails(ByVal slNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT TO_CHAR(CAD_DATE, 'DD/MM/YYYY') AS ABDate, TO_CHAR(CAD_STARTEDON, 'DD/MM/YYYY') AS ABStartedon, TO_CHAR(CAD_STOPPEDON, 'DD/MM/YYYY') AS ABStoppedon, CAN_DAYS AS Noofdays" &
                " FROM NS_CLABSI_ANTIBIOTIC WHERE CFN_SLNO = @p0 ORDER BY CAN_SLNO", slNo)
        End Function
    End Class
End Namespace
