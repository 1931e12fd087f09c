Imports System.IO
Imports System.Runtime.Remoting
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft.Json

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
        Public Function RadiologyImages(RadiologyImagesreq As RadiologyImageRequest) As RadiologyImage Implements IPatientAPI.RadiologyImages
            Dim radiolodyImage As New RadiologyImage
            Dim IsVerified As Boolean = False
            Dim showitem As New ImageList
            Dim hospitalSettings As New HospitalSettingsDto
            Dim data As New RadiologyImageList
            Dim Reportdetails As New RadiologyList()
            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim apptoken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")
                Dim userTokens As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")

                If IsNothing(apptoken) Then
                    apptoken = ""
                End If
                If apptoken.Trim.Length <= 0 Then
                    radiolodyImage.errorinfo.code = 101
                    radiolodyImage.errorinfo.message = ("Authentication Failed")
                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                    radiolodyImage.success = False
                    Return radiolodyImage
                End If
                If apptoken.Trim.Length > 0 Then
                    Dim apptobj As New PortalUserBLL()
                    IsVerified = apptobj.VerifyAppToken(apptoken, "AppToken")
                    If IsVerified = True Then
                        Dim UserTokenVerify As Boolean = False
                        UserTokenVerify = apptobj.VerifyAppToken(userTokens, "UserToken")
                        If (UserTokenVerify = True) Then
                            Dim dt As DataTable = apptobj.VerifyUserId(userId, userTokens)
                            If dt.Rows.Count > 0 Then
                                If (RadiologyImagesreq.memberId = "") Then
                                    radiolodyImage.errorinfo.code = 102
                                    radiolodyImage.errorinfo.message = ("Invalid Request")
                                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                    radiolodyImage.success = False
                                    radiolodyImage.data = Nothing
                                    Return radiolodyImage
                                ElseIf (RadiologyImagesreq.billNo = "") Then
                                    radiolodyImage.errorinfo.code = 102
                                    radiolodyImage.errorinfo.message = ("Invalid Request")
                                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                    radiolodyImage.success = False
                                    radiolodyImage.data = Nothing
                                    Return radiolodyImage

                                End If

                                data.billNo = RadiologyImagesreq.billNo
                                Dim radiolodyImgDt As DataTable

                                Dim dataTransactionObj As MobappTransactionLog
                                Dim _sercalizeHeader As String
                                Dim PTNO As String
                                Dim userdt As DataTable = apptobj.GetpatientID(userId, RadiologyImagesreq.memberId)
                                If userdt.Rows.Count = 0 Then
                                    radiolodyImage.errorinfo.code = 102
                                    radiolodyImage.errorinfo.message = ("Invalid Patient")
                                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                    radiolodyImage.success = False
                                    radiolodyImage.data = Nothing
                                    Return radiolodyImage
                                End If
                                PTNO = userdt.Rows(0)("PT_NO").ToString().Trim()

                                radiolodyImgDt = apptobj.GetRadiologyImageDetails(PTNO, RadiologyImagesreq.billNo)

                                If radiolodyImgDt.Rows.Count > 0 Then

                                    For Each row As DataRow In radiolodyImgDt.Rows
                                        Reportdetails = New RadiologyList()
                                        radiolodyImage.success = True
                                        radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                        radiolodyImage.message = ""
                                        data.billNo = RadiologyImagesreq.billNo
                                        Reportdetails.title = (row("PDC_DESC") & "").Trim()
                                        Reportdetails.id = (row("SCAN_NO") & "").Trim()
                                        showitem.imageThumbUrl = ""
                                        showitem.imageUrl = ""
                                        data.results.Add(Reportdetails)
                                    Next
                                    radiolodyImage.errorinfo = Nothing
                                    radiolodyImage.data.results = data.results
                                    radiolodyImage.data.billNo = RadiologyImagesreq.billNo
                                Else

                                    radiolodyImage.errorinfo = Nothing
                                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                    radiolodyImage.success = True
                                    radiolodyImage.data.results = radiolodyImage.data.results
                                    radiolodyImage.data.billNo = RadiologyImagesreq.billNo
                                End If

                                dataTransactionObj = New MobappTransactionLog
                                dataTransactionObj.APINAME = "RadiologyImages"
                                dataTransactionObj.DESCRIPTION = "/v1/patient/radiology_images"


                                _sercalizeHeader = SerializeLoggedHeaders(httpRequest)

                                dataTransactionObj.headerData = _sercalizeHeader

                                MobileapptransactioLog(dataTransactionObj)
                                Return radiolodyImage
                            Else
                                radiolodyImage.errorinfo.code = 101
                                radiolodyImage.errorinfo.message = ("Authentication Failed")
                                radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                                radiolodyImage.success = False
                                radiolodyImage.data = Nothing
                            End If
                        Else
                            radiolodyImage.errorinfo.code = 101
                            radiolodyImage.errorinfo.message = ("Authentication Failed")
                            radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                            radiolodyImage.success = False
                            radiolodyImage.data = Nothing
                        End If
                    Else
                        radiolodyImage.errorinfo.code = 101
                        radiolodyImage.errorinfo.message = ("Authentication Failed")
                        radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                        radiolodyImage.success = False
                        radiolodyImage.data = Nothing
                    End If
                Else
                    radiolodyImage.errorinfo.code = 101
                    radiolodyImage.errorinfo.message = ("Authentication Failed")
                    radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                    radiolodyImage.success = False
                    radiolodyImage.data = Nothing
                End If
                Return radiolodyImage
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If radiolodyImage.errorinfo Is Nothing Then radiolodyImage.errorinfo = New ErrorInfo
                radiolodyImage.errorinfo.code = 500
                radiolodyImage.errorinfo.message = "Internal Server Error"
                radiolodyImage.apiVersion = AssemblyInfo.GetVersionNumber()
                radiolodyImage.success = False
                radiolodyImage.data = Nothing
                Return radiolodyImage
            End Try
        End Function

        Public Function Immunizations(immunizationreq As ImmuneRequest) As Immunization Implements IPatientAPI.Immunizations
            Dim immunizedetails As New ImmunizationDetails
            Dim immunization As New Immunization
            Dim IsVerified As Boolean = False
            Dim showitem As New ImageList
            Dim hospitalSettings As New HospitalSettingsDto

            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim apptoken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")
                Dim userTokens As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")

                If IsNothing(apptoken) Then
                    apptoken = ""
                End If
                If apptoken.Trim.Length <= 0 Then
                    immunization.errorinfo.code = 101
                    immunization.errorinfo.message = ("Authentication Failed")
                    immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                    immunization.success = False
                    Return immunization
                End If
                If apptoken.Trim.Length > 0 Then
                    Dim apptobj As New PortalUserBLL()
                    IsVerified = apptobj.VerifyAppToken(apptoken, "AppToken")
                    If IsVerified = True Then
                        Dim UserTokenVerify As Boolean = False
                        UserTokenVerify = apptobj.VerifyAppToken(userTokens, "UserToken")
                        If (UserTokenVerify = True) Then
                            Dim dt As DataTable = apptobj.VerifyUserId(userId, userTokens)
                            If dt.Rows.Count > 0 Then
                                Dim immunizationDt As DataTable
                                Dim immunizationData As DataTable
                                Dim dataTransactionObj As MobappTransactionLog
                                Dim _sercalizeHeader As String
                                Dim PTNO As String
                                Dim userdt As DataTable = apptobj.GetpatientID(userId, immunizationreq.memberId)
                                If userdt.Rows.Count = 0 Then
                                    immunization.errorinfo.code = 102
                                    immunization.errorinfo.message = ("Invalid Patient")
                                    immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                    immunization.success = False
                                    immunization.data = Nothing
                                    Return immunization
                                End If
                                PTNO = userdt.Rows(0)("PT_NO").ToString().Trim()

                                immunizationDt = apptobj.GetImmunizationChartDetails(PTNO, immunizationreq.showOptional)

                                If Not IsNothing(immunizationDt) Then

                                    If immunizationDt.Rows.Count > 0 Then

                                        For Each row As DataRow In immunizationDt.Rows
                                            Dim ImmunizationChartDetail As New ImmunizationChartDetails
                                            immunization.success = True
                                            immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                            immunization.message = ""
                                            ImmunizationChartDetail.itemId = (row("IMM_SLNO") & "").Trim()
                                            ImmunizationChartDetail.title = (row("VACCINATION") & "").Trim()
                                            ImmunizationChartDetail.duration = (row("Duration") & "").Trim()
                                            ImmunizationChartDetail.age = (row("Yearage") & "").Trim()
                                            ImmunizationChartDetail.takenDate = (row("given_date") & "").Trim()
                                            ImmunizationChartDetail.vaccineDate = (row("END_DueDATE") & "").Trim()
                                            If immunizationreq.showOptional Then
                                                ImmunizationChartDetail.optionalType = True
                                            Else
                                                ImmunizationChartDetail.optionalType = False
                                            End If

                                            immunizedetails.chart.Add(ImmunizationChartDetail)

                                        Next
                                        immunization.errorinfo = Nothing
                                        immunization.data.chart = immunizedetails.chart
                                    Else

                                        immunization.errorinfo = Nothing
                                        immunization.message = ""
                                        immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                        immunization.success = True
                                        immunization.data.chart = immunization.data.chart
                                    End If

                                    immunizationData = apptobj.GetVaccine(PTNO, immunizationreq.showOptional)

                                    If immunizationData.Rows.Count > 0 Then

                                        Dim Vaccine As New ImmunizationChartDetails

                                        immunization.success = True
                                        immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                        immunization.message = ""

                                        Vaccine.itemId = (immunizationData.Rows(0)("IMM_SLNO") & "").Trim()
                                        Vaccine.title = (immunizationData.Rows(0)("VACCINATION") & "").Trim()
                                        Vaccine.duration = (immunizationData.Rows(0)("Duration") & "").Trim()
                                        Vaccine.age = (immunizationData.Rows(0)("Yearage") & "").Trim()
                                        Vaccine.takenDate = (immunizationData.Rows(0)("given_date") & "").Trim()
                                        Vaccine.vaccineDate = (immunizationData.Rows(0)("END_DueDATE") & "").Trim()
                                        immunizedetails.nextVaccine = Vaccine
                                        immunization.errorinfo = Nothing
                                        immunization.data.nextVaccine = immunizedetails.nextVaccine
                                    End If
                                Else

                                    immunization.errorinfo = Nothing
                                    immunization.message = ""
                                    immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                    immunization.success = True
                                    immunization.data.chart = immunization.data.chart

                                End If
                                dataTransactionObj = New MobappTransactionLog
                                dataTransactionObj.APINAME = "Immunizations"
                                dataTransactionObj.DESCRIPTION = "/v1/patient/GetGeneralFeedback"


                                _sercalizeHeader = SerializeLoggedHeaders(httpRequest)

                                dataTransactionObj.headerData = _sercalizeHeader

                                MobileapptransactioLog(dataTransactionObj)
                                Return immunization
                            Else
                                immunization.errorinfo.code = 101
                                immunization.errorinfo.message = ("Authentication Failed")
                                immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                                immunization.success = False
                                immunization.data = Nothing
                            End If
                        Else
                            immunization.errorinfo.code = 101
                            immunization.errorinfo.message = ("Authentication Failed")
                            immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                            immunization.success = False
                            immunization.data = Nothing
                        End If
                    Else
                        immunization.errorinfo.code = 101
                        immunization.errorinfo.message = ("Authentication Failed")
                        immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                        immunization.success = False
                        immunization.data = Nothing
                    End If
                Else
                    immunization.errorinfo.code = 101
                    immunization.errorinfo.message = ("Authentication Failed")
                    immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                    immunization.success = False
                    immunization.data = Nothing
                End If
                Return immunization
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If immunization.errorinfo Is Nothing Then immunization.errorinfo = New ErrorInfo
                immunization.errorinfo.code = 500
                immunization.errorinfo.message = "Internal Server Error"
                immunization.apiVersion = AssemblyInfo.GetVersionNumber()
                immunization.success = False
                immunization.data = Nothing
                Return immunization
            End Try

        End Function

        Public Function AddEditDoctorReview(addEditRequest As AddEditRequest) As AddEditDoctor Implements IPatientAPI.AddEditDoctorReview
            Dim dctor As New AddEditDoctor()
            Try
                Dim updateReviews As Boolean
                Dim IsVerified As Boolean = False
                Dim exportOffers As New OffersData
                Dim count As Integer = 0
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim apptoken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userId")
                Dim userTokens As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("usertoken")

                If IsNothing(apptoken) Then
                    apptoken = ""
                End If
                If apptoken.Trim.Length <= 0 Then

                    dctor.errorinfo.code = 101
                    dctor.errorinfo.message = ("authentication failed")
                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                    dctor.success = False
                    Return dctor
                End If

                If (apptoken.Trim.Length >= 0) Then
                    Dim apptokenobj As New PortalUserBLL()
                    IsVerified = apptokenobj.VerifyAppToken(apptoken, "AppToken")

                    If IsVerified = True Then
                        Dim UserVerified As Boolean = apptokenobj.VerifyAppToken(userTokens, "UserToken")
                        If UserVerified = True Then

                            Dim dt As DataTable = apptokenobj.VerifyUserId(userId, userTokens)
                            If dt.Rows.Count > 0 Then
                                If (addEditRequest.doctorCode = "") Then
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = False
                                    dctor.message = "Invalid Request"
                                    dctor.errorinfo = Nothing
                                    Return dctor
                                End If
                                If (addEditRequest.hospitalCode = "") Then
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = False
                                    dctor.message = "Invalid Request"
                                    dctor.errorinfo = Nothing
                                    Return dctor
                                End If
                                If (addEditRequest.consultationId = "") Then
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = False
                                    dctor.message = "Invalid Request"
                                    dctor.errorinfo = Nothing
                                    Return dctor
                                End If
                                If (addEditRequest.rating = "") Then
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = False
                                    dctor.message = "Invalid Request"
                                    dctor.errorinfo = Nothing
                                    Return dctor
                                End If
                                updateReviews = apptokenobj.AddEditDoctor(addEditRequest.hospitalCode, addEditRequest.doctorCode, addEditRequest.consultationId, addEditRequest.rating, userId, addEditRequest.comment, addEditRequest.reviewId)
                                If updateReviews = True Then
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = True
                                    dctor.message = "Review Updated successfully!"
                                    dctor.errorinfo = Nothing
                                Else
                                    dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dctor.success = False
                                    dctor.message = "Invalid Request"
                                    dctor.errorinfo = Nothing
                                End If

                            Else
                                dctor.errorinfo.code = 101
                                dctor.errorinfo.message = ("authentication failed")
                                dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                dctor.success = False
                                dctor.message = Nothing
                            End If

                        Else
                            dctor.errorinfo.code = 101
                            dctor.errorinfo.message = ("authentication failed")
                            dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                            dctor.success = False
                            dctor.message = Nothing

                        End If
                    Else
                        dctor.errorinfo.code = 101
                        dctor.errorinfo.message = ("authentication failed")
                        dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                        dctor.success = False
                        dctor.message = Nothing
                    End If

                End If
                Dim dataTransactionObj As MobappTransactionLog
                Dim _sercalizeHeader As String
                dataTransactionObj = New MobappTransactionLog
                dataTransactionObj.APINAME = "AddEditDoctorReview"
                dataTransactionObj.MH_CODE = addEditRequest.hospitalCode
                dataTransactionObj.DO_CODE = addEditRequest.doctorCode
                dataTransactionObj.DESCRIPTION = "/v1/doctor/edit_review"
                _sercalizeHeader = SerializeLoggedHeaders(httpRequest)
                dataTransactionObj.headerData = _sercalizeHeader
                MobileapptransactioLog(dataTransactionObj)

                Return dctor
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If dctor.errorinfo Is Nothing Then dctor.errorinfo = New ErrorInfo
                dctor.errorinfo.code = 500
                dctor.errorinfo.message = "internal server error"
                dctor.apiVersion = AssemblyInfo.GetVersionNumber()
                dctor.success = False
                Return dctor
            End Try

        End Function

        Private Shared Function SerializeLoggedHeaders(httpRequest As HttpRequestMessageProperty) As String
            Return JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.ToDictionary(Function(h) h, Function(h) If(String.Equals(h, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(h))))
        End Function

    End Class
End Namespace
