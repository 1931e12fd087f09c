' Reply carrying the last token as a string alongside the usual Success flag and message.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class CurrentTokenInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property Lasttoken As String

End Class
