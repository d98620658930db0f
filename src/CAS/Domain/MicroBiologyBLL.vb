Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class MicroBiologyBLL
        ''' <summary>
        ''' One microbiology request (test, patient, admission, prescription serial) with one row per
        ''' specimen asked for; a request with no specimen gives one row with PMN_SLNO empty.
        ''' </summary>
        Public Function GetSpecimens(ByVal pdCode As String, ByVal ptNo As String, ByVal ipNo As String, ByVal prSlNo As String, ByVal unused As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.PMC_REQTYPE, R.PMC_CLINICALNOTES, R.PMC_ANTIBIOTIC, R.PMD_REQDATE, S.PMN_SLNO, S.PMC_REMARKS" &
                " FROM MICRO_REQUEST R LEFT JOIN MICRO_REQUEST_SPECIMEN S ON S.PR_SLNO = R.PR_SLNO AND S.PD_CODE = R.PD_CODE" &
                " WHERE R.PD_CODE = @p0 AND R.PT_NO = @p1 AND R.IP_NO = @p2 AND R.PR_SLNO = @p3 ORDER BY S.PMN_SLNO", pdCode, ptNo, ipNo, prSlNo)
        End Function

        ''' <summary>The specimens for direct smear and culture, grouped by their type.</summary>
        Public Function GetMicroBiologySpecimens() As DataTable
            Return DataAccess.GetDataTable("SELECT MS_SLNO AS SLNO_SPECIMENS, DESCRIPTION, MS_TYPE AS type FROM MICRO_SPECIMEN WHERE MS_SPECIAL = 'N' ORDER BY MS_TYPE, MS_SLNO")
        End Function

        ''' <summary>The special specimens, grouped by their type.</summary>
        Public Function GetMicroBiologySpecialSpecimens() As DataTable
            Return DataAccess.GetDataTable("SELECT MS_SLNO AS SLNO_SPECIAL, DESCRIPTION, MS_TYPE AS type FROM MICRO_SPECIMEN WHERE MS_SPECIAL = 'Y' ORDER BY MS_TYPE, MS_SLNO")
        End Function

        ''' <summary>The histopathology request of a patient's admission for a test, doctor and prescription.</summary>
        Public Function GetPathologyRequest(ByVal ptNo As String, ByVal ipNo As String, ByVal pdCode As String, ByVal doCode As String, ByVal prSlNo As String, ByVal npdCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PA_HISTORY, PA_RADIOLOGY, PA_ENDOSCOPY, PA_CLINICAL, SURGERY_DATE, PA_SPECMEN, PA_SPEC1, PA_SPEC2, PA_SPEC3," &
                " PA_SPEC4, PA_SPEC5, PA_SPEC6, PA_SPEC7, PA_SPEC8, PA_SPEC9, COMMENTS FROM PATHOLOGY_REQUEST" &
                " WHERE PT_NO = @p0 AND IP_NO = @p1 AND PD_CODE = @p2 AND DO_CODE = @p3 AND PR_SLNO = @p4 AND NPD_CODE = @p5", ptNo, ipNo, pdCode, doCode, prSlNo, npdCode)
        End Function
    End Class
End Namespace
