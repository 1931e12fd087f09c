Imports System.ServiceModel.Activation
Imports System.Web
Namespace NmcAPI
    ''' <summary>
    ''' ASP.NET compatibility is required because the catch blocks read
    ''' HttpContext.Current.Request.RawUrl for logging. With Required, the host must enable ASP.NET
    ''' compatibility or the service will not activate.
    ''' </summary>
    <AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
    Public Class NmcAPI
        Implements INmcAPI
        ''' <summary>
        ''' This one helper instance is shared by all methods of the service object. It parses the
        ''' date headers, formats every date string in the responses and generates the token key.
        ''' </summary>
        Private _genFun As New GenFunction
        ''' <summary>Description: getDataForStatistics - Authorization-Header, From Date and To Date, Hospital Code, Module Codes</summary>
        ''' <returns>returns ResponseData object</returns>
        Public Function getDataForStatistics() As ResponseData Implements INmcAPI.getDataForStatistics
            ' getDataForStatistics reads all inputs from HTTP headers and validates them, then
            ' checks the bearer token. It looks up the facility, loads outpatient and inpatient
            ' rows, builds one KPI block for each, trims the list by module code and wraps it with
            ' status metadata. Every failure ends in the same catch, which returns a response
            ' instead of a fault.
            Dim objresponse As New ResponseData
            Dim _metadata As New Metadata
            Dim _lstResult As New List(Of Result)
            ' Result is created here rather than only by FillResultData. If validation throws
            ' early, the catch block still has an object to add to the list, and its fields keep
            ' their defaults.
            Dim result As New Result
            Dim _lstModuleWiseKPI As New List(Of ModuleWiseKpi)
            Dim _buNMC As New Cylaza.Sysatro.CAS.Domain.NmcApiBLL
            Dim _buMob As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim _gen As New GenFunction
            Dim _dtOP As New DataTable
            Dim _dtIP As New DataTable
            Dim _hospModule_Code As String = String.Empty
            Dim dtTemp As New DataTable
            Dim _hosp_legal_name As String = ""
            Dim _dt_hmis As String = ""
            Dim _hf_reg_date As String = ""
            Dim _cylazaSender_id As String = ""
            Try
                ' Get request values from header
                Dim mHeader = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
                ' Each header is read through the HttpRequestMessageProperty. A header that is
                ' absent yields Nothing, which the later IsNullOrEmpty checks treat like an empty
                ' value.
                Dim hfidABDM = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("hfidABDM")
                Dim hfidHMIS = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("hfidHMIS")
                Dim strFromDate = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("fromDate")
                Dim strToDate = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("toDate")
                Dim syncRequestType = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("syncRequestType")
                Dim txn_id = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("txn_id")
                Dim strModuleCodes = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("module_code")
                Dim _authorization As String = CType(mHeader, System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("Authorization")

                ' module_code may arrive as a JSON-like list. For example, ["01"] has its quotes
                ' and brackets stripped to 01 and splits to one element. Spaces after commas are
                ' not trimmed, so "01", "02" splits to 01 and " 02".
                Dim _moudulecode As String() = {}
                If Not String.IsNullOrEmpty(strModuleCodes) Then
                    strModuleCodes = strModuleCodes.Replace(Chr(34), "")
                    strModuleCodes = strModuleCodes.Replace("[", "")
                    strModuleCodes = strModuleCodes.Replace("]", "")
                    _moudulecode = Split(strModuleCodes, ",")
                End If

                ''validations 
                If String.IsNullOrEmpty(hfidABDM) Then
                    ' The checks run in a fixed order: hfidABDM, both dates present, both dates
                    ' parseable, Authorization present, then the token. A bad date is therefore
                    ' reported before a missing token. Each exception here is caught below and
                    ' returned as code 206, and its message goes only to the log.
                    Throw New Exception("Invalid hfidABDM")
                End If
                If String.IsNullOrEmpty(hfidHMIS) Then
                    ' hfidHMIS and txn_id are optional. They are normalised to "" so the result
                    ' echoes an empty string rather than Nothing.
                    hfidHMIS = ""
                End If
                If String.IsNullOrEmpty(txn_id) Then
                    txn_id = ""
                End If

                If String.IsNullOrEmpty(strFromDate) Then
                    Throw New Exception("Invalid From Date.")
                End If
                If String.IsNullOrEmpty(strToDate) Then
                    Throw New Exception("Invalid To Date.")
                End If

                Dim _ptFromDate As Date, _ptToDate As Date
                ' Both dates must match dd/MM/yyyy HH:mm:ss exactly as passed to ConvertToDate.
                ' That means a two-digit day and month, a four-digit year and a 24-hour time.
                If Not _genFun.ConvertToDate(strFromDate, _ptFromDate, "dd/MM/yyyy HH:mm:ss") Then
                    Throw New Exception("Invalid From Date.")
                End If

                If Not _genFun.ConvertToDate(strToDate, _ptToDate, "dd/MM/yyyy HH:mm:ss") Then
                    Throw New Exception("Invalid To Date.")
                End If

                If String.IsNullOrEmpty(_authorization) Then
                    Throw New Exception("Invalid Authorization.")
                End If

                ' Check Token Validity 
                If Not IsTokenValid(_authorization.Replace("Bearer", "").Trim) Then
                    Throw New Exception("Invalid Token.")
                End If

                ' If several facility rows come back, the loop keeps the values of the last row.
                ' If none come back, all four values stay "", and the visit queries then run with
                ' an empty code.
                dtTemp = _buNMC.GetMultihospitalDetails(hfidABDM)

                For Each dr As DataRow In dtTemp.Rows
                    If Not IsDBNull(dr("MHC_DESC")) Then _hosp_legal_name = dr("MHC_DESC") Else _hosp_legal_name = ""
                    If Not IsDBNull(dr("MH_CODE")) Then _dt_hmis = dr("MH_CODE") Else _dt_hmis = ""
                    If Not IsDBNull(dr("MHD_NMCDATASTARTDATE")) Then _hf_reg_date = dr("MHD_NMCDATASTARTDATE") Else _hf_reg_date = ""
                    If Not IsDBNull(dr("HOC_OSSENDERID")) Then _cylazaSender_id = dr("HOC_OSSENDERID") Else _cylazaSender_id = ""
                Next

                ' The requested start is moved forward to the facility's data start date when it
                ' is earlier. For example, a from date three days before the start date becomes
                ' the start date. A later from date is left as it is. CDate parses the stored
                ' string using the current culture.
                If Not String.IsNullOrEmpty(_hf_reg_date) Then

                    'fromDate validation, whether it is less than NMC onboarding of the respective hospital as per hfidABDM given 
                    If _ptFromDate < CDate(_hf_reg_date) Then _ptFromDate = CDate(_hf_reg_date)
                End If

                'Fill Response data result part
                result = FillResultData(txn_id, _genFun.GetDateString(_ptFromDate, "dd/MM/yyyy HH:mm:ss"), _genFun.GetDateString(_ptToDate, "dd/MM/yyyy HH:mm:ss"), hfidHMIS, hfidABDM, _hosp_legal_name)

                ' Both queries take the clamped from date, so the result's from_date and the data
                ' always cover the same window.
                _dtOP = _buNMC.GetVisitDataList(_ptFromDate, _ptToDate, _dt_hmis)
                _dtIP = _buNMC.GetVisitDataListforIP(_ptFromDate, _ptToDate, _dt_hmis)

                Dim ModuleWise_KpiForOP As ModuleWiseKpi = New ModuleWiseKpi
                Dim ModuleWise_KpiForIP As ModuleWiseKpi = New ModuleWiseKpi

                ' The second argument passed here is the sender id read from HOC_OSSENDERID. It
                ' becomes the hmis_code of both KPI blocks.
                ModuleWise_KpiForOP = FillDataForModuleWiseKPI(_dtOP, _cylazaSender_id)
                ModuleWise_KpiForIP = FillDataModuleWiseKPIForIP(_dtIP, _cylazaSender_id)
                _lstModuleWiseKPI.Add(ModuleWise_KpiForOP)
                _lstModuleWiseKPI.Add(ModuleWise_KpiForIP)

                'Filter out KPI Module based on Request
                If Not String.IsNullOrEmpty(strModuleCodes) Then
                    ' Filtering only happens when exactly one code is sent. "01" keeps only OPD
                    ' and "02" keeps only IPD. Any other single code, and any list of two or more
                    ' codes, leaves both blocks in the response.
                    If _moudulecode.Length = 1 Then
                        For Each _rcd As String In _moudulecode
                            If _rcd = "01" Then
                                _lstModuleWiseKPI.Remove(ModuleWise_KpiForIP)
                            End If
                            If _rcd = "02" Then
                                _lstModuleWiseKPI.Remove(ModuleWise_KpiForOP)
                            End If
                        Next
                    End If
                End If

                'Generating response
                result.module_wise_kpi = _lstModuleWiseKPI
                _lstResult.Add(result)
                objresponse.result = _lstResult
                ' The status is based on the unfiltered tables. For example, a request for "01"
                ' with no outpatient rows but some inpatient rows gets 200 and an OPD block with
                ' zero patients. Code 204 is used only when both tables are empty.
                If _dtIP.Rows.Count = 0 And _dtOP.Rows.Count = 0 Then
                    _metadata = SetErrors("204", "data not available for the requested duration")
                Else
                    _metadata = SetErrors("200", "transaction successful")
                End If
                objresponse.metadata = _metadata
                Return objresponse
            Catch ex As Exception
                ' Every exception, including failed validation and an invalid token, produces code
                ' 206. The response still carries a result whose KPI list holds whatever blocks
                ' had been built before the failure.
                _metadata = SetErrors("206", "data not synced for the requested duration")
                objresponse.metadata = _metadata
                result.module_wise_kpi = _lstModuleWiseKPI
                _lstResult.Add(result)
                objresponse.result = _lstResult
                _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & _
                                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                              ex, "", "")
                Return objresponse
            End Try

        End Function

        ''' <summary>Description: getToken - client-id, client-secret</summary>
        ''' <returns>returns ResponseDataForToken object</returns>
        Public Function getToken(ByVal requestbody As RequestBody) As ResponseDataForToken Implements INmcAPI.getToken

            ' getToken checks that both credentials are present and valid against the store. It
            ' then creates a random key, saves it for the client and returns the token read back
            ' from the store. The stored value, not the local key, is what the client receives.
            Dim objresponsetoken As New ResponseDataForToken
            Dim _buNMC As New Cylaza.Sysatro.CAS.Domain.NmcApiBLL
            Dim _buMob As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim _gen As New GenFunction
            Dim _strToken As String = ""
            Try
                ' Validations
                If String.IsNullOrEmpty(requestbody.client_id) Then Throw New Exception("Invalid Client Id")
                If String.IsNullOrEmpty(requestbody.client_secret) Then Throw New Exception("Invalid Client Secret")

                ' Check User Credentials
                If Not CheckUserExist(requestbody.client_id, requestbody.client_secret) Then Throw New Exception("Invalid User Credentials.")

                _strToken = _genFun.GenerateRandomKey() 'Token Generation
                _buNMC.GenerateTokenData(requestbody.client_id, _strToken)

                objresponsetoken.access_token = _buNMC.GetApIToken(requestbody.client_id)
                ' The advertised lifetime of 3600 seconds matches the upper bound that
                ' IsTokenValid accepts.
                objresponsetoken.expires_in = 3600
                objresponsetoken.token_type = "Bearer"
                Return objresponsetoken

            Catch ex As Exception
                ' On failure the exception is only logged. The caller receives the
                ' ResponseDataForToken with its fields unset and no error code, so an empty
                ' access_token is the only sign of failure.
                _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                " , Exception: " & ex.Message & _
                                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                              ex, "", "")
            End Try
            Return objresponsetoken
        End Function

        ''' <summary>Description: Method set Errors based on failure, success status</summary>
        ''' <returns>Metadata object</returns>
        Private Function SetErrors(ByVal code As String, ByVal message As String) As Metadata
            ' SetErrors fills all four Metadata fields. The timestamp uses the same dd/MM/yyyy
            ' HH:mm:ss format as the request dates, and the version comes from AssemblyInfo.
            Dim _metadata As New Metadata

            _metadata.code = code
            _metadata.message = message
            _metadata.timestamp = _genFun.GetDateString(Date.Now, "dd/MM/yyyy HH:mm:ss")
            _metadata.version = AssemblyInfo.GetVersionNumber()
            Return _metadata

        End Function

        ''' <summary>Description: Method fills result data based on user input,response given</summary>
        ''' <returns>result result object</returns>
        Private Function FillResultData(ByVal txn_id As String, ByVal sFromDate As String, ByVal sToDate As String, ByVal hfidHMIS As String, ByVal hfidABDM As String, ByVal hospname As String) As Result
            ' The dates arrive already formatted by the caller, after the start date has been
            ' clamped. The echoed from_date may therefore differ from the one the client sent.
            Dim result As New Result

            result.txn_id = txn_id
            result.from_date = sFromDate
            result.to_date = sToDate
            result.hf_id_hmis = hfidHMIS
            result.hf_id_abdm = hfidABDM
            result.health_facility_name = hospname

            Return result
        End Function

        ''' <summary>Description: Methods fills ModuleWise KPI data </summary>
        ''' <returns>ModuleWiseKpi object</returns>
        Private Function FillDataForModuleWiseKPI(ByVal dt As DataTable, ByVal _dt_hmis As String) As ModuleWiseKpi
            ' FillDataForModuleWiseKPI builds the OPD block. It maps one PatientDetail per row,
            ' and opd_count equals the row count while ipd_count stays 0.
            Dim objmodule As New ModuleWiseKpi
            With objmodule
                .module_code = "01"
                .module_name = "OPD"
                .hmis_code = _dt_hmis
                .opd_count = dt.Rows.Count
                .ipd_count = 0

                Dim _lst As New List(Of PatientDetail)
                Dim _pat_detail As PatientDetail
                ' Each field falls back to "" (or 0 for age) when its column is DBNull. A column
                ' missing from the table throws instead, which the caller turns into a 206
                ' response.
                For Each dr As DataRow In dt.Rows
                    _pat_detail = New PatientDetail()
                    With _pat_detail
                        If Not IsDBNull(dr("PTC_NAME")) Then .patient_name = dr("PTC_NAME") Else .patient_name = ""
                        If Not IsDBNull(dr("VISIT_ID")) Then .visit_id = dr("VISIT_ID") Else .visit_id = ""
                        If Not IsDBNull(dr("PTN_YEARAGE")) Then .patient_age = dr("PTN_YEARAGE") Else .patient_age = 0
                        If Not IsDBNull(dr("year_of_birth")) Then .year_of_birth = dr("year_of_birth") Else .year_of_birth = ""
                        If Not IsDBNull(dr("ADDRESS")) Then .address = dr("ADDRESS") Else .address = ""
                        ' PT_NO fills both patient_abha_id and uhid_number.
                        If Not IsDBNull(dr("PT_NO")) Then .patient_abha_id = dr("PT_NO") Else .patient_abha_id = ""
                        ' The identification proof is always the fixed text "Aadhaar Card", with
                        ' an empty number. Admitted department and admission number are blank for
                        ' outpatients.
                        .patient_identification_proof = "Aadhaar Card"
                        .patient_identification_number = ""
                        If Not IsDBNull(dr("PATIENT_MOBILE_NUMBER")) Then .patient_mobile_number = dr("PATIENT_MOBILE_NUMBER") Else .patient_mobile_number = ""
                        If Not IsDBNull(dr("TRANSACTION_TYPE")) Then .transaction_type = dr("TRANSACTION_TYPE") Else .transaction_type = ""
                        If Not IsDBNull(dr("PT_NO")) Then .uhid_number = dr("PT_NO") Else .uhid_number = ""
                        If Not IsDBNull(dr("DEPARTMENT_VISITED_NAME")) Then .department_visited_name = dr("DEPARTMENT_VISITED_NAME") Else .department_visited_name = ""
                        .department_admitted_name = ""
                        If Not IsDBNull(dr("DEPARTMENT_VISITED_CODE")) Then .department_visited_code = dr("DEPARTMENT_VISITED_CODE") Else .department_visited_code = ""
                        ' VSD_DATE is converted with CDate and reformatted as dd/MM/yyyy HH:mm:ss,
                        ' so the output format does not depend on the database type.
                        If Not IsDBNull(dr("VSD_DATE")) Then .datetime_of_transaction = _genFun.GetDateString(CDate(dr("VSD_DATE")), "dd/MM/yyyy HH:mm:ss") Else .datetime_of_transaction = ""
                        .admission_number = ""
                    End With
                    _lst.Add(_pat_detail)
                Next
                .patient_details = _lst
            End With
            Return objmodule
        End Function

        ''' <summary>Description: Methods fills ModuleWise KPI For inpatient data </summary>
        ''' <returns>ModuleWiseKpi object</returns>
        Private Function FillDataModuleWiseKPIForIP(ByVal dt_forIP As DataTable, ByVal _dt_hmis As String) As ModuleWiseKpi
            ' FillDataModuleWiseKPIForIP builds the IPD block. It mirrors the outpatient mapping
            ' but reads IP-specific columns, and ipd_count equals the row count while opd_count is
            ' 0.
            Dim objmodule As New ModuleWiseKpi
            With objmodule
                .module_code = "02"
                .module_name = "IPD"
                .hmis_code = _dt_hmis
                .ipd_count = dt_forIP.Rows.Count
                .opd_count = 0

                Dim _lst As New List(Of PatientDetail)
                Dim _pat_detail As PatientDetail
                For Each dr As DataRow In dt_forIP.Rows
                    _pat_detail = New PatientDetail()
                    With _pat_detail
                        If Not IsDBNull(dr("PTC_PTNAME")) Then .patient_name = dr("PTC_PTNAME") Else .patient_name = ""
                        ' IP_NO supplies both visit_id and admission_number. The name and mobile
                        ' come from PTC_PTNAME and PTC_MOBILE.
                        If Not IsDBNull(dr("IP_NO")) Then .visit_id = dr("IP_NO") Else .visit_id = ""
                        If Not IsDBNull(dr("PTN_YEARAGE")) Then .patient_age = dr("PTN_YEARAGE") Else .patient_age = 0
                        If Not IsDBNull(dr("year_of_birth")) Then .year_of_birth = dr("year_of_birth") Else .year_of_birth = ""
                        If Not IsDBNull(dr("ADDRESS")) Then .address = dr("ADDRESS") Else .address = ""
                        If Not IsDBNull(dr("PT_NO")) Then .patient_abha_id = dr("PT_NO") Else .patient_abha_id = ""
                        .patient_identification_proof = "Aadhaar Card"
                        .patient_identification_number = ""
                        If Not IsDBNull(dr("PTC_MOBILE")) Then .patient_mobile_number = dr("PTC_MOBILE") Else .patient_mobile_number = ""
                        ' transaction_type is the constant "1" for every inpatient row instead of
                        ' being read from a column.
                        .transaction_type = "1"
                        If Not IsDBNull(dr("PT_NO")) Then .uhid_number = dr("PT_NO") Else .uhid_number = ""
                        If Not IsDBNull(dr("DEPARTMENT_VISITED_NAME")) Then .department_visited_name = dr("DEPARTMENT_VISITED_NAME") Else .department_visited_name = ""
                        .department_admitted_name = ""
                        If Not IsDBNull(dr("DEPARTMENT_VISITED_CODE")) Then .department_visited_code = dr("DEPARTMENT_VISITED_CODE") Else .department_visited_code = ""
                        ' IPD_DATE is formatted the same way as VSD_DATE in the outpatient block.
                        If Not IsDBNull(dr("IPD_DATE")) Then .datetime_of_transaction = _genFun.GetDateString(CDate(dr("IPD_DATE")), "dd/MM/yyyy HH:mm:ss") Else .datetime_of_transaction = ""
                        If Not IsDBNull(dr("IP_NO")) Then .admission_number = dr("IP_NO") Else .admission_number = ""
                    End With
                    _lst.Add(_pat_detail)
                Next
                .patient_details = _lst
            End With
            Return objmodule
        End Function

        ''' <summary>Description: Check whether credentials mathing against stored credentials </summary>
        ''' <returns>True or false</returns>
        Private Function CheckUserExist(ByVal UserName As String, ByVal AuthorizationID As String) As Boolean
            ' CheckUserExist returns True only when ValidateUser returns exactly 1. Any other
            ' number, or any exception, gives False and makes getToken reject the credentials.
            Dim _DTAPI As New Cylaza.Sysatro.CAS.Domain.NmcApiBLL
            Dim _gen As New GenFunction
            Try

                Dim _User As Integer = _DTAPI.ValidateUser(UserName, AuthorizationID)

                If IsNothing(_User) Then Throw New Exception("Invalid User")

                If _User = 1 Then Return True Else Return False

            Catch ex As Exception
                _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl, _
                      ex, "", "")
                Return False
            End Try
        End Function

        ''' <summary>Description: token validity check if less than 1 hour then true else false </summary>
        ''' <returns>True or false</returns>
        Private Function IsTokenValid(ByVal Authorization As String) As Boolean
            ' IsTokenValid accepts a token only when the value from GetTokenValidity is above 0
            ' and at most 3600. Val reads the leading number, so "1200" passes while "0", "3601"
            ' or non-numeric text fail.
            Dim _DTAPI As New Cylaza.Sysatro.CAS.Domain.NmcApiBLL
            Dim _gen As New GenFunction
            Try
                Dim _strDiff = _DTAPI.GetTokenValidity(Authorization)

                If Val(_strDiff) <= 3600 And Val(_strDiff) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Lookup errors are logged and treated as an invalid token. The caller then
                ' reports them as a 206 response.
                _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl, _
                      ex, "", "")
                Return False
            End Try
        End Function

    End Class

    Public Class Metadata
        ''' <summary>
        ''' The constructor sets message and version to "" so they serialise as empty strings. code
        ''' and timestamp stay Nothing until SetErrors assigns them.
        ''' </summary>
        Public Sub New()
            message = ""
            version = ""
        End Sub

        Public Property code As String
        Public Property message As String
        Public Property timestamp As String
        Public Property version As String

    End Class

End Namespace
