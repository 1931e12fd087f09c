' Reply carrying a portal user's serial number and member serial number as strings, with the usual
' Success flag and message.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class PortalUserInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property PortalUserSerialNo As String
    <DataMember()>
    Public Property PortalUserMemberSlNo As String

End Class
