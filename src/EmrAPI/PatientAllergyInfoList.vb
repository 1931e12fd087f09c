' Pairs an allergy description with its slNo, both kept as unchecked strings.
Imports Microsoft.VisualBasic

Namespace EmrAPI
Public Class PatientAllergyInfoList
    Public Property description As String
    Public Property slNo As String
End Class
End Namespace
