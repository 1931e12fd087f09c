Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.IO
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Data.SqlClient


Namespace EmrAPI

   Partial Public Class EmrAPI
      Implements IEmrAPI

      ''' <summary>
      ''' Replaced ColumnName is used to search so it will start with V
      ''' </summary>
      Private Function GetReplacedColumnName(ByVal _rList As String) As String

         ' Applies case-sensitive replacements one after another over the whole string. Each later
         ' replacement therefore also runs over the output of the earlier ones, and the order of
         ' these lines matters. "Blood Pressure" expands to two columns, so "Pulse,Blood Pressure"
         ' becomes "VTN_PULSE,VTN_SBP,VTN_DBP". Names without a match are left as they are.
         _rList = _rList.Replace("Temperature", "VTN_TEMPRATURE")
         _rList = _rList.Replace("Pulse", "VTN_PULSE")
         _rList = _rList.Replace("Respiration", "VTN_RESPIRATION")
         _rList = _rList.Replace("Blood Pressure", "VTN_SBP,VTN_DBP")
         _rList = _rList.Replace("Weight", "VTN_WEIGHT")
         _rList = _rList.Replace("Height", "VTN_HEIGHT")
         _rList = _rList.Replace("BMI", "VTN_BMI")
         _rList = _rList.Replace("SPO2", "VTN_SPO2")
         _rList = _rList.Replace("ETCO2", "VTN_AO2SN")
         _rList = _rList.Replace("PCO2", "VTN_PCO2")
         _rList = _rList.Replace("HCO3", "VTN_BO2")
         _rList = _rList.Replace("CVP", "VTN_CVP")
         _rList = _rList.Replace("PH", "VTN_PH")
         _rList = _rList.Replace("FHS", "VTN_FHS")
         _rList = _rList.Replace("Head C", "VTN_HC")
         _rList = _rList.Replace("AS", "VTN_APGAR")
         _rList = _rList.Replace("AG", "VTN_ABDOMGIRTH")
         _rList = _rList.Replace("Bowel Washing", "VTC_BOWELWASH")
         _rList = _rList.Replace("PaO2", "VTN_PAO2")
         _rList = _rList.Replace("FiO2", "VTN_FIO2")
         _rList = _rList.Replace("GSCScore", "VTN_GSCSCORE")
         Return _rList

      End Function

      ''' <summary>
      ''' In the result we convert the Column name to show the name in DHTMl graph
      ''' </summary>
      Private Function GetInterpretedColumnName(ByVal _ColumnName As String) As String

         ' Maps one stored column name back to a display label. Only VTN_DBP is labelled "Blood
         ' Pressure". VTN_SBP, VTN_PAO2, VTN_FIO2, VTN_GSCSCORE and any unknown name are returned
         ' unchanged. Several labels differ from the names GetReplacedColumnName accepts: "SpO2"
         ' versus "SPO2", and a leading space in " ETCO2", " CVP", " FHS" and " AG". A round trip
         ' therefore does not always give back the original text.
         If _ColumnName = "VTN_TEMPRATURE" Then
            _ColumnName = "Temperature"
         ElseIf _ColumnName = "VTN_PULSE" Then
            _ColumnName = "Pulse"
         ElseIf _ColumnName = "VTN_RESPIRATION" Then
            _ColumnName = "Respiration"
         ElseIf _ColumnName = "VTN_DBP" Then
            _ColumnName = "Blood Pressure"
         ElseIf _ColumnName = "VTN_WEIGHT" Then
            _ColumnName = "Weight"
         ElseIf _ColumnName = "VTN_HEIGHT" Then
            _ColumnName = "Height"
         ElseIf _ColumnName = "VTN_BMI" Then
            _ColumnName = "BMI"
         ElseIf _ColumnName = "VTN_SPO2" Then
            _ColumnName = "SpO2"
         ElseIf _ColumnName = "VTN_AO2SN" Then
            _ColumnName = " ETCO2"
         ElseIf _ColumnName = "VTN_PCO2" Then
            _ColumnName = "PCO2"
         ElseIf _ColumnName = "VTN_BO2" Then
            _ColumnName = "HCO3"
         ElseIf _ColumnName = "VTN_CVP" Then
            _ColumnName = " CVP"
         ElseIf _ColumnName = "VTN_PH" Then
            _ColumnName = "PH"
         ElseIf _ColumnName = "VTN_FHS" Then
            _ColumnName = " FHS"
         ElseIf _ColumnName = "VTN_HC" Then
            _ColumnName = "Head C"
         ElseIf _ColumnName = "VTN_APGAR" Then
            _ColumnName = "AS"
         ElseIf _ColumnName = "VTN_ABDOMGIRTH" Then
            _ColumnName = " AG"
         ElseIf _ColumnName = "VTC_BOWELWASH" Then
            _ColumnName = "Bowel Washing"
         End If

         Return _ColumnName

      End Function

      ''' <summary>
      ''' Authenticates the caller and validates doctor, hospital and IP number. It then checks the
      ''' optional entry date against the hospital's back-dating window. Each vital sign is parsed
      ''' into a VitalsDto and saved in one SaveNSVitalSigns call. The request is echoed back with
      ''' success set from the save result. Input and date errors throw into the catch block, which
      ''' clears data; a failed token check returns only errorinfo and apiVersion.
      ''' </summary>
      Public Function AddVitalsList(vitalsAddListRequest As VitalsAddListRequest) As VitalsAddListResponse Implements IEmrAPI.AddVitalsList
         Dim clsMobAppSettings As New MobAppSettingsBLL
         Dim clsGenFn As New GenFunction
         Dim IsPresent As Boolean = Nothing
         Dim dtM As New DataTable

         Dim objVitalsAddListResponse As New VitalsAddListResponse
         Try
            ' Reads the headers from the WCF incoming message properties. Missing headers come
            ' back as Nothing and are defaulted below: empty token and user id, and userType "D".
            Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

            Dim userToken As String = request.Headers("userToken")
            Dim userId As String = request.Headers("userId")
            Dim userType As String = request.Headers("userType")
            Dim clientType = request.Headers("clientType")
            Dim deviceName = request.Headers("deviceName")
            Dim appVersionName = request.Headers("appVersionName")
            If IsNothing(userToken) Then
               userToken = ""
            End If

            If IsNothing(userId) Then
               userId = ""
            End If

            If IsNothing(userType) Then
               userType = "D"
            End If
            objVitalsAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()

            If ValidateUserToken(userToken, userId) Then
               Dim objSetting As New SettingsBLL
               Dim objHospSettingDto As New HospitalSettingsDto
               Dim objVitalsDto As New CAS.Core.VitalsDto
               Dim objIPVitalSigns As New IPVitalSignsBLL

               ' Validation order is doctor code, hospital code, then IP number. Each failure sets
               ' a specific errorinfo that the catch block keeps.
               If String.IsNullOrEmpty(vitalsAddListRequest.doCode) Then
                  objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                  Throw New Exception(objVitalsAddListResponse.errorinfo.message)

               End If

               If String.IsNullOrEmpty(vitalsAddListRequest.hospitalCode) Then
                  objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                  Throw New Exception(objVitalsAddListResponse.errorinfo.message)

               End If
               ' By this point hospitalCode is non-empty, so the session always receives the
               ' request's hospital code before the IP number check.
               If Not IsNothing(vitalsAddListRequest.hospitalCode) Then
                  HttpContext.Current.Session("hoCode") = vitalsAddListRequest.hospitalCode
               End If
               If String.IsNullOrEmpty(vitalsAddListRequest.ipNo) Then
                  objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                  Throw New Exception(objVitalsAddListResponse.errorinfo.message)
               End If

               ' The allowed back-dating window in hours comes from hospital settings. It is
               ' stored in Session("HospitalTime") and read back from there when the limit date is
               ' computed.
               objHospSettingDto = objSetting.GetHospitalSettings()
               HttpContext.Current.Session("HospitalTime") = objHospSettingDto.NursesBackDateEditInHours
               ' VitalDate stays at DateTime.MinValue with haveDate False unless checkDateTimeNow
               ' is exactly "N". Any other value, including Nothing, skips date parsing and the
               ' back-date check entirely.
               objVitalsDto.VitalDate = DateTime.MinValue
               If vitalsAddListRequest.checkDateTimeNow = "N" Then

                  Dim vitalDate As DateTime
                  ' The client's vitalDate text must parse in LONGDATETIMEFORMAT. Otherwise the
                  ' request fails with "Date Format is not Valid".
                  If Not clsGenFn.ConvertToDate(vitalsAddListRequest.vitalDate, vitalDate, LONGDATETIMEFORMAT) Then
                     objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Date Format is not Valid ")
                     Throw New Exception(objVitalsAddListResponse.errorinfo.message)
                  End If
                  objVitalsDto.VitalDate = vitalDate

                  ' Do not allow to save 'back dated' records.
                  Dim LimitDate As Date = DateTime.Now.AddHours(Val(HttpContext.Current.Session("HospitalTime")) * -1)
                  ' With a 24-hour window at 10:00, the limit is 10:00 the previous day. An entry
                  ' dated exactly then or earlier is blocked, and one dated a minute later is
                  ' accepted. Future dates always pass. If the setting is not numeric, Val gives
                  ' 0, the limit becomes the current time, and every date up to now is blocked.
                  If vitalDate <= LimitDate Then
                     objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Vital Entry is blocked for the selected date")
                     Throw New Exception(objVitalsAddListResponse.errorinfo.message)
                  Else
                     objVitalsDto.haveDate = True
                  End If
               Else
                  objVitalsDto.haveDate = False
               End If


               ' Val reads the leading numeric part of the text and gives 0 for empty or
               ' non-numeric input. "98.6F" becomes 98.6, "1,000" becomes 1 and "abc" becomes 0.
               ' CInt then rounds half to even, so a pulse of "72.5" is stored as 72 and "73.5" as
               ' 74. A vital the client leaves empty is sent to the store as 0.
               objVitalsDto.Temperatue = Val(vitalsAddListRequest.temperatue)
               objVitalsDto.Pulse = CInt(Val(vitalsAddListRequest.pulse))
               objVitalsDto.Respiration = CInt(Val(vitalsAddListRequest.respiration))
               objVitalsDto.SBP = CInt(Val(vitalsAddListRequest.sBP))
               objVitalsDto.DBP = CInt(Val(vitalsAddListRequest.dBP))
               objVitalsDto.SPO2 = CInt(Val(vitalsAddListRequest.sPO2))
               objVitalsDto.Weight = Val(vitalsAddListRequest.weight)
               objVitalsDto.Height = Val(vitalsAddListRequest.height)
               objVitalsDto.BMI = Val(vitalsAddListRequest.bMI)
               objVitalsDto.ETCO2 = Val(vitalsAddListRequest.eTCO2)
               objVitalsDto.PCO2 = Val(vitalsAddListRequest.pCO2)
               objVitalsDto.HCO3 = Val(vitalsAddListRequest.hCO3)
               objVitalsDto.CVP = Val(vitalsAddListRequest.cVP)
               objVitalsDto.pH = Val(vitalsAddListRequest.pH)
               objVitalsDto.FHS = Val(vitalsAddListRequest.fHS)
               objVitalsDto.HeadCircumference = Val(vitalsAddListRequest.headCircum)
               objVitalsDto.ApgarScore = Val(vitalsAddListRequest.apGarScore)
               objVitalsDto.AbdominalGirth = Val(vitalsAddListRequest.abdominalGirth)
               ' Bowel wash is the only vital passed through as text, without numeric conversion.
               objVitalsDto.BowelWash = vitalsAddListRequest.bowelWash
               objVitalsDto.DataFrom = ""
               objVitalsDto.IpNo = vitalsAddListRequest.ipNo
               objVitalsDto.DoCode = vitalsAddListRequest.doCode
               objVitalsDto.UserCode = userId
               objVitalsDto.MultiHospitalCode = vitalsAddListRequest.hospitalCode

               ' A missing slNo is sent as an empty string, so SaveNSVitalSigns always receives a
               ' String. The third argument is always "N" here.
               If Not String.IsNullOrEmpty(vitalsAddListRequest.slNo) Then
                  IsPresent = objIPVitalSigns.SaveNSVitalSigns(objVitalsDto, vitalsAddListRequest.slNo, "N")
               Else
                  IsPresent = objIPVitalSigns.SaveNSVitalSigns(objVitalsDto, "", "N")
               End If
               ' A False save result does not throw. The request is echoed with success False and
               ' an internal server error, and the transaction log below is still written.
               If IsPresent Then
                  objVitalsAddListResponse.data = vitalsAddListRequest
                  objVitalsAddListResponse.success = True
                  objVitalsAddListResponse.errorinfo = Nothing
               Else
                  objVitalsAddListResponse.data = vitalsAddListRequest
                  objVitalsAddListResponse.success = False
                  objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
               End If


               Dim ObjTransactionLog As New MobappTransactionLog

               ObjTransactionLog.APINAME = "AddVitalsList"
               ' This entry places the doctor code in PUNSLONO and leaves DO_CODE blank, unlike
               ' the special-care methods that fill DO_CODE.
               ObjTransactionLog.PUNSLONO = vitalsAddListRequest.doCode
               ObjTransactionLog.DO_CODE = ""
               ObjTransactionLog.MH_CODE = vitalsAddListRequest.hospitalCode
               ObjTransactionLog.DESCRIPTION = "/v1/inpatient/vitals_add_list"

               ' Here the userToken header is left out of the logged JSON entirely, matched
               ' case-insensitively, instead of being masked. All other headers are logged with
               ' their values.
               Dim json = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k.ToString())))
               ObjTransactionLog.headerData = json
               MobileapptransactioLog(ObjTransactionLog)
               Return objVitalsAddListResponse

            Else
               ' Authentication failure returns with only apiVersion and errorinfo set, so success
               ' stays at its default.
               objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
               Return objVitalsAddListResponse
            End If

         Catch ex As Exception
            ' A specific errorinfo set before the throw survives. Only unexpected exceptions get
            ' the generic message. data is cleared, so a failed call never echoes the request.
            If IsNothing(objVitalsAddListResponse.errorinfo) OrElse IsNothing(objVitalsAddListResponse.errorinfo.message) Then
               objVitalsAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If
            objVitalsAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            objVitalsAddListResponse.success = False
            objVitalsAddListResponse.data = Nothing
            clsGenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         End Try
         Return objVitalsAddListResponse
      End Function

      ''' <summary>
      ''' Looks up special-care items by the request's search term and template code, with no input
      ''' validation beyond the token check. Each row's SCDesc and SCCode become a SpecialCareItem's
      ''' description and code. An authenticated success writes a transaction log; any exception
      ''' clears data and marks the call failed.
      ''' </summary>
      Public Function GetSpecialCareItemList(specialCareListRequest As SpecialCareItemListRequest) As SpecialCareItemListResponse Implements IEmrAPI.GetSpecialCareItemList
         Dim clsMobAppSettings As New MobAppSettingsBLL
         Dim clsGenFn As New GenFunction
         Dim IsPresent As Boolean = Nothing
         Dim dtM As New DataTable

         Dim objSpecialCareItemListResponse As New SpecialCareItemListResponse
         Try
            Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

            Dim userToken As String = request.Headers("userToken")
            Dim userId As String = request.Headers("userId")
            Dim userType As String = request.Headers("userType")
            Dim device As String = "I"
            If IsNothing(userToken) Then
               userToken = ""
            End If

            If IsNothing(userId) Then
               userId = ""
            End If

            If IsNothing(userType) Then
               userType = "D"
            End If
            objSpecialCareItemListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            objSpecialCareItemListResponse.data = New SpecialCareItemListWrap
            If ValidateUserToken(userToken, userId) Then
               Dim objBLL As New EMRAppBLL
               Dim dtItemList As New DataTable
               dtItemList = objBLL.GetSpecialCareItemList(specialCareListRequest.searchTerm, specialCareListRequest.templateCode)

               ' dtM is replaced only when rows were found. Otherwise it stays the empty table
               ' created at the top, and the client gets an empty item list with success True.
               If dtItemList.Rows.Count > 0 Then
                  dtM = dtItemList
               End If
               If IsNothing(dtM) Then
                  objSpecialCareItemListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                  Return objSpecialCareItemListResponse
               End If
               objSpecialCareItemListResponse.data.specialCareItemList = New List(Of SpecialCareItem)
               For Each row As DataRow In dtM.Rows
                  ' Concatenating with "" turns each cell into a String for the item properties.
                  objSpecialCareItemListResponse.data.specialCareItemList.Add(New SpecialCareItem() With {.description = row("SCDesc") & "",
                                                                                                        .code = row("SCCode") & ""
                                                                                                    })
               Next
               objSpecialCareItemListResponse.success = True
               objSpecialCareItemListResponse.errorinfo = Nothing
               Dim ObjTransactionLog As New MobappTransactionLog

               ObjTransactionLog.APINAME = "GetSpecialCareItemList"
               ' No doctor or hospital code is known in this call, so both log fields are blank.
               ObjTransactionLog.DO_CODE = ""
               ObjTransactionLog.MH_CODE = ""
               ObjTransactionLog.DESCRIPTION = "/v1/inpatient/special_care_item_list"

               ' As in AddVitalsList, the userToken header is removed from the logged header JSON
               ' rather than masked.
               Dim json = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k.ToString())))
               ObjTransactionLog.headerData = json
               MobileapptransactioLog(ObjTransactionLog)
               Return objSpecialCareItemListResponse

            Else
               objSpecialCareItemListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
               Return objSpecialCareItemListResponse
            End If

         Catch ex As Exception
            If IsNothing(objSpecialCareItemListResponse.errorinfo) OrElse IsNothing(objSpecialCareItemListResponse.errorinfo.message) Then
               objSpecialCareItemListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            objSpecialCareItemListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            objSpecialCareItemListResponse.success = False
            objSpecialCareItemListResponse.data = Nothing
            clsGenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         End Try
         Return objSpecialCareItemListResponse
      End Function

      ''' <summary>
      ''' Requires a doctor code and loads that doctor's special-care templates through EMRItemBLL.
      ''' Each row's SCC_DESC and SCC_CODE become a template's description and templateCode. Unlike
      ''' the other methods here, the success path returns without writing a transaction log.
      ''' </summary>
      Public Function GetSpecialCareTemplateList(SpecialCareTemplateListRequest As SpecialCareTemplateListRequest) As SpecialCareTemplateListResponse Implements IEmrAPI.GetSpecialCareTemplateList
         Dim clsMobAppSettings As New MobAppSettingsBLL
         Dim clsGenFn As New GenFunction
         Dim IsPresent As Boolean = Nothing
         Dim dtM As New DataTable

         Dim objSpecialCareTemplateListResponse As New SpecialCareTemplateListResponse
         Try
            Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

            Dim userToken As String = request.Headers("userToken")
            Dim userId As String = request.Headers("userId")
            Dim userType As String = request.Headers("userType")
            Dim device As String = "I"
            If IsNothing(userToken) Then
               userToken = ""
            End If

            If IsNothing(userId) Then
               userId = ""
            End If

            If IsNothing(userType) Then
               userType = "D"
            End If
            objSpecialCareTemplateListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            objSpecialCareTemplateListResponse.data = New SpecialCareTemplateListWrap
            If ValidateUserToken(userToken, userId) Then

               If String.IsNullOrEmpty(SpecialCareTemplateListRequest.doCode) Then
                  objSpecialCareTemplateListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                  Throw New Exception(objSpecialCareTemplateListResponse.errorinfo.message)
               End If

               Dim objBLL As New EMRItemBLL
               Dim dtItemList As New DataTable
               ' Single quotes in the doctor code are doubled before the call, so "A'1" is passed
               ' as "A''1". The meaning of the True argument is decided inside
               ' LoadSpecialcareTemplates.
               dtItemList = objBLL.LoadSpecialcareTemplates(SpecialCareTemplateListRequest.doCode.Replace("'", "''"), True)

               If dtItemList.Rows.Count > 0 Then
                  dtM = dtItemList
               End If
               ' dtM starts as an empty table and is replaced only when templates were found. With
               ' no templates, the response carries an empty list and success True.
               If IsNothing(dtM) Then
                  objSpecialCareTemplateListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                  Return objSpecialCareTemplateListResponse
               End If
               objSpecialCareTemplateListResponse.data.specialCareTemplateList = New List(Of SpecialCareTemplateList)
               For Each row As DataRow In dtM.Rows
                  ' Concatenating with "" turns each cell into a String, so description and
                  ' templateCode are always text.
                  objSpecialCareTemplateListResponse.data.specialCareTemplateList.Add(New SpecialCareTemplateList() With {.description = row("SCC_DESC") & "",
                                                                                                        .templateCode = row("SCC_CODE") & ""
                                                                                                    })
               Next
               objSpecialCareTemplateListResponse.success = True
               objSpecialCareTemplateListResponse.errorinfo = Nothing

               Return objSpecialCareTemplateListResponse

            Else
               ' Authentication failure returns only apiVersion and errorinfo. data keeps the
               ' empty wrapper and success stays at its default.
               objSpecialCareTemplateListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
               Return objSpecialCareTemplateListResponse
            End If

         Catch ex As Exception
            ' Keeps the "Invalid Doctor Code" errorinfo when that check threw. Otherwise it
            ' substitutes the generic error, then clears data and marks the call failed.
            If IsNothing(objSpecialCareTemplateListResponse.errorinfo) OrElse IsNothing(objSpecialCareTemplateListResponse.errorinfo.message) Then
               objSpecialCareTemplateListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            objSpecialCareTemplateListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            objSpecialCareTemplateListResponse.success = False
            objSpecialCareTemplateListResponse.data = Nothing
            clsGenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         End Try
         Return objSpecialCareTemplateListResponse
      End Function

   End Class

End Namespace
