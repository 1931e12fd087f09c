Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A row of APPBOOKING (an appointment; a blocked one has ApBk_AppCancel "Y" until confirmed).
    ''' </summary>
    Partial Public Class AppointmentDto
        Inherits DTO

        Public Property ApBk_SLNO As Long
        Public Property ApBk_AppDate As Date
        Public Property ApBk_PtNo As String = ""
        Public Property ApBk_PtName As String = ""
        Public Property ApBk_PtMobile As String = ""
        Public Property ApBk_PtEmail As String = ""
        Public Property ApBk_PtPhone As String = ""
        Public Property ApBk_PtAddress As String = ""
        Public Property ApBk_PtSalutationCode As String = ""
        Public Property AppBk_Dob As Date
        Public Property AppBk_Gender As String = ""
        Public Property ApBk_AppMode As Integer
        Public Property ApBk_ScheduleSerial As String = ""
        Public Property ApnSerialNo As Integer
        Public Property ApBk_SessionCode As String = ""
        Public Property ApBk_AppToken As Integer
        Public Property ApBk_AppFrom As Date
        Public Property ApBk_AppTo As Date
        Public Property ApBk_DoctorCode As String = ""
        Public Property ApBk_AppHospitalCode As String = ""
        Public Property ApBk_LocalHospitalCode As String = ""
        Public Property ApBk_AppArrivalMark As String = "N"
        Public Property ApBk_AppCancel As String = "N"
        Public Property ApBk_AppCancelRemark As String = ""
        Public Property ApBk_AppUserCode As String = ""
        Public Property ApBk_AppStandBy As String = "N"
        Public Property ApBk_AppFromModule As String = ""
        Public Property ApBk_Appteleconsultation As String = "N"
        ''' <summary>The portal user (PORTALUSER.PUN_SLNO) whose mobile number the booking carries.</summary>
        Public Property MemberSlno As String = ""

        ''' <summary>
        ''' The portal user (PORTALUSER.PUN_SLNO) the booking is made for, kept as APPBOOKING.PUN_SLNO;
        ''' apart from UserCode, which the portal settings set to the hospital's own user.
        ''' </summary>
        Public Property PortalUserCode As String = ""

        ''' <summary>
        ''' The scheme (SC_CODE) of the member the appointment is for.
        ''' </summary>
        Public Property adc_sccode As String = ""

    End Class

End Namespace
