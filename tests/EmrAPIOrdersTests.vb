''' <summary>EmrAPI: investigations (procedures) and the medicine lists a prescription is made from.</summary>
Partial Public Class EmrAPITests

    ''' <summary>Two laboratory procedures whose names start with a word of their own.</summary>
    Private Shared Function MakeProcedures(w As World) As String()
        ' Both codes come from Unique. Both procedure descriptions are built from codes(0) (the
        ' second row also uses @p0), so a search for codes(0) matches both procedures.
        Dim codes = {Unique("PD"), Unique("PD")}
        Dim lab = Unique("LB")
        ' The outlet row stores w.H in MH_CODE, the same value ProcedureList sends as
        ' hospitalCode. Both procedures below point at this outlet through OU_CODE.
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_TYPE, MH_CODE) VALUES (@p0, 'Main lab', 'LB', @p1)", lab, w.H)
        ' Master rates are 100 and 150, and both rows have type 'L' and status 'A'. The
        ' investigation test compares these rates with the rates it sends.
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PD_TYPE, PDN_RATE, OU_CODE, PDC_REPORTTYPE, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS) VALUES (@p0, @p0 || ' haemoglobin', 'L', 100, @p2, 'LAB', 'HB', 'HAEM', 'A', 'N'), " &
            "(@p1, @p0 || ' platelets', 'L', 150, @p2, 'LAB', 'PLT', 'HAEM', 'A', 'N')", codes(0), codes(1), lab)
        Return codes
    End Function

    ''' <summary>
    ''' Investigation type, paging (page 1, up to 10 rows), doCode w.D1 and ipNo w.IP1 are fixed
    ''' here. Callers vary only the search term and whether the list is limited to favourites.
    ''' </summary>
    Private Shared Function ProcedureList(w As World, search As String, Optional favourites As Boolean = False) As JToken
        Return Emr("inpatient/procedure_list", New With {.investigationType = "Laboratory", .schemeCode = "", .roomCode = "", .doCode = w.D1, .favourites = favourites,
                                                         .insured = False, .hospitalCode = w.H, .outletCode = "", .listCount = 10, .pageIndex = 1, .searchTerm = search,
                                                         .ipNo = w.IP1}, w.Doctor())
    End Function

    ''' <summary>
    ''' Searching codes(0) finds both procedures. After codes(1) is marked favourite for w.D1, the
    ''' favourites-only search gives exactly codes(1). After the mark is removed, that search gives
    ''' nothing.
    ''' </summary>
    <Fact>
    Public Sub ProcedureListFindsByNameAndKeepsFavourites()
        Dim w = MakeWorld()
        Dim codes = MakeProcedures(w)
        Dim answer = ProcedureList(w, codes(0))
        Ok(answer)
        Assert.Equal(2, answer("data")("procedureList").Count())
        Ok(Emr("inpatient/investigation_favourites_add_remove", New With {.hospitalCode = w.H, .doCode = w.D1, .pdCode = codes(1), .template = False, .favourite = True}, w.Doctor()))
        ' Comparing whole arrays also checks that only the one marked procedure comes back when
        ' favourites is True.
        Assert.Equal({codes(1)}, ProcedureList(w, codes(0), True)("data")("procedureList").Select(Function(n) n("pdCode").ToString()).ToArray())
        Ok(Emr("inpatient/investigation_favourites_add_remove", New With {.hospitalCode = w.H, .doCode = w.D1, .pdCode = codes(1), .template = False, .favourite = False}, w.Doctor()))
        ' This is the same favourites-only search, run after the favourite=False call, so the list
        ' must now be empty.
        Assert.Empty(ProcedureList(w, codes(0), True)("data")("procedureList"))
        ' A request with investigationType 'Other' and no searchTerm, paging or ipNo must be
        ' answered with code 107 instead of a list.
        Assert.Equal(107, Code(Emr("inpatient/procedure_list", New With {.investigationType = "Other", .doCode = w.D1, .hospitalCode = w.H}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' Builds one investigationList entry with the remark 'fasting'. With the defaults (empty
    ''' prSlNo, removed False) it describes a new request. With a stored PR_SLNO and removed True it
    ''' refers to an existing row, as the cancellation test does.
    ''' </summary>
    Private Shared Function Investigation(code As String, rate As String, Optional prSlNo As String = "", Optional removed As Boolean = False) As Object
        Return New With {.procedureCode = code, .procedureName = code, .remarks = "fasting", .outletCode = "", .approvalRequired = "N", .prSlNo = prSlNo, .itemSlNo = "1",
                         .scheme = "N", .rate = rate, .schemeCode = "", .roomCode = "", .futureRequestDate = "", .requestedDate = "", .procedurePriority = "R",
                         .itemEdited = False, .removed = removed,
                         .radiologyCheckList = New With {.plain = "", .ivContrast = "", .rectalContrast = "", .oralContrast = "", .mannitol = ""}}
    End Function

    ''' <summary>
    ''' ParamArray lets one investigation_add request carry several entries. visitDate is the
    ''' current time passed through LongDate.
    ''' </summary>
    Private Shared Function AddInvestigations(w As World, ParamArray items As Object()) As JToken
        Return Emr("inpatient/investigation_add", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .visitDate = LongDate(Now), .cvSlNo = "",
                                                            .trSlNo = "", .insuranceNo = "", .ipOtherInvestigation = "", .investigationList = items}, w.Doctor())
    End Function

    ''' <summary>
    ''' admitDate is sent as two days before Now, which is earlier than the visitDate that
    ''' AddInvestigations sends.
    ''' </summary>
    Private Shared Function InvestigationList(w As World) As JToken
        Return Emr("inpatient/investigation_list", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .cvSlNo = "", .trSlNo = "",
                                                             .admitDate = LongDate(Now.AddDays(-2))}, w.Doctor())
    End Function

    ''' <summary>
    ''' Adds both procedures in one request, at rates 100 and 120. Both must be listed. The rate
    ''' sent for codes(1) differs from its master rate, and that row must be marked as edited.
    ''' Cancelling codes(0) must leave one row.
    ''' </summary>
    <Fact>
    Public Sub InvestigationsAddedAreListedAndARemovedOneIsCancelled()
        Dim w = MakeWorld()
        Dim codes = MakeProcedures(w)
        Ok(AddInvestigations(w, Investigation(codes(0), "100"), Investigation(codes(1), "120")))
        Dim answer = InvestigationList(w)
        Ok(answer)
        Dim list = answer("data")("investigationList")
        Assert.Equal(2, list.Count())
        ' codes(1) was sent at 120 against its master rate of 150, so its row must hold 'Y'.
        ' codes(0) was sent at its master rate of 100.
        Assert.Equal("Y", CStr(Scalar("SELECT PRC_DOCRATEEDIT FROM IPINVESTIGATION WHERE IP_NO = @p0 AND PD_CODE = @p1", w.IP1, codes(1))))
        ' PR_SLNO is cast to text because Investigation takes prSlNo as a string. The value
        ' identifies the stored row for codes(0).
        Dim prSlNo = CStr(Scalar("SELECT PR_SLNO::text FROM IPINVESTIGATION WHERE IP_NO = @p0 AND PD_CODE = @p1", w.IP1, codes(0)))
        ' Resending codes(0) with its stored serial and removed True cancels that row, so the list
        ' that follows holds only codes(1).
        Ok(AddInvestigations(w, Investigation(codes(0), "100", prSlNo, True)))
        Assert.Single(InvestigationList(w)("data")("investigationList"))
        ' An investigation_add with an empty visitDate and an empty investigationList must be
        ' answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/investigation_add", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .visitDate = "",
                                                                            .investigationList = New Object() {}}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub InvestigationRemarksAndOtherTextKeepTheirApostrophes()
        Dim w = MakeWorld()
        ' Going through JObject lets the test overwrite remarks on an entry that Investigation
        ' built.
        Dim item = JObject.FromObject(Investigation(MakeProcedures(w)(0), "100"))
        item("remarks") = "it's swollen"
        ' Both the item remark and ipOtherInvestigation contain an apostrophe, and both must be
        ' stored exactly as sent.
        Ok(Emr("inpatient/investigation_add", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .visitDate = LongDate(Now), .cvSlNo = "",
                                                        .trSlNo = "", .insuranceNo = "", .ipOtherInvestigation = "x-ray if it's worse", .investigationList = {item}}, w.Doctor()))
        ' The remark is read from IPINVESTIGATION and the other-investigation text from IPCONSULT,
        ' both by IP_NO, and each is compared whole.
        Assert.Equal("it's swollen", CStr(Scalar("SELECT PRC_REMARKS FROM IPINVESTIGATION WHERE IP_NO = @p0", w.IP1)))
        Assert.Equal("x-ray if it's worse", CStr(Scalar("SELECT IPC_OTHRINVESTIGATION FROM IPCONSULT WHERE IP_NO = @p0", w.IP1)))
    End Sub

    <Fact>
    Public Sub InvestigationTemplateListGivesTheTemplatesProcedures()
        Dim w = MakeWorld()
        Dim codes = MakeProcedures(w)
        Dim template = Unique("IT")
        ' Two INVTEMPLATEITEM rows, with quantities 1 and 2, tie both procedures to a fresh
        ' template code. investigation_template_list for that code must return both.
        Sql("INSERT INTO INVTEMPLATEITEM (IVT_CODE, PD_CODE, ITN_QTY) VALUES (@p0, @p1, 1), (@p0, @p2, 2)", template, codes(0), codes(1))
        Dim answer = Emr("inpatient/investigation_template_list", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .templateCode = template,
                                                                              .cvSlNo = "", .trSlNo = ""}, w.Doctor())
        Ok(answer)
        Assert.Equal(2, answer("data")("investigationList").Count())
    End Sub

    ''' <summary>Two medicines of one generic, one unit, route, remark and a BD frequency (dosage 1-0-1) with two dose times.</summary>
    Friend Shared Function MakeMedicines(w As World) As String()
        Dim g = Unique("G"), m1 = Unique("M"), m2 = Unique("M"), fm = Unique("F"), ph = Unique("PH")
        ' DS_CODE is the largest existing value plus one, or 1 when DOSAGE is empty (for example,
        ' a maximum of 41 gives 42). Because it is numeric and not from Unique, it is returned as
        ' text in the last slot.
        Dim ds = CInt(Scalar("SELECT COALESCE(MAX(DS_CODE), 0) + 1 FROM DOSAGE"))
        Sql("INSERT INTO GENERIC (GN_CODE, GNC_DESC, GNC_ALIAS) VALUES (@p0, @p0 || ' paracetamol', 'PCM')", g)
        ' FREQUENCY refers to ds before the DOSAGE row exists. The two rows point at each other
        ' through DS_CODE and FM_CODE. FMN_QTY 2 matches the two dose times that follow.
        Sql("INSERT INTO FREQUENCY (FM_CODE, FMC_DESC, FMN_QTY, DS_CODE) VALUES (@p0, @p0, 2, @p1)", fm, ds)
        ' The two times, 08:00 AM and 08:00 PM, are the frequencyTimeDetails that the prescription
        ' and frequency-editing tests expect to count as two.
        Sql("INSERT INTO FREQUENCYTIME (FM_CODE, FMN_SLNO, FMN_TIME) VALUES (@p0, 1, '08:00 AM'), (@p0, 2, '08:00 PM')", fm)
        Sql("INSERT INTO DOSAGE (DS_CODE, DSC_DESC, DSC_ALIAS, FM_CODE, DSN_COUNT) VALUES (@p0, @p1 || ' 1-0-1', 'BD', @p1, 2)", ds, fm)
        ' The unit, route and remark codes are g with the suffixes U, R and K, so tests rebuild
        ' them as m(0) & "U" and so on. Only the unit insert skips a conflicting row.
        Sql("INSERT INTO UNIT (UN_CODE, UNC_DESC, UNC_ALIAS) VALUES (@p0, @p0 || ' tablet', 'NO') ON CONFLICT DO NOTHING", g & "U")
        Sql("INSERT INTO MEDROUTE (MR_CODE, MR_DESC, MR_ALIAS) VALUES (@p0, @p0 || ' oral', 'PO')", g & "R")
        Sql("INSERT INTO MEDREMARKS (RM_CODE, RMC_DESC, RMC_ALIAS) VALUES (@p0, @p0 || ' after food', 'AF')", g & "K")
        ' Both items share generic g, route, unit and dosage ds. The tablet has MRP 2.5 and a
        ' 5-day period; the syrup has MRP 40 and a 3-day period. Both descriptions start with g.
        Sql("INSERT INTO ITEM (IT_CODE, ITC_DESC, ITC_MEDICINE, GN_CODE, ITC_STRENGTH, ITN_MRP, MR_CODE, UN_CODE, DS_CODE, ITC_PERIODTYPE, ITN_PERIOD) VALUES " &
            "(@p0, @p2 || ' tab 500', 'Y', @p2, '500 mg', 2.5, @p3, @p4, @p5, 'D', 5), (@p1, @p2 || ' syrup', 'Y', @p2, '125 mg', 40, @p3, @p4, @p5, 'D', 3)",
            m1, m2, g, g & "R", g & "U", ds)
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_TYPE, MH_CODE) VALUES (@p0, 'Pharmacy', 'PH', @p1)", ph, w.H)
        ' The tablet has 100 in stock at the pharmacy outlet and the syrup has 0. Both are at the
        ' outlet stored with w.H.
        Sql("INSERT INTO ITEMSTOCK (IT_CODE, OU_CODE, STN_QTY) VALUES (@p0, @p2, 100), (@p1, @p2, 0)", m1, m2, ph)
        ' The slots are: 0 generic, 1 tablet, 2 syrup, 3 frequency, 4 pharmacy, 5 dosage code.
        ' Every later helper indexes this array by these positions.
        Return {g, m1, m2, fm, ph, ds.ToString()}
    End Function

    <Fact>
    Public Sub GenericListFindsTheGenericAndItsFavouriteMark()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' Searches by the generic code within pharmacy m(4). The first entry returned must be that
        ' generic.
        Dim request = New With {.patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .favourites = False, .allergyDisplay = False, .externalGenerics = False,
                                .templateGenerics = False, .pharmacyCode = m(4), .searchTerm = m(0), .listCount = 10, .pageIndex = 1}
        Dim answer = Emr("inpatient/generic_list", request, w.Doctor())
        Ok(answer)
        Assert.Equal(m(0), answer("data")("genericList")(0)("code").ToString())
    End Sub

    <Fact>
    Public Sub MedicineListGivesTheMedicineSearchedByItsCode()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' The first search uses the tablet's own code, which must come first in the result.
        Dim request = New With {.patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .favourites = False, .allergyDisplay = "false", .anyWhereSearch = True,
                                .hideNonSaleable = False, .insured = "", .accessFrom = "", .schemeCode = "", .pharmacyCode = m(4), .externalMedicine = False,
                                .templateMedicine = False, .searchTerm = m(1), .genericCode = "", .listCount = 10, .pageIndex = 1}
        Dim answer = Emr("inpatient/medicine_list", request, w.Doctor())
        Ok(answer)
        Assert.Equal(m(1), answer("data")("medicineList")(0)("itemCode").ToString())
        ' VB anonymous-type properties without Key are writable, so the same request is reused.
        ' The lowercased generic code starts both item descriptions, and the test expects both
        ' items whatever the case.
        request.searchTerm = m(0).ToLower()
        Assert.Equal(2, Emr("inpatient/medicine_list", request, w.Doctor())("data")("medicineList").Count())
    End Sub

    <Fact>
    Public Sub RouteUnitAndRemarksListsFindByName()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' Each search term joins a code with the first word of its description, for example m(0) &
        ' "R oral" for the route described as its code plus ' oral'.
        Dim route = Emr("inpatient/route_list", New With {.searchTerm = m(0) & "R oral", .listCount = 10, .pageIndex = 1}, w.Doctor())
        Ok(route)
        Assert.Equal(m(0) & "R", route("data")("routeList")(0)("code").ToString())
        Dim uom = Emr("inpatient/uom_list", New With {.searchTerm = m(0) & "U tablet", .listCount = 10, .pageIndex = 1}, w.Doctor())
        Ok(uom)
        Assert.Single(uom("data")("uomList"))
        Dim remarks = Emr("inpatient/remarks_list", New With {.searchTerm = m(0) & "K after", .listCount = 10, .pageIndex = 1}, w.Doctor())
        Ok(remarks)
        Assert.Single(remarks("data")("remarksList"))
    End Sub

    <Fact>
    Public Sub FrequencyAndPharmacyListsHaveWhatWasMade()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' Searching by the frequency code m(3) must return a row whose frequencyCode is the dosage
        ' code m(5), not the FM_CODE.
        Dim frequency = Emr("inpatient/frequency_list", New With {.doCode = w.D1, .hospitalCode = w.H, .favourites = False, .searchTerm = m(3), .listCount = 10, .pageIndex = 1}, w.Doctor())
        Ok(frequency)
        Assert.Equal(m(5), frequency("data")("frequencyList")(0)("frequencyCode").ToString())
        ' The pharmacy outlet made by MakeMedicines for w.H must be among those listed for w.H.
        Dim pharmacy = Emr("inpatient/pharmacy_list", New With {.hospitalCode = w.H}, w.Doctor())
        Ok(pharmacy)
        Assert.Contains(pharmacy("data")("pharmacyList"), Function(n) n("pharmacyCode").ToString() = m(4))
    End Sub

End Class
