' Defines plain data classes for the requests and responses of the patient API, covering reviews,
' notifications, member add/remove and update, offers and booking confirmation. The classes hold
' only properties and have no behaviour. Each response class repeats the same envelope: a success
' flag, an apiVersion, a message and an errorinfo object, with some adding a data object for the
' payload. Request classes give every string field an empty-string default, so a field the caller
' omits reads as "" rather than Nothing.
Imports System.Web.Http
Imports System.Net.Http
Imports System.Web.Http.Description
Imports Cylaza.Sysatro.CAS.DL
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Services
Imports Newtonsoft.Json
Namespace PatientAPI
''' <summary>
''' Request body for adding or editing a doctor review. The rating travels as a string, so any range
''' or number check belongs to whatever code reads it.
''' </summary>
Public Class AddEditRequest
#Region "Request Parameters"
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    Public Property consultationId As String = ""
    Public Property rating As String = ""
    Public Property comment As String = ""
    Public Property reviewId As String = ""
    Public Property customMessage As String = ""
    Public Property memberId As String = ""
#End Region
End Class
Public Class AddEditDoctor
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' Unlike apiVersion, message has no initializer, so it stays Nothing until set.
    ''' </summary>
    Public Property message As String
    ''' <summary>
    ''' Created with New, so errorinfo is never Nothing unless a caller replaces it.
    ''' </summary>
    Public Property errorinfo As New ErrorInfo

End Class
Public Class NotifictionUpdate
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo

End Class
Public Class NotifictionUnread
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo
    ''' <summary>
    ''' The payload object is pre-created, so the counts are available even when nothing fills them
    ''' in.
    ''' </summary>
    Public Property data As New NotificationUread

End Class
''' <summary>
''' Both counts are strings that default to "", so an unfilled count reads as empty rather than
''' zero.
''' </summary>
Public Class NotificationUread
    Public Property unreadNotificationCount As String = ""
    Public Property unreadInvstRsltCount As String = ""
End Class
Public Class Notifiction
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo
    Public Property data As New NotificationData

End Class

Public Class NotificationData
    ''' <summary>
    ''' nextPageId is the paging cursor; it defaults to "" and the notifications list starts empty
    ''' rather than Nothing.
    ''' </summary>
    Public Property nextPageId As String = ""
    Public Property notifications As New List(Of NotificationList)
End Class
Public Class NotificationList
    Public Property id As String = ""
    Public Property title As String = ""
    Public Property description As String = ""
    Public Property timestamp As String = ""
    ''' <summary>
    ''' Booleans default to False, so an unset notification reads as unimportant and unread.
    ''' </summary>
    Public Property important As Boolean
    Public Property entityType As String = ""
    Public Property entityId As String = ""
    Public Property memberId As String = ""
    Public Property readStatus As Boolean
End Class
''' <summary>
''' One request shape serves several notification operations. action, context and sort are free
''' strings, and nothing here limits their values.
''' </summary>
Public Class NotificationRequest
    Public Property nextPageId As String = ""
    Public Property action As String = ""
    Public Property context As String = ""
    Public Property notificationId As String = ""
    Public Property sort As String = ""
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    Public Property memberId As String = ""
    Public Property entityId As String = ""
End Class
Public Class AddRemoveUser
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo
    ''' <summary>
    ''' The payload starts as an empty MemeberData, so memberId and userId read as "" and
    ''' OTPMandatory as False until set.
    ''' </summary>
    Public Property data As New MemeberData

End Class
''' <summary>
''' The action field selects between adding and removing a member, using the same body for both.
''' Contact, address and date-of-birth fields are plain strings with no format enforced here.
''' </summary>
Public Class AddRemoveRequest
#Region "Request Parameters"
    Public Property action As String = ""
    Public Property userName As String = ""
    Public Property name As String = ""
    Public Property MRDNumber As String = ""
    Public Property gender As String = ""
    Public Property email As String = ""
    Public Property mobNo As String = ""
    Public Property dateOfBirth As String = ""
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property address3 As String = ""
    Public Property address4 As String = ""
    Public Property pinCode As String = ""
    Public Property saCode As String = ""
    Public Property memberId As String = ""
#End Region
End Class

Public Class MemeberData
    Public Property memberId As String = ""
    Public Property userId As String = ""
    Public Property OTPMandatory As Boolean

End Class
Public Class UpdateUserRequest
    Public Property memberId As String = ""
    ''' <summary>
    ''' type is a free string, and nothing in this class ties it to which of the other fields are
    ''' used.
    ''' </summary>
    Public Property type As String = ""
    Public Property name As String = ""
    Public Property gender As String = ""
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property address3 As String = ""
    Public Property address4 As String = ""
    Public Property pinCode As String = ""
    Public Property saCode As String = ""
End Class
Public Class UpdateUsers
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo
End Class
Public Class Offers
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String
    Public Property errorinfo As New ErrorInfo
    ''' <summary>
    ''' The offers list inside the payload is pre-created, so an empty result holds an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Property data As New OffersData

End Class
Public Class OffersData
    Public Property offers As New List(Of GetOffersdata)

End Class
Public Class GetOffersdata
    Public Property id As String = ""
    Public Property title As String = ""
    Public Property description As String = ""
    Public Property imageThumbUrl As String = ""
    Public Property imageUrl As String = ""
End Class
Public Class ConfirmRequest

    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    Public Property memberId As String = ""
    Public Property bookingType As String = ""
    ''' <summary>
    ''' The fee and amount fields are Integer, so they can hold only whole units and default to 0
    ''' when omitted.
    ''' </summary>
    Public Property consultFee As Integer
    Public Property regFee As Integer
    Public Property bookingFee As Integer
    ''' <summary>
    ''' sumFee is stored as given, and nothing here derives it from consultFee, regFee and
    ''' bookingFee. For example, 300 + 100 + 50 is not checked against a sent sumFee of 450.
    ''' </summary>
    Public Property sumFee As Integer
    Public Property collectedAmount As Integer
    Public Property bookingId As String = ""
    Public Property transactionId As String = ""
    ''' <summary>
    ''' transactionStatus has no initializer, unlike the other strings, so it is Nothing when the
    ''' caller omits it.
    ''' </summary>
    Public Property transactionStatus As String
End Class
End Namespace
