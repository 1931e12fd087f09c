' Implements three authenticated mobile-API operations on the PatientAPI service: a doctor list
' showing leave status for each consultation session, a list of bookable health packages, and a
' check of whether a package can be booked on a given day. Each operation reads the app-token,
' userId and userToken headers from the incoming HTTP request and checks them in a fixed order:
' the app token, then the user token, then that the user id matches the user token. Only after all
' three checks pass does it validate the hospital code and query the PortalUserBLL data layer.
' Successful calls write a transaction log whose header snapshot masks both tokens. Any exception
' is caught and returned as a code 500 response.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Web
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Data
Imports Cylaza.Sysatro.RestAPI.Utility

Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

#Region "Doctor"


    ''' <summary>
    ''' Builds the doctor list for a page of a hospital's doctors and attaches one entry per
    ''' consultation session, marked Available or Not Available for the requested leave date.
    ''' Returns code 101 for any authentication failure, 102 for a missing hospital code and 500 for
    ''' exceptions.
    ''' </summary>
    Public Function GetDoctorLeaveList(doctorLeaverequest As DoctorLeaveListRequest) As DoctorLeaveListResponse Implements IPatientAPI.GetDoctorLeaveList
        Dim doctorleave As New DoctorLeaveListResponse
        Dim dept As New DepartmentData
        Dim IsValidToken As Boolean = False
        Dim IsValidUserTokan As Boolean
        Dim ValidCount As Integer = 0
        Dim Doctor As New DataTable
        Dim genFun As New GenFunction
        Try
            '//* capture header data *//
            Dim HeaderData As HttpRequestMessageProperty
            Dim AppToken As String
            Dim UserId As String
            Dim UserToken As String
            ' The request property is kept here for the log snapshot, while each header read below
            ' fetches it again from the current operation context. A header that is absent from
            ' the request comes back as Nothing.
            HeaderData = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
            AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            UserId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
            UserToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
            '//***************//
            If IsNothing(AppToken) Then
                ' Only the app token is changed from Nothing to empty; UserId and UserToken are
                ' passed on unchanged and may be Nothing.
                AppToken = ""
            End If
            ' A missing or whitespace-only app token fails at once with code 101, before any
            ' database call.
            If AppToken.Trim.Length <= 0 Then
                doctorleave.errorinfo.code = 101
                doctorleave.errorinfo.message = "authentication failed"
                doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                doctorleave.success = False
                doctorleave.data = Nothing
                Return doctorleave
            End If
            If AppToken.Trim.Length > 0 Then
                ' The user token is checked by the same verification routine with a different type
                ' label, so both tokens must pass before the user id is looked up.
                IsValidToken = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                If IsValidToken Then
                    IsValidUserTokan = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                    If IsValidUserTokan Then
                        ' A non-empty table means the userId and userToken pair is recognised;
                        ' zero rows is treated as an authentication failure in the Else below.
                        Dim dtUserData = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(UserId, UserToken)
                        If dtUserData.Rows.Count > 0 Then

                            ' This check runs only after authentication, so an unauthenticated
                            ' caller gets 101 rather than 102 even when the hospital code is
                            ' empty.
                            If String.IsNullOrEmpty(doctorLeaverequest.HospitalCode) Then
                                doctorleave.errorinfo.code = 102
                                doctorleave.errorinfo.message = "Invalid Hospital Code"
                                doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                                doctorleave.success = False
                                doctorleave.data = Nothing
                                Return doctorleave
                            End If
                            ' listCount and pageIndex go straight to the data layer, which decides
                            ' the paging; the same pageIndex is echoed back in the response.
                            Doctor = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetDoctorDetail(doctorLeaverequest.HospitalCode, doctorLeaverequest.listCount, doctorLeaverequest.pageIndex)
                            ' When no doctors come back, doctorLeaveListdtl is not assigned here
                            ' and the call still reports success with ListCount 0.
                            If Doctor.Rows.Count > 0 Then
                                ' The list is filled in the same order in which the data layer
                                ' returned the doctor rows.
                                doctorleave.data.doctorLeaveListdtl = New List(Of DoctorLeaveListdtl)
                                For Each dtrow As DataRow In Doctor.Rows
                                    Dim dcode As String
                                    ' DO_CODE is the key passed to both the session lookup and the
                                    ' leave lookup below.
                                    dcode = dtrow("DO_CODE").ToString()
                                    Dim docstatus As String
                                    ' This is only the initial value; each session sets its own
                                    ' status in the loop.
                                    docstatus = "Available"
                                    Dim conlst = New List(Of ConsultDtl)
                                    Dim consCode As String
                                    Dim consdoctor As DataTable
                                    Dim conscession As DataTable
                                    ' Returns one row per consultation session of this doctor at
                                    ' this hospital. Each session then gets its own leave query,
                                    ' so a page of N doctors with S sessions each costs N×S extra
                                    ' queries.
                                    conscession = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetDoctorCession(doctorLeaverequest.HospitalCode, dcode)
                                    For Each dessrow As DataRow In conscession.Rows
                                        ' CS_CODE identifies the session for the leave lookup,
                                        ' while CSC_DESC below is the label returned to the
                                        ' client.
                                        consCode = dessrow("CS_CODE").ToString()
                                        ' Any leave row for this date, doctor and session marks
                                        ' that session Not Available. For example, a doctor with
                                        ' morning and evening sessions whose leave is recorded
                                        ' only for the evening gets conlst = [morning: Available,
                                        ' evening: Not Available]. A doctor with no sessions gets
                                        ' an empty list.
                                        consdoctor = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetDoctorLeaveLsit(doctorLeaverequest.LeaveDate, doctorLeaverequest.HospitalCode, dcode, consCode)
                                        If consdoctor.Rows.Count > 0 Then
                                            docstatus = "Not Available"
                                        Else
                                            docstatus = "Available"
                                        End If
                                        conlst.Add(New ConsultDtl() With {
                                                          .ConsultationSession = dessrow("CSC_DESC").ToString(),
                                                          .Status = docstatus
                                                         })

                                    Next

                                    ' Nullable columns become empty strings through IsDBNull, so
                                    ' the JSON carries "" rather than null; doc_name and do_code
                                    ' are read without that guard. DataRow column lookups fall
                                    ' back to a case-insensitive match, so do_code here reads the
                                    ' same column as DO_CODE above.
                                    doctorleave.data.doctorLeaveListdtl.Add(New DoctorLeaveListdtl With {
                                                                          .doctorName = dtrow("doc_name").ToString(),
                                                                          .doc_Code = dtrow("do_code").ToString(),
                                                                          .qualification = If(IsDBNull(dtrow("Qualification")), "", dtrow("Qualification").ToString()),
                                                                          .mobile = If(IsDBNull(dtrow("DOC_MOBILE")), "", dtrow("DOC_MOBILE").ToString()),
                                                                          .department = If(IsDBNull(dtrow("DPC_DESC")), "", dtrow("DPC_DESC").ToString()),
                                                                          .imagepath = If(IsDBNull(dtrow("COMBINED_IMAGEPATH")), "", dtrow("COMBINED_IMAGEPATH")),
                                                                          .consultationSessions = conlst
                                                                         })
                                Next

                            End If
                        Else
                            ' Reached when the userId does not match the user token.
                            doctorleave.errorinfo.code = 101
                            doctorleave.errorinfo.message = "authentication failed"
                            doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                            doctorleave.success = False
                            doctorleave.data = Nothing
                            Return doctorleave
                        End If
                        ' ListCount is the number of rows returned for this page, not a total
                        ' across all pages.
                        doctorleave.PageIndex = doctorLeaverequest.pageIndex
                        doctorleave.ListCount = Doctor.Rows.Count
                        doctorleave.success = True
                        ' errorinfo is cleared on success; the Catch block re-creates it if a
                        ' later step, such as logging, throws.
                        doctorleave.errorinfo = Nothing
                        doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()

                        ' The transaction log is written only on this success path; authentication
                        ' and validation failures are not logged here.
                        Dim log As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog()
                        log.APINAME = "GetDoctorLeaveList"
                        log.PUNSLONO = UserId
                        log.MH_CODE = doctorLeaverequest.HospitalCode
                        log.DESCRIPTION = "/v1/patient/doctorLeaveList"


                        ' Serialises every request header to JSON, replacing app-token and
                        ' userToken with "***" through a case-insensitive name match. For example,
                        ' headers app-token=X, userId=42 and USERTOKEN=Y produce
                        ' {"app-token":"***","userId":"42","USERTOKEN":"***"}.
                        Dim abc As String = JsonConvert.SerializeObject(HeaderData.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", HeaderData.Headers(k))))
                        log.headerData = abc
                        MobileapptransactioLog(log)
                        Return doctorleave
                    Else
                        '//* code for invalid usertoken*//
                        doctorleave.errorinfo.code = 101
                        ' This branch does not return directly; control falls through to the
                        ' shared Return after the outer If.
                        doctorleave.errorinfo.message = "authentication failed"
                        doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                        doctorleave.success = False
                        doctorleave.data = Nothing
                    End If

                Else
                    '//* code for invalid token*//
                    doctorleave.errorinfo.code = 101
                    doctorleave.errorinfo.message = "authentication failed"
                    doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                    doctorleave.success = False
                    doctorleave.data = Nothing
                End If
            Else
                doctorleave.success = True
                doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
                doctorleave.data = Nothing
                doctorleave.errorinfo = Nothing
            End If
            Return doctorleave
        Catch ex As Exception
            ' Records the method name, exception message, request URL and exception source; the
            ' stack trace is not recorded.
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            ' Success paths set errorinfo to Nothing before logging, so it is rebuilt from a fresh
            ' response object before the 500 code is written into it.
            If doctorleave.errorinfo Is Nothing Then doctorleave.errorinfo = New DoctorLeaveListResponse().errorinfo
            doctorleave.errorinfo.code = 500
            doctorleave.errorinfo.message = "Internal server error"
            doctorleave.apiVersion = AssemblyInfo.GetVersionNumber()
            doctorleave.success = False
            doctorleave.data = Nothing
            Return doctorleave
        End Try
    End Function
#End Region


#Region "Package"

    ''' <summary>
    ''' Returns the hospital's saved packages that allow at least one booking per day. It uses the
    ''' same authentication sequence and error codes as the doctor list, and an empty result still
    ''' reports success with no package entries.
    ''' </summary>
    Public Function GetPackageList(packageListRequest As PackageListRequest) As PackageListResponse Implements IPatientAPI.GetPackageList
        Dim _genFun As New GenFunction
        Dim IsValidToken As Boolean = False
        Dim IsValidUserTokan As Boolean
        Dim packageList As New PackageListResponse
        Try
            '//* capture header data *//
            Dim HeaderData As HttpRequestMessageProperty
            Dim AppToken As String
            Dim UserId As String
            Dim UserToken As String
            HeaderData = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
            AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            UserId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
            UserToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
            '//***************//
            If IsNothing(AppToken) Then
                AppToken = ""
            End If
            If AppToken.Trim.Length <= 0 Then
                packageList.errorinfo.code = 101
                packageList.errorinfo.message = "authentication failed"
                packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                packageList.success = False
                packageList.data = Nothing
                Return packageList
            End If
            If AppToken.Trim.Length > 0 Then
                IsValidToken = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                If IsValidToken Then
                    IsValidUserTokan = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                    If IsValidUserTokan Then
                        Dim dtUserData = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(UserId, UserToken)
                        If dtUserData.Rows.Count > 0 Then
                            ' In Visual Basic, comparing Nothing with "" using = gives True, so a
                            ' missing hospital code is rejected here as well as an empty one.
                            If packageListRequest.HospitalCode = "" Then
                                packageList.errorinfo.code = 102
                                packageList.errorinfo.message = "Invalid Hospital Code"
                                packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                                packageList.success = False
                                packageList.data = Nothing
                                Return packageList
                            End If
                            Dim dtPackage As DataTable

                            ' Loads every saved package for the hospital; CheckPackageAvailability
                            ' reuses the same call to read a package's daily limit.
                            dtPackage = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetSavedPackages(packageListRequest.HospitalCode)
                            ' Keeps only packages whose daily booking limit is greater than zero,
                            ' so a package with a limit of 0 is hidden from the list.
                            Dim bookablePackages As DataRow() = dtPackage.Select("[PPN_NOBOOKINGPERDAY] > 0")
                            If bookablePackages.Length > 0 Then
                                ' CopyToDataTable throws when given an empty array, so the empty
                                ' case uses Clone instead, which keeps the column schema but has
                                ' zero rows.
                                dtPackage = bookablePackages.CopyToDataTable
                            Else
                                dtPackage = dtPackage.Clone()
                            End If

                            If Not IsNothing(dtPackage) Then
                                If dtPackage.Rows.Count > 0 Then
                                    packageList.data.packageListdtl = New List(Of PackageListdtl)
                                    For Each row As DataRow In dtPackage.Rows
                                        ' In Visual Basic, concatenating a column value with ""
                                        ' turns DBNull into an empty string, so missing values are
                                        ' sent as "". The amount is also sent as text.
                                        packageList.data.packageListdtl.Add(New PackageListdtl() With
                                                                         {
                                                                         .package_Code = row("pk_code") & "",
                                                                         .package_desc = row("pkc_desc") & "",
                                                                         .packageName = row("ppc_packageportalname") & "",
                                                                         .amount = row("pkn_amount") & "",
                                                                         .package_details = row("ppc_packageportaldetails") & ""
                                                                         })
                                    Next
                                End If
                                ' Success is reported whether or not any package passed the
                                ' booking-limit filter.
                                packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                                packageList.success = True
                                packageList.errorinfo = Nothing

                                Dim log As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                                log.APINAME = "GetPackageList"
                                log.PUNSLONO = UserId
                                log.MH_CODE = packageListRequest.HospitalCode
                                log.DESCRIPTION = "/v1/patient/packageList"


                                ' Builds the same masked header snapshot as the doctor list.
                                Dim abc As String = JsonConvert.SerializeObject(HeaderData.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", HeaderData.Headers(k))))
                                log.headerData = abc
                                MobileapptransactioLog(log)
                                Return packageList
                            Else
                                packageList.errorinfo.code = 102
                                packageList.errorinfo.message = "internal server error"
                                packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                                packageList.success = False
                            End If
                            Return packageList
                        Else
                            ' Reached when the userId does not match the user token.
                            packageList.errorinfo.code = 101
                            packageList.errorinfo.message = "authentication failed"
                            packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                            packageList.success = False
                            packageList.data = Nothing
                        End If

                    Else
                        packageList.errorinfo.code = 101
                        packageList.errorinfo.message = "authentication failed"
                        packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                        packageList.success = False
                        packageList.data = Nothing
                    End If
                Else
                    packageList.errorinfo.code = 101
                    packageList.errorinfo.message = "authentication failed"
                    packageList.apiVersion = AssemblyInfo.GetVersionNumber()
                    packageList.success = False
                    packageList.data = Nothing
                End If
            End If
            Return packageList
        Catch ex As Exception
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            If packageList.errorinfo Is Nothing Then packageList.errorinfo = New PackageListResponse().errorinfo
            packageList.errorinfo.code = 500
            packageList.errorinfo.message = "Internal server error"
            packageList.apiVersion = AssemblyInfo.GetVersionNumber()
            packageList.success = False
            packageList.data = Nothing
            Return packageList
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a package can still be booked on a given date by comparing the bookings
    ''' already made against the package's daily limit. Both the hospital code and the package code
    ''' are required and are checked in that order.
    ''' </summary>
    Public Function CheckPackageAvailability(PackageAvailabilityRequest As PackageAvailabilityRequest) As PackageAvailabilityResponse Implements IPatientAPI.CheckPackageAvailability
        Dim response As New PackageAvailabilityResponse
        Dim IsValidToken As Boolean = False
        Dim IsValidUserTokan As Boolean

        Dim _genFun As New GenFunction
        Try

            '//* capture header data *//
            Dim HeaderData As HttpRequestMessageProperty
            Dim AppToken As String
            Dim UserId As String
            Dim UserToken As String
            HeaderData = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
            AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            UserId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
            UserToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
            '//***************//
            If IsNothing(AppToken) Then
                AppToken = ""
            End If
            If AppToken.Trim.Length <= 0 Then
                response.errorinfo.code = 101
                response.errorinfo.message = "authentication failed"
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                Return response
            End If

            If AppToken.Trim.Length > 0 Then
                IsValidToken = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                If IsValidToken Then
                    IsValidUserTokan = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                    If IsValidUserTokan Then
                        Dim dtUserData = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(UserId, UserToken)
                        If dtUserData.Rows.Count > 0 Then
                            If PackageAvailabilityRequest.HospitalCode = "" Then
                                response.errorinfo.code = 102
                                response.errorinfo.message = "Invalid Hospital Code"
                                response.apiVersion = AssemblyInfo.GetVersionNumber()
                                response.success = False
                                response.data = Nothing
                                Return response
                            End If
                            ' The Nothing-or-empty rule for the hospital code applies here too. A
                            ' request missing both codes reports the hospital error, because that
                            ' check runs first.
                            If PackageAvailabilityRequest.Pack_Code = "" Then
                                response.errorinfo.code = 102
                                response.errorinfo.message = "Invalid Package Code"
                                response.apiVersion = AssemblyInfo.GetVersionNumber()
                                response.success = False
                                response.data = Nothing
                                Return response
                            End If
                            Dim BookingDate As DateTime
                            ' The date is parsed as day, month and four-digit year separated by
                            ' slashes. When BookingDate is empty, the variable keeps its default
                            ' DateTime value (midnight on 1 January of year 1), and that value is
                            ' what the count query receives.
                            If (Not String.IsNullOrEmpty(PackageAvailabilityRequest.BookingDate)) Then
                                _genFun.ConvertToDate(PackageAvailabilityRequest.BookingDate, BookingDate, "dd/MM/yyyy")
                            End If

                            ' The number of bookings already recorded for this package, hospital
                            ' and date.
                            Dim existBooking As Integer = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().CheckAvailabiltyofPackage(PackageAvailabilityRequest.Pack_Code, PackageAvailabilityRequest.HospitalCode, BookingDate)

                            ' Builds a DataTable filter expression in which single quotes in the
                            ' code are doubled so they stay inside the string literal. For
                            ' example, the package code A'1 becomes [PK_CODE]='A''1'.
                            Dim auth_Code As String = String.Concat("[PK_CODE]='", PackageAvailabilityRequest.Pack_Code.Replace("'", "''"), "'")
                            Dim dtPackage As DataTable
                            dtPackage = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetSavedPackages(PackageAvailabilityRequest.HospitalCode)
                            ' Select returns an empty array when no package matches; only the
                            ' first match's limit is used.
                            Dim dr As DataRow() = dtPackage.Select(auth_Code)
                            ' maxBooking stays 0 when the package is not among the hospital's
                            ' saved packages, so the comparison below reports UnAvailable for any
                            ' booking count of zero or more.
                            Dim maxBooking As Integer = 0
                            If Not IsNothing(dr) AndAlso dr.Count > 0 Then
                                ' CInt on a DBNull limit would throw, and the Catch block reports
                                ' that as a 500.
                                maxBooking = CInt(dr(0)("PPN_NOBOOKINGPERDAY"))
                            End If

                            ' The comparison is strictly less than. With a daily limit of 5, four
                            ' existing bookings give Available and five give UnAvailable.
                            If existBooking < maxBooking Then
                                response.data.packStatus = "Available"
                            Else
                                response.data.packStatus = "UnAvailable"
                            End If

                            response.apiVersion = AssemblyInfo.GetVersionNumber()
                            response.success = True
                            response.errorinfo = Nothing

                            Dim log As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                            log.APINAME = "CheckPackageAvailability"
                            log.PUNSLONO = UserId
                            log.MH_CODE = PackageAvailabilityRequest.HospitalCode
                            log.DESCRIPTION = "/v1/patient/checkPackageAvailabilty"


                            Dim abc As String = JsonConvert.SerializeObject(HeaderData.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", HeaderData.Headers(k))))
                            log.headerData = abc
                            MobileapptransactioLog(log)
                            Return response
                        Else
                            ' Reached when the userId does not match the user token; data is left
                            ' as it is, and the shared Return below sends the response.
                            response.errorinfo.code = 101
                            response.errorinfo.message = "authentication failed"
                            response.apiVersion = AssemblyInfo.GetVersionNumber()
                            response.success = False
                        End If
                        Return response
                    Else
                        '//* code for invalid usertoken*//
                        response.errorinfo.code = 101
                        response.errorinfo.message = "authentication failed"
                        response.apiVersion = AssemblyInfo.GetVersionNumber()
                        response.success = False
                        response.data = Nothing
                    End If

                Else
                    '//* code for invalid token*//
                    response.errorinfo.code = 101
                    response.errorinfo.message = "authentication failed"
                    response.apiVersion = AssemblyInfo.GetVersionNumber()
                    response.success = False
                    response.data = Nothing

                End If
            Else
                response.success = True
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = Nothing
                response.errorinfo = Nothing
            End If
            Return response
        Catch ex As Exception
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            ' errorinfo is Nothing here only when the exception happened after the success fields
            ' were set, for example during logging.
            If response.errorinfo Is Nothing Then response.errorinfo = New PackageAvailabilityResponse().errorinfo
            response.errorinfo.code = 500
            response.errorinfo.message = "Internal server error"
            response.apiVersion = AssemblyInfo.GetVersionNumber()
            response.success = False
            response.data = Nothing
            Return response
        End Try
    End Function

#End Region

End Class
End Namespace
