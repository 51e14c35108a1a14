Imports Cylaza.Sysatro.CAS.Core

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The lab result screens' data: search lists, work lists, diagnoses and procedures. Search
    ''' texts match anywhere in the description, case-insensitively (an empty one matches every
    ''' row), and a hospital or outlet code that is empty or Nothing filters nothing.
    ''' </summary>
    Public Class LabResultBLL

        ''' <summary>
        ''' One row per test result, with its bill, patient, doctor, clinic and procedure. Unset flags
        ''' come back as '' or 'N', unset numbers as 0, and the patient category VV and VI as VVIP
        ''' and VIP.
        ''' </summary>
        Private Const ResultSelect As String = "SELECT billmast.bmc_slno, billmast.bm_no, billmast.bmd_date, coalesce(billmast.bmc_ipop, '') AS bmc_ipop," &
            " billmast.pt_no, billmast.ptc_name, patient.ptc_sex, coalesce(billmast.ptn_yearage, 0) AS ptn_yearage," &
            " coalesce(billmast.ptn_monthage, 0) AS ptn_monthage, coalesce(billmast.ptn_dayage, 0) AS ptn_dayage," &
            " coalesce(doctor.doc_name, '') AS doc_name, multihospital.mhc_desc, multihospital.mhc_alias," &
            " CASE testresult.ttc_pttype WHEN 'VV' THEN 'VVIP' WHEN 'VI' THEN 'VIP' ELSE coalesce(testresult.ttc_pttype, '') END AS ttc_pttype," &
            " coalesce(testresult.tsc_urgent, '') AS tsc_urgent, coalesce(patient.ptc_infectstatus, '') AS infectstatus," &
            " CASE WHEN patinsurance.pt_no IS NULL THEN 'N' ELSE 'Y' END AS insured, coalesce(billmast.bmc_mlc, 'N') AS bmc_mlc," &
            " coalesce(billmast.bmc_donor, 'N') AS bmc_donor," &
            " CASE WHEN billmast.bmc_ipop <> 'O' THEN nursingstation.nsc_desc || ' / ' || inpatient.ipc_bed END AS nsbed," &
            " testresult.smc_slno, testresult.tsc_worklistno, coalesce(testresult.bdn_refundamt, 0) AS bdn_refundamt," &
            " testresult.pd_code, testresult.tsc_pdcodesub, test.pdc_desc, test.pdc_reptype, test.pdc_normtype," &
            " testresult.tsc_result, testresult.tsn_result, coalesce(testresult.tsc_machineresult, 'N') AS tsc_machineresult," &
            " coalesce(testresult.tsc_testoutside, 'N') AS testoutside, coalesce(testresult.tsc_testoutside, 'N') AS tsc_testoutside," &
            " testresult.tsc_testoutsideremarks AS testoutsideremarks, testresult.bdc_remarks AS billremarks, testresult.bdc_remarks," &
            " testresult.bmc_cnt, test.pg_code, billmast.ip_no, billmast.do_code, coalesce(test.pdc_doubleverification, 'N') AS pdc_doubleverification" &
            " FROM billmast JOIN testresult ON testresult.bmc_slno = billmast.bmc_slno" &
            " JOIN procedures test ON test.pd_code = testresult.tsc_pdcodesub" &
            " LEFT JOIN patient ON patient.pt_no = billmast.pt_no" &
            " LEFT JOIN patinsurance ON patinsurance.pt_no = billmast.pt_no" &
            " LEFT JOIN doctor ON doctor.do_code = billmast.do_code" &
            " LEFT JOIN multihospital ON multihospital.mh_code = billmast.mh_code" &
            " LEFT JOIN inpatient ON inpatient.ip_no = billmast.ip_no" &
            " LEFT JOIN nursingstation ON nursingstation.ns_code = inpatient.ns_code" &
            " WHERE testresult.laboutlet = @p0 AND test.pg_code IN ("

        Private Const ResultOrder As String = " ORDER BY billmast.bmd_date, billmast.bm_no, testresult.bmc_cnt"

        Public Function GetPatientTypes(ByVal search As String) As DataTable
            Return GetDataTable("SELECT pt_code, ptc_desc FROM patienttype WHERE strpos(upper(ptc_desc), upper(@p0)) > 0 ORDER BY ptc_desc", search)
        End Function

        Public Function GetWorkGroups(ByVal HoCode As Object, ByVal OutletCode As Object, ByVal search As String) As DataTable
            Return GetDataTable("SELECT wg_code, wgc_desc FROM workgroup WHERE (@p0 = '' OR ho_code = @p0) AND (@p1 = '' OR ou_code = @p1) AND strpos(upper(wgc_desc), upper(@p2)) > 0 ORDER BY wgc_desc", Convert.ToString(HoCode), Convert.ToString(OutletCode), search)
        End Function

        Public Function GetDoctorList(ByVal search As String, ByVal HoCode As String) As DataTable
            Return GetDataTable("SELECT do_code, doc_name FROM doctor WHERE (@p1 = '' OR ho_code = @p1) AND strpos(upper(doc_name), upper(@p0)) > 0 ORDER BY doc_name", search, Convert.ToString(HoCode))
        End Function

        Public Function GetNursingStationList(ByVal search As String, ByVal HoCode As String) As DataTable
            Return GetDataTable("SELECT ns_code, nsc_desc FROM nursingstation WHERE (@p1 = '' OR ho_code = @p1) AND strpos(upper(nsc_desc), upper(@p0)) > 0 ORDER BY nsc_desc", search, Convert.ToString(HoCode))
        End Function

        Public Function GetSampleTypes(ByVal search As String, ByVal HoCode As String) As DataTable
            Return GetDataTable("SELECT sm_code, smc_desc FROM sample WHERE (@p1 = '' OR ho_code = @p1) AND strpos(upper(smc_desc), upper(@p0)) > 0 ORDER BY smc_desc", search, Convert.ToString(HoCode))
        End Function

        Public Function GetSpecimens(ByVal search As String) As DataTable
            Return GetSampleTypes(search, "")
        End Function

        Public Function GetLabTechnician(ByVal search As String, ByVal unused As String) As DataTable
            Return GetDataTable("SELECT lt_code, ltc_desc FROM labtechnician WHERE strpos(upper(ltc_desc), upper(@p0)) > 0 ORDER BY ltc_desc", search)
        End Function

        Public Function GetGttDataForProcedure(ByVal PdCode As String, ByVal search As String) As DataTable
            Return GetDataTable("SELECT nvl_desc, nch FROM gttvalue WHERE pd_code = @p0 AND strpos(upper(nvl_desc), upper(@p1)) > 0 ORDER BY nvl_desc", PdCode, search)
        End Function

        Public Function GetProcedureUnits(ByVal PdCode As String, ByVal search As String) As DataTable
            Return GetDataTable("SELECT pdc_unit FROM procedureunit WHERE pd_code = @p0 AND strpos(upper(pdc_unit), upper(@p1)) > 0 ORDER BY pdc_unit", PdCode, search)
        End Function

        Public Function GetInvestigations(ByVal search As String) As DataTable
            Return GetDataTable("SELECT mi_code, mic_desc FROM investigation WHERE strpos(upper(mic_desc), upper(@p0)) > 0 ORDER BY mic_desc", search)
        End Function

        Public Function GetOrganismGroups(ByVal search As String) As DataTable
            Return GetDataTable("SELECT og_code, ogc_desc FROM organismgroup WHERE strpos(upper(ogc_desc), upper(@p0)) > 0 ORDER BY ogc_desc", search)
        End Function

        ''' <summary>
        ''' Each organism with its group; a GroupName keeps the organisms of the group with that
        ''' description.
        ''' </summary>
        Public Function GetOrganismNames(ByVal search As String, ByVal GroupName As String) As DataTable
            Return GetDataTable("SELECT o.or_code, o.orc_desc, g.og_code, g.ogc_desc FROM organism o JOIN organismgroup g ON g.og_code = o.og_code" &
                " WHERE (@p1 = '' OR g.ogc_desc = @p1) AND strpos(upper(o.orc_desc), upper(@p0)) > 0 ORDER BY o.orc_desc", search, Convert.ToString(GroupName))
        End Function

        ''' <summary>
        ''' The growth values (of the specimen, when given). The page hands the search in with its
        ''' quotes doubled, so the doubling is undone before it is bound.
        ''' </summary>
        Public Function GetGrowthValues(ByVal search As String, ByVal Specimen As String) As DataTable
            Return GetDataTable("SELECT gr_code, grc_desc FROM growthvalue WHERE (@p1 = '' OR sm_code = @p1) AND strpos(upper(grc_desc), upper(@p0)) > 0 ORDER BY grc_desc", search.Replace("''", "'"), Convert.ToString(Specimen))
        End Function

        ''' <summary>
        ''' Blood groups with grpname, the group's name with its Rh type ("A Positive").
        ''' </summary>
        Public Function GetBloodGroup(ByVal search As String) As DataTable
            Return GetDataTable("SELECT bg_code, grpname, bgc_rhtype FROM (SELECT bg_code, bgc_desc || ' ' || bgc_rhtype AS grpname, bgc_rhtype FROM bloodgroup) g" &
                " WHERE strpos(upper(grpname), upper(@p0)) > 0 ORDER BY grpname", search)
        End Function

        ''' <summary>
        ''' The report formats of the procedure (all when PdCode is empty), with the page's
        ''' condition appended as given.
        ''' </summary>
        Public Function GetReport(ByVal condition As String, ByVal PdCode As String) As DataTable
            Return GetDataTable("SELECT df_code, dfc_desc, dfc_head, dfc_details FROM reportformat WHERE (@p0 = '' OR pd_code = @p0) " & condition & " ORDER BY dfc_desc", PdCode)
        End Function

        Public Function GetAntibiotics(ByVal search As String) As DataTable
            Return GetDataTable("SELECT an_code, anc_desc FROM antibiotic WHERE strpos(upper(anc_desc), upper(@p0)) > 0 ORDER BY anc_desc", search)
        End Function

        Public Function GetEditUsers(ByVal search As String) As DataTable
            Return GetDataTable("SELECT us_code, usc_name FROM users WHERE strpos(upper(usc_name), upper(@p0)) > 0 ORDER BY usc_name", search)
        End Function

        ''' <summary>
        ''' The hospital's procedures from VW_PRODESCRIPTION that meet the page's condition.
        ''' </summary>
        Public Function GetLabTest(ByVal condition As String, ByVal HoCode As String) As DataTable
            Return GetDataTable("SELECT pd_code, pdc_desc FROM vw_prodescription WHERE (@p0 = '' OR ho_code = @p0) AND " & condition & " ORDER BY pdc_desc", Convert.ToString(HoCode))
        End Function

        Public Function GetMedicineCategory(ByVal search As String) As DataTable
            Return GetDataTable("SELECT mc_code, mcc_desc, mcc_alias FROM medcategory WHERE strpos(upper(mcc_desc), upper(@p0)) > 0 ORDER BY mcc_desc", search)
        End Function

        ''' <summary>
        ''' The items stocked in the outlet, of the category when one is given. Mode "AL" searches the
        ''' alias, any other mode the description.
        ''' </summary>
        Public Function ReagentGetMedListWROutlet(ByVal search As String, ByVal OuCode As String, ByVal McCode As String, ByVal Mode As String) As DataTable
            Return GetDataTable("SELECT i.itc_code AS medcode, i.itc_desc AS meddesc, m.mc_code, m.mcc_desc, i.itc_alias, i.itc_breakable, i.itn_breakqty" &
                " FROM item i JOIN medcategory m ON m.mc_code = i.mc_code" &
                " WHERE (@p1 = '' OR EXISTS (SELECT 1 FROM outletstock s WHERE s.itc_code = i.itc_code AND s.ou_code = @p1)) AND (@p2 = '' OR i.mc_code = @p2)" &
                " AND strpos(upper(CASE WHEN @p3 = 'AL' THEN i.itc_alias ELSE i.itc_desc END), upper(@p0)) > 0 ORDER BY i.itc_desc",
                search, Convert.ToString(OuCode), Convert.ToString(McCode), Convert.ToString(Mode))
        End Function

        ''' <summary>
        ''' The procedure groups (PG_CODE, PGC_DESC) the user holds in the module.
        ''' </summary>
        Public Function GetProcedureGroups(ByVal ModuleCode As String, ByVal UserCode As Object) As DataTable
            Return GetDataTable("SELECT g.pg_code, g.pgc_desc FROM userprocgroup u JOIN proceduregroup g ON g.pg_code = u.pg_code WHERE u.module = @p0 AND u.us_code = @p1 ORDER BY g.pgc_desc", ModuleCode, UserCode)
        End Function

        Public Function GetLabParameter(ByVal HoCode As Object, ByVal LbCode As Object) As LABParameterSettingDTO
            Dim param As New LABParameterSettingDTO
            Dim dt As DataTable = GetDataTable("SELECT worklistrequired, allowmechineresltforentryuser FROM labparameter WHERE ho_code = @p0 AND lb_code = @p1", HoCode, LbCode)
            If dt.Rows.Count > 0 Then
                param.WorkListRequired = dt.Rows(0)("worklistrequired").ToString()
                param.AllowMechineResltForEntryUser = dt.Rows(0)("allowmechineresltforentryuser").ToString()
            End If
            Return param
        End Function

        ''' <summary>
        ''' The hospital's procedures (PD_CODE, PDC_DESC), read under the alias PD, that meet the
        ''' condition.
        ''' </summary>
        Public Function GetProcedure(ByVal HoCode As String, ByVal condition As String) As DataTable
            Return GetDataTable("SELECT PD.pd_code, PD.pdc_desc FROM procedures PD WHERE PD.ho_code = @p0 AND " & condition, HoCode)
        End Function

        ''' <summary>
        ''' The test results of the hospital's bills in the listed procedure groups, done in the lab,
        ''' that meet the condition.
        ''' </summary>
        Public Function GetTestResult(ByVal PgList As String, ByVal LbCode As String, ByVal HoCode As String, ByVal unused1 As String, ByVal unused2 As String, ByVal unused3 As String, ByVal condition As String) As DataTable
            Return GetDataTable(ResultSelect & PgList & ") AND billmast.ho_code = @p1 " & condition & ResultOrder, LbCode, HoCode)
        End Function

        ''' <summary>
        ''' The same rows as GetTestResult, for results already entered.
        ''' </summary>
        Public Function GetAddendumEntryData(ByVal PgList As String, ByVal LbCode As Object, ByVal HoCode As String, ByVal unused1 As String, ByVal unused2 As String, ByVal unused3 As String, ByVal condition As String) As DataTable
            Return GetTestResult(PgList, LbCode, HoCode, unused1, unused2, unused3, "AND testresult.tsc_entered = 'Y' " & condition)
        End Function

        ''' <summary>
        ''' Results entered ('Y', or 'J' by a machine) and not yet verified (the verified ones when
        ''' ProcessedResult), only of procedures asking for double verification when
        ''' DblVerification, and only those carrying an addendum when isAddendum.
        ''' </summary>
        Public Function GetResultVerification(ByVal PgList As String, ByVal LbCode As String, ByVal condition As String, ByVal unused1 As String, ByVal unused2 As String, ByVal unused3 As String, ByVal DblVerification As Boolean, ByVal ProcessedResult As Boolean, ByVal isAddendum As Boolean) As DataTable
            Return GetDataTable(ResultSelect & PgList & ") AND testresult.tsc_entered IN ('Y', 'J') AND coalesce(testresult.tsc_verified, 'N') = @p1" &
                " AND (NOT @p2 OR test.pdc_doubleverification = 'Y') AND (NOT @p3 OR coalesce(testresult.tsc_addendum, '') <> '') " & condition & ResultOrder,
                LbCode, If(ProcessedResult, "Y", "N"), DblVerification, isAddendum)
        End Function

        ''' <summary>
        ''' The tests (testresult under the alias a) whose print state meets the condition, narrowed
        ''' by each argument that is not empty, with their block record where there is one.
        ''' </summary>
        Public Function GetPrintBlockUnblock(ByVal condition As String, ByVal Clinician As String, ByVal BillNo As String, ByVal PtType As String, ByVal PtNo As String, ByVal ServiceNo As String) As DataTable
            Return GetDataTable("SELECT b.pt_no, b.ptc_name, b.bmc_slno, b.bm_no, b.bmd_date, mp.pdc_desc AS maintest, sp.pdc_desc, a.tsc_pdcodesub, a.pd_code, a.bmc_cnt," &
                " rb.rbc_reason, u.usc_name AS blockuser, rb.rbd_blockdate" &
                " FROM testresult a JOIN billmast b ON b.bmc_slno = a.bmc_slno" &
                " JOIN procedures mp ON mp.pd_code = a.pd_code JOIN procedures sp ON sp.pd_code = a.tsc_pdcodesub" &
                " LEFT JOIN patient p ON p.pt_no = b.pt_no" &
                " LEFT JOIN resultblock rb ON rb.bmc_slno = a.bmc_slno AND rb.tsc_pdcodesub = a.tsc_pdcodesub" &
                " LEFT JOIN users u ON u.us_code = rb.us_code" &
                " WHERE (@p0 = '' OR b.do_code = @p0) AND (@p1 = '' OR b.bm_no = @p1) AND (@p2 = '' OR b.bmc_ptcode = @p2)" &
                " AND (@p3 = '' OR b.pt_no = @p3) AND (@p4 = '' OR p.ptc_servno = @p4) " & condition &
                " ORDER BY b.bm_no, a.bmc_cnt", Clinician, BillNo, PtType, PtNo, ServiceNo)
        End Function

        Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal HoCode As Object) As DataTable
            Return GetDiagnosis("OP", PtNo, Convert.ToString(HoCode), "vsd_date")
        End Function

        Public Function GetDischargeSummaryDiagnosis(ByVal PtNo As String) As DataTable
            Return GetDiagnosis("DS", PtNo, "", "diagdate")
        End Function

        ''' <summary>
        ''' The patient's diagnoses of one kind (IP, OP or DS), in the hospital when one is given,
        ''' newest first: DOCNAME, DIAGNOSIS, ICD_CODE, STATUS and the date under dateName.
        ''' </summary>
        Friend Shared Function GetDiagnosis(ByVal kind As String, ByVal PtNo As String, ByVal HoCode As String, ByVal dateName As String) As DataTable
            Return GetDataTable("SELECT doctor.doc_name AS docname, d.diagnosis, d.icd_code, d.status, d.diag_date AS " & dateName &
                " FROM diagnosis d LEFT JOIN doctor ON doctor.do_code = d.do_code" &
                " WHERE d.kind = @p0 AND d.pt_no = @p1 AND (@p2 = '' OR d.ho_code = @p2) ORDER BY d.diag_date DESC", kind, PtNo, HoCode)
        End Function

    End Class

End Namespace
