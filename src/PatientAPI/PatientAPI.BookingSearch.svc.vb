' Runs the booking search of the patient web service. It first checks three request headers, an
' app token, a user token and a user id, and only then looks up hospitals, departments or doctors
' through PortalUserBLL. The body's context field picks the scope and its sort field the order,
' and at most ten rows per list are copied into a SearchAll envelope. Error replies set success to
' False with code 101 for failed authentication, 102 for missing or rejected input, and 500 for
' any exception. Only the combined "all" search writes a transaction log entry before it returns.
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports paytm
Imports System.IO
Imports System.Web.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography.X509Certificates

Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

#Region "Misc APIs"

    ''' <summary>
    ''' Builds the envelope along one of several paths. A context that matches no branch, or "all"
    ''' with a sort other than asc or desc, reaches the final Return with no field set by this
    ''' method.
    ''' </summary>
    Public Function Search(ByVal searchList As SearchListAll) As SearchAll Implements IPatientAPI.Search
        Dim searchResult As New SearchAll
        Dim hospitalList As New HospitalData
        Dim departmentList As New DepartmentData
        Dim doctorList As New DoctorData
        Try
            ' Assigning Nothing to a Boolean gives False, so both validation flags start out
            ' False.
            Dim isAppVal As Boolean = Nothing
            Dim isUserVal As Boolean
            Dim dt_valid_id As DataTable
            ' count is reused. It first tallies the two input checks that pass, and later each
            ' single-context branch sets it to 0 or 1 to mark whether that branch's code field was
            ' left out of the request.
            Dim count As Integer = 0
            Dim applicationName = "PatientApp"
            ' The HTTP request property carries the incoming headers; it is kept here for the
            ' header log that the "all" branch writes.
            Dim currentRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            ' An absent header reads as Nothing. Only app-token is turned into an empty string
            ' below; userToken and userId are handed to the checks as read.
            Dim app_token As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
            Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
            Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userId")

            If IsNothing(app_token) Then
                app_token = ""
            End If
            ' A blank or whitespace-only app token skips every lookup and falls through to the 101
            ' reply near the end of the method.
            If app_token.Trim.Length > 0 Then
                ' Tokens are checked in order, app first and then user, each against its own token
                ' kind. A False at either step gives the same 101 reply, so a caller cannot tell
                ' which check failed.
                isAppVal = New PortalUserBLL().VerifyAppToken(app_token, "AppToken")
                If isAppVal = True Then
                    isUserVal = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                    If isUserVal = True Then
                        ' The user id must belong to the user token. Any returned row counts as a
                        ' match, and an empty table leads to the 101 reply.
                        dt_valid_id = New PortalUserBLL().VerifyUserId(userId, userToken)
                        If dt_valid_id.Rows.Count > 0 Then
                            ' Base image path for the patient app; it is used only to build doctor
                            ' picture URLs in the combined search.
                            Dim getimagepath As String = New PortalUserBLL().GetImagePath(applicationName)
                            ' sort and context are each tested for Nothing before their blank
                            ' test, so Trim never runs on Nothing. All four failures give the same
                            ' 102 "Please enter a search term!" reply and return at once.
                            If searchList.sort Is Nothing Then
                                searchResult.errorinfo.code = 102
                                searchResult.errorinfo.message = "Please enter a search term!"
                                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                searchResult.success = False
                                searchResult.data = Nothing
                                Return searchResult
                            End If
                            If searchList.sort.Trim.Length = 0 Then
                                searchResult.errorinfo.code = 102
                                searchResult.errorinfo.message = "Please enter a search term!"
                                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                searchResult.success = False
                                searchResult.data = Nothing
                                Return searchResult
                            End If
                            ' count reaches 2 only after both sort and context have passed their
                            ' checks.
                            count = count + 1
                            If searchList.context Is Nothing Then
                                searchResult.errorinfo.code = 102
                                searchResult.errorinfo.message = "Please enter a search term!"
                                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                searchResult.success = False
                                searchResult.data = Nothing
                                Return searchResult
                            End If
                            If searchList.context.Trim.Length = 0 Then
                                searchResult.errorinfo.code = 102
                                searchResult.errorinfo.message = "Please enter a search term!"
                                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                searchResult.success = False
                                searchResult.data = Nothing
                                Return searchResult
                            End If
                            count = count + 1
                            If count >= 2 Then
                                ' The combined search needs context "all" in any letter case, and
                                ' sort equal to asc or desc ignoring case. For example, sort
                                ' "Desc" passes but "descending" does not.
                                If searchList.context.ToLower = "all" And (searchList.sort.ToLower = "asc" Or searchList.sort.ToLower = "desc") Then
                                    ' All three tables start as empty DataTables, so a lookup that
                                    ' is skipped yields zero rows rather than Nothing.
                                    Dim dt_doctor As New DataTable

                                    Dim dt_department As DataTable

                                    Dim dt_hospital As New DataTable
                                    dt_department = New DataTable

                                    ' In VB, a String compared with "" is also equal when it is
                                    ' Nothing, so an omitted or an empty hospitalCode both run the
                                    ' hospital lookup. A non-empty code leaves the hospital list
                                    ' empty.
                                    If searchList.hospitalCode = "" Then
                                        ' Hospitals are filtered by the doctor and department
                                        ' codes. The query is trimmed and upper-cased, and a
                                        ' Nothing query raises an exception that ends in the 500
                                        ' reply.
                                        dt_hospital = New PortalUserBLL().GetHospitalListSearchForAPI(searchList.doctorCode, searchList.departmentCode, searchList.sort, searchList.query.Trim.ToUpper)

                                    End If
                                    ' The department and doctor lookups follow the same rule: each
                                    ' runs only when its own code is Nothing or empty, and is
                                    ' filtered by the other two codes.
                                    If searchList.departmentCode = "" Then
                                        dt_department = New PortalUserBLL().GetDepartmentListSearchForAPI(searchList.hospitalCode, searchList.doctorCode, searchList.sort, searchList.query.Trim.ToUpper)

                                    End If
                                    If searchList.doctorCode = "" Then

                                        dt_doctor = New PortalUserBLL().GetDoctorListSearchForAPI(searchList.hospitalCode, searchList.departmentCode, searchList.sort, searchList.query.Trim.ToUpper)

                                    End If
                                    ' Taken only when all three lookups returned Nothing, since
                                    ' skipped lookups keep the empty tables created above. The
                                    ' lists then come from the containers made at the top of the
                                    ' method, which nothing has been added to.
                                    If dt_hospital Is Nothing And dt_department Is Nothing And dt_doctor Is Nothing Then
                                        searchResult.success = True
                                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                        searchResult.message = ""
                                        searchResult.errorinfo = Nothing
                                        searchResult.data.hospitalList = hospitalList.hospitalList
                                        searchResult.data.departmentList = departmentList.departmentList
                                        searchResult.data.doctorList = doctorList.doctorList
                                    Else
                                        searchResult.success = True
                                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                        searchResult.message = ""
                                        searchResult.errorinfo = Nothing
                                        ' length caps each list at the first ten rows, in the
                                        ' order the lookup returned them. For example, 25 rows
                                        ' give indexes 0 to 9, 3 rows give 0 to 2, and 0 rows
                                        ' leave the loop unrun.
                                        Dim length As Integer
                                        If dt_hospital IsNot Nothing Then
                                            If dt_hospital.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_hospital.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim hospital As New HospitalList
                                                ' Appending "" turns a DBNull or Nothing cell into a
                                                ' String before Trim, so a missing column value
                                                ' becomes an empty field instead of an exception.
                                                hospital.hospitalCode = (dt_hospital.Rows(i)("hospitalcode") & "").Trim
                                                hospital.hospitalName = (dt_hospital.Rows(i)("hospitalname") & "").Trim
                                                hospital.hospitalShortCode = (dt_hospital.Rows(i)("hospitalshortname") & "").Trim
                                                hospital.hospitalAddress = (dt_hospital.Rows(i)("hospitaladdress") & "").Trim
                                                hospital.iconUrl = (dt_hospital.Rows(i)("MHC_IMAGEPATH") & "").Trim
                                                hospitalList.hospitalList.Add(hospital)
                                            Next
                                            searchResult.data.hospitalList = hospitalList.hospitalList
                                        Else
                                            ' Reached only when the hospital lookup itself
                                            ' returned Nothing. The reply then carries the
                                            ' container's list, to which no hospital has been
                                            ' added.
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.hospitalList = hospitalList.hospitalList
                                        End If

                                        ' Department rows get the same ten-row cap and the same
                                        ' DBNull-to-empty handling as hospitals.
                                        If dt_department IsNot Nothing Then
                                            If dt_department.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_department.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim department As New DepartmentList
                                                department.departmentCode = (dt_department.Rows(i)("dp_code") & "").Trim
                                                department.departmentName = (dt_department.Rows(i)("dpc_desc") & "").Trim
                                                department.departmentShortCode = (dt_department.Rows(i)("dpc_alias") & "").Trim
                                                department.iconUrl = (dt_department.Rows(i)("DPC_IMAGEPATH") & "").Trim
                                                departmentList.departmentList.Add(department)
                                            Next
                                            searchResult.data.departmentList = departmentList.departmentList
                                        Else
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.departmentList = departmentList.departmentList
                                        End If

                                        ' Doctor rows get the same ten-row cap; only the image
                                        ' fields below need their own DBNull test.
                                        If dt_doctor IsNot Nothing Then
                                            If dt_doctor.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_doctor.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim doctor As New DoctorrListt
                                                doctor.doctorCode = (dt_doctor.Rows(i)("do_code") & "").Trim
                                                doctor.doctorName = (dt_doctor.Rows(i)("doc_name") & "").Trim
                                                doctor.doctorShortName = (dt_doctor.Rows(i)("doc_alias") & "").Trim
                                                doctor.description = (dt_doctor.Rows(i)("doc_qual") & "").Trim
                                                ' Only doctors with a stored image get URLs. The
                                                ' prefix that getdoctorpath returns for the app
                                                ' image path and the doctor's code is joined to the
                                                ' stored image value, and the thumbnail and full URL
                                                ' are set to the same string.
                                                If IsDBNull(dt_doctor.Rows(i)("doc_imagepath")) = False Then
                                                    doctor.dpThumbUrl = getdoctorpath(getimagepath, doctor.doctorCode) + (dt_doctor.Rows(i)("doc_imagepath") & "").Trim
                                                    doctor.dpUrl = getdoctorpath(getimagepath, doctor.doctorCode) + (dt_doctor.Rows(i)("doc_imagepath") & "").Trim
                                                Else
                                                    doctor.dpThumbUrl = ""
                                                    doctor.dpUrl = ""
                                                End If
                                                ' Rating and review count are read as trimmed text
                                                ' from the stored values.
                                                doctor.rating = (dt_doctor.Rows(i)("don_avgreview") & "").Trim
                                                doctor.reviewCount = (dt_doctor.Rows(i)("don_reviewtotcount") & "").Trim
                                                doctorList.doctorList.Add(doctor)
                                            Next
                                            searchResult.data.doctorList = doctorList.doctorList
                                        Else
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.doctorList = doctorList.doctorList
                                        End If
                                    End If

                                    ' The log entry is written only on this combined-search path,
                                    ' after all three lists are filled, and it records the
                                    ' endpoint path it serves.
                                    Dim transactionLog As New MobappTransactionLog()
                                    transactionLog.APINAME = "Search"
                                    transactionLog.DESCRIPTION = "/v1/booking/search"
                                    Dim strlogHeaders As String
                                    ' Each header name maps to its value in one JSON object.
                                    ' AllKeys holds each name once, so ToDictionary never meets a
                                    ' duplicate key. Every header but the app and user tokens
                                    ' is stored.
                                    strlogHeaders = JsonConvert.SerializeObject(currentRequest.Headers.AllKeys.Where(Function(x) Not String.Equals(x, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(x, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Of String, String)(Function(x) x, Function(x) currentRequest.Headers(x)))
                                    transactionLog.headerData = strlogHeaders
                                    ' The log call comes before Return, so an exception while
                                    ' logging ends in the 500 reply instead of the search results.
                                    MobileapptransactioLog(transactionLog)
                                    Return searchResult
                                ElseIf searchList.context.ToLower = "hospital" Then
                                    ' The hospital lookup runs before the code check, so the query
                                    ' is made even when the request is then rejected.
                                    Dim dt_hospital As DataTable = New PortalUserBLL().GetHospitalListSearchForAPI(searchList.doctorCode, searchList.departmentCode, searchList.sort, searchList.query.Trim.ToUpper)
                                    ' Only an omitted hospitalCode (Nothing) allows results.
                                    ' Unlike the combined search, an empty string counts as
                                    ' present here, so hospitalCode "" and hospitalCode "H1" both
                                    ' end in the 102 "Invalid request" reply.
                                    If searchList.hospitalCode Is Nothing Then
                                        count = 0
                                    ElseIf searchList.hospitalCode.Length = 0 Then
                                        count = 1
                                    Else
                                        count = 1
                                    End If
                                    If count = 0 Then
                                        ' A Nothing table still gives a success reply, with an
                                        ' empty hospital list and the other two lists set to
                                        ' Nothing.
                                        If dt_hospital Is Nothing Then
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.hospitalList = hospitalList.hospitalList
                                            searchResult.data.departmentList = Nothing
                                            searchResult.data.doctorList = Nothing
                                        Else
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            Dim length As Integer
                                            ' Same ten-row cap as in the combined search.
                                            If dt_hospital.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_hospital.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim hospital As New HospitalList
                                                hospital.hospitalCode = (dt_hospital.Rows(i)("hospitalcode") & "").Trim
                                                hospital.hospitalName = (dt_hospital.Rows(i)("hospitalname") & "").Trim
                                                hospital.hospitalShortCode = (dt_hospital.Rows(i)("hospitalshortname") & "").Trim
                                                hospital.hospitalAddress = (dt_hospital.Rows(i)("hospitaladdress") & "").Trim
                                                hospital.iconUrl = (dt_hospital.Rows(i)("MHC_IMAGEPATH") & "").Trim
                                                hospitalList.hospitalList.Add(hospital)
                                            Next
                                            ' Lists outside the chosen context are set to Nothing
                                            ' rather than left empty, whereas the combined search
                                            ' fills all three.
                                            searchResult.data.hospitalList = hospitalList.hospitalList
                                            searchResult.data.departmentList = Nothing
                                            searchResult.data.doctorList = Nothing
                                        End If
                                    Else
                                        ' The rejection sets data to Nothing. No transaction log
                                        ' is written on this or any other single-context path.
                                        searchResult.success = False
                                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                        searchResult.message = ""
                                        searchResult.errorinfo.code = 102
                                        searchResult.errorinfo.message = "Invalid request"
                                        searchResult.data = Nothing
                                    End If
                                End If

                                ' This is a separate If rather than an ElseIf, so it is still
                                ' evaluated after the hospital branch. Since context can equal
                                ' only one of these strings, at most one branch runs.
                                If searchList.context.ToLower = "department" Then
                                    ' Departments are filtered by the hospital and doctor codes.
                                    ' As with hospitals, the lookup runs before departmentCode is
                                    ' checked.
                                    Dim dt_department As DataTable = New PortalUserBLL().GetDepartmentListSearchForAPI(searchList.hospitalCode, searchList.doctorCode, searchList.sort, searchList.query.Trim.ToUpper)
                                    ' departmentCode follows the hospital rule: only Nothing
                                    ' allows the list, and any string, including an empty one,
                                    ' gives 102 "Invalid Request".
                                    If searchList.departmentCode Is Nothing Then
                                        count = 0
                                    ElseIf searchList.departmentCode.Length = 0 Then
                                        count = 1
                                    Else
                                        count = 1
                                    End If
                                    If count = 0 Then
                                        If dt_department Is Nothing Then
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.departmentList = departmentList.departmentList
                                            searchResult.data.hospitalList = Nothing
                                            searchResult.data.doctorList = Nothing
                                        Else
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            Dim length As Integer
                                            ' Same ten-row cap for departments.
                                            If dt_department.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_department.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim department As New DepartmentList
                                                department.departmentCode = (dt_department.Rows(i)("dp_code") & "").Trim
                                                department.departmentName = (dt_department.Rows(i)("dpc_desc") & "").Trim
                                                department.departmentShortCode = (dt_department.Rows(i)("dpc_alias") & "").Trim
                                                department.iconUrl = (dt_department.Rows(i)("DPC_IMAGEPATH") & "").Trim
                                                departmentList.departmentList.Add(department)
                                            Next
                                            ' Only the department list is returned; the hospital
                                            ' and doctor lists are Nothing.
                                            searchResult.data.departmentList = departmentList.departmentList
                                            searchResult.data.hospitalList = Nothing
                                            searchResult.data.doctorList = Nothing
                                        End If
                                    Else
                                        searchResult.success = False
                                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                        searchResult.message = ""
                                        searchResult.errorinfo.code = 102
                                        searchResult.errorinfo.message = "Invalid Request"
                                        searchResult.data = Nothing
                                    End If
                                End If

                                ' Doctor branch; it mirrors the department branch, except for how
                                ' the picture fields are filled.
                                If searchList.context.ToLower = "doctor" Then

                                    ' Doctors are filtered by the hospital and department codes,
                                    ' so a request can narrow the doctor list while leaving
                                    ' doctorCode out.
                                    Dim dt_doctor As DataTable = New PortalUserBLL().GetDoctorListSearchForAPI(searchList.hospitalCode, searchList.departmentCode, searchList.sort, searchList.query.Trim.ToUpper)
                                    ' Only an omitted doctorCode allows results; an empty or
                                    ' filled doctorCode leads to the 102 reply.
                                    If searchList.doctorCode Is Nothing Then
                                        count = 0
                                    ElseIf searchList.doctorCode.Length = 0 Then
                                        count = 1
                                    Else
                                        count = 1
                                    End If
                                    If count = 0 Then
                                        If dt_doctor Is Nothing Then
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            searchResult.data.doctorList = doctorList.doctorList
                                            searchResult.data.departmentList = Nothing
                                            searchResult.data.hospitalList = Nothing
                                        Else
                                            searchResult.success = True
                                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                            searchResult.message = ""
                                            searchResult.errorinfo = Nothing
                                            Dim length As Integer
                                            If dt_doctor.Rows.Count >= 10 Then
                                                length = 10
                                            Else
                                                length = dt_doctor.Rows.Count
                                            End If
                                            For i = 0 To length - 1
                                                Dim doctor As New DoctorrListt
                                                doctor.doctorCode = (dt_doctor.Rows(i)("do_code") & "").Trim
                                                doctor.doctorName = (dt_doctor.Rows(i)("doc_name") & "").Trim
                                                doctor.doctorShortName = (dt_doctor.Rows(i)("doc_alias") & "").Trim
                                                doctor.description = (dt_doctor.Rows(i)("doc_qual") & "").Trim
                                                ' Both picture URLs take the stored image value as
                                                ' it is, without the getdoctorpath prefix that the
                                                ' combined search adds. A DBNull image becomes an
                                                ' empty string through the concatenation.
                                                doctor.dpThumbUrl = (dt_doctor.Rows(i)("doc_imagepath") & "").Trim
                                                doctor.dpUrl = (dt_doctor.Rows(i)("doc_imagepath") & "").Trim
                                                doctor.rating = (dt_doctor.Rows(i)("don_avgreview") & "").Trim
                                                doctor.reviewCount = (dt_doctor.Rows(i)("don_reviewtotcount") & "").Trim
                                                doctorList.doctorList.Add(doctor)
                                            Next
                                            searchResult.data.doctorList = doctorList.doctorList
                                            searchResult.data.departmentList = Nothing
                                            searchResult.data.hospitalList = Nothing
                                        End If
                                    Else
                                        ' Rejection sets data to Nothing and reports 102 "Invalid
                                        ' Request".
                                        searchResult.errorinfo.code = 102
                                        searchResult.errorinfo.message = "Invalid Request"
                                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                        searchResult.success = False
                                        searchResult.data = Nothing
                                    End If
                                End If
                            Else
                                searchResult.errorinfo.code = 102
                                searchResult.errorinfo.message = "Please enter a search term!"
                                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                                searchResult.success = False
                                searchResult.data = Nothing
                            End If
                        Else
                            ' Each failed step of the authentication chain, from user id back to
                            ' app token, gives the same 101 reply with data set to Nothing.
                            searchResult.errorinfo.code = 101
                            searchResult.errorinfo.message = "Authentication Failed"
                            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                            searchResult.success = False
                            searchResult.data = Nothing
                        End If
                    Else
                        searchResult.errorinfo.code = 101
                        searchResult.errorinfo.message = "Authentication Failed"
                        searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                        searchResult.success = False
                        searchResult.data = Nothing
                    End If
                Else
                    searchResult.errorinfo.code = 101
                    searchResult.errorinfo.message = "Authentication Failed"
                    searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                    searchResult.success = False
                    searchResult.data = Nothing
                End If
            Else
                searchResult.errorinfo.code = 101
                searchResult.errorinfo.message = "Authentication Failed"
                searchResult.apiVersion = AssemblyInfo.GetVersionNumber
                searchResult.success = False
                searchResult.data = Nothing
            End If
            ' Replies built inside the authentication chain and every single-context result return
            ' here. Only the combined search and the early input checks return sooner.
            Return searchResult
        Catch ex As Exception
            ' The log line holds the method name, the exception message, the raw request URL read
            ' through HttpContext.Current, and the exception source.
            _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + System.Web.HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            ' A fresh SearchAll replaces the partly filled one, so no lists built before the
            ' exception appear in the 500 reply.
            searchResult = New SearchAll
            searchResult.errorinfo.code = 500
            searchResult.errorinfo.message = "Internal Server Error"
            searchResult.apiVersion = AssemblyInfo.GetVersionNumber
            searchResult.success = False
            searchResult.data = Nothing
            Return searchResult
        End Try

    End Function


#End Region

End Class
End Namespace
