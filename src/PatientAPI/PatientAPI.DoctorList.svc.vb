' Serves a paged list of doctors to the mobile patient app through a WCF endpoint, and provides
' helpers that build photo and attachment URLs and check feedback status. GetDoctorList checks
' three request headers and validates the sort and page inputs. It then fetches the whole doctor
' table, takes eight rows for the requested page and maps each row into the response, calling
' getdoctorpath for photo URLs. Every outcome is returned in the Doctor object as a success flag,
' error code and version rather than thrown. getOutsideResultpath and GetFeedbackStatus are
' independent helpers; like GetDoctorList, they write any exception to the log file through
' _genFun.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Configuration
Imports System.Web
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Security.Cryptography

Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.Encoding
Imports System.Data.SqlTypes
Imports System.Web.UI.WebControls
Imports System.Math
Imports Newtonsoft.Json
Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

#Region "declaration"

#End Region
#Region "GetDoctorList"
        ''' <summary>
        ''' Result codes are 100 when the app-token header is missing or blank, 101 when the app
        ''' token, user token or UserId check fails, 102 when sort or pageNo is missing or blank or
        ''' the page is "0", and 500 on any exception. Only requests that pass the UserId check
        ''' reach the transaction log.
        ''' </summary>
        Public Function GetDoctorList(ByVal DoctorListRequest As DoctorListRequest) As Doctor Implements IPatientAPI.GetDoctorList

            Dim objDoctor As New Doctor
            Dim objAnswerData As New DoctorData
            Dim bln_App As Boolean = False
            Dim HospitalDetails As New HospitalSettingsDto
            Dim SettingsBLL As New SettingsBLL
            Dim mesgSortOrPage As String = ""
            Try

                ' The request property is kept here so its headers can be written to the
                ' transaction log after the list is built.
                Dim wc = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)

                HospitalDetails = SettingsBLL.GetHospitalSettingsForApi
                Dim AppTocken = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim UserId = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
                Dim UserToken = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                ' A missing header comes back as Nothing; replacing it with an empty string lets
                ' the blank check below reject it with code 100 instead of throwing on Trim.
                If IsNothing(AppTocken) Then
                    AppTocken = ""
                End If

                If AppTocken.Trim.Length > 0 Then
                Else
                    objDoctor.errorinfo.code = 100
                    objDoctor.errorinfo.message = "Authentication Failed"
                    objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                    objDoctor.success = False
                    objDoctor.data = Nothing
                    Return objDoctor
                End If
                If AppTocken.Trim.Length > 0 Then
                    bln_App = New PortalUserBLL().VerifyAppToken(AppTocken, "AppToken")
                    If bln_App = True Then
                        ' The user token goes through the same verifier as the app token, with
                        ' only the type argument changed.
                        Dim bln_User As Boolean = New PortalUserBLL().VerifyAppToken(UserToken, "UserToken")

                        If bln_User = True Then 'Added With the reference to the new Login method, to avoid multiple logins
                            ' A returned row means the UserId matches this user token. An empty
                            ' table falls to the 101 branch further down.
                            Dim dtpid As DataTable = New PortalUserBLL().VerifyUserId(UserId, UserToken)
                            ' argcount counts how many of sort and pageNo are non-blank. The list
                            ' is fetched only when both are present, so the count must reach 2.
                            Dim argcount As Integer = 0
                            If dtpid.Rows.Count > 0 Then
                                If IsNothing(DoctorListRequest.sort) Then
                                Else
                                    If DoctorListRequest.sort.Trim.Length > 0 Then
                                        argcount = argcount + 1

                                    End If
                                End If

                                If IsNothing(DoctorListRequest.pageNo) Then
                                Else
                                    If DoctorListRequest.pageNo.Trim.Length > 0 Then
                                        argcount = argcount + 1
                                        ' Pages start at 1. A page of 0 would give a start index
                                        ' of -8, and reading that row would throw, so it is
                                        ' rejected here with 102.
                                        If DoctorListRequest.pageNo = "0" Then
                                            objDoctor.errorinfo.code = 102
                                            objDoctor.errorinfo.message = "Invalid Request"
                                            objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                            objDoctor.success = False
                                            objDoctor.data = Nothing
                                            Return objDoctor
                                        End If

                                    End If
                                End If
                                If argcount >= 2 Then
                                    Dim imagepath = New PortalUserBLL().GetImagePath("PatientApp")
                                    ' The full list for the hospital and department comes back in
                                    ' one table, and paging is done in memory below.
                                    Dim DoctorList = New PortalUserBLL().GetDoctorListForAPI(DoctorListRequest.hospitalCode, DoctorListRequest.departmentCode, DoctorListRequest.sort, "", HospitalDetails.ChatBotDeptGroup)
                                    If Not DoctorList Is Nothing Then

                                        ' Taken only when a table came back; a Nothing table still
                                        ' counts as success, with an empty doctorList and the
                                        ' requested page number.
                                        objDoctor.success = True
                                        objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objDoctor.message = ""

                                        Dim iStart As Integer
                                        Dim lRecordSet As Integer

                                        ' The page size is 8. For page 3 of a 20-row table, ipage
                                        ' is 24, lRecordSet is capped at 19 and iStart is 16, so
                                        ' rows 16 to 19 are returned.
                                        Dim ipage As Integer
                                        ' A non-numeric page makes CInt throw, which is answered
                                        ' with code 500.
                                        ipage = CInt(DoctorListRequest.pageNo)
                                        ipage = ipage * 8
                                        If ipage - 1 <= DoctorList.Rows.Count - 1 Then
                                            lRecordSet = ipage - 1
                                        Else
                                            lRecordSet = DoctorList.Rows.Count - 1
                                        End If
                                        ' If the page lies past the end, for example page 4 of 20
                                        ' rows, iStart is 24 and lRecordSet is 19, so the loop
                                        ' does not run and the list is empty. A negative page
                                        ' gives a negative iStart, so the row access throws and
                                        ' the response is 500.
                                        iStart = ipage - 8
                                        For i As Integer = iStart To lRecordSet

                                            Dim DoctorData As New DoctorrListt()
                                            ' Appending "" turns a DBNull column into an empty
                                            ' string before Trim, so null values come back as ""
                                            ' instead of throwing.
                                            DoctorData.hospitalCode = (DoctorList.Rows(i).Item("hospitalcode") & "").Trim
                                            DoctorData.doctorCode = (DoctorList.Rows(i).Item("do_code") & "").Trim
                                            DoctorData.doctorName = (DoctorList.Rows(i).Item("doc_name") & "").Trim
                                            DoctorData.doctorShortName = (DoctorList.Rows(i).Item("doc_alias") & "").Trim
                                            DoctorData.description = (DoctorList.Rows(i).Item("doc_qual") & "").Trim
                                            If Not IsDBNull(DoctorList.Rows(i).Item("doc_imagepath")) Then
                                                ' The thumbnail and full-size URLs get the same
                                                ' value: the folder from getdoctorpath followed by
                                                ' the stored file name.
                                                DoctorData.dpThumbUrl = getdoctorpath(imagepath, DoctorData.doctorCode) + (DoctorList.Rows(i).Item("doc_imagepath") & "").Trim
                                                DoctorData.dpUrl = getdoctorpath(imagepath, DoctorData.doctorCode) + (DoctorList.Rows(i).Item("doc_imagepath") & "").Trim
                                            Else
                                                DoctorData.dpThumbUrl = ""
                                                DoctorData.dpUrl = ""
                                            End If

                                            DoctorData.rating = (DoctorList.Rows(i).Item("don_avgreview") & "").Trim
                                            DoctorData.reviewCount = (DoctorList.Rows(i).Item("don_reviewtotcount") & "").Trim
                                            If Not IsDBNull(DoctorList.Rows(i).Item("SAC_DESC")) Then
                                                DoctorData.doctorSalutation = (DoctorList.Rows(i).Item("SAC_DESC") & "").Trim
                                            Else
                                                DoctorData.doctorSalutation = ""
                                            End If
                                            objAnswerData.doctorList.Add(DoctorData)

                                        Next
                                        ' errorinfo is cleared on success so the response carries
                                        ' no error block.
                                        objDoctor.data.doctorList = objAnswerData.doctorList
                                        objDoctor.data.pageNo = CInt(DoctorListRequest.pageNo)
                                        objDoctor.errorinfo = Nothing
                                    Else
                                        objDoctor.errorinfo = Nothing
                                        objDoctor.message = ""
                                        objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objDoctor.success = True
                                        objDoctor.data.doctorList = objAnswerData.doctorList
                                        objDoctor.data.pageNo = CInt(DoctorListRequest.pageNo)
                                    End If
                                Else
                                    ' Reached when sort or pageNo is missing or blank. This
                                    ' failure is still written to the transaction log below.
                                    objDoctor.errorinfo.code = 102
                                    objDoctor.errorinfo.message = "Invalid request"
                                    objDoctor.message = mesgSortOrPage
                                    objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objDoctor.success = False
                                    objDoctor.data = Nothing
                                End If

                                ' The transaction log runs for every request that passed the
                                ' UserId check, whether it succeeded or failed with 102.
                                Dim APIObject As New MobappTransactionLog
                                APIObject.APINAME = "GetDoctorList"
                                APIObject.DESCRIPTION = "/v1/booking/doctor_list"
                                APIObject.MH_CODE = DoctorListRequest.hospitalCode
                                ' The headers are logged as a JSON object keyed by header name,
                                ' for example {"UserId":"..."}; the app and user tokens are left out.
                                Dim str = JsonConvert.SerializeObject(
                                wc.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) wc.Headers(k)))
                                APIObject.headerData = str
                                MobileapptransactioLog(APIObject)
                                Return objDoctor
                            Else

                                ' The user token verified, but no row links it to the given
                                ' UserId.
                                objDoctor.errorinfo.code = 101
                                objDoctor.errorinfo.message = "Authentication Failed"
                                objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                                objDoctor.success = False
                                objDoctor.data = Nothing
                            End If

                        Else
                            objDoctor.errorinfo.code = 101
                            objDoctor.errorinfo.message = "Authentication Failed"
                            objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                            objDoctor.success = False
                            objDoctor.data = Nothing
                        End If
                    Else
                        objDoctor.errorinfo.code = 101
                        objDoctor.errorinfo.message = "Authentication Failed"
                        objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                        objDoctor.success = False
                        objDoctor.data = Nothing
                    End If

                End If
                ' Reached by the three 101 branches. Code 100 and the page-zero 102 have already
                ' returned early.
                Return objDoctor
            Catch ex As Exception

                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                ' The success path sets errorinfo to Nothing before logging, so an exception
                ' during logging would find it null. A fresh Doctor's errorinfo is used in its
                ' place before the 500 is filled in.
                If objDoctor.errorinfo Is Nothing Then objDoctor.errorinfo = New Doctor().errorinfo
                objDoctor.errorinfo.code = 500
                objDoctor.errorinfo.message = "Internal Server Error"
                objDoctor.apiVersion = AssemblyInfo.GetVersionNumber()
                objDoctor.success = False
                objDoctor.data = Nothing
                Return objDoctor
            End Try

        End Function
#End Region
#Region "getdoctorpath"
        ''' <summary>
        ''' Builds the web folder for doctor photos as the image path plus the configured patient
        ''' folder plus "/PPImages/". For example, an image path of "img" and a setting of "Docs"
        ''' give "img/Docs/PPImages/"; with no setting, the result is "img/PatientDocs/PPImages/".
        ''' </summary>
        Public Function getdoctorpath(ByVal sWEBImagePath As String, ByVal docode As String) As String
            Dim strBasePath As String
            Try
                Dim strSubPath As String
                Dim PatientFileFolder As String = ConfigurationManager.AppSettings("PatientFileFolder")
                ' A missing setting and an empty one both fall back to "/PatientDocs". Any other
                ' value gets a leading slash, so the setting is expected without one.
                If IsNothing(PatientFileFolder) Then
                    PatientFileFolder = "/PatientDocs"
                ElseIf String.IsNullOrEmpty(PatientFileFolder) Then
                    PatientFileFolder = "/PatientDocs"
                Else
                    PatientFileFolder = "/" & PatientFileFolder & ""
                End If
                strSubPath = PatientFileFolder + "/" + "PPImages" + "/"
                strBasePath = sWEBImagePath & strSubPath

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            End Try
            Return strBasePath
        End Function
#End Region
#Region "GetOutsideResultpath"
        ''' <summary>
        ''' Builds the URL of the first attachment found for the given result keys. The URL is the
        ''' web path, the patient folder, the patient number and the category folder, followed by
        ''' the stored file name. It returns Nothing when no attachment row exists or an exception
        ''' occurs.
        ''' </summary>
        Public Function getOutsideResultpath(ByVal sWEBImagePath As String, ByVal Ptno As String, ByVal BmcSlno As String, BmcCnt As String, MainPdCode As String, SubPdCode As String) As String
            Dim sImgURL As String
            Try
                Dim dtFtpFileDetails As DataTable
                Dim dtPatientFolder As DataTable
                Dim strPatientFolder As String
                Dim PatientFileFolder As String
                Dim strBasePath As String
                Dim strFolderPath As String
                Dim PhyElementSlno As String
                strPatientFolder = ""
                ' The first row for category "E" supplies the folder name and the element number
                ' used in the attachment lookup. With no row, both stay empty strings.
                dtPatientFolder = New LabResultBLL().GetPatientFileCategory("E")
                PhyElementSlno = ""
                If Not IsNothing(dtPatientFolder) Then
                    If dtPatientFolder.Rows.Count > 0 Then
                        strPatientFolder = dtPatientFolder.Rows(0)("PHY_DESC")
                        PhyElementSlno = dtPatientFolder.Rows(0)("PHY_SLNO")
                    End If
                End If
                ' Unlike getdoctorpath, a missing setting becomes "/PatientDocs/", an empty one
                ' becomes "", and any other value is wrapped in slashes.
                PatientFileFolder = ConfigurationManager.AppSettings("PatientFileFolder")
                If IsNothing(PatientFileFolder) Then
                    PatientFileFolder = "/PatientDocs/"
                ElseIf String.IsNullOrEmpty(PatientFileFolder) Then
                    PatientFileFolder = ""
                Else
                    PatientFileFolder = "/" & PatientFileFolder & "/"
                End If
                ' Only the empty-setting case lacks a "/", and there PatientFileFolder becomes
                ' "/". The assignment right after this block rebuilds strFolderPath from
                ' PatientFileFolder, so that "/" is the only lasting effect of the block.
                If PatientFileFolder.Contains("/") Then
                    strFolderPath = PatientFileFolder & Ptno & "/" & strPatientFolder & "/"
                Else
                    strFolderPath = "/" & PatientFileFolder.Trim & Ptno & "/" & strPatientFolder & "/"
                    PatientFileFolder = "/" & PatientFileFolder.Trim
                End If
                strFolderPath = PatientFileFolder & Ptno & "/" & strPatientFolder & "/"
                ' Trailing slashes are removed from the web path because strFolderPath already
                ' starts with one. For example, "w/" with "/Docs/P1/Lab/" gives "w/Docs/P1/Lab/".
                strBasePath = sWEBImagePath.TrimEnd("/"c) & strFolderPath
                dtFtpFileDetails = New LabResultBLL().GetOutsideAttachedFile(BmcSlno, BmcCnt, MainPdCode, SubPdCode, PhyElementSlno)
                If Not (IsNothing(dtFtpFileDetails)) Then
                    If (dtFtpFileDetails.Rows.Count > 0) Then
                        ' Only the first attachment row is used. If the table is Nothing or empty,
                        ' execution reaches the end of the function without a Return, and the
                        ' result is Nothing.
                        sImgURL = strBasePath & dtFtpFileDetails.Rows(0)("FTP_FILENAME")
                        Return sImgURL
                    End If
                End If

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            End Try
        End Function
#End Region
#Region "GetFeedbackStatus"

        ''' <summary>
        ''' Returns whatever Getfeedbackcount reports for this patient and consultation. If that
        ''' call throws, the exception is logged and the result is False.
        ''' </summary>
        Public Function GetFeedbackStatus(ByVal PatId As String, ByVal consultationId As String) As Boolean
            Dim bln_feedback As Boolean = False
            Try

                bln_feedback = New PortalUserBLL().Getfeedbackcount(PatId, consultationId)

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            End Try

            Return bln_feedback
        End Function
#End Region

    End Class
End Namespace
