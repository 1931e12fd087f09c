Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class ReferenceDto

        ''' <summary>
        ''' String members have no initializer and are Nothing until set; IsDonor and
        ''' EmergencyPatient start False.
        ''' </summary>
        Public Property AutoVisitConversion As String
        Public Property IsDonor As Boolean
        Public Property ModuleCode As String
        Public Property MultiHospitalCode As String
        Public Property PtNo As String
        Public Property RemarksBy As String
        Public Property ReqByDoctorCode As String
        Public Property ReqToDoctorCode As String
        Public Property RequestToHospital As String
        Public Property RequestType As String
        Public Property RsCode As String
        Public Property sRefEditSlno As String
        Public Property UserCode As String
        ''' <summary>
        ''' VisiReqByDate and VisiReqToDate hold Date.MinValue until set, so an unset date compares
        ''' as earlier than any real one.
        ''' </summary>
        Public Property VisiReqByDate As Date
        Public Property VisiReqToDate As Date
        ''' <summary>
        ''' VisitPresReqApprove and VisitRequestCancel are Strings, not Booleans; this class fixes
        ''' no set of values for them.
        ''' </summary>
        Public Property VisitPresReqApprove As String
        Public Property VisitRequestCancel As String
        Public Property VisitRequestIpNo As String
        Public Property VisitType As String
        Public Property VisitslNo As String
        Public Property EmergencyPatient As Boolean

    End Class

End Namespace
