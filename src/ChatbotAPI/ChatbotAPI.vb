' Exposes two chatbot service operations and the data-transfer classes the service exchanges.
' GetDoctorLeaveList reads the app-token and userToken headers from the incoming WCF HTTP request
' and authenticates them through LabResultBLL. It then pages the doctors of a hospital and, for
' each doctor, marks every consultation session as available or not on the requested leave date.
' ConfirmAppoinment decrypts an opaque id into patient, hospital, date and time values and records
' the patient's confirmation through RegistrationBLL. Both operations catch every exception, log
' it with the method name and request URL, and return a failure response instead of faulting the
' call.
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Net.Mail
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports com.paytm.merchant
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Security.Cryptography
Imports System.Net.Mime.MediaTypeNames
Imports Razorpay
Imports MCPG.CCA.Util



Namespace ChatbotAPI

    Partial Public Class ChatbotAPI
        Implements IChatbotAPI

#Region "doctor leave listðŸ™˜"
        ''' <summary>
        ''' Returns error code 101 when authentication fails and 500 when an exception is raised. On
        ''' success it returns one entry per doctor on the requested page, each with its
        ''' consultation sessions and an availability status for the given leave date.
        ''' </summary>
        Function GetDoctorLeaveList(doctorLeaverequest As DoctorLeaveListRequest) As DoctorLeaveListResponse Implements IChatbotAPI.GetDoctorLeaveList
            Dim serviceresponse As New DoctorLeaveListResponse
            Dim responseObj As New DepartmentData
            Dim flag As Boolean = False
            Dim leaveCount As Integer = 0
            Dim dtdoctorLeave As DataTable
            dtdoctorLeave = New DataTable
            Dim genFun As New GenFunction
            Try
                Dim hrmp As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                ' Headers come from the WCF HTTP request message property, so a header that is
                ' absent arrives as Nothing rather than an empty string.
                Dim AppToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userID As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                ' Normalising a missing token to an empty string lets the length check below
                ' reject absent and whitespace-only tokens alike, before any database call is
                ' made.
                If IsNothing(AppToken) Then AppToken = ""
                If AppToken.Trim.Length <= 0 Then
                    serviceresponse.errorinfo.code = 101
                    serviceresponse.errorinfo.message = "authentication failed"
                    serviceresponse.apiVersion = AssemblyInfo.GetVersionNumber
                    serviceresponse.success = False
                    serviceresponse.data = Nothing
                    Return serviceresponse
                End If
                If AppToken.Trim.Length > 0 Then
                    ' Only a return value of 1 counts as authenticated. Any other value falls
                    ' through to the 101 branch further down.
                    Dim authenticateUserType = New LabResultBLL().AuthenticateUser(userToken, AppToken)
                    If authenticateUserType = 1 Then
                        ' HospitalCode, listCount and pageIndex go straight to the data layer, so
                        ' the table holds a single page of doctors rather than the full list.
                        dtdoctorLeave = New PortalUserBLL().GetDoctorDetail(doctorLeaverequest.HospitalCode, doctorLeaverequest.listCount, doctorLeaverequest.pageIndex)
                        If dtdoctorLeave.Rows.Count > 0 Then
                            serviceresponse.data.doctorLeaveListdtl = New List(Of DoctorLeaveListdtl)
                            For Each dr As DataRow In dtdoctorLeave.Rows

                                Dim strDOCCode As String = dr("DO_CODE").ToString
                                ' This is only an initial value, because each session below sets
                                ' the status again in both branches.
                                Dim lvStatus As String = "Available"
                                Dim doctorconsultSession As New List(Of ConsultDtl)
                                ' One query runs per doctor, and another runs per session inside
                                ' the loop. For example, a page of 10 doctors with 3 sessions each
                                ' issues 1 + 10 + 30 queries.
                                Dim dtdoctorcession As DataTable = New PortalUserBLL().GetDoctorCession(doctorLeaverequest.HospitalCode, strDOCCode)
                                For Each cession As DataRow In dtdoctorcession.Rows
                                    Dim strConsultCode As String = cession("CS_CODE").ToString
                                    Dim dtDoctorLeaves As DataTable = New PortalUserBLL().GetDoctorLeaveLsit(doctorLeaverequest.LeaveDate, doctorLeaverequest.HospitalCode, strDOCCode, strConsultCode)
                                    ' Any leave row for this date, doctor and session makes that
                                    ' session "Not Available". Because both branches assign a
                                    ' status, the result for one session never carries over to the
                                    ' next.
                                    If dtDoctorLeaves.Rows.Count > 0 Then
                                        lvStatus = "Not Available"
                                    Else
                                        lvStatus = "Available"
                                    End If
                                    doctorconsultSession.Add(New ConsultDtl With {
                               .ConsultationSession = cession("CSC_DESC").ToString,
                               .Status = lvStatus
                           })
                                Next

                                ' Nullable columns are mapped to empty strings. The image path
                                ' keeps the raw column value whenever it is not DBNull.
                                serviceresponse.data.doctorLeaveListdtl.Add(New DoctorLeaveListdtl With {
                               .doctorName = dr("doc_name").ToString,
                               .doc_Code = dr("do_code").ToString,
                               .qualification = If(IsDBNull(dr("Qualification")), "", dr("Qualification").ToString),
                               .mobile = If(IsDBNull(dr("DOC_MOBILE")), "", dr("DOC_MOBILE").ToString),
                               .department = If(IsDBNull(dr("DPC_DESC")), "", dr("DPC_DESC").ToString),
                               .imagepath = If(IsDBNull(dr("COMBINED_IMAGEPATH")), "", dr("COMBINED_IMAGEPATH")),
                               .consultationSessions = doctorconsultSession
                           })
                            Next
                        End If
                    Else
                        serviceresponse.errorinfo.code = 101
                        serviceresponse.errorinfo.message = "authentication failed"
                        serviceresponse.apiVersion = AssemblyInfo.GetVersionNumber
                        serviceresponse.success = False
                        serviceresponse.data = Nothing
                        Return serviceresponse
                    End If

                    ' ListCount is the number of doctors on this page, not the overall total. For
                    ' example, a request with listCount 10 that reaches a final page holding 4
                    ' doctors reports 4.
                    serviceresponse.PageIndex = doctorLeaverequest.pageIndex
                    serviceresponse.ListCount = dtdoctorLeave.Rows.Count
                    serviceresponse.success = True
                    ' The error object is cleared on success so that a successful response carries
                    ' no error payload.
                    serviceresponse.errorinfo = Nothing
                    serviceresponse.apiVersion = AssemblyInfo.GetVersionNumber
                    Return serviceresponse
                Else
                    serviceresponse.errorinfo.code = 101
                    serviceresponse.errorinfo.message = "authentication failed"
                    serviceresponse.apiVersion = AssemblyInfo.GetVersionNumber
                    serviceresponse.success = False
                    serviceresponse.data = Nothing
                    Return serviceresponse
                End If

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "") ' this is to write the error object into logfile on server 

                ' This recreates the error object in case it was cleared before the exception, so
                ' that setting the code and message below does not fail.
                If serviceresponse.errorinfo Is Nothing Then serviceresponse.errorinfo = New DoctorLeaveListResponse().errorinfo
                serviceresponse.errorinfo.code = 500
                serviceresponse.errorinfo.message = "Internal server error"
                serviceresponse.apiVersion = AssemblyInfo.GetVersionNumber
                serviceresponse.success = False
                serviceresponse.data = Nothing
                Return serviceresponse
            End Try

        End Function
#End Region

        ''' <summary>
        ''' Returns "success" when the update reports a change and "failed" when the patient code is
        ''' empty or the update reports no change. If an exception is raised, it returns the
        ''' exception message.
        ''' </summary>
        Public Function ConfirmAppoinment(id As String) As K7_WP_ResponseData Implements IChatbotAPI.ConfirmAppoinment
            Dim responseData As New K7_WP_ResponseData
            Dim Cls_RegBLL As New RegistrationBLL
            Dim Cls_DBFun As New ClassDbFunctions

            Dim _genFun As New GenFunction
            Try

                ' The id is decrypted with the key name "K7API". The plain text is expected to be
                ' a comma-separated list of name=value pairs.
                Dim string2 As String = Cls_DBFun.GetDecriptData(id, "K7API")

                ' Values are read by position: patient code, hospital code, date, then time. Each
                ' value is the text after '=', trimmed and stripped of double quotes, so a pair
                ' written as a="X1" yields X1. Fewer than four pairs, or a pair without '=',
                ' raises an exception that is caught below.
                Dim dataArr As String() = string2.Split(","c)
                Dim pa_code As String = dataArr(0).Split("="c)(1).Trim.Replace("""", "")
                Dim hs_code As String = dataArr(1).Split("="c)(1).Trim.Replace("""", "")
                Dim ref_date As String = dataArr(2).Split("="c)(1).Trim.Replace("""", "")
                Dim ref_time As String = dataArr(3).Split("="c)(1).Trim.Replace("""", "")

                ' Only the patient code is checked. The time and date are passed on as the strings
                ' taken from the decrypted id.
                If Not String.IsNullOrEmpty(pa_code) Then
                    Dim isUpdated As Boolean = Cls_RegBLL.Update_patConfirmation_WP(pa_code, ref_time, ref_date)
                    If isUpdated Then
                        responseData.status = "success"
                    Else
                        responseData.status = "failed"
                    End If
                Else
                    responseData.status = "failed"
                End If

                Return responseData
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "") ' this is to write the error object into logfile on server 
                ' Putting the exception text in status gives the caller the error detail instead
                ' of the plain "failed" value.
                responseData.status = ex.Message
                Return responseData
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Carries the single status string produced by ConfirmAppoinment.
    ''' </summary>
    Public Class K7_WP_ResponseData
        Public Property status As String = ""

    End Class

    ''' <summary>
    ''' Every field defaults to an empty string, including the coordinates and radius, so a field
    ''' left unset serialises as "" rather than null.
    ''' </summary>
    Public Class HospitalList
        Public Property hospitalCode As String = ""
        Public Property hospitalName As String = ""
        Public Property hospitalShortCode As String = ""
        Public Property hospitalAddress As String = ""
        Public Property iconUrl As String = ""
        Public Property hospitalLatitude As String = ""
        Public Property hospitalLongitude As String = ""
        Public Property hospitalRadius As String = ""
    End Class
    Public Class HospitalData
        ''' <summary>
        ''' The list is created up front, so a page with no hospitals serialises as an empty array.
        ''' </summary>
        Public Property hospitalList As New List(Of HospitalList)
        Public Property pageNo As Integer
    End Class

    ''' <summary>
    ''' Filter values for a department query. Each one defaults to an empty string when the caller
    ''' omits it.
    ''' </summary>
    Public Class DepartmentListRequest
        Public Property hospitalCode As String = ""
        Public Property doctorCode As String = ""
        Public Property sort As String = ""
    End Class

    Public Class DepartmentList
        Public Property departmentCode As String = ""
        Public Property departmentName As String = ""
        Public Property departmentShortCode As String = ""
        Public Property iconUrl As String = ""
    End Class
    ''' <summary>
    ''' Holds one page of departments together with its page number.
    ''' </summary>
    Public Class DepartmentData
        Public Property departmentList As New List(Of DepartmentList)
        Public Property pageNo As Integer
    End Class

    ''' <summary>
    ''' Combines hospital and department results. Both lists start empty rather than null.
    ''' </summary>
    Public Class SearchData
        Public Property hospitalList As New List(Of HospitalList)
        Public Property departmentList As New List(Of DepartmentList)

    End Class

    ''' <summary>
    ''' This is the response envelope for department queries. Its data and errorinfo objects are
    ''' created eagerly, so callers can set their fields without first checking for null.
    ''' </summary>
    Public Class Department
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property data As New DepartmentData
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Filter values for a doctor query. Each one defaults to an empty string.
    ''' </summary>
    Public Class DoctorListRequest
        Public Property hospitalCode As String = ""
        Public Property departmentCode As String = ""
        Public Property doctorName As String = ""
        Public Property sort As String = ""
    End Class

    ''' <summary>
    ''' Holds one page of doctors together with its page number. The list starts empty.
    ''' </summary>
    Public Class DoctorData
        Public Property doctorList As New List(Of DoctorrListt)
        Public Property pageNo As Integer
    End Class

    ''' <summary>
    ''' Describes one doctor in a list result. Rating and review count are kept as strings, the same
    ''' as the other fields.
    ''' </summary>
    Public Class DoctorrListt
        Public Property doctorCode As String = ""
        Public Property doctorName As String = ""
        Public Property doctorShortName As String = ""
        Public Property hospitalCode As String = ""
        Public Property hospitalName As String = ""
        Public Property departmentCode As String = ""
        Public Property departmentName As String = ""
        Public Property description As String = ""
        Public Property dpThumbUrl As String = ""
        Public Property dpUrl As String = ""
        Public Property rating As String = ""
        Public Property reviewCount As String = ""

    End Class

    ''' <summary>
    ''' This is the response envelope for doctor queries. It follows the same success, apiVersion,
    ''' message, data and errorinfo layout as Department.
    ''' </summary>
    Public Class Doctor
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property data As New DoctorData
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Describes a single doctor together with the hospital's name, address and icon.
    ''' </summary>
    Public Class Doctordetails
        Public Property doctorCode As String = ""
        Public Property doctorName As String = ""
        Public Property doctorShortName As String = ""
        Public Property description As String = ""
        Public Property departmentCode As String = ""
        Public Property departmentName As String = ""
        Public Property dpThumbUrl As String = ""
        Public Property dpUrl As String = ""
        Public Property rating As String = ""
        Public Property reviewCount As String = ""

        Public Property hospitalCode As String = ""
        Public Property hospitalName As String = ""
        Public Property hospitalAddress As String = ""
        Public Property hospitalIconUrl As String = ""
    End Class
    ''' <summary>
    ''' Identifies the hospital, doctor and sort order for a doctor-session query. Each value
    ''' defaults to an empty string.
    ''' </summary>
    Public Class DoctorSessionListRequest
        Public Property hospitalCode As String = ""
        Public Property doctorCode As String = ""
        Public Property sort As String = ""
    End Class

End Namespace
