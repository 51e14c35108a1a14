-- The tables and views that the lab result business layer reads, in their plainest form.

-- Hospitals of the group, also the clinic of a bill.
CREATE TABLE multihospital (mh_code text PRIMARY KEY, mhc_desc text, mhc_alias text);
CREATE TABLE patienttype (pt_code text PRIMARY KEY, ptc_desc text);
CREATE TABLE workgroup (wg_code text PRIMARY KEY, wgc_desc text, ho_code text, ou_code text);
-- doc_type is the doctor's speciality.
CREATE TABLE doctor (do_code text PRIMARY KEY, doc_name text, ho_code text, doc_type text);
CREATE TABLE nursingstation (ns_code text PRIMARY KEY, nsc_desc text, ho_code text);
-- Sample types, also the specimens of microbiology.
CREATE TABLE sample (sm_code text PRIMARY KEY, smc_desc text, ho_code text);
CREATE TABLE labtechnician (lt_code text PRIMARY KEY, ltc_desc text);
CREATE TABLE investigation (mi_code text PRIMARY KEY, mic_desc text);
CREATE TABLE organismgroup (og_code text PRIMARY KEY, ogc_desc text);
CREATE TABLE organism (or_code text PRIMARY KEY, orc_desc text, og_code text);
CREATE TABLE growthvalue (gr_code text PRIMARY KEY, grc_desc text, sm_code text);
-- bgc_rhtype: Positive or Negative.
CREATE TABLE bloodgroup (bg_code text PRIMARY KEY, bgc_desc text, bgc_rhtype text);
CREATE TABLE antibiotic (an_code text PRIMARY KEY, anc_desc text);
CREATE TABLE users (us_code text PRIMARY KEY, usc_name text);
CREATE TABLE medcategory (mc_code text PRIMARY KEY, mcc_desc text, mcc_alias text);
CREATE TABLE item (itc_code text PRIMARY KEY, itc_desc text, itc_alias text, mc_code text, itc_breakable text, itn_breakqty numeric);
-- The items each outlet stocks.
CREATE TABLE outletstock (ou_code text, itc_code text, PRIMARY KEY (ou_code, itc_code));

CREATE TABLE proceduregroup (pg_code text PRIMARY KEY, pgc_desc text);
-- The procedure groups a user holds in a module (LR for the lab).
CREATE TABLE userprocgroup (us_code text, module text, pg_code text, PRIMARY KEY (us_code, module, pg_code));
-- The menu rights a user holds in a module and hospital.
CREATE TABLE menuright (ho_code text, us_code text, module text, cmenu_uniqueid text);
-- Procedures, a bill's main procedures and their tests alike. Flags are Y or N.
CREATE TABLE procedures (pd_code text PRIMARY KEY, pdc_desc text, pg_code text, ho_code text,
    pdc_reptype text, pdc_normtype text, pdc_status text, pdc_interpretation text, pdc_group text, pdc_doubleverification text);
CREATE VIEW vw_prodescription AS
    SELECT pd_code, pdc_desc, pdc_reptype, pdc_interpretation, pdc_group, ho_code FROM procedures;
-- GTT value entries and report units of a procedure.
CREATE TABLE gttvalue (pd_code text, nvl_desc text, nch text);
CREATE TABLE procedureunit (pd_code text, pdc_unit text);
-- Report formats, of a procedure.
CREATE TABLE reportformat (df_code text PRIMARY KEY, dfc_desc text, dfc_head text, dfc_details text, pd_code text);
-- A lab's parameters: Y or N.
CREATE TABLE labparameter (ho_code text, lb_code text, worklistrequired text, allowmechineresltforentryuser text, PRIMARY KEY (ho_code, lb_code));

-- ptc_infectstatus: VL vulnerable, CN contagious.
CREATE TABLE patient (pt_no text PRIMARY KEY, ptc_name text, ptc_sex text, ptc_servno text, ptc_infectstatus text);
CREATE TABLE inpatient (ip_no text PRIMARY KEY, pt_no text, ns_code text, ipc_bed text);
CREATE TABLE patinsurance (pt_no text, in_code text, ins_policyno text);
-- A bill: bmc_ipop O for an out-patient, bmc_cacr the pay type, bmc_ptcode the patient type.
CREATE TABLE billmast (bmc_slno text PRIMARY KEY, bm_no text, bmd_date timestamp, ho_code text, mh_code text,
    pt_no text, ptc_name text, ptn_yearage int, ptn_monthage int, ptn_dayage int, bmc_ipop text, ip_no text,
    bmc_ptcode text, bmc_cacr text, do_code text, cu_code text, ins_slno text, bmc_mlc text, bmc_donor text);
-- A test on a bill: pd_code the main procedure, tsc_pdcodesub the test, laboutlet the lab doing it.
-- ttc_pttype VV or VI, tsc_urgent H for high priority, tsc_entered Y (J when a machine entered it),
-- tsc_printed B when blocked.
CREATE TABLE testresult (bmc_slno text, bmc_cnt int, pd_code text, tsc_pdcodesub text, laboutlet text,
    smc_slno text, tsc_worklistno text, ttc_pttype text, tsc_urgent text, tsc_entered text, tsd_entdate timestamp,
    tsc_verified text, tsc_machineresult text, tsc_result text, tsn_result numeric, tsc_testoutside text,
    tsc_testoutsideremarks text, tsc_printed text, tsc_addendum text, bdn_refundamt numeric, bdc_remarks text,
    PRIMARY KEY (bmc_slno, bmc_cnt));
-- Why and by whom a test's print was blocked.
CREATE TABLE resultblock (bmc_slno text, tsc_pdcodesub text, rbc_reason text, us_code text, rbd_blockdate timestamp);
-- A patient's diagnoses: kind IP (in-patient), OP (out-patient) or DS (discharge summary); status 1
-- for the primary diagnosis.
CREATE TABLE diagnosis (pt_no text, kind text, ho_code text, do_code text, diagnosis text, icd_code text, status int, diag_date timestamp);
