Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSMedRefundReqBLL
        ''' <summary>
        ''' The medicines asked back for refund on an admission (on one request when its number is
        ''' given), one row per item, in request and item order.
        ''' </summary>
        Public Function LoadMedRefundRequestList(ByVal ipNo As String, ByVal reqNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.MRQ_SLNO, R.MRD_DATE, I.ITC_DESC, I.MRN_QTY, I.MRN_LOOSE" &
                " FROM MED_REFUND_REQUEST R JOIN MED_REFUND_ITEM I ON I.MRQ_SLNO = R.MRQ_SLNO" &
                " WHERE R.IP_NO = @p0 AND (COALESCE(CAST(@p1 AS text), '') = '' OR R.MRQ_SLNO = @p1)" &
                " ORDER BY R.MRD_DATE, R.MRQ_SLNO, I.MRN_ITEMSLNO", ipNo, reqNo)
        End Function
    End Class
End Namespace
