''' <summary>
''' The search-as-you-type lists: each returns the rows that match and leaves the others out.
''' </summary>
Public Class LookupTests

    ''' <summary>
    ''' True when every item occurs somewhere in the answer, in any order. It is used where the
    ''' order of the listed rows is not what the test checks. With no items it returns True, because
    ''' All over an empty array is True.
    ''' </summary>
    Private Shared Function Lists(ByVal html As String, ByVal ParamArray items() As String) As Boolean
        Return items.All(Function(item) html.Contains(item))
    End Function

    <Fact>
    Public Sub WorkGroupsOfTheSessionsHospitalAndOutlet()
        ' WG1 is the only row that both matches "bench" and carries hospital H1 and outlet O1, the
        ' values Lab puts in the session. WG2 matches the text but has outlet O9. WG3 has the
        ' right outlet but does not match.
        Sql("INSERT INTO workgroup VALUES ('WG1', 'Haem Bench', 'H1', 'O1'), ('WG2', 'Bench Far', 'H1', 'O9'), ('WG3', 'Shelf', 'H1', 'O1')")
        Dim html As String = Lab("L1", "Action=WorkGroups&Searchval=bench")
        ' The callback gets the description first and the code second.
        Assert.Contains("InsertWorkGroups('Haem Bench','WG1')", html)
        Assert.DoesNotContain("WG2", html)
        Assert.DoesNotContain("WG3", html)
    End Sub

    <Fact>
    Public Sub GetDoctorOfTheHospital()
        Sql("INSERT INTO doctor VALUES ('DG1', 'Dr Mehta', 'H1', 'GEN'), ('DG2', 'Dr Mehra', 'H2', 'GEN')")
        Dim html As String = Lab("L1", "Action=GetDoctor&sWord=meh")
        ' The matched part is shown as typed, in lower case, inside a red span, while the rest of
        ' the name keeps its stored case. "meh" also matches Dr Mehra, but DG2 belongs to H2.
        Assert.Contains("InsertDoctor('DG1','Dr Mehta');"">Dr <span style='color:red'>meh</span>ta", html)
        Assert.DoesNotContain("DG2", html)
    End Sub

    <Fact>
    Public Sub NusringStationOfTheHospital()
        Sql("INSERT INTO nursingstation VALUES ('NSA', 'Ward North', 'H1'), ('NSB', 'Ward South', 'H2')")
        ' The Action value is spelled as shown, and the callback it answers with has a different
        ' name.
        Dim html As String = Lab("L1", "Action=NusringStation&sWord=ward")
        Assert.Contains("InsertNursingStation('NSA','Ward North')", html)
        Assert.DoesNotContain("NSB", html)
    End Sub

    <Fact>
    Public Sub SampleTypesOfTheHospital()
        Sql("INSERT INTO sample VALUES ('SA1', 'Serum Tube', 'H1'), ('SA2', 'Serum Cup', 'H2')")
        Dim html As String = Lab("L1", "Action=SampleTypes&sWord=serum")
        ' SA2 matches "serum" but belongs to H2, so the list is bound to the session's hospital.
        Assert.Contains("InsertSampleTypes('SA1','Serum Tube')", html)
        Assert.DoesNotContain("SA2", html)
    End Sub

    <Fact>
    Public Sub SpecimensOfEveryHospital()
        ' Specimens come from the same sample table but without a hospital filter. SA4 of H2 is
        ' listed, and SA5 is left out only because it does not match "swab".
        Sql("INSERT INTO sample VALUES ('SA3', 'Swab Nose', 'H1'), ('SA4', 'Swab Throat', 'H2'), ('SA5', 'Stool', 'H1')")
        Dim html As String = Lab("L1", "Action=Specimens&Searchval=swab")
        Assert.True(Lists(html, "InsertSpecimens('Swab Nose','SA3')", "InsertSpecimens('Swab Throat','SA4')"))
        Assert.DoesNotContain("SA5", html)
    End Sub

    <Fact>
    Public Sub LabTechnicians()
        ' Technicians carry no hospital or outlet, so the search text alone decides.
        Sql("INSERT INTO labtechnician VALUES ('LT1', 'Joanna Tech'), ('LT2', 'Mark Tech')")
        Dim html As String = Lab("L1", "Action=LabTechnicians&Searchval=joan")
        Assert.Contains("InsertTechnicians('Joanna Tech','LT1')", html)
        Assert.DoesNotContain("LT2", html)
    End Sub

    <Fact>
    Public Sub GttDataOfTheProcedure()
        Sql("INSERT INTO gttvalue VALUES ('GLU', 'Fasting', 'F'), ('GLU', 'Post Meal', 'P'), ('HB', 'Fasting HB', 'H')")
        ' Both PdCode and the text filter the rows. Post Meal belongs to GLU but does not match
        ' "fast". Fasting HB matches but belongs to HB.
        Dim html As String = Lab("L1", "Action=GetGttDataForProcedure&PdCode=GLU&sWord=fast")
        Assert.Contains("InsertData('Fasting','F')", html)
        Assert.DoesNotContain("Post Meal", html)
        Assert.DoesNotContain("Fasting HB", html)
    End Sub

    <Fact>
    Public Sub ProcedUnitsOfTheProcedure()
        Sql("INSERT INTO procedureunit VALUES ('GLU', 'mg/dL'), ('GLU', 'mmol/L'), ('HB', 'g/dL')")
        ' CtrlId is sent back as the callback's second argument, so the screen knows which box to
        ' fill.
        Dim html As String = Lab("L1", "Action=GetProcedUnit&PdCode=GLU&sWord=dl&CtrlId=txtUnit")
        Assert.Contains("InsertProcedure('mg/dL','txtUnit')", html)
        Assert.DoesNotContain("mmol", html)
        ' "mg/dL'" is removed first because HB's unit "g/dL'" would otherwise be found inside it.
        ' What remains only shows whether HB's own unit was listed.
        Assert.DoesNotContain("g/dL'", html.Replace("mg/dL'", ""))
    End Sub

    <Fact>
    Public Sub Investigations()
        Sql("INSERT INTO investigation VALUES ('MI1', 'Culture Blood'), ('MI2', 'Gram Stain')")
        Dim html As String = Lab("L1", "Action=Investigations&Searchval=cult")
        Assert.Contains("InsertInvestigations('Culture Blood','MI1')", html)
        Assert.DoesNotContain("MI2", html)
    End Sub

    <Fact>
    Public Sub OrganismGroups()
        Sql("INSERT INTO organismgroup VALUES ('OG3', 'Viruses'), ('OG4', 'Parasites')")
        ' rwNo is sent back as the last argument, so the pick lands in that grid row.
        Dim html As String = Lab("L1", "Action=OrganismGroups&Searchval=vir&rwNo=4")
        Assert.Contains("InsertOrganismGroups('Viruses','OG3','4')", html)
        Assert.DoesNotContain("OG4", html)
    End Sub

    <Fact>
    Public Sub OrganismNamesWithTheirGroup()
        Sql("INSERT INTO organismgroup VALUES ('OG1', 'Bacteria'), ('OG2', 'Fungi');
            INSERT INTO organism VALUES ('OR1', 'E. coli', 'OG1'), ('OR2', 'Candida coli', 'OG2'), ('OR3', 'Klebsiella', 'OG1'), ('OR4', 'Staph aureus (MRSA)', 'OG1')")
        Dim html As String = Lab("L1", "Action=OrganismNames&Searchval=coli&rwNo=2")
        ' Both organisms contain "coli". Each entry carries the name, the organism code, its group
        ' code, the group name looked up from organismgroup, and rwNo.
        Assert.True(Lists(html, "InsertOrganismNames('Candida coli','OR2','OG2','Fungi','2')", "InsertOrganismNames('E. coli','OR1','OG1','Bacteria','2')"))
        Assert.DoesNotContain("OR3", html)
        ' With an empty Searchval and GroupName=Bacteria, the organisms of that group are listed
        ' (OR1, OR3) and Fungi's OR2 is not, so the group is matched by its name.
        html = Lab("L1", "Action=OrganismNames&Searchval=&rwNo=2&GroupName=Bacteria")
        Assert.True(Lists(html, "'OR1'", "'OR3'"))
        Assert.DoesNotContain("OR2", html)
        ' A search holding a bracket still matches and is marked literally. "(mrs" replaces "(MRS"
        ' in the shown text, and "A)" keeps the stored case.
        Assert.Contains("'OR4','OG1','Bacteria','2');"">Staph aureus <span style='color:red'>(mrs</span>A)", Lab("L1", "Action=OrganismNames&Searchval=(mrs&rwNo=2"))
    End Sub

    <Fact>
    Public Sub GrowthValuesOfTheSpecimenFindAQuotedSearch()
        ' The doubled quote stores a single apostrophe, so both growth values read O'Brien.
        Sql("INSERT INTO growthvalue VALUES ('GR1', 'O''Brien growth', 'SP1'), ('GR2', 'O''Brien light', 'SP2'), ('GR3', 'Heavy', 'SP1')")
        ' Specimen=SP1 keeps only SP1's values. GR2 matches but belongs to SP2, and GR3 belongs to
        ' SP1 but does not match.
        Dim html As String = Lab("L1", "Action=GrowthValues&Searchval=o'b&rwNo=1&Specimen=SP1")
        Assert.Contains("InsertGrowthValues('O\u0027Brien growth','GR1','1');""><span style='color:red'>o&#39;b</span>rien growth", html)
        Assert.DoesNotContain("GR2", html)
        Assert.DoesNotContain("GR3", html)
        ' Without Specimen the same search also lists GR2, so the specimen filter applies only
        ' when the parameter is given.
        Assert.Contains("GR2", Lab("L1", "Action=GrowthValues&Searchval=o'b&rwNo=1"))
    End Sub

    <Fact>
    Public Sub BloodGroupByNameWithRhType()
        Sql("INSERT INTO bloodgroup VALUES ('BA+', 'A', 'Positive'), ('BO-', 'O', 'Negative')")
        ' The search runs against the group name joined to its Rh type with a space: 'A' and
        ' 'Positive' give "A Positive", which "a pos" matches.
        Dim html As String = Lab("L1", "Action=BloodGroup&Searchval=a pos")
        Assert.Contains("InsertBloodGroop('A Positive','BA+','Positive');""><span style='color:red'>a pos</span>itive", html)
        Assert.DoesNotContain("BO-", html)
    End Sub

    <Fact>
    Public Sub GetReportOfTheProcedure()
        ' Only DF1 both matches "sugar" and belongs to GLU. DF2 matches but belongs to HB, and DF3
        ' belongs to GLU but does not match. The report's two text columns follow the code and
        ' name.
        Sql("INSERT INTO reportformat VALUES ('DF1', 'Sugar Report', 'Head', 'Body', 'GLU'), ('DF2', 'Sugar Sheet', 'H', 'B', 'HB'), ('DF3', 'Plain', 'H', 'B', 'GLU')")
        Dim html As String = Lab("L1", "Action=GetReport&PdCode=GLU&sWord=sugar")
        Assert.Contains("InsertReport('DF1','Sugar Report','Head','Body')", html)
        Assert.DoesNotContain("DF2", html)
        Assert.DoesNotContain("DF3", html)
    End Sub

    <Fact>
    Public Sub Antibiotics()
        Sql("INSERT INTO antibiotic VALUES ('AN1', 'Amoxicillin'), ('AN2', 'Ciprofloxacin')")
        ' This list reads its text from sFilter rather than Searchval, and echoes ctrl as the
        ' third argument.
        Dim html As String = Lab("L1", "Action=Antibiotics&sFilter=amox&ctrl=txtAnti")
        Assert.Contains("InsertAntibiotics('AN1','Amoxicillin','txtAnti')", html)
        Assert.DoesNotContain("AN2", html)
    End Sub

    <Fact>
    Public Sub EditUsers()
        Sql("INSERT INTO users VALUES ('UE1', 'Priya Nair'), ('UE2', 'Rahul Das')")
        Dim html As String = Lab("L1", "Action=EditUsers&Searchval=nair")
        Assert.Contains("InsertEditUsers('Priya Nair','UE1')", html)
        Assert.DoesNotContain("UE2", html)
    End Sub

    <Fact>
    Public Sub HospitalsOfTheGroup()
        Sql("INSERT INTO multihospital VALUES ('MH7', 'Lakeside Hospital', 'LAKE'), ('MH8', 'Hill Clinic', 'HILL')")
        ' "lakes" matches Lakeside Hospital through sFilter. The city short name is not part of
        ' the answer checked here.
        Dim html As String = Lab("L1", "Action=Hospitals&sFilter=lakes")
        Assert.Contains("InsertMultiHospital('Lakeside Hospital','MH7')", html)
        Assert.DoesNotContain("MH8", html)
    End Sub

    <Fact>
    Public Sub InterpretationProceduresOfTheHospital()
        ' IP1 is the only H1 row with reptype N, interpretation Y and group N. IP2 fails on
        ' interpretation and IP4 on hospital. IP3 differs in both reptype and group, so this test
        ' cannot tell which of the two leaves it out.
        Sql("INSERT INTO procedures (pd_code, pdc_desc, ho_code, pdc_reptype, pdc_interpretation, pdc_group) VALUES
            ('IP1', 'LIPID PROFILE', 'H1', 'N', 'Y', 'N'), ('IP2', 'LIPID PANEL', 'H1', 'N', 'N', 'N'), ('IP3', 'LIPID GROUP', 'H1', 'X', 'Y', 'Y'), ('IP4', 'LIPID OTHER', 'H2', 'N', 'Y', 'N')")
        Dim html As String = Lab("L1", "Action=InterpretationProcedures&Searchval=lipid&Ptype=P")
        Assert.Contains("InsertInterpretationProcedures('IP1','LIPID PROFILE')", html)
        Assert.DoesNotContain("IP2", html)
        Assert.DoesNotContain("IP3", html)
        Assert.DoesNotContain("IP4", html)
    End Sub

    <Fact>
    Public Sub SpecialityWiseDoctorsOfThatType()
        Sql("INSERT INTO doctor VALUES ('DS1', 'Dr Kumar', 'H1', 'ORTH'), ('DS2', 'Dr Kumari', 'H1', 'ENT'), ('DS3', 'Dr D''Costa', 'H1', 'ORTH')")
        ' DocType narrows the list to one speciality. DS2 matches "kum" but is ENT.
        Dim html As String = Lab("L1", "Action=SpecialityWiseDoctors&DocType=ORTH&Searchval=kum")
        Assert.Contains("InsertDoctors('Dr Kumar','DS1')", html)
        Assert.DoesNotContain("DS2", html)
        ' The quoted search reaches the stored apostrophe, as it does for growth values.
        html = Lab("L1", "Action=SpecialityWiseDoctors&DocType=ORTH&Searchval=d'c")
        Assert.Contains("InsertDoctors('Dr D\u0027Costa','DS3');"">Dr <span style='color:red'>d&#39;c</span>osta", html)
    End Sub

    <Fact>
    Public Sub ReagentGetMedCategory()
        ' MC6 holds an apostrophe for the quoted search at the end of this test. Each category
        ' carries a short code as the third callback argument.
        Sql("INSERT INTO medcategory VALUES ('MC3', 'Buffers', 'BF'), ('MC4', 'Controls', 'CT'), ('MC6', 'O''Connor Kits', 'OK')")
        Dim html As String = Lab("L1", "Action=ReagentGetMedCategory&sWord=buff")
        Assert.Contains("InsertMedCategory('MC3','Buffers','BF')", html)
        Assert.DoesNotContain("MC4", html)
        Assert.Contains("<span style='color:red'>o&#39;c</span>onnor Kits", Lab("L1", "Action=ReagentGetMedCategory&sWord=o'c"))
    End Sub

    <Fact>
    Public Sub ReagentItemsOfTheOutletAndCategory()
        ' The last two item values are passed through to the callback (IT2 gives 'Y','10').
        ' outletstock ties IT1 and IT2 to outlet O1, and IT3 only to O2.
        Sql("INSERT INTO medcategory VALUES ('MC1', 'Reagents', 'RG'), ('MC2', 'Kits', 'KT');
            INSERT INTO item VALUES ('IT1', 'Glucose Reagent', 'GLRG', 'MC1', 'N', 0), ('IT2', 'Glucose Kit', 'GKIT', 'MC2', 'Y', 10), ('IT3', 'Glucose Strip', 'GSTR', 'MC1', 'N', 0);
            INSERT INTO outletstock VALUES ('O1', 'IT1'), ('O1', 'IT2'), ('O2', 'IT3')")
        ' An empty mc_code lists every category's items stocked in outlet Oucode. IT3 matches
        ' "glucose" but is stocked only in O2.
        Dim html As String = Lab("L1", "Action=ReagentWROutletMedCategory&sword=glucose&Oucode=O1&mc_code=&mode=DS")
        Assert.True(Lists(html, "FillMedList('Glucose Kit','IT2','MC2','Kits','GKIT','Y','10')", "FillMedList('Glucose Reagent','IT1','MC1'"))
        Assert.DoesNotContain("IT3", html)
        ' mc_code=MC1 keeps only that category, so the Kits item IT2 drops out.
        html = Lab("L1", "Action=ReagentWROutletMedCategory&sword=glucose&Oucode=O1&mc_code=MC1&mode=DS")
        Assert.Contains("IT1", html)
        Assert.DoesNotContain("IT2", html)
    End Sub

    <Fact>
    Public Sub ModeALSearchesTheAliasAndMarksIt()
        ' IT5 has GRX only as its alias, IT6 only in its name, and IT7 has a quote in both its
        ' name and its alias.
        Sql("INSERT INTO medcategory VALUES ('MC5', 'Stains', 'ST');
            INSERT INTO item VALUES ('IT5', 'Gram Stain', 'GRX', 'MC5', 'N', 0), ('IT6', 'Giemsa GRX', 'GMS', 'MC5', 'N', 0), ('IT7', 'O''Neil Stain', 'ON''S', 'MC5', 'N', 0);
            INSERT INTO outletstock VALUES ('O5', 'IT5'), ('O5', 'IT6'), ('O5', 'IT7')")
        ' Mode AL searches the alias, and the link text is then just the marked alias. IT6, whose
        ' name contains grx, is not found.
        Dim html As String = Lab("L1", "Action=ReagentWROutletMedCategory&sword=grx&Oucode=O5&mode=AL")
        Assert.Contains("""><span style='color:red'>grx</span></a>", html)
        Assert.DoesNotContain("IT6", html)
        ' Mode DS searches the description instead, so the results swap: IT6 is found and IT5 is
        ' not.
        html = Lab("L1", "Action=ReagentWROutletMedCategory&sword=grx&Oucode=O5&mode=DS")
        Assert.Contains("Giemsa <span style='color:red'>grx</span>", html)
        Assert.DoesNotContain("IT5", html)
        html = Lab("L1", "Action=ReagentWROutletMedCategory&sword=o'n&Oucode=O5&mode=DS")
        Assert.Contains("FillMedList('O\u0027Neil Stain','IT7','MC5','Stains','ON\u0027S','N','0');""><span style='color:red'>o&#39;n</span>eil Stain", html)
    End Sub

    <Fact>
    Public Sub AHospitalBoundListWithoutSignInAnswersNothingAndLogs()
        ' Without sign-in, the hospital-bound list answers an empty string and writes an entry
        ' naming LR_GetDoctor to the site's error log.
        Assert.Equal("", Page(Nothing, "Action=GetDoctor&sWord=dr"))
        Assert.Contains("Method : LR_GetDoctor", ErrorLog())
    End Sub

    <Fact>
    Public Sub ASearchThatMatchesNothing()
        ' Lists with no match answer differently. Antibiotics and categories give a message, while
        ' technicians and growth values give an empty answer.
        Assert.Contains("No Data Found", Lab("L1", "Action=Antibiotics&sFilter=zzqq"))
        Assert.Contains("No Category Found", Lab("L1", "Action=ReagentGetMedCategory&sWord=zzqq"))
        Assert.Equal("", Lab("L1", "Action=LabTechnicians&Searchval=zzqq"))
        Assert.Equal("", Lab("L1", "Action=GrowthValues&Searchval=zzqq"))
    End Sub

End Class
