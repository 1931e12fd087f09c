''' <summary>EmrAPI: daily visits, service entries, taxes and discounts, and the in-patient menu.</summary>
Partial Public Class EmrAPITests

    ''' <summary>Two visit types with a tax, and Dr One's rate for the first.</summary>
    Private Shared Function MakeVisitTypes(w As World) As String()
        Dim v1 = Unique("VS"), v2 = Unique("VS"), tx = Unique("TX")
        ' The tax row has a sale percentage of 5 and a description that starts with its own code,
        ' which lets tax_head_list find it by searching for v(2).
        Sql("INSERT INTO TAX (TX_CODE, TXC_DESC, TXC_ALIAS, TXN_SALPER) VALUES (@p0, @p0 || ' GST 5', 'GST5', 5)", tx)
        ' Both descriptions are built from @p0, the first visit code, so a search by v(0) also
        ' finds the emergency type. VisitTypesAndTheDoctorsTaxAndCharge counts on that when it
        ' expects two results. Each type carries the new tax and a tax split of 50.
        Sql("INSERT INTO VISITYPE (VS_CODE, VSC_DESC, VSC_ALIAS, VSC_TAXCODE, VSN_TAXSPLITPER) VALUES (@p0, @p0 || ' round', 'R', @p2, 50), (@p1, @p0 || ' emergency', 'E', @p2, 50)", v1, v2, tx)
        ' Only the first visit type gets a doctor rate, 500 for w.D1. The doctor tax details asked
        ' for v(0) are expected to carry this figure.
        Sql("INSERT INTO DOCTORVISITRATE (DO_CODE, VS_CODE, DVN_RATE) VALUES (@p0, @p1, 500)", w.D1, v1)
        ' Callers index the result by position: v(0) and v(1) are the visit codes and v(2) is the
        ' tax code.
        Return {v1, v2, tx}
    End Function

    <Fact>
    Public Sub VisitTypesAndTheDoctorsTaxAndCharge()
        Dim w = MakeWorld()
        Dim v = MakeVisitTypes(w)
        ' The search term is the first visit code, yet both types match because both descriptions
        ' begin with it.
        Dim types = Emr("inpatient/visit_type_list", New With {.searchTerm = v(0), .hospitalCode = w.H}, w.Doctor())
        Ok(types)
        Assert.Equal(2, types("data")("visitTypeList").Count())
        Dim tax = Emr("inpatient/doctor_tax_details_list", New With {.hospitalCode = w.H, .doctorCode = w.D1, .visitCode = v(0), .ipNo = w.IP1}, w.Doctor())
        Ok(tax)
        ' Contains over the serialized row checks only that the rate and the tax code appear
        ' somewhere in the first detail, not which fields hold them.
        Assert.Contains("500", tax("data")("doctorTaxDetails")(0).ToString())
        Assert.Contains(v(2), tax("data")("doctorTaxDetails")(0).ToString())
    End Sub

    ''' <summary>
    ''' Visit fills a complete daily visit body whose figures agree: rate 500, no discount, net 500,
    ''' and 5 percent tax on 500 = 25, all of it cash (taxCash 25, taxCredit 0). The date uses the
    ''' invariant culture with a 12-hour clock and AM/PM marker, so the text does not change with
    ''' the test machine's culture. The result is typed Object, so callers change its fields through
    ''' late binding.
    ''' </summary>
    Private Shared Function Visit(w As World, v As String(), Optional slNo As String = "") As Object
        Return New With {.visitName = "Round", .visitCode = v(0), .visitAlias = "R", .doctorCode = w.D1, .doctorName = "Dr One", .patientId = w.P1, .ipNo = w.IP1,
                         .visitDate = Now.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture), .visitRate = "500", .discountPercentage = "0",
                         .discountAmount = "0", .previousDiscountAmount = "0", .copayAmount = "", .copayPercentage = "", .netAmount = "500", .taxAmount = "25",
                         .visitSlNo = slNo, .slNo = "1", .visitCancel = "N", .insuranceSlNo = "", .consult = "N", .scheme = "N", .discountAuthority = "",
                         .discountAuthorityCode = "", .discountCategory = "", .discountCategoryCode = "", .package = "N", .packageCode = "", .userName = "",
                         .taxDetails = New With {.taxCode = v(2), .taxName = "GST", .taxPercentage = "5", .totalTax = "25", .taxCash = "25", .taxCredit = "0"}}
    End Function

    <Fact>
    Public Sub DailyVisitsAreAddedListedAndCancelled()
        Dim w = MakeWorld()
        Dim v = MakeVisitTypes(w)
        ' The same body is posted twice. The list below expects two rows, so a repeated entry is
        ' stored rather than refused.
        Ok(Emr("inpatient/add_daily_visit_entry", Visit(w, v), w.Doctor()))
        Ok(Emr("inpatient/add_daily_visit_entry", Visit(w, v), w.Doctor()))
        Dim list = Emr("inpatient/previous_daily_visit_entry_list", New With {.ipNo = w.IP1}, w.Doctor())
        Ok(list)
        Assert.Equal(2, list("data")("dailyVisitEntryList").Count())
        ' The serial number is read as text from whichever row the list returns first, then passed
        ' back as the cancel key.
        Dim slNo = list("data")("dailyVisitEntryList")(0)("visitSlNo").ToString()
        Ok(Emr("inpatient/cancel_daily_visit_entry", New With {.visitSlNo = slNo, .cancelReason = "doctor's round missed"}, w.Doctor()))
        ' One query checks both the cancel flag Y and the stored reason by joining them with a
        ' bar. The ::int cast is needed because the serial number is held here as text.
        Assert.Equal("Y|doctor's round missed", CStr(Scalar("SELECT VSC_CANCEL || '|' || VSC_CANCELREASON FROM IPVISIT WHERE VSN_SLNO = @p0::int", slNo)))
        ' A body with an empty ipNo must fail with code 107.
        Assert.Equal(107, Code(Emr("inpatient/add_daily_visit_entry", New With {.ipNo = "", .visitCode = v(0), .doctorCode = w.D1}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub DailyVisitDiscountStaysWithinThePatientsLimit()
        Dim w = MakeWorld()
        Dim v = MakeVisitTypes(w)
        ' Points the patient's PTC_CRLIMITPTNO at his own number, which is the same key the
        ' DISCOUNTLIMIT row below is inserted under.
        Sql("UPDATE PATIENT SET PTC_CRLIMITPTNO = PT_NO WHERE PT_NO = @p0", w.P1)
        ' The limit is 100 with nothing used yet, and it stays valid for ten more days.
        Sql("INSERT INTO DISCOUNTLIMIT (PT_NO, DLN_LIMIT, DLN_USED, DLD_TODATE) VALUES (@p0, 100, 0, now() + interval '10 day')", w.P1)
        Dim entry = Visit(w, v)
        ' A discount of 150 is 30 percent of the 500 rate and exceeds the limit of 100. The add
        ' must therefore fail with a message naming that limit.
        entry.discountAmount = "150"
        entry.discountPercentage = "30"
        entry.discountAuthority = "Director"
        entry.discountAuthorityCode = "DA1"
        entry.discountCategory = "Staff"
        entry.discountCategoryCode = "DC1"
        Assert.Contains("Maximum Discount Limit is:100", Emr("inpatient/add_daily_visit_entry", entry, w.Doctor())("errorinfo")("message").ToString())
        ' Only the amount is lowered. 60 fits within 100, so the second add succeeds and DLN_USED
        ' rises from 0 to 60.
        entry.discountAmount = "60"
        Ok(Emr("inpatient/add_daily_visit_entry", entry, w.Doctor()))
        Assert.Equal(60D, CDec(Scalar("SELECT DLN_USED FROM DISCOUNTLIMIT WHERE PT_NO = @p0", w.P1)))
        ' Cancelled (by another user), the visit gives its discount back.
        Dim slNo = CStr(Scalar("SELECT VSN_SLNO::text FROM IPVISIT WHERE IP_NO = @p0", w.IP1))
        ' The cancel is sent with the nurse's token, a user other than the doctor who added the
        ' visit. DLN_USED must fall back to 0, and VSC_CANCELUSER must record the nurse.
        Ok(Emr("inpatient/cancel_daily_visit_entry", New With {.visitSlNo = slNo, .cancelReason = "entered twice"}, w.Nurse()))
        Assert.Equal(0D, CDec(Scalar("SELECT DLN_USED FROM DISCOUNTLIMIT WHERE PT_NO = @p0", w.P1)))
        Assert.Equal(w.NurseUser, CStr(Scalar("SELECT VSC_CANCELUSER FROM IPVISIT WHERE VSN_SLNO = @p0::int", slNo)))
    End Sub

    ''' <summary>A procedure charged by the hour on equipment, and one that is not.</summary>
    Private Shared Function MakeServices(w As World) As String()
        Dim p1 = Unique("PD"), p2 = Unique("PD"), eq = Unique("EQ")
        ' The ventilator procedure is marked as equipment, with an hour value of 1 and rate 300.
        ' The dressing is not equipment, has no hour and costs 80. Both descriptions start with
        ' the first procedure code, so one search term reaches both.
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PD_TYPE, PDN_RATE, PDC_EQUIPMENT, PDC_HOUR, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS) VALUES (@p0, @p0 || ' ventilator', 'T', 300, 'Y', '1', 'VENT', 'PROC', 'A', 'N'), " &
            "(@p1, @p0 || ' dressing', 'T', 80, 'N', NULL, 'DRS', 'PROC', 'A', 'N')", p1, p2)
        ' The equipment row is inserted under w.H, the same value the equipment_list request sends
        ' as hospitalCode.
        Sql("INSERT INTO EQUIPMENT (EQ_CODE, EQ_NAME, MH_CODE) VALUES (@p0, @p0 || ' ventilator', @p1)", eq, w.H)
        Return {p1, p2, eq}
    End Function

    <Fact>
    Public Sub ProcedureAndEquipmentListsForServiceEntry()
        Dim w = MakeWorld()
        Dim s = MakeServices(w)
        ' Searching by s(0) matches both procedures, but the Multiple list is expected to hold
        ' only s(1), the dressing that is not marked as equipment.
        Dim multiple = Emr("inpatient/multiple_or_equipment_procedure_list", New With {.ipNo = w.IP1, .hospitalCode = w.H, .type = "Multiple", .searchTerm = s(0),
                                                                                        .listCount = 10, .pageIndex = 1}, w.Doctor())
        Ok(multiple)
        Assert.Equal({s(1)}, multiple("data")("multipleOrEquipmentProcedureList").Select(Function(n) n("procedureCode").ToString()).ToArray())
        Dim equipment = Emr("inpatient/equipment_list", New With {.searchTerm = s(2), .hospitalCode = w.H}, w.Doctor())
        Ok(equipment)
        ' Assert.Single requires exactly one equipment row for the unique code.
        Assert.Single(equipment("data")("equipmentList"))
    End Sub

    ''' <summary>
    ''' ServiceItem builds one untaxed line: 2 units at rate 80, with no discount or copay.
    ''' serviceSlNo is the text NIL and every tax field is zero.
    ''' </summary>
    Private Shared Function ServiceItem(w As World, code As String) As Object
        Return New With {.serviceSlNo = "NIL", .serviceNo = "", .procedureCode = code, .doctorCode = w.D1, .unit = "2", .rate = "80", .discountAmount = "0", .concession = "",
                         .copayPercentage = "", .copayAmount = "", .discountAuthorityCode = "", .discountCategoryCode = "", .serviceStatus = "A", .patientInsured = "N",
                         .previousDiscountAmount = "0", .taxCode = "", .taxPercentage = "0", .taxAmount = "0", .patientPayTax = "0", .customerPayTax = "0", .taxSplit = "0",
                         .taxCgst = "0", .taxSgst = "0", .itemValidated = "N", .package = "N", .packageRate = "", .fromDate = "", .toDate = "", .hour = "", .minimumHour = "",
                         .equipmentCode = ""}
    End Function

    <Fact>
    Public Sub ServiceEntriesAreAddedAndListedWithTheirItems()
        Dim w = MakeWorld()
        Dim s = MakeServices(w)
        ' One add call carries two identical items for the dressing procedure.
        Ok(Emr("inpatient/add_service_entry", New With {.ipNo = w.IP1, .entryType = "Multiple", .serviceEntryListDetails = {ServiceItem(w, s(1)), ServiceItem(w, s(1))}}, w.Nurse()))
        Dim list = Emr("inpatient/previous_service_entry_list", New With {.ipNo = w.IP1, .type = "Multiple"}, w.Nurse())
        Ok(list)
        Assert.Equal(2, list("data")("serviceEntryList").Count())
        Dim slNo = list("data")("serviceEntryList")(0)("serviceSlNo").ToString()
        Dim details = Emr("inpatient/previous_service_entry_details_list", New With {.ipNo = w.IP1, .serviceSlNo = slNo}, w.Nurse())
        Ok(details)
        Assert.Equal(2, details("data")("serviceEntryListDetails").Count())
        ' The rate was sent as 80 and must come back formatted with two decimals.
        Assert.Equal("80.00", details("data")("serviceEntryListDetails")(0)("rate").ToString())
        ' An entry type other than Multiple, sent with no items, must fail with code 107.
        Assert.Equal(107, Code(Emr("inpatient/add_service_entry", New With {.ipNo = w.IP1, .entryType = "Other"}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub TaxHeadsAndDiscountAuthoritiesAndCategories()
        Dim w = MakeWorld()
        Dim v = MakeVisitTypes(w)
        Dim taxes = Emr("inpatient/tax_head_list", New With {.searchTerm = v(2)}, w.Doctor())
        Ok(taxes)
        ' The first tax head found by the unique tax code must be that same code.
        Assert.Equal(v(2), taxes("data")("taxHeadList")(0)("taxCode").ToString())
        Dim a1 = Unique("DA"), c1 = Unique("DC")
        Sql("INSERT INTO DISCOUNTAUTHORITY (DA_CODE, DAC_DESC) VALUES (@p0, @p0 || ' MEDICAL DIRECTOR')", a1)
        Sql("INSERT INTO DISCOUNTCATEGORY (DC_CODE, DCC_DESC) VALUES (@p0, @p0 || ' STAFF')", c1)
        ' discountType picks what is searched: Authority searches the authorities and Category the
        ' categories. Any other value must fail with 107.
        Dim authorities = Emr("inpatient/discount_authority_category_list", New With {.discountType = "Authority", .searchTerm = a1}, w.Doctor())
        Ok(authorities)
        Assert.Single(authorities("data")("discountAuthorityCategoryList"))
        Dim categories = Emr("inpatient/discount_authority_category_list", New With {.discountType = "Category", .searchTerm = c1}, w.Doctor())
        Ok(categories)
        Assert.Single(categories("data")("discountAuthorityCategoryList"))
        Assert.Equal(107, Code(Emr("inpatient/discount_authority_category_list", New With {.discountType = "Other", .searchTerm = ""}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub TaxCalculationSplitsTheTaxOfTheAmount()
        Dim w = MakeWorld()
        ' Grants the doctor's user the two menu entries DAILYVISITRATE and DAILYVISITDISC before
        ' the calculation is requested.
        Sql("INSERT INTO USERMENU (US_CODE, CMENU_UNIQUEID) VALUES (@p0, 'DAILYVISITRATE'), (@p0, 'DAILYVISITDISC')", w.DocUser)
        ' With 5 percent on 1000 the tax would be 50, but the test checks only that the call
        ' succeeds, not the figures returned.
        Dim answer = Emr("inpatient/tax_calc", New With {.hospitalCode = w.H, .ipNo = w.IP1, .entryType = "DailyVisit", .schemeOrInsured = "N", .taxCode = "", .taxName = "",
                                                         .amount = "1000", .netAmount = "1000", .discountPercentage = "0", .copayPercentage = "0", .taxPercentage = "5",
                                                         .taxSplitPercentage = "50"}, w.Doctor())
        Ok(answer)
        ' The same endpoint called with the token from w.Wrong() must answer 101.
        Assert.Equal(101, Code(Emr("inpatient/tax_calc", New With {.hospitalCode = w.H, .ipNo = w.IP1}, w.Wrong())))
    End Sub

    <Fact>
    Public Sub MenuListGivesTheUsersMenusWithTheirData()
        Dim w = MakeWorld()
        ' All EA menus are removed first, so the count below sees only the two rows inserted next.
        Sql("DELETE FROM APPMENU WHERE AM_APPID = 'EA'")
        Sql("INSERT INTO APPMENU (AM_APPID, CMENU_UNIQUEID, MENUID, MENUNAME, MENUGROUP, MENUORDER, MENUGROUPORDER, AM_FORM, AM_LEVEL) VALUES " &
            "('EA', 'NURSENOTES', 'NURSENOTES', 'Nurse notes', 'Nursing', 1, 1, 'DM', 'DM'), ('EA', 'VITALS', 'VITALS', 'Vitals', 'Nursing', 2, 1, 'DM', 'DM')")
        Dim answer = Emr("inpatient/menu_list", New With {.hospitalCode = w.H, .patientId = w.P1, .doCode = w.D1, .ipNo = w.IP1}, w.Doctor())
        Ok(answer)
        ' Both Nursing menus must come back for the doctor's request.
        Assert.Equal(2, answer("data")("menuList").Count())
    End Sub

End Class
