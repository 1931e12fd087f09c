' Serves web methods that return a patient summary and a doctor summary, and provides a shared
' helper that cancels a booking. Each public method first checks that the user name is non-empty
' and that CheckAuthorizationID accepts the ID, then hands off to a private builder. The builders
' query business-layer objects, read rows from the returned DataTables, and map them into result
' objects, turning DBNull columns into empty strings. Every path catches its exceptions, logs the
' method name, the message and the request URL, and returns a result with a false flag and the
' message instead of throwing. The only shared state written here is the session value HoCode.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.IO
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic
Imports System.Data
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Cancels one booking, found by its serial number and hospital code, and reports the outcome
    ''' in a CancelAppointmntInfo instead of throwing. The booking is marked cancelled and given a
    ''' remark, then stamped with the default portal user code from portal settings before
    ''' AppointmentBLL.Cancel is called.
    ''' </summary>
    Private Shared Function CancelAppointment_slno(ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal SendSms As String) As CancelAppointmntInfo
        Dim AppBl As AppointmentBLL
        Dim Appointment As New Cylaza.Sysatro.CAS.Core.AppointmentDto
        Dim Cr As Criteria
        Dim ptdt As DataTable
        Dim gen As New GenFunction
        Dim cancelapp As New CancelAppointmntInfo
        Dim blPortalUser As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL()

        Cr = New Criteria
        AppBl = New AppointmentBLL
        Try
            Dim objResult As New Object
            Cr.Clear()
            ' Both key values are trimmed, so padded input still matches; the "And" joins the two
            ' conditions and the empty connector ends the chain.
            Cr.Add("ApBk_SLNO", "=", BookingSlno.Trim, "And")
            Cr.Add("ApBk_LocalHospitalCode", "=", HospitalCode.Trim, "")
            ' Only the first matching booking is used; if the lookup returns nothing to index, the
            ' resulting exception falls into the Catch and comes back as the failure message.
            Appointment = (New AppointmentBLL).Retrieve(Cr)(0)
            ' Any non-empty cancel flag counts as already cancelled, so a repeated call returns
            ' Success False with "Appointment Already Cancelled" and Cancel is not reached again.
            If Appointment.ApBk_AppCancel <> "" Then
                Throw New System.Exception("Appointment Already Cancelled")
            Else
                Appointment.ApBk_AppCancel = "Y"
                ' The remark records the caller, e.g. UserName "clinicA" gives "Cancelled by API
                ' User- clinicA".
                Appointment.ApBk_AppCancelRemark = "Cancelled by API User- " & UserName & ""
                ptdt = blPortalUser.GetPortalSettings()
                If Not IsNothing(ptdt) Then
                    If ptdt.Rows.Count > 0 Then
                        ' Appending "" turns a DBNull cell into an empty string, so the length
                        ' check below also catches a null column.
                        Appointment.UserCode = ptdt.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        ' A missing table, an empty table and a blank user code each throw before
                        ' Cancel, so no booking is cancelled without a portal user code set on it.
                        If Appointment.UserCode.Length = 0 Then
                            Throw New System.Exception("Portal Usercode is not updated in Portal Settings.")
                        End If
                    Else
                        Throw New System.Exception("Portal Settings is not available.")
                    End If
                Else
                    Throw New System.Exception("Portal Settings is not available.")
                End If
                ' Cancel runs only after the flag, remark and user code are all set on the DTO;
                ' SendSms is passed through unchanged.
                objResult = (New AppointmentBLL).Cancel(Appointment, SendSms)

                ' Cancel's result is read by type: a Boolean True or False maps to the two fixed
                ' messages, and any other value is treated as success.
                If TypeOf (objResult) Is Boolean Then
                    If (objResult) Then
                        cancelapp.Success = True
                        cancelapp.ReturnMessage = "Appointment Cancelled successfully."
                        Return cancelapp
                    Else
                        cancelapp.Success = False
                        cancelapp.ReturnMessage = "Error on Cancelling Appointment."
                        Return cancelapp
                    End If
                Else
                    ' A non-Boolean result is reported as success, and its ToString text becomes
                    ' the message returned to the caller.
                    cancelapp.Success = True
                    cancelapp.ReturnMessage = objResult.ToString()
                    Return cancelapp
                End If
            End If
        Catch ex As System.Exception
            ' The log line pulls the raw URL from HttpContext.Current, so logging expects to run
            ' inside a web request.
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            cancelapp.Success = False
            cancelapp.ReturnMessage = ex.Message
            Return cancelapp
        End Try
    End Function
    ''' <summary>
    ''' WebMethod(True) turns on session state, which GetPatientInfo needs when it writes HoCode
    ''' into HttpContext.Current.Session.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetPatientLatestInfo(ByVal AuthorisationID As String, ByVal UserName As String, ByVal PatientID As String, ByVal HospitalCode As String) As PatientInfoDetails

        Dim _gen As New GenFunction
        Dim dt As DataTable
        Dim bl As AppointmentBLL
        Dim Appointment As AppointmentDTO
        Dim cr As Criteria

        Try
            ' A Nothing user name throws on Trim; that exception is caught below and returned as
            ' the message, just like a blank name.
            If UserName.Trim.Length = 0 Then
                Throw New System.Exception("Invalid User Name.")
            Else
                'validates the AuthorisationID
                If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                    Throw New System.Exception("Invalid Authorisation ID.")
                End If
            End If
            bl = New AppointmentBLL
            ' The patient data is read only after both the user name check and the authorisation
            ' check have passed.
            Return GetPatientInfo(PatientID, HospitalCode)
        Catch ex As System.Exception
            ' Any failure, including a failed authorisation check, produces a fresh
            ' PatientInfoDetails carrying only Success False and the message.
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultStatus As New PatientInfoDetails
            resultStatus.Success = False
            resultStatus.ReturnMessage = ex.Message
            Return resultStatus
        End Try
    End Function
    ''' <summary>
    ''' Builds a patient summary in five steps: patient details, last visit, future appointments,
    ''' last lab results and lab/radiology result status. Each step reads from its own
    ''' business-layer call and skips quietly when the table is Nothing or empty. An exception at
    ''' any step discards the partly filled object.
    ''' </summary>
    Private Function GetPatientInfo(ByVal PatientID As String, ByVal HospitalCode As String) As PatientInfoDetails
        Dim patdt As DataTable
        Dim lastvisit As DataTable
        Dim futureappdt As DataTable
        Dim resultdt As DataTable
        Dim labradresultdt As DataTable
        Dim appBL As AppointmentBLL
        Dim resultBL As LabResultBLL
        Dim futureapplist As List(Of FutureVisitDetl)
        Dim labtestprofiledetl As List(Of LastLabResult)
        Dim labpatientdetlinfo As New PatientInfoDetails
        Dim resultsts As New List(Of ResultStatus)
        futureapplist = New List(Of FutureVisitDetl)
        labtestprofiledetl = New List(Of LastLabResult)
        Dim gen As New GenFunction
        patdt = New DataTable
        lastvisit = New DataTable
        labradresultdt = New DataTable
        resultdt = New DataTable
        futureappdt = New DataTable

        Try
            Dim patBL As New Cylaza.Sysatro.CAS.Domain.PatientBLL
            ' Only the first row of the patient detail table is read.
            patdt = patBL.GetPatientDetl(PatientID)
            If Not IsNothing(patdt) Then
                If patdt.Rows.Count > 0 Then
                    ' PatientName is left unset when the column is null, while the address and
                    ' mobile fields fall back to "".
                    If Not IsDBNull(patdt.Rows(0)("PTC_PTNAME")) Then
                        labpatientdetlinfo.PatientName = patdt.Rows(0)("PTC_PTNAME").ToString()
                    End If
                    labpatientdetlinfo.PatientAdd1 = If(Not IsDBNull(patdt.Rows(0)("PTC_LOADD1")), patdt.Rows(0)("PTC_LOADD1").ToString(), "")
                    labpatientdetlinfo.PatientAdd2 = If(Not IsDBNull(patdt.Rows(0)("PTC_LOADD2")), patdt.Rows(0)("PTC_LOADD2").ToString(), "")
                    labpatientdetlinfo.PatientAdd3 = If(Not IsDBNull(patdt.Rows(0)("PTC_LOADD3")), patdt.Rows(0)("PTC_LOADD3").ToString(), "")
                    labpatientdetlinfo.PatientMobile = If(Not IsDBNull(patdt.Rows(0)("PTC_MOBILE")), patdt.Rows(0)("PTC_MOBILE").ToString(), "")
                End If
            End If

            lastvisit = patBL.GetPatientLastVisit(PatientID)
            If Not IsNothing(lastvisit) Then
                If lastvisit.Rows.Count > 0 Then
                    ' Only the first row is used, so the visit data comes from the row ordering
                    ' that GetPatientLastVisit returns.
                    labpatientdetlinfo.LastVisitDate = If(Not IsDBNull(lastvisit.Rows(0)("VSD_DATE")), lastvisit.Rows(0)("VSD_DATE").ToString(), "")
                    labpatientdetlinfo.VisitDoctor = If(Not IsDBNull(lastvisit.Rows(0)("DOC_NAME")), lastvisit.Rows(0)("DOC_NAME").ToString(), "")
                    labpatientdetlinfo.VisitDocDept = If(Not IsDBNull(lastvisit.Rows(0)("DPC_DESC")), lastvisit.Rows(0)("DPC_DESC").ToString(), "")
                End If
            End If
            Dim objhospsett As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            Dim objsettBL As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            ' Stores the caller's hospital code under the session key HoCode before hospital
            ' settings are loaded; the value stays in the session after this call returns.
            System.Web.HttpContext.Current.Session("HoCode") = HospitalCode
            objhospsett = objsettBL.GetHospitalSettings()

            appBL = New AppointmentBLL
            futureappdt = appBL.GetFutureAppointment(PatientID)
            If Not IsNothing(futureappdt) Then
                If futureappdt.Rows.Count > 0 Then
                    For Each row As DataRow In futureappdt.Rows
                        Dim futureappointment As New FutureVisitDetl
                        futureappointment.AppointmentDate = If(Not IsDBNull(row("PTD_DATE")), row("PTD_DATE").ToString(), "")
                        ' The hospital's appointment mode picks the column: TimeSlot mode reports
                        ' APPOINTMENTTIME, and any other mode reports TOKEN in the same
                        ' AppointmentTokenTime field.
                        If objhospsett.AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeSlot Then
                            futureappointment.AppointmentTokenTime = If(Not IsDBNull(row("APPOINTMENTTIME")), row("APPOINTMENTTIME").ToString(), "")
                        Else
                            futureappointment.AppointmentTokenTime = If(Not IsDBNull(row("TOKEN")), row("TOKEN").ToString(), "")
                        End If
                        futureappointment.AppointmentDoctor = If(Not IsDBNull(row("DOC_NAME")), row("DOC_NAME").ToString(), "")
                        futureapplist.Add(futureappointment)
                    Next
                End If
                ' The list is assigned whenever the table exists, so an empty table gives an empty
                ' list, while a Nothing table leaves FutureVisitList unset.
                labpatientdetlinfo.FutureVisitList = futureapplist
            End If

            resultBL = New LabResultBLL
            resultdt = resultBL.GetLastLabResultDetl(PatientID)
            If Not IsNothing(resultdt) Then
                If resultdt.Rows.Count > 0 Then
                    For Each row As DataRow In resultdt.Rows
                        Dim labtestprofile As New LastLabResult
                        labtestprofile.TestDate = If(Not IsDBNull(row("TSD_SMPACCEPTEDDT")), row("TSD_SMPACCEPTEDDT").ToString(), "")
                        labtestprofile.TestResultName = If(Not IsDBNull(row("PDC_DESC")), row("PDC_DESC").ToString(), "")
                        ' A result value is set only when TSC_RESULT or TSN_RESULT is not DBNull.
                        If Not IsDBNull(row("TSC_RESULT")) OrElse Not IsDBNull(row("TSN_RESULT")) Then
                            ' A norm type of "N" takes the numeric column TSN_RESULT and any other
                            ' value takes TSC_RESULT; e.g. a row with TSC_NORMTYPE "N" and
                            ' TSN_RESULT 5.4 yields "5.4".
                            If row("TSC_NORMTYPE") = "N" Then
                                labtestprofile.TestResultValue = If(Not IsDBNull(row("TSN_RESULT")), row("TSN_RESULT").ToString(), "")
                            Else
                                labtestprofile.TestResultValue = If(Not IsDBNull(row("TSC_RESULT")), row("TSC_RESULT").ToString(), "")
                            End If
                        End If
                        labtestprofile.TestRemark = If(Not IsDBNull(row("TESTREMARKS")), row("TESTREMARKS").ToString(), "")
                        labtestprofiledetl.Add(labtestprofile)
                    Next
                End If
                ' Lab results follow the same rule as future visits: a list whenever the table
                ' exists, even if it is empty.
                labpatientdetlinfo.LastLabResultDetails = labtestprofiledetl
            End If
            ' Reuses the same LabResultBLL instance to fetch the procedures and their status
            ' strings for results that are ready.
            labradresultdt = resultBL.GetResultReadyLabRad(PatientID)
            If Not IsNothing(labradresultdt) Then
                If labradresultdt.Rows.Count > 0 Then
                    For Each row As DataRow In labradresultdt.Rows
                        Dim resultstatus1 As New ResultStatus
                        resultstatus1.procedureDetl = If(Not IsDBNull(row("PROC")), row("PROC").ToString(), "")
                        resultstatus1.ResultStatus = If(Not IsDBNull(row("STATUS")), row("STATUS").ToString(), "")
                        resultsts.Add(resultstatus1)
                    Next
                End If
                labpatientdetlinfo.ResultStatusDetails = resultsts

            End If

            ' Success is set only after every step has finished, so a True flag means all five
            ' reads completed without an exception.
            labpatientdetlinfo.ReturnMessage = " Patient Details Loaded Successfully."
            labpatientdetlinfo.Success = True
            Return labpatientdetlinfo
        Catch ex As System.Exception
            ' The new object replaces any data already gathered, so the caller gets either a full
            ' summary or only an error.
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultStatus2 As New PatientInfoDetails
            resultStatus2.Success = False
            resultStatus2.ReturnMessage = ex.Message
            Return resultStatus2
        End Try
    End Function
    ''' <summary>
    ''' Runs the same user name and authorisation checks as GetPatientLatestInfo, then returns the
    ''' doctor search result.
    ''' </summary>
    <WebMethod(True)>
    Public Function DocInfo(ByVal AuthorizationID As String, ByVal UserName As String, ByVal DoCode As String, ByVal DocName As String, ByVal HospitalCode As String) As DocInfoDTOList

        Dim _gen As New GenFunction
        Try

            If UserName.Trim.Length = 0 Then
                Throw New System.Exception("Invalid User Name.")
            Else
                'validates the AuthorisationID
                If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                    Throw New System.Exception("Invalid Authorization ID.")
                End If

            End If


            ' The doctor search is driven by DoCode and DocName.
            Return GetDocInfo(DoCode, DocName, HospitalCode)
        Catch ex As System.Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultstatus As New DocInfoDTOList
            resultstatus.Status = False
            resultstatus.ReturnMessage = ex.Message
            Return resultstatus
        End Try
    End Function
    ''' <summary>
    ''' Lists doctors matching a code and/or name, mapping each row to a DocInfoDTO with ID, name
    ''' and department. Status is True even when no doctor matches; an empty table gives an empty
    ''' list.
    ''' </summary>
    Private Function GetDocInfo(ByVal DoCode As String, ByVal DocName As String, ByVal HoCode As String) As DocInfoDTOList

        Dim _gen As New GenFunction
        Dim docdt As New DataTable
        Dim docres As New DocInfoDTOList
        Dim Listres As New List(Of DocInfoDTO)

        Try
            Dim docBL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
            docdt = docBL.GetDoctorInfoList(DoCode, DocName)
            If Not IsNothing(docdt) Then
                If docdt.Rows.Count > 0 Then
                    For Each row As DataRow In docdt.Rows
                        Dim docs As New DocInfoDTO
                        docs.DoctorID = If(Not IsDBNull(row("DO_CODE")), row("DO_CODE").ToString(), "")
                        docs.DocName = If(Not IsDBNull(row("DOC_NAME")), row("DOC_NAME").ToString(), "")
                        docs.Department = If(Not IsDBNull(row("DPC_DESC")), row("DPC_DESC").ToString(), "")
                        Listres.Add(docs)
                    Next
                End If
                ' DocInfoList is set only when the table exists; a Nothing table leaves it unset
                ' while Status still becomes True.
                docres.DocInfoList = Listres
            End If
            docres.ReturnMessage = "Doctor Data Loaded Successfully."
            docres.Status = True
            Return docres
        Catch ex As System.Exception
            ' This result type reports through Status rather than Success, unlike the patient and
            ' cancel results.
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultstatus As New DocInfoDTOList
            resultstatus.Status = False
            resultstatus.ReturnMessage = ex.Message
            Return resultstatus
        End Try
    End Function
    ''' <summary>
    ''' Checks the user name and authorisation ID, then returns the current summary for one doctor.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetDoctorInfo(ByVal AuthorizationID As String, ByVal UserName As String, ByVal DoCode As String, ByVal HosipitalCode As String) As DoctorInfoDetails

        Dim _gen As New GenFunction
        Try
            If UserName.Trim.Length = 0 Then
                Throw New System.Exception("Invalid User Name.")
            Else
                'validates the AuthorisationID
                If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                    Throw New System.Exception("Invalid Authorization ID.")
                End If

            End If

            Return GetDoctorCurrentInfo(DoCode, HosipitalCode)
        Catch ex As System.Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultstatus As New DoctorInfoDetails
            resultstatus.Status = False
            resultstatus.ReturnMessage = ex.Message
            Return resultstatus
        End Try
    End Function
    ''' <summary>
    ''' Builds a doctor summary from six separate queries: profile, appointment and consultation
    ''' counts, surgery count, admitted count, panic values and VIP patients. Scalar parts take the
    ''' first row only; the list parts map every row. Counts are kept as strings, and a null count
    ''' becomes "".
    ''' </summary>
    Private Function GetDoctorCurrentInfo(ByVal DoCode As String, ByVal HospitalCode As String) As DoctorInfoDetails
        Dim _gen As New GenFunction
        Dim docdt As New DataTable
        Dim docconsult As New DataTable
        Dim docsurgery As New DataTable
        Dim docpatients As New DataTable
        Dim Panicdt As New DataTable
        Dim VIPdt As New DataTable
        Dim doctorinfo As New DoctorInfoDetails
        Dim paniclist As New List(Of PanicValueDetails)
        Dim vipipoplist As New List(Of VIPPatientDetails)
        Try
            Dim docBL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
            docdt = docBL.GetDoctorInfo(DoCode)
            If Not IsNothing(docdt) Then
                If docdt.Rows.Count > 0 Then
                    doctorinfo.DoctorID = If(Not IsDBNull(docdt.Rows(0)("DO_CODE")), docdt.Rows(0)("DO_CODE").ToString(), "")
                    doctorinfo.DocName = If(Not IsDBNull(docdt.Rows(0)("DOC_NAME")), docdt.Rows(0)("DOC_NAME").ToString(), "")
                    doctorinfo.Department = If(Not IsDBNull(docdt.Rows(0)("DPC_DESC")), docdt.Rows(0)("DPC_DESC").ToString(), "")
                End If
            End If

            ' Appointment and consultation counts come from the same row, so both are set together
            ' or neither is.
            docconsult = docBL.GetAppConsult(DoCode)
            If Not IsNothing(docconsult) Then
                If docconsult.Rows.Count > 0 Then
                    doctorinfo.NoOfAppointments = If(Not IsDBNull(docconsult.Rows(0)("APMNTCNT")), docconsult.Rows(0)("APMNTCNT").ToString(), "")
                    doctorinfo.NoOfConsultation = If(Not IsDBNull(docconsult.Rows(0)("VISITCNT")), docconsult.Rows(0)("VISITCNT").ToString(), "")
                End If
            End If

            docsurgery = docBL.GetSurgeryCount(DoCode)

            If Not IsNothing(docsurgery) Then
                If docsurgery.Rows.Count > 0 Then
                    doctorinfo.NoOfSurgery = If(Not IsDBNull(docsurgery.Rows(0)("SURGCNT")), docsurgery.Rows(0)("SURGCNT").ToString(), "")
                End If
            End If
            docpatients = docBL.getAdmittedPatient(DoCode)
            If Not IsNothing(docpatients) Then
                If docpatients.Rows.Count > 0 Then
                    doctorinfo.NoOfAdmitPatients = If(Not IsDBNull(docpatients.Rows(0)("ADMITCNT")), docpatients.Rows(0)("ADMITCNT").ToString(), "")
                End If
            End If
            ' Panic rows are mapped one by one, and the result value and range depend on the
            ' test's norm type.
            Panicdt = docBL.GetPanicValueDetails(DoCode)
            If Not IsNothing(Panicdt) Then
                If Panicdt.Rows.Count > 0 Then
                    For Each row As DataRow In Panicdt.Rows
                        Dim Panicresultdetl As New PanicValueDetails
                        Panicresultdetl.PatientID = If(Not IsDBNull(row("PT_NO")), row("PT_NO").ToString(), "")
                        Panicresultdetl.PatientName = If(Not IsDBNull(row("PTC_PTNAME")), row("PTC_PTNAME").ToString(), "")
                        Panicresultdetl.ProcedureName = If(Not IsDBNull(row("PDC_DESC")), row("PDC_DESC").ToString(), "")
                        ' Norm type "C" takes the text result and the text normal range as they
                        ' are; any other type takes the numeric result and builds a range from the
                        ' numeric limits.
                        If row("TSC_NORMTYPE") = "C" Then
                            Panicresultdetl.ResultValue = If(Not IsDBNull(row("TSC_RESULT")), row("TSC_RESULT").ToString(), "")
                            Panicresultdetl.ResultRange = If(Not IsDBNull(row("TSC_NORMAL")), row("TSC_NORMAL").ToString(), "")
                        Else
                            Panicresultdetl.ResultValue = If(Not IsDBNull(row("TSN_RESULT")), row("TSN_RESULT").ToString(), "")
                            ' Each missing limit becomes "0", e.g. a lower limit of 3.5 with a
                            ' null upper limit gives "3.5-0".
                            Panicresultdetl.ResultRange = If(Not IsDBNull(row("TSN_FROM_NORM")), row("TSN_FROM_NORM").ToString(), "0") & "-" & If(Not IsDBNull(row("TSN_TO_NORM")), row("TSN_TO_NORM").ToString(), "0")
                        End If
                        paniclist.Add(Panicresultdetl)
                    Next
                End If
                ' Like the other list steps, an existing but empty table gives an empty list.
                doctorinfo.GetPanicValueDetails = paniclist
            End If
            ' Each VIP row supplies the patient number, name, patient type and IP/OP marker, each
            ' defaulting to "".
            VIPdt = docBL.GetVIPPatientDetails(DoCode)
            If Not IsNothing(VIPdt) Then
                If VIPdt.Rows.Count > 0 Then
                    For Each row As DataRow In VIPdt.Rows
                        Dim VIPPatientDtl As New VIPPatientDetails
                        VIPPatientDtl.PatientNo = If(Not IsDBNull(row("PT_NO")), row("PT_NO").ToString(), "")
                        VIPPatientDtl.PatientName = If(Not IsDBNull(row("PTC_PTNAME")), row("PTC_PTNAME").ToString(), "")
                        VIPPatientDtl.Patienttype = If(Not IsDBNull(row("PATIENTTYPE")), row("PATIENTTYPE").ToString(), "")
                        VIPPatientDtl.IpOp = If(Not IsDBNull(row("IPOP")), row("IPOP").ToString(), "")
                        vipipoplist.Add(VIPPatientDtl)
                    Next
                End If
                doctorinfo.GetVIPPatientDetails = vipipoplist
            End If
            ' Status becomes True only after all six queries have completed without an exception.
            doctorinfo.ReturnMessage = "Doctor Details Loaded Successfully."
            doctorinfo.Status = True
            Return doctorinfo
        Catch ex As System.Exception
            ' On failure a new DoctorInfoDetails is returned, so counts already filled in are not
            ' sent to the caller.
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Dim resultstatus As New DoctorInfoDetails
            resultstatus.Status = False
            resultstatus.ReturnMessage = ex.Message
            Return resultstatus
        End Try
    End Function

End Class
