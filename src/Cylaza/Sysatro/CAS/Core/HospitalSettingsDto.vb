Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The hospital's settings, one row a property in HOSPITALSETTINGS (SettingsBLL).
    ''' </summary>
    Public Class HospitalSettingsDto

        ''' <summary>
        ''' The members have no explicit values, so they are numbered 0 to 17 in the order written;
        ''' inserting or reordering members renumbers every member after the change, which alters
        ''' the meaning of any value kept as a number.
        ''' </summary>
        Public Enum AppointmentModes
            AppontmentByTime
            BySession
            ByTime
            ClockTime
            ''' <summary>
            ''' Date is in brackets because it is a Visual Basic keyword; the member is still named
            ''' Date.
            ''' </summary>
            [Date]
            Doctor
            Dynamic
            STK
            Session_View
            Slots
            TimeBased
            TimeIn
            TimeMode
            TimeSlot
            Token
            TokenMode
            TokenNumber
            Token_View
        End Enum

        ''' <summary>
        ''' AppointmentMode has no initial value, so it starts as AppontmentByTime, the member
        ''' numbered 0.
        ''' </summary>
        Public Property AppointmentMode As AppointmentModes
        Public Property AlertOnMedicineGiven As Boolean
        ''' <summary>
        ''' AutoDrugSChedule is a String and is separate from the Boolean EnableDrugSchedule, which
        ''' starts False.
        ''' </summary>
        Public Property AutoDrugSChedule As String
        Public Property CentralHospital As Boolean
        Public Property ChatBotDeptGroup As String
        Public Property CheckMedGen As Boolean
        Public Property chkGenericnameonly As Boolean
        Public Property ConsultReqToMRD As String
        Public Property DefaultUnitOfTemp As String
        ''' <summary>
        ''' DichargeHours and NursesBackDateEditInHours are Integers that read 0 when never set.
        ''' </summary>
        Public Property DichargeHours As Integer
        Public Property EnableActiveMedIPPresc As String
        Public Property EnableDrugSchedule As Boolean
        Public Property EnableInvgstRequest As Boolean
        Public Property EnableIpMedcRequest As Boolean
        Public Property EnablePACSButton As Boolean
        Public Property FtpImagePath As String
        ''' <summary>
        ''' The FTP and PACS user names and passwords are plain String properties that start as
        ''' Nothing, like the other string settings.
        ''' </summary>
        Public Property FtpPassword As String
        Public Property FtpUserName As String
        Public Property HidePrescColumns As Boolean
        Public Property IsOnceOnlyDrug As Boolean
        Public Property NursesBackDateEditInHours As Integer
        Public Property PacsLink As String
        Public Property PacsLinkFormat As String
        Public Property PacsLinkPublic As String
        Public Property PacsPassword As String
        Public Property PacsUserName As String
        Public Property Pharmacywisemedicine As Boolean
        Public Property RenameDosageUOM As String
        Public Property SendMedRequestToPharmacy As Boolean
        Public Property ShowOtherDiagnosis As Boolean
        Public Property WebImagePath As String
    End Class

End Namespace
