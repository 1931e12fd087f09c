''' <summary>EmrAPI: the nursing station's patient information, procedure and medicine requests.</summary>
Partial Public Class EmrAPITests

    <Fact>
    Public Sub PatientInformationHasThePatientHisAllergiesAndAdmissions()
        Dim w = MakeWorld()
        ' Judging by its use here, m(0) is a generic code, m(1) and m(2) are item codes, and m(4)
        ' is the pharmacy code.
        Dim m = MakeMedicines(w)
        ' One drug allergy of type D tied to a generic and an item, and one other allergy of type
        ' X for a food. The answer must list both.
        Sql("INSERT INTO PATIENTALLERGY (PT_NO, PAC_TYPE, GN_CODE, IT_CODE) VALUES (@p0, 'D', @p1, @p2)", w.P1, m(0), m(1))
        Sql("INSERT INTO PATIENTALLERGY (PT_NO, PAC_TYPE, PAC_ALGYTYPE, PAC_OTHER) VALUES (@p0, 'X', 'Food', 'Peanuts')", w.P1)
        Dim answer = Emr("inpatient/patient_info", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .listCount = 10, .pageIndex = 1}, w.Nurse())
        Ok(answer)
        Assert.Equal("Asha Rao", answer("data")("patientDetails")(0)("patientName").ToString())
        Assert.Equal(2, answer("data")("patientInfoAllergyList").Count())
        ' The last visit details must start with the current admission, IP1.
        Assert.Equal(w.IP1, answer("data")("patientLastVisitDetails")(0)("ipNo").ToString())
        ' An empty hospital code must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/patient_info", New With {.hospitalCode = "", .patientId = w.P1}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub OutletAndPickContainerListsHaveTheLabsAndContainers()
        Dim w = MakeWorld()
        Dim l1 = Unique("LB"), l2 = Unique("LB")
        ' Two LB outlets are inserted under w.H, and outlet_list must return exactly these two.
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_TYPE, MH_CODE) VALUES (@p0, 'Main lab', 'LB', @p2), (@p1, 'Micro lab', 'LB', @p2)", l1, l2, w.H)
        Dim outlets = Emr("inpatient/outlet_list", New With {.hospitalCode = w.H}, w.Nurse())
        Ok(outlets)
        Assert.Equal(2, outlets("data")("outletList").Count())
        ' The container code is cut to its first four characters, and the second code adds B. The
        ' table is not tied to the world, and ON CONFLICT DO NOTHING skips rows that already
        ' exist, so only a lower bound of two can be asserted.
        Dim c = Unique("C").Substring(0, 4)
        Sql("INSERT INTO PICKCONTAINER (PPC_CODE, PPC_CONTAINER, PPC_COLOR) VALUES (@p0, @p0 || ' red top', 'RED'), (@p1, @p0 || ' blue top', 'BLUE') ON CONFLICT DO NOTHING", c, c & "B")
        ' The container list is called with no body.
        Dim containers = Emr("inpatient/pick_container_list", Nothing, w.Nurse())
        Ok(containers)
        Assert.True(containers("data")("pickContainerList").Count() >= 2)
    End Sub

    ''' <summary>
    ''' ProcedureItem builds one request line for a code. saved, removed and edited default to 0,
    ''' and pickDate falls back to today as yyyy-MM-dd when Nothing is passed, through the
    ''' two-argument If.
    ''' </summary>
    Private Shared Function ProcedureItem(code As String, Optional slNo As String = "0", Optional saved As String = "0", Optional removed As String = "0", Optional requestSlNo As String = "",
                                          Optional pickDate As String = Nothing, Optional edited As String = "0") As Object
        Return New With {.slNo = slNo, .procedureName = code, .procedureCode = code, .priority = "R", .pickContainerCode = "", .pickBy = "", .pickDate = If(pickDate, Date.Today.ToString("yyyy-MM-dd")), .pickTime = "",
                         .pickTimeCode = "", .quantity = "1", .amount = "100", .removed = removed, .saved = saved, .edited = edited, .requestSlNo = requestSlNo, .proced = "P",
                         .reportType = "LAB", .remarks = "", .unitAmount = "100"}
    End Function

    <Fact>
    Public Sub ProcedureRequestsAreListedWithTheirItems()
        Dim w = MakeWorld()
        Dim codes = MakeProcedures(w)
        ' Both requests use the outlet stored on the first procedure.
        Dim lab = CStr(Scalar("SELECT OU_CODE FROM PROCEDUREMAST WHERE PD_CODE = @p0", codes(0)))
        ' Each code goes in its own request, so two requests are listed.
        For Each c In codes
            Ok(Emr("inpatient/add_procedure_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .outletCode = lab, .cancelReason = "",
                                                                .previousProcedureDetailsList = {ProcedureItem(c)}}, w.Nurse()))
        Next
        Dim list = Emr("inpatient/previous_procedure_request_list", New With {.patientId = w.P1, .ipNo = w.IP1}, w.Nurse())
        Ok(list)
        Assert.Equal(2, list("data")("previousProcedureList").Count())
        ' The first listed request is expected to hold codes(1), the one added later.
        Dim requestNo = list("data")("previousProcedureList")(0)("requestNo").ToString()
        Dim details = Emr("inpatient/previous_procedure_request_details_list", New With {.requestNo = requestNo}, w.Nurse())
        Ok(details)
        Assert.Equal(codes(1), details("data")("previousProcedureDetailsList")(0)("procedureCode").ToString())
        ' An item with an empty procedure code must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/add_procedure_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .outletCode = lab,
                                                                                .previousProcedureDetailsList = {ProcedureItem("")}}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub ProcedureItemSentBackAsTheDetailsListGaveItIsRemoved()
        Dim w = MakeWorld()
        Dim codes = MakeProcedures(w)
        Dim lab = CStr(Scalar("SELECT OU_CODE FROM PROCEDUREMAST WHERE PD_CODE = @p0", codes(0)))
        ' One request carries both procedures.
        Ok(Emr("inpatient/add_procedure_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .outletCode = lab, .cancelReason = "",
                                                            .previousProcedureDetailsList = {ProcedureItem(codes(0)), ProcedureItem(codes(1))}}, w.Nurse()))
        Dim requestNo = CStr(Scalar("SELECT PR_NO::text FROM PROCREQUEST WHERE IP_NO = @p0", w.IP1))
        ' A fixed pick date is written into both detail rows so the next save can be checked
        ' against it.
        Sql("UPDATE PROCREQUESTDETL SET PRD_PICKDATE = '2026-11-15' WHERE PR_NO::text = @p0", requestNo)
        Dim items = Emr("inpatient/previous_procedure_request_details_list", New With {.requestNo = requestNo}, w.Nurse())("data")("previousProcedureDetailsList")
        ' items(1) will be sent back removed and items(0) kept. Each item's requestSlNo must equal
        ' the request number.
        Dim item = items(1), kept = items(0)
        Assert.Equal(requestNo, item("requestSlNo").ToString())
        ' Both lines go back as saved, with the serials, request numbers and pick dates the
        ' details list gave. The first has removed set and the second has edited set. The removed
        ' line must be flagged Y. The kept line must keep the fixed pick date after its pick-date
        ' text has gone through the list and back.
        Ok(Emr("inpatient/add_procedure_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .outletCode = lab, .cancelReason = "not needed",
                                                            .previousProcedureDetailsList = {ProcedureItem(codes(1), item("slNo").ToString(), "1", "1", item("requestSlNo").ToString(), item("pickDate").ToString()),
                                                                                             ProcedureItem(codes(0), kept("slNo").ToString(), "1", "0", kept("requestSlNo").ToString(), kept("pickDate").ToString(), "1")}}, w.Nurse()))
        Assert.Equal("Y", CStr(Scalar("SELECT PRC_REMOVED FROM PROCREQUESTDETL WHERE PR_NO::text = @p0 AND PD_CODE = @p1", requestNo, codes(1))))
        Assert.Equal("2026-11-15", CStr(Scalar("SELECT PRD_PICKDATE::date::text FROM PROCREQUESTDETL WHERE PR_NO::text = @p0 AND PD_CODE = @p1", requestNo, codes(0))))
    End Sub

    ''' <summary>
    ''' RequestItem builds one medicine line: 4 units at 2.5 each, not breakable, with saved and
    ''' removed defaulting to 0.
    ''' </summary>
    Private Shared Function RequestItem(code As String, Optional saved As String = "0", Optional removed As String = "0") As Object
        Return New With {.slNo = "1", .medicineName = code, .medicineCode = code, .unitAmount = "2.5", .quantity = "4", .breakable = "N", .loose = "", .billNo = "N",
                         .removed = removed, .saved = saved, .edited = "0"}
    End Function

    <Fact>
    Public Sub MedicineRequestsAreListedWithTheirItems()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Dim request = New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .pharmacyCode = m(4), .dischargeAdvice = "N", .cancelReason = "",
                                .looseStatus = "N", .requestNo = "", .paymentMode = "Credit", .priority = "Normal",
                                .nurseMedicineDetailsList = {RequestItem(m(1)), RequestItem(m(2))}}
        Ok(Emr("inpatient/add_medicine_request", request, w.Nurse()))
        ' A second request for m(1) while the first is still unbilled must fail with a message
        ' ending in is Pending to Bill.
        Dim again = Emr("inpatient/add_medicine_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .pharmacyCode = m(4), .dischargeAdvice = "N",
                                                                     .cancelReason = "", .looseStatus = "N", .requestNo = "", .paymentMode = "Credit", .priority = "Normal",
                                                                     .nurseMedicineDetailsList = {RequestItem(m(1))}}, w.Nurse())
        Assert.EndsWith("is Pending to Bill", again("errorinfo")("message").ToString())
        ' Setting the sold quantity equal to the requested quantity for m(1) clears the block, and
        ' the same request is then accepted.
        Sql("UPDATE MEDREQUESTDETL SET DRN_SALEQTY = DRN_QTY WHERE IT_CODE = @p0", m(1))
        Ok(Emr("inpatient/add_medicine_request", New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .pharmacyCode = m(4), .dischargeAdvice = "N",
                                                            .cancelReason = "", .looseStatus = "N", .requestNo = "", .paymentMode = "Credit", .priority = "Normal",
                                                            .nurseMedicineDetailsList = {RequestItem(m(1))}}, w.Nurse()))
        Dim list = Emr("inpatient/previous_nurse_medicine_request_list", New With {.ipNo = w.IP1}, w.Nurse())
        Ok(list)
        Assert.Equal(2, list("data")("previousNurseMedicineRequestList").Count())
        ' The test expects index 1 to be the first request, the one with both medicines, and the
        ' later request to be at index 0.
        Dim first = list("data")("previousNurseMedicineRequestList")(1)("requestNo").ToString()
        Dim details = Emr("inpatient/previous_nurse_medicine_request_details_list", New With {.requestNo = first}, w.Nurse())
        Ok(details)
        Assert.Equal({m(1), m(2)}, details("data")("previousNurseMedicineRequestDetails").Select(Function(n) n("medicineCode").ToString()).ToArray())
        ' A request without a pharmacy code or doctor must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/add_medicine_request", New With {.ipNo = w.IP1, .patientId = w.P1, .pharmacyCode = "", .nurseMedicineDetailsList = {RequestItem(m(1))}}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub NurseMedicineAndGenericListsGiveThePharmacysMedicines()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' Filtering by the generic m(0) in pharmacy m(4) must give two medicines.
        Dim medicines = Emr("inpatient/nurse_medicine_list", New With {.ipNo = w.IP1, .hospitalCode = w.H, .pharmacyCode = m(4), .looseStatus = "N", .genericCode = m(0),
                                                                        .schemeCode = "", .listCount = 10, .pageIndex = 1, .searchTerm = ""}, w.Nurse())
        Ok(medicines)
        Assert.Equal(2, medicines("data")("nurseMedicineList").Count())
        Dim generics = Emr("inpatient/nurse_generic_list", New With {.pharmacyCode = m(4), .listCount = 10, .pageIndex = 1, .searchTerm = m(0)}, w.Nurse())
        Ok(generics)
        Assert.Single(generics("data")("nurseGenericList"))
        ' An empty ipNo must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/nurse_medicine_list", New With {.ipNo = "", .hospitalCode = w.H, .pharmacyCode = m(4)}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub NurseGenericListHasOnlyTheGenericsOfThePharmacysItems()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' This generic's code extends m(0), so it matches the search term, but it has no item and
        ' must not be listed.
        Sql("INSERT INTO GENERIC (GN_CODE, GNC_DESC) VALUES (@p0 || 'N', @p0 || ' without an item')", m(0))
        Dim generics = Function(pharmacy As String) Emr("inpatient/nurse_generic_list", New With {.pharmacyCode = pharmacy, .listCount = 10, .pageIndex = 1, .searchTerm = m(0)},
                                                         w.Nurse())("data")("nurseGenericList").Select(Function(n) n("genericCode").ToString()).ToArray()
        Assert.Equal({m(0)}, generics(m(4)))
        ' A pharmacy code with no items gives an empty list.
        Assert.Empty(generics(Unique("PH")))
    End Sub

    <Fact>
    Public Sub NurseTemplateMedicineListGivesTheTemplatesMedicines()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Dim t = Unique("CO")
        Sql("INSERT INTO PRESCTEMPLATE (CO_CODE, COC_DESC) VALUES (@p0, 'Ward stock')", t)
        ' The template holds two medicines with dosages 2 and 1, and both must come back.
        Sql("INSERT INTO PRESCTEMPLATEMED (CO_CODE, IT_CODE, PTN_DOSAGE) VALUES (@p0, @p1, 2), (@p0, @p2, 1)", t, m(1), m(2))
        Dim answer = Emr("inpatient/nurse_template_medicine_list", New With {.templateCode = t, .pharmacyCode = m(4), .pharmacyName = "Pharmacy"}, w.Nurse())
        Ok(answer)
        Assert.Equal(2, answer("data")("previousNurseMedicineRequestDetails").Count())
    End Sub

    <Fact>
    Public Sub TransactionLogKeepsNoUserToken()
        Dim w = MakeWorld()
        Ok(Emr("inpatient/outlet_list", New With {.hospitalCode = w.H}, w.Nurse()))
        Ok(Emr("home/inpatient_list", Paged(w), w.Doctor()))
        ' HEADERDATA from every log row for the hospital is joined into one string, and & "" turns
        ' the result into a String for the asserts.
        Dim logged = Scalar("SELECT STRING_AGG(HEADERDATA, ' ') FROM MOBAPPTRANSACTIONLOG WHERE MH_CODE = @p0", w.H) & ""
        ' The nurse's user code must appear in the logged headers, but neither the nurse's token
        ' nor the doctor's may.
        Assert.Contains(w.NurseUser, logged)
        Assert.DoesNotContain(w.NurseToken, logged)
        Assert.DoesNotContain(w.DocToken, logged)
    End Sub
End Class
