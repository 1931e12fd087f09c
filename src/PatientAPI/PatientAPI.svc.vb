Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Collections.Generic
Imports System.ServiceModel.Web
Imports System.Reflection
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Namespace PatientAPI
    <System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
    Partial Public Class PatientAPI
        Implements IPatientAPI
        ''' <summary>
        ''' Helper held by each service instance. In these methods it supplies the two teleconsult
        ''' configuration values in GetAppSettings and writes exception details to the log file in
        ''' each Catch block.
        ''' </summary>
        Private _genFun As New GenFunction
        ''' <summary>
        ''' Public Date field. Until something assigns it, it holds the Date default value,
        ''' Date.MinValue.
        ''' </summary>
        Public TargetDT As Date
        ''' <summary>
        ''' Builds the JSON stored in the transaction log from the request headers. The headers
        ''' app-token, userToken, Authorization, Proxy-Authorization and Cookie are matched case-insensitively
        ''' and written as "***". Every other header is copied as sent. Example: app-token "abc"
        ''' plus Accept "application/json" logs as {"app-token":"***","Accept":"application/json"}.
        ''' Any new header that carries a secret has to be added to this list, or it is written to
        ''' the log in plain text.
        ''' </summary>
        Private Shared Function SerializeHeadersForLog(ByVal headers As System.Net.WebHeaderCollection) As String
            ' Values are assigned through the indexer instead of Add, so a name seen twice
            ' overwrites its earlier entry instead of throwing, and building the log object cannot
            ' fail on a repeated key.
            Dim logged As New Dictionary(Of String, String)
            ' An empty header collection leaves the dictionary empty, and the method then returns
            ' "{}".
            For Each key As String In headers.AllKeys
                ' Matching compares whole header names, so a header such as "X-App-Token" does not
                ' match "app-token" and is copied as sent.
                If String.Equals(key, "app-token", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(key, "Authorization", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(key, "Proxy-Authorization", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(key, "Cookie", StringComparison.OrdinalIgnoreCase) Then
                    ' The mask replaces the whole value. A log reader can see that the header was
                    ' present, but not its content or its length.
                    logged(key) = "***"
                Else
                    ' A header sent more than once comes back from the collection as one
                    ' comma-joined value, so each name appears only once in the logged object.
                    logged(key) = headers(key)
                End If
            Next
            ' Newtonsoft writes the dictionary as one flat JSON object, with each header name as a
            ' property and its value as a JSON string.
            Return JsonConvert.SerializeObject(logged)
        End Function
        ''' <summary>
        ''' Returns a list holding the single profile the business layer returns. Any exception from
        ''' the credential check yields an empty list, so callers see a failure only as a missing
        ''' entry.
        ''' </summary>
        Public Function ValidateUser(ByVal userValidate As UserValidate) As System.Collections.Generic.List(Of Cylaza.Sysatro.CAS.Core.UserProfileDto) Implements IPatientAPI.ValidateUser
            ' A new business-layer object is created for each call, so this method holds no
            ' credential state between requests.
            Dim _portalUser As UserProfileBLL = New UserProfileBLL
            Dim userProfile As UserProfileDto = New UserProfileDto
            Dim isAuthenticated As Boolean
            Dim listUP As List(Of UserProfileDto) = New List(Of UserProfileDto)
            ' Assigning Nothing to a Boolean in Visual Basic gives False, so both flags start as
            ' False.
            isAuthenticated = Nothing
            Dim error404 As Boolean = Nothing
            ' This read sits outside the Try, so a request without the httpRequest property fails
            ' here rather than returning an empty list.
            Dim httpHeader = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
            Try
                ' The user name and password are passed exactly as received, without trimming. A
                ' Nothing userValidate raises a NullReferenceException here, and the Catch turns
                ' it into the empty list.
                userProfile = _portalUser.ValidateUser(userValidate.userName, userValidate.passWord)
                ' Whatever ValidateUser returns, Nothing included, becomes the single entry. The
                ' Add is reached only when that call returns normally.
                listUP.Add(userProfile)
                Return listUP
            Catch ex As Exception
                ' The exception is dropped here without a log-file entry, unlike the Catch blocks
                ' of the other methods in this class.
                Return listUP
            Finally
            End Try

        End Function
        ''' <summary>
        ''' Returns the mobile app's configuration envelope. A non-blank app-token is verified
        ''' first. The app settings row (dt) and the portal parameter row (dt1) are then mapped into
        ''' a SettingsList, emergency contacts and the booking type are added, and a transaction log
        ''' entry is written before returning. Each failure sets success to False, data to Nothing
        ''' and an errorinfo code: 101 for a blank or unverified token, 500 for a missing table or
        ''' any exception.
        ''' </summary>
        Public Function GetAppSettings() As AppSettingsInfo Implements IPatientAPI.GetAppSettings
            Dim appSettingsInfoObj As AppSettingsInfo = New AppSettingsInfo
            Dim response As AppSettingsInfo
            Dim newVerUpdate As NewRelease = New NewRelease
            Dim settingsListObj As SettingsList = New SettingsList
            Dim forceUpdateAvailable As Boolean = True
            Dim isUpdateAvailable As Boolean = True
            ' Nothing on a Boolean is False, so result reads as a failed check until
            ' VerifyAppToken sets it.
            Dim result As Boolean = Nothing
            Dim result2 As Boolean = Nothing
            Try
                ' The request property is kept in headerRequest so that the same headers can be
                ' serialized into the transaction log at the end. If a call has no HTTP request
                ' property, CType yields Nothing and the next line throws, which the Catch reports
                ' as a 500.
                Dim headerRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' WebHeaderCollection looks up names case-insensitively, so a header sent as
                ' "App-Token" is found as well.
                Dim httpHeader As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                If IsNothing(httpHeader) Then httpHeader = ""
                ' A missing header was turned into "" above, so a missing, empty or
                ' whitespace-only token is rejected here with 101 before any database call.
                If httpHeader.Trim.Length <= 0 Then
                    ' Setting the code here relies on a newly constructed AppSettingsInfo already
                    ' holding an errorinfo object. The Catch builds its replacement errorinfo the
                    ' same way.
                    appSettingsInfoObj.errorinfo.code = 101
                    appSettingsInfoObj.errorinfo.message = "Authentication Failed"
                    ' apiVersion is also filled on this failure path, so clients can read the
                    ' service version whatever the outcome.
                    appSettingsInfoObj.apiVersion = AssemblyInfo.GetVersionNumber()
                    appSettingsInfoObj.success = False
                    appSettingsInfoObj.data = Nothing
                    Return appSettingsInfoObj
                ElseIf httpHeader.Trim.Length >= 0 Then
                    ' The raw header value is passed, not its trimmed form, so spaces around the
                    ' token are part of what is verified.
                    result = (New PortalUserBLL).VerifyAppToken(httpHeader, "AppToken")
                    If result = True Then
                        Dim emergencyItem As EmergencyService
                        ' dt1 holds the portal parameters. Here it serves the row-count check and
                        ' the appointment grace days.
                        Dim dt1 As DataTable = (New PortalUserBLL).GetMobPortalParameterforAPI
                        ' dt holds the settings for the "PatientApp" key. Only its first row is
                        ' read, so any further rows are ignored.
                        Dim dt As DataTable = (New PortalUserBLL).GetMobAppSettings("PatientApp")

                        ' Only dt1 has its row count checked. An empty dt makes the Rows(0) reads
                        ' below throw, and the Catch turns that into a 500. When dt1 has no rows,
                        ' nothing in this block is filled in. The object then goes out as
                        ' constructed, still with a log entry.
                        If Not IsNothing(dt1) And Not IsNothing(dt) Then
                            If dt1.Rows.Count > 0 Then

                                ' Emergency contacts are fetched before any mapping. A Nothing
                                ' result skips the loop below and leaves emergencyServiceList as
                                ' constructed.
                                Dim response2 As DataTable = (New PortalUserBLL).GetEmergencyContact()
                                ' success is set to True before the mapping starts. If a later
                                ' read throws, the Catch sets it back to False and clears data.
                                appSettingsInfoObj.success = True
                                appSettingsInfoObj.apiVersion = AssemblyInfo.GetVersionNumber()
                                ' Every switch in this block is on only for an exact "Y". The
                                ' comparison is case-sensitive and untrimmed, so "y", "Y " or a
                                ' DBNull (which ToString turns into "") all read as False.
                                If dt.Rows(0).Item("MSC_SIGNUPMRDMANDATORY").ToString = "Y" Then
                                    settingsListObj.signupMRDMandatory = True
                                Else
                                    settingsListObj.signupMRDMandatory = False
                                End If
                                ' DataRow.Item throws an ArgumentException for a column name the
                                ' table does not contain, and the Catch answers with a 500. Each
                                ' column named in this block therefore has to be returned by the
                                ' settings query.
                                settingsListObj.loginType = dt.Rows(0).Item("Msc_applogintype").ToString().Trim()
                                If dt.Rows(0).Item("MSC_PACSENABLED").ToString = "Y" Then
                                    settingsListObj.pacsEnabled = True
                                Else
                                    settingsListObj.pacsEnabled = False
                                End If
                                ' URL texts are trimmed and otherwise passed through unchanged. A
                                ' DBNull column gives an empty string.
                                settingsListObj.hostUrl = dt.Rows(0).Item("msc_hostUrl").ToString().Trim()
                                ' Whatever type the column has, its ToString text is trimmed and
                                ' assigned. For example, a stored 30 is sent as "30", and DBNull
                                ' becomes "".
                                settingsListObj.appointmentDateLimit = dt.Rows(0).Item("MSN_DATELIMIT").ToString().Trim()
                                settingsListObj.paymentHostUrl = dt.Rows(0).Item("MSC_PAYMENTGATEWAYURL").ToString().Trim()
                                settingsListObj.aboutDescription = dt.Rows(0).Item("MSC_DESCRIPTION").ToString().Trim()
                                settingsListObj.pdfPasswordHint = dt.Rows(0).Item("MSC_PASSWORDHINT").ToString().Trim()
                                If dt.Rows(0).Item("MSC_PASSPROTECTED").ToString = "Y" Then
                                    settingsListObj.pdfPasswordProtected = True
                                Else
                                    settingsListObj.pdfPasswordProtected = False
                                End If
                                settingsListObj.investigationResultType = dt.Rows(0).Item("MSC_INVESTIGATIONRESULTTYPE").ToString().Trim()
                                If dt.Rows(0).Item("msc_showbookingid").ToString = "Y" Then
                                    settingsListObj.showBookingId = True
                                Else
                                    settingsListObj.showBookingId = False
                                End If
                                settingsListObj.defaultCountryCode = dt.Rows(0).Item("msc_defaultcountrycode").ToString().Trim()
                                settingsListObj.privacyPolicyLink = dt.Rows(0).Item("MSC_POLICYLINK").ToString().Trim()
                                settingsListObj.hospitalTCLink = dt.Rows(0).Item("MSC_TCLINK").ToString().Trim()
                                settingsListObj.hospitalWebsiteLink = dt.Rows(0).Item("MSC_WEBSITE").ToString().Trim()
                                If dt.Rows(0).Item("MSC_MARKARRIVAL").ToString = "Y" Then
                                    settingsListObj.markArrivalAvailable = True
                                Else
                                    settingsListObj.markArrivalAvailable = False
                                End If

                                ' The update flags are kept in locals rather than on
                                ' settingsListObj. They reach the client through newReleaseInfo
                                ' below.
                                If dt.Rows(0).Item("Msc_appForceUpdatereq").ToString = "Y" Then
                                    forceUpdateAvailable = True
                                Else
                                    forceUpdateAvailable = False
                                End If
                                If dt.Rows(0).Item("MSC_APPTCANCELAVAILABLE").ToString = "Y" Then
                                    settingsListObj.appointmentCancelAvailable = True
                                Else
                                    settingsListObj.appointmentCancelAvailable = False
                                End If
                                If dt.Rows(0).Item("MSC_updateAvailable").ToString = "Y" Then
                                    isUpdateAvailable = True
                                Else
                                    isUpdateAvailable = False
                                End If
                                If dt.Rows(0).Item("MSC_ShowTimewithtoken").ToString = "Y" Then
                                    settingsListObj.showTimeWithTokenBased = True
                                Else
                                    settingsListObj.showTimeWithTokenBased = False
                                End If
                                If dt.Rows(0).Item("MSC_EnableDoctorRating").ToString = "Y" Then
                                    settingsListObj.enableDoctorRating = True
                                Else
                                    settingsListObj.enableDoctorRating = False
                                End If
                                If dt.Rows(0).Item("MSC_EnableBillsScreen").ToString = "Y" Then
                                    settingsListObj.billsScreenEnabled = True
                                Else
                                    settingsListObj.billsScreenEnabled = False
                                End If
                                ' Hint and label texts are trimmed, so spaces around the stored
                                ' text never reach the app. A DBNull column gives an empty string.
                                settingsListObj.appointmentHint = dt.Rows(0).Item("MSC_AppointmentHint").ToString().Trim()
                                settingsListObj.newUserRegHint = dt.Rows(0).Item("MSC_NewuserregHint").ToString().Trim()
                                settingsListObj.loginOptionLabel1 = dt.Rows(0).Item("MSC_LoginScreenLabel1").ToString().Trim()
                                settingsListObj.loginOptionLabel2 = dt.Rows(0).Item("MSC_LoginScreenLabel2").ToString().Trim()
                                settingsListObj.loginOptionLabel3 = dt.Rows(0).Item("MSC_LoginScreenLabel3").ToString().Trim()
                                settingsListObj.newsTabTitle = dt.Rows(0).Item("MSC_NEWSTABTITLE").ToString().Trim()
                                If dt.Rows(0).Item("MSC_APPTCANCELAVAILABLE").ToString = "Y" Then
                                    settingsListObj.appointmentCancelAvailable = True
                                Else
                                    settingsListObj.appointmentCancelAvailable = False
                                End If
                                If dt.Rows(0).Item("MSC_TELECONSULTENABLED").ToString = "Y" Then
                                    settingsListObj.teleConsultEnabled = True
                                Else
                                    settingsListObj.teleConsultEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_CONSULTHISTORYENABLED").ToString = "Y" Then
                                    settingsListObj.consultHistoryEnabled = True
                                Else
                                    settingsListObj.consultHistoryEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_PRESCRIPTIONENABLED").ToString = "Y" Then
                                    settingsListObj.prescriptionHistoryEnabled = True
                                Else
                                    settingsListObj.prescriptionHistoryEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_INVESTIGATIONENABLED").ToString = "Y" Then
                                    settingsListObj.investigationHistoryEnabled = True
                                Else
                                    settingsListObj.investigationHistoryEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_APPOINMENTENABLED").ToString = "Y" Then
                                    settingsListObj.appointmentHistoryEnabled = True
                                Else
                                    settingsListObj.appointmentHistoryEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_IMMUNIZATIONENABLED").ToString = "Y" Then
                                    settingsListObj.immunizationChartEnabled = True
                                Else
                                    settingsListObj.immunizationChartEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_TREATMENTSUMMARYENABLED").ToString = "Y" Then
                                    settingsListObj.treatmentSummaryEnabled = True
                                Else
                                    settingsListObj.treatmentSummaryEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_FEEDBACKFORMENABLED").ToString = "Y" Then
                                    settingsListObj.feedbackFormEnabled = True
                                Else
                                    settingsListObj.feedbackFormEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_DOCUMENTSENABLED").ToString = "Y" Then
                                    settingsListObj.documentsEnabled = True
                                Else
                                    settingsListObj.documentsEnabled = False
                                End If
                                If dt.Rows(0).Item("MSC_MULTIPLEAPPOINMENTENABLED").ToString = "Y" Then
                                    settingsListObj.enablemultipleapp = True
                                Else
                                    settingsListObj.enablemultipleapp = False
                                End If
                                If dt.Rows(0).Item("MSC_ENABLETOKENUMBER").ToString = "Y" Then
                                    settingsListObj.enableTokenNumb = True
                                Else
                                    settingsListObj.enableTokenNumb = False
                                End If
                                If dt.Rows(0).Item("MSC_SIGNUPEMAILMANDATORY").ToString = "Y" Then
                                    settingsListObj.signupEmailmandatory = True
                                Else
                                    settingsListObj.signupEmailmandatory = False
                                End If
                                If dt.Rows(0).Item("MSC_SHOWDISCHARGESUMMARY").ToString = "Y" Then
                                    settingsListObj.showDischargeSummary = True
                                Else
                                    settingsListObj.showDischargeSummary = False
                                End If
                                If dt.Rows(0).Item("MSC_ENABLEDOCTORLEAVELIST").ToString = "Y" Then
                                    settingsListObj.enableDoctorLeavelist = True
                                Else
                                    settingsListObj.enableDoctorLeavelist = False
                                End If
                                settingsListObj.doctorListUrl = dt.Rows(0).Item("MSC_DOCTORLISTURL").ToString().Trim()
                                If dt.Rows(0).Item("MSC_HIDEAPPOINTMENT").ToString = "Y" Then
                                    settingsListObj.hideAppointment = True
                                Else
                                    settingsListObj.hideAppointment = False
                                End If
                                If dt.Rows(0).Item("MSC_HEALTHPACKAGENABLE").ToString = "Y" Then
                                    settingsListObj.enableHealthPackageList = True
                                Else
                                    settingsListObj.enableHealthPackageList = False
                                End If
                                ' Token tracking is passed through as trimmed text. It is not
                                ' turned into a Y/N switch like the flags above.
                                settingsListObj.tokenTracking = dt.Rows(0).Item("MSC_TOKENTRACKING").ToString().Trim()
                                settingsListObj.existingPatientRegHint = dt.Rows(0).Item("MSC_EXISTINGPATREGHINT").ToString().Trim()
                                ' These two values come from configuration, not from the database.
                                settingsListObj.teleConsultUrl = _genFun.GetConfiguration("TeleConsultMobileUrl")
                                settingsListObj.teleConsultProvider = _genFun.GetConfiguration("TeleConsultApp")
                                ' Grace days come from the portal parameter table (dt1), not from
                                ' the app settings row.
                                settingsListObj.appointmentGraceDays = dt1.Rows(0).Item("PSN_APPGRACEDAY").ToString()
                                settingsListObj.emergencyButtonLabel = dt.Rows(0).Item("MSC_EMERGENCYLABEL").ToString().Trim()
                                If (Not IsNothing(response2)) Then
                                    Dim i As Integer
                                    ' With zero contact rows the loop body never runs and the list
                                    ' stays as constructed. The Add below assumes the constructed
                                    ' SettingsList already holds a list object.
                                    For i = 0 To response2.Rows.Count - 1
                                        ' A new object for each row keeps the entries independent.
                                        ' Reusing one object would make every list item refer to
                                        ' the same contact.
                                        emergencyItem = New EmergencyService
                                        ' Concatenating with "" turns a DBNull column into an
                                        ' empty string before Trim is called.
                                        emergencyItem.name = (response2.Rows(i).Item("ecc_desc") & "").Trim()
                                        emergencyItem.iconUrl = (response2.Rows(i).Item("ecc_imgpath") & "").Trim()
                                        ' Numbers are split on commas without trimming, so "111,
                                        ' 222" yields "111" and " 222". An empty or DBNull column
                                        ' yields a list holding one empty string, not an empty
                                        ' list.
                                        Dim channelList() As String = (response2.Rows(i).Item("ecc_phoneno") & "").Split(",")
                                        emergencyItem.phoneNumberList = channelList.ToList
                                        ' Entries are appended in the row order of the contact
                                        ' table, which is the order the app receives them in.
                                        settingsListObj.emergencyServiceList.Add(emergencyItem)
                                    Next
                                End If
                                ' Both flags start as True, but within this branch they are always
                                ' overwritten by the row values above.
                                newVerUpdate.requireForceUpdate = forceUpdateAvailable
                                newVerUpdate.updateAvailable = isUpdateAvailable
                                ' These two values are fixed strings and are not read from the
                                ' settings row.
                                newVerUpdate.newVersionCode = "1"
                                newVerUpdate.minOsVersionRequired = "16"
                                ' The release info is nested inside the settings, so clients read
                                ' the update flags from data.newReleaseInfo, not from the
                                ' top-level envelope.
                                settingsListObj.newReleaseInfo = newVerUpdate
                                ' message is emptied on this success path. The failure paths do
                                ' not set it, so there it keeps its constructed value.
                                appSettingsInfoObj.message = ""
                                appSettingsInfoObj.data = settingsListObj

                                ' The booking type is read after data is assigned. data refers to
                                ' settingsListObj, so writing through data fills the same object
                                ' that is returned.
                                Dim bookingType As DataTable = (New PortalUserBLL).GetBookingType
                                If Not IsNothing(bookingType) Then
                                    If bookingType.Rows.Count > 0 Then
                                        ' Assigning the column to a String throws on DBNull, and
                                        ' the Catch turns that into a 500. "T" maps to timeBased,
                                        ' "Y" maps to tokenBased, and any other code maps to an
                                        ' empty string. With no table or no rows, the field keeps
                                        ' its constructed value.
                                        Dim bookType As String = bookingType.Rows(0).Item("opc_token_chk")
                                        ' The comparisons are exact and case-sensitive, so "t" or
                                        ' "y" falls through to the empty-string branch.
                                        If bookType = "T" Then
                                            appSettingsInfoObj.data.appointmentBookingType = "timeBased"
                                        ElseIf bookType = "Y" Then
                                            appSettingsInfoObj.data.appointmentBookingType = "tokenBased"
                                        Else
                                            appSettingsInfoObj.data.appointmentBookingType = ""
                                        End If
                                    End If
                                End If
                                ' Once cleared, errorinfo is Nothing, and setting its code after
                                ' this point would raise a NullReferenceException.
                                appSettingsInfoObj.errorinfo = Nothing
                            End If
                        Else
                            ' Reached when either table is Nothing. Unlike an authentication
                            ' failure, this response still goes through the transaction log below
                            ' before it is returned.
                            appSettingsInfoObj.errorinfo.code = 500
                            appSettingsInfoObj.errorinfo.message = "Internal Server Error"
                            appSettingsInfoObj.apiVersion = AssemblyInfo.GetVersionNumber()
                            appSettingsInfoObj.success = False
                            appSettingsInfoObj.data = Nothing
                        End If
                        ' A call is logged only after the token has verified, on both the success
                        ' path and the 500 path. Requests that fail authentication leave no
                        ' transaction log entry.
                        Dim mobTrans As MobappTransactionLog = New MobappTransactionLog()
                        ' APINAME and DESCRIPTION are fixed labels that identify this endpoint in
                        ' the log. The route is stored as plain text.
                        mobTrans.APINAME = "GetAppSettings"
                        mobTrans.DESCRIPTION = "/v1/auth/app_settings"
                        ' The headers are logged with the values that carry secrets masked by
                        ' SerializeHeadersForLog.
                        Dim headerData As String = SerializeHeadersForLog(headerRequest.Headers)
                        mobTrans.headerData = headerData
                        ' The log write runs inside the Try before the Return. If it throws, the
                        ' Catch replaces the finished response with a 500 and sets data to
                        ' Nothing.
                        MobileapptransactioLog(mobTrans)

                        Return appSettingsInfoObj
                    Else
                        ' This path falls through to the Return after the If block without a log
                        ' entry.
                        appSettingsInfoObj.errorinfo.code = 101
                        appSettingsInfoObj.errorinfo.message = "Authentication Failed"
                        appSettingsInfoObj.apiVersion = AssemblyInfo.GetVersionNumber()
                        appSettingsInfoObj.success = False
                        appSettingsInfoObj.data = Nothing
                    End If
                End If
                ' Only the rejected-token branch reaches this line, and it returns the 101
                ' response filled in just above.
                Return appSettingsInfoObj
            Catch ex As Exception
                ' HttpContext.Current is available here because the class requires ASP.NET
                ' compatibility mode. Hosting without that mode stops the service from activating.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' The success path has already set errorinfo to Nothing, so an exception after
                ' that point needs a new errorinfo before a code can be written. It is taken from
                ' a newly constructed AppSettingsInfo. Example: if the log write fails after a
                ' full mapping, errorinfo is restored and then set to code 500.
                If appSettingsInfoObj.errorinfo Is Nothing Then appSettingsInfoObj.errorinfo = New AppSettingsInfo().errorinfo
                appSettingsInfoObj.errorinfo.code = 500
                appSettingsInfoObj.errorinfo.message = "Internal Server Error"
                appSettingsInfoObj.apiVersion = AssemblyInfo.GetVersionNumber()
                appSettingsInfoObj.success = False
                ' Clearing data discards any settings filled in before the exception, so the
                ' client never receives a partly mapped object.
                appSettingsInfoObj.data = Nothing
            End Try
            ' Reached after the Catch has run.
            Return appSettingsInfoObj
        End Function
        ''' <summary>
        ''' Returns the salutation codes used at sign-up, in the same envelope shape as
        ''' GetAppSettings and behind the same app-token gate (101 for a blank or unverified token).
        ''' A verified call maps each salutation row into an entry with code, description, alias and
        ''' gender, writes a transaction log entry and returns. An empty table is reported as a
        ''' success with data set to Nothing, and an exception gives a 500.
        ''' </summary>
        Public Function GetSalutationList() As Salutation Implements IPatientAPI.GetSalutationList
            Dim salutationInfoResponse As Salutation = New Salutation
            Dim error404 As Boolean = Nothing
            Try
                ' Kept for the transaction log at the end, as in GetAppSettings.
                Dim headerRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim httpHeader As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                If IsNothing(httpHeader) Then httpHeader = ""
                If httpHeader.Trim.Length <= 0 Then
                    ' Missing, empty or whitespace-only tokens end here with code 101, before any
                    ' database call and without a log entry.
                    salutationInfoResponse.errorinfo.code = 101
                    salutationInfoResponse.errorinfo.message = "Authentication Failed"
                    salutationInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    salutationInfoResponse.success = False
                    salutationInfoResponse.data = Nothing
                    Return salutationInfoResponse
                ElseIf httpHeader.Trim.Length >= 0 Then
                    ' As in GetAppSettings, the untrimmed header value is what gets verified.
                    Dim result As Boolean = (New PortalUserBLL).VerifyAppToken(httpHeader, "AppToken")
                    If (result = True) Then
                        Dim salutationRespInfo As DataTable = (New PortalUserBLL).GetSalutationForAPI()
                        ' A Nothing table throws on Rows here, and the Catch turns that into a
                        ' 500.
                        If salutationRespInfo.Rows.Count > 0 Then
                            ' The collected list is later written into the response's existing
                            ' data object. A Salutation constructed without one would throw there
                            ' and end in the Catch with a 500.
                            salutationInfoResponse.success = True
                            salutationInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            salutationInfoResponse.message = ""
                            ' saObj only gathers the rows. Its list is then copied onto the
                            ' response.
                            Dim saObj As SalutationData = New SalutationData()
                            Dim saList As SalutationList
                            Dim salausd As Integer
                            ' Rows are walked in table order, so the client receives the codes in
                            ' the order the query returns them.
                            For salausd = 0 To salutationRespInfo.Rows.Count - 1 Step 1
                                saList = New SalutationList
                                ' Concatenating "" converts a DBNull column to an empty string
                                ' before Trim, so a missing value becomes "" instead of throwing.
                                saList.saCode = (salutationRespInfo.Rows(salausd).Item("sa_code") & "").Trim()
                                saList.description = (salutationRespInfo.Rows(salausd).Item("sac_desc") & "").Trim()
                                saList.saAlias = (salutationRespInfo.Rows(salausd).Item("sac_alias") & "").Trim()
                                ' The sex column is passed through as its trimmed text and is not
                                ' mapped to any other value.
                                saList.gender = (salutationRespInfo.Rows(salausd).Item("sac_sex") & "").Trim()
                                saObj.saCodeList.Add(saList)
                            Next
                            ' Only the collected list is carried over. saObj itself is not
                            ' returned.
                            salutationInfoResponse.data.saCodeList = saObj.saCodeList
                            ' errorinfo is cleared on success, so if a later step such as the log
                            ' write throws, the Catch has to rebuild it.
                            salutationInfoResponse.errorinfo = Nothing
                        ElseIf salutationRespInfo.Rows.Count = 0 Then
                            salutationInfoResponse.errorinfo = Nothing
                            salutationInfoResponse.message = ""
                            salutationInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            salutationInfoResponse.success = True
                            salutationInfoResponse.data = Nothing
                        End If
                        ' As in GetAppSettings, only token-verified calls reach this log entry.
                        Dim mobTrans As MobappTransactionLog = New MobappTransactionLog()
                        ' Fixed labels that identify this endpoint in the transaction log.
                        mobTrans.APINAME = "GetSalutationList"
                        mobTrans.DESCRIPTION = "/v1/user/signup_info"
                        Dim headerData As String = SerializeHeadersForLog(headerRequest.Headers)
                        mobTrans.headerData = headerData
                        ' As in GetAppSettings, a failure in the log write sends the request to
                        ' the Catch, which replaces the response with a 500.
                        MobileapptransactioLog(mobTrans)
                        Return salutationInfoResponse
                    Else
                        ' This path is not logged and falls through to the Return after the Try.
                        salutationInfoResponse.errorinfo.code = 101
                        salutationInfoResponse.errorinfo.message = "Authentication Failed"
                        salutationInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        salutationInfoResponse.success = False
                        salutationInfoResponse.data = Nothing
                    End If
                End If
            Catch ex As Exception
                ' The log line holds the method name, the exception message, the request URL and
                ' the exception source. The stack trace is not written.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' Mirrors GetAppSettings: errorinfo is rebuilt from a new Salutation when the
                ' success path has already cleared it.
                If salutationInfoResponse.errorinfo Is Nothing Then salutationInfoResponse.errorinfo = New Salutation().errorinfo
                salutationInfoResponse.errorinfo.code = 500
                salutationInfoResponse.errorinfo.message = "Internal Server Error"
                salutationInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                salutationInfoResponse.success = False
                salutationInfoResponse.data = Nothing
            End Try
            ' Reached by the rejected-token path and after the Catch.
            Return salutationInfoResponse
        End Function
        ''' <summary>
        ''' Reports whether a user name is free. After the same app-token gate, it asks the business
        ''' layer for a matching table. Nothing means the name is free, and the method returns
        ''' success with the name and available set to True. Any returned table gives code 103 with
        ''' data set to Nothing. Both outcomes are logged. Token failures return 101 without
        ''' logging, and exceptions return 500.
        ''' </summary>
        Public Function CheckUserNameAvailability(userName As String) As UserNameAvailability Implements IPatientAPI.CheckUserNameAvailability
            ' Starts as "" so the variable holds a string before the header read replaces it.
            Dim appToken As String = ""
            Dim error404 As Boolean = Nothing
            Dim localVal As Boolean = Nothing
            Dim response As UserNameAvailability = New UserNameAvailability()
            Dim usernameAvail As UserNameAvailabilityInfo = New UserNameAvailabilityInfo()
            Try
                Dim headerRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' An absent header gives Nothing, which the next line turns into "", so missing
                ' and blank tokens both end with 101.
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                If IsNothing(appToken) Then appToken = ""
                ' Same blank-token rejection as the other methods, with no database call and no
                ' log entry.
                If appToken.Trim.Length <= 0 Then
                    response.errorinfo.code = 101
                    response.errorinfo.message = "Authentication Failed"
                    response.apiVersion = AssemblyInfo.GetVersionNumber()
                    response.success = False
                    response.data = Nothing
                    Return response
                ElseIf appToken.Trim.Length >= 0 Then
                    ' The name lookup runs only after this check succeeds.
                    Dim result As Boolean = (New PortalUserBLL).VerifyAppToken(appToken, "AppToken")
                    If (result = True) Then
                        ' Only a Nothing result counts as free. Any returned table, even one with
                        ' zero rows, is reported as taken with code 103. The name is passed on
                        ' untrimmed.
                        Dim respTable As DataTable = New PortalUserBLL().CheckUserNameAvailability(userName)
                        If (Not IsNothing(respTable)) Then
                            ' success is not set on this path, so it keeps whatever value the
                            ' response was constructed with.
                            response.errorinfo.code = 103
                            response.errorinfo.message = "User name already exists!"
                            ' apiVersion is set on the taken path too, though success is left
                            ' untouched.
                            response.apiVersion = AssemblyInfo.GetVersionNumber()
                            response.data = Nothing
                        Else
                            ' success is set to True on the free path.
                            response.success = True
                            response.apiVersion = AssemblyInfo.GetVersionNumber()
                            ' The name is echoed back exactly as received, spaces included, so the
                            ' client can match the answer to its own request.
                            usernameAvail.userName = userName
                            usernameAvail.available = True
                            response.data = usernameAvail
                            ' errorinfo is cleared only on the free path. The taken path keeps it
                            ' to carry code 103.
                            response.errorinfo = Nothing
                        End If
                        ' Both outcomes, taken and free, are logged. A name that is taken still
                        ' returns normally rather than through the Catch.
                        Dim mobTrans As MobappTransactionLog = New MobappTransactionLog()
                        mobTrans.APINAME = "CheckUserNameAvailability"
                        mobTrans.DESCRIPTION = "/v1/user/check_user_name"
                        Dim headerData As String = SerializeHeadersForLog(headerRequest.Headers)
                        mobTrans.headerData = headerData
                        ' As in the other methods, a throw from the log write ends in the Catch
                        ' with code 500, even after a result has been chosen.
                        MobileapptransactioLog(mobTrans)
                        Return response
                    Else
                        ' This path is not logged and falls through to the Return after the Try.
                        response.errorinfo.code = 101
                        response.errorinfo.message = "Authentication Failed"
                        response.apiVersion = AssemblyInfo.GetVersionNumber()
                        response.success = False
                        response.data = Nothing
                    End If
                End If
            Catch ex As Exception
                ' Writes the same fields to the log file as the other Catch blocks: method name,
                ' message, request URL and source.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' Rebuilt from a new UserNameAvailability when the free path has already cleared
                ' errorinfo.
                If response.errorinfo Is Nothing Then response.errorinfo = New UserNameAvailability().errorinfo
                response.errorinfo.code = 500
                response.errorinfo.message = "Internal Server Error"
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
            End Try
            ' Reached by the rejected-token path and after the Catch.
            Return response
        End Function

    End Class

End Namespace
