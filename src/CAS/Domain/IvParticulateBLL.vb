Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class IvParticulateBLL
        ''' <summary>A particulate matter report of a patient's admission, by its serial number.</summary>
        Public Function Loadpreviousdetails(ByVal ptNo As String, ByVal ipNo As String, ByVal slNo As String) As DataTable
            ' Patient, admission and serial number must all match, so a report filed under another
            ' patient or admission is not returned. IPC_MEDICINE comes back as MEDICINE, while
            ' other columns keep their names. No match gives an empty table.
            Return DataAccess.GetDataTable("SELECT IPC_SOLUTION, IPC_BATCHNO, IPC_COMPANY, IPC_MEDICINEADDED, IPC_MEDICINE AS MEDICINE, IPD_STARTTIME, IPD_PARTICLENOTICED," &
                " IPC_STARTEDPERSON, IPC_NOTICEDPERSON, IPC_ACTIONDISCONTINUE, IPC_ACTIONSEAL, IPC_ACTIONSENDNS, IPC_ACTIONINFORM, IPD_DATE, IPC_STATUS," &
                " IPC_RECEIVEPERSON, IPD_RECEIPTDATE, IPC_PHARMACYACTION, IPC_SUPERVISORINFORM, IPC_FINALREPORT, IPC_NSINFORM" &
                " FROM IV_PARTICULATE WHERE PT_NO = @p0 AND IP_NO = @p1 AND IPN_SLNO = @p2", ptNo, ipNo, slNo)
        End Function
    End Class
End Namespace
