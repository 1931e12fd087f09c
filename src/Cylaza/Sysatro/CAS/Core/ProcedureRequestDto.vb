Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class ProcedureRequestDto

        ''' <summary>
        ''' Strings here have no initializer and are Nothing until set; the Booleans start False,
        ''' ItemSlno 0 and PicupDate Date.MinValue.
        ''' </summary>
        Public Property BedCode As String
        Public Property CancelReason As String
        Public Property DoctorCode As String
        Public Property IpNo As String
        ''' <summary>
        ''' IsEdited, IsRemoved and IsSaved are independent flags; nothing in this class stops more
        ''' than one being True.
        ''' </summary>
        Public Property IsEdited As Boolean
        Public Property IsRemoved As Boolean
        Public Property IsSaved As Boolean
        Public Property ItemSlno As Long
        Public Property LabCode As String
        Public Property LabRequestSend As Boolean
        Public Property LabType As String
        Public Property MultiHospitalCode As String
        Public Property OuCode As String
        Public Property PatientNo As String
        Public Property PickUpBy As String
        Public Property PicupDate As Date
        Public Property PicupTimeCode As String
        Public Property PPCCode As String
        Public Property Priority As String
        Public Property ProcCode As String
        Public Property ProcedureNo As String
        ''' <summary>
        ''' Qty is text while UnitAmount is a Single, so any amount from them needs Qty parsed
        ''' first, e.g. "2" and 150 give 300.
        ''' </summary>
        Public Property Qty As String
        Public Property Remarks As String
        Public Property UnitAmount As Single
        Public Property UserCode As String
        Public Property VISIT_SLNO As String

    End Class

End Namespace
