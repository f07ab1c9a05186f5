' Builds text commands of the form "@NAME:fields" for the server and sends them through
' SendMessage. They cover two-factor requests, transcripts, uploads, typing state, tickets, user,
' group and work-period edits, visit-detail requests and closing chats. Each public method checks
' its inputs, rights or server capability flags first and returns False without sending when a
' check fails. Local state (users, groups, work periods, chat flags and lines) changes only after
' the send succeeds, except for the few fields set beforehand as noted. Exceptions are caught,
' reported to SystemError and turned into False. Option Compare Text makes every "=" string
' comparison here case-insensitive.
Option Compare Text
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Reflection.Emit
Imports System.Web

Namespace SyveLor
Partial Public Class clsServer

    ' classes containing information and functions for the server
    ' all networking code is found in here

    Public Function SendTwoFactorAuthRequest(ByRef ThisChattingVisitor As clsChattingVisitor, SendTo As String, CodeToEnter As String, Message As String, ChatLineMessageServerSide As String, ChatLineMessageVisitor As String) As Boolean
        ' Sends a two-factor code request for a chat this user is actually handling, then
        ' optionally records a server-side line and sends a visitor line.
        Try
            ' Each guard returns False before anything is stored or sent: a missing visitor or
            ' empty code, another operator's chat, a chat only being monitored, a visitor not
            ' talking to this user, a server without the Version19 capability, or an empty
            ' destination.
            If ThisChattingVisitor Is Nothing Or CodeToEnter.Length = 0 Then
                Return False
            End If
            If ThisChattingVisitor.IsOtherOperator Then
                Return False
            End If
            If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                Return False
            End If
            If Not (ThisChattingVisitor.TalkingToMe) Then
                Return False
            End If
            If Not (Capabilities.Version19) Then
                Return False
            End If
            If SendTo.Length = 0 Then
                Return False
            End If
            ' The code and destination are stored before the send, so they stay set on the visitor
            ' even when SendMessage returns False.
            ThisChattingVisitor.TwoFactorCodeSent = CodeToEnter
            ThisChattingVisitor.TwoFactorCodeForEmail = SendTo
            ' Fields are tab-separated, so tabs in Message become spaces to keep the field count
            ' fixed; for example "a<tab>b" is sent as "a b". The other fields are sent unchanged.
            If SendMessage("@SENDTWOFACTORAUTH:" + ThisChattingVisitor.Site.SiteKey.ToString + vbTab + ThisChattingVisitor.ChatUID + vbTab + SendTo + vbTab + CodeToEnter + vbTab + Message.Replace(vbTab, " ")) Then
                ' The server-side line is only added to the local chat, flagged as a server
                ' message from an operator and labelled with the visitor's site name; it is not
                ' sent to the visitor.
                If ChatLineMessageServerSide.Length > 0 Then
                    Dim ServerMessageChatLine As New clsChatLine(ThisChattingVisitor.Site.SiteCurrentTime)
                    ServerMessageChatLine.IsServerMessage = True
                    ServerMessageChatLine.IsOperator = True
                    ServerMessageChatLine.OperatorName = ThisChattingVisitor.SiteName
                    ServerMessageChatLine.Text = ChatLineMessageServerSide
                    ThisChattingVisitor.Chat.ChatLines.Add(ServerMessageChatLine)
                End If
                ' The visitor-facing line goes out as an ordinary chat message through
                ' SendChatMessage.
                If ChatLineMessageVisitor.Length > 0 Then
                    SendChatMessage(ThisChattingVisitor, ChatLineMessageVisitor)
                End If
                ' Posted after both optional chat-line changes, so listeners see the chat in its
                ' final state.
                PostChatUpdated(ThisChattingVisitor)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The exception is swallowed here; callers only ever see False.
            SystemError("clsServer.SendTwoFactorAuthRequest", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends feedback about a bot reply as six tab-separated fields. Source and Status go as
    ''' decimal integers, and an omitted BetterMessage still sends an empty final field after its
    ''' tab.
    ''' </summary>
    Public Function SendBotFeedback(ThisSite As clsSite, ChatUID As String, Source As Integer, Status As Integer, OriginalMessage As String, Optional BetterMessage As String = "") As Boolean
        Try
            If ChatUID.Length = 0 Then Return False
            If ThisSite Is Nothing Then Return False
            Return SendMessage("@BOTFEEDBACK:" + ThisSite.SiteKey + vbTab + ChatUID + vbTab + Source.ToString + vbTab + Status.ToString + vbTab + OriginalMessage.Replace(vbTab, " ") + vbTab + BetterMessage.Replace(vbTab, " "))
        Catch ex As Exception
            SystemError("clsServer.SendBotFeedback", "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends a previous chat's transcript by email or, when SMS is True, by text message. The
    ''' server must report the Version18 capability.
    ''' </summary>
    Public Function SendTranscriptPreviousChat(ByRef ThisPreviousChat As clsPreviousChat, SendTo As String, SendFrom As String, Subject As String, Optional SMS As Boolean = False, Optional PDF As Boolean = False) As Boolean
        Try
            If ThisPreviousChat Is Nothing Then
                Return False
            End If
            If Not (Capabilities.Version18) Then
                Return False
            End If
            ' Only email sends fill in blanks: the contact's email, the connected user's sender
            ' address and the transcript's own subject. An SMS send with no SendTo therefore fails
            ' at the next check.
            If Not (SMS) Then
                If SendTo.Length = 0 Then
                    SendTo = ThisPreviousChat.ContactEmail
                End If
                If SendFrom.Length = 0 Then
                    SendFrom = MyConnectedUser.EmailAddressFrom
                End If
                If Subject.Length = 0 Then
                    Subject = ThisPreviousChat.TranscriptSubject
                End If
            End If
            ' After defaults are applied, an empty destination still means nothing is sent.
            If SendTo.Length = 0 Then Return False
            Subject = Subject.Replace(vbTab, " ")
            Dim Message As String = ""
            ' Message stays empty unless PDF is requested. In that case it carries a short
            ' attachment notice, the transcript subject and a trailing "<format>pdf</format>"
            ' marker.
            If PDF Then
                Message = TextStrings.PleaseFindAttached + ":" + vbCrLf + ThisPreviousChat.TranscriptSubject + "<format>pdf</format>"
            End If
            ' IIf returns Object, hence the ToString on the "Y"/"N" SMS flag.
            Return SendMessage("@SENDTRANSCRIPT:" + ThisPreviousChat.Site.SiteKey.ToString + vbTab + ThisPreviousChat.ChatUID + vbTab + SendTo + vbTab + SendFrom + vbTab + Subject + vbTab + IIf(SMS, "Y", "N").ToString + vbTab + Message)
        Catch ex As Exception
            SystemError("clsServer.SendTranscriptPreviousChat", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads a local file for a chat as one base64 message. The whole file is read into memory
    ''' before the size check.
    ''' </summary>
    Public Function UploadFile(ByRef ThisChattingVisitor As clsChattingVisitor, FilePath As String) As Boolean
        Try
            Dim Filename As String = ""
            If FilePath.Length = 0 Then
                Return False
            End If
            ' Takes the name after the last backslash. For "C:\docs\a.pdf", InStrRev gives 8 and
            ' Mid from 9 gives "a.pdf". A path with no backslash leaves Filename empty.
            Dim i As Integer = InStrRev(FilePath, "\")
            If i > 0 Then
                Filename = Mid(FilePath, i + 1)
            End If
            If Not (My.Computer.FileSystem.FileExists(FilePath)) Then
                ThisChattingVisitor.Chat.AddLine("Upload file does not exist", True)
                Return False
            End If
            ' Base64 output is about 4/3 of the byte count, so the 2,500,000-character limit
            ' allows files of roughly 1,875,000 bytes.
            Dim Base64data As String = System.Convert.ToBase64String(System.IO.File.ReadAllBytes(FilePath))
            If Base64data.Length > 2500000 Then
                ThisChattingVisitor.Chat.AddLine("Upload file is too large", True)
                Return False
            End If
            ' Recorded before the send, so it is set even if SendMessage fails.
            ThisChattingVisitor.LastUploadedFile = Filename
            ' The header is "site key:file name" and a line feed (Chr(10)) separates it from the
            ' base64 payload.
            Return SendMessage("@UPLOAD:" + ThisChattingVisitor.Site.SiteKey + ":" + Filename + Chr(10) + Base64data)
        Catch ex As Exception
            SystemError("clsServer.UploadFile", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether this user is typing in a chat, addressed by the chat's connection number.
    ''' Chats the visitor has finished return False without sending.
    ''' </summary>
    Public Function SendTypingStatus(ByRef ThisChat As clsChat) As Boolean
        Try
            If ThisChat.IsFinishedByVisitor Then
                Return (False)
            End If
            ' Four commands result: the "C" forms for chats with another operator, the plain forms
            ' for visitor chats, and 1 for typing or 0 for not typing. For example, a visitor chat
            ' on connection 42 with typing on sends "@1:42".
            If ThisChat.IsOtherOperator Then
                If ThisChat.IsOperatorTyping Then
                    Return (SendMessage("@C1:" + ThisChat.Connection.ToString))
                Else
                    Return (SendMessage("@C0:" + ThisChat.Connection.ToString))
                End If
            Else
                If ThisChat.IsOperatorTyping Then
                    Return (SendMessage("@1:" + ThisChat.Connection.ToString))
                Else
                    Return (SendMessage("@0:" + ThisChat.Connection.ToString))
                End If
            End If
        Catch ex As Exception
            SystemError("clsServer.SendTypingStatus", "")
            Return (False)
        End Try
    End Function

    Public Function SendRead(ByRef Chat As clsChat) As Boolean
        Return False
    End Function

    Public Function SendTicket(ByRef ThisPreviousChat As clsPreviousChat) As Boolean
        Try
            If ThisPreviousChat Is Nothing Then Return False
            If ThisPreviousChat.Ticket Is Nothing Then Return False
            Dim Mail As New System.Net.Mail.MailMessage
            Mail.To.Add(New System.Net.Mail.MailAddress("tickets@helpdesk.example"))
            ' The sender is the site's ticket address shown under the connected user's name.
            Mail.From = (New System.Net.Mail.MailAddress(ThisPreviousChat.Site.TicketFromAddress, MyConnectedUser.MyName))
            Mail.Subject = ThisPreviousChat.Ticket.Subject
            Mail.Headers.Add("X-Mailer", "WhosOn Client")
            Mail.Headers.Add("X-WhosOn-Status", "0")
            Mail.Headers.Add("X-WhosOn-sitekey", ThisPreviousChat.Site.SiteKey)
            Mail.Headers.Add("X-WhosOn-source", "Chat")
            Mail.Headers.Add("X-WhosOn-createdby", MyConnectedUser.MyName)
            Mail.Headers.Add("X-WhosOn-category", ThisPreviousChat.Ticket.CategoryNumber.ToString)
            Mail.Headers.Add("X-WhosOn-categorydesc", ThisPreviousChat.Ticket.Category)
            ' Important tickets get top mail priority (1) plus a custom priority header of 5; all
            ' other tickets get normal priority 3 and no custom priority header.
            If ThisPreviousChat.Ticket.Important Then
                Mail.Headers.Add("X-Priority", "1")
                Mail.Headers.Add("X-WhosOn-priority", "5")
            Else
                Mail.Headers.Add("X-Priority", "3") ' set priority
            End If
            ' Optional headers are added only when their value is non-empty, or for the visit
            ' number only when it is positive, so blank contact fields never produce empty
            ' headers.
            If ThisPreviousChat.Ticket.Topic.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-topic", ThisPreviousChat.Ticket.Topic)
            End If
            If ThisPreviousChat.Ticket.Dept.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-requesteddept", ThisPreviousChat.Ticket.Dept)
            End If
            If ThisPreviousChat.ContactName.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-name", ThisPreviousChat.ContactName)
            End If
            If ThisPreviousChat.ContactCompany.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-company", ThisPreviousChat.ContactCompany)
            End If
            If ThisPreviousChat.ContactCountry.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-country", ThisPreviousChat.ContactCountry)
            End If
            If ThisPreviousChat.ContactEmail.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-email", ThisPreviousChat.ContactEmail)
            End If
            If ThisPreviousChat.ContactTelephone.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-phone", ThisPreviousChat.ContactTelephone)
            End If
            If ThisPreviousChat.Ticket.VisitorIP.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-visitorip", ThisPreviousChat.Ticket.VisitorIP)
            End If
            If ThisPreviousChat.Ticket.VisitorUsername.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-visitorusername", ThisPreviousChat.Ticket.VisitorUsername)
            End If
            If ThisPreviousChat.Ticket.VisitorVisitNumber > 0 Then
                Mail.Headers.Add("X-WhosOn-visitorvisitno", ThisPreviousChat.Ticket.VisitorVisitNumber.ToString)
            End If
            If ThisPreviousChat.ChatUID.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-chatuid", ThisPreviousChat.ChatUID)
            End If
            If ThisPreviousChat.TakenByUser.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-takenbyuser", ThisPreviousChat.TakenByUser)
            End If
            If ThisPreviousChat.Skills.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-takenbyskillid", ThisPreviousChat.Skills)
            End If
            If ThisPreviousChat.TakenByDept.Length > 0 Then
                Mail.Headers.Add("X-WhosOn-takenbydept", ThisPreviousChat.TakenByDept)
            End If
            ' The ticket body is the chat rendered as HTML.
            Mail.Body = ThisPreviousChat.Chat.ChatHTML()
            Mail.IsBodyHtml = True
            Dim smtpclient As New System.Net.Mail.SmtpClient
            ' A pickup folder under the current user's application data receives the generated
            ' .eml file.
            Dim picklocation As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\mime\"
            Dim errormessage As String = ""
            If My.Computer.FileSystem.DirectoryExists(picklocation) = False Then
                My.Computer.FileSystem.CreateDirectory(picklocation)
            End If
            ' Every file in the folder is deleted first, so the single .eml found after Send is
            ' the one just written for this ticket.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(
            picklocation, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                My.Computer.FileSystem.DeleteFile(foundFile)
            Next
            ' With a pickup directory, SmtpClient writes the message as an .eml file in that
            ' folder and does not connect to a mail server.
            smtpclient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
            smtpclient.PickupDirectoryLocation = picklocation
            smtpclient.Send(Mail)
            ' Only the first .eml is read; its full text, headers included, becomes the @ADDTICKET
            ' payload. If no file appears, the method returns False.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(
            picklocation, FileIO.SearchOption.SearchTopLevelOnly, "*.eml")
                errormessage = My.Computer.FileSystem.ReadAllText(foundFile)
                Exit For
            Next
            If errormessage.Length > 0 Then
                Return (SendMessage("@ADDTICKET:" + errormessage))
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.SendTicket", "")
            Return (False) ' error sending message
        End Try
    End Function

    ''' <summary>
    ''' Saves a user's settings to the server as INI-style text. It requires the CanSaveSettings
    ''' right.
    ''' </summary>
    Public Function SendUser(ThisUser As clsUser) As Boolean
        Try
            If ThisUser Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            ' IsDirty is cleared before the send, so it stays cleared even when the send fails.
            ThisUser.IsDirty = False
            Dim success As Boolean = SendMessage("@PUTUSER:" + ThisUser.INIData)
            If success Then
                ' A new user joins the local list only when no user with that name is already
                ' there, which prevents duplicates on repeated saves.
                If ThisUser.IsNew Then
                    If Users.UserForUsername(ThisUser.UserName) Is Nothing Then
                        Users.Add(ThisUser)
                    End If
                End If
                ' IsNew is reset only after a successful send, so a failed save of a new user can
                ' be retried as new.
                ThisUser.IsNew = False
            End If
            Return (success)
        Catch ex As Exception
            SystemError("clsServer.SendUser", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Saves a user group and then asks the server for the full group list again instead of
    ''' patching the local list. The result of that refresh request is ignored.
    ''' </summary>
    Public Function SendUserGroup(ThisGroup As clsUserGroup) As Boolean
        Try
            If ThisGroup Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            ThisGroup.IsDirty = False
            If SendMessage("@PUTUSERGROUP:" + ThisGroup.INIData) Then
                SendMessage("@GETUSERGROUPS")
                Return (True)
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.SendUserGroup", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Only administrators can broadcast, and an empty message returns False. Tabs are replaced
    ''' with spaces before sending.
    ''' </summary>
    Public Function SendBroadcastMessage(Message As String) As Boolean
        Try
            If MyConnectedUser.Rights.Admin And Message.Length > 0 Then
                Message = Message.Replace(vbTab, " ")
                Return (SendMessage("@BROADCAST:" + Message))
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.SendBroadcastMessage", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' The local user entry, keyed by user name, is removed and listeners notified only after the
    ''' server accepts the delete command.
    ''' </summary>
    Public Function DeleteUser(ThisUser As clsUser) As Boolean
        Try
            If ThisUser Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            If SendMessage("@DELETEUSER:" + ThisUser.UserName) Then
                Users.Remove(ThisUser.UserName)
                PostUsersUpdated()
                Return (True)
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.DeleteUser", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the chats listed in ChatUIDs for one site. It requires the Version19 capability and
    ''' a supervisor. A line feed separates the site key from the list, which is sent as given.
    ''' </summary>
    Public Function DeleteChats(ThisSite As clsSite, ChatUIDs As String) As Boolean
        Try
            If ThisSite Is Nothing Then Return False
            If ChatUIDs.Length = 0 Then Return False
            If Not (Capabilities.Version19) Then
                Return False
            End If
            If Not (MyConnectedUser.IsSupervisor) Then
                Return False
            End If
            Return SendMessage("@DELETECHATS:" + ThisSite.SiteKey + vbLf + ChatUIDs)
        Catch ex As Exception
            SystemError("clsServer.DeleteChats", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' After a successful send, the group's users are removed locally first and then the group
    ''' itself, followed by a single users-updated notification.
    ''' </summary>
    Public Function DeleteUserGroup(ThisGroup As clsUserGroup) As Boolean
        Try
            If ThisGroup Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            If SendMessage("@DELETEUSERGROUP:" + ThisGroup.GroupID) Then
                Users.RemoveAllInGroup(ThisGroup)
                UserGroups.Remove(ThisGroup.GroupID)
                PostUsersUpdated()
                Return (True)
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.DeleteUserGroup", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors SendUserGroup: it saves the work period, then requests the full work-period list so
    ''' local data is refreshed from the server.
    ''' </summary>
    Public Function SendWorkPeriod(ThisWorkPeriod As clsWorkPeriod) As Boolean
        Try
            If ThisWorkPeriod Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            ThisWorkPeriod.IsDirty = False
            If SendMessage("@PUTWORKPERIOD:" + ThisWorkPeriod.INIData) Then
                SendMessage("@GETWORKPERIODS")
                Return (True)
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.SendWorkPeriod", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' On success, every user pointing at the deleted work period loses both the ID and the object
    ''' reference before the period leaves the local list.
    ''' </summary>
    Public Function DeleteWorkPeriod(ThisWorkPeriod As clsWorkPeriod) As Boolean
        Try
            If ThisWorkPeriod Is Nothing Then
                Return False
            End If
            If Not (MyConnectedUser.Rights.CanSaveSettings) Then
                Return False
            End If
            If SendMessage("@DELETEWORKPERIOD:" + ThisWorkPeriod.ID) Then
                For Each ThisUser In Users.Dictionary
                    ' With Option Compare Text this match ignores case, so a user holding "wp1" is
                    ' cleared when period "WP1" is deleted.
                    If ThisUser.Value.WorkPeriodID = ThisWorkPeriod.ID Then
                        ThisUser.Value.WorkPeriodID = ""
                        ThisUser.Value.WorkPeriod = Nothing
                    End If
                Next
                WorkPeriods.Remove(ThisWorkPeriod)
                PostUsersUpdated()
                Return (True)
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.DeleteWorkPeriod", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Requests visit details for a live visitor only when they have not yet arrived, the visitor
    ''' has a site and an IP is known. Otherwise it returns False without sending.
    ''' </summary>
    Public Function GetVisitDetail(ThisVisitor As clsVisitor) As Boolean
        Try
            If ThisVisitor.VisitDetailUpdated = False Then
                If ThisVisitor.Site IsNot Nothing Then
                    If ThisVisitor.IP.Length > 0 Then
                        ' Colon-separated fields: site key, IP, user name and visit number.
                        Return (SendMessage("@GETVISIT:" + ThisVisitor.SiteKey + ":" + ThisVisitor.IP + ":" + ThisVisitor.UserName + ":" + ThisVisitor.VisitNumber.ToString))
                    End If
                End If
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.GetVisitDetail", "")
            Return (False)
        End Try
    End Function

    Public Function GetVisitDetailForVisitList(ThisSite As clsSite, ThisVisit As clsVisitList) As Boolean
        Try
            If ThisVisit.VisitDetailUpdated = False Then
                If ThisSite IsNot Nothing Then
                    If ThisVisit.IP.Length > 0 Then
                        Return (SendMessage("@GETPREVVISIT:" + ThisSite.SiteKey + ":" + ThisVisit.IP + ":" + ThisVisit.UserName + ":" + ThisVisit.VisitNumber.ToString))
                    End If
                End If
            End If
            Return (False)
        Catch ex As Exception
            SystemError("clsServer.GetVisitDetail", "")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Requests visit details for a chat at most once, and never for another operator's chat.
    ''' </summary>
    Public Sub RequestVisitDetailForChat(ThisChattingVisitor As clsChattingVisitor)
        Try
            If ThisChattingVisitor.Chat.VisitDetailRequestedCount = 0 And Not (ThisChattingVisitor.Chat.IsOtherOperator) Then
                ' The counter goes up before the site and IP checks. A chat with no site or IP on
                ' its first call is therefore never requested later.
                ThisChattingVisitor.Chat.VisitDetailRequestedCount += 1
                If ThisChattingVisitor.Site IsNot Nothing Then
                    If ThisChattingVisitor.IPAddress.Length > 0 Then
                        SendMessage("@GETCHATVISIT:" + ThisChattingVisitor.Site.SiteKey + ":" + ThisChattingVisitor.IPAddress + ":" + ThisChattingVisitor.VisitorUsername + ":" + ThisChattingVisitor.ChatUID)
                    End If
                End If
            End If
        Catch ex As Exception
            SystemError("RequestVisitDetailForChat", "")
        End Try
    End Sub

    ''' <summary>
    ''' Once-only request for a previous chat, addressed by its row key and chat UID rather than by
    ''' IP and user name.
    ''' </summary>
    Public Sub RequestVisitDetailForPreviousChat(ThisPreviousChat As clsPreviousChat)
        Try
            If ThisPreviousChat.Chat.VisitDetailRequestedCount = 0 Then
                ThisPreviousChat.Chat.VisitDetailRequestedCount += 1
                If ThisPreviousChat.Site IsNot Nothing Then
                    If ThisPreviousChat.RowKey.Length > 0 Then
                        SendMessage("@GETCHATVISIT:" + ThisPreviousChat.RowKey + ":" + ThisPreviousChat.ChatUID)
                    End If
                End If
            End If
        Catch ex As Exception
            SystemError("RequestVisitDetailForPreviousChat", "")
        End Try
    End Sub

    ''' <summary>
    ''' Ends a chat. Another operator's chat is left instead; a chat this user only monitors stops
    ''' being monitored but is not marked closed.
    ''' </summary>
    Public Function EndChat(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        ' called to end a chat
        Try
            If ThisChattingVisitor Is Nothing Then
                Return False
            End If

            If ThisChattingVisitor.Chat Is Nothing Then
                Return False
            End If

            If ThisChattingVisitor.IsOtherOperator Then
                Return LeaveChat(ThisChattingVisitor)
            End If
            If Not (ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                ThisChattingVisitor.Chat.IsClosed = True
                ThisChattingVisitor.TalkingToConnection = 0
                ThisChattingVisitor.Chat.DateFinished = ThisChattingVisitor.CurrentTime
            End If
            ' All typing and waiting flags are cleared so the closed chat shows no pending
            ' activity.
            ThisChattingVisitor.Chat.IsOtherOperatorTyping = False
            ThisChattingVisitor.Chat.IsOperatorTyping = False
            ThisChattingVisitor.Chat.IsVisitorTyping = False
            ThisChattingVisitor.Chat.IsWaitingForResponse = False
            ' Tags and wrap-up are sent before the close command goes to the server.
            SendChatTags(ThisChattingVisitor)
            SendChatWrapUp(ThisChattingVisitor)
            ' No close or stop command is sent when the visitor has already finished the chat or
            ' it is another operator's chat.
            If Not (ThisChattingVisitor.Chat.IsOtherOperator) And Not (ThisChattingVisitor.Chat.IsFinishedByVisitor) Then
                If Not (ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                    ' An owned chat has its CRM post sent before the close command; a monitored
                    ' chat only gets a stop-monitor command.
                    SendCRMPost(ThisChattingVisitor)
                    SendMessage("@CLOSECHAT:" + ThisChattingVisitor.Connection.ToString())
                Else
                    SendMessage("@STOPMONITOR:" + ThisChattingVisitor.Connection.ToString())
                End If
            End If
            ' Busy state is reset only for chats this user was handling, not for ones it merely
            ' monitored.
            If Not (ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                ClosedChatResetBusy()
            End If
            ' Cleared last because the earlier branches depend on the monitoring flag.
            ThisChattingVisitor.Chat.IsMonitoredByMe = False
            Return (True)
        Catch ex As Exception
            SystemError("clsServer.EndChat", "")
            Return (False) ' error sending message
        End Try
    End Function

    Public Function RecoverChat(ThisChattingVisitor As clsChattingVisitor, AssignToMe As Boolean) As Boolean
        Try
            If ThisChattingVisitor Is Nothing Then Return False
            Return SendMessage(String.Format("@UNCLOSECHAT:{0}{1}{2}{3}{4}", _
                ThisChattingVisitor.ChatUID, vbTab, _
                ThisChattingVisitor.Site.SiteKey, vbTab, _
                If(AssignToMe, "Y", "N")))
        Catch ex As Exception
            SystemError("clsServer.RecoverChat", "")
            Return (False) ' error sending message
        End Try
    End Function

    Public Function SoftCloseChat(ThisChattingVisitor As clsChattingVisitor) As Boolean
        ' called when the close chat button is clicked. This allows the chat to be re-opened if the visitor starts to type.
        Try
            If ThisChattingVisitor Is Nothing Then
                Return False
            End If
            If ThisChattingVisitor.Chat Is Nothing Then
                Return False
            End If
            If ThisChattingVisitor.IsOtherOperator Then
                Return LeaveChat(ThisChattingVisitor)
            End If
            If Not (ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                ThisChattingVisitor.Chat.IsClosed = True
                ThisChattingVisitor.TalkingToConnection = 0
                ThisChattingVisitor.Chat.DateFinished = ThisChattingVisitor.CurrentTime
            End If
            ThisChattingVisitor.Chat.IsOtherOperatorTyping = False
            ThisChattingVisitor.Chat.IsOperatorTyping = False
            ThisChattingVisitor.Chat.IsVisitorTyping = False
            ThisChattingVisitor.Chat.IsWaitingForResponse = False
            SendChatTags(ThisChattingVisitor)
            If Not (ThisChattingVisitor.Chat.IsOtherOperator) And Not (ThisChattingVisitor.Chat.IsFinishedByVisitor) Then
                SendMessage("@SOFTCLOSECHAT:" + ThisChattingVisitor.Connection.ToString)
            End If
            If Not (ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                ClosedChatResetBusy()
            End If
            ThisChattingVisitor.Chat.IsMonitoredByMe = False
            Return (True)
        Catch ex As Exception
            SystemError("clsServer.EndChat", "")
            Return (False) ' error sending message
        End Try
    End Function

    ''' <summary>
    ''' Maps a chat event to its server command name. Events that map to no name send nothing; the
    ''' others send "@&lt;command&gt;:&lt;chat UID&gt;". There is no exception handling here, so
    ''' errors reach the caller.
    ''' </summary>
    Public Sub SendChatEvent(ThisChattingVisitor As clsChattingVisitor, ThisChatEvent As clsChatEvent.ChatEvent)
        Dim ServerCommand As String = clsChatEvent.ServerCommand(ThisChatEvent)
        If Not (String.IsNullOrEmpty(ServerCommand)) Then
            SendMessage(String.Format("@{0}:{1}", ServerCommand, ThisChattingVisitor.ChatUID))
        End If
    End Sub

End Class
End Namespace
