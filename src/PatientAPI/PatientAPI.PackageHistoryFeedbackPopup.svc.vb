Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlDataLayer
Imports Razorpay
Imports System.Web.Script.Serialization
Imports Cylaza.Sysatro.RestAPI.PatientAPI.PaytmCheckSum
Imports System.Web
Namespace PatientAPI

    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Lists the package bookings of the calling user at one hospital. Authentication runs in
        ''' three steps: the app token, the user token, and then the pair of userId and userToken.
        ''' The history is then fetched and narrowed in memory to the member's patient number or
        ''' member serial. Each remaining row becomes one packageHistorydtl entry with a derived
        ''' status and bill flag.
        ''' </summary>
        Public Function PackageHistory(packageHistoryrequest As PackageHistoryRequest) As PackageHistoryResponse Implements IPatientAPI.PackageHistory
            Dim patient As New PackageHistoryResponse
            Dim tokenstatus As Boolean = False
            Dim calcswnpt_no As String

            Dim getcon As New GenFunction
            Try
                Dim requestProperty As HttpRequestMessageProperty
                ' The property is kept so the request headers can be logged once the history has
                ' been built.
                requestProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")



                ' An absent app-token becomes "" so that the Trim below cannot throw on Nothing.
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim().Length <= 0 Then
                    patient.errorinfo.code = 101
                    patient.errorinfo.message = "authentication failed"
                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                    patient.success = False
                    patient.data = Nothing
                    Return patient
                End If
                If appToken.Trim().Length > 0 Then
                    ' One verifier serves both token kinds, and its second argument selects
                    ' whether an app token or a user token is being checked.
                    tokenstatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    If (tokenstatus) Then
                        Dim tokenuserstatus As Boolean = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (tokenuserstatus) Then
                            ' The user must match a row for the given userToken. A Nothing table
                            ' here would throw on Rows and end as a 500.
                            Dim tabIdExist As DataTable = New PortalUserBLL().VerifyUserId(userId, userToken)
                            If tabIdExist.Rows.Count > 0 Then

                                ' In Visual Basic a Nothing string compares equal to "", so a
                                ' missing HospitalCode is rejected here as well as an empty one.
                                If packageHistoryrequest.HospitalCode = "" Then
                                    patient.errorinfo.code = 102
                                    patient.errorinfo.message = "Invalid Hospital Code"
                                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                    patient.success = False
                                    patient.data = Nothing
                                    Return patient
                                End If
                                ' This returns every booking for the user at the hospital. The
                                ' filter built below narrows it to one member.
                                Dim Tabpackhist As DataTable = New PortalUserBLL().GetPackageBookingHistory(userId, packageHistoryrequest.HospitalCode)
                                Dim condition As String = ""

                                ' A Nothing history goes to the 102 branch. An empty history skips
                                ' the mapping but is still reported as success, and
                                ' packageHistorydtl is then never assigned.
                                If Not IsNothing(Tabpackhist) Then
                                    If Tabpackhist.Rows.Count > 0 Then
                                        ' The member is resolved to a patient number. The first
                                        ' row's PT_NO decides which filter is used.
                                        Dim Tabspt As DataTable = New PortalUserBLL().GetpatientID(userId, packageHistoryrequest.memberID)
                                        If userId <> "" Then
                                            ' condition is a DataTable.Select filter expression.
                                            ' For userId "42" it begins " PUN_SLNO=42", and userId
                                            ' is inserted unquoted.
                                            condition += " PUN_SLNO=" + userId.Trim() + ""
                                        End If

                                        ' When the member has no patient row, the filter stays on
                                        ' the user alone and every booking of that user at the
                                        ' hospital is listed.
                                        If Tabspt.Rows.Count > 0 Then
                                            calcswnpt_no = Tabspt.Rows(0)("PT_NO").ToString().Trim()
                                            Dim ptNo As String
                                            If calcswnpt_no <> "" Then

                                                ' With PT_NO "P100" the filter becomes " PUN_SLNO=42
                                                ' AND PT_NO='P100'". With a blank PT_NO and memberID
                                                ' "3" it becomes " PUN_SLNO=42 AND
                                                ' PPN_MEMBERSLNO=3". A non-numeric memberID makes
                                                ' CInt throw, which yields a 500.
                                                ptNo = calcswnpt_no
                                                condition += " AND PT_NO='" + ptNo.Trim() + "'"
                                            Else

                                                condition += " AND PPN_MEMBERSLNO=" & CInt(packageHistoryrequest.memberID.Trim()) & ""
                                            End If

                                        End If

                                        Dim foundRows As DataRow() = Tabpackhist.[Select](condition)
                                        ' CopyToDataTable throws on an empty row array. In that
                                        ' case Clone supplies an empty table with the same
                                        ' columns, so the loop simply runs zero times.
                                        Dim TabpackhistNew As DataTable = If(foundRows.Length > 0, foundRows.CopyToDataTable(), Tabpackhist.Clone())

                                        patient.data.packageHistorydtl = New List(Of packageHistorydtl)
                                        Dim status As String
                                        Dim billStatus As Boolean
                                        For Each DR As DataRow In TabpackhistNew.Rows
                                            ' PBC_CANCEL "N" gives Active, and then billStatus is
                                            ' False only when BILLSTAT is "BL". Any other
                                            ' PBC_CANCEL value gives Cancel with billStatus False.
                                            ' For example, N with BL gives Active and False, and N
                                            ' with any other status gives Active and True.
                                            If DR("PBC_CANCEL") = "N" Then
                                                status = "Active"
                                                If DR("BILLSTAT") = "BL" Then
                                                    billStatus = False
                                                Else
                                                    billStatus = True
                                                End If

                                            Else
                                                status = "Cancel"
                                                billStatus = False
                                            End If

                                            ' Appending "" turns every column into a string.
                                            ' Visual Basic concatenation treats DBNull as "", and
                                            ' billStatus becomes "True" or "False".
                                            patient.data.packageHistorydtl.Add(New packageHistorydtl() With {
                                        .package_Code = DR("PK_CODE") & "",
                                        .packageName = DR("PPC_PACKAGEPORTALNAME") & "",
                                        .patientID = DR("PT_NO") & "",
                                        .patientName = DR("PTC_PTNAME") & "",
                                        .bookingDate = DR("PBD_BOOKINGDATE") & "",
                                        .pack_slno = DR("PBC_SLNO") & "",
                                        .billStatus = billStatus & "",
                                        .prSlno = DR("PR_SLNO") & "",
                                        .Status = status & "",
                                        .Isnewpat = DR("PTC_NEWPATIENT") & ""
                                       })

                                        Next

                                    End If
                                    ' This success block runs for any non-Nothing history,
                                    ' including one with zero rows.
                                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                    patient.success = True
                                    patient.errorinfo = Nothing
                                    Dim mbtlog As New MobappTransactionLog
                                    mbtlog.APINAME = "PackageHistory"
                                    mbtlog.PUNSLONO = userId
                                    ' calcswnpt_no is assigned only when history rows and a
                                    ' patient row were both found. Otherwise the log gets no
                                    ' patient number.
                                    mbtlog.ptNo = calcswnpt_no
                                    mbtlog.MH_CODE = packageHistoryrequest.HospitalCode
                                    mbtlog.DESCRIPTION = "/v1/patient/packageHistory"
                                    ' The same header filtering as elsewhere applies: app-token
                                    ' and userToken are left out before the headers are serialised
                                    ' to JSON.
                                    Dim json As String = JsonConvert.SerializeObject(requestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestProperty.Headers(k)))
                                    mbtlog.headerData = json
                                    MobileapptransactioLog(mbtlog)
                                    Return patient
                                Else

                                    ' A Nothing history is reported as 102 with the text "internal
                                    ' server error", and no transaction log is written.
                                    patient.errorinfo.code = 102
                                    patient.errorinfo.message = "internal server error"
                                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                    patient.success = False

                                End If
                                Return patient
                            Else
                                ' A userId that does not belong to the userToken ends with 101 and
                                ' returns before the history is read.
                                patient.errorinfo.code = 101
                                patient.errorinfo.message = "authentication failed"
                                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                patient.success = False
                                Return patient
                            End If
                        Else
                            ' A user token that fails verification ends with 101.
                            patient.errorinfo.code = 101
                            patient.errorinfo.message = "authentication failed"
                            patient.apiVersion = AssemblyInfo.GetVersionNumber()
                            patient.success = False
                            patient.data = Nothing
                        End If
                    Else

                        ' An app token that fails verification ends with 101. This falls through
                        ' to the shared Return below.
                        patient.errorinfo.code = 101
                        patient.errorinfo.message = "authentication failed"
                        patient.apiVersion = AssemblyInfo.GetVersionNumber()
                        patient.success = False
                        patient.data = Nothing
                    End If
                Else

                    patient.success = True
                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                    patient.data = Nothing
                    patient.errorinfo = Nothing
                End If

                Return patient

            Catch ex As Exception
                ' Any exception, including a failing cast, CInt or Select filter, is logged with
                ' the method name and raw URL and answered with 500.
                getcon.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " & ex.Message + " exception path : " & HttpContext.Current.Request.RawUrl + " exception source : " & ex.Source, Nothing, "", "")
                ' The errorinfo instance comes from a new response object because success paths
                ' set it to Nothing.
                If patient.errorinfo Is Nothing Then patient.errorinfo = New PackageHistoryResponse().errorinfo
                patient.errorinfo.code = 500
                patient.errorinfo.message = "Internal server error"
                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                patient.success = False
                patient.data = Nothing
                Return patient
            End Try

        End Function
        ''' <summary>
        ''' Cancels one package booking for an authenticated user. It uses the same three-step token
        ''' and user check as PackageHistory, then requires the booking serial and new-patient flag,
        ''' and passes them with prSlno in a PackageBookingDTO to CancelPackage. The transaction log
        ''' is written before the result is examined.
        ''' </summary>
        Public Function PackageCancel(packageCancelRequest As PackageCancelRequest) As PackageCancelResponse Implements IPatientAPI.PackageCancel
            Dim patient As New PackageCancelResponse
            Dim tokenstatus As Boolean = False

            Dim getcon As New GenFunction
            Try
                Dim requestProperty As HttpRequestMessageProperty
                ' The property is kept for the transaction log written after the cancel call.
                requestProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")



                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim().Length <= 0 Then
                    patient.errorinfo.code = 101
                    patient.errorinfo.message = "authentication failed"
                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                    patient.success = False
                    patient.data = Nothing
                    Return patient
                End If
                If appToken.Trim().Length > 0 Then
                    tokenstatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    If (tokenstatus) Then
                        Dim tokenuserstatus As Boolean = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (tokenuserstatus) Then
                            Dim tabIdExist As DataTable = New PortalUserBLL().VerifyUserId(userId, userToken)
                            ' Here a Nothing table is treated the same as an empty one, so both
                            ' give 101 instead of throwing.
                            If IsNothing(tabIdExist) OrElse tabIdExist.Rows.Count <= 0 Then
                                patient.errorinfo.code = 101
                                patient.errorinfo.message = "authentication failed"
                                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                patient.success = False
                                patient.data = Nothing
                                Return patient
                            End If

                            ' A Nothing pack_slno also equals "" in Visual Basic, so it is
                            ' rejected here as well.
                            If packageCancelRequest.pack_slno = "" Then
                                patient.errorinfo.code = 102
                                patient.errorinfo.message = "Invalid Package SlNo"
                                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                patient.success = False
                                patient.data = Nothing
                                Return patient
                            End If
                            ' Isnewpat must be non-empty, but its value is passed on unchecked.
                            ' prSlno is not validated at all.
                            If packageCancelRequest.Isnewpat = "" Then
                                patient.errorinfo.code = 102
                                patient.errorinfo.message = "Invalid Request"
                                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                patient.success = False
                                patient.data = Nothing
                                Return patient
                            End If
                            Dim cancelDto As New PackageBookingDTO
                            cancelDto.Slno = packageCancelRequest.pack_slno
                            cancelDto.PrSlno = packageCancelRequest.prSlno
                            cancelDto.Isnewpatient = packageCancelRequest.Isnewpat
                            Dim obj = New Object
                            ' The result is held as Object and tested with TypeOf below. Only a
                            ' Boolean result picks one of the two responses.
                            obj = New PortalUserBLL().CancelPackage(cancelDto)

                            ' This log entry is written for every cancel attempt that reached
                            ' CancelPackage, whether it succeeded or failed.
                            Dim mbtlog As New MobappTransactionLog
                            mbtlog.APINAME = "PackageCancel"
                            mbtlog.PUNSLONO = userId
                            mbtlog.DESCRIPTION = "/v1/patient/GetGeneralFeedback"
                            ' app-token and userToken are removed case-insensitively before the
                            ' headers are stored.
                            Dim json As String = JsonConvert.SerializeObject(requestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestProperty.Headers(k)))
                            mbtlog.headerData = json
                            MobileapptransactioLog(mbtlog)
                            ' A result that is not a Boolean skips both branches and reaches the
                            ' Return after the outer If with the response as constructed.
                            If TypeOf (obj) Is Boolean Then

                                If CBool(obj) = True Then
                                    ' On success a confirmation text is set and errorinfo is
                                    ' cleared. A False result gives 102 instead.
                                    patient.data.packageCancel = "Package cancelled successfully"
                                    patient.errorinfo = Nothing
                                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                    patient.success = True
                                    Return patient
                                Else
                                    patient.errorinfo.code = 102
                                    patient.errorinfo.message = "Error on Cancelling Process"
                                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                                    patient.success = False
                                    patient.data = Nothing
                                    Return patient
                                End If
                            End If


                        Else
                            ' A userToken that fails verification ends with 101 before any request
                            ' field is read.
                            patient.errorinfo.code = 101
                            patient.errorinfo.message = "authentication failed"
                            patient.apiVersion = AssemblyInfo.GetVersionNumber()
                            patient.success = False
                            patient.data = Nothing
                            Return patient
                        End If
                    Else
                        ' An app token that fails verification ends with 101 and reaches the
                        ' shared Return.
                        patient.errorinfo.code = 101
                        patient.errorinfo.message = "authentication failed"
                        patient.success = False
                        patient.apiVersion = AssemblyInfo.GetVersionNumber()
                        patient.data = Nothing
                    End If
                Else

                    patient.success = True
                    patient.apiVersion = AssemblyInfo.GetVersionNumber()
                    patient.data = Nothing
                    patient.errorinfo = Nothing
                End If

                Return patient

            Catch ex As Exception
                getcon.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " & ex.Message + " exception path : " & HttpContext.Current.Request.RawUrl + " exception source : " & ex.Source, Nothing, "", "")
                ' success paths set errorinfo to Nothing, so a new instance is taken from a fresh
                ' response before the 500 code is written.
                If patient.errorinfo Is Nothing Then patient.errorinfo = New PackageCancelResponse().errorinfo
                patient.errorinfo.code = 500
                patient.errorinfo.message = "Internal server error"
                patient.apiVersion = AssemblyInfo.GetVersionNumber()
                patient.success = False
                patient.data = Nothing
                Return patient
            End Try

        End Function


        ''' <summary>
        ''' Returns the feedback details for one member of the calling user at one hospital. After
        ''' the three-step authentication, Hospital_Code and MemberID must both be non-empty. The
        ''' member is resolved to a patient number, and that patient's feedback rows are read into
        ''' msg.data. A missing patient and an empty feedback result both return 102.
        ''' </summary>
        Public Function FeedBackPopupStatus(FBPopupStatusRequest As FeedBackpopupRequest) As FeedBackPopupResponse Implements IPatientAPI.FeedBackPopupStatus

            Dim msg As New FeedBackPopupResponse
            Dim tokenstatus As Boolean = False
            Dim PbtnV As Boolean

            Dim getcon As New GenFunction
            Try

                Dim patientID As String

                Dim requestProperty As HttpRequestMessageProperty
                ' The property is kept for the header log written on success.
                requestProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)


                Dim apptoken1 As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")



                If IsNothing(apptoken1) Then
                    apptoken1 = ""
                End If

                If apptoken1.Trim().Length <= 0 Then
                    msg.errorinfo.code = 101
                    msg.errorinfo.message = "authentication failed"
                    msg.apiVersion = AssemblyInfo.GetVersionNumber()
                    msg.success = False
                    msg.data = Nothing
                    Return msg
                End If
                If apptoken1.Trim().Length > 0 Then
                    tokenstatus = New PortalUserBLL().VerifyAppToken(apptoken1, "AppToken")
                    If (tokenstatus) Then
                        Dim tokenuserstatus As Boolean = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (tokenuserstatus) Then
                            Dim tabIdExist As DataTable = New PortalUserBLL().VerifyUserId(userId, userToken)
                            ' A Nothing table and an empty table are both treated as an unknown
                            ' user and give 101.
                            If IsNothing(tabIdExist) OrElse tabIdExist.Rows.Count <= 0 Then
                                msg.errorinfo.code = 101
                                msg.errorinfo.message = "authentication failed"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If
                            ' The field is compared with "", which in Visual Basic also matches
                            ' Nothing.
                            If FBPopupStatusRequest.Hospital_Code = "" Then
                                msg.errorinfo.code = 102
                                msg.errorinfo.message = "Invalid Ho_Code"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If
                            If FBPopupStatusRequest.MemberID = "" Then
                                msg.errorinfo.code = 102
                                msg.errorinfo.message = "Invalid MemberID"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If

                            ' Only the first row's PT_NO is used. A Nothing table here would throw
                            ' on Rows and become a 500.
                            Dim Tabspt As DataTable = New PortalUserBLL().GetpatientID(userId, FBPopupStatusRequest.MemberID)

                            If Tabspt.Rows.Count > 0 Then

                                patientID = Tabspt.Rows(0)("PT_NO").ToString().Trim()

                                ' Feedback rows are fetched by patient number and hospital code.
                                Dim Tabpat As DataTable = New PortalUserBLL().GetFeedBackDlt(patientID, FBPopupStatusRequest.Hospital_Code)
                                If Tabpat.Rows.Count > 0 Then
                                    ' Every row overwrites Pt_No, Pt_Name, LastVisitedDate,
                                    ' ConsultationID and PbtnVisible, so the last row's values
                                    ' remain. Each row also appends one DoctorDtl. Three rows
                                    ' therefore give three doctors and the third row's patient
                                    ' fields.
                                    For Each DR As DataRow In Tabpat.Rows

                                        ' PbtnVisible is True only when VSC_FBSUBMITFROMAPP is
                                        ' "N". Any other value hides it.
                                        If DR("VSC_FBSUBMITFROMAPP") = "N" Then
                                            PbtnV = True
                                        Else
                                            PbtnV = False
                                        End If

                                        msg.data.Pt_No = DR("PT_NO")
                                        msg.data.Pt_Name = DR("PTC_PTName")
                                        msg.data.LastVisitedDate = DR("Lastvisited")
                                        msg.data.ConsultationID = DR("ConsultationID")
                                        msg.data.PbtnVisible = PbtnV

                                        Dim DoctorDET As New DoctorDtl()
                                        DoctorDET.doCode = DR("DO_CODE")
                                        DoctorDET.doctorName = DR("Doc_Name")
                                        DoctorDET.departmentCode = DR("DP_CODE")
                                        DoctorDET.department = DR("DPC_DESC")
                                        DoctorDET.qualification = DR("Qualification")

                                        msg.data.doctor.Add(DoctorDET)
                                    Next
                                    msg.success = True
                                    msg.errorinfo = Nothing
                                    msg.apiVersion = AssemblyInfo.GetVersionNumber()

                                    ' The log is written only on this success path, and it
                                    ' includes the resolved patient number.
                                    Dim mbtlog As New MobappTransactionLog
                                    mbtlog.APINAME = "FeedBackPopupStatus"
                                    mbtlog.PUNSLONO = userId
                                    mbtlog.ptNo = patientID
                                    mbtlog.DESCRIPTION = "/v1/patient/FeedBackPopupStatus"
                                    Dim json As String = JsonConvert.SerializeObject(requestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestProperty.Headers(k)))
                                    mbtlog.headerData = json

                                    MobileapptransactioLog(mbtlog)

                                    Return msg
                                Else


                                    ' No feedback rows for the patient gives 102, labelled
                                    ' "internal server error".
                                    msg.errorinfo.code = 102
                                    msg.errorinfo.message = "internal server error"
                                    msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                    msg.success = False
                                    msg.data = Nothing
                                    Return msg
                                End If
                            Else

                                ' A member with no patient row gives the same 102 answer as a
                                ' missing feedback.
                                msg.errorinfo.code = 102
                                msg.errorinfo.message = "internal server error"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If

                        Else
                            ' A user token that fails verification ends with 101.
                            msg.errorinfo.code = 101
                            msg.errorinfo.message = "authentication failed"
                            msg.apiVersion = AssemblyInfo.GetVersionNumber()
                            msg.success = False
                            msg.data = Nothing
                            Return msg
                        End If
                    Else
                        ' An app token that fails verification ends with 101 and reaches the
                        ' Return below.
                        msg.errorinfo.code = 101
                        msg.errorinfo.message = "authentication failed"
                        msg.success = False
                        msg.apiVersion = AssemblyInfo.GetVersionNumber()
                        msg.data = Nothing
                    End If
                Else
                    msg.success = True
                    msg.apiVersion = AssemblyInfo.GetVersionNumber()
                    msg.data = Nothing
                    msg.errorinfo = Nothing
                End If
                Return msg
            Catch ex As Exception
                getcon.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " & ex.Message + " exception path : " & HttpContext.Current.Request.RawUrl + " exception source : " & ex.Source, Nothing, "", "")
                ' A fresh errorinfo is taken because the success path set it to Nothing.
                If msg.errorinfo Is Nothing Then msg.errorinfo = New FeedBackPopupResponse().errorinfo
                msg.errorinfo.code = 500
                msg.errorinfo.message = "Internal server error"
                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                msg.success = False
                msg.data = Nothing
                Return msg
            End Try

        End Function

        ''' <summary>
        ''' Marks the feedback for one consultation through UpdateFeedBackStatus after the same
        ''' three-step authentication, and requires a non-empty ConsultationID. The update runs
        ''' before the log is written, and the returned Boolean picks the response.
        ''' </summary>
        Public Function UpdateFeedBackPopupStatus(UpdateFBPopupStatusRequest As UpdateFBpopupRequest) As UpdateFBPopupResponse Implements IPatientAPI.UpdateFeedBackPopupStatus


            Dim msg As New UpdateFBPopupResponse
            Dim tokenstatus As Boolean = False


            Dim getcon As New GenFunction
            Try

                Dim requestProperty As HttpRequestMessageProperty
                ' The property is kept so the headers can be logged after the update.
                requestProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)


                Dim apptoken1 As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")



                If IsNothing(apptoken1) Then
                    apptoken1 = ""
                End If

                ' An empty or whitespace-only app token returns 101 before any verifier is called.
                If apptoken1.Trim().Length <= 0 Then
                    msg.errorinfo.code = 101
                    msg.errorinfo.message = "authentication failed"
                    msg.apiVersion = AssemblyInfo.GetVersionNumber()
                    msg.success = False
                    msg.data = Nothing
                    Return msg
                End If
                If apptoken1.Trim().Length > 0 Then
                    tokenstatus = New PortalUserBLL().VerifyAppToken(apptoken1, "AppToken")
                    If (tokenstatus) Then
                        Dim tokenuserstatus As Boolean = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (tokenuserstatus) Then
                            Dim tabIdExist As DataTable = New PortalUserBLL().VerifyUserId(userId, userToken)
                            ' A Nothing table and an empty table both give 101.
                            If IsNothing(tabIdExist) OrElse tabIdExist.Rows.Count <= 0 Then
                                msg.errorinfo.code = 101
                                msg.errorinfo.message = "authentication failed"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If

                            ' A Nothing ConsultationID also equals "" here and is rejected.
                            If UpdateFBPopupStatusRequest.ConsultationID = "" Then
                                msg.errorinfo.code = 102
                                msg.errorinfo.message = "Invalid Consultation ID"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If

                            ' Only ConsultationID is passed to the update. userId is not part of
                            ' the call.
                            Dim upstatus As Boolean = New PortalUserBLL().UpdateFeedBackStatus(UpdateFBPopupStatusRequest.ConsultationID)

                            Dim mbtlog As New MobappTransactionLog
                            ' The log entry uses the same APINAME and DESCRIPTION as
                            ' FeedBackPopupStatus, so only the omitted ptNo distinguishes it in
                            ' the log.
                            mbtlog.APINAME = "FeedBackPopupStatus"
                            mbtlog.PUNSLONO = userId
                            mbtlog.DESCRIPTION = "/v1/patient/FeedBackPopupStatus"
                            Dim json As String = JsonConvert.SerializeObject(requestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestProperty.Headers(k)))
                            mbtlog.headerData = json
                            MobileapptransactioLog(mbtlog)

                            ' True sets a status text and clears errorinfo. False gives 102 "Error
                            ' on Updating", which is logged all the same.
                            If (upstatus = True) Then
                                msg.data.Status = "Updated Successfully"
                                msg.success = True
                                msg.errorinfo = Nothing
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                Return msg
                            Else
                                msg.errorinfo.code = 102
                                msg.errorinfo.message = "Error on Updating"
                                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                                msg.success = False
                                msg.data = Nothing
                                Return msg
                            End If
                        Else
                            ' A user token that fails verification ends with 101.
                            msg.errorinfo.code = 101
                            msg.errorinfo.message = "authentication failed"
                            msg.apiVersion = AssemblyInfo.GetVersionNumber()
                            msg.success = False
                            msg.data = Nothing
                            Return msg
                        End If

                    Else
                        ' An app token that fails verification ends with 101.
                        msg.errorinfo.code = 101
                        msg.errorinfo.message = "authentication failed"
                        msg.apiVersion = AssemblyInfo.GetVersionNumber()
                        msg.success = False
                        msg.data = Nothing
                        Return msg
                    End If

                Else
                    ' Every branch returns explicitly, so no shared Return follows this If.
                    msg.errorinfo.code = 101
                    msg.errorinfo.message = "authentication failed"
                    msg.apiVersion = AssemblyInfo.GetVersionNumber()
                    msg.success = False
                    msg.data = Nothing
                    Return msg
                End If

            Catch ex As Exception
                getcon.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " & ex.Message + " exception path : " & HttpContext.Current.Request.RawUrl + " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo may already be Nothing from the success path, so a new one is created
                ' before code 500 is set.
                If msg.errorinfo Is Nothing Then msg.errorinfo = New UpdateFBPopupResponse().errorinfo
                msg.errorinfo.code = 500
                msg.errorinfo.message = "Internal server error"
                msg.apiVersion = AssemblyInfo.GetVersionNumber()
                msg.success = False
                msg.data = Nothing
                Return msg
            End Try
        End Function


    End Class

End Namespace
