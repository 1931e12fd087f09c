' Reply returning one email address with the usual Success flag and message.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class MRDInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property EmailAddress As String

End Class
