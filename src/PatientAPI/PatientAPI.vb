Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.UI

Imports MCPG.CCA.Util
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
        ''' <summary>
        ''' Returns the caller's recently consulted doctors together with their default hospital. It
        ''' checks three things in turn: the app token, the user token, and the pairing of the user
        ''' id with the user token. Every failed check yields code 101, "Authentication Failed",
        ''' with data set to Nothing. Any exception yields code 500 instead.
        ''' </summary>
        Public Function RecentDoctorList() As RecentDoctor Implements IPatientAPI.RecentDoctorList
            Dim result As New RecentDoctor
            Dim resultlist As New RecentDoctorData
            Dim verifyApp As Boolean = Nothing
            Dim verifyUser As Boolean = Nothing
            Dim dt_user As New DataTable
            Dim ptNo As String = ""
            Try
                Dim imgtype As String = "PatientApp"
                ' The four credentials and identifiers come from raw HTTP headers of the current
                ' WCF request. A header that is absent comes back as Nothing, and only the app
                ' token is normalised to an empty string below. userToken, UserId and memberId are
                ' passed on as they are.
                Dim AppToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim id As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                Dim memberId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("memberId")
                If (IsNothing(AppToken)) Then
                    AppToken = ""
                End If
                ' A token made only of whitespace counts as empty and fails authentication before
                ' any database call is made.
                If (AppToken.Trim.Length <= 0) Then
                    result.errorinfo.code = 101
                    result.errorinfo.message = "Authentication Failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                    result.success = False
                    result.data = Nothing
                    Return result
                End If
                If (AppToken.Trim.Length >= 0) Then
                    ' The same verifier checks both tokens, told apart by the "AppToken" or
                    ' "UserToken" type argument. The user token is checked only after the app
                    ' token passes.
                    verifyApp = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If (verifyApp = True) Then
                        verifyUser = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (verifyUser = True) Then
                            ' VerifyUserId ties the UserId header to the user token. Any returned
                            ' row counts as a valid pair, and no returned rows leads to the 101
                            ' branch further down.
                            dt_user = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(id, userToken)
                            If (dt_user.Rows.Count > 0) Then

                                ' This image base path, fetched for the "PatientApp" type, is
                                ' later handed to getdoctorpath when building each doctor's
                                ' picture URLs.
                                Dim imgpath As String = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetImagePath(imgtype)

                                Dim dtpt As New DataTable
                                ' The patient number is taken from the first matching row's PT_NO.
                                ' If the user and member pair has no patient row, ptNo stays an
                                ' empty string and the recent-doctor query still runs with it.
                                dtpt = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetpatientID(id, memberId)
                                If dtpt.Rows.Count > 0 Then
                                    ptNo = dtpt.Rows(0)("PT_NO").ToString().Trim()

                                End If

                                Dim dtrecent As New DataTable
                                dtrecent = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().RecentDoctorListAPI(id, ptNo)

                                ' Each row becomes one RecentDoctorList entry in query order.
                                ' Concatenating with "" turns a DBNull column into an empty string
                                ' before Trim, so null columns show up as "" rather than throwing.
                                If (dtrecent.Rows.Count > 0) Then
                                    result.success = True
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.message = ""
                                    For i As Integer = 0 To dtrecent.Rows.Count - 1 Step 1
                                        Dim listCollection As New RecentDoctorList

                                        listCollection.doctorCode = dtrecent.Rows(i)("do_code") & ""
                                        listCollection.doctorCode = listCollection.doctorCode.Trim()
                                        listCollection.doctorName = dtrecent.Rows(i)("doc_name") & ""
                                        listCollection.doctorName = listCollection.doctorName.Trim()
                                        listCollection.doctorShortName = dtrecent.Rows(i)("doc_alias") & ""
                                        listCollection.doctorShortName = listCollection.doctorShortName.Trim()
                                        listCollection.departmentCode = dtrecent.Rows(i)("dp_code") & ""
                                        listCollection.departmentCode = listCollection.departmentCode.Trim()
                                        listCollection.departmentName = dtrecent.Rows(i)("SPC_DESC") & ""
                                        listCollection.departmentName = listCollection.departmentName.Trim()
                                        listCollection.hospitalCode = dtrecent.Rows(i)("mh_code") & ""
                                        listCollection.hospitalCode = listCollection.hospitalCode.Trim()
                                        listCollection.hospitalName = dtrecent.Rows(i)("hospitalName") & ""
                                        listCollection.hospitalName = listCollection.hospitalName.Trim()
                                        listCollection.hospitalAddress = dtrecent.Rows(i)("hospitalAddress") & ""
                                        listCollection.hospitalAddress = listCollection.hospitalAddress.Trim()
                                        listCollection.hospitalIconUrl = dtrecent.Rows(i)("imagepath") & ""
                                        listCollection.hospitalIconUrl = listCollection.hospitalIconUrl.Trim()
                                        listCollection.description = dtrecent.Rows(i)("doc_qual") & ""
                                        listCollection.description = listCollection.description.Trim()
                                        ' When doc_imagepath is DBNull, both picture URLs are
                                        ' empty. Otherwise the thumbnail and full URL are the same
                                        ' string: the prefix getdoctorpath returns for this doctor
                                        ' code plus the trimmed file name. For example, a stored
                                        ' value of " a.jpg " contributes "a.jpg".
                                        If Not IsDBNull(dtrecent.Rows(i)("doc_imagepath")) Then
                                            listCollection.dpThumbUrl = getdoctorpath(imgpath, listCollection.doctorCode) + (dtrecent.Rows(i)("doc_imagepath") & "").Trim()
                                            listCollection.dpUrl = getdoctorpath(imgpath, listCollection.doctorCode) + (dtrecent.Rows(i)("doc_imagepath") & "").Trim()
                                        Else
                                            listCollection.dpThumbUrl = ""
                                            listCollection.dpUrl = ""

                                        End If
                                        ' Rating and review count are passed through as trimmed
                                        ' strings. They are not converted to numbers, so whatever
                                        ' text the query returns reaches the client unchanged.
                                        listCollection.rating = dtrecent.Rows(i)("don_avgreview") & ""
                                        listCollection.rating = listCollection.rating.Trim()
                                        listCollection.reviewCount = (dtrecent.Rows(i)("don_reviewtotcount") & "")
                                        listCollection.reviewCount = listCollection.reviewCount.Trim()
                                        listCollection.hospitalIconUrl = ""
                                        ' The salutation comes from SAC_DESC and falls back to an
                                        ' empty string when that column is null.
                                        If Not IsDBNull(dtrecent.Rows(i)("SAC_DESC")) Then
                                            listCollection.doctorSalutation = dtrecent.Rows(i)("SAC_DESC") & ""
                                            listCollection.doctorSalutation = listCollection.doctorSalutation.Trim()
                                        Else
                                            listCollection.doctorSalutation = ""
                                        End If
                                        resultlist.recentDoctorList.Add(listCollection)
                                    Next

                                    ' On success the error object is cleared and the built list is
                                    ' attached to the response's data.
                                    result.errorinfo = Nothing
                                    result.data.recentDoctorList = resultlist.recentDoctorList

                                ElseIf (dtrecent.Rows.Count = 0) Then
                                    result.errorinfo = Nothing
                                    result.message = ""
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.success = True
                                    resultlist.recentDoctorList = resultlist.recentDoctorList
                                End If
                                ' The default-hospital lookup runs whether or not any recent
                                ' doctors were found. It takes two queries: SelectDefaultHospital
                                ' first tests whether a default exists, then DefaultHospitalData
                                ' fetches its details.
                                Dim dt_default As New DataTable
                                dt_default = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().SelectDefaultHospital(id)
                                If (dt_default.Rows.Count > 0) Then
                                    Dim dt_default_hosp As New DataTable
                                    dt_default_hosp = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().DefaultHospitalData(id)
                                    If (dt_default_hosp.Rows.Count > 0) Then
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.message = ""
                                        ' Each pass overwrites defaultHospital, so only the last
                                        ' row survives. With two rows returned, the response
                                        ' carries the second row's hospital.
                                        For j As Integer = 0 To dt_default_hosp.Rows.Count - 1 Step 1
                                            Dim dfhospitals As New DefaultHospitalList


                                            dfhospitals.hospitalCode = dt_default_hosp.Rows(j)("mh_code") & ""
                                            dfhospitals.hospitalCode = dfhospitals.hospitalCode.Trim()
                                            dfhospitals.hospitalName = dt_default_hosp.Rows(j)("mhc_desc") & ""
                                            dfhospitals.hospitalName = dfhospitals.hospitalName.Trim()
                                            dfhospitals.hospitalShortCode = dt_default_hosp.Rows(j)("mhc_alias") & ""
                                            dfhospitals.hospitalShortCode = dfhospitals.hospitalShortCode.Trim()
                                            dfhospitals.hospitalAddress = dt_default_hosp.Rows(j)("mhc_add1") & ""
                                            dfhospitals.hospitalAddress = dfhospitals.hospitalAddress.Trim()
                                            dfhospitals.iconUrl = dt_default_hosp.Rows(j)("MHC_IMAGEPATH") & ""
                                            dfhospitals.iconUrl = dfhospitals.iconUrl.Trim()
                                            result.data.defaultHospital = dfhospitals
                                        Next
                                        result.errorinfo = Nothing
                                    ElseIf (dt_default_hosp.Rows.Count = 0) Then
                                        result.errorinfo = Nothing
                                        result.message = ""
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.success = True
                                        result.data.defaultHospital = Nothing
                                    End If

                                    ' When no default hospital is recorded, this early return is
                                    ' skipped. The response built from the recent-doctor step then
                                    ' leaves through the common return at the end of the method.
                                    Return result
                                End If

                            Else
                                ' This branch is reached when the token-verified user id has no
                                ' matching row.
                                result.errorinfo.code = 101
                                result.errorinfo.message = "Authentication Failed"
                                result.apiVersion = AssemblyInfo.GetVersionNumber()
                                result.success = False
                                result.data = Nothing
                            End If

                        Else
                            result.errorinfo.code = 101
                            result.errorinfo.message = "Authentication Failed"
                            result.apiVersion = AssemblyInfo.GetVersionNumber()
                            result.success = False
                            result.data = Nothing
                        End If


                    Else
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                        result.success = False
                        result.data = Nothing
                    End If

                End If

            Catch ex As Exception
                ' The log entry records the method name, the exception message, the request's raw
                ' URL and the exception source.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' Success branches set errorinfo to Nothing, so the handler recreates it from a
                ' fresh RecentDoctor before writing the 500 code. This keeps an exception after
                ' those branches from failing again on a null error object.
                If result.errorinfo Is Nothing Then result.errorinfo = New RecentDoctor().errorinfo
                result.errorinfo.code = 500
                result.errorinfo.message = "Internal Server Error"
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                result.data = Nothing
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Cancels one appointment booking for the authenticated user. After the same three-step
        ''' token and user check as the recent-doctor call, it looks up the booking by booking id
        ''' and hospital code. It confirms the booking belongs to the user, rejects bookings already
        ''' cancelled, stamps the portal user code, logs the call and asks the appointment layer to
        ''' cancel.
        ''' </summary>
        Public Function CancelAppointment(ByVal cancelappreq As CancelAppReq) As CancelAppointmentInfo Implements IPatientAPI.CancelAppointment
            Dim result As New CancelAppointmentInfo
            Dim verifyApp As Boolean = Nothing
            Dim cancelCriteria As New Criteria
            Dim apptDTO As New AppointmentDto
            Dim objPortalSettings As New DataTable
            Dim objPortalUser As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL()
            Dim returnvalue As Object = New Object()
            Try
                ' The request property is kept in a variable because its headers are serialized
                ' into the transaction log later, besides being read for the credentials.
                Dim httpReq As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)

                Dim dt_user As New DataTable
                Dim AppToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim id As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                If (IsNothing(AppToken)) Then
                    AppToken = ""
                End If
                ' An app token that is missing or only whitespace fails with 101 before any lookup
                ' is made.
                If (AppToken.Trim.Length <= 0) Then
                    result.errorinfo.code = 101
                    result.errorinfo.message = "Authentication Failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                    result.success = False
                    Return result
                End If
                If (AppToken.Trim.Length > 0) Then
                    verifyApp = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If (verifyApp = True) Then
                        Dim appToken_user As Boolean = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(userToken, "UserToken")

                        If (appToken_user = True) Then
                            dt_user = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(id, userToken)

                            If (dt_user.Rows.Count > 0) Then
                                ' The criteria are cleared and then filled with two equality
                                ' conditions joined by "And". The last condition carries an empty
                                ' connector, ending the chain. For example, booking "12" at
                                ' hospital "H1" selects ApBk_SLNO = 12 And ApBk_LocalHospitalCode
                                ' = H1. A null bookingId or hospitalCode throws on Trim and ends
                                ' in the 500 handler.
                                cancelCriteria.Clear()

                                cancelCriteria.Add("ApBk_SLNO", "=", cancelappreq.bookingId.Trim(), "And")
                                cancelCriteria.Add("ApBk_LocalHospitalCode", "=", cancelappreq.hospitalCode.Trim(), "")
                                ' The session value is set before Retrieve and Cancel run, and it
                                ' stores the hospital code untrimmed, unlike the criteria value
                                ' above.
                                HttpContext.Current.Session.Item("HoCode") = cancelappreq.hospitalCode

                                ' ElementAtOrDefault(0) takes the first matching booking, or
                                ' Nothing when none matches.
                                apptDTO = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL().Retrieve(cancelCriteria).ElementAtOrDefault(0)
                                ' A missing booking and a booking owned by a different user both
                                ' return the same code 102. Ownership is checked against the
                                ' booking id and the UserId header.
                                If (apptDTO Is Nothing) OrElse Not objPortalUser.IsBookingOfUser(cancelappreq.bookingId, id) Then
                                    result.success = False
                                    result.errorinfo.code = 102
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.errorinfo.message = "InvalidRequest."

                                    Return result
                                End If
                                ' Any non-empty cancel flag means the booking was already
                                ' cancelled and gives code 103. In Visual Basic, comparing a
                                ' Nothing string with "" counts as equal, so a null flag is
                                ' treated as not yet cancelled.
                                If (apptDTO.ApBk_AppCancel <> "") Then
                                    result.success = False
                                    result.errorinfo.code = 103
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.errorinfo.message = "Appointment Already Cancelled."

                                    Return result
                                End If
                                ' The cancel flag and remark are set only on the in-memory DTO. If
                                ' the portal-settings checks below throw, Cancel is never called
                                ' and the caller receives 500.
                                apptDTO.ApBk_AppCancel = "Y"
                                apptDTO.ApBk_AppCancelRemark = "Cancelled by Mobile User"
                                ' The portal's default user code becomes the DTO's UserCode. A
                                ' DBNull column concatenates to "", has length 0, and raises the
                                ' "not updated" exception, which the handler reports as 500.
                                objPortalSettings = objPortalUser.GetPortalSettings("")
                                If IsNothing(objPortalSettings) = False Then
                                    If (objPortalSettings.Rows.Count > 0) Then
                                        apptDTO.UserCode = objPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                                        If (apptDTO.UserCode.Length = 0) Then
                                            Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                                        End If
                                    Else

                                        Throw New Exception("Portal Settings is not available.")
                                    End If
                                Else
                                    Throw New Exception("Portal Settings is not available.")
                                End If
                                Dim objMobtransdto As New MobappTransactionLog()
                                objMobtransdto.APINAME = "CancelAppointment"
                                objMobtransdto.DESCRIPTION = "/v1/booking/cancel_appointment"
                                objMobtransdto.MH_CODE = cancelappreq.hospitalCode
                                ' All request headers except app-token and userToken, matched
                                ' case-insensitively, are turned into a name-to-value dictionary
                                ' and serialized as JSON. For example, headers UserId, userToken
                                ' and Content-Type log only UserId and Content-Type.
                                Dim json As String = JsonConvert.SerializeObject(httpReq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k As String) k, Function(k As String) httpReq.Headers(k)))
                                objMobtransdto.headerData = json
                                ' The transaction log entry is written before Cancel runs, so the
                                ' attempt is recorded even when the cancellation fails or throws.
                                MobileapptransactioLog(objMobtransdto)
                                ' Cancel returns an Object. Only a Boolean True counts as success.
                                ' A Boolean False, or any non-Boolean return value, is reported as
                                ' code 102.
                                returnvalue = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL().Cancel(apptDTO, "Y")
                                If (TypeOf returnvalue Is Boolean) Then
                                    If CBool(returnvalue) Then
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.message = "Appointment Cancelled Successfully."
                                        result.errorinfo = Nothing
                                        Return result
                                    Else
                                        result.success = False
                                        result.errorinfo.code = 102
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.message = Nothing
                                        result.errorinfo.message = "Error on Cancelling Appointment."
                                        Return result
                                    End If

                                Else
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "Error on Cancelling Appointment."
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.message = Nothing
                                    result.success = False
                                End If
                            Else
                                ' This branch is reached when the token-verified user id has no
                                ' matching row.
                                result.errorinfo.code = 101
                                result.errorinfo.message = "Authentication Failed"
                                result.apiVersion = AssemblyInfo.GetVersionNumber()
                                result.message = Nothing
                                result.success = False
                            End If


                        Else
                            result.errorinfo.code = 101
                            result.errorinfo.message = "Authentication Failed"
                            result.apiVersion = AssemblyInfo.GetVersionNumber()
                            result.message = Nothing
                            result.success = False

                        End If
                    Else
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                        result.message = Nothing
                        result.success = False

                    End If
                End If
                ' Authentication failures and non-Boolean cancel results reach this common return
                ' with the fields already filled in.
                Return result
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' The error object is recreated if it is Nothing, so the 500 code can always be
                ' written without a second exception.
                If result.errorinfo Is Nothing Then result.errorinfo = New CancelAppointmentInfo().errorinfo
                result.errorinfo.code = 500
                result.errorinfo.message = "Internal Server Error"
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.message = Nothing
                result.success = False
                Return result
            End Try

        End Function

    End Class
End Namespace
