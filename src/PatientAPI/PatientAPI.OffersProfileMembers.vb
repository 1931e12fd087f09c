' Serves three WCF HTTP endpoints of the patient API: listing offers, updating a profile, and
' adding or removing a family member. Each one fills a response object with success, message,
' apiVersion, errorinfo and data. Every method reads app-token, userid and usertoken from the
' incoming HTTP headers and checks them through PortalUserBLL in a fixed order before touching any
' data: first the app token, then the user token, then the userid and usertoken pair. Error codes
' follow one scheme: 101 for authentication, 102 for a bad or refused request, 107 for a failed
' profile write and 500 for any exception. In the offers and profile endpoints, each request that
' gets past the blank app-token check without an exception is recorded by MobileapptransactioLog,
' with its headers as JSON and the two token values masked as "***"; the member endpoint records
' only add_member requests that pass field validation.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json


Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

#Region "Offers"
        ''' <summary>
        ''' Returns the offers list to a caller whose three header values all verify. Data flows
        ''' from the DataTable returned by GetOffersForMobapi, row by row, into GetOffersdata items
        ''' appended to getoffers.data.offers. A missing or empty table still counts as success,
        ''' while any failed check answers 101 with data set to Nothing.
        ''' </summary>
        Public Function GetOffersForApi() As Offers Implements IPatientAPI.GetOffersForApi
            Dim getoffers = New Offers
            Dim getoffersdatain = New OffersData()
            Dim validatestatus As Boolean = False
            Dim offerItem As GetOffersdata
            Dim dtgetOffersForApi As DataTable
            Dim validusertoken As Boolean
            Dim count As Integer = 0
            Try
                ' The WCF message properties hold the raw HTTP request under "httpRequest". Its
                ' Headers collection is read here and again at the end for the transaction log, so
                ' this lookup has to succeed before anything else runs.
                Dim incomingrequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                ' A missing header comes back as Nothing. Only app-token is defaulted to "" below,
                ' so userid and usertoken go to PortalUserBLL as Nothing when they are absent.
                Dim serverapptoken As String = incomingrequest.Headers("app-token")
                Dim userid As String = incomingrequest.Headers("userid")
                Dim usertoken As String = incomingrequest.Headers("usertoken")
                ' Turning a missing app-token into "" lets the Trim on the next check run without
                ' a null reference.
                If IsNothing(serverapptoken) Then
                    serverapptoken = ""
                End If
                ' A blank or whitespace-only app-token, such as "   ", answers 101 at once, before
                ' any PortalUserBLL call and without a transaction log entry.
                If (serverapptoken.Trim().Length <= 0) Then
                    getoffers.errorinfo.code = 101
                    getoffers.errorinfo.message = "authentication failed"
                    ' apiVersion is filled from AssemblyInfo.GetVersionNumber on every response
                    ' path, whether it succeeds or fails.
                    getoffers.apiVersion = AssemblyInfo.GetVersionNumber()

                    getoffers.success = False
                    getoffers.data = Nothing
                    Return getoffers
                End If


                If serverapptoken.Trim().Length >= 0 Then

                    ' The app token must verify first. Only then is usertoken checked with the
                    ' same method under the "UserToken" kind, and only then is the userid and
                    ' usertoken pair looked up. A failure at each step lands in its own Else with
                    ' the same 101 response.
                    validatestatus = New PortalUserBLL().VerifyAppToken(serverapptoken, "AppToken")
                    If (validatestatus) Then
                        validusertoken = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If (validusertoken) Then
                            ' VerifyUserId returns a table, and at least one row is what ties the
                            ' userid to the token; zero rows is answered as failed authentication.
                            dtgetOffersForApi = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dtgetOffersForApi.Rows.Count > 0 Then

                                Dim fees = New ApplicableFees
                                Dim appointmentLogic = New AppointmentBLL()
                                Dim _hospitalsettings = New HospitalSettingsDto()
                                Dim settings = New SettingsBLL()
                                ' A Nothing table and a table with no rows are both answered as
                                ' success, not as errors.
                                Dim dtoffers = New PortalUserBLL().GetOffersForMobapi()
                                If Not (IsNothing(dtoffers)) Then
                                    If (dtoffers.Rows.Count > 0) Then
                                        getoffers.success = True
                                        getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                                        getoffers.message = ""
                                        ' Items are appended in the table's row order, so the
                                        ' response keeps whatever order GetOffersForMobapi
                                        ' returns.
                                        For i As Integer = 0 To dtoffers.Rows.Count - 1
                                            offerItem = New GetOffersdata()
                                            ' Appending "" turns a DBNull column into an empty
                                            ' string before Trim, so a null column yields ""
                                            ' instead of an exception; " Summer sale " comes out
                                            ' as "Summer sale".
                                            offerItem.id = (dtoffers.Rows(i)("OFC_CODE") & "").Trim()
                                            offerItem.title = (dtoffers.Rows(i)("OFC_TITLE") & "").Trim()
                                            offerItem.description = (dtoffers.Rows(i)("OFC_DESCRIPTION") & "").Trim()
                                            offerItem.imageThumbUrl = (dtoffers.Rows(i)("OFC_THUMPURL") & "").Trim()
                                            offerItem.imageUrl = (dtoffers.Rows(i)("OFC_IMAGEURL") & "").Trim()
                                            getoffers.data.offers.Add(offerItem)
                                        Next
                                        ' Clearing errorinfo on success means a successful
                                        ' response carries no error object at all.
                                        getoffers.errorinfo = Nothing
                                    Else
                                        getoffers.errorinfo = Nothing
                                        getoffers.message = ""
                                        getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                                        getoffers.success = True
                                        ' The list is taken from a fresh OffersData, so the caller
                                        ' sees success with that new list instead of data set to
                                        ' Nothing.
                                        getoffers.data.offers = getoffersdatain.offers

                                    End If
                                Else
                                    getoffers.errorinfo = Nothing
                                    getoffers.message = ""
                                    getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                                    getoffers.success = True
                                    ' Same answer as an empty table when GetOffersForMobapi
                                    ' returns Nothing.
                                    getoffers.data.offers = getoffersdatain.offers
                                End If
                            Else
                                ' Reached when the user token verified but no row matched the
                                ' userid and usertoken pair.
                                getoffers.errorinfo.code = 101
                                getoffers.errorinfo.message = "authentication failed"
                                getoffers.message = ""
                                getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                                getoffers.success = False
                                getoffers.data = Nothing
                            End If
                        Else
                            ' Reached when the app token passed but the user token did not.
                            getoffers.errorinfo.code = 101
                            getoffers.errorinfo.message = "authentication failed"
                            getoffers.message = ""
                            getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                            getoffers.success = False
                            getoffers.data = Nothing
                        End If
                    Else
                        ' Reached when the app token itself failed VerifyAppToken.
                        getoffers.errorinfo.code = 101
                        getoffers.errorinfo.message = "authentication failed"
                        getoffers.message = ""
                        getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                        getoffers.success = False
                        getoffers.data = Nothing
                    End If
                End If


                ' The log entry is written after the response is built, on every path that reached
                ' this point, whether authentication succeeded or not; an exception above skips
                ' it.
                Dim mobapplogsdta = New MobappTransactionLog
                mobapplogsdta.APINAME = "GetOffersForApi"
                mobapplogsdta.DESCRIPTION = "/v1/booking/offers"
                Dim header As String
                Dim headerDictionary As New Dictionary(Of String, String)()
                ' Each header is copied by name. The values of app-token and usertoken, matched
                ' regardless of case, are replaced by "***". Other headers, userid included, are
                ' logged as sent.
                For Each key As String In incomingrequest.Headers.AllKeys
                    headerDictionary.Add(key, If(key.Equals("app-token", StringComparison.OrdinalIgnoreCase) OrElse key.Equals("usertoken", StringComparison.OrdinalIgnoreCase), "***", incomingrequest.Headers(key)))
                Next
                ' The header map is stored as one JSON object string, for example
                ' {"userid":"42","app-token":"***"}.
                header = Newtonsoft.Json.JsonConvert.SerializeObject(headerDictionary)
                mobapplogsdta.headerData = header
                MobileapptransactioLog(mobapplogsdta)
                Return getoffers
            Catch ex As Exception

                ' The failure is written to the log file with the method name, exception message,
                ' request URL and exception source before the 500 response is built.
                _genFun.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' A success path may already have set errorinfo to Nothing before the exception
                ' was raised, so it is replaced from a fresh Offers before the 500 code is written
                ' into it.
                If getoffers.errorinfo Is Nothing Then getoffers.errorinfo = New Offers().errorinfo
                getoffers.errorinfo.code = 500
                getoffers.errorinfo.message = "internal server error"
                getoffers.message = ""
                getoffers.apiVersion = AssemblyInfo.GetVersionNumber()
                getoffers.success = False
                getoffers.data = Nothing
                Return getoffers

            End Try
        End Function
#End Region

#Region "Update profile"

        ''' <summary>
        ''' Updates a profile through UpdateUsersForMobapi, keyed by the userid header and the
        ''' memberId from the body. After the three-step authentication, six fields must be
        ''' non-blank and type must be BASIC. address2 to address4 and pinCode are passed through
        ''' unchecked. The write result decides between a success message and error 107.
        ''' </summary>
        Public Function UpdateUsersForApi(ByVal UserRequest As UpdateUserRequest) As UpdateUsers Implements IPatientAPI.UpdateUsersForApi
            Dim getUsers = New UpdateUsers
            Dim getUsersdatain = New OffersData()
            Dim validatestatus As Boolean = False
            Dim dtgetusers As DataTable
            Dim validusertoken As Boolean
            Dim count As Integer = 0
            Try
                Dim incomingrequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                Dim serverapptoken As String = incomingrequest.Headers("app-token")
                Dim userid As String = incomingrequest.Headers("userid")
                Dim usertoken As String = incomingrequest.Headers("usertoken")
                If IsNothing(serverapptoken) Then
                    serverapptoken = ""
                End If

                ' As in the offers endpoint, a blank app-token answers 101 immediately and is not
                ' logged. This response leaves message and the rest of the object as constructed.
                If serverapptoken.Trim().Length <= 0 Then
                    getUsers.errorinfo.code = 101
                    getUsers.errorinfo.message = "authentication failed"
                    getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                    getUsers.success = False
                    Return getUsers
                End If

                If serverapptoken.Trim().Length >= 0 Then

                    validatestatus = New PortalUserBLL().VerifyAppToken(serverapptoken, "AppToken")
                    If (validatestatus) Then
                        validusertoken = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If (validusertoken) Then
                            ' Zero rows for the userid and usertoken pair is answered as 101 in
                            ' the Else below.
                            dtgetusers = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dtgetusers.Rows.Count > 0 Then
                                ' Each of the six required fields adds one to count only when it
                                ' is neither Nothing nor blank after Trim; the empty branches
                                ' leave count as it is.
                                If UserRequest.name Is Nothing Then
                                ElseIf UserRequest.name.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If

                                If UserRequest.memberId Is Nothing Then
                                ElseIf UserRequest.memberId.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If
                                If UserRequest.gender Is Nothing Then
                                ElseIf UserRequest.gender.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If

                                If UserRequest.address1 Is Nothing Then
                                ElseIf UserRequest.address1.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If

                                If UserRequest.saCode Is Nothing Then
                                ElseIf UserRequest.saCode.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If
                                If UserRequest.type Is Nothing Then
                                ElseIf UserRequest.type.Trim().Length = 0 Then
                                Else
                                    count += 1
                                End If
                                ' All six must be present. With name, memberId, gender, address1
                                ' and saCode filled but type blank, count is 5 and the request is
                                ' answered 102.
                                If count = 6 Then

                                    ' ToUpper lets "basic" and "Basic" match as well. Any other
                                    ' type answers 102 even with every field filled.
                                    If UserRequest.type.ToUpper() = "BASIC" Then
                                        ' Only the six counted fields are known to be non-blank
                                        ' here. address2, address3, address4 and pinCode may be
                                        ' Nothing or empty and go to UpdateUsersForMobapi as
                                        ' received.
                                        Dim updateprofile = New PortalUserBLL().UpdateUsersForMobapi(userid, UserRequest.memberId, UserRequest.name, UserRequest.gender, UserRequest.address1, UserRequest.address2, UserRequest.address3, UserRequest.address4, UserRequest.pinCode, UserRequest.saCode)

                                        ' True gives the success message and clears errorinfo.
                                        ' False answers code 107 with a message saying the profile
                                        ' was not updated.
                                        If updateprofile = True Then

                                            getUsers.errorinfo = Nothing
                                            getUsers.message = "Profile updated successfully!"
                                            getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                                            getUsers.success = True
                                        Else
                                            getUsers.errorinfo.message = "Profile not updated successfully!"
                                            getUsers.errorinfo.code = 107
                                            getUsers.message = Nothing
                                            getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                                            getUsers.success = False
                                        End If

                                    Else
                                        ' All six fields were present, but type was not BASIC.
                                        getUsers.errorinfo.code = 102
                                        getUsers.errorinfo.message = "Invalid Request"
                                        getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                                        getUsers.success = False
                                        getUsers.message = Nothing
                                    End If

                                Else
                                    ' Fewer than six required fields were present.
                                    getUsers.errorinfo.code = 102
                                    getUsers.errorinfo.message = "Invalid Request"
                                    getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                                    getUsers.success = False
                                    getUsers.message = Nothing
                                End If

                            Else
                                getUsers.errorinfo.code = 101
                                getUsers.errorinfo.message = "authentication failed"
                                getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                                getUsers.success = False
                                getUsers.message = Nothing
                            End If
                        Else
                            getUsers.errorinfo.code = 101
                            getUsers.errorinfo.message = "authentication failed"
                            getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                            getUsers.success = False
                            getUsers.message = Nothing
                        End If
                    Else
                        getUsers.errorinfo.code = 101
                        getUsers.errorinfo.message = "authentication failed"
                        getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                        getUsers.success = False
                        getUsers.message = Nothing
                    End If
                End If
                ' Logged on every path past the blank app-token check, including authentication
                ' failures and invalid requests; an exception skips it.
                Dim mobapplogsdta = New MobappTransactionLog
                mobapplogsdta.APINAME = "UpdateUsersForApi"
                mobapplogsdta.DESCRIPTION = "/v1/user/update_profile"
                Dim header As String
                Dim headerDictionary As New Dictionary(Of String, String)()
                For Each key As String In incomingrequest.Headers.AllKeys
                    headerDictionary.Add(key, If(key.Equals("app-token", StringComparison.OrdinalIgnoreCase) OrElse key.Equals("usertoken", StringComparison.OrdinalIgnoreCase), "***", incomingrequest.Headers(key)))
                Next
                header = Newtonsoft.Json.JsonConvert.SerializeObject(headerDictionary)
                mobapplogsdta.headerData = header
                MobileapptransactioLog(mobapplogsdta)
                Return getUsers
            Catch ex As Exception

                _genFun.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo is Nothing after a successful update, so if the exception came after
                ' that point, a fresh one is taken from a new UpdateUsers.
                If getUsers.errorinfo Is Nothing Then getUsers.errorinfo = New UpdateUsers().errorinfo
                getUsers.errorinfo.code = 500
                getUsers.errorinfo.message = "internal server error"
                getUsers.apiVersion = AssemblyInfo.GetVersionNumber()
                getUsers.success = False
                Return getUsers
            End Try
        End Function
#End Region


#Region "AddRemoveUser"


        ''' <summary>
        ''' Adds or removes a member for the user in the userid header, choosing by the action
        ''' field. add_member requires eight fields, logs the request, normalises the patient
        ''' number, asks CheckMemeberExists for a conflict code and then hands the request to one of
        ''' two add methods whose result is returned as is. remove_member deletes the given memberId
        ''' unless it is empty or "1". Any other action, or a userid and usertoken pair with no
        ''' matching row, answers 102.
        ''' </summary>
        Public Function AddRemoveUserForApi(ByVal addRemoveRequest As AddRemoveRequest) As AddRemoveUser Implements IPatientAPI.AddRemoveUserForApi
            Dim addRemoveResult As New AddRemoveUser()
            Dim getUsersdatain = New OffersData()
            Dim validatestatus As Boolean = False
            Dim dtgetusers As DataTable
            Dim validusertoken As Boolean
            Dim count As Integer = 0
            Try
                Dim incomingrequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                Dim serverapptoken As String = incomingrequest.Headers("app-token")
                Dim userid As String = incomingrequest.Headers("userid")
                Dim usertoken As String = incomingrequest.Headers("usertoken")
                If IsNothing(serverapptoken) Then
                    serverapptoken = ""
                End If

                ' A blank app-token answers 101 straight away, before any PortalUserBLL call and
                ' without a log entry.
                If serverapptoken.Trim().Length <= 0 Then
                    addRemoveResult.errorinfo.code = 101
                    addRemoveResult.errorinfo.message = "authentication failed"
                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                    addRemoveResult.success = False
                    Return addRemoveResult
                End If

                If serverapptoken.Trim().Length >= 0 Then

                    validatestatus = New PortalUserBLL().VerifyAppToken(serverapptoken, "AppToken")
                    If (validatestatus) Then
                        validusertoken = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If (validusertoken) Then
                            dtgetusers = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            ' Unlike the other two endpoints, no matching row here answers 102
                            ' "Invalid request!" rather than 101; see the Else below.
                            If dtgetusers.Rows.Count > 0 Then
                                ' action selects the branch. A value other than add_member or
                                ' remove_member, Nothing included, falls to the final Else with
                                ' 102.
                                If addRemoveRequest.action = "add_member" Then


                                    ' Each field adds one to count only when it is neither Nothing
                                    ' nor blank after Trim. action always scores here, because it
                                    ' already equalled add_member.
                                    If addRemoveRequest.name Is Nothing Then
                                    ElseIf addRemoveRequest.name.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If

                                    If addRemoveRequest.gender Is Nothing Then
                                    ElseIf addRemoveRequest.gender.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If
                                    If addRemoveRequest.action Is Nothing Then
                                    ElseIf addRemoveRequest.action.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If

                                    If addRemoveRequest.address1 Is Nothing Then
                                    ElseIf addRemoveRequest.address1.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If

                                    If addRemoveRequest.email Is Nothing Then
                                    ElseIf addRemoveRequest.email.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If
                                    If addRemoveRequest.mobNo Is Nothing Then
                                    ElseIf addRemoveRequest.mobNo.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If
                                    If addRemoveRequest.saCode Is Nothing Then
                                    ElseIf addRemoveRequest.saCode.Trim().Length = 0 Then
                                    Else
                                        count += 1
                                    End If
                                    ' dateOfBirth is checked only for Nothing, so an empty or
                                    ' blank date of birth still counts toward the eight.
                                    If addRemoveRequest.dateOfBirth Is Nothing Then
                                    Else
                                        count += 1
                                    End If
                                    ' A count below 8 answers 102 as an invalid request.
                                    If count = 8 Then
                                        ' Only add_member requests that pass the eight-field check
                                        ' are written to the transaction log. This happens before
                                        ' the existence check, so a request later refused as a
                                        ' duplicate is still logged.
                                        Dim mobapplogsdta = New MobappTransactionLog
                                        mobapplogsdta.APINAME = "AddRemoveUserForApi"
                                        mobapplogsdta.DESCRIPTION = "/v1/user/add_member"
                                        Dim header As String
                                        Dim headerDictionary As New Dictionary(Of String, String)()
                                        For Each key As String In incomingrequest.Headers.AllKeys
                                            headerDictionary.Add(key, If(key.Equals("app-token", StringComparison.OrdinalIgnoreCase) OrElse key.Equals("usertoken", StringComparison.OrdinalIgnoreCase), "***", incomingrequest.Headers(key)))
                                        Next
                                        header = Newtonsoft.Json.JsonConvert.SerializeObject(headerDictionary)
                                        mobapplogsdta.headerData = header
                                        MobileapptransactioLog(mobapplogsdta)
                                        ' A Nothing MRDNumber skips the conversion and later takes
                                        ' the AddMemberWithoutMRD path. A number of exactly 10 characters
                                        ' is kept as sent. Any other non-blank length goes through
                                        ' PatientNoConvert, and & "" turns a Nothing result into
                                        ' "". A whitespace-only number is left unchanged.
                                        If addRemoveRequest.MRDNumber IsNot Nothing AndAlso (addRemoveRequest.MRDNumber.Trim().Length <> 10 And addRemoveRequest.MRDNumber.Trim().Length > 0) Then
                                            addRemoveRequest.MRDNumber = New PortalUserBLL().PatientNoConvert(addRemoveRequest.MRDNumber) & ""
                                        End If
                                        ' CheckMemeberExists returns an Object. A String result is
                                        ' read below as follows: "1" means the email is taken, "2"
                                        ' the mobile number is taken, "3" and "4" mean patient
                                        ' number mismatches, and "0" means no conflict.
                                        Dim IsUserExisting As Object = New PortalUserBLL().CheckMemeberExists(userid, addRemoveRequest.mobNo, addRemoveRequest.email, addRemoveRequest.dateOfBirth, addRemoveRequest.MRDNumber)

                                        ' A Boolean result, an empty string, or a code outside "0"
                                        ' to "4" skips every branch below, so the method reaches
                                        ' the final Return with addRemoveResult still as it was
                                        ' constructed.
                                        If Not (TypeOf (IsUserExisting) Is Boolean) Then
                                            If (IsUserExisting.ToString().Length > 0) Then
                                                ' IsUserExisting is typed Object, so these
                                                ' comparisons with string literals are resolved at
                                                ' run time by late binding.
                                                If (IsUserExisting = "1") Then
                                                    ' Each conflict code answers 102 with its own
                                                    ' message and data set to Nothing, and returns
                                                    ' before any add call.
                                                    addRemoveResult.errorinfo.message = "Email Id Exists."
                                                    addRemoveResult.errorinfo.code = 102
                                                    addRemoveResult.message = Nothing
                                                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    addRemoveResult.success = False
                                                    addRemoveResult.data = Nothing


                                                    Return addRemoveResult
                                                ElseIf (IsUserExisting = "2") Then
                                                    addRemoveResult.errorinfo.message = "Mobile Number Exists."
                                                    addRemoveResult.errorinfo.code = 102
                                                    addRemoveResult.message = Nothing
                                                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    addRemoveResult.success = False
                                                    addRemoveResult.data = Nothing


                                                    Return addRemoveResult
                                                ElseIf (IsUserExisting = "3") Then
                                                    addRemoveResult.errorinfo.message = "Patient number mismatches with DateOfBirth."
                                                    addRemoveResult.errorinfo.code = 102
                                                    addRemoveResult.message = Nothing
                                                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    addRemoveResult.success = False
                                                    addRemoveResult.data = Nothing


                                                    Return addRemoveResult
                                                ElseIf (IsUserExisting = "4") Then
                                                    addRemoveResult.errorinfo.message = "Patient number mismatches with Mobile Number."
                                                    addRemoveResult.errorinfo.code = 102
                                                    addRemoveResult.message = Nothing
                                                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    addRemoveResult.success = False
                                                    addRemoveResult.data = Nothing


                                                    Return addRemoveResult
                                                ElseIf (IsUserExisting = "0") Then


                                                    ' VB string comparison treats Nothing as equal to
                                                    ' "", so an empty result from PatientNoConvert also
                                                    ' lands in the Else. A non-empty but blank number is
                                                    ' refused with 102.
                                                    If addRemoveRequest.MRDNumber <> "" Then
                                                        If addRemoveRequest.MRDNumber.Trim().Length = 0 Then
                                                            addRemoveResult.errorinfo.message = "Patient number should not be blank."
                                                            addRemoveResult.errorinfo.code = 102
                                                            addRemoveResult.message = Nothing
                                                            addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            addRemoveResult.success = False
                                                            addRemoveResult.data = Nothing
                                                            Return addRemoveResult
                                                        End If
                                                    Else
                                                        If addRemoveRequest.MRDNumber = "" Then
                                                            ' MRDNumber is set to "" so that a Nothing patient
                                                            ' number reaches AddMemberWithoutMRD as an empty
                                                            ' string; that method's result becomes this
                                                            ' endpoint's response.
                                                            addRemoveRequest.MRDNumber = ""
                                                            Return AddMemberWithoutMRD(addRemoveRequest.MRDNumber, addRemoveRequest.mobNo, addRemoveRequest.email, addRemoveRequest.mobNo, addRemoveRequest.name, addRemoveRequest.gender, addRemoveRequest.dateOfBirth, addRemoveRequest.address1, addRemoveRequest.address2, addRemoveRequest.address3, addRemoveRequest.address4, addRemoveRequest.pinCode, userid, addRemoveRequest.saCode)

                                                        End If
                                                    End If
                                                    Dim appointmentLogic = New AppointmentBLL()
                                                    Dim _hospitalsettings = New HospitalSettingsDto()
                                                    Dim settings = New SettingsBLL()


                                                    _hospitalsettings = settings.GetHospitalSettingsForApi()


                                                    If addRemoveRequest.mobNo.Trim().Length = 0 Then
                                                        If addRemoveRequest.dateOfBirth.Trim().Length = 0 Then
                                                            addRemoveResult.errorinfo.message = "Mobile Number or DOB is Mandatory."
                                                            addRemoveResult.errorinfo.code = 102
                                                            addRemoveResult.message = Nothing
                                                            addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            addRemoveResult.success = False
                                                            addRemoveResult.data = Nothing
                                                            Return addRemoveResult
                                                        End If
                                                    End If
                                                    ' The patient number is non-blank here: either 10
                                                    ' characters as sent or the PatientNoConvert output.
                                                    ' The member is added through AddMemberWithMRDForApi
                                                    ' and its result is returned directly.
                                                    Return AddMemberWithMRDForApi(userid, addRemoveRequest.MRDNumber, addRemoveRequest.name, addRemoveRequest.mobNo, addRemoveRequest.gender, addRemoveRequest.email, addRemoveRequest.dateOfBirth, addRemoveRequest.address1, addRemoveRequest.address2, addRemoveRequest.address3, addRemoveRequest.address4, addRemoveRequest.pinCode, addRemoveRequest.saCode)
                                                End If
                                            End If
                                        End If

                                    Else
                                        ' Fewer than eight required fields were present for
                                        ' add_member.
                                        addRemoveResult.errorinfo.code = 102
                                        addRemoveResult.errorinfo.message = "Invalid request!"
                                        addRemoveResult.message = Nothing
                                        addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                        addRemoveResult.success = False
                                        addRemoveResult.data = Nothing
                                    End If
                                ElseIf addRemoveRequest.action = "remove_member" Then


                                    ' An empty memberId and the value "1" are both refused with
                                    ' 102. Because Nothing compares equal to "", a missing
                                    ' memberId is refused too. For example, memberId "7" passes
                                    ' and "1" does not.
                                    If (addRemoveRequest.memberId <> "" And addRemoveRequest.memberId <> "1") Then

                                        ' Val reads the leading numeric part of userid, so "42"
                                        ' gives 42 and a non-numeric header gives 0. The result is
                                        ' converted to Long for DeleteMemeberForAPI.
                                        Dim deleteuserstatus = New PortalUserBLL().DeleteMemeberForAPI(addRemoveRequest.memberId, CLng(Val(userid)))
                                        ' True gives the removal message with errorinfo cleared.
                                        ' False answers 102 "Invalid request!" with data set to
                                        ' Nothing.
                                        If deleteuserstatus = True Then
                                            addRemoveResult.success = True
                                            addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                            addRemoveResult.message = "Member removed successfully!"
                                            addRemoveResult.errorinfo = Nothing

                                        ElseIf deleteuserstatus = False Then
                                            addRemoveResult.errorinfo.code = 102
                                            addRemoveResult.errorinfo.message = "Invalid request!"
                                            addRemoveResult.message = Nothing
                                            addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                            addRemoveResult.success = False
                                            addRemoveResult.data = Nothing
                                        End If

                                        ' The remove branch returns here without writing a
                                        ' transaction log entry.
                                        Return addRemoveResult
                                    Else
                                        addRemoveResult.errorinfo.code = 102
                                        addRemoveResult.errorinfo.message = "Invalid request!"
                                        addRemoveResult.message = Nothing
                                        addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                        addRemoveResult.success = False
                                        addRemoveResult.data = Nothing
                                    End If
                                Else
                                    ' action was neither add_member nor remove_member.
                                    addRemoveResult.errorinfo.code = 102
                                    addRemoveResult.errorinfo.message = "Invalid request!"
                                    addRemoveResult.message = Nothing
                                    addRemoveResult.data = Nothing
                                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                    addRemoveResult.success = False
                                End If

                            Else
                                addRemoveResult.errorinfo.code = 102
                                addRemoveResult.errorinfo.message = "Invalid request!"
                                addRemoveResult.message = Nothing
                                addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                addRemoveResult.success = False
                                addRemoveResult.data = Nothing
                            End If
                        Else
                            ' The user token failed VerifyAppToken.
                            addRemoveResult.errorinfo.code = 101
                            addRemoveResult.errorinfo.message = "authentication failed"
                            addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                            addRemoveResult.success = False
                            addRemoveResult.message = Nothing
                            addRemoveResult.data = Nothing
                        End If
                    Else
                        ' The app token failed VerifyAppToken.
                        addRemoveResult.errorinfo.code = 101
                        addRemoveResult.errorinfo.message = "authentication failed"
                        addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                        addRemoveResult.success = False
                        addRemoveResult.message = Nothing
                        addRemoveResult.data = Nothing
                    End If
                Else
                    addRemoveResult.errorinfo.code = 101
                    addRemoveResult.errorinfo.message = "authentication failed"
                    addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                    addRemoveResult.success = False
                    addRemoveResult.message = Nothing
                    addRemoveResult.data = Nothing
                End If

                ' Reached by every response not returned earlier, including the authentication
                ' failures and invalid requests above.
                Return addRemoveResult
            Catch ex As Exception

                _genFun.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo may already be Nothing after a successful removal, so a fresh one from
                ' a new AddRemoveUser is taken before the 500 code is written.
                If addRemoveResult.errorinfo Is Nothing Then addRemoveResult.errorinfo = New AddRemoveUser().errorinfo
                addRemoveResult.errorinfo.code = 500
                addRemoveResult.errorinfo.message = "internal server error"
                addRemoveResult.apiVersion = AssemblyInfo.GetVersionNumber()
                addRemoveResult.success = False
                addRemoveResult.data = Nothing
                Return addRemoveResult
            End Try
        End Function
#End Region

    End Class

End Namespace
