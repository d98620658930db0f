Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' The lines and tubes care forms of an admission: their serial numbers, the headlines the master
    ''' lists for each activity, and the activities recorded on each form.
    ''' </summary>
    Public Class LinesAndTubesCareBLL
        ''' <summary>The serial numbers (LCN_SLNO) of a form for the admission; only formSlno when it is given.</summary>
        Public Function GetFormSerialNo(ByVal form As String, ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal formSlno As String) As DataTable
            Return DataAccess.GetDataTable("SELECT LCN_SLNO FROM LT_FORM WHERE UPPER(LCC_FORMNAME) = UPPER(@p0) AND PT_NO = @p1 AND IP_NO = @p2 AND (@p3 = '' OR CAST(LCN_SLNO AS text) = @p3) ORDER BY LCN_SLNO", form, ptNo, ipNo, If(formSlno, ""))
        End Function

        ''' <summary>The headlines (LTC_SUBDESC) printed for an activity of a form, in their order.</summary>
        Public Function GetLeftHeadlines(ByVal form As String, ByVal activity As String) As DataTable
            Return DataAccess.GetDataTable("SELECT LTC_SUBDESC FROM LT_HEADLINE WHERE UPPER(LTC_FORMNAME) = UPPER(@p0) AND LTC_ACTIVITY = @p1 ORDER BY LTN_ORDER", form, activity)
        End Function

        Public Function GetPeripheralLines(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_PERIPHERALLINE", "LP", "", lcnSlno, active)
        End Function

        Public Function GetCentralVenousLines(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_CENTRALVENOUSLINE", "LV", "doc_name", lcnSlno, active)
        End Function

        Public Function GetArterialLine(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_ARTERIALLINE", "LA", "doc_name", lcnSlno, active)
        End Function

        Public Function GetNasoOrogastricTube(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_NASOOROGASTRICTUBE", "LN", "doc_name", lcnSlno, active)
        End Function

        Public Function GetUrinaryCatheter(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_URINARYCATHETER", "LU", "doc_name", lcnSlno, active)
        End Function

        Public Function GetDrainsTubes(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_DRAINTUBE", "LD", "doc_name", lcnSlno, active)
        End Function

        Public Function GetEndotrachealTubeCare(ByVal lcnSlno As String, ByVal active As String) As DataTable
            Return GetActivities("LT_ENDOTRACHEALTUBE", "LE", "InsertBy", lcnSlno, active)
        End Function

        ''' <summary>
        ''' The activities of one form serial whose active flag is the given one, in date order, with
        ''' Activity, the nurse name NR_NAME, the doctor name under doctorName (when the form has a
        ''' doctor) and the activity date as text "dd/MM/yyyy hh:mm AM".
        ''' </summary>
        Private Function GetActivities(ByVal table As String, ByVal prefix As String, ByVal doctorName As String, ByVal lcnSlno As String, ByVal active As String) As DataTable
            Dim sql As String = "SELECT A.*, A." & prefix & "C_ACTIVITY AS Activity, A." & prefix & "C_NURSENAME AS NR_NAME, TO_CHAR(A." & prefix & "D_ACTIVITYDATE, 'DD/MM/YYYY HH12:MI AM') AS ACTIVITYDATETEXT"
            If doctorName <> "" Then
                sql &= ", D.DOCNAME AS " & doctorName & " FROM " & table & " A LEFT JOIN DOCTOR D ON D.DO_CODE = A." & prefix & "C_DOCODE"
            Else
                sql &= " FROM " & table & " A"
            End If
            Dim dt As DataTable = DataAccess.GetDataTable(sql & " WHERE A.LCN_SLNO = CAST(@p0 AS integer) AND A." & prefix & "C_ACTIVE = @p1 ORDER BY A." & prefix & "D_ACTIVITYDATE, A." & prefix & "N_SLNO", lcnSlno, active)
            dt.Columns.Remove(prefix & "D_ACTIVITYDATE")
            dt.Columns("ACTIVITYDATETEXT").ColumnName = prefix & "D_ACTIVITYDATE"
            Return dt
        End Function
    End Class
End Namespace
