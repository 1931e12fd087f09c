''' <summary>EmrAPI: prescriptions, their templates and settings, vitals and special care.</summary>
Partial Public Class EmrAPITests

    ''' <summary>
    ''' Builds one prescriptionDetails entry from the MakeMedicines array: m(0) gives the generic
    ''' and unit prefix, m(3) the frequency, m(5) the dosage code, and m(4) is not used here. slNo
    ''' fills both itemSlNo and slNo. Passing a stored slNo with saved and removed set to "1" asks
    ''' for that medicine to be taken off.
    ''' </summary>
    Private Shared Function Medicine(m As String(), item As String, Optional slNo As String = "1", Optional saved As String = "0", Optional removed As String = "0") As Object
        ' time uses the invariant culture so that 'tt' gives AM or PM on any machine culture. The
        ' two frequencyTimeDetails repeat the FREQUENCYTIME rows made by MakeMedicines.
        Return New With {.genericName = "Paracetamol", .genericCode = m(0), .medicineName = item, .category = "T", .itemCode = item, .strength = "500 mg", .dosage = "1",
                         .uomCode = m(0) & "U", .uom = "tablet", .frequency = m(3), .frequencyCode = m(5), .fmCode = m(3), .route = "oral", .routeCode = "1",
                         .time = Now.ToString("dd/MM/yyyy hh:mm tt", Globalization.CultureInfo.InvariantCulture), .remarks = "after food", .remarkCode = "1",
                         .period = "5", .totalQuantity = "10", .status = "", .periodType = "D", .billed = "0", .cancelled = "0", .mrp = "2.5", .saved = saved,
                         .removed = removed, .itemSlNo = slNo, .slNo = slNo, .multipleFrequency = "false", .multiDosage = "N", .externalMedicine = "N", .onceOnly = "false", .sendRequest = "false",
                         .drugMarked = "0", .disContinuedReason = "", .prescriptionType = "", .scheme = "", .medicineRepeatReason = "", .removeReason = "",
                         .frequencyList = {New With {.itemCode = item, .itemSlNo = "0", .fmCode = m(3), .frequencyCode = m(5),
                                                     .frequencyTimeDetails = {New With {.frequencySlNo = "1", .frequencyTime = "08:00 AM", .frequencyName = "BD"},
                                                                              New With {.frequencySlNo = "2", .frequencyTime = "08:00 PM", .frequencyName = "BD"}}}}}
    End Function

    ''' <summary>
    ''' pharmacyCode comes from m(4), so whichever world made the medicines decides which pharmacy
    ''' is sent. The priority 'H' and the otherAdvices text are read back by the first prescription
    ''' test.
    ''' </summary>
    Private Shared Function AddPrescription(w As World, m As String(), ParamArray medicines As Object()) As JToken
        Return Emr("inpatient/prescription_add", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .pharmacyCode = m(4), .priority = "H",
                                                          .otherAdvices = "plenty of fluids", .voSlNo = "", .cvSlNo = "", .trSlNo = "", .PrescriptionMode = "",
                                                          .prescriptionDetails = medicines}, w.Doctor())
    End Function

    Private Shared Function PrescriptionList(w As World) As JToken
        Return Emr("inpatient/prescription_list", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .voSlNo = "", .cvSlNo = "", .trSlNo = "",
                                                           .PrescriptionMode = ""}, w.Doctor())
    End Function

    <Fact>
    Public Sub PrescriptionAddedIsListedWithItsDoseTimesAndARemovedMedicineGoes()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Ok(AddPrescription(w, m, Medicine(m, m(1), "1"), Medicine(m, m(2), "2")))
        Dim answer = PrescriptionList(w)
        Ok(answer)
        ' prescriptionList is a single object here, not an array. It holds prescriptionDetails
        ' next to header fields such as otherAdvices and priority.
        Dim details = answer("data")("prescriptionList")("prescriptionDetails")
        Assert.Equal({m(1), m(2)}, details.Select(Function(n) n("itemCode").ToString()).ToArray())
        Assert.Equal("plenty of fluids", answer("data")("prescriptionList")("otherAdvices").ToString())
        ' The priority sent as 'H' must be listed as 'High'.
        Assert.Equal("High", answer("data")("prescriptionList")("priority").ToString())
        ' The serial given to the first medicine on saving is what the removal request must carry.
        Dim slNo = details(0)("slNo").ToString()
        ' Resending the tablet with its stored slNo, saved "1" and removed "1" takes it off,
        ' leaving only the syrup.
        Ok(AddPrescription(w, m, Medicine(m, m(1), slNo, "1", "1")))
        Assert.Single(PrescriptionList(w)("data")("prescriptionList")("prescriptionDetails"))
        ' With w.Wrong() in place of w.Doctor() and most fields absent, the call must return code
        ' 101.
        Assert.Equal(101, Code(Emr("inpatient/prescription_list", New With {.patientId = w.P1, .ipNo = w.IP1}, w.Wrong())))
    End Sub

    <Fact>
    Public Sub PharmacyListAndThePrescriptionsPharmacyAreTheHospitals()
        ' The medicines and pharmacy are made only under other, so nothing made here is stored
        ' with w.H.
        Dim w = MakeWorld(), other = MakeWorld()
        Dim m = MakeMedicines(other)
        Assert.Empty(Emr("inpatient/pharmacy_list", New With {.hospitalCode = w.H}, w.Doctor())("data")("pharmacyList"))
        ' A prescription for w that sends other's pharmacy m(4) must fail with the message
        ' 'Pharmacy not set'.
        Assert.Equal("Pharmacy not set", AddPrescription(w, m, Medicine(m, m(1)))("errorinfo")("message").ToString())
        Ok(AddPrescription(other, m, Medicine(m, m(1))))
        ' The same prescription under other succeeds and stores m(4) as PH_CODE on its IPPRESCMED
        ' row.
        Assert.Equal(m(4), CStr(Scalar("SELECT PH_CODE FROM IPPRESCMED WHERE IP_NO = @p0", other.IP1)))
    End Sub

    <Fact>
    Public Sub PreviousMedicinesAreThoseOfThePatientsOtherAdmissions()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Ok(AddPrescription(w, m, Medicine(m, m(1)), Medicine(m, m(2), "2")))
        ' An empty ipNo lets the two medicines just prescribed appear, and each must carry both
        ' dose times.
        Dim request = New With {.doCode = w.D1, .patientId = w.P1, .ipNo = "", .hospitalCode = w.H, .prescriptionType = ""}
        Dim answer = Emr("inpatient/previous_medicine_list", request, w.Doctor())
        Ok(answer)
        Assert.Equal(2, answer("data")("previousMedicineList").Count())
        Assert.Equal(2, answer("data")("previousMedicineList")(0)("frequencyList")(0)("frequencyTimeDetails").Count())
        ' Passing the admission that holds those medicines must leave the list empty.
        Assert.Empty(Emr("inpatient/previous_medicine_list", New With {.doCode = w.D1, .patientId = w.P1, .ipNo = w.IP1, .hospitalCode = w.H}, w.Doctor())("data")("previousMedicineList"))
        ' An empty patientId must be answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/previous_medicine_list", New With {.doCode = w.D1, .patientId = "", .hospitalCode = w.H}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub PrescriptionFavouritesAreAddedAndRemoved()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Dim favourite = New With {.medicineCode = m(1), .frequencyCode = m(5), .doCode = w.D1, .periodType = "D", .period = "5", .remarksCode = "1", .remarks = "after food",
                                  .dosage = "1", .favourite = True}
        ' After the add call there must be exactly one MEDFAVOURITE row for w.D1 and the tablet.
        Ok(Emr("inpatient/prescription_favourites_add_remove", favourite, w.Doctor()))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM MEDFAVOURITE WHERE DO_CODE = @p0 AND IT_CODE = @p1", w.D1, m(1))))
        Ok(Emr("inpatient/prescription_favourites_add_remove", New With {.medicineCode = m(1), .frequencyCode = m(5), .doCode = w.D1, .periodType = "D", .period = "5",
                                                                         .remarksCode = "1", .remarks = "after food", .dosage = "1", .favourite = False}, w.Doctor()))
        ' The removal call repeats every field of the add call with favourite False, and must
        ' leave no rows at all for w.D1.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM MEDFAVOURITE WHERE DO_CODE = @p0", w.D1)))
        ' This favourite for the syrup omits remarks and still must be stored as the single row
        ' for w.D1.
        Ok(Emr("inpatient/prescription_favourites_add_remove", New With {.medicineCode = m(2), .frequencyCode = m(5), .doCode = w.D1, .periodType = "D", .period = "5",
                                                                         .remarksCode = "1", .dosage = "1", .favourite = True}, w.Doctor()))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM MEDFAVOURITE WHERE DO_CODE = @p0", w.D1)))
    End Sub

    <Fact>
    Public Sub PrescriptionFavouriteRemarksKeepTheirApostrophe()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Ok(Emr("inpatient/prescription_favourites_add_remove", New With {.medicineCode = m(1), .frequencyCode = m(5), .doCode = w.D1, .periodType = "D", .period = "5",
                                                                         .remarksCode = "1", .remarks = "don't crush", .dosage = "1", .favourite = True}, w.Doctor()))
        ' The remark 'don't crush' must come back from MFC_REMARKS exactly as sent.
        Assert.Equal("don't crush", CStr(Scalar("SELECT MFC_REMARKS FROM MEDFAVOURITE WHERE DO_CODE = @p0", w.D1)))
    End Sub

    <Fact>
    Public Sub MedicineFrequencyEditingListGivesTheDoseTimes()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' With the first dose at 08:00 AM, the two FREQUENCYTIME rows must come back as the dose
        ' times.
        Dim answer = Emr("inpatient/medicine_frequency_editing_list", New With {.itemCode = m(1), .itemSlNo = "1", .category = "T", .frequency = m(3) & " 1-0-1",
                                                                                .fmCode = m(3), .frequencyCode = m(5), .firstDoseTime = "08:00 AM"}, w.Doctor())
        Ok(answer)
        Assert.Equal(2, answer("data")("medicineFrequencyList")(0)("frequencyTimeDetails").Count())
        ' A request with an empty itemSlNo and no frequency fields must be answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/medicine_frequency_editing_list", New With {.itemCode = m(1), .itemSlNo = ""}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub MedicineFrequencyWithAutoTimeChangeSpacesTheDosesByTheDosagesHours()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        ' Turning on DSC_AUTOTIMECHANGE with DSN_MINHOUR 10 makes the dose times depend on the
        ' first dose instead of the stored 08:00 PM.
        Sql("UPDATE DOSAGE SET DSC_AUTOTIMECHANGE = 'Y', DSN_MINHOUR = 10 WHERE DS_CODE = @p0", CInt(m(5)))
        Dim answer = Emr("inpatient/medicine_frequency_editing_list", New With {.itemCode = m(1), .itemSlNo = "1", .category = "T", .frequency = m(3) & " 1-0-1",
                                                                                .fmCode = m(3), .frequencyCode = m(5), .firstDoseTime = "07:00 AM"}, w.Doctor())
        Ok(answer)
        ' The first dose is at 07:00 AM, and 10 hours later gives 05:00 PM for the second of the
        ' two doses.
        Assert.Equal({"07:00 AM", "05:00 PM"}, answer("data")("medicineFrequencyList")(0)("frequencyTimeDetails").Select(Function(n) n("frequencyTime").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub TemplateMedicineTotalIsDoseTimesDosesADayTimesTheDays()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Dim t = Unique("CO")
        Sql("INSERT INTO PRESCTEMPLATE (CO_CODE, COC_DESC, DO_CODE, MH_CODE) VALUES (@p0, 'Fever', @p1, @p2)", t, w.D1, w.H)
        ' Each row's total is dosage times the dosage's two doses a day times the days. Tablet: 2
        ' × 2 × 4 days = 16. Syrup: 1 × 2 × (2 weeks = 14 days) = 28.
        Sql("INSERT INTO PRESCTEMPLATEMED (CO_CODE, IT_CODE, DS_CODE, PTN_DOSAGE, PTN_PERIOD, PTC_PERIODTYPE) VALUES (@p0, @p1, @p3, 2, 4, 'D'), (@p0, @p2, @p3, 1, 2, 'W')",
            t, m(1), m(2), CInt(m(5)))
        Dim medicines = Emr("inpatient/template_medicine_list", New With {.doCode = w.D1, .patientId = w.P1, .hospitalCode = w.H, .pharmacyCode = m(4), .templateCode = t}, w.Doctor())
        Ok(medicines)
        ' Val turns each totalQuantity text into a Double, so the check does not depend on how the
        ' number is formatted.
        Assert.Equal({16.0, 28.0}, medicines("data")("templateMedicines").Select(Function(n) Val(n("totalQuantity").ToString())).ToArray())
    End Sub

    <Fact>
    Public Sub PrescriptionTemplatesAndTheirMedicines()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Dim t1 = Unique("CO"), t2 = Unique("CO")
        ' Both templates belong to w.D1 and w.H. Only t1 gets medicines below.
        Sql("INSERT INTO PRESCTEMPLATE (CO_CODE, COC_DESC, DO_CODE, MH_CODE) VALUES (@p0, 'Fever', @p2, @p3), (@p1, 'Pain', @p2, @p3)", t1, t2, w.D1, w.H)
        Sql("INSERT INTO PRESCTEMPLATEMED (CO_CODE, IT_CODE, DS_CODE, PTN_DOSAGE, PTN_PERIOD, PTC_PERIODTYPE) VALUES (@p0, @p1, @p3, 1, 3, 'D'), (@p0, @p2, @p3, 1, 3, 'D')",
            t1, m(1), m(2), CInt(m(5)))
        ' With an empty searchTerm and showAll False, both of w.D1's templates must be listed.
        Dim templates = Emr("inpatient/prescription_template_list", New With {.doCode = w.D1, .hospitalCode = w.H, .showAll = False, .searchTerm = ""}, w.Doctor())
        Ok(templates)
        Assert.Equal(2, templates("data")("prescriptionTemplateList").Count())
        Dim medicines = Emr("inpatient/template_medicine_list", New With {.doCode = w.D1, .patientId = w.P1, .hospitalCode = w.H, .pharmacyCode = m(4), .templateCode = t1}, w.Doctor())
        Ok(medicines)
        ' t1's medicines must come back in insertion order, tablet then syrup.
        Assert.Equal({m(1), m(2)}, medicines("data")("templateMedicines").Select(Function(n) n("itemCode").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub PrescriptionSettingsAreTheHospitalsAndDoctors()
        Dim w = MakeWorld()
        Dim answer = Emr("inpatient/prescription_settings", New With {.hoCode = w.H, .doCode = w.D1}, w.Doctor())
        Ok(answer)
        ' Only the presence of Doc_IP_PrescriptionSetting is checked, not its contents.
        Assert.NotNull(answer("data")("Doc_IP_PrescriptionSetting"))
        ' An empty hoCode must be answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/prescription_settings", New With {.hoCode = "", .doCode = w.D1}, w.Doctor())))
    End Sub

    Private Shared Sub MapVitals(w As World)
        ' Maps three vital types to w.DP1 with DVN_ORDER 1, 2 and 3. The range list is expected in
        ' that order.
        Sql("INSERT INTO DEPTVITALS (DP_CODE, DVC_TYPE, DVN_ORDER) VALUES (@p0, 'Temperature', 1), (@p0, 'Pulse', 2), (@p0, 'Blood Pressure', 3)", w.DP1)
    End Sub

    <Fact>
    Public Sub VitalsRangeListHasTheDepartmentsVitals()
        Dim w = MakeWorld()
        MapVitals(w)
        Dim answer = Emr("inpatient/vitals_range_list", New With {.hospitalCode = w.H, .doCode = w.D1, .ipNo = w.IP1}, w.Nurse())
        Ok(answer)
        ' The comparison is order-sensitive, so the listed types must follow DVN_ORDER.
        Assert.Equal({"Temperature", "Pulse", "Blood Pressure"}, answer("data")("vitalsDetailList").Select(Function(n) n("type").ToString()).ToArray())
        ' An empty ipNo must be answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/vitals_range_list", New With {.hospitalCode = w.H, .doCode = w.D1, .ipNo = ""}, w.Nurse())))
    End Sub

    Private Shared Function Vitals(w As World, pulse As String) As Object
        ' Only pulse varies between calls. checkDateTimeNow 'Y' is sent with empty date and slNo
        ' fields. The key temperatue is sent as written.
        Return New With {.hospitalCode = w.H, .doCode = w.D1, .ipNo = w.IP1, .checkDateTimeNow = "Y", .hospitalTime = "", .vitalDate = "", .slNo = "", .temperatue = "98.6",
                         .pulse = pulse, .respiration = "18", .sBP = "120", .dBP = "80", .weight = "60", .height = "160", .headCircum = "", .apGarScore = "",
                         .abdominalGirth = "", .bMI = "23", .sPO2 = "98", .eTCO2 = "", .pCO2 = "", .hCO3 = "", .cVP = "", .pH = "", .fHS = "", .vitalFrom = "N", .bowelWash = ""}
    End Function

    <Fact>
    Public Sub VitalsAddedAreListedByVital()
        Dim w = MakeWorld()
        MapVitals(w)
        ' Two entries are saved with pulse 72 and then 80, and both must be stored as separate
        ' VITALSIGNS rows.
        Ok(Emr("inpatient/vitals_add_list", Vitals(w, "72"), w.Nurse()))
        Ok(Emr("inpatient/vitals_add_list", Vitals(w, "80"), w.Nurse()))
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM VITALSIGNS WHERE IP_NO = @p0", w.IP1)))
        Dim answer = Emr("inpatient/vitals_list", New With {.hospitalCode = w.H, .doCode = w.D1, .ipNo = w.IP1}, w.Nurse())
        Ok(answer)
        Dim pulse = Enumerable.First(answer("data")("vitalsList"), Function(n) n("type").ToString() = "Pulse")
        ' Within the Pulse group, the later reading (80) must come before the earlier one (72).
        Assert.Equal({"80", "72"}, pulse("typeVitalDetails").Take(2).Select(Function(n) n("primaryValue").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SpecialCareItemsTemplatesAndInstructions()
        Dim w = MakeWorld()
        Dim s1 = Unique("SC"), s2 = Unique("SC"), t = Unique("ST")
        ' Both item descriptions are built from s1.
        Sql("INSERT INTO SPECIALCAREITEM (SC_CODE, SCC_DESC) VALUES (@p0, @p0 || ' turn every 2 hours'), (@p1, @p0 || ' fall precautions')", s1, s2)
        Sql("INSERT INTO SPECIALCARETEMPLATE (SCT_CODE, SCTC_DESC, DO_CODE) VALUES (@p0, 'Bedridden', @p1)", t, w.D1)
        Sql("INSERT INTO SPECIALCARETEMPLATEITEM (SCT_CODE, SC_CODE) VALUES (@p0, @p1), (@p0, @p2)", t, s1, s2)
        ' Asking for items by template t must return the two items linked to it above.
        Dim items = Emr("inpatient/special_care_item_list", New With {.searchTerm = "", .templateCode = t}, w.Doctor())
        Ok(items)
        Assert.Equal(2, items("data")("specialCareItemList").Count())
        Dim templates = Emr("inpatient/special_care_template_list", New With {.doCode = w.D1}, w.Doctor())
        Ok(templates)
        ' Matching on the whole serialised entry finds t whichever field carries it.
        Assert.Contains(templates("data")("specialCareTemplateList"), Function(n) n.ToString().Contains(t))
        Dim add = New With {.ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H,
                            .specialCareList = {New With {.code = s1, .remarks = "left side", .scSlNo = "", .cancel = "", .saved = ""},
                                                New With {.code = s2, .remarks = "", .scSlNo = "", .cancel = "", .saved = ""}}}
        ' Both items are added as new, with empty serials and flags. Only s1 has a remark.
        Ok(Emr("inpatient/special_care_add_list", add, w.Doctor()))
        Dim list = Emr("inpatient/special_care_list", New With {.ipNo = w.IP1, .doCode = w.D1}, w.Doctor())
        Ok(list)
        Assert.Equal({s1, s2}, list("data")("specialCareList").Select(Function(n) n("code").ToString()).ToArray())
        ' s1's stored serial is needed to refer to its row when cancelling.
        Dim slNo = list("data")("specialCareList")(0)("scSlNo").ToString()
        ' Cancel 'C' with saved 'Y' and the stored serial cancels s1, leaving one item in the
        ' list.
        Ok(Emr("inpatient/special_care_add_list", New With {.ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H,
                                                            .specialCareList = {New With {.code = s1, .remarks = "", .scSlNo = slNo, .cancel = "C", .saved = "Y"}}}, w.Doctor()))
        Assert.Single(Emr("inpatient/special_care_list", New With {.ipNo = w.IP1, .doCode = w.D1}, w.Doctor())("data")("specialCareList"))
        ' An empty ipNo must be answered with code 107.
        Assert.Equal(107, Code(Emr("inpatient/special_care_add_list", New With {.ipNo = "", .doCode = w.D1, .hospitalCode = w.H}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub AMedicineWithoutAFrequencyIsListedWithAnEmptyOne()
        Dim w = MakeWorld()
        Dim m = MakeMedicines(w)
        Ok(AddPrescription(w, m, Medicine(m, m(1))))
        ' DS_CODE is cleared directly in the table after saving, and no request can do the same.
        Sql("UPDATE IPPRESCMED SET DS_CODE = NULL WHERE IP_NO = @p0", w.IP1)
        Dim answer = PrescriptionList(w)
        Ok(answer)
        ' The medicine must still be listed, with frequency given as an empty string.
        Assert.Equal("", answer("data")("prescriptionList")("prescriptionDetails")(0)("frequency").ToString())
    End Sub
End Class
