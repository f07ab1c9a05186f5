' Turns server-side changes into events raised by clsServer, on a thread chosen by blnSyncEvents.
' Each Post method either queues its paired Fire method on SyncContext, passing its argument as
' the single state object, or calls it directly on the current thread. Each Fire method raises one
' event under On Error Resume Next, so a failing handler does not reach the caller. Several Post
' methods first parse delimited server text into notification or chat-request objects, which then
' flow through PostPopup or PostNewChat. Option Compare Text makes string comparisons here
' case-insensitive, including the Select Case on popup codes.
Option Compare Text

Imports System.Threading
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports nsoftware.IPWorksWS
Imports Newtonsoft.Json

Namespace SyveLor
Partial Public Class clsServer

#Region "Public"

#End Region

#Region "Private"

#Region "Private Events"

#Region "connected user list"
    ''' <summary>
    ''' Raises the connected-users event straight from the calling thread; unlike the other events
    ''' here it is not routed through SyncContext, so handlers run on whatever thread calls this.
    ''' </summary>
    Private Sub FireConnectedUsersUpdated()
        ' When a handler throws, the remaining subscribers of that event are not invoked, and the
        ' error is then ignored here, as in every Fire method.
        On Error Resume Next
        RaiseEvent ConnectedUsersUpdated(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Chatting visitors list"
    ''' <summary>
    ''' Events with no payload are posted with Nothing as state; VB's relaxed delegate conversion
    ''' lets a parameterless Fire method stand in for the SendOrPostCallback. An exception from
    ''' SyncContext.Post is swallowed, and the event is then not raised at all.
    ''' </summary>
    Private Sub PostChattingVisitorsUpdated()
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChattingVisitorsUpdated, Nothing)
            Else
                FireChattingVisitorsUpdated()
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChattingVisitorsUpdated()
        On Error Resume Next
        RaiseEvent ChattingVisitorsUpdated(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "OpenId"
    Private Sub PostOpenIdState(ByVal OpenIdState As ClassEnums.OpenIdState, ByVal OpenIdURL As String)
        Try
            ' Post carries only one state object, so the state and the URL are packed into a
            ' clsOpenIdStatus before posting or firing.
            Dim thisState As New clsOpenIdStatus
            thisState.State = OpenIdState
            thisState.Url = OpenIdURL

            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireOpenIdState, thisState)
            Else
                FireOpenIdState(thisState)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Missed Chats"
    ''' <summary>
    ''' Raises the missed-chats list event, turns chats not yet notified into popups for users
    ''' allowed to respond to them, and then marks the missed chats notified so the same chats are
    ''' not announced again. InitialList is passed to SetAllNotified unchanged. Unlike most Post
    ''' methods, failures here are logged through Globals.SystemError.
    ''' </summary>
    Private Sub PostMissedChatsUpdated(Optional InitialList As Boolean = False)
        Try
            ' The list event is sent for every user, before the rights check below.
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireMissedChatsUpdated, Nothing)
            Else
                FireMissedChatsUpdated()
            End If
            ' only post popups to those with the right to respond to missed chats
            If MyConnectedUser.Rights.CanRespondToMissedChats = False Then
                ' Users without the respond right get no popups, but the chats are still marked
                ' notified before leaving.
                MissedChats.SetAllNotified(InitialList)
                Exit Sub
            End If
            Dim intNotNotifiedCount As Integer = MissedChats.CountNotNotified
            ' With nothing pending the method leaves without calling SetAllNotified.
            If intNotNotifiedCount = 0 Then Exit Sub
            ' only send small amounts of missed chats
            Dim strText As String = ""
            ' Up to seven pending chats each get their own popup; eight or more collapse into one
            ' summary popup carrying the count. For example, 3 pending gives 3 popups, while 12
            ' pending gives one popup built from PendingMissed with 12 substituted.
            If intNotNotifiedCount < 8 Then
                Dim thisChatMissed As clsChatMissed = MissedChats.FirstMissedChatNotNotified
                If thisChatMissed IsNot Nothing Then
                    Dim intCount As Integer
                    Dim thisNotificationEvent As clsEventNotification
                    Do
                        intCount += 1
                        ' The chat is flagged before the FirstMissedChatNotNotified lookup at the
                        ' end of the loop, which lets that lookup move past it.
                        thisChatMissed.NotificationSent = True
                        ' add the new visitor notification
                        thisNotificationEvent = New clsEventNotification
                        ' Callback requests and plain missed chats use different text templates
                        ' and popup types; both link to the chat by its ChatUID.
                        If thisChatMissed.WantsCallback Then
                            strText = TextStrings.CallBackWith
                            thisNotificationEvent.PopupType = clsEventNotification.ePopupType.PopupTypeChatCallback
                        Else
                            strText = TextStrings.MissedChatWith
                            thisNotificationEvent.PopupType = clsEventNotification.ePopupType.PopupTypeChatMissed
                        End If
                        ' The template receives the visitor name, then the site name; the third
                        ' value is left empty.
                        strText = TextStrings.ReplaceValues(strText, thisChatMissed.VisitorName, thisChatMissed.SiteName, "")
                        thisNotificationEvent.Text = strText
                        thisNotificationEvent.Link = thisChatMissed.ChatUID
                        PostPopup(thisNotificationEvent)
                        ' The loop stops when no unnotified chat remains or once intCount passes
                        ' 8, so one call posts at most 9 popups even if the lookup keeps returning
                        ' chats.
                        thisChatMissed = MissedChats.FirstMissedChatNotNotified
                    Loop Until thisChatMissed Is Nothing Or intCount > 8
                End If
            Else
                Dim ThisNotification As clsEventNotification = New clsEventNotification
                ThisNotification.Text = TextStrings.ReplaceValues(TextStrings.PendingMissed, intNotNotifiedCount.ToString, "", "")
                ThisNotification.PopupType = clsEventNotification.ePopupType.PopupTypeChatMissed
                PostPopup(ThisNotification)
            End If
            ' all done
            MissedChats.SetAllNotified(InitialList)
        Catch
            Globals.SystemError("clsServer.PostMissedChatsUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' Raises the OpenId event with the state and URL packed by PostOpenIdState.
    ''' </summary>
    Private Sub FireOpenIdState(ByVal Status As clsOpenIdStatus)
        On Error Resume Next
        RaiseEvent OpenIdState(Me, Status)
    End Sub
    Private Sub FireMissedChatsUpdated()
        On Error Resume Next
        RaiseEvent MissedChatsUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub PostMissedChatUpdated(ByVal ThisMissedChat As clsChatMissed)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireMissedChatUpdated, ThisMissedChat)
            Else
                FireMissedChatUpdated(ThisMissedChat)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireMissedChatUpdated(ByVal ThisMissedChat As clsChatMissed)
        On Error Resume Next
        RaiseEvent MissedChatUpdated(Me, ThisMissedChat)
    End Sub

    Private Sub PostMissedChatRemoved(ByVal ChatUID As String)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireMissedChatRemoved, ChatUID)
            Else
                FireMissedChatRemoved(ChatUID)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireMissedChatRemoved(ByVal ChatUID As String)
        On Error Resume Next
        RaiseEvent MissedChatRemoved(Me, ChatUID)
    End Sub
#End Region


#Region "Chatting visitors"

    ''' <summary>
    ''' Only the connection number is passed, so handlers must match it against the visitors they
    ''' hold.
    ''' </summary>
    Private Sub PostChattingVisitorRemoved(ByVal Connection As Integer)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChattingVisitorRemoved, Connection)
            Else
                FireChattingVisitorRemoved(Connection)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChattingVisitorRemoved(ByVal Connection As Integer)
        On Error Resume Next
        RaiseEvent ChattingVisitorRemoved(Me, Connection)
    End Sub
    ' listening
    Private Sub PostChattingVisitorListeningUpdated(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChattingVisitorListeningUpdated, ThisChattingVisitor)
            Else
                FireChattingVisitorListeningUpdated(ThisChattingVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChattingVisitorListeningUpdated(ByVal ThisChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChattingVisitorListeningUpdated(Me, ThisChattingVisitor)
    End Sub
    ' updates
    Private Sub PostChattingVisitorUpdated(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChattingVisitorUpdated, ThisChattingVisitor)
            Else
                FireChattingVisitorUpdated(ThisChattingVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChattingVisitorUpdated(ByVal ThisChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChattingVisitorUpdated(Me, ThisChattingVisitor)
    End Sub
#End Region


#Region "User Messages"

    Private Sub PostUserMessageReceived(ByVal Message As String)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireMessageReceived, Message)
            Else
                FireMessageReceived(Message)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireMessageReceived(ByVal Text As String)
        On Error Resume Next
        RaiseEvent UserMessageReceived(Me, Text)
    End Sub

#End Region

#Region "Chat Requests"

    Private Sub PostChatAccepted(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatAccepted, ThisChattingVisitor)
            Else
                FireChatAccepted(ThisChattingVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChatAccepted(ByVal ThisChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatAccepted(Me, ThisChattingVisitor)
    End Sub

    Private Sub PostMonitorAccepted(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireMonitorAccepted, ThisChattingVisitor)
            Else
                FireMonitorAccepted(ThisChattingVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireMonitorAccepted(ByVal ThisChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatMonitorAccepted(Me, ThisChattingVisitor)
    End Sub

#End Region


#Region "Visitors"

    Private Sub PostVisitorUpdated(ByVal ThisVisitor As clsVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitorUpdated, ThisVisitor)
            Else
                FireVisitorUpdated(ThisVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireVisitorUpdated(ByVal ThisVisitor As clsVisitor)
        On Error Resume Next
        RaiseEvent VisitorUpdated(Me, ThisVisitor)
    End Sub

    ''' <summary>
    ''' The same List object reaches handlers; if the caller changes the list after posting, a
    ''' queued handler sees the changed contents.
    ''' </summary>
    Private Sub PostVisitorBatchUpdated(ByVal Visitors As List(Of clsVisitor))
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitorBatchUpdated, Visitors)
            Else
                FireVisitorBatchUpdated(Visitors)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireVisitorBatchUpdated(ByVal Visitors As List(Of clsVisitor))
        On Error Resume Next
        RaiseEvent VisitorBatchUpdated(Me, Visitors)
    End Sub

    Private Sub PostVisitorDetailUpdated(ByVal ThisVisitor As clsVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitorDetailUpdated, ThisVisitor)
            Else
                FireVisitorDetailUpdated(ThisVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireVisitorDetailUpdated(ByVal ThisVisitor As clsVisitor)
        On Error Resume Next
        RaiseEvent VisitorDetailUpdated(Me, ThisVisitor)
    End Sub

    Private Sub PostVisitorRemoved(ByVal VisitorRemoved As clsVisitorRemovedInfo)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitorRemoved, VisitorRemoved)
            Else
                FireVisitorRemoved(VisitorRemoved)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireVisitorRemoved(ByVal VisitorRemoved As clsVisitorRemovedInfo)
        On Error Resume Next
        RaiseEvent VisitorRemoved(Me, VisitorRemoved)
    End Sub

    ''' <summary>
    ''' Like the batch update, the list itself is handed on, so it should not be modified after
    ''' posting.
    ''' </summary>
    Private Sub PostVisitorBatchRemoved(ByVal VisitorsRemoved As List(Of clsVisitorRemovedInfo))
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitorBatchRemoved, VisitorsRemoved)
            Else
                FireVisitorBatchRemoved(VisitorsRemoved)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireVisitorBatchRemoved(ByVal VisitorsRemoved As List(Of clsVisitorRemovedInfo))
        On Error Resume Next
        RaiseEvent VisitorBatchRemoved(Me, VisitorsRemoved)
    End Sub

    Private Sub PostAllVisitorsUpdated()
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireAllVisitorsUpdated, Nothing)
            Else
                FireAllVisitorsUpdated()
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Raises the initial-list event with EventArgs.Empty; no visitor data travels with it.
    ''' </summary>
    Private Sub FireAllVisitorsUpdated()
        On Error Resume Next
        RaiseEvent VisitorInitialListUpdated(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Websites"

    Private Sub PostSiteUpdated(ByVal ThisSite As clsSite)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireSiteUpdated, ThisSite)
            Else
                FireSiteUpdated(ThisSite)
            End If
            ' The dirty flag is cleared as soon as the event is posted or fired, not when queued
            ' handlers finish; a failing Post skips this line and leaves the site dirty.
            ThisSite.ISDirty = False
        Catch

        End Try
    End Sub
    Private Sub FireSiteUpdated(ByVal ThisSite As clsSite)
        On Error Resume Next
        RaiseEvent SiteUpdated(Me, ThisSite)
    End Sub

    Private Sub PostChatPreviousListReceived(ByVal ThisSite As clsSite)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatPreviousListReceived, ThisSite)
            Else
                FireChatPreviousListReceived(ThisSite)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChatPreviousListReceived(ByVal ThisSite As clsSite)
        On Error Resume Next
        RaiseEvent ChatPreviousListReceived(Me, ThisSite)
    End Sub
    Private Sub PostChatPreviousListSingleReceived(ByVal ThisPreviousChat As clsPreviousChat)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatPreviousListSingleReceived, ThisPreviousChat)
            Else
                FireChatPreviousListSingleReceived(ThisPreviousChat)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChatPreviousListSingleReceived(ByVal ThisPreviousChat As clsPreviousChat)
        On Error Resume Next
        RaiseEvent ChatPreviousListSingleReceived(Me, ThisPreviousChat)
    End Sub
    Private Sub PostChatPreviousReceived(ByVal ThisPreviousChat As clsPreviousChat)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatPreviousReceived, ThisPreviousChat)
            Else
                FireChatPreviousReceived(ThisPreviousChat)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireChatPreviousReceived(ByVal ThisPreviousChat As clsPreviousChat)
        On Error Resume Next
        RaiseEvent ChatPreviousReceived(Me, ThisPreviousChat)
    End Sub

    Private Sub PostBotFeedback(ByVal ThisBotFeedback As clsBotFeedback)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireBotFeedback, ThisBotFeedback)
            Else
                FireBotFeedback(ThisBotFeedback)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireBotFeedback(ByVal ThisBotFeedback As clsBotFeedback)
        On Error Resume Next
        RaiseEvent BotFeedback(Me, ThisBotFeedback)
    End Sub

#End Region

#Region "Operators"

    Private Sub PostOperatorStatusChanged(ByVal Status As opStatus)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireOperatorStatusChanged, Status)
            Else
                FireOperatorStatusChanged(Status)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireOperatorStatusChanged(ByVal Status As opStatus)
        On Error Resume Next
        ' Raises MyStatusChanged, the connected operator's own status event.
        RaiseEvent MyStatusChanged(Me, Status)
    End Sub

#End Region

#Region "Server close"
    Private Sub PostWhosOnServerClosedSession()
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireWhosOnServerClosedSession, Nothing)
            Else
                FireWhosOnServerClosedSession()
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Raises ServerClosedSession with no payload.
    ''' </summary>
    Private Sub FireWhosOnServerClosedSession()
        On Error Resume Next
        RaiseEvent ServerClosedSession(Me, EventArgs.Empty)
    End Sub
#End Region

#End Region

#Region "Notifications"

    ''' <summary>
    ''' Field 0 is matched case-insensitively under Option Compare Text; a code other than those
    ''' listed leaves PopupType at the enum's default value. Only fields 0 and 1 are read. Text with
    ''' fewer than two tab-separated fields throws on strParafields(1), and the empty Catch drops
    ''' the popup.
    ''' </summary>
    Private Sub SendPostPopup(ByVal Text As String)
        Try
            Dim strParafields() As String = Text.Split(Chr(9)) 'split the text up
            Dim PopupType As ePopupType
            '0.  Popup text (A,M,P,T) - A = New visitor, P = Prospect, C = Customer, M = Messaged, T = ticket
            '1.  Popup text
            '2.  (if the popup is of type ticket, this is the ticket id, if the popup is of type A, M or P, then an optional method to call)
            Select Case strParafields(0)
                Case "A"
                    PopupType = ePopupType.PopupTypeNewVisitor
                Case "P"
                    PopupType = ePopupType.PopupTypeProspect
                Case "C"
                    PopupType = ePopupType.PopupTypeCustomer
                Case "M"
                    ' Message popups are suppressed when the licence, rather than the connected
                    ' user's own rights, lacks the chat right.
                    If ServerLicence.Rights.CanChat = False Then Exit Sub 'if the user doesn't have sufficient rights, don't display notification windows
                    PopupType = ePopupType.PopupTypeVisitorLeftMessage
                Case "T"
                    PopupType = ePopupType.PopupTypeNewTicket
            End Select
            ' A bracketed part becomes the popup Link and is cut from the text, together with
            ' anything before it: "[42]Visitor arrived" gives Link "42" and Text "Visitor
            ' arrived", while "Hi [7] there" gives Link "7" and Text " there".
            Dim intTimeOutPos As Integer = strParafields(1).IndexOf("[")
            Dim strLink As String = ""
            If intTimeOutPos >= 0 Then
                Dim intStartPos As Integer = strParafields(1).IndexOf("]", intTimeOutPos)
                ' The search starts at the "[" itself, so a found "]" always lies after it; the
                ' test fails only when IndexOf returns -1, and then the text stays whole with an
                ' empty Link.
                If intStartPos > intTimeOutPos Then
                    strLink = strParafields(1).Substring(intTimeOutPos + 1, intStartPos - intTimeOutPos - 1)
                    strParafields(1) = strParafields(1).Substring(intStartPos + 1)
                End If
            End If
            ' post popup event
            Dim thisNotificationEvent As New clsEventNotification
            ' CType between two enum types converts by numeric value, so each member of ePopupType
            ' must share its number with the matching clsEventNotification.ePopupType member.
            thisNotificationEvent.PopupType = CType(PopupType, clsEventNotification.ePopupType)
            thisNotificationEvent.Text = strParafields(1)
            thisNotificationEvent.Link = strLink
            PostPopup(thisNotificationEvent)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Builds a monitor-request popup from a tab-separated first line and an optional second line
    ''' of filter text; failures are logged.
    ''' </summary>
    Private Sub PostMonitorRequest(ByVal Text As String)
        Try
            ' the second line may have filter text
            Dim strFilterText As String = ""
            ' Only a CR after position 0 splits the text. Mid is 1-based: for "op", tab, "5", tab,
            ' "site", tab, "dept" (14 characters) followed by CR and "abc", intPos is 14,
            ' Mid(Text, 16) returns "abc", and Mid(Text, 1, 14) keeps the first line. With CRLF
            ' the LF would begin the filter text.
            Dim intPos As Integer = Text.IndexOf(vbCr)
            If intPos > 0 Then
                strFilterText = Mid(Text, intPos + 2)
                Text = Mid(Text, 1, intPos)
            End If
            ' the first line shows the monitor request
            Dim strParafields() As String = Text.Split(Chr(9)) 'split the text up
            '0.  from operator
            '1.  connection
            '2.  from site name
            '3.  from department
            Dim thisNotificationEvent As New clsEventNotification
            Dim strText As String = TextStrings.MonitorRequest
            ' The link falls back to the raw connection text when no chatting visitor has that
            ' connection; otherwise it becomes the visitor's ChatUID.
            Dim strLink As String = strParafields(1)
            Dim intConnection As Integer = strParafields(1).IntFromString
            Dim thisChattingVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(intConnection)
            If thisChattingVisitor IsNot Nothing Then
                strLink = thisChattingVisitor.ChatUID
            End If
            ' Template values go in the order department, site name, operator, the reverse of
            ' their field order.
            strText = TextStrings.ReplaceValues(strText, strParafields(3), strParafields(2), strParafields(0))
            thisNotificationEvent.PopupType = clsEventNotification.ePopupType.PopupTypeMonitorRequest
            thisNotificationEvent.Link = strLink
            ' IIf returns Object, hence ToString; filter text, when present, goes on its own line
            ' below the request text.
            thisNotificationEvent.Text = strText & IIf(strFilterText.Length > 0, vbCrLf & strFilterText, "").ToString
            ' post popup event
            PostPopup(thisNotificationEvent)
        Catch
            Globals.SystemError("clsServer.PostMonitorRequest", "")
        End Try
    End Sub
    Private Sub PostTransferRequest(ByVal Text As String)
        ' format:
        '   connection:fromsite:message
        Try
            If Text.Length = 0 Then Exit Sub
            ' Limiting the split to three parts keeps colons inside the message: "12:main:call at
            ' 10:30" gives connection "12", site "main" and message "call at 10:30". Fewer than
            ' three parts throws on arrText(2), and the error is logged.
            Dim arrText() As String = Text.Split(New Char() {":"c}, 3)
            Dim strMessage As String = arrText(2)
            Dim thisChattingVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(arrText(0).IntFromString)
            ' The fromsite field is not read; the site comes from the chatting visitor, and
            ' nothing is posted when the visitor is unknown or has no Site.
            If thisChattingVisitor IsNot Nothing Then
                Dim thisNotificationEvent As New clsEventChatRequest
                thisNotificationEvent.Connection = thisChattingVisitor.Connection
                thisNotificationEvent.VisitorName = thisChattingVisitor.VisitorName
                thisNotificationEvent.Department = thisChattingVisitor.Department
                thisNotificationEvent.TransferMessage = strMessage
                thisNotificationEvent.IsTransfer = True
                If thisChattingVisitor.Site IsNot Nothing Then
                    thisNotificationEvent.FromSite = thisChattingVisitor.Site
                    PostNewChat(thisNotificationEvent)
                End If
            End If
        Catch
            Globals.SystemError("clsServer.PostTransferRequest", "")
        End Try
    End Sub
    ''' <summary>
    ''' Single route for every notification popup in this class, whether parsed from server text or
    ''' built by PostMissedChatsUpdated.
    ''' </summary>
    Private Sub PostPopup(ByVal ThisPopup As clsEventNotification)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FirePopup, ThisPopup)
            Else
                FirePopup(ThisPopup)
            End If
        Catch

        End Try
    End Sub
    Private Sub FirePopup(ByVal ThisPopup As clsEventNotification)
        On Error Resume Next
        RaiseEvent Notification(Me, ThisPopup)
    End Sub
#End Region

#Region "Newly Requested Chat"

    ''' <summary>
    ''' Parses colon-separated text of connection, domain, visitor name and department into a chat
    ''' request. Every colon splits, so none of the fields may contain one; fewer than four fields
    ''' throws, and the error is logged.
    ''' </summary>
    Private Sub StartNewChat(ByVal Text As String)
        Dim thisRequest As clsEventChatRequest
        Try
            ' get request
            If MyConnectedUser.Rights.CanChat = False Then Exit Sub
            Dim strParafields() As String = Text.Split(":"c) 'split the text up
            Dim intConnection As Integer = strParafields(0).IntFromString
            Dim strDomain As String = strParafields(1)
            Dim strVisitorName As String = strParafields(2)
            Dim strDepartment As String = strParafields(3)
            ' A domain that matches no known site drops the request.
            Dim ThisSite As clsSite = Sites.SiteFromDomain(strDomain)
            If ThisSite Is Nothing Then Exit Sub
            Dim ThisChattingVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(intConnection)
            If ThisChattingVisitor IsNot Nothing Then
                ' An empty department falls back to the chatting visitor's department and skills,
                ' when that visitor is known.
                If strDepartment.Length = 0 Then strDepartment = ThisChattingVisitor.DepartmentAndSkills
            End If
            thisRequest = New clsEventChatRequest
            thisRequest.Connection = intConnection
            thisRequest.VisitorName = strVisitorName
            thisRequest.Department = strDepartment
            thisRequest.FromSite = ThisSite
            ' The site's daily request count rises and the site is marked dirty before the event
            ' goes out; PostSiteUpdated is what clears ISDirty again.
            ThisSite.TotalsToday.NoChatRequests += 1
            ThisSite.ISDirty = True
            PostNewChat(thisRequest)
        Catch
            Globals.SystemError("clsServer.FireNewChat", "")
        End Try
    End Sub
    ''' <summary>
    ''' Shared by new requests and transfers; IsTransfer on the request tells handlers which one
    ''' they received.
    ''' </summary>
    Private Sub PostNewChat(ByVal ThisChatRequest As clsEventChatRequest)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireNewChat, ThisChatRequest)
            Else
                FireNewChat(ThisChatRequest)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireNewChat(ByVal ThisChatRequest As clsEventChatRequest)
        On Error Resume Next
        RaiseEvent ChatRequest(Me, ThisChatRequest)
    End Sub

#End Region

#Region "Typing Status"
    ''' <summary>
    ''' Carries the chatting visitor whose typing state changed, so handlers read the current state
    ''' from that object.
    ''' </summary>
    Private Sub PostTypingStatusChanged(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireTypingStatusChanged, ForChattingVisitor)
            Else
                FireTypingStatusChanged(ForChattingVisitor)
            End If
        Catch

        End Try
    End Sub
    Private Sub FireTypingStatusChanged(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatTypingStatusChanged(Me, ForChattingVisitor)
    End Sub
#End Region

#End Region

End Class
End Namespace
