' Handles the socket events raised by IPPort and turns operator actions on chats into text
' commands sent through SendMessage. Each command starts with an "@VERB:" prefix and carries
' fields joined by colons or tabs; several commands switch from colon to tab when the licence
' reports Version18. Logging in builds the web service proxies and sets the session flags, and a
' disconnect clears every cached collection so the next login starts empty. Each chat command
' first checks the visitor's state, such as TalkingToMe, IsOtherOperator, monitoring and IsActive,
' and returns False when it refuses. Errors go to SystemError and also return False. Option
' Compare Text makes the = and <> string tests here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace SyveLor
Partial Public Class clsServer

    ''' <summary>
    ''' Reads ServerLicence.Capabilities on every access, so the Version18, Version19 and Translate
    ''' checks below always see the current licence object.
    ''' </summary>
    Public ReadOnly Property Capabilities As ServerCapabilities
        Get
            Return ServerLicence.Capabilities
        End Get
    End Property

    ''' <summary>
    ''' The proxies are rebuilt first, before the login flag is set and the other steps run. If any
    ''' step throws, the remaining steps are skipped and only SystemError is called, so
    ''' PostConnected is not raised.
    ''' </summary>
    Private Sub IPPort_OnLoginSuccess() Handles IPPort.OnLoginSuccess
        Try

            SetCannedWebServicesURL()
            blnHasLoggedInSuccessfully = True
            ' Canned responses are fetched here only when the flag is on and the server lacks the
            ' Version19 capability.
            If blnGetCannedResponses And Not Capabilities.Version19 Then
                GetCannedResponses()
            End If
            ' Resetting this marks the chatting visitor list as not yet received for the new
            ' session.
            ChattingVisitors.InitialListReceived = False
            PostConnected()
        Catch ex As Exception
            SystemError("clsServer.IPPortLoginSuccess", "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates new proxy objects on each login. The translation proxy keeps its built-in Url unless
    ''' QUAROVIOTranslateURL differs from the default address (a case-insensitive compare). In that
    ''' case the configured address is used with a query string added.
    ''' </summary>
    Private Sub SetCannedWebServicesURL()
        Try
            QUAROVIOTranslate = New com.whoson.translate.QUAROVIOTranslationServices()
            If QUAROVIOTranslate IsNot Nothing Then
                If QUAROVIOTranslateURL <> "https://translate.whoson.example/psltranslationservices.asmx" Then
                    ' AspxAutoDetectCookieSupport=1 asks ASP.NET to probe for cookie support,
                    ' which can answer with a redirect. AllowAutoRedirect lets the proxy follow
                    ' that redirect.
                    QUAROVIOTranslate.Url = QUAROVIOTranslateURL & "?AspxAutoDetectCookieSupport=1"
                    QUAROVIOTranslate.AllowAutoRedirect = True
                End If
            End If
            CannedWebServices = New CannedResponsesWebServices.CannedResponseService
            ' The file name is appended directly, so WebChartsURL must already end with a path
            ' separator. For example, a base ending in "/charts/" gives
            ' "/charts/CannedResponseService.asmx?AspxAutoDetectCookieSupport=1". When
            ' WebChartsURL is empty, the proxy keeps its default Url.
            If CannedWebServices IsNot Nothing And ServerLicence.WebChartsURL.Length > 0 Then
                CannedWebServices.Url = ServerLicence.WebChartsURL & "CannedResponseService.asmx?AspxAutoDetectCookieSupport=1"
                CannedWebServices.AllowAutoRedirect = True
            End If
        Catch ex As Exception
            SystemError("clsServer.SetCannedWebServicesURL", "")
        End Try
    End Sub

    ''' <summary>
    ''' IPPort has already split the incoming data into command, header and body. HandleMessage does
    ''' all the dispatching.
    ''' </summary>
    Private Sub IPPort_OnDataIn(ByVal CMD As String, ByVal Header As String, ByVal Message As String) Handles IPPort.OnDataIn
        HandleMessage(CMD, Header, Message)
    End Sub

    Private Sub IPPort_OnServerClosing() Handles IPPort.OnServerClosing
        PostWhosOnServerClosedSession()
    End Sub

    ''' <summary>
    ''' Auto-busy is switched off on the user record before ClearData empties the collections. The
    ''' login and listen flags are reset so the next successful login repeats its setup. The
    ''' disconnect notification is raised only when IPPort is not reporting IsShuttingDown.
    ''' </summary>
    Private Sub IPPort_OnDisconnected() Handles IPPort.OnDisconnected
        Try
            If MyConnectedUser IsNot Nothing Then MyConnectedUser.AutoBusyActive = False
            ClearData()
            blnListenModeStarted = False
            blnHasLoggedInSuccessfully = False
            blnFirstLogRequested = False
            If IPPort.IsShuttingDown = False Then PostDisconnected()
        Catch ex As Exception
            SystemError("clsServer.IPPort_OnDisconnected", "")
        End Try
    End Sub

    Private Sub IPPort_OnError(ByVal ErrorMessage As String) Handles IPPort.OnError
        Try
            ' Keeps the latest error text in SystemErrorLast before forwarding it.
            SystemErrorLast = ErrorMessage
            PostErrorMessage(ErrorMessage)
        Catch ex As Exception
            SystemError("clsServer.IPPort_OnError", "")
        End Try
    End Sub

    ''' <summary>
    ''' Normalises server message-box text. An "&amp;" followed by CR or LF becomes a space. Double
    ''' spaces are collapsed in a single pass, so three spaces become two. The "already started
    ''' talking to" case goes to ChattingAlreadyError instead of the general notification. IndexOf
    ''' is case-sensitive even under Option Compare Text. Any exception is swallowed without
    ''' logging.
    ''' </summary>
    Private Sub IPPort_OnMessageBox(ByVal Message As String) Handles IPPort.OnMessageBox
        Try
            Message = Message.Replace("&" & vbCr, " ")
            Message = Message.Replace("&" & vbLf, " ")
            Message = Message.Replace("  ", " ")
            If Message.IndexOf("%APPNAME%") <> -1 Then Message = Message.Replace("%APPNAME%", TextStrings.AppName)
            If Message.IndexOf("has already started talking to") <> -1 Then
                ChattingAlreadyError(Message)
                Exit Sub
            End If
            PostUserMessageReceived(Message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False both when IPPort is Nothing and when reading it throws. Callers therefore
    ''' cannot tell a missing connection object from one that has not failed.
    ''' </summary>
    Public ReadOnly Property ConnectionFailed() As Boolean
        Get
            Try
                If IPPort IsNot Nothing Then
                    Return IPPort.ConnectionFailed
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Mirrors ConnectionFailed and returns an empty string when there is no IPPort or the read
    ''' throws.
    ''' </summary>
    Public ReadOnly Property ConnectionFailedReason() As String
        Get
            Try
                If IPPort IsNot Nothing Then
                    Return IPPort.ConnectionFailedReason
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Sub ClearData()
        ' Resume Next lets every Clear run even if an earlier one throws, so a single failing
        ' collection does not leave the others populated.
        On Error Resume Next
        ChattingVisitors.InitialListReceived = False
        ChattingVisitors.Clear()
        ClosedChats.Clear()
        MissedChats.Clear()
        Users.Clear()
        ConnectedUsers.Clear()
        UserGroups.Clear()
        UserSkills.Clear()
        WorkPeriods.Clear()
        UserUploadedFiles.Clear()
        UserReports.Clear()
        TransferQueue.Clear()
        Sites.Clear()
        CannedResponses.Clear()
    End Sub

    Public Function SendInvite(ByRef ToVisitor As clsVisitor, Optional InviteNumber As Integer = 0) As Boolean
        Try
            If ToVisitor Is Nothing Then Return False
            ' The payload is IP, user name and site domain, separated by tabs. A visitor with no
            ' Site throws here, which is caught and returns False.
            Dim strSend As String = ToVisitor.IP & vbTab & ToVisitor.UserName & vbTab & ToVisitor.Site.Domain
            ' InviteNumber 0 sends a plain @INVITE. Any other value sends @DYNAMIC with the number
            ' as a fourth field; for example, 3 gives "@DYNAMIC:ip<TAB>name<TAB>domain<TAB>3".
            If InviteNumber = 0 Then
                Return SendMessage("@INVITE:" & strSend)
            Else
                Return SendMessage("@DYNAMIC:" & strSend & vbTab & InviteNumber.ToString)
            End If
        Catch ex As Exception
            SystemError("clsServer.SendInvite", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Monitoring needs the CanTrain right. That right is checked before the null test on the
    ''' visitor, so a missing MyConnectedUser throws and is caught here.
    ''' </summary>
    Public Function StartMonitor(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            If MyConnectedUser.Rights.CanTrain = False Then Return False
            If ThisChattingVisitor Is Nothing Then Return False
            ' Only an unmonitored chat that another operator is already handling can be monitored.
            ' TalkingToConnection must be above zero and must not be this operator's chat.
            If ThisChattingVisitor.MonitoredByName.Length = 0 And ThisChattingVisitor.TalkingToConnection > 0 Then
                If ThisChattingVisitor.TalkingToMe Then
                    Return False
                Else
                    Return SendMessage("@MONITOR:" & ThisChattingVisitor.Connection.ToString)
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.StartMonitor", "")
            Return False
        End Try
    End Function

    Public Function RequestMonitor(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            ' This is the reverse of StartMonitor: the operator in the chat asks for a monitor. It
            ' applies only to their own visitor chat that nobody is monitoring. A Nothing visitor
            ' throws and ends in the catch.
            If ThisChattingVisitor.TalkingToMe Then
                If ThisChattingVisitor.MonitoredByName.Length = 0 And ThisChattingVisitor.IsOtherOperator = False Then
                    If SendMessage("@REQUESTMONITOR:" & ThisChattingVisitor.Connection.ToString) Then
                        ' The notice line is added only after the send succeeds, so a failed
                        ' request leaves the transcript unchanged.
                        ThisChattingVisitor.Chat.AddLine(TextStrings.RequestedMonitor, True)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.RequestMonitor", "")
            Return False
        End Try
    End Function

    Public Function AquireChat(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        'Ask for permission to interject in monitoring
        Try
            If MyConnectedUser.Rights.CanTrain = False Then Return False
            If ThisChattingVisitor Is Nothing Then Return False
            If ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive Then
                ' Both flags are set before sending, so they stay set even when SendMessage
                ' returns False. AquiredFrom records the name of the operator who had the chat at
                ' request time.
                ThisChattingVisitor.Chat.IsChatAquireRequested = True
                ThisChattingVisitor.Chat.AquiredFrom = ThisChattingVisitor.TalkingToName
                Return SendMessage("@AQUIRECHAT:" & ThisChattingVisitor.Connection.ToString)
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.AquireChat", "")
            Return False
        End Try
    End Function

    Public Function RequestFile(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            ' Applies the same ownership gate as RequestDynamicField: the operator's own visitor
            ' chat, not monitored by them, and not an operator-to-operator chat.
            If ThisChattingVisitor.TalkingToMe Then
                If ThisChattingVisitor.MonitoredByMe = False And ThisChattingVisitor.IsOtherOperator = False Then
                    If SendMessage("@FILEREQUEST:" & ThisChattingVisitor.Connection.ToString) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.RequestMonitor", "")
            Return False
        End Try
    End Function

    Public Function RequestDynamicField(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal FieldName As String, ByVal Prompt As String) As Boolean
        Try
            If ThisChattingVisitor.TalkingToMe Then
                If ThisChattingVisitor.MonitoredByMe = False And ThisChattingVisitor.IsOtherOperator = False Then
                    ' Tabs are removed because tab separates the connection, field name and prompt
                    ' in the command. For example, the prompt "Order<TAB>No" is sent as "OrderNo".
                    FieldName = FieldName.Replace(vbTab, "")
                    Prompt = Prompt.Replace(vbTab, "")
                    If SendMessage("@FIELDREQUEST:" & ThisChattingVisitor.Connection.ToString & vbTab & FieldName & vbTab & Prompt) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.RequestDynamicField", "")
            Return False
        End Try
    End Function
    Public Function RequestDynamicFieldCustom(ByRef ThisChattingVisitor As clsChattingVisitor, ThisField As clsChatSurveyField, ByVal Prompt As String) As Boolean
        Try
            If ThisChattingVisitor.TalkingToMe Then
                ' The custom variant also requires a field object and sends its XML between the
                ' connection and the prompt.
                If ThisChattingVisitor.MonitoredByMe = False And ThisChattingVisitor.IsOtherOperator = False And ThisField IsNot Nothing Then
                    If SendMessage("@FIELDREQUESTCUSTOM:" & ThisChattingVisitor.Connection.ToString & vbTab & ThisField.XML & vbTab & Prompt) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.RequestDynamicFieldCustom", "")
            Return False
        End Try
    End Function


    Public Function StartChat(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            If MyConnectedUser.Rights.CanChat = False Then Return False
            If ThisChattingVisitor Is Nothing Then Return False
            ' A chat that already has an operator is not requested again. It returns True with no
            ' message when that operator is this connection, and False for anyone else.
            If ThisChattingVisitor.TalkingToConnection <> 0 Then
                If ThisChattingVisitor.TalkingToConnection = ServerLicence.MyConnection Then
                    Return True
                Else
                    Return False
                End If
            End If
            ' While monitoring the chat, LeaveChat runs first. It runs even when the checks below
            ' later refuse to send @CHAT.
            If ThisChattingVisitor.Chat.IsMonitoredByMe Then LeaveChat(ThisChattingVisitor)
            If ThisChattingVisitor.TalkingToConnection = 0 And ThisChattingVisitor.Chat.IsActive Then
                ' The visitor must still be listed under its ChatUID, which guards against a chat
                ' that ended after the caller took its reference.
                Dim ThisVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromChatUID(ThisChattingVisitor.ChatUID)
                If ThisVisitor IsNot Nothing Then
                    Return SendMessage("@CHAT:" & ThisChattingVisitor.Connection.ToString)
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsServer.StartChat", "")
            Return False
        End Try
    End Function

    Public Function SendChatTranslation(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal Enabled As Boolean) As Boolean
        Try
            If ThisChattingVisitor Is Nothing Then Return False
            If ThisChattingVisitor.Chat.IsActive = False Then Return False
            If ThisChattingVisitor.TalkingToMe = False Then Return False
            If ThisChattingVisitor.IsOtherOperator = True Then Return False
            ' Translation is refused when the visitor's language equals CurrentLanguage, compared
            ' case-insensitively. The local Translation flag is set before sending; for example,
            ' enabling it gives "@TRANSLATION:<connection>:Y".
            If ThisChattingVisitor.Language = CurrentLanguage Then Return False
            ThisChattingVisitor.Chat.Translation = Enabled
            Return SendMessage("@TRANSLATION:" & ThisChattingVisitor.Connection.ToString & ":" & IIf(Enabled, "Y", "N").ToString)
        Catch ex As Exception
            SystemError("clsServer.SendChatTranslation", "")
            Return False
        End Try
    End Function

    Public Function SendChatMessage(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal Message As String) As Boolean
        Try

            ' Tabs become two spaces because tab is the field separator when Version18 is set. The
            ' message is then trimmed, and a blank message is refused.
            Message = Message.Replace(vbTab, "" & Chr(32) & Chr(32))
            Message = Message.Trim()

            If Message.Length = 0 Then Return False
            If ThisChattingVisitor.Chat.HasStartedChatting = False Then Return False
            ' The sender must be either the chat's operator or its monitor, and the chat must be
            ' active.
            If ThisChattingVisitor.Chat.IsMonitoredByMe = False AndAlso ThisChattingVisitor.TalkingToMe = False Then Return False
            If ThisChattingVisitor.Chat.IsActive = False Then Return False
            If ThisChattingVisitor.IsOtherOperator = False Then
                ' For a visitor chat, the visitor must still be listed under this connection.
                Dim ThisVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(ThisChattingVisitor.Connection)
                If ThisVisitor Is Nothing Then Return False
            End If

            ' Suggestions learn the text only after a message has already been sent in the chat,
            ' or in an unmonitored operator-to-operator chat. They record the raw text, before
            ' ChatTextReplacements runs.
            If ThisChattingVisitor.Chat.HasSentMessage = True Or (ThisChattingVisitor.IsOtherOperator = True And ThisChattingVisitor.Chat.IsMonitoredByMe = False) Then
                ChatSuggestions.AddSentText(ThisChattingVisitor, Message)
            End If

            Message = ThisChattingVisitor.ChatTextReplacements(Message)

            ThisChattingVisitor.Chat.CurrentOperator = MyConnectedUser.MyName.Trim

            If ThisChattingVisitor.IsOtherOperator = True Then
                Dim blnOK As Boolean
                ' The other operator must still be connected under the same connection number. If
                ' not, the chat gets a notice line, is marked closed and nothing is sent.
                Dim ThisUser As clsConnectedUser = ConnectedUsers.ConnectedUserFromName(ThisChattingVisitor.VisitorName)
                If ThisUser IsNot Nothing Then
                    If ThisUser.Connection = ThisChattingVisitor.Connection Then blnOK = True
                End If
                If blnOK = False Then
                    ThisChattingVisitor.Chat.AddLine(TextStrings.UnableToSendUserNotConnected, True)
                    ThisChattingVisitor.Chat.IsClosed = True
                    Return False
                Else
                    ThisUser.IsChattingToMe = True
                    ThisUser.IsWaitingForResponseFromMe = False
                End If
            End If

            ' A monitor's text is stored as a whisper line and is never translated.
            If ThisChattingVisitor.Chat.IsMonitoredByMe = True Then
                ThisChattingVisitor.Chat.AddLineWhisperFromMe(Message, MyConnectedUser.MyName)
            Else
                ' Translation needs the chat flag, a language difference, the licence's Translate
                ' capability and an active site translator. An empty result adds nothing. A result
                ' starting with "Error:" turns translation off for this chat but is still appended
                ' when it differs from the text.
                If ThisChattingVisitor.Chat.Translation = True And (ThisChattingVisitor.Language <> CurrentLanguage) Then
                    If Capabilities.Translate Then
                        If ThisChattingVisitor.Site IsNot Nothing Then
                            If ThisChattingVisitor.Site.TranslationActive Then
                                Dim strTranslated As String = ThisChattingVisitor.Site.Translate(Message, ThisChattingVisitor.Language, "")
                                If strTranslated.Length > 0 Then
                                    If Mid(strTranslated, 1, 6) = "Error:" Then ThisChattingVisitor.Chat.Translation = False
                                    ' The translation travels inside the message itself. For
                                    ' example, "Hello" with "Bonjour" becomes
                                    ' "Hello<translated>Bonjour</translated>", which is both
                                    ' stored and sent.
                                    If strTranslated <> Message Then Message = Message & "<translated>" & strTranslated & "</translated>"
                                End If
                            End If
                        End If
                    End If
                End If
                ThisChattingVisitor.Chat.AddLine(Message, True)
            End If

            ' Clears the typing state and stamps the last key press, so the chat no longer shows
            ' this operator as typing or waiting.
            ThisChattingVisitor.Chat.HasSentMessage = True
            ThisChattingVisitor.Chat.IsOperatorTyping = False
            ThisChattingVisitor.Chat.IsWaitingForResponse = False
            ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress = Now()
            ThisChattingVisitor.Chat.CurrentOperatorTypedText = ""
            ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition = 0
            ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection = ""

            Dim strSeparator As String = ":"
            ' Because tabs were removed from the message earlier, a tab separator cannot be
            ' confused with message content.
            If Capabilities.Version18 Then strSeparator = vbTab

            If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                Return SendWhisper(ThisChattingVisitor, Message)
            Else
                If ThisChattingVisitor.IsOtherOperator = True Then
                    ' Operator-to-operator chats cache their last line before @SENDTOCLIENT.
                    ThisChattingVisitor.LastLineCacheSave()
                    Return SendMessage("@SENDTOCLIENT:" & ThisChattingVisitor.Connection.ToString & strSeparator & Message)
                Else
                    Dim Response As Boolean = SendMessage("@SENDTO:" & ThisChattingVisitor.Connection.ToString & strSeparator & Message)
                    ' HasTalkedToMe is set even when SendMessage returns False.
                    ThisChattingVisitor.HasTalkedToMe = True
                    Return Response
                End If
            End If
        Catch ex As Exception
            SystemError("clsServer.SendMessage", "")
            Return False
        End Try
    End Function

    Public Function SendGetOperatorChatLines(ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            ' Requires Version19 and an operator chat with a username. Otherwise all lines are
            ' marked loaded so callers stop asking for more, and False is returned.
            If Capabilities.Version19 = False Or ThisChattingVisitor.IsOtherOperator = False Or ThisChattingVisitor.IsOtherOperatorUsername.Length = 0 Then
                'must be operator
                ThisChattingVisitor.IsOtherOperatorLoadedAllLines = True
                Return False
            Else
                ' Sends the username, the lowest line ID already held and the search text, with
                ' any tabs in the search turned into spaces.
                Return SendMessage("@GETCLIENTCHAT:" & ThisChattingVisitor.IsOtherOperatorUsername & vbTab & ThisChattingVisitor.IsOtherOperatorLowestLineID.ToString & vbTab & ThisChattingVisitor.ChatSearchText.Replace(vbTab, " "))
            End If
        Catch ex As Exception
            SystemError("clsServer.SendGetOperatorChatLines", "")
            Return False
        End Try
    End Function

    Public Function SendWhisper(ThisChattingVisitor As clsChattingVisitor, ByVal Message As String) As Boolean
        Try

            Dim strSeparator As String = ":"
            If Capabilities.Version18 Then strSeparator = vbTab
            ' Addresses the operator the visitor is talking to, then the visitor's connection. For
            ' example, "@WHISPER:12<TAB>34<TAB>text" with Version18. The message is sent as given;
            ' SendChatMessage has already replaced its tabs.
            Return SendMessage("@WHISPER:" & ThisChattingVisitor.TalkingToConnection.ToString & strSeparator & ThisChattingVisitor.Connection.ToString & strSeparator & Message)
        Catch ex As Exception
            SystemError("clsServer.SendWhisper", "")
            Return False
        End Try
    End Function

    Public Function SendLink(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal Link As String, Optional DontAddToChatLines As Boolean = False) As Boolean
        Try

            ' Unlike SendChatMessage, a link is not tab-filtered, translated or replaced, and it
            ' is always added to the suggestions.
            Link = Link.Trim()

            If Link.Length = 0 Then Return False
            If ThisChattingVisitor.Chat.HasStartedChatting = False Then Return False
            If ThisChattingVisitor.Chat.IsActive = False Then Return False

            If ThisChattingVisitor.IsOtherOperator = False Then
                Dim ThisVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(ThisChattingVisitor.Connection)
                If ThisVisitor Is Nothing Then Return False
            End If

            ChatSuggestions.AddSentText(ThisChattingVisitor, Link)

            ThisChattingVisitor.Chat.CurrentOperator = MyConnectedUser.MyName.Trim

            If DontAddToChatLines = False Then
                ThisChattingVisitor.Chat.AddLine(Link, True)
            End If

            ThisChattingVisitor.Chat.HasSentMessage = True
            ThisChattingVisitor.Chat.IsOperatorTyping = False
            ThisChattingVisitor.Chat.IsWaitingForResponse = False
            ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress = Now()
            ThisChattingVisitor.Chat.CurrentOperatorTypedText = ""
            ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition = 0
            ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection = ""
            ' The local chat state is updated in every case. For monitored chats and operator
            ' chats, nothing is sent and False is returned.
            If ThisChattingVisitor.Chat.IsMonitoredByMe = False AndAlso ThisChattingVisitor.IsOtherOperator = False Then
                Dim strSeparator As String = ":"
                If Capabilities.Version18 Then strSeparator = vbTab
                Return SendMessage("@LINKTO:" & ThisChattingVisitor.Connection.ToString & strSeparator & Link)
            End If
            Return False
        Catch ex As Exception
            SystemError("clsServer.SendLink", "")
            Return False
        End Try
    End Function

    Public Function SendFile(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal FileName As String, Optional ByVal URL As String = "") As Boolean
        Try
            If FileName.Length = 0 Then Return False
            ' Operator-to-operator file links need Version18. A monitor cannot send files.
            If ThisChattingVisitor.IsOtherOperator = True And Capabilities.Version18 = False Then Return False
            If ThisChattingVisitor.Chat.IsMonitoredByMe = True Then Return False
            If ThisChattingVisitor.Chat.HasStartedChatting = False Then Return False
            If ThisChattingVisitor.Chat.IsActive = False Then Return False
            If ThisChattingVisitor.IsOtherOperator = False Then
                Dim ThisVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromConnection(ThisChattingVisitor.Connection)
                If ThisVisitor Is Nothing Then Return False
            End If
            ThisChattingVisitor.Chat.CurrentOperator = MyConnectedUser.MyName.Trim
            ThisChattingVisitor.Chat.HasSentMessage = True
            ThisChattingVisitor.Chat.IsWaitingForResponse = False
            Dim ThisLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
            ThisLine.IsLink = True
            ' An explicit URL wins. Otherwise the URL is ChatDownloadURL plus the name; for
            ' example, a base ending in "/files/" with "a.pdf" gives "/files/a.pdf".
            ThisLine.FileURL = IIf(URL.Length > 0, URL, ThisChattingVisitor.ChatDownloadURL & FileName).ToString
            ThisLine.Text = FileName
            ThisLine.OperatorName = MyConnectedUser.MyName
            ThisLine.IsOperator = True
            ' The link line goes straight into ChatLines, bypassing AddLine.
            ThisChattingVisitor.Chat.ChatLines.Add(ThisLine)
            If ThisChattingVisitor.IsOtherOperator = False Then
                If URL.Length = 0 Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        ' The name is added to the site's list only if it is not already there,
                        ' and the list is re-sorted so it stays ordered.
                        If ThisChattingVisitor.Site.UploadedFiles.Contains(FileName) = False Then
                            ThisChattingVisitor.Site.UploadedFiles.Add(FileName)
                            ThisChattingVisitor.Site.UploadedFiles.Sort()
                        End If
                    End If
                    ' Uses a colon separator whatever Version18 says. An explicit URL switches to
                    ' @DOWNLOAD2 with tab-separated fields.
                    Return SendMessage("@DOWNLOAD:" & ThisChattingVisitor.Connection.ToString & ":" & FileName)
                Else
                    Return SendMessage("@DOWNLOAD2:" & ThisChattingVisitor.Connection.ToString & vbTab & FileName & vbTab & URL)
                End If
            Else
                ' Operator chats use @LINKTOCLIENT2. The URL field is empty when no URL was
                ' passed.
                Return SendMessage("@LINKTOCLIENT2:" & ThisChattingVisitor.Connection.ToString & vbTab & FileName & vbTab & URL)
            End If
        Catch ex As Exception
            SystemError("clsServer.SendFile", "")
            Return False
        End Try
    End Function

    Public Function SendTranscript(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal SendTo As String, ByVal SendFrom As String, ByVal Subject As String, _
                                   Optional ByVal SMS As Boolean = False, Optional ByVal PDF As Boolean = False) As Boolean
        Try
            If ThisChattingVisitor Is Nothing Then Return False
            ' Transcripts need Version18. For email, a blank recipient, sender or subject falls
            ' back to the contact email, the user's from address and the transcript subject. For
            ' SMS no defaults are used, so SendTo must be given.
            If Capabilities.Version18 = False Then Return False
            If SMS = False Then
                If SendTo.Length = 0 Then SendTo = ThisChattingVisitor.ContactEmail
                If SendFrom.Length = 0 Then SendFrom = MyConnectedUser.EmailAddressFrom
                If Subject.Length = 0 Then Subject = ThisChattingVisitor.TranscriptSubject
            End If
            If SendTo.Length = 0 Then Return False

            Subject = Subject.Replace(vbTab, " ")
            Dim strMessageData As String = ""
            ' The PDF option puts a note and a "<format>pdf</format>" marker in the message data
            ' field. Without it, that field is empty.
            If PDF Then
                strMessageData = TextStrings.PleaseFindAttached & ":" & vbNewLine & ThisChattingVisitor.TranscriptSubject & "<format>pdf</format>"
            End If
            ' The field order is site key, chat UID, recipient, sender, subject, SMS flag Y or N,
            ' then message data.
            Return SendMessage("@SENDTRANSCRIPT:" & ThisChattingVisitor.Site.SiteKey.ToString & vbTab & ThisChattingVisitor.ChatUID & vbTab & SendTo & vbTab & SendFrom & vbTab & Subject & vbTab & IIf(SMS, "Y", "N").ToString & vbTab & strMessageData)
        Catch ex As Exception
            SystemError("clsServer.SendTranscript", "")
            Return False
        End Try
    End Function

    Public Function SendTranscriptWithMessage(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal SendTo As String, ByVal SendFrom As String, _
                                   ByVal Subject As String, _
                                   ByVal MessageData As String) As Boolean
        Try
            If ThisChattingVisitor Is Nothing Then Return False
            If Not Capabilities.Version18 Then Return False
            ' Always treated as email, so all three defaults apply and the SMS flag is fixed at
            ' "N". MessageData is sent as given.
            If SendTo.Length = 0 Then SendTo = ThisChattingVisitor.ContactEmail
            If SendFrom.Length = 0 Then SendFrom = MyConnectedUser.EmailAddressFrom
            If Subject.Length = 0 Then Subject = ThisChattingVisitor.TranscriptSubject
            Subject = Subject.Replace(vbTab, " ")
            Return SendMessage("@SENDTRANSCRIPT:" & ThisChattingVisitor.Site.SiteKey.ToString & vbTab & ThisChattingVisitor.ChatUID & vbTab & SendTo & vbTab & SendFrom & vbTab & Subject & vbTab & "N" & vbTab & MessageData)

        Catch ex As Exception
            SystemError("clsServer.SendTranscriptWithMessage", "")
            Return False
        End Try
    End Function


End Class
End Namespace
