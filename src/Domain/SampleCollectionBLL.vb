Namespace Cylaza.Sysatro.CAS.Domain

    Public Class SampleCollectionBLL

        ''' <summary>
        ''' The procedures on the bill (and bill serial, when given) in the hospital, within the
        ''' quoted, comma-separated procedure groups (none when the list is empty): Main, Sub and
        ''' PD_CODE (the main procedure's code). Flag "Y" gives one row per main procedure, any
        ''' other one row per test.
        ''' </summary>
        Public Function GetBillDetailsByBillNo(ByVal BillNo As String, ByVal BillSlno As String, ByVal HoCode As String, ByVal GroupList As String, ByVal Flag As String) As DataTable
            Return GetDataTable(If(Flag = "Y", "SELECT DISTINCT mp.pdc_desc AS main, mp.pdc_desc AS sub,", "SELECT mp.pdc_desc AS main, sp.pdc_desc AS sub,") &
                " t.pd_code FROM billmast b JOIN testresult t ON t.bmc_slno = b.bmc_slno" &
                " JOIN procedures mp ON mp.pd_code = t.pd_code JOIN procedures sp ON sp.pd_code = t.tsc_pdcodesub" &
                " WHERE b.bm_no = @p0 AND (@p1 = '' OR b.bmc_slno = @p1) AND b.ho_code = @p2" &
                " AND sp.pg_code IN (" & If(GroupList.Trim() = "", "NULL", GroupList) & ") ORDER BY main, sub", BillNo, Convert.ToString(BillSlno), HoCode)
        End Function

    End Class

End Namespace
