Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class NSBloodTransfusionMonitoringBLL
        ''' <summary>
        ''' The transfusions of a patient's admission (of one bag when a bag number is given), newest
        ''' first, with one row per monitoring reading; a transfusion with no reading gives one row
        ''' with BMN_CNT empty.
        ''' </summary>
        Public Function LoadBloodTMDetailsForPrint(ByVal ptNo As String, ByVal ipNo As String, ByVal bagNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.BMC_CONTRANTAKEN, M.BCC_COMPONENTNAME, M.BLDGROUPNAME, M.BMC_FOLLOWINSTRUCT, M.BMC_BAGNO," &
                " M.BMD_BAGDATEOFCOLLECTION, M.BMD_BAGDATEOFEXPIRY, M.BAGBLDGROUP, M.BMC_CHILLS, M.BMC_DYSPNOEA, M.BMC_FEVER, M.BMC_HEMOGLOBINURIA," &
                " M.BMC_HYPOTENSION, M.BMC_OLIGURIAANURIA, M.BMC_PAINATTRANSFUSION, M.BMC_SHOCK, M.BMC_URTICARIA," &
                " R.BMN_CNT, R.BMD_TIME, R.BMN_PULSE, R.BMN_BP, R.BMN_TEMP, R.BMN_RESP" &
                " FROM BLOOD_TRANSFUSION M LEFT JOIN BLOOD_TRANSFUSION_READING R ON R.BMN_SLNO = M.BMN_SLNO" &
                " WHERE M.PT_NO = @p0 AND M.IP_NO = @p1 AND (COALESCE(CAST(@p2 AS text), '') = '' OR M.BMC_BAGNO = @p2)" &
                " ORDER BY M.BMD_DATE DESC, M.BMN_SLNO, R.BMN_CNT", ptNo, ipNo, bagNo)
        End Function
    End Class
End Namespace
