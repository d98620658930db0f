Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class UnusualIncidentBLL
        ''' <summary>One unusual incident with the names of its house surgeon, registrar and physician.</summary>
        Public Function LoadReports(ByVal slno As String) As DataTable
            ' DOCTOR is joined three times under separate aliases, one per role code. The LEFT
            ' JOINs keep the incident when a code is null or unmatched, and the name is then
            ' DBNull. Each incident gives one row only while each DO_CODE appears once in DOCTOR.
            Return DataAccess.GetDataTable("SELECT U.UID_DATEOFINCI, U.UID_DATEOFREPORT, U.UIC_INCIDESC, U.UIC_INCIIMMREMACTTAKEN," &
                " H.DOCNAME AS Hsdoc, R.DOCNAME AS Registrar, P.DOCNAME AS Physician, U.UIC_SRACTIONAPP, U.UIC_SRCAUSEINCI," &
                " U.UIC_SRINCIREPEATED, U.UIC_SRINDRESPOSIBLE, U.UIC_SRFURCOMMENTS, U.UIC_SRNUREDUCOMMENTS" &
                " FROM UNUSUAL_INCIDENT U LEFT JOIN DOCTOR H ON H.DO_CODE = U.UIC_HSDOCODE LEFT JOIN DOCTOR R ON R.DO_CODE = U.UIC_REGDOCODE" &
                " LEFT JOIN DOCTOR P ON P.DO_CODE = U.UIC_PHYDOCODE WHERE U.UI_SLNO = @p0", slno)
        End Function
    End Class
End Namespace
