' One salutation entry with a code, description, alias and gender, all defaulting to empty
' strings.
Namespace PatientAPI
Public Class SalutationList
    Public Property saCode As String = ""
    Public Property description As String = ""
    Public Property saAlias As String = ""
    Public Property gender As String = ""

End Class
End Namespace
