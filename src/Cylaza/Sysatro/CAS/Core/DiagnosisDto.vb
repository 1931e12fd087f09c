Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class DiagnosisDto

        ''' <summary>
        ''' None of these properties has an initial value, so the strings start as Nothing rather
        ''' than ""; Favourite is a Boolean that starts False, while Removed is kept as a String.
        ''' </summary>
        Public Property CatCode As String
        Public Property Do_Code As String
        Public Property Favourite As Boolean
        Public Property ICD_Code As String
        Public Property ICD_Version As String
        Public Property Level As String
        Public Property Removed As String
        Public Property Type As String
        Public Property UserCode As String

    End Class

End Namespace
