Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Math
Imports System.Drawing
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.IO


Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

#Region "Online Payment"
    ''' <summary>
    ''' Checks the caller's authorisation, then hands the payment details to UpdateAppointment_Token
    ''' with an empty fee type and three zero fees, so no fee breakdown is recorded; unlike
    ''' UpdateAppointmentWithFee, it sends no confirmation mail.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateAppointmentNew(ByVal AuthorisationID As String, ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal Amount As String, ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, ByVal UserName As String, ByVal PatientMobile As String, ByVal PatientEmail As String) As AppointmentInfo
        Dim objGen As New GenFunction
        Try
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Dim objAppt As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
            Dim setting As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            Dim objSettings As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            setting = objSettings.GetHospitalSettings()
            ' Amount is passed through as given, with no check against any fee.
            Return UpdateAppointment_Token(BookingSlno, HospitalCode, Amount, TransactionID, ResponseString, Status, PatientMobile, PatientEmail, "", 0, 0, 0)
        Catch ex As Exception
            ' Any failure, including an invalid authorisation ID, is logged and returned as a new
            ' AppointmentInfo with Success False and the exception text.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim aa As New AppointmentInfo
            aa.Success = False
            aa.ReturnMessage = ex.Message
            Return aa
        End Try
    End Function

    ''' <summary>
    ''' Does the same update as UpdateAppointmentNew, but only after the collected amount equals the
    ''' sum of the three fees, which are then passed with fee type "HOSPFEE".
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateAppointmentWithFee(ByVal AuthorisationID As String, ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal RegistrationFee As String, ByVal BookingFee As String, ByVal ConsultationFee As String, ByVal CollectedAmount As String, ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, ByVal UserName As String, ByVal PatientMobile As String, ByVal PatientEmail As String) As AppointmentInfo
        Dim objGen As New GenFunction
        Dim retInfo As New AppointmentInfo
        Try
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Dim objAppt As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
            Dim setting As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            Dim objSettings As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            setting = objSettings.GetHospitalSettings()
            Dim pattDto As New Cylaza.Sysatro.CAS.Core.PatientDto
            Dim crit As New Cylaza.Sysatro.CAS.Core.Criteria
            Dim feeCalcDto As New Cylaza.Sysatro.CAS.Core.AppFeeCalcDTO
            pattDto.MultiHospitalCode = HospitalCode
            ' CDbl throws on a non-numeric CollectedAmount, which ends in the catch, while Val
            ' reads a blank or non-numeric fee as 0. For example, collected "150" with fees "100",
            ' "50" and "" sums to 150 and passes, but "150.5" against the same fees fails, since
            ' the comparison is exact.
            If CDec(CDbl(CollectedAmount)) <> CDec(Val(RegistrationFee)) + CDec(Val(ConsultationFee)) + CDec(Val(BookingFee)) Then
                Throw New Exception("Collected amount is not matching with fee details.")
            Else
                retInfo = UpdateAppointment_Token(BookingSlno, HospitalCode, CollectedAmount, TransactionID, ResponseString, Status, PatientMobile, PatientEmail, "HOSPFEE", Val(RegistrationFee), Val(ConsultationFee), Val(BookingFee))
                If retInfo.Success = True Then
                    ' The mail is sent only after a successful update, and its Boolean result does
                    ' not change retInfo, so a mail failure still returns success.
                    SendApntSlipAsMail(BookingSlno, HospitalCode)
                End If
                Return retInfo
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Only Success and ReturnMessage are set, on the same retInfo instance that the method
            ' would otherwise have returned.
            retInfo.Success = False
            retInfo.ReturnMessage = ex.Message
            Return retInfo
        End Try
    End Function

#End Region

End Class
