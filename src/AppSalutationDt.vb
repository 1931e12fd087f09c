Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

''' <summary>
''' Outcome wrapper: Success and ReturnMessage report the result, and SalutationInfoList carries the
''' entries.
''' </summary>
Public Class SalutationInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    ''' <summary>
    ''' No list is created here, so this stays Nothing until a caller assigns one.
    ''' </summary>
    <DataMember()>
    Public Property SalutationInfoList As List(Of SalutationDetails)

End Class


''' <summary>
''' One salutation entry, giving its code, its full name and its short code.
''' </summary>
Public Class SalutationDetails
    <DataMember()>
    Public Property SalutationCode As String
    <DataMember()>
    Public Property SalutationName As String
    <DataMember()>
    Public Property SalutationShortCode As String
End Class
