Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Service entries on in-patients (SERVICEENTRY): one row an item (SV_SLNO), the items of one
    ''' entry share its number (SV_NO) and financial year; SVC_EQUIPMENT is Y for items charged by
    ''' the hour on equipment (EQUIPMENT), N for multiple procedure entries.
    ''' </summary>
    Partial Public Class ServiceEntryBLL

        ''' <summary>
        ''' Items appends its WHERE clause straight after this text, so the trailing space after the
        ''' last join is needed. Several columns appear under two aliases (ServSlno and ServiceSlno,
        ''' Qty and Unit, Rate and HrlyRate, DisAmt and HrlyRateDisc), so readers of both entry
        ''' kinds find the names they use. Every join is LEFT, so an item whose procedure, doctor,
        ''' equipment, authority, category or tax is missing still appears, with null names. Amounts
        ''' are coalesced to 0, and flags to N or ''.
        ''' </summary>
        Private Const ITEM_SQL As String = "SELECT S.SV_NO AS ""ServiceNo"", S.IP_NO AS ""IpNo"", S.FINYEAR AS ""FinYear"", S.SV_SLNO AS ""ServSlno"", S.SV_SLNO AS ""ServiceSlno"", " &
            "S.PD_CODE AS ""ProCode"", S.PD_CODE AS ""ProcedureCode"", P.PDC_DESC AS ""ProDesc"", P.PDC_DESC AS ""ProcedureDesc"", S.DO_CODE AS ""DocCode"", S.DO_CODE AS ""DoctorCode"", " &
            "D.DOC_NAME AS ""DoctorName"", COALESCE(S.SVN_QTY, 0) AS ""Qty"", COALESCE(S.SVN_QTY, 0) AS ""Unit"", COALESCE(S.SVN_RATE, 0) AS ""Rate"", COALESCE(S.SVN_DISCPER, 0) AS ""DisPer"", " &
            "COALESCE(S.SVN_DISCAMT, 0) AS ""DisAmt"", COALESCE(S.SVN_TAXSPLITPER, 0) AS ""TAXSPLITPER"", COALESCE(S.SVN_TAXPER, 0) AS ""SVN_TAXPER"", COALESCE(S.SVN_COPAYAMT, 0) AS ""CoPayAmt"", " &
            "COALESCE(S.SVN_COPAYPER, 0) AS ""COPAYPER"", COALESCE(S.SVN_TOTTAX, 0) AS ""SVN_TOTTAX"", COALESCE(S.SVN_TOTTAXCH, 0) AS ""SVN_TOTTAXCH"", COALESCE(S.SVN_TOTTAXCR, 0) AS ""SVN_TOTTAXCR"", " &
            "COALESCE(S.SVC_INSURED, 'N') AS ""RPCInsur"", COALESCE(S.SVC_INSURED, 'N') AS ""RPCInsured"", COALESCE(S.PK_CODE, '') AS ""PKCODE"", A.DAC_DESC AS ""authority"", S.DA_CODE AS ""DaCode"", " &
            "C.DCC_DESC AS ""DisCategory"", S.DC_CODE AS ""DcCode"", COALESCE(S.SVC_CANCEL, 'N') AS ""ServiceCancel"", COALESCE(P.PDC_RATEDIT, 'N') AS ""PDC_RATEDIT"", X.TXC_DESC AS ""TXC_DESC"", " &
            "S.TX_CODE AS ""SVC_TAXCODE"", to_char(S.SVD_DATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""ServDate"", S.SVD_DATE AS ""SVD_DATE"", COALESCE(S.SVC_STATUS, '') AS ""ServiceStatus"", " &
            "E.EQ_NAME AS ""Equipment"", S.EQ_CODE AS ""Equipcode"", to_char(S.SVD_FROMDATE, 'DD/MM/YYYY HH24:MI') AS ""FromDate"", to_char(S.SVD_TODATE, 'DD/MM/YYYY HH24:MI') AS ""ToDate"", " &
            "COALESCE(S.PDC_HOUR, '') AS ""Hrly"", COALESCE(S.SVN_RATE, 0) AS ""HrlyRate"", COALESCE(S.SVN_DISCAMT, 0) AS ""HrlyRateDisc"", COALESCE(S.PDC_MINHOUR, '') AS ""MinHr"" " &
            "FROM SERVICEENTRY S LEFT JOIN PROCEDUREMAST P ON P.PD_CODE = S.PD_CODE LEFT JOIN DOCTOR D ON D.DO_CODE = S.DO_CODE LEFT JOIN EQUIPMENT E ON E.EQ_CODE = S.EQ_CODE " &
            "LEFT JOIN DISCOUNTAUTHORITY A ON A.DA_CODE = S.DA_CODE LEFT JOIN DISCOUNTCATEGORY C ON C.DC_CODE = S.DC_CODE LEFT JOIN TAX X ON X.TX_CODE = S.TX_CODE "

        ''' <summary>The item ServiceSlno when it is given, else the items of the entry ServiceNo (IP_No, Service_FinYear); multiple procedure entries only.</summary>
        Public Function GetInfoOnMultiServiceEntry(ByVal oDto As ServiceEntryDto, ByVal sCancelled As String, Optional ByVal sMode As String = "") As DataTable
            ' Passing "N" matches only rows whose SVC_EQUIPMENT is N or null, because Items
            ' compares against COALESCE(SVC_EQUIPMENT, 'N').
            Return Items(oDto, "N")
        End Function

        ''' <summary>As GetInfoOnMultiServiceEntry, for equipment entries.</summary>
        Public Function GetInfoOnEquipServiceEntry(ByVal oDto As ServiceEntryDto, ByVal sCancelled As String) As DataTable
            ' Passing "Y" matches only rows explicitly flagged Y. A row with a null flag counts as
            ' N, so it never appears here.
            Return Items(oDto, "Y")
        End Function

        ''' <summary>
        ''' This lookup is shared by both entry kinds. sEquipment must be "Y" or "N", because it is
        ''' compared with the coalesced flag.
        ''' </summary>
        Private Function Items(ByVal oDto As ServiceEntryDto, ByVal sEquipment As String) As DataTable
            ' A non-empty ServiceSlno takes precedence, and ServiceNo, IP_No and Service_FinYear
            ' are then ignored.
            If Not String.IsNullOrEmpty(oDto.ServiceSlno) Then
                ' The serial is compared as text, so the parameter must be the exact digits. "42"
                ' matches SV_SLNO 42, but "042" matches nothing.
                Return DataAccess.GetDataTable(ITEM_SQL & "WHERE S.SV_SLNO::text = @p0 AND COALESCE(S.SVC_EQUIPMENT, 'N') = @p1", oDto.ServiceSlno, sEquipment)
            End If
            ' A row with a null FINYEAR matches only an empty Service_FinYear, and null DTO fields
            ' become "" through & "". Rows come back in serial order, which is the order they were
            ' entered.
            Return DataAccess.GetDataTable(ITEM_SQL & "WHERE S.SV_NO = @p0 AND S.IP_NO = @p1 AND COALESCE(S.FINYEAR, '') = @p2 AND COALESCE(S.SVC_EQUIPMENT, 'N') = @p3 ORDER BY S.SV_SLNO",
                                           oDto.ServiceNo & "", oDto.IP_No & "", oDto.Service_FinYear & "", sEquipment)
        End Function

        ''' <summary>The items entered on the IP number, of equipment (Service_Equip Y) or of multiple procedures, latest first.</summary>
        Public Function ListAllServiceEntry(ByVal oDto As ServiceEntryDto, ByVal s1 As String, ByVal sCancelled As String, ByVal s2 As String, ByVal s3 As String) As DataTable
            ' @p2 (OU_Code) is only echoed as PTPRESENTOUTLET and does not filter. SERVAMT is qty
            ' × rate − discount amount with nulls read as 0, for example 3 × 100 − 25 = 275, and
            ' it excludes tax. ROWSLNO numbers the rows from 1 in the same newest-first order as
            ' the ORDER BY. The inner joins drop items whose IP number has no admission or patient
            ' row. Any Service_Equip other than exactly "Y" lists procedure entries.
            Return DataAccess.GetDataTable("SELECT S.DO_CODE AS ""DOCCODE"", D.DOC_NAME AS ""DOCNAME"", E.EQ_NAME AS ""EQUIPMENT"", S.EQ_CODE AS ""EQUIPCODE"", S.FINYEAR AS ""FINYEAR"", " &
                                           "S.IP_NO AS ""IPNO"", S.OU_CODE AS ""OUCODE"", O.OUC_DESC AS ""OUTLETNAME"", I.PT_NO AS ""PATIENTNO"", P.PTC_PTNAME AS ""PATIENTNAME"", @p2 AS ""PTPRESENTOUTLET"", " &
                                           "S.PD_CODE AS ""PROCCODE"", R.PDC_DESC AS ""PRODESC"", I.SC_CODE AS ""SCHEME"", COALESCE(S.SVN_QTY, 0) * COALESCE(S.SVN_RATE, 0) - COALESCE(S.SVN_DISCAMT, 0) AS ""SERVAMT"", " &
                                           "to_char(S.SVD_DATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""SERVICEDATE"", COALESCE(S.SVN_DISCAMT, 0) AS ""SVN_DISAMT"", S.SV_NO AS ""SERVICENO"", S.SVN_QTY AS ""SERVQTY"", " &
                                           "S.SVN_RATE AS ""SERVRATE"", S.SV_SLNO AS ""SERVCSLNO"", COALESCE(S.SVC_CANCEL, 'N') AS ""SERVCSTATUS"", ROW_NUMBER() OVER (ORDER BY S.SVD_DATE DESC, S.SV_SLNO DESC) AS ""ROWSLNO"", " &
                                           "COALESCE(S.SVN_TOTTAX, 0) AS ""TOTTAX"", U.USC_NAME AS ""USERNAME"" FROM SERVICEENTRY S JOIN IPADMISSION I ON I.IP_NO = S.IP_NO JOIN PATIENT P ON P.PT_NO = I.PT_NO " &
                                           "LEFT JOIN PROCEDUREMAST R ON R.PD_CODE = S.PD_CODE LEFT JOIN DOCTOR D ON D.DO_CODE = S.DO_CODE LEFT JOIN EQUIPMENT E ON E.EQ_CODE = S.EQ_CODE " &
                                           "LEFT JOIN OUTLET O ON O.OU_CODE = S.OU_CODE LEFT JOIN USERS U ON U.US_CODE = S.US_CODE " &
                                           "WHERE S.IP_NO = @p0 AND COALESCE(S.SVC_EQUIPMENT, 'N') = @p1 ORDER BY S.SVD_DATE DESC, S.SV_SLNO DESC",
                                           oDto.IP_No & "", If(oDto.Service_Equip = "Y", "Y", "N"), oDto.OU_Code & "")
        End Function

        ''' <summary>Adds the items as one equipment entry. "True" when saved.</summary>
        Public Function InsertEquipServiceEntry(ByVal lstItems As List(Of ServiceEntryDto), ByVal sCreditPatient As String) As String
            ' The result is the text "True" or "False", not a Boolean, so callers must compare
            ' strings.
            Return Insert(lstItems, "Y", sCreditPatient)
        End Function

        ''' <summary>Adds the items as one multiple procedure entry. "True" when saved.</summary>
        Public Function InsertMultiServiceEntry(ByVal lstItems As List(Of ServiceEntryDto), ByVal sCreditPatient As String) As String
            ' Same as the equipment wrapper, but writes the rows with SVC_EQUIPMENT N.
            Return Insert(lstItems, "N", sCreditPatient)
        End Function

        ''' <summary>
        ''' A new entry number (the next one of the IP number) for the items; an item with a
        ''' ServiceSlno of an existing item changes that item (cancels it when ServiceCancel is C).
        ''' A credit patient's discounts come off his discount balance.
        ''' </summary>
        Private Function Insert(ByVal lstItems As List(Of ServiceEntryDto), ByVal sEquipment As String, ByVal sCreditPatient As String) As String
            ' A null or empty list returns "False" without touching the database. Errors from
            ' DataAccess are not caught here, so they reach the caller.
            If lstItems Is Nothing OrElse lstItems.Count = 0 Then Return "False"
            ' The financial year is stored as the four-digit calendar year of today's date.
            Dim sFinYear As String = Date.Today.Year.ToString()
            ' The new entry number is the largest SV_NO on this IP number, of either kind and any
            ' year, plus one. With no rows, MAX yields null, which Val reads as 0, so the first
            ' entry is "1". Existing numbers 1, 2 and 7 give "8". The IP number is taken from the
            ' first item only, so all items are expected to share it.
            Dim sServiceNo As String = (Val(DataAccess.ExecuteScalar("SELECT MAX(SV_NO::integer) FROM SERVICEENTRY WHERE IP_NO = @p0", lstItems(0).IP_No & "") & "") + 1).ToString()
            ' This holds the net change in discount over all items, which is charged to the credit
            ' patient at the end.
            Dim dDiscount As Double = 0
            For Each o As ServiceEntryDto In lstItems
                ' A missing or non-numeric ServiceSlno becomes 0, which selects the insert branch.
                Dim iSlNo As Integer = CInt(Val(o.ServiceSlno & ""))
                ' The item's discount starts as its new discount amount. For an existing item it
                ' is reduced to the difference below.
                Dim dItemDiscount As Double = o.ServiceConcession
                ' Each @pN in both statements refers to values(N), so the order must not change:
                ' 32 is iSlNo, 33 the cancel flag, 34 INS_Slno. The update uses a subset of the
                ' slots and the insert skips @p32.
                Dim values As Object() = {sServiceNo, o.IP_No, sFinYear, o.ProcedureCode, o.DoctorCode, o.EquipCode, DateOrNow(o.ServiceDate),
                                          DateOrNull(o.ProcedureUsedFromDate), DateOrNull(o.ProcedureUsedToDate),
                                          o.ServiceQty, o.ServiceRate, o.ServiceDiscPersnt, o.ServiceConcession, o.DA_Code, o.DC_Code, o.IP_CoPayPercnt, o.IP_coPayamt,
                                          If(o.IsInsured, "Y", "N"), o.svc_pkcode, o.svn_taxcode, o.svc_taxPer, o.svc_tot_tax, Val(o.tot_taxch & ""), Val(o.tot_taxcr & ""),
                                          o.SVN_TAXSPLITPER, sEquipment, o.ProcedureHour, o.ProcedureMinimumHour, o.US_Code, o.MultiHospitalCode, o.OU_Code, o.BD_Code, iSlNo,
                                          If(o.ServiceCancel = "C", "Y", "N"), o.INS_Slno}
                ' An existing item is changed in place. It keeps its own SV_NO, date, procedure,
                ' year, insured flag, package, hours, hospital and outlet, and does not join the
                ' new entry number.
                If iSlNo > 0 Then
                    ' Only the change in discount counts. Stored 30 and new 50 add 20, and new 10
                    ' adds −20. A missing row reads as 0, so the full new discount is counted.
                    dItemDiscount -= Val(DataAccess.ExecuteScalar("SELECT SVN_DISCAMT FROM SERVICEENTRY WHERE SV_SLNO = @p0", iSlNo) & "")
                    ' ServiceCancel "C" writes SVC_CANCEL Y and anything else writes N. Re-saving
                    ' a cancelled item without "C" therefore reinstates it.
                    DataAccess.ExecuteNonQuery("UPDATE SERVICEENTRY SET DO_CODE = @p4, EQ_CODE = @p5, SVD_FROMDATE = @p7, SVD_TODATE = @p8, SVN_QTY = @p9, SVN_RATE = @p10, SVN_DISCPER = @p11, " &
                                               "SVN_DISCAMT = @p12, DA_CODE = @p13, DC_CODE = @p14, SVN_COPAYPER = @p15, SVN_COPAYAMT = @p16, TX_CODE = @p19, SVN_TAXPER = @p20, " &
                                               "SVN_TOTTAX = @p21, SVN_TOTTAXCH = @p22, SVN_TOTTAXCR = @p23, SVN_TAXSPLITPER = @p24, US_CODE = @p28, SVC_CANCEL = @p33 WHERE SV_SLNO = @p32", values)
                Else
                    ' A new row takes the new entry number. An item sent with ServiceCancel "C" is
                    ' inserted already cancelled.
                    DataAccess.ExecuteNonQuery("INSERT INTO SERVICEENTRY (SV_NO, IP_NO, FINYEAR, PD_CODE, DO_CODE, EQ_CODE, SVD_DATE, SVD_FROMDATE, SVD_TODATE, SVN_QTY, SVN_RATE, SVN_DISCPER, " &
                                               "SVN_DISCAMT, DA_CODE, DC_CODE, SVN_COPAYPER, SVN_COPAYAMT, SVC_INSURED, PK_CODE, TX_CODE, SVN_TAXPER, SVN_TOTTAX, SVN_TOTTAXCH, SVN_TOTTAXCR, " &
                                               "SVN_TAXSPLITPER, SVC_EQUIPMENT, PDC_HOUR, PDC_MINHOUR, US_CODE, MH_CODE, OU_CODE, BD_CODE, SVC_CANCEL, INS_SLNO) VALUES (@p0, @p1, @p2, @p3, @p4, " &
                                               "@p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, " &
                                               "@p29, @p30, @p31, @p33, @p34)", values)
                End If
                ' For a new row this adds its whole discount, and for an existing row only the
                ' difference.
                dDiscount += dItemDiscount
            Next
            ' The discount balance is touched only for a named credit patient with a non-zero net
            ' change, and only after every row has been written. A negative net, where discounts
            ' were reduced, is passed as a negative amount.
            If Not String.IsNullOrEmpty(sCreditPatient) AndAlso dDiscount <> 0 Then NSPatientSearchBLL.UseDiscount(sCreditPatient, dDiscount)
            ' "True" is returned once the loop ends, whatever number of rows each statement
            ' affected.
            Return "True"
        End Function

        ''' <summary>The equipment of the hospital, by name.</summary>
        Public Function GetEquipmentlist(ByVal sSearchTerm As String, ByVal sHospitalCode As String) As DataTable
            ' Equipment with a null MH_CODE is listed for every hospital. An empty search term
            ' lists all equipment; otherwise ILIKE matches the term anywhere in the name, ignoring
            ' case, and any % or _ in the term acts as a wildcard.
            Return DataAccess.GetDataTable("SELECT EQ_CODE AS ""EQ_CODE"", EQ_NAME AS ""EQ_NAME"" FROM EQUIPMENT WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (COALESCE(@p1, '') = '' OR EQ_NAME ILIKE '%' || @p1 || '%') ORDER BY EQ_NAME", sHospitalCode & "", sSearchTerm & "")
        End Function

        ''' <summary>The discount authorities; sWhere is a condition on DISCOUNTAUTHORITY written by the caller, empty for all.</summary>
        Public Function GetDiscountAuthlist(ByVal sWhere As String) As DataTable
            ' sWhere is inserted as SQL text. Because the query uses no alias, it must refer to
            ' columns through the table name DISCOUNTAUTHORITY.
            Return DataAccess.GetDataTable("SELECT DISCOUNTAUTHORITY.DA_CODE AS ""AuthCode"", DISCOUNTAUTHORITY.DAC_DESC AS ""AuthDesc"" FROM DISCOUNTAUTHORITY" &
                                           If(String.IsNullOrEmpty(sWhere), "", " WHERE " & sWhere) & " ORDER BY DISCOUNTAUTHORITY.DAC_DESC")
        End Function

        ''' <summary>The discount categories; sWhere is a condition on DISCOUNTCATEGORY written by the caller, empty for all.</summary>
        Public Function GetDiscountCategList(ByVal sWhere As String) As DataTable
            ' The columns carry the same AuthCode and AuthDesc aliases as the authority list, so
            ' the same display code can show either list.
            Return DataAccess.GetDataTable("SELECT DC_CODE AS ""AuthCode"", DCC_DESC AS ""AuthDesc"" FROM DISCOUNTCATEGORY" &
                                           If(String.IsNullOrEmpty(sWhere), "", " WHERE " & sWhere) & " ORDER BY DCC_DESC")
        End Function

        ''' <summary>
        ''' Whether the package covers the item (sType R: a visit type): "Y-balance-rate" while some
        ''' of its quantity is left, "0" when it is used up or not in the package.
        ''' </summary>
        Public Function GetPackageItemAvail(ByVal sType As String, ByVal sPackageCode As String, ByVal sIpNo As String, ByVal sItemCode As String, ByVal sQty As String, ByVal sMode As String) As String
            ' sType is matched against PKI_TYPE, and only the first matching row is used.
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PKN_QTY, PKN_RATE FROM PACKAGEITEM WHERE PK_CODE = @p0 AND PKI_TYPE = @p1 AND PKI_ITEMCODE = @p2", sPackageCode & "", sType & "", sItemCode & "")
            If dt.Rows.Count = 0 Then Return "0"
            ' Usage is the number of non-cancelled IPVISIT rows for the item and package on this
            ' admission. Each visit counts as one unit.
            Dim dUsed As Double = Val(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM IPVISIT WHERE IP_NO = @p0 AND VS_CODE = @p1 AND VSC_PKCODE = @p2 AND COALESCE(VSC_CANCEL, 'N') = 'N'",
                                                               sIpNo & "", sItemCode & "", sPackageCode & "") & "")
            ' With PKN_QTY 5 and 3 visits, the balance is 2.
            Dim dBalance As Double = Val(dt.Rows(0)("PKN_QTY") & "") - dUsed
            ' A balance of zero or less, which happens when visits exceed the package quantity, is
            ' reported as "0".
            If dBalance <= 0 Then Return "0"
            ' A balance of 2 at rate 150 gives "Y-2-150", which callers split on "-". The Doubles
            ' become text in the current culture, so a fractional value's decimal separator
            ' follows that culture.
            Return "Y-" & dBalance & "-" & Val(dt.Rows(0)("PKN_RATE") & "")
        End Function

        ''' <summary>The scheme's rate of the procedure as text, "" when the scheme does not cover it.</summary>
        Public Function getProcSchemeRate(ByVal sSchemeCode As String, ByVal sType As String, ByVal sCurrency As String, ByVal sProcedureCode As String, ByVal sHospitalCode As String) As String
            ' Appending "" turns a missing row into "". When several rows match, the first one
            ' returned is used.
            Return DataAccess.ExecuteScalar("SELECT SPN_RATE FROM SCHEMEPROCEDURE WHERE SC_CODE = @p0 AND PD_CODE = @p1", sSchemeCode & "", sProcedureCode & "") & ""
        End Function

        ''' <summary>The scheme's discount percent on the procedure as text, "" when the scheme does not cover it.</summary>
        Public Function getProcSchemeDiscount(ByVal sSchemeCode As String, ByVal sType As String, ByVal sCurrency As String, ByVal sProcedureCode As String, ByVal sHospitalCode As String) As String
            ' As with the rate, a missing row gives "" and several matching rows yield the first
            ' one returned.
            Return DataAccess.ExecuteScalar("SELECT SPN_DISCPER FROM SCHEMEPROCEDURE WHERE SC_CODE = @p0 AND PD_CODE = @p1", sSchemeCode & "", sProcedureCode & "") & ""
        End Function

        ''' <summary>The co-pay percent (SCN_COPAYPER) of the scheme on the procedure, the scheme's own when the procedure has none.</summary>
        Public Function GetSchemeServiceCopay(ByVal sHospitalCode As String, ByVal sSchemeCode As String, ByVal sProcedureCode As String, ByVal sCurrency As String) As DataTable
            ' The query starts from SCHEME, so an unknown scheme gives an empty table. The LEFT
            ' JOIN keeps the scheme row when the procedure has no entry of its own. COALESCE then
            ' takes the procedure's percent, else the scheme's, else 0.
            Return DataAccess.GetDataTable("SELECT COALESCE(P.SPN_COPAYPER, S.SCN_COPAYPER, 0) AS ""SCN_COPAYPER"" FROM SCHEME S " &
                                           "LEFT JOIN SCHEMEPROCEDURE P ON P.SC_CODE = S.SC_CODE AND P.PD_CODE = @p1 WHERE S.SC_CODE = @p0", sSchemeCode & "", sProcedureCode & "")
        End Function

    End Class

End Namespace
