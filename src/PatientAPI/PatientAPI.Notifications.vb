Imports System.Data
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Returns one page of notifications for the patients linked to a portal user. The caller
        ''' is checked in this order: the app-token header, then userToken, then userId against that
        ''' user token; any failure gives code 101. The request also needs both nextPageId and
        ''' context to be non-blank, or it gets code 102. Every path sets apiVersion, and empty
        ''' results still report success.
        ''' </summary>
        Public Function GetNotificationsForApi(ByVal notificationRequest As NotificationRequest) As Notifiction Implements IPatientAPI.GetNotificationsForApi

            Dim count As Integer

            Dim drAppToken As DataTable
            Dim isAuthenticAppToken As Boolean
            Dim isAuthenticUserToken As Boolean
            Dim dt As DataTable
            Dim vFlg As Boolean
            Dim j As Integer
            Dim isImportant As String
            Dim notificationData As NotificationData

            Dim notification As New Notifiction
            notificationData = New NotificationData
            Dim success As Boolean
            success = False
            Dim readStatus As String = ""
            isImportant = ""
            Dim isRead As String = ""
            Try

                ' The three credentials come from HTTP request headers on the WCF message, not
                ' from the request body.
                Dim appToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim userToken As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                Dim userId As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                ' A missing header is treated like an empty one, so the length check below can
                ' run.
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                ' A blank app token is rejected before any verification lookup.
                If appToken.Trim.Length <= 0 Then
                    notification.errorinfo.code = 101
                    notification.errorinfo.message = "Authentication failed"
                    notification.apiVersion = AssemblyInfo.GetVersionNumber
                    notification.success = False
                    notification.data = Nothing
                    Return notification
                End If

                If appToken.Trim.Length >= 0 Then
                    isAuthenticAppToken = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    If isAuthenticAppToken Then
                        isAuthenticUserToken = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If isAuthenticUserToken Then
                            drAppToken = New PortalUserBLL().VerifyUserId(userId, userToken)
                            If drAppToken.Rows.Count > 0 Then
                                ' count starts at 0 and gains one for each of nextPageId and
                                ' context that is non-blank. Both must be present, so only a count
                                ' of 2 continues.
                                If notificationRequest.nextPageId Is Nothing Then
                                    count = count
                                ElseIf notificationRequest.nextPageId.Trim.Length = 0 Then
                                    count = count
                                Else
                                    count = count + 1
                                End If
                                If notificationRequest.context Is Nothing Then
                                    count = count
                                ElseIf notificationRequest.context.Trim.Length = 0 Then
                                    count = count
                                Else
                                    count = count + 1
                                End If
                                If count = 2 Then
                                    Dim ptList As String = ""
                                    Dim isImp As String = ""

                                    ' Patient numbers linked to the user are gathered into a
                                    ' comma-separated, single-quoted list, skipping null ones. For
                                    ' example, rows P1 and P2 give 'P1','P2'.
                                    Dim dr As DataTable = New PortalUserBLL().CheckUSerExists(userId)
                                    If Not IsNothing(dr) Then
                                        If dr.Rows.Count > 0 Then

                                            For i As Integer = 0 To dr.Rows.Count - 1
                                                If Not IsDBNull(dr.Rows(i)("pt_no")) Then
                                                    If Not ptList = "" Then
                                                        ptList = ptList + ","
                                                    End If
                                                    ptList = ptList & "'" & dr.Rows(i)("pt_no").ToString().Trim() & "'"
                                                End If
                                            Next
                                            ' With no usable patient number, the call still
                                            ' succeeds and returns the empty list.
                                            If Not ptList = "" Then

                                                ' The paging cursor and context pass straight to the
                                                ' lookup, together with the quoted patient list and
                                                ' the user id.
                                                dt = New PortalUserBLL().GetNotificationListForAPI(notificationRequest.nextPageId, notificationRequest.context, ptList, userId)
                                                If Not IsNothing(dt) Then
                                                    notification.success = True
                                                    notification.apiVersion = AssemblyInfo.GetVersionNumber
                                                    notification.message = ""
                                                    ' Each row becomes one NotificationList item. Null
                                                    ' columns read as empty strings through the & ""
                                                    ' concatenation.
                                                    For j = 0 To dt.Rows.Count - 1
                                                        Dim addnotification As New NotificationList()
                                                        ' id is non_slno, the same value used as the paging
                                                        ' cursor after the loop.
                                                        addnotification.id = CStr((dt.Rows(j).Item("non_slno") & "").Trim())
                                                        addnotification.title = CStr((dt.Rows(j).Item("noc_title") & "").Trim())
                                                        addnotification.description = CStr((dt.Rows(j).Item("noc_description") & "").Trim())
                                                        ' noc_eddate is converted to a Date and sent as the
                                                        ' timestamp in ISO form with milliseconds and
                                                        ' offset. An empty value fails the conversion and
                                                        ' ends in the 500 response.
                                                        Dim expDate As Date = (dt.Rows(j).Item("noc_eddate") & "").Trim()
                                                        Dim strexpiryDate As String = expDate.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                                        addnotification.timestamp = strexpiryDate
                                                        isImportant = CStr((dt.Rows(j).Item("noc_important") & "").Trim())

                                                        ' Only an exact Y marks a notification important;
                                                        ' any other value, including blank, gives False.
                                                        If isImportant = "Y" Then
                                                            addnotification.important = True
                                                        Else
                                                            addnotification.important = False
                                                        End If

                                                        addnotification.entityType = CStr((dt.Rows(j).Item("noc_entitytype") & "").Trim())
                                                        addnotification.entityId = CStr((dt.Rows(j).Item("noc_entityid") & "").Trim())
                                                        addnotification.memberId = CStr((dt.Rows(j).Item("PPN_MEMBERSLNO") & "").Trim())
                                                        isRead = CStr((dt.Rows(j).Item("noc_read") & "").Trim())

                                                        ' Read status follows the same rule: only Y counts
                                                        ' as read.
                                                        If isRead = "Y" Then
                                                            addnotification.readStatus = True
                                                        Else
                                                            addnotification.readStatus = False
                                                        End If
                                                        notificationData.notifications.Add(addnotification)

                                                    Next
                                                    ' After the For loop, j equals the row count, so j -
                                                    ' 1 is the last row and its non_slno becomes
                                                    ' nextPageId. For example, 3 rows leave j at 3 and
                                                    ' use row 2. With no rows, j is 0 and nextPageId is
                                                    ' not set.
                                                    If j > 0 Then
                                                        notification.data.nextPageId = CType((dt.Rows(j - 1).Item("non_slno") & "").Trim, String)
                                                    End If
                                                    notification.data.notifications = notificationData.notifications
                                                    notification.errorinfo = Nothing
                                                Else
                                                    ' A Nothing notification table is treated as no
                                                    ' notifications rather than as an error.
                                                    notification.errorinfo = Nothing
                                                    notification.message = ""
                                                    notification.apiVersion = AssemblyInfo.GetVersionNumber
                                                    notification.success = True
                                                    notification.data.notifications = notificationData.notifications

                                                End If
                                            Else
                                                notification.errorinfo = Nothing
                                                notification.message = ""
                                                notification.apiVersion = AssemblyInfo.GetVersionNumber
                                                notification.success = True
                                                notification.data.notifications = notificationData.notifications

                                            End If
                                        Else
                                            ' No user rows returns success with notifications set
                                            ' to Nothing rather than an empty list.
                                            notification.errorinfo = Nothing
                                            notification.message = ""
                                            notification.apiVersion = AssemblyInfo.GetVersionNumber
                                            notification.success = True
                                            notification.data.notifications = Nothing
                                        End If
                                    Else
                                        ' A Nothing user table gives the same successful result
                                        ' with notifications set to Nothing.
                                        notification.errorinfo = Nothing
                                        notification.message = ""
                                        notification.apiVersion = AssemblyInfo.GetVersionNumber
                                        notification.success = True
                                        notification.data.notifications = Nothing
                                    End If
                                    Return notification
                                Else
                                    ' Reached when nextPageId or context is blank.
                                    notification.errorinfo.code = 102
                                    notification.errorinfo.message = "Invalid Request"
                                    notification.apiVersion = AssemblyInfo.GetVersionNumber
                                    notification.success = False
                                    notification.data = Nothing

                                End If
                            Else

                                ' No row matched the userId and userToken pair.
                                notification.errorinfo.code = 101
                                notification.errorinfo.message = "Authentication Failed"
                                notification.apiVersion = AssemblyInfo.GetVersionNumber
                                notification.success = False
                                notification.data = Nothing
                            End If
                        Else

                            ' The user token failed verification.
                            notification.errorinfo.code = 101
                            notification.errorinfo.message = "Authentication Failed"
                            notification.apiVersion = AssemblyInfo.GetVersionNumber
                            notification.success = False
                            notification.data = Nothing
                        End If
                    Else

                        ' The app token failed verification.
                        notification.errorinfo.code = 101
                        notification.errorinfo.message = "Authentication Failed"
                        notification.apiVersion = AssemblyInfo.GetVersionNumber
                        notification.success = False
                        notification.data = Nothing
                    End If
                End If

                Return notification
            Catch ex As Exception
                ' The exception is logged with the method name and request URL. If a success path
                ' had set errorinfo to Nothing, it is replaced with the errorinfo of a fresh
                ' Notifiction, and then code 500 is returned with data cleared.
                _genFun.AddToLogFile("method name : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If notification.errorinfo Is Nothing Then notification.errorinfo = New Notifiction().errorinfo
                notification.errorinfo.code = 500
                notification.errorinfo.message = "Internal Server Error "
                notification.apiVersion = AssemblyInfo.GetVersionNumber
                notification.success = False
                notification.data = Nothing
                Return notification
            End Try
        End Function
    End Class
End Namespace
