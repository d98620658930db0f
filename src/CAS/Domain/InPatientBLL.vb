Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class InPatientBLL
        ''' <summary>One admission with its patient, age, doctor, room and bed.</summary>
        Public Function GetInPatientInfo(ByVal ipNo As String) As DataTable
            ' The inner join drops an admission with no patient row, while the left join keeps one
            ' without a doctor and leaves DoctorName null. Age comes from PostgreSQL AGE between
            ' birth and admission date: born 2000-03-10 and admitted 2024-05-15 gives YearAge 24,
            ' MonthAge 2, DayAge 5. A null birth date gives 0 for each.
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS InPatient_ID, P.PTC_TITLE || ' ' || P.PTC_PTNAME AS PatientName, P.PTC_SEX AS Sex," &
                " COALESCE(EXTRACT(YEAR FROM AGE(I.IPD_DATE::date, P.PTD_DOB))::int, 0) AS YearAge, COALESCE(EXTRACT(MONTH FROM AGE(I.IPD_DATE::date, P.PTD_DOB))::int, 0) AS MonthAge," &
                " COALESCE(EXTRACT(DAY FROM AGE(I.IPD_DATE::date, P.PTD_DOB))::int, 0) AS DayAge, I.IPD_DATE AS AdmitDate, D.DOCNAME AS DoctorName," &
                " I.NURSINGSTATION AS NursingStation, I.RMC_DESC, I.BEDNO AS BedNo" &
                " FROM IP_ADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE WHERE I.IP_NO = @p0", ipNo)
        End Function

        ''' <summary>The admissions of a patient, newest first.</summary>
        Public Function GetPatientAdmissionsList(ByVal ptNo As String) As DataTable
            ' Sorted by admission date, so row 0 is the latest admission.
            Return DataAccess.GetDataTable("SELECT IP_NO, PT_NO, IPD_DATE FROM IP_ADMISSION WHERE PT_NO = @p0 ORDER BY IPD_DATE DESC", ptNo)
        End Function
    End Class
End Namespace
