Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A member without a patient number to add to the portal user PunSlno.
    ''' </summary>
    Partial Public Class PortalNewPatientDTO
        Inherits DTO

        ''' <summary>
        ''' PunSlno is a Long here, 0 when unset, while PackageBookingDTO keeps its PunSlno as a
        ''' String, so moving a value between them needs a conversion.
        ''' </summary>
        Public Property PunSlno As Long
        Public Property PtName As String = ""
        Public Property Gender As String = ""
        Public Property Salutation As String = ""
        ''' <summary>
        ''' Dob holds Date.MinValue until set; the String members all start as "".
        ''' </summary>
        Public Property Dob As Date
        Public Property Mobile As String = ""
        Public Property Email As String = ""
        Public Property Phone As String = ""
        Public Property Loadd1 As String = ""
        Public Property Loadd2 As String = ""
        Public Property Loadd3 As String = ""
        Public Property Loadd4 As String = ""
        Public Property LoPin As String = ""
        Public Property City As String = ""
        Public Property Nationality As String = ""
    End Class

End Namespace
