' Serves a medicine lookup over an HTTP-hosted WCF endpoint. The caller's token and id are read
' from request headers and checked first. Then the request's external and template flags pick one
' of three medicine lookups, and the returned DataTable rows are copied into Medicine objects in
' the response. A hospital code is required and is stored in the session before any lookup runs.
' Failures after the token check are handled in one Catch, which marks the response unsuccessful,
' clears its data and writes a log entry, while a successful call records a transaction log of the
' request headers without the token.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.Core
Imports CylazaFx40.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.SqlDataLayer
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Reflection
Imports Newtonsoft.Json
Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

#Region "Medicine"

    ''' <summary>
    ''' Medicine and Favourites Medicine List
    ''' </summary>
    Public Function GetMedicineList(ByVal medicineListRequest As MedicineListRequest) As MedicineListResponse Implements IEmrAPI.GetMedicineList
        ' The response object is built up across the whole method and returned from every exit:
        ' the auth-failure Return, the success Return, and the ErrResult label after the Catch.
        Dim _medicineListResponse As New MedicineListResponse
        Dim _MobAppSettingBLL As New MobAppSettingsBLL
        Dim gnf As New GenFunction
        Dim load_Deptwise_prcdandMedc As Boolean = False
        Dim _medicinesTable As New DataTable
        ' Both tables start as empty, non-null DataTables, so when a lookup returns no rows the
        ' exact-match table stays empty and the response carries an empty medicine list rather
        ' than an error.
        Dim _medicinesExactMatchTable As New DataTable
        Try
            Dim request As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim userToken As String = request.Headers("userToken")
            Dim userId As String = request.Headers("userId")
            Dim userType As String = request.Headers("userType")
            Dim clientType As String = request.Headers("clientType")
            Dim deviceName As String = request.Headers("deviceName")
            Dim appVersionName As String = request.Headers("appVersionName")

            Dim favourites As String = "I"
            ' A missing token or id becomes an empty string, and a missing user type becomes D,
            ' before the token check; clientType, deviceName and appVersionName are left as read.
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userId) Then userId = ""
            If IsNothing(userType) Then userType = "D"
            ' apiVersion and an empty data wrapper are set before validation so that the
            ' authentication-failure response still carries them; the Catch sets apiVersion again
            ' and replaces data with Nothing.
            _medicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            _medicineListResponse.data = New MedicineListWrap
            ' The token and id are checked before any input is examined, so a bad token is
            ' reported ahead of a missing hospital code.
            If ValidateUserToken(userToken, userId) Then


                ' A null or empty hospital code is rejected by throwing after errorinfo is set;
                ' the Catch sees a non-null message and keeps this specific error instead of the
                ' generic one.
                If String.IsNullOrEmpty(medicineListRequest.hospitalCode) Then
                    _medicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                    Throw New Exception(_medicineListResponse.errorinfo.message)
                Else
                    If Not IsNothing(medicineListRequest.hospitalCode) Then
                        ' This depends on HttpContext.Current and its session being present for
                        ' the call; if either is missing, the resulting exception lands in the
                        ' Catch as an internal server error.
                        HttpContext.Current.Session("hoCode") = medicineListRequest.hospitalCode
                    End If
                End If
                Dim medicinebll As New MedicineBLL
                Dim prscbll As New SettingsBLL
                Dim drset As New DoctorSettingsDto
                Dim hide_non_saleable As Boolean = False
                Dim showtypewise As Boolean = False
                Dim tmpdeptwise As Boolean = False
                Dim _hospitalSettings As New HospitalSettingsDto
                Dim count As Integer = 0
                Dim pageIndex As Integer = medicineListRequest.pageIndex 'pageIndex
                Dim listCount As Integer = medicineListRequest.listCount 'listCount
                ' The local copy is taken before the request's searchTerm is upper-cased below, so
                ' it keeps the caller's casing, and it is this copy that the exact-match filter
                ' compares against.
                Dim searchTerm As String = medicineListRequest.searchTerm
                Dim remarks As String = ""
                Dim showalldrugitems As Integer = 0

                'Doctor settings
                drset = prscbll.GetDoctorSettings(medicineListRequest.doCode)
                ' With this doctor setting on, a non-favourites general lookup passes True as the
                ' department-wise argument to GetMedicineItems; the external and template lookups
                ' never read it.
                load_Deptwise_prcdandMedc = drset.LoadDeptWisePrcdAndMedc
                'Hospital Settings
                _hospitalSettings = prscbll.GetHospitalSettings()
                ' The hospital's Pharmacywisemedicine flag is passed only to the general lookup.
                tmpdeptwise = _hospitalSettings.Pharmacywisemedicine
                If Not searchTerm Is Nothing Then
                    medicineListRequest.searchTerm = medicineListRequest.searchTerm.ToUpper
                End If
                ' In VB a Nothing string compares equal to the empty string, so both a missing and
                ' an empty insured value become the text false.
                If medicineListRequest.insured = "" Then
                    medicineListRequest.insured = "false"
                End If

                If medicineListRequest.hideNonSaleable Then
                    hide_non_saleable = True
                Else
                    hide_non_saleable = False
                End If
                ' For the same reason this test is also true for an empty scheme code, and either
                ' way the value passed on is the empty string.
                If medicineListRequest.schemeCode = Nothing Then
                    medicineListRequest.schemeCode = ""
                End If
                ' The external and template flags choose the lookup here, and the same test is
                ' repeated below to choose the column mapping, so the two sets of conditions must
                ' stay in step.
                If medicineListRequest.externalMedicine = True And medicineListRequest.templateMedicine = False Then
                    ' External lookups take the fixed arguments MEDICINE and O and no pharmacy
                    ' code; their rows are read by the first mapping branch, which expects
                    ' EMC_GEN_CODE rather than GENERICCODE.
                    _medicinesTable = medicinebll.GetExternalMedicineItems("MEDICINE", medicineListRequest.doCode, medicineListRequest.favourites, "O", medicineListRequest.searchTerm, False, medicineListRequest.allergyDisplay, medicineListRequest.patientId, medicineListRequest.genericCode, remarks)
                ElseIf medicineListRequest.templateMedicine = True And medicineListRequest.externalMedicine = False Then
                    _medicinesTable = medicinebll.GetMedicineWithSortOrder(medicineListRequest.doCode, medicineListRequest.favourites, favourites, medicineListRequest.genericCode, medicineListRequest.searchTerm, medicineListRequest.pharmacyCode, "", medicineListRequest.anyWhereSearch, showalldrugitems, medicineListRequest.allergyDisplay, medicineListRequest.patientId, drset.ShowStoreStock, hide_non_saleable, remarks)
                    ' Template rows get a 1-based serial number in SLNO, in the order the lookup
                    ' returned them, so three rows get 1, 2 and 3; a column added with no type is
                    ' a string column, so these are stored as text.
                    _medicinesTable.Columns.Add("SLNO")
                    For Each row As DataRow In _medicinesTable.Rows()
                        count = count + 1
                        row("SLNO") = count
                    Next

                ElseIf medicineListRequest.templateMedicine = True And medicineListRequest.externalMedicine = True Then
                    ' Both flags set is an input error; the throw sends it to the Catch, which
                    ' keeps this message.
                    _medicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Either External Medicine or Template Medicine Must be True.")
                    Throw New Exception(_medicineListResponse.errorinfo.message)
                Else
                    If load_Deptwise_prcdandMedc = True And medicineListRequest.favourites = False Then
                        _medicinesTable = medicinebll.GetMedicineItems(medicineListRequest.doCode, medicineListRequest.favourites, favourites, medicineListRequest.genericCode, medicineListRequest.searchTerm, medicineListRequest.pharmacyCode, "", medicineListRequest.anyWhereSearch, showalldrugitems, medicineListRequest.allergyDisplay, medicineListRequest.patientId, drset.ShowStoreStock, hide_non_saleable, True, medicineListRequest.accessFrom, medicineListRequest.schemeCode, medicineListRequest.insured, tmpdeptwise, remarks, drset.ShowAllPharmacyStockInPresc, "")
                    Else
                        _medicinesTable = medicinebll.GetMedicineItems(medicineListRequest.doCode, medicineListRequest.favourites, favourites, medicineListRequest.genericCode, medicineListRequest.searchTerm, medicineListRequest.pharmacyCode, "", medicineListRequest.anyWhereSearch, showalldrugitems, medicineListRequest.allergyDisplay, medicineListRequest.patientId, drset.ShowStoreStock, hide_non_saleable, False, medicineListRequest.accessFrom, medicineListRequest.schemeCode, medicineListRequest.insured, tmpdeptwise, remarks, drset.ShowAllPharmacyStockInPresc, "")
                    End If
                End If
                ' Filtering runs only when rows came back; with zero rows the exact-match table
                ' stays the empty table created at the top.
                If _medicinesTable.Rows.Count > 0 Then
                    ' Only rows whose itemCode equals searchTerm are copied into the exact-match
                    ' table, and only that table feeds the response. When no row matches, the
                    ' full lookup result feeds it.
                    If _medicinesTable.AsEnumerable().Where(Function(r) r("itemCode") = searchTerm).Count > 0 Then
                        ' Example: for rows with itemCode A1, A10 and A1 and a searchTerm of A1,
                        ' the response holds the two A1 rows; with searchTerm A2 no row matches,
                        ' so all three rows are returned. DataRow name lookup ignores case, so
                        ' itemCode finds an ITEMCODE column.
                        _medicinesExactMatchTable = _medicinesTable.AsEnumerable().Where(Function(r) r("itemCode") = searchTerm).CopyToDataTable()
                    Else
                        _medicinesExactMatchTable = _medicinesTable
                    End If
                End If
                ' On this path GoTo skips the mapping, the success flag and the transaction log,
                ' and returns only the internal-server-error errorinfo.
                If IsNothing(_medicinesExactMatchTable) Then
                    _medicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    GoTo ErrResult
                Else
                    ' Each branch reads only the columns its own lookup returns; if a row lacks a
                    ' named column, the resulting ArgumentException ends in the Catch as an
                    ' internal server error.
                    If medicineListRequest.externalMedicine = True And medicineListRequest.templateMedicine = False Then
                        _medicineListResponse.data.medicineList = New List(Of Medicine)()
                        For Each _mlRow As DataRow In _medicinesExactMatchTable.Rows
                            ' Appending an empty string turns a DBNull cell into an empty string,
                            ' so nullable columns map to empty text; fields with no column in this
                            ' lookup are set to empty strings explicitly.
                            _medicineListResponse.data.medicineList.Add(New Medicine With {
                            .genericName = _mlRow("GENERICNAME") & "",
                            .genericCode = _mlRow("EMC_GEN_CODE") & "",
                            .genericAlias = "",
                            .doubleVerification = "",
                            .highvalue = "",
                            .itemCode = _mlRow("ITEMCODE") & "",
                            .itemName = _mlRow("ITEMNAME") & "",
                            .itemAlias = "",
                            .strength = _mlRow("STRENGTH") & "",
                            .drugCode = _mlRow("DRUGCODE") & "",
                            .category = "",
                            .iSConsumable = "",
                            .ITC_medicine = "",
                            .frequency = _mlRow("FREQUENCY") & "",
                            .favourites = _mlRow("FAVOURITES") & "",
                            .remarkCode = "",
                            .periodType = _mlRow("PERIODTYPE") & "",
                            .periodType1 = "",
                            .remarks = _mlRow("REMARKS") & "",
                            .period = _mlRow("PERIOD") & "",
                            .dosage = _mlRow("DOSAGE") & "",
                            .fmCode = "",
                            .mrp = _mlRow("MRP") & "",
                            .route = _mlRow("ROUTE") & "",
                            .routeCode = _mlRow("ROUTECODE") & "",
                            .uom = _mlRow("UOM") & "",
                            .uomCode = _mlRow("UOMCODE") & "",
                            .inDrugList = _mlRow("INDRUGLIST") & "",
                            .categoryAlias = "",
                            .frequencycode = _mlRow("FREQUENCYCODE") & "",
                            .stock = "",
                            .scheme = "",
                            .FirstDoseTime = "",
                            .coCode = ""
})
                        Next

                    ElseIf medicineListRequest.templateMedicine = True And medicineListRequest.externalMedicine = False Then
                        _medicineListResponse.data.medicineList = New List(Of Medicine)()
                        For Each _mlRow As DataRow In _medicinesExactMatchTable.Rows
                            ' Template rows fill the item, generic, category, stock and CO_CODE
                            ' fields, but leave the double-verification, high-value, ITC,
                            ' PERIODTYPE1, scheme and first-dose fields empty.
                            _medicineListResponse.data.medicineList.Add(New Medicine With {
                            .genericName = _mlRow("GENERICNAME") & "",
                            .genericCode = _mlRow("GENERICCODE") & "",
                            .genericAlias = _mlRow("GENERICALIAS") & "",
                            .doubleVerification = "",
                            .highvalue = "",
                            .itemCode = _mlRow("ITEMCODE") & "",
                            .itemName = _mlRow("ITEMNAME") & "",
                            .itemAlias = _mlRow("ITEMALIAS") & "",
                            .strength = _mlRow("STRENGTH") & "",
                            .drugCode = _mlRow("DRUGCODE") & "",
                            .category = _mlRow("CATAGORY") & "",
                            .iSConsumable = _mlRow("ISCONSUMABLE") & "",
                            .ITC_medicine = "",
                            .frequency = _mlRow("FREQUENCY") & "",
                            .favourites = _mlRow("FAVOURITES") & "",
                            .remarkCode = _mlRow("RM_CODE") & "",
                            .periodType = _mlRow("PERIODTYPE") & "",
                            .periodType1 = "",
                            .remarks = _mlRow("REMARKS") & "",
                            .period = _mlRow("PERIOD") & "",
                            .dosage = _mlRow("DOSAGE") & "",
                            .fmCode = _mlRow("FMCODE") & "",
                            .mrp = _mlRow("MRP") & "",
                            .route = _mlRow("ROUTE") & "",
                            .routeCode = _mlRow("ROUTECODE") & "",
                            .uom = _mlRow("UOM") & "",
                            .uomCode = _mlRow("UOMCODE") & "",
                            .coCode = _mlRow("CO_CODE") & "",
                            .inDrugList = _mlRow("INDRUGLIST") & "",
                            .categoryAlias = _mlRow("CATGALIAS") & "",
                            .frequencycode = _mlRow("FREQUENCYCODE") & "",
                            .stock = _mlRow("STOCK") & "",
                            .scheme = "",
                            .FirstDoseTime = ""
})
                        Next
                    Else
                        _medicineListResponse.data.medicineList = New List(Of Medicine)()
                        For Each _mlRow As DataRow In _medicinesExactMatchTable.Rows
                            ' The general lookup fills every field except coCode, including
                            ' CMC_DOUBLEVERIFICATION, HIGHVALUE, SCHEME and FIRSTDOSETIME, which
                            ' the other two branches do not read.
                            _medicineListResponse.data.medicineList.Add(New Medicine With {
                            .genericName = _mlRow("GENERICNAME") & "",
                            .genericCode = _mlRow("GENERICCODE") & "",
                            .genericAlias = _mlRow("GENERICALIAS") & "",
                            .doubleVerification = _mlRow("CMC_DOUBLEVERIFICATION") & "",
                            .highvalue = _mlRow("HIGHVALUE") & "",
                            .itemCode = _mlRow("ITEMCODE") & "",
                            .itemName = _mlRow("ITEMNAME") & "",
                            .itemAlias = _mlRow("ITEMALIAS") & "",
                            .strength = _mlRow("STRENGTH") & "",
                            .drugCode = _mlRow("DRUGCODE") & "",
                            .category = _mlRow("CATAGORY") & "",
                            .iSConsumable = _mlRow("ISCONSUMABLE") & "",
                            .ITC_medicine = _mlRow("ITC_MEDICINE") & "",
                            .frequency = _mlRow("FREQUENCY") & "",
                            .favourites = _mlRow("FAVOURITES") & "",
                            .remarkCode = _mlRow("RM_CODE") & "",
                            .periodType = _mlRow("PERIODTYPE") & "",
                            .periodType1 = _mlRow("PERIODTYPE1") & "",
                            .remarks = _mlRow("REMARKS") & "",
                            .period = _mlRow("PERIOD") & "",
                            .dosage = _mlRow("DOSAGE") & "",
                            .fmCode = _mlRow("FMCODE") & "",
                            .mrp = _mlRow("MRP") & "",
                            .route = _mlRow("ROUTE") & "",
                            .routeCode = _mlRow("ROUTECODE") & "",
                            .uom = _mlRow("UOM") & "",
                            .uomCode = _mlRow("UOMCODE") & "",
                            .inDrugList = _mlRow("INDRUGLIST") & "",
                            .categoryAlias = _mlRow("CATGALIAS") & "",
                            .frequencycode = _mlRow("FREQUENCYCODE") & "",
                            .stock = _mlRow("STOCK") & "",
                            .scheme = _mlRow("SCHEME") & "",
                            .FirstDoseTime = _mlRow("FIRSTDOSETIME") & "",
                            .coCode = ""
})
                        Next
                    End If

                End If
                ' success and a cleared errorinfo are set only on this path, after the mapping
                ' finished without an exception.
                _medicineListResponse.success = True
                _medicineListResponse.errorinfo = Nothing
                ' The log call runs inside the Try, so if it throws, the response already built
                ' here is turned into a failure by the Catch.
                Dim mal As New MobappTransactionLog
                mal.APINAME = "GetMedicineList"
                mal.DO_CODE = medicineListRequest.doCode
                mal.MH_CODE = medicineListRequest.hospitalCode
                mal.DESCRIPTION = "/v1/inpatient/medicine_list"
                ' Every request header except userToken is stored as a JSON object that maps
                ' each header name to its value.
                Dim headerdata As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                ' Example: the headers userToken, userId D01 and clientType A give
                ' {"userId":"D01","clientType":"A"}; the token is dropped whatever the case of its
                ' header name.
                mal.headerData = headerdata
                MobileapptransactioLog(mal)
                Return _medicineListResponse
            Else
                ' Token failure returns here without throwing, so the Catch does not run: data
                ' keeps the empty wrapper set above, success is left at its default, and nothing
                ' is logged.
                _medicineListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return _medicineListResponse
            End If
        Catch ex As Exception
            ' A message set before a deliberate throw is kept; any other exception, including
            ' those from the settings, the lookups or the mapping, gets the generic internal
            ' server error.
            If IsNothing(_medicineListResponse.errorinfo) OrElse IsNothing(_medicineListResponse.errorinfo.message) Then
                _medicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            _medicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            _medicineListResponse.success = False
            ' data is cleared so that a failure caught here carries no partial medicine list.
            _medicineListResponse.data = Nothing
            ' The log line names the declaring type and this method, found at run time, plus the
            ' exception message and the raw request URL; reading RawUrl again relies on
            ' HttpContext.Current.
            gnf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
' Reached after the Catch and from the GoTo above; both paths return the response as it stands.
ErrResult:
        Return _medicineListResponse

    End Function
#End Region
End Class
End Namespace
