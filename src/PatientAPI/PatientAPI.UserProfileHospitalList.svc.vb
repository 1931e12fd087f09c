' Serves two patient-API operations on the shared partial service class. One returns the caller's
' profile, family member list and default hospital; the other returns one ten-item page of
' hospitals. Both read the app-token, userToken and user id headers of the current HTTP request
' and pass three checks in order: app token, then user token, then user id paired with its token.
' PortalUserBLL supplies DataTables that are copied row by row into response objects carrying
' success, apiVersion, message, errorinfo and data. Any exception is logged through _genFun and
' becomes a code 500 response, and the hospital list also writes a transaction log.
Imports System.IO
Imports System.Web
Imports System.Web.Configuration
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO.Path
Imports System.Net.Mail
Imports Cylaza.Sysatro.CAS.Core
Imports Razorpay.Api
Imports Razorpay
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

    ''' <summary>
    ''' Builds the profile response for the user named by the UserId header. It returns code 101
    ''' when a token is blank or rejected, or when the user check returns an empty table. It returns
    ''' 102 when that check returns Nothing or the profile query gives no rows, and 500 on any
    ''' exception. On success errorinfo is cleared and data holds userId, userProfile, memberList
    ''' and, when one is set, defaultHospital.
    ''' </summary>
    Public Function GetUserProfile() As userprofile Implements IPatientAPI.GetUserProfile
        Dim v As userprofile = New userprofile
        Dim userInfo As userprofileinfo
        Dim memInfo As memberListinfo
        Dim obj As userprofileinfoData = New userprofileinfoData
        Dim isRequestAuthorized As Boolean = False
        Dim isUserToken As Boolean = False
        ' This key is passed to GetImagePath, and the path it returns prefixes every photo file
        ' name below, for the account holder and for members alike.
        Dim appName As String = "PatientApp"
        Try

            ' The Headers indexer returns Nothing for an absent header. Only the app token is
            ' turned into "" afterwards, so requestUserId and requestUserToken may reach the BLL
            ' calls as Nothing.
            Dim requestAppToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            Dim requestUserId As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
            Dim requestUserToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")

            ' Turning a missing app token into "" lets the Trim below run without a null check and
            ' sends the request to the 101 branch.
            If IsNothing(requestAppToken) Then
                requestAppToken = ""
            End If
            'VERIFY Request is AUTHORIZED
            If requestAppToken.Trim.Length <= 0 Then
                'No App Token = Not Authorized
                v.errorinfo.code = 101
                v.errorinfo.message = "Authentication failed"
                v.apiVersion = AssemblyInfo.GetVersionNumber()
                v.success = False
                v.data = Nothing
                Return v
            ElseIf requestAppToken.Trim.Length >= 0 Then
                'Verify appToken
                isRequestAuthorized = New PortalUserBLL().VerifyAppToken(requestAppToken, "AppToken")
                If isRequestAuthorized Then
                    isUserToken = New PortalUserBLL().VerifyAppToken(requestUserToken, "UserToken")
                    'Verify UserToken
                    If isUserToken Then
                        Dim dtUser As DataTable

                        ' VerifyUserId pairs the id with its token. A Nothing result gives 102
                        ' "User not found", while a table with no rows falls through to the later
                        ' Else with 101.
                        dtUser = New PortalUserBLL().VerifyUserId(requestUserId, requestUserToken)
                        If dtUser Is Nothing Then
                            v.errorinfo.code = 102
                            v.errorinfo.message = "User not found"
                            v.apiVersion = AssemblyInfo.GetVersionNumber()
                            v.success = False
                            v.data = Nothing
                            Return v
                        End If
                        ' Only a user table with rows goes on; the image path, profile, member and
                        ' hospital lookups all sit behind this check.
                        If dtUser.Rows.Count > 0 Then
                            Dim patientImagePath As String = ""
                            patientImagePath = New PortalUserBLL().GetImagePath(appName)

                            Dim dt As DataTable
                            ' The table is read as one row per member, told apart by
                            ' PPN_MEMBERSLNO, and both loops below walk all of its rows.
                            dt = New PortalUserBLL().GetUserProfile(requestUserId)
                            If Not IsNothing(dt) Then

                                If dt.Rows.Count > 0 Then
                                    v.success = True
                                    v.apiVersion = AssemblyInfo.GetVersionNumber()
                                    v.message = ""
                                    ' The first pass takes the row whose PPN_MEMBERSLNO is "1" as
                                    ' the account holder for userProfile and data.userId. Each
                                    ' such row overwrites the one before, so if several carry "1",
                                    ' the last one wins.
                                    For i = 0 To dt.Rows.Count - 1
                                        userInfo = New userprofileinfo
                                        If dt.Rows(i).Item("PPN_MEMBERSLNO").ToString.Trim = "1" Then
                                            userInfo.name = dt.Rows(i).Item("ptc_ptname").ToString.Trim
                                            userInfo.MRDNumber = dt.Rows(i).Item("pt_no").ToString.Trim
                                            userInfo.gender = dt.Rows(i).Item("ptc_sex").ToString.Trim
                                            userInfo.email = dt.Rows(i).Item("ptc_email").ToString.Trim
                                            userInfo.mobNo = dt.Rows(i).Item("ptc_mobile").ToString.Trim
                                            userInfo.dateOfBirth = dt.Rows(i).Item("ptd_dob").ToString.Trim
                                            ' An empty photo column gives empty URLs. Otherwise
                                            ' the full and thumbnail URLs are the same string: the
                                            ' image base path followed by the trimmed file name.
                                            ' For example, base "B/" and " x.jpg " give "B/x.jpg".
                                            If dt.Rows(i).Item("ptphoto").ToString() = "" Then
                                                userInfo.dpUrl = ""
                                                userInfo.dpThumbUrl = ""
                                            Else
                                                userInfo.dpUrl = patientImagePath + dt.Rows(i).Item("ptphoto").ToString.Trim
                                                userInfo.dpThumbUrl = patientImagePath + dt.Rows(i).Item("ptphoto").ToString.Trim
                                            End If
                                            userInfo.address1 = dt.Rows(i).Item("ptc_pradd1").ToString.Trim
                                            userInfo.address2 = dt.Rows(i).Item("ptc_pradd2").ToString.Trim
                                            userInfo.address3 = dt.Rows(i).Item("ptc_pradd3").ToString.Trim
                                            userInfo.address4 = dt.Rows(i).Item("ptc_pradd4").ToString.Trim
                                            userInfo.pinCode = dt.Rows(i).Item("ptc_lopin").ToString.Trim
                                            ' userName is filled only for the account holder; the
                                            ' member loop below does not set it.
                                            userInfo.userName = dt.Rows(i).Item("puc_name").ToString.Trim
                                            userInfo.saCode = dt.Rows(i).Item("sa_code").ToString.Trim
                                            userInfo.saDescription = dt.Rows(i).Item("sac_desc").ToString.Trim
                                            userInfo.saAlias = dt.Rows(i).Item("sac_alias").ToString.Trim
                                            ' userId comes from the holder row's pun_slno, not
                                            ' from the request header.
                                            v.data.userId = dt.Rows(i).Item("pun_slno").ToString.Trim
                                            userInfo.sc_code = dt.Rows(i).Item("sc_code").ToString.Trim
                                            userInfo.sc_name = dt.Rows(i).Item("sc_name").ToString.Trim
                                            ' allow_schema "Y" gives booking_allowed "N", and a
                                            ' blank or any other value gives "Y", so "N" and ""
                                            ' both yield "Y". IIf evaluates all its arguments
                                            ' before choosing, so every expression here runs on
                                            ' each row.
                                            userInfo.booking_allowed = IIf(IsDBNull(dt.Rows(i).Item("allow_schema").ToString.Trim()) Or dt.Rows(i).Item("allow_schema").ToString.Trim = "", "Y", IIf(dt.Rows(i).Item("allow_schema").ToString.Trim = "Y", "N", "Y"))
                                            v.data.userProfile = userInfo

                                        End If

                                    Next
                                    ' The second pass copies every row into memberList, the
                                    ' account holder included. obj serves only as the list holder.
                                    For j = 0 To dt.Rows.Count - 1
                                        memInfo = New memberListinfo
                                        memInfo.memberId = dt.Rows(j).Item("PPN_MEMBERSLNO").ToString.Trim
                                        memInfo.name = dt.Rows(j).Item("ptc_ptname").ToString.Trim
                                        memInfo.MRDNumber = dt.Rows(j).Item("pt_no").ToString.Trim
                                        memInfo.gender = dt.Rows(j).Item("ptc_sex").ToString.Trim
                                        memInfo.email = dt.Rows(j).Item("ptc_email").ToString.Trim
                                        memInfo.mobNo = dt.Rows(j).Item("ptc_mobile").ToString.Trim
                                        memInfo.dateOfBirth = dt.Rows(j).Item("ptd_dob").ToString.Trim
                                        If dt.Rows(j).Item("ptphoto").ToString() = "" Then
                                            memInfo.dpUrl = ""
                                            memInfo.dpThumbUrl = ""
                                        Else
                                            memInfo.dpUrl = patientImagePath + dt.Rows(j).Item("ptphoto").ToString.Trim
                                            memInfo.dpThumbUrl = patientImagePath + dt.Rows(j).Item("ptphoto").ToString.Trim
                                        End If

                                        memInfo.address1 = dt.Rows(j).Item("ptc_pradd1").ToString.Trim
                                        memInfo.address2 = dt.Rows(j).Item("ptc_pradd2").ToString.Trim
                                        memInfo.address3 = dt.Rows(j).Item("ptc_pradd3").ToString.Trim
                                        memInfo.address4 = dt.Rows(j).Item("ptc_pradd4").ToString.Trim
                                        memInfo.pinCode = dt.Rows(j).Item("ptc_lopin").ToString.Trim
                                        memInfo.saCode = dt.Rows(j).Item("sa_code").ToString.Trim
                                        memInfo.saDescription = dt.Rows(j).Item("sac_desc").ToString.Trim
                                        memInfo.saAlias = dt.Rows(j).Item("sac_alias").ToString.Trim
                                        memInfo.sc_code = dt.Rows(j).Item("sc_code").ToString.Trim
                                        memInfo.sc_name = dt.Rows(j).Item("sc_name").ToString.Trim
                                        ' Same mapping as for the profile: "Y" becomes "N", and
                                        ' anything else becomes "Y".
                                        memInfo.booking_allowed = IIf(IsNothing(dt.Rows(j).Item("allow_schema").ToString.Trim()) Or dt.Rows(j).Item("allow_schema").ToString.Trim = "", "Y", IIf(dt.Rows(j).Item("allow_schema").ToString.Trim = "Y", "N", "Y"))
                                        obj.memberList.Add(memInfo)
                                    Next
                                    v.data.memberList = obj.memberList
                                    ' errorinfo is cleared on success. The catch block rebuilds it
                                    ' if a later step, such as the default-hospital lookup,
                                    ' throws.
                                    v.errorinfo = Nothing

                                    '--------------default hospital--------------------------
                                    Dim defaultHosp As DataTable
                                    ' The default hospital is looked up after the profile and
                                    ' members are filled. An exception here still reaches the
                                    ' catch, which replaces the filled data with Nothing and
                                    ' returns a 500.
                                    defaultHosp = New PortalUserBLL().SelectDefaultHospital(requestUserId)
                                    ' SelectDefaultHospital only gates the lookup, and
                                    ' DefaultHospitalData supplies the fields. When the gate has
                                    ' no rows, defaultHospital is left untouched.
                                    If defaultHosp.Rows.Count > 0 Then
                                        Dim def As DataTable

                                        def = New PortalUserBLL().DefaultHospitalData(requestUserId)
                                        Dim defaultHospital As DefaultHospitalList = New DefaultHospitalList
                                        If def.Rows.Count > 0 Then
                                            ' The loop reuses one DefaultHospitalList object, so
                                            ' with several rows the last row's values are
                                            ' returned. Appending "" turns a DBNull column into an
                                            ' empty string before Trim.
                                            For j = 0 To def.Rows.Count - 1
                                                defaultHospital.hospitalCode = (def.Rows(j).Item("mh_code") & "").Trim
                                                defaultHospital.hospitalName = (def.Rows(j).Item("mhc_desc") & "").Trim
                                                defaultHospital.hospitalShortCode = (def.Rows(j).Item("mhc_alias") & "").Trim
                                                defaultHospital.hospitalAddress = (def.Rows(j).Item("mhc_add1") & "").Trim
                                                defaultHospital.iconUrl = (def.Rows(j).Item("MHC_IMAGEPATH") & "").Trim

                                                v.data.defaultHospital = defaultHospital
                                            Next
                                        ElseIf def.Rows.Count = 0 Then
                                            v.data.defaultHospital = Nothing
                                        End If
                                    End If

                                Else
                                    ' An empty profile table, like a Nothing one below, is
                                    ' reported as 102 "Invalid Request" with no data.
                                    v.success = False
                                    v.apiVersion = AssemblyInfo.GetVersionNumber()
                                    v.errorinfo.code = 102
                                    v.errorinfo.message = "Invalid Request"
                                    v.data = Nothing
                                End If
                            Else
                                v.success = False
                                v.apiVersion = AssemblyInfo.GetVersionNumber()
                                v.errorinfo.code = 102
                                v.errorinfo.message = "Invalid Request"
                                v.data = Nothing
                            End If

                            ' This return serves the success path and both "Invalid Request"
                            ' outcomes.
                            Return v
                        Else
                            ' Reached when VerifyUserId returns a table with no rows.
                            v.errorinfo.code = 101
                            v.errorinfo.message = "Authentication Failed"
                            v.apiVersion = AssemblyInfo.GetVersionNumber()
                            v.success = False
                            v.data = Nothing

                        End If
                    Else
                        ' Reached when the user token is rejected.
                        v.errorinfo.code = 101
                        v.errorinfo.message = "Authentication Failed"
                        v.apiVersion = AssemblyInfo.GetVersionNumber()
                        v.success = False
                        v.data = Nothing
                    End If
                Else
                    ' Reached when the app token is rejected.
                    v.errorinfo.code = 101
                    v.errorinfo.message = "Authentication Failed"
                    v.apiVersion = AssemblyInfo.GetVersionNumber()
                    v.success = False
                    v.data = Nothing
                End If
            End If

        Catch ex As Exception
            ' The log line names the running method through reflection and records the exception
            ' message, the raw request URL and the exception source.
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source)
            ' Success paths set errorinfo to Nothing, so a fresh userprofile supplies one before
            ' the code and message are written.
            If v.errorinfo Is Nothing Then
                v.errorinfo = New userprofile().errorinfo
            End If
            v.errorinfo.code = 500
            v.errorinfo.message = "internal server error"
            v.apiVersion = AssemblyInfo.GetVersionNumber()
            v.success = False
            v.data = Nothing
        End Try
        ' Reached by the failure branches that set the envelope without returning, and after the
        ' catch.
        Return v
    End Function


    ''' <summary>
    ''' Returns one page of ten hospitals for the doctor and department in the request, passing the
    ''' request's sort value to the query. Both pageNo and sort must be non-empty, or the result is
    ''' 102 "Invalid Request"; token failures give 101 and exceptions 500. Paging is done here in
    ''' memory over the full table from GetHospitalListForAPI. A transaction log of the request
    ''' headers is written for every request that passes these checks.
    ''' </summary>
    Public Function GetHospitalList(HospitalListRequest As HospitalListRequest) As Hospital Implements IPatientAPI.GetHospitalList
        Dim v As Hospital = New Hospital
        Dim obj As HospitalData = New HospitalData
        Dim isRequestAuthorized As Boolean = False
        Dim isUserToken As Boolean = False
        ' queryValue counts how many of pageNo and sort are non-empty, and the query runs only
        ' when it reaches 2.
        Dim queryValue As Integer = 0
        Try
            ' The header property is kept in a variable because the transaction log later
            ' serializes its headers.
            Dim httpRequestProperty As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
            Dim requestAppToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            Dim requestUserToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
            Dim requestUserID As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

            ' As in GetUserProfile, a missing app token becomes "" so it can be trimmed and
            ' rejected with 101.
            If IsNothing(requestAppToken) Then
                requestAppToken = ""
            End If
            'VERIFY Request is AUTHORIZED
            If requestAppToken.Trim.Length <= 0 Then
                'No App Token = Not Authorized
                v.errorinfo.code = 101
                v.errorinfo.message = "Authentication Failed"
                v.apiVersion = AssemblyInfo.GetVersionNumber()
                v.success = False
                v.data = Nothing
                Return v
            ElseIf requestAppToken.Trim.Length >= 0 Then
                'Verify appToken
                isRequestAuthorized = New PortalUserBLL().VerifyAppToken(requestAppToken, "AppToken")
                If isRequestAuthorized Then
                    isUserToken = New PortalUserBLL().VerifyAppToken(requestUserToken, "UserToken")
                    'Verify UserToken
                    If isUserToken Then
                        Dim dtUser As DataTable
                        ' A user table with no rows sends the request to the 101 branch further
                        ' down.
                        dtUser = New PortalUserBLL().VerifyUserId(requestUserID, requestUserToken)
                        If dtUser.Rows.Count > 0 Then
                            '           ------------------Check request is Valid or not--------------------------------
                            If HospitalListRequest.pageNo Is Nothing Then
                            Else
                                If HospitalListRequest.pageNo.Length = 0 Then
                                    'do nothing
                                Else
                                    queryValue += 1
                                End If
                            End If
                            If HospitalListRequest.sort Is Nothing Then
                            Else
                                If HospitalListRequest.sort.Length = 0 Then
                                    'do nothing
                                Else
                                    queryValue += 1
                                End If
                            End If

                            ' For example, pageNo "2" with an empty sort counts 1 and gets 102,
                            ' while pageNo "2" with any non-empty sort counts 2 and goes on.
                            If queryValue >= 2 Then

                                Dim dt As DataTable
                                ' pageNo is not passed to the query; the whole filtered list comes
                                ' back and is paged below.
                                dt = New PortalUserBLL().GetHospitalListForAPI(HospitalListRequest.doctorCode, HospitalListRequest.departmentCode, HospitalListRequest.sort)
                                If Not IsNothing(dt) Then
                                    If dt.Rows.Count > 0 Then
                                        v.success = True
                                        v.apiVersion = AssemblyInfo.GetVersionNumber()
                                        v.message = ""
                                        ' CInt throws on a non-numeric pageNo, which ends in the
                                        ' catch's 500 response.
                                        Dim pageNo As Integer = CInt(HospitalListRequest.pageNo)
                                        Dim index As Integer
                                        ' Page n covers rows 10n-10 to 10n-1, capped at the last
                                        ' row. With 25 rows, page 2 gives rows 10 to 19 and page 3
                                        ' gives 20 to 24. Page 4 computes 30 to 24, so the loop
                                        ' runs zero times and an empty list is returned with
                                        ' success.
                                        pageNo = pageNo * 10
                                        If (pageNo - 1 <= dt.Rows.Count - 1) Then
                                            index = pageNo - 1
                                        Else
                                            index = dt.Rows.Count - 1
                                        End If
                                        For i = pageNo - 10 To index
                                            Dim info As HospitalList = New HospitalList
                                            info.hospitalCode = (dt.Rows(i).Item("hospitalcode") & "").Trim
                                            info.hospitalName = (dt.Rows(i).Item("hospitalname") & "").Trim
                                            info.hospitalShortCode = (dt.Rows(i).Item("hospitalshortname") & "").Trim
                                            info.hospitalAddress = (dt.Rows(i).Item("hospitaladdress") & "").Trim
                                            info.iconUrl = (dt.Rows(i).Item("MHC_IMAGEPATH") & "").Trim
                                            info.hospitalLongitude = (dt.Rows(i).Item("MHC_Longitude") & "").Trim
                                            info.hospitalLatitude = (dt.Rows(i).Item("MHC_LATITUDE") & "").Trim
                                            info.hospitalRadius = (dt.Rows(i).Item("MHC_RADIUS") & "").Trim
                                            obj.hospitalList.Add(info)
                                        Next
                                        v.data.hospitalList = obj.hospitalList
                                        ' pageNo echoes the requested number, not a count of
                                        ' returned rows or pages.
                                        v.data.pageNo = CInt(HospitalListRequest.pageNo)
                                        v.errorinfo = Nothing
                                    Else
                                        ' An empty table still counts as success, with an empty
                                        ' list and the requested page number.
                                        v.errorinfo = Nothing
                                        v.message = ""
                                        v.apiVersion = AssemblyInfo.GetVersionNumber()
                                        v.success = True
                                        v.data.hospitalList = obj.hospitalList
                                        v.data.pageNo = CInt(HospitalListRequest.pageNo)
                                    End If
                                Else
                                    ' A Nothing table is handled the same way as an empty one.
                                    v.errorinfo = Nothing
                                    v.message = ""
                                    v.apiVersion = AssemblyInfo.GetVersionNumber()
                                    v.success = True
                                    v.data.hospitalList = obj.hospitalList
                                    v.data.pageNo = CInt(HospitalListRequest.pageNo)
                                End If

                                '----------------------transaction log-----------------------

                                Dim objMobappTransactionLog As Cylaza.Sysatro.CAS.Core.MobappTransactionLog = New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                                ' The log entry is written only on the valid-request path, after
                                ' the response is built. An exception while building or writing it
                                ' sends control to the catch, which replaces that response with a
                                ' 500.
                                objMobappTransactionLog.APINAME = "GetHospitalList"
                                objMobappTransactionLog.DESCRIPTION = "/v1/booking/hospital_list"
                                objMobappTransactionLog.DO_CODE = HospitalListRequest.doctorCode
                                ' Every request header but the app and user tokens is stored as a
                                ' JSON object of header name to value.
                                Dim finalHeader As String = JsonConvert.SerializeObject(httpRequestProperty.Headers.AllKeys.Where(Function(p) Not String.Equals(p, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(p, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(p) p, Function(p) httpRequestProperty.Headers(p)))
                                objMobappTransactionLog.headerData = finalHeader
                                MobileapptransactioLog(objMobappTransactionLog)

                                Return v
                            Else
                                ' Reached when fewer than two of pageNo and sort are present.
                                v.errorinfo.code = 102
                                v.errorinfo.message = "Invalid Request"
                                v.apiVersion = AssemblyInfo.GetVersionNumber()
                                v.success = False
                                v.data = Nothing
                            End If
                        Else
                            ' Reached when VerifyUserId returned a table with no rows.
                            v.errorinfo.code = 101
                            v.errorinfo.message = "Authentication Failed"
                            v.apiVersion = AssemblyInfo.GetVersionNumber()
                            v.success = False
                            v.data = Nothing

                        End If
                    Else
                        v.errorinfo.code = 101
                        v.errorinfo.message = "Authentication Failed"
                        v.apiVersion = AssemblyInfo.GetVersionNumber()
                        v.success = False
                        v.data = Nothing
                    End If
                Else
                    v.errorinfo.code = 101
                    v.errorinfo.message = "Authentication Failed"
                    v.apiVersion = AssemblyInfo.GetVersionNumber()
                    v.success = False
                    v.data = Nothing
                End If
            End If
            ' Failure branches that set the envelope without returning end here.
            Return v
        Catch ex As Exception
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source)
            ' The success paths clear errorinfo, so an exception during transaction logging would
            ' find it Nothing. A fresh Hospital supplies one before the 500 code is written.
            If v.errorinfo Is Nothing Then
                v.errorinfo = New Hospital().errorinfo
            End If
            v.errorinfo.code = 500
            v.errorinfo.message = "Internal Server Error"
            v.apiVersion = AssemblyInfo.GetVersionNumber()
            v.success = False
            v.data = Nothing
            Return v
        End Try
    End Function

End Class
End Namespace
