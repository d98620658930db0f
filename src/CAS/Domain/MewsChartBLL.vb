Imports System.Globalization
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' The Modified Early Warning Score chart: vital readings of an admission scored against the MEWS
    ''' master (vital types and the score of each range of values).
    ''' </summary>
    Public Class MewsChartBLL
        ''' <summary>"True" when the master holds a vital type with score ranges, else "False".</summary>
        Public Function CheckMewsChartConfig() As String
            Return (DataAccess.GetDataTable("SELECT 1 FROM MEWS_VITALTYPE T WHERE EXISTS (SELECT 1 FROM MEWS_SCORE S WHERE S.MVC_CODE = T.MVC_CODE) LIMIT 1").Rows.Count > 0).ToString()
        End Function

        ''' <summary>"True" when score ranges exist for the vital type (for any vital type when the code is empty).</summary>
        Public Function CheckMewsScoreConfig(ByVal vitalCode As String) As String
            Return (DataAccess.GetDataTable("SELECT 1 FROM MEWS_SCORE WHERE @p0 = '' OR MVC_CODE = @p0 LIMIT 1", If(vitalCode, "")).Rows.Count > 0).ToString()
        End Function

        ''' <summary>
        ''' The readings of the admission between the two dates: table 0 holds one row per reading with
        ''' its score (MSN_SCORE, DBNull when no range holds the value) and whether the vital is scored
        ''' (MEWSVITAL); table 1 the distinct reading times in order with rownumber 1..N. Vital types
        ''' without score ranges are included only when allVitalReq is "Y".
        ''' </summary>
        Public Function GetVitalTypes(ByVal ipNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal allVitalReq As String) As DataSet
            Dim vitals As DataTable = DataAccess.GetDataTable("SELECT E.MVC_CODE, T.MVC_DESC, E.MED_DATE, E.MEN_VALUE, " &
                "(SELECT MAX(S.MSN_SCORE) FROM MEWS_SCORE S WHERE S.MVC_CODE = E.MVC_CODE AND E.MEN_VALUE BETWEEN S.MSN_FROM AND S.MSN_TO) AS MSN_SCORE, " &
                "EXISTS (SELECT 1 FROM MEWS_SCORE S WHERE S.MVC_CODE = E.MVC_CODE) AS MEWSVITAL " &
                "FROM MEWS_VITALENTRY E JOIN MEWS_VITALTYPE T ON T.MVC_CODE = E.MVC_CODE " &
                "WHERE E.IP_NO = @p0 AND E.MED_DATE BETWEEN @p1 AND @p2 " &
                "AND (COALESCE(CAST(@p3 AS text), '') = 'Y' OR EXISTS (SELECT 1 FROM MEWS_SCORE S WHERE S.MVC_CODE = E.MVC_CODE)) " &
                "ORDER BY T.MVN_ORDER, T.MVC_DESC, E.MED_DATE", ipNo, fromDate, toDate, allVitalReq)
            Dim dates As DataTable = New DataView(vitals, "", "MED_DATE", DataViewRowState.CurrentRows).ToTable("Dates", True, "MED_DATE")
            dates.Columns.Add("rownumber", GetType(Integer))
            For i As Integer = 0 To dates.Rows.Count - 1
                dates.Rows(i)("rownumber") = i + 1
            Next
            Dim ds As New DataSet
            ds.Tables.Add(vitals)
            ds.Tables.Add(dates)
            Return ds
        End Function

        ''' <summary>
        ''' The rows of the chart for the given reading times: date and time headings, one row per vital
        ''' type with its value at each time, and the MEWS score (the sum of the scores) of each time.
        ''' Sets errorFlag when a scored vital has a value outside every range.
        ''' </summary>
        Public Function GetContentToDisplay(ByVal vitals As DataTable, ByVal dates As DataTable, ByRef errorFlag As Boolean) As String
            Dim sb As New Text.StringBuilder
            Dim times As List(Of Date) = dates.AsEnumerable().Select(Function(r) CDate(r("MED_DATE"))).ToList()
            Dim totals(times.Count - 1) As Integer
            sb.Append("<tr><th>Date</th>")
            For Each time As Date In times
                sb.Append("<th>" & time.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</th>")
            Next
            sb.AppendLine("</tr>")
            sb.Append("<tr><th>Time</th>")
            For Each time As Date In times
                sb.Append("<th>" & time.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "</th>")
            Next
            sb.AppendLine("</tr>")
            For Each code As String In vitals.AsEnumerable().Select(Function(r) r("MVC_CODE").ToString()).Distinct()
                Dim readings As List(Of DataRow) = vitals.AsEnumerable().Where(Function(r) r("MVC_CODE").ToString() = code).ToList()
                sb.Append("<tr><td>" & HttpUtility.HtmlEncode(readings(0)("MVC_DESC").ToString()) & "</td>")
                For i As Integer = 0 To times.Count - 1
                    Dim time As Date = times(i)
                    Dim reading As DataRow = readings.FirstOrDefault(Function(r) CDate(r("MED_DATE")) = time)
                    If reading Is Nothing Then
                        sb.Append("<td></td>")
                    Else
                        If Not IsDBNull(reading("MSN_SCORE")) Then
                            totals(i) += CInt(reading("MSN_SCORE"))
                        ElseIf CBool(reading("MEWSVITAL")) Then
                            errorFlag = True
                        End If
                        sb.Append("<td class='mewsscore" & reading("MSN_SCORE").ToString() & "'>" & CDec(reading("MEN_VALUE")).ToString(CultureInfo.InvariantCulture) & "</td>")
                    End If
                Next
                sb.AppendLine("</tr>")
            Next
            sb.Append("<tr><th>MEWS Score</th>")
            For Each total As Integer In totals
                sb.Append("<th>" & total & "</th>")
            Next
            sb.AppendLine("</tr>")
            Return sb.ToString()
        End Function
    End Class
End Namespace
