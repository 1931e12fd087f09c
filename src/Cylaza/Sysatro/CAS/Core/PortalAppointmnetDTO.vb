Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The confirmation of a blocked appointment (APPBOOKING row BkSlno) made through the portal.
    ''' </summary>
    Partial Public Class PortalAppointmnetDTO
        Inherits DTO

        ''' <summary>
        ''' String members start as "" except ADCCANCEL and ADCCONSULTFEE; AppDate and Fromdate hold
        ''' Date.MinValue and tokenNo 0 until set.
        ''' </summary>
        Public Property BkSlno As String = ""
        ''' <summary>
        ''' Only these two flags default to "N", so a caller that never touches them passes N rather
        ''' than an empty value.
        ''' </summary>
        Public Property ADCCANCEL As String = "N"
        Public Property ADCCONSULTFEE As String = "N"
        Public Property RefNumber As String = ""
        Public Property ResponseString As String = ""
        Public Property AppDate As Date
        Public Property tokenNo As Integer
        Public Property Fromdate As Date
        Public Property Mobile As String = ""
        Public Property Email As String = ""
        Public Property PatientName As String = ""
        Public Property PatientNumber As String = ""
        Public Property DoCode As String = ""
    End Class

End Namespace
