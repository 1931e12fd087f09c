Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Script.Services
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Hosting
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Web.Security
Imports System.ServiceModel
Imports Newtonsoft.Json

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

#Region "Web Methods"

    ''' <summary>
    ''' <para>Webmethod to Get Radiology Result Bill Number, with Details</para>
    ''' <para>Created Date : 06 Aug 2020</para> 
    ''' </summary>
    <WebMethod()>
    Public Function GetRadiologyResultDetails(ByVal AuthorisationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal PatientId As String, ByVal PortalUserCode As String) As RadiologyInfo
        Dim gen As New GenFunction
        Dim RadiologyDT As RadiologyInfo
        Try
            ' An authorisation failure is thrown, not returned, so the catch below turns it into a
            ' RadiologyInfo with Success False and the message "Invalid Authorisation ID.". No
            ' patient conversion or bill lookup runs in that case.
            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' Not binds only to the length-10 comparison, so the id is converted when its trimmed
            ' length is above zero and not exactly 10. For example, a 6-character id is converted,
            ' while a 10-character or blank id passes through. A Nothing PatientId throws here,
            ' and the catch reports that as a failure message.
            If Not (PatientId.Trim.Length = 10) And PatientId.Trim.Length > 0 Then
                ' When conversion runs, the converted value replaces PatientId. Otherwise the
                ' caller's value is passed on untrimmed, including any surrounding spaces.
                PatientId = (New PatientBLL).PatientNumberConvert(PatientId)
            End If
            ' RadiologyBillList catches its own exceptions and returns a failure object. Lookup
            ' and mapping errors therefore reach the caller through Success and ReturnMessage, not
            ' through this method's catch.
            RadiologyDT = RadiologyBillList(PatientId, PortalUserCode, HospitalCode)
            Return RadiologyDT
        Catch ex As Exception
            ' The log entry holds the method name, the exception message and the raw URL from
            ' HttpContext.Current.Request. This line assumes the call runs inside an ASP.NET
            ' request.
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' A new object is built here because RadiologyDT is never assigned when the exception
            ' comes from the authorisation check or the patient number conversion.
            Dim RadioLogyPres As RadiologyInfo = New RadiologyInfo()
            RadioLogyPres.Success = False
            RadioLogyPres.ReturnMessage = ex.Message
            Return RadioLogyPres
        End Try
    End Function

    ' Get Radiology BillNo List
    Private Shared Function RadiologyBillList(PatientId As String, PortalUserCode As String, HospitalCode As String) As RadiologyInfo
        ' Reads the radiology bill rows for a patient and hospital. It maps each row to a
        ' RadiologyBillList item that carries a print-preview path. It never lets an exception
        ' escape: every error is logged and returned as Success False with the exception text.
        Dim gen As New GenFunction
        Dim RadioLogyDT As RadiologyInfo = New RadiologyInfo()
        Dim ReturnSuccess As Boolean = False
        Dim RadioLogyBillPres As New System.Collections.Generic.List(Of RadiologyBillList)()

        Dim ReturnMessage As String = ""
        Dim PatId As String = ""
        Dim ResPath As String = ""
        Dim BillSlno As Integer = 0
        Try
            ' An empty or whitespace-only id is replaced by the literal "A" before the query. A
            ' non-empty id is used exactly as received.
            If PatientId.Trim.Length = 0 Then
                PatId = "A"
            Else
                PatId = PatientId
            End If
            If PortalUserCode.Trim.Length = 0 Then
                BillSlno = 0
            End If

            ' The arguments go in this order: patient id, "A", BillSlno, HospitalCode. The
            ' returned table must contain BM_NO, BMD_DATE, PT_NO, PTC_NAME, BMC_SLNO and BMC_CNT.
            ' A missing column makes the row indexer throw, and the catch turns that into a
            ' failure result.
            Dim dt As DataTable = (New PortalUserBLL).GetRadiologyResultBillsData(PatId, "A", BillSlno, HospitalCode)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then

                    ' Each row yields exactly one item, in the order the table returns them. No
                    ' de-duplication is applied, so repeated bill rows appear repeatedly in the
                    ' response.
                    For Each dr As DataRow In dt.Rows
                        Dim objBill As New RadiologyBillList()
                        With objBill
                            ' Each display field maps DBNull to an empty string and otherwise uses
                            ' the column's ToString. A date column therefore arrives formatted by
                            ' ToString for its type under the server's current culture.
                            .BillNo = If(IsDBNull(dr("BM_NO")) = False, dr("BM_NO").ToString, "")
                            .BillDate = If(IsDBNull(dr("BMD_DATE")) = False, dr("BMD_DATE").ToString, "")
                            .PatientNo = If(IsDBNull(dr("PT_NO")) = False, dr("PT_NO").ToString, "")
                            .PatientName = If(IsDBNull(dr("PTC_NAME")) = False, dr("PTC_NAME").ToString, "")
                            ' ResPath is reset to the fixed base for every row, so query values
                            ' never carry over from the previous row.
                            ResPath = "/Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreviewAPI&PrintStat=N"
                            ' BMC_SLNO and BMC_CNT get no DBNull check. DBNull.Value.ToString
                            ' returns an empty string, so a null produces "&BmcSlno=" with no
                            ' value rather than an exception.
                            ResPath = ResPath & "&BmcSlno=" + dr("BMC_SLNO").ToString
                            ResPath = ResPath & "&BmcCnt=" + dr("BMC_CNT").ToString
                            ' Example: BMC_SLNO 12, BMC_CNT 1 and HospitalCode "H01" give
                            ' "/Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreviewAPI&PrintStat=N&BmcSlno=12&BmcCnt=1&HoCode=H01".
                            ' The three values are appended as they are.
                            ResPath = ResPath & "&HoCode=" + HospitalCode

                            .ResultPath = ResPath
                        End With
                        RadioLogyBillPres.Add(objBill)
                    Next

                    If RadioLogyBillPres.Count > 0 Then
                        ReturnSuccess = True
                        ReturnMessage = "Success"
                    Else
                        ReturnSuccess = False
                        ReturnMessage = "Failure"
                    End If
                    ' The result fields are filled only after the loop has mapped every row. If
                    ' any row throws, the catch leaves RadiologyBillList at its default and sets
                    ' only Success and ReturnMessage.
                    RadioLogyDT.Success = ReturnSuccess
                    RadioLogyDT.ReturnMessage = ReturnMessage
                    RadioLogyDT.RadiologyBillList = RadioLogyBillPres
                Else
                    ' A table with zero rows becomes a failure with "No Data found". A Nothing
                    ' table gives a different message, and callers can tell the two cases apart
                    ' only by ReturnMessage.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching RadiologyResult details")
            End If
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RadioLogyDT.Success = False
            RadioLogyDT.ReturnMessage = ex.Message
        End Try
        ' This single return point sends back the same object on both paths. On failure it carries
        ' whatever the catch set.
        Return RadioLogyDT
    End Function


    ''' <summary>
    ''' <para>Description   :   Webmethod to Get Insurance</para>
    ''' <para>Created Date  :   25 AUG 2020</para>
    ''' </summary>
    <WebMethod()>
    Public Function GetInsurance(ByVal AuthorizationID As String, ByVal UserName As String) As InsuranceInfo
        Dim gen As New GenFunction
        Dim InsuranceDT As InsuranceInfo
        Try
            ' As in GetRadiologyResultDetails, the authorisation failure is raised as an
            ' exception. That way the one catch produces the failure response and InsuranceList is
            ' never called.
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' InsuranceList reports its own errors inside the returned object. This method's catch
            ' handles only the authorisation failure or an unexpected error around that call.
            InsuranceDT = InsuranceList()
            Return InsuranceDT
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim InsureObj As InsuranceInfo = New InsuranceInfo()
            InsureObj.Success = False
            InsureObj.ReturnMessage = ex.Message
            Return InsureObj
        End Try
    End Function
    ' Get Insurance Information
    Private Shared Function InsuranceList() As InsuranceInfo
        ' Loads the insurance rows from PortalUserBLL.GetInsurance and maps PIC_CODE and PIC_DESC
        ' into InsuranceMaster items. Success is reported only when at least one row was mapped.
        ' Every exception is logged and returned as Success False with its message.
        Dim gen As New GenFunction
        Dim InsuranceData As InsuranceInfo = New InsuranceInfo()
        Dim ReturnSuccess As Boolean = False
        Dim insuranceMasterList As New System.Collections.Generic.List(Of InsuranceMaster)()
        Dim ReturnMessage As String = ""
        Try
            Dim criteria As New Cylaza.Sysatro.CAS.Core.Criteria
            Dim dt As DataTable = New DataTable
            criteria.Clear()
            criteria.Add("Active", "=", "Y", "")
            ' No argument is passed, so what the list contains depends entirely on the
            ' GetInsurance query.
            dt = (New PortalUserBLL).GetInsurance
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim objinsure As New InsuranceMaster()
                        With objinsure
                            ' CStr on a DBNull value throws InvalidCastException. One null code or
                            ' description therefore fails the whole call, with no empty-string
                            ' fallback as in the radiology mapping.
                            .InsuranceCode = CStr(dr("PIC_CODE"))
                            .InsuranceName = CStr(dr("PIC_DESC"))
                        End With
                        insuranceMasterList.Add(objinsure)
                    Next
                    If insuranceMasterList.Count > 0 Then
                        ReturnSuccess = True
                        ReturnMessage = "Success"
                    Else
                        ReturnSuccess = False
                        ReturnMessage = "Failure"
                    End If
                Else
                    ' An empty table is reported as "No Data found" and a Nothing table as "Error
                    ' in Fetching Insurance". Both are thrown, so the catch below produces the
                    ' failure response.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Insurance")
            End If
            ' These assignments sit after the If block. They run only when rows were mapped,
            ' because both Else branches throw first.
            InsuranceData.Success = ReturnSuccess
            InsuranceData.ReturnMessage = ReturnMessage
            InsuranceData.InsuranceList = insuranceMasterList
            Return InsuranceData
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            InsuranceData.Success = False
            InsuranceData.ReturnMessage = ex.Message
            ' On failure the object is returned with only Success and ReturnMessage set, so
            ' InsuranceList keeps the empty list created when the object was built.
            Return InsuranceData
        End Try


    End Function

    ''' <summary>
    ''' <para>Description   :   Webmethod to Get Policy</para>
    ''' <para>Created Date  :   25 AUG 2020</para>
    ''' </summary>
    <WebMethod()>
    Public Function GetPolicy(ByVal AuthorizationID As String, ByVal UserName As String, ByVal Insurance As String) As PolicyInfo
        Dim gen As New GenFunction
        Dim PolicyData As PolicyInfo
        Try
            ' The authorisation check runs before PolicyList, so an invalid ID never reaches the
            ' policy query.
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' PolicyList handles its own failures and returns them as Success False. This call
            ' itself only throws for unexpected errors.
            PolicyData = PolicyList(Insurance)
            Return PolicyData
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim PolicyObj As PolicyInfo = New PolicyInfo()
            PolicyObj.Success = False
            PolicyObj.ReturnMessage = ex.Message
            Return PolicyObj
        End Try
    End Function
    ''' <summary>
    ''' Returns the policies for one insurance code. Insurance is passed to GetPolicy unchanged,
    ''' with no trim or empty check, so a blank value reaches the query as it is.
    ''' </summary>
    Private Shared Function PolicyList(Insurance As String) As PolicyInfo
        Dim gen As New GenFunction
        Dim PolicyData As PolicyInfo = New PolicyInfo()
        Dim ReturnSuccess As Boolean = False
        Dim policyMasterList As New System.Collections.Generic.List(Of PolicyMaster)()
        Dim ReturnMessage As String = ""
        Try
            Dim criteria As New Cylaza.Sysatro.CAS.Core.Criteria
            Dim dt As DataTable = New DataTable
            ' The table must contain PPC_CODE, PPC_DESC, PPC_OP and PPC_IP. A missing column
            ' throws in the loop, and the catch returns a failure.
            dt = (New PortalUserBLL).GetPolicy(Insurance)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim obj As New PolicyMaster()
                        With obj
                            ' All four columns go through CStr. A DBNull in any of them throws
                            ' InvalidCastException and fails the whole list, not just that row.
                            .PolicyCode = CStr(dr("PPC_CODE"))
                            .PolicyName = CStr(dr("PPC_DESC"))
                            .PolicyOP = CStr(dr("PPC_OP"))
                            .PolicyIP = CStr(dr("PPC_IP"))
                        End With
                        policyMasterList.Add(obj)
                    Next
                    If policyMasterList.Count > 0 Then
                        ReturnSuccess = True
                        ReturnMessage = "Success"
                    Else
                        ReturnSuccess = False
                        ReturnMessage = "Failure"
                    End If
                Else
                    ' Zero rows and a Nothing table each throw their own message. The catch turns
                    ' both into Success False with that text.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Policy")
            End If
            ' This is reached only after every row mapped without error, because both failure
            ' branches above throw first.
            PolicyData.Success = ReturnSuccess
            PolicyData.ReturnMessage = ReturnMessage
            PolicyData.PolicyList = policyMasterList
            Return PolicyData
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            PolicyData.Success = False
            PolicyData.ReturnMessage = ex.Message
            Return PolicyData
        End Try
    End Function

    ''' <summary>
    ''' <para> Method to add Insurance  </para>
    ''' </summary>
    <WebMethod(True)>
    Public Function InsertorUpdateInsurance(ByVal AuthorisationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal Policy As String, ByVal Insurance As String, ByVal PortalUser As String, ByVal Slno As String) As InsuranceInfo
        ' The steps run in this order: authorisation check, hospital code stored in session,
        ' portal settings read for the default portal user code, then the DTO is filled and
        ' UpdateInsurance is called. Any failure before the last step returns an error without
        ' attempting the update.
        Dim ldt As DataTable
        Dim gen As New GenFunction
        Dim insuranceInfoData As New InsuranceInfo
        Dim portaluser_bll As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL

        Try
            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' WebMethod(True) enables session state, which this assignment needs. It runs before
            ' the settings check, so the session keeps the hospital code even when a later step
            ' fails.
            HttpContext.Current.Session("HoCode") = HospitalCode
            Dim portaluser_dto As New Cylaza.Sysatro.CAS.Core.PortalInsuranceDto
            ' Portal settings are looked up per hospital. The same HospitalCode therefore decides
            ' both the session value and which default portal user code goes into the DTO.
            ldt = portaluser_bll.GetPortalSettings(HospitalCode)
            If Not IsNothing(ldt) Then
                If ldt.Rows.Count > 0 Then
                    ' Only the first settings row is read. Its PSC_DEFPORTALUSCODE becomes
                    ' US_CODE, and an empty value stops the call before any update.
                    portaluser_dto.US_CODE = ldt.Rows(0).Item("PSC_DEFPORTALUSCODE")
                    If portaluser_dto.US_CODE.Length = 0 Then
                        Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                    End If
                Else
                    ' A Nothing table and an empty table both give "Portal Settings is not
                    ' available.", so the response does not say which case occurred.
                    Throw New Exception("Portal Settings is not available.")
                End If
            Else
                Throw New Exception("Portal Settings is not available.")
            End If

            ' The four request values are copied into the DTO without conversion or validation,
            ' with PortalUser going to punslno. What the update does with Slno is decided by
            ' UpdateInsurance.
            portaluser_dto.punslno = PortalUser
            portaluser_dto.PIC_CODE = Insurance
            portaluser_dto.PPC_CODE = Policy
            portaluser_dto.Slno = Slno
            Dim blnOut As Boolean = portaluser_bll.UpdateInsurance(portaluser_dto)
            ' If UpdateInsurance returns False, nothing is set here. The response then keeps
            ' Success at the Boolean default False and ReturnMessage as Nothing, with no error
            ' text.
            If blnOut = True Then
                insuranceInfoData.Success = True
                insuranceInfoData.ReturnMessage = "Insurance added successfully"
            End If
            Return insuranceInfoData
        Catch ex As Exception
            ' The catch reuses the same response object, so Success False and the exception
            ' message overwrite anything set earlier.
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            insuranceInfoData.Success = False
            insuranceInfoData.ReturnMessage = ex.Message
            Return insuranceInfoData
        End Try
    End Function

    ''' <summary>
    ''' <para> Method to Update Insurance To User </para>
    ''' </summary>
    <WebMethod(True)>
    Public Function UpdateInsuranceForUser(ByVal AuthorisationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal InsuranceSlNo As String, ByVal PortalUser As String) As InsuranceInfo
        ' Unlike InsertorUpdateInsurance, this method reads no portal settings and writes nothing
        ' to session. It goes straight from the authorisation check to the update.
        Dim gen As New GenFunction
        Dim insuranceInfoData As New InsuranceInfo
        Dim portaluser_bll As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
        Try
            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' PortalUser is passed first and InsuranceSlNo second. Both are strings from the
            ' request, passed without trimming or checking.
            Dim blnOut As Boolean = portaluser_bll.UpdatePortalInsurance(PortalUser, InsuranceSlNo)
            ' A False result from UpdatePortalInsurance leaves Success False and ReturnMessage
            ' Nothing. Callers should treat a missing message together with Success False as an
            ' update that did not apply.
            If blnOut = True Then
                insuranceInfoData.Success = True
                insuranceInfoData.ReturnMessage = "Insurance updated against user successfully"
            End If
            Return insuranceInfoData
        Catch ex As Exception
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            insuranceInfoData.Success = False
            insuranceInfoData.ReturnMessage = ex.Message
            Return insuranceInfoData
        End Try
    End Function

#End Region


End Class

#Region "Class"
''' <summary>
''' Result holder that pairs a doctor code and booking date with available token sessions and fees.
''' It uses the same Success and ReturnMessage convention as the web method results above.
''' </summary>
Public Class AppAvailability
    Private _DoctorCode As String
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal Value As String)
            _DoctorCode = Value
        End Set
    End Property
    Private _BookingDate As String
    Public Property BookingDate() As String
        Get
            Return _BookingDate
        End Get
        Set(ByVal Value As String)
            _BookingDate = Value
        End Set
    End Property
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal Value As Boolean)
            _Success = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    ''' <summary>
    ''' Both lists start empty, so an instance that is never filled serialises empty lists rather
    ''' than null. A caller can still assign Nothing through the setter.
    ''' </summary>
    Private _TokenList As New System.Collections.Generic.List(Of AvailableTokens)
    Public Property TokenList() As List(Of AvailableTokens)
        Get
            Return _TokenList
        End Get
        Set(ByVal value As List(Of AvailableTokens))
            _TokenList = value
        End Set
    End Property
    Private _Fees As New System.Collections.Generic.List(Of ApplicableFees)
    Public Property Fees() As List(Of ApplicableFees)
        Get
            Return _Fees
        End Get
        Set(ByVal value As List(Of ApplicableFees))
            _Fees = value
        End Set
    End Property
End Class
''' <summary>
''' One session's availability. NoOfTokens is a count, while the times and slots are plain strings,
''' so their format is whatever the code that fills them writes.
''' </summary>
Public Class AvailableTokens
    Private _SessionCode As String
    Public Property SessionCode() As String
        Get
            Return _SessionCode
        End Get
        Set(ByVal Value As String)
            _SessionCode = Value
        End Set
    End Property
    Private _SessionName As String
    Public Property SessionName() As String
        Get
            Return _SessionName
        End Get
        Set(ByVal Value As String)
            _SessionName = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer with a default of 0, so an unset count cannot be told apart from a session with no
    ''' tokens.
    ''' </summary>
    Private _NoOfTokens As Integer
    Public Property NoOfTokens() As Integer
        Get
            Return _NoOfTokens
        End Get
        Set(ByVal Value As Integer)
            _NoOfTokens = Value
        End Set
    End Property
    Private _TimeSlots As String
    Public Property TimeSlots() As String
        Get
            Return _TimeSlots
        End Get
        Set(ByVal Value As String)
            _TimeSlots = Value
        End Set
    End Property
    Private _StartTime As String
    Public Property StartTime() As String
        Get
            Return _StartTime
        End Get
        Set(ByVal Value As String)
            _StartTime = Value
        End Set
    End Property
    Private _EndTime As String
    Public Property EndTime() As String
        Get
            Return _EndTime
        End Get
        Set(ByVal Value As String)
            _EndTime = Value
        End Set
    End Property
End Class
''' <summary>
''' Fees are Integer, so only whole amounts can be held. A fee that is never set reads as 0, the
''' same as a genuinely free item.
''' </summary>
Public Class ApplicableFees
    Private _RegistrationFee As Integer
    Public Property RegistrationFee() As Integer
        Get
            Return _RegistrationFee
        End Get
        Set(ByVal Value As Integer)
            _RegistrationFee = Value
        End Set
    End Property
    Private _ConsultationFee As Integer
    Public Property ConsultationFee() As Integer
        Get
            Return _ConsultationFee
        End Get
        Set(ByVal Value As Integer)
            _ConsultationFee = Value
        End Set
    End Property
    Private _BookingFee As Integer
    Public Property BookingFee() As Integer
        Get
            Return _BookingFee
        End Get
        Set(ByVal Value As Integer)
            _BookingFee = Value
        End Set
    End Property
End Class
''' <summary>
''' Appointment result carrying patient, doctor, date, token and slot values as strings. It also
''' carries two separate identifiers, AppointmentSerialNumber and AppointmentSerialId, plus the
''' usual Success and ReturnMessage pair.
''' </summary>
Public Class AppointmentInfo
    Private _PatientID As String
    Public Property PatientID() As String
        Get
            Return _PatientID
        End Get
        Set(ByVal Value As String)
            _PatientID = Value
        End Set
    End Property
    Private _PatientName As String
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal Value As String)
            _PatientName = Value
        End Set
    End Property
    Private _BookingDate As String
    Public Property BookingDate() As String
        Get
            Return _BookingDate
        End Get
        Set(ByVal Value As String)
            _BookingDate = Value
        End Set
    End Property
    Private _TokenNumber As String
    Public Property TokenNumber() As String
        Get
            Return _TokenNumber
        End Get
        Set(ByVal Value As String)
            _TokenNumber = Value
        End Set
    End Property
    Private _SlotTime As String
    Public Property SlotTime() As String
        Get
            Return _SlotTime
        End Get
        Set(ByVal Value As String)
            _SlotTime = Value
        End Set
    End Property
    Private _DoctorCode As String
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal Value As String)
            _DoctorCode = Value
        End Set
    End Property
    ''' <summary>
    ''' AppointmentSerialNumber and AppointmentSerialId are independent fields. Setting one does not
    ''' fill the other.
    ''' </summary>
    Private _AppointmentSerialNumber As String
    Public Property AppointmentSerialNumber() As String
        Get
            Return _AppointmentSerialNumber
        End Get
        Set(ByVal Value As String)
            _AppointmentSerialNumber = Value
        End Set
    End Property
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal Value As Boolean)
            _Success = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    Private _AppointmentSerialId As String
    Public Property AppointmentSerialId() As String
        Get
            Return _AppointmentSerialId
        End Get
        Set(ByVal Value As String)
            _AppointmentSerialId = Value
        End Set
    End Property
End Class

''' <summary>
''' Hospital list result. HospitalInfoList starts as an empty list, so a failure response built from
''' a new instance still carries an empty list.
''' </summary>
Public Class HospitalInfo
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal Value As Boolean)
            _Success = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    Private _HospitalInfoList As New System.Collections.Generic.List(Of HospitalList)
    Public Property HospitalInfoList() As List(Of HospitalList)
        Get
            Return _HospitalInfoList
        End Get
        Set(ByVal Value As List(Of HospitalList))
            _HospitalInfoList = Value
        End Set
    End Property
End Class

''' <summary>
''' One hospital's details. Every field is a string with no format checks, so codes, phone numbers
''' and addresses are stored as given.
''' </summary>
Public Class HospitalList
    Private _HospitalCode As String
    Public Property HospitalCode() As String
        Get
            Return _HospitalCode
        End Get
        Set(ByVal Value As String)
            _HospitalCode = Value
        End Set
    End Property
    Private _HospitalName As String
    Public Property HospitalName() As String
        Get
            Return _HospitalName
        End Get
        Set(ByVal Value As String)
            _HospitalName = Value
        End Set
    End Property
    Private _HospitalShortCode As String
    Public Property HospitalShortCode() As String
        Get
            Return _HospitalShortCode
        End Get
        Set(ByVal Value As String)
            _HospitalShortCode = Value
        End Set
    End Property
    Private _HospitalAddress As String
    Public Property HospitalAddress() As String
        Get
            Return _HospitalAddress
        End Get
        Set(ByVal Value As String)
            _HospitalAddress = Value
        End Set
    End Property
    Private _HospitalEmail As String
    Public Property HospitalEmail() As String
        Get
            Return _HospitalEmail
        End Get
        Set(ByVal Value As String)
            _HospitalEmail = Value
        End Set
    End Property
    Private _HospitalPhone As String
    Public Property HospitalPhone() As String
        Get
            Return _HospitalPhone
        End Get
        Set(ByVal Value As String)
            _HospitalPhone = Value
        End Set
    End Property
    Private _HospitalWeb As String
    Public Property HospitalWeb() As String
        Get
            Return _HospitalWeb
        End Get
        Set(ByVal Value As String)
            _HospitalWeb = Value
        End Set
    End Property

End Class

''' <summary>
''' Speciality list result following the same pattern. SpecialityInfoList starts empty.
''' </summary>
Public Class SpecialityInfo
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal Value As Boolean)
            _Success = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    Private _SpecialityInfoList As New System.Collections.Generic.List(Of SpecilaityData)
    Public Property SpecialityInfoList() As List(Of SpecilaityData)
        Get
            Return _SpecialityInfoList
        End Get
        Set(ByVal Value As List(Of SpecilaityData))
            _SpecialityInfoList = Value
        End Set
    End Property
End Class

''' <summary>
''' One speciality entry with code, name and short code, all plain strings. The class name is used
''' as it stands by SpecialityInfo.
''' </summary>
Public Class SpecilaityData
    Private _SpecialityCode As String
    Public Property SpecialityCode() As String
        Get
            Return _SpecialityCode
        End Get
        Set(ByVal Value As String)
            _SpecialityCode = Value
        End Set
    End Property
    Private _SpecialityName As String
    Public Property SpecialityName() As String
        Get
            Return _SpecialityName
        End Get
        Set(ByVal Value As String)
            _SpecialityName = Value
        End Set
    End Property
    Private _SpecialityShortCode As String
    Public Property SpecialityShortCode() As String
        Get
            Return _SpecialityShortCode
        End Get
        Set(ByVal Value As String)
            _SpecialityShortCode = Value
        End Set
    End Property

End Class

''' <summary>
''' Doctor list result. DoctorInfoList starts empty, and Success and ReturnMessage report the
''' outcome.
''' </summary>
Public Class DoctorInfo
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal Value As Boolean)
            _Success = Value
        End Set
    End Property
    Private _ReturnMessage As String
    Public Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
        Set(ByVal Value As String)
            _ReturnMessage = Value
        End Set
    End Property
    Private _DoctorInfoList As New System.Collections.Generic.List(Of DoctorDetails)
    Public Property DoctorInfoList() As List(Of DoctorDetails)
        Get
            Return _DoctorInfoList
        End Get
        Set(ByVal Value As List(Of DoctorDetails))
            _DoctorInfoList = Value
        End Set
    End Property
End Class

''' <summary>
''' One doctor entry. It carries the doctor's own code and names together with the speciality code
''' and name, so each entry holds its speciality values directly.
''' </summary>
Public Class DoctorDetails
    Private _DoctorCode As String
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal Value As String)
            _DoctorCode = Value
        End Set
    End Property
    Private _DoctorName As String
    Public Property DoctorName() As String
        Get
            Return _DoctorName
        End Get
        Set(ByVal Value As String)
            _DoctorName = Value
        End Set
    End Property
    Private _DoctorShortName As String
    Public Property DoctorShortName() As String
        Get
            Return _DoctorShortName
        End Get
        Set(ByVal Value As String)
            _DoctorShortName = Value
        End Set
    End Property
    Private _SpecialityCode As String
    Public Property SpecialityCode() As String
        Get
            Return _SpecialityCode
        End Get
        Set(ByVal Value As String)
            _SpecialityCode = Value
        End Set
    End Property
    Private _SpecialityName As String
    Public Property SpecialityName() As String
        Get
            Return _SpecialityName
        End Get
        Set(ByVal Value As String)
            _SpecialityName = Value
        End Set
    End Property

End Class

#End Region
