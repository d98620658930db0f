Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSBloodTransfusionMonitoringBLL
        ''' <summary>
        ''' One transfusion of a patient's admission (of the bag given, else the newest), with one row
        ''' per monitoring reading; a transfusion with no reading gives one row with BMN_CNT empty.
        ''' </summary>
        Public Function LoadBloodTMDetailsForPrint(ByVal ptNo As String, ByVal ipNo As String, ByVal bagNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.BMC_CONTRANTAKEN, M.BCC_COMPONENTNAME, M.BLDGROUPNAME, M.BMC_FOLLOWINSTRUCT, M.BMC_BAGNO," &
                " M.BMD_BAGDATEOFCOLLECTION, M.BMD_BAGDATEOFEXPIRY, M.BAGBLDGROUP, M.BMC_CHILLS, M.BMC_DYSPNOEA, M.BMC_FEVER, M.BMC_HEMOGLOBINURIA," &
                " M.BMC_HYPOTENSION, M.BMC_OLIGURIAANURIA, M.BMC_PAINATTRANSFUSION, M.BMC_SHOCK, M.BMC_URTICARIA," &
                " R.BMN_CNT, R.BMD_TIME, R.BMN_PULSE, R.BMN_BP, R.BMN_TEMP, R.BMN_RESP" &
                " FROM BLOOD_TRANSFUSION M LEFT JOIN BLOOD_TRANSFUSION_READING R ON R.BMN_SLNO = M.BMN_SLNO" &
                " WHERE M.BMN_SLNO = (SELECT T.BMN_SLNO FROM BLOOD_TRANSFUSION T WHERE T.PT_NO = @p0 AND T.IP_NO = @p1" &
                " AND (COALESCE(CAST(@p2 AS text), '') = '' OR T.BMC_BAGNO = @p2) ORDER BY T.BMD_DATE DESC, T.BMN_SLNO LIMIT 1)" &
                " ORDER BY R.BMN_CNT", ptNo, ipNo, bagNo)
        End Function
    End Class
End Namespace
