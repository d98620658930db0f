Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class IntakeOutputBLL
        Private Const IntakeSum As String = "E.VALUE_ORA + E.VALUE_PAR + E.VALUE_OTH + E.IN_BLADDERVALUE"
        Private Const OutputSum As String = "E.NGTOUT + E.OUT_NGT + E.OUT_DRAIN1 + E.OUT_DRAIN2 + E.OUT_DRAIN3 + E.OUT_DRAIN4 + E.OUT_URINE + E.OUT_OTHVALUE + E.OUT_BLADDERVALUE"

        ''' <summary>
        ''' The day summaries of an admission, newest first (ROWSLNO 1 = newest), INDATE as dd/MM/yyyy
        ''' text with the day's intake, output and balance; only the day dto.INDATE when singleDay.
        ''' </summary>
        Public Function GetInOutSummary(ByVal dto As IntakeOutputDto, ByVal singleDay As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SLNO, TO_CHAR(S.INDATE, 'DD/MM/YYYY') AS INDATE, S.WEIGHT," &
                " COALESCE(SUM(" & IntakeSum & "), 0) AS INTAKE_SUM, COALESCE(SUM(" & OutputSum & "), 0) AS OUTPUT_SUM," &
                " COALESCE(SUM(" & IntakeSum & " - (" & OutputSum & ")), 0) AS BALANCE, ROW_NUMBER() OVER (ORDER BY S.INDATE DESC) AS ROWSLNO" &
                " FROM INOUT_SUMMARY S LEFT JOIN INOUT_ENTRY E ON E.SLNO = S.SLNO" &
                " WHERE S.IPNO = @p0 AND (NOT @p1 OR S.INDATE = CAST(@p2 AS date)) GROUP BY S.SLNO, S.INDATE, S.WEIGHT ORDER BY S.INDATE DESC",
                dto.IPNO, singleDay, dto.INDATE)
        End Function

        ''' <summary>
        ''' The entries of the day summary dto.SLNO, newest first, with INTIME as display text; callFromPR
        ''' (True from the CallFrom=PR slip) does not change the result.
        ''' </summary>
        Public Function GetInoutEntryDetails(ByVal dto As IntakeOutputDto, ByVal callFromPR As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT E.*, TO_CHAR(E.INTAKETIME, 'DD/MM/YYYY HH12:MI AM') AS INTIME FROM INOUT_ENTRY E" &
                " WHERE E.SLNO = CAST(@p0 AS integer) ORDER BY E.INTAKETIME DESC", dto.SLNO)
        End Function

        ''' <summary>The item master row (column ITEM) of an item id in a category such as FIRSTIN or FOURTHOUT.</summary>
        Public Function GetInOutItem(ByVal unused1 As String, ByVal unused2 As String, ByVal category As String, ByVal active As String, ByVal itemId As String, ByVal unused3 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT ITEM_ID, CATEGORY, ITEM FROM INOUT_ITEM WHERE CATEGORY = @p0 AND ACTIVE = @p1 AND ITEM_ID = CAST(@p2 AS integer)", category, active, itemId)
        End Function

        ''' <summary>
        ''' The infusion and transfusion quantity given to an admission from fromTime up to (not including)
        ''' toTime; callFromPR (True from the CallFrom=PR slip) does not change the result.
        ''' </summary>
        Public Function GetTotalInfusionTransQty(ByVal ipNo As String, ByVal fromTime As Date, ByVal toTime As Date, ByVal callFromPR As Boolean) As Double
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT COALESCE(SUM(QTY), 0) AS QTY FROM INFUSION_TRANSFUSION WHERE IPNO = @p0 AND GIVENTIME >= @p1 AND GIVENTIME < @p2", ipNo, fromTime, toTime)
            Return Convert.ToDouble(dt.Rows(0)("QTY"))
        End Function
    End Class
End Namespace
