Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NurseStationBLL
        ''' <summary>The nurse parameters of an outlet; defaults when the outlet has none.</summary>
        Public Function GetNurseParam(ByVal outlet As String) As NurseStationDto
            Dim dto As New NurseStationDto
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT SHOWBLADDERIRRGN FROM NURSE_STATION_PARAM WHERE OUTLET = @p0", outlet)
            If dt.Rows.Count > 0 Then dto.SHOWBLADDERIRRGN = CBool(dt.Rows(0)("SHOWBLADDERIRRGN"))
            Return dto
        End Function

        ''' <summary>The blood sugar readings of an admission on one day in time order, date and time as text.</summary>
        Public Function GetBloodSugarChart(ByVal ipNo As String, ByVal chartDate As Date, ByVal unused As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT TO_CHAR(BSC_DATE, 'DD/MM/YYYY') AS BSC_DATE, TIME_TYPE, TO_CHAR(RES_TIME, 'HH24:MI') AS RES_TIME, BLOOD_SUGAR," &
                " URINE_KETO, INSU_TYPE, INSU_DOSE, USC_NAME, VERIFYUSER FROM BLOOD_SUGAR_CHART WHERE IPNO = @p0 AND BSC_DATE = CAST(@p1 AS date) ORDER BY RES_TIME, BSC_SLNO",
                ipNo, chartDate)
        End Function
    End Class
End Namespace
