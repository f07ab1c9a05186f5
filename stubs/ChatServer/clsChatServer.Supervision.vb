' Stand-in chat server (see clsChatServer.vb): the operator jobs of transfer, monitoring and supervision, super-admin.
' It keeps who monitors each chat and the transfer it waits for, the operators who listen to all
' chats, the lines operators send each other, and the server log, in memory; the chats' lines are
' those clsChatServer.AdminJobs.vb keeps. Supervisory rights are IsSupervisor's
' (clsChatServer.AdminJobs.vb), the others the rights flags (1 SuperAdmin, 3 CanOperatorChatStore,
' 9 CanTrain).
Imports System.Net
Imports System.Security

Partial Public Class clsChatServer

    ' A chat its operator hands on: offered to Targets once that operator has left it.
    Private Class clsTransfer
        Public Targets As List(Of clsOperatorConnection)
        Public Message As String = ""
        Public Confirm As Boolean                   'One operator named: the chat is confirmed to them
    End Class

    ' One line an operator sent another.
    Private Class clsOperatorLine
        Public ID As Integer
        Public FromUser As String = ""
        Public ToUser As String = ""
        Public Said As Date = Now.ToUniversalTime
        Public Text As String = ""
    End Class

    Private ReadOnly Monitors As New Dictionary(Of String, clsOperatorConnection)             'Who monitors each chat, by ChatUID
    Private ReadOnly Transfers As New Dictionary(Of String, clsTransfer)                      'Transfers waiting for their operator to leave, by ChatUID
    Private ReadOnly ListeningOperators As New HashSet(Of clsOperatorConnection)              'Set by @STARTLISTENING: get the lines of every chat
    Private ReadOnly LogReaders As New HashSet(Of clsOperatorConnection)                      'Super-admins who asked for the log: get each new line
    Private ReadOnly OperatorLines As New List(Of clsOperatorLine)
    Private ReadOnly ServerLog As New List(Of String)
    Private ReadOnly StartedAt As Date = Now
    Private DebugLogging As Boolean
    Private PublicDNS As String = ""
    Private UsersPeak As Integer
    Private SendingLog As Boolean                   'Lines logged while the log is being sent are kept, not sent again

    ''' <summary>Start-up data for a new login of these jobs.</summary>
    Private Sub SupervisionLoginData(Op As clsOperatorConnection)
        ' The operator list; the others hear of the new one.
        Op.Send("@CLIENTS:" & String.Join(Chr(27), Operators.Select(AddressOf ClientRecord)))
        SendClientEvent(Op)
        UsersPeak = Math.Max(UsersPeak, Operators.Count)
    End Sub

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function SupervisionMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Select Case CMD
            Case "@TRANSFER", "@TRANSFERDEPT", "@TRANSFERSKILLS", "@TRANSFERFROMBOT"
                If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then StartTransfer(Op, CMD, Args, Visitor)
            Case "@MONITOR"
                StartMonitor(Op, Visitor)
            Case "@STOPMONITOR"
                If Visitor IsNot Nothing AndAlso MonitorOf(Visitor) Is Op Then
                    Monitors.Remove(Visitor.ChatUID)
                    Op.Send("@MONITORSTOP:" & Visitor.Connection.ToString)
                    SendChatList()
                End If
            Case "@REQUESTMONITOR"
                ' Every other operator who may monitor is asked: operator, connection, site, department.
                If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then
                    For Each Other As clsOperatorConnection In Operators.Where(Function(o) o IsNot Op AndAlso o.User.HasRight(9))
                        Other.Send("@REQUESTMONITOR:" & String.Join(vbTab, {Op.User.DisplayName, Visitor.Connection.ToString, Visitor.Site.Name, Visitor.Department}))
                    Next
                End If
            Case "@AQUIRECHAT"
                ' The monitor takes the chat over: its operator is told and leaves it.
                If Visitor IsNot Nothing AndAlso MonitorOf(Visitor) Is Op AndAlso Visitor.ChatOperator IsNot Nothing Then
                    Visitor.ChatOperator.Send("@CHATAQUIRED:" & Visitor.Connection.ToString & ":" & Op.User.DisplayName)
                    Monitors.Remove(Visitor.ChatUID)
                    Visitor.ChatOperator = Op
                    ChatJoined(Visitor, Op)
                    Op.Send(ChatAcceptedMessage(Visitor))
                    SendChatList()
                    Visitor.Tell(Op.User.DisplayName & " has joined the chat.")
                    WriteLog(Op.User.DisplayName & " took over the chat of " & Visitor.Name)
                End If
            Case "@WHISPER"
                ' operator holding the chat, visitor's connection, whisper: tab-separated (servers from 1.8) or colons
                Dim Parts() As String = Args.Split(If(Args.Contains(vbTab), vbTab, ":").ToCharArray, 3)
                Visitor = If(Parts.Length = 3, VisitorFromConnection(LeadingNumber(Parts(1))), Nothing)
                If Visitor Is Nothing OrElse Visitor.ChatOperator Is Nothing Then Return True
                ' The monitor whispers to the chat's operator, the operator to the monitor.
                Dim ToOp As clsOperatorConnection = If(Op Is Visitor.ChatOperator, MonitorOf(Visitor), If(Op Is MonitorOf(Visitor), Visitor.ChatOperator, Nothing))
                If ToOp IsNot Nothing Then ToOp.Send("@WHISPER:" & Visitor.Connection.ToString & ":" & Op.User.DisplayName & vbLf & Parts(2))
            Case "@SENDTOCLIENT"
                SendToOperator(Op, Args)
            Case "@GETCLIENTCHAT"
                SendOperatorLines(Op, Args)
            Case "@SETSTATUS", "@KICKCLIENT"
                ' connection:status or connection:message for the operator
                Dim Other As clsOperatorConnection = Operators.FirstOrDefault(Function(o) o.Connection = LeadingNumber(Args))
                If Other Is Nothing OrElse Not Args.Contains(":") Then Return True
                If Not HasSupervisoryRightsOver(Op, Other) Then
                    Op.Send("@MESSAGEBOX:You have no rights over " & Other.User.DisplayName & ".")
                ElseIf CMD = "@SETSTATUS" Then
                    Other.Status = LeadingNumber(Args.Substring(Args.IndexOf(":") + 1))
                    Other.Send("@STATUS:" & Other.Status.ToString)
                    SendClientEvent(Other)
                    WriteLog(Op.User.DisplayName & " set the status of " & Other.User.DisplayName & " to " & Other.Status.ToString)
                Else
                    WriteLog(Op.User.DisplayName & " closed the session of " & Other.User.DisplayName)
                    Other.Send("@MESSAGEBOX:" & Args.Substring(Args.IndexOf(":") + 1))
                    Other.Close()
                End If
            Case "@STARTLISTENING"
                If Op.User.HasRight(9) OrElse IsSupervisor(Op.User) Then ListeningOperators.Add(Op) Else WriteLog("Listening refused to " & Op.User.DisplayName)
            Case "@STOPLISTENING"
                ListeningOperators.Remove(Op)
            Case "@SERVERSTATUS", "@GETLOG", "@CLEARLOG", "@ADDTOLOG", "@DEBUGON", "@DEBUGOFF", "@GETPUBLICIP", "@SETPUBLICDNS", "@GETGLOBAL", "@LOADSETTINGS",
                 "@LOADGEOIP", "@RESTARTGATEWAY", "@RESTARTBOT", "@RESTARTQUERY", "@CHATSENTIMENTSCORED", "@DBMAINTCOMPLETED", "@SITEDATABASECHANGED", "@SITEARCHIVINGCHANGED"
                SuperAdminCommand(Op, CMD, Args)
            Case Else
                Return False
        End Select
        Return True
    End Function

#Region "Transfer"

    ' @TRANSFER:visitor:operator connections (comma list):message, @TRANSFERDEPT:visitor:department:message,
    ' @TRANSFERSKILLS:visitor:skill ID, @TRANSFERFROMBOT:visitor. The chat waits for its operator to leave
    ' it (@LEAVE), then goes to the operators named, those of the department, those with the skill (in
    ' their SkillsList) or, from a bot, every other operator.
    Private Sub StartTransfer(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection)
        Dim Parts() As String = Args.Split(":".ToCharArray, 3).Concat({"", ""}).Take(3).ToArray
        Dim Named As String() = Parts(1).Split(","c)
        Dim Targets As List(Of clsOperatorConnection) = Operators.Where(Function(o) o IsNot Op AndAlso o.User.CanChat AndAlso
            (CMD = "@TRANSFERFROMBOT" OrElse (CMD = "@TRANSFER" AndAlso Named.Contains(o.Connection.ToString)) OrElse
             (CMD = "@TRANSFERDEPT" AndAlso o.User.Department.Equals(Parts(1), StringComparison.OrdinalIgnoreCase)) OrElse
             (CMD = "@TRANSFERSKILLS" AndAlso UserValue(o.User, "SkillsList").Split(","c).Contains(Parts(1))))).ToList
        If CMD = "@TRANSFERDEPT" Then Visitor.Department = Parts(1)
        If Targets.Count = 0 Then
            WriteLog("No operator to transfer the chat of " & Visitor.Name & " to: it goes back to the queue")
            Exit Sub
        End If
        Transfers(Visitor.ChatUID) = New clsTransfer With {.Targets = Targets, .Message = Parts(2), .Confirm = CMD = "@TRANSFER" AndAlso Named.Length = 1}
        Dim Names As String = String.Join(", ", Targets.Select(Function(o) o.User.DisplayName))
        Visitor.Tell(Op.User.DisplayName & " is transferring you to " & Names & ".")
        For Each Listener As clsOperatorConnection In ListeningOperators
            Listener.Send("@LISTENTRANSFER:" & Visitor.Connection.ToString & ":" & Visitor.ChatUID & ":" & Names)
        Next
        WriteLog(Op.User.DisplayName & " transfers the chat of " & Visitor.Name & " to " & Names)
    End Sub

    ''' <summary>A chat back in the queue with a transfer waiting goes to its targets only; False when none waits.</summary>
    Private Function OfferTransfer(Visitor As clsVisitorConnection) As Boolean
        Dim Transfer As clsTransfer = Nothing
        If Not Transfers.TryGetValue(Visitor.ChatUID, Transfer) Then Return False
        Transfers.Remove(Visitor.ChatUID)
        Dim Targets As List(Of clsOperatorConnection) = Transfer.Targets.Where(Function(o) Operators.Contains(o)).ToList
        If Targets.Count = 0 Then Return False
        For Each Target As clsOperatorConnection In Targets
            ' connection:site:message (clsServer.PostTransferRequest)
            Target.Send("@TRANSFER:" & Visitor.Connection.ToString & ":" & Visitor.Site.SiteKey & ":" & Transfer.Message)
            ' A transfer to one operator is theirs: their client takes the chat.
            If Transfer.Confirm Then Target.Send("@TRANSFERCONFIRMED:" & Visitor.Connection.ToString)
        Next
        Return True
    End Function

#End Region

#Region "Monitoring and supervision"

    ' @MONITOR:visitor: an operator with the CanTrain right watches a chat another operator holds
    ' that nobody monitors yet: @MONITORING, then the chat so far as @MONITOREDCHAT.
    Private Sub StartMonitor(Op As clsOperatorConnection, Visitor As clsVisitorConnection)
        Dim Refusal As String = ""
        If Not Op.User.HasRight(9) Then
            Refusal = "You may not monitor chats."
        ElseIf Visitor Is Nothing OrElse Visitor.ChatOperator Is Nothing OrElse Visitor.ChatOperator Is Op Then
            Refusal = "That chat has no other operator to monitor."
        ElseIf MonitorOf(Visitor) IsNot Nothing Then
            Refusal = MonitorOf(Visitor).User.DisplayName & " already monitors that chat."
        End If
        If Refusal.Length > 0 Then
            Op.Send("@MESSAGEBOX:" & Refusal)
            Exit Sub
        End If
        Monitors(Visitor.ChatUID) = Op
        Op.Send("@MONITORING:" & Visitor.Connection.ToString & ":" & Visitor.ChatOperator.User.DisplayName)
        Op.Send("@MONITOREDCHAT:" & Visitor.Connection.ToString & vbLf & ChatData(Visitor))
        SendChatList()
        WriteLog(Op.User.DisplayName & " monitors the chat of " & Visitor.Name)
    End Sub

    Private Function MonitorOf(Visitor As clsVisitorConnection) As clsOperatorConnection
        Dim Monitor As clsOperatorConnection = Nothing
        Monitors.TryGetValue(Visitor.ChatUID, Monitor)
        Return Monitor
    End Function

    ''' <summary>The name the chat list shows for the chat's monitor, or "".</summary>
    Private Function MonitorName(Visitor As clsVisitorConnection) As String
        Dim Monitor As clsOperatorConnection = MonitorOf(Visitor)
        Return If(Monitor Is Nothing, "", Monitor.User.DisplayName)
    End Function

    ''' <summary>A line said in a chat (Op Nothing: by the visitor) goes to its monitor and the listeners.</summary>
    Private Sub ChatLineSaid(Visitor As clsVisitorConnection, Op As clsOperatorConnection, Line As String)
        Dim Name As String = If(Op Is Nothing, "", Op.User.DisplayName)
        Dim Monitor As clsOperatorConnection = MonitorOf(Visitor)
        ' connection:speaker TAB line
        If Monitor IsNot Nothing Then Monitor.Send(If(Op Is Nothing, "@MONITORV:", "@MONITORC:") & Visitor.Connection.ToString & ":" & If(Op Is Nothing, Visitor.Name, Name) & vbTab & Line)
        ' connection:ChatUID TAB line
        For Each Listener As clsOperatorConnection In ListeningOperators.Where(Function(o) o IsNot Visitor.ChatOperator AndAlso o IsNot Monitor)
            Listener.Send(If(Op Is Nothing, "@LISTENV:", "@LISTENC:") & Visitor.Connection.ToString & ":" & Visitor.ChatUID & vbTab & Line)
        Next
    End Sub

    ' The chat so far in the form of clsChat.ChatData: a header (site:IP:user name, visitor, operators,
    ' start), Esc, its lines one a CR, then the empty surveys and wrap-up.
    Private Function ChatData(Visitor As clsVisitorConnection) As String
        Dim Chat As clsServerChat = ChatOf(Visitor)
        If Chat Is Nothing Then Return ""
        Return String.Join(vbTab, {Chat.Site.SiteKey & ":" & Chat.IP & ":" & Chat.UserName, Chat.VisitorName, String.Join(",", Chat.Operators.Select(Function(u) u.DisplayName)),
            Chat.Requested.ToString("yyyy-MM-dd HH:mm:ss"), "", ""}) & Chr(27) & String.Join(vbCr, Chat.Lines) & Chr(27) & Chr(27) & Chr(27)
    End Function

    ' @SENDTOCLIENT:operator connection, then a tab (servers from 1.8) or a colon, then the line:
    ' the other operator gets it as @FROMCLIENT; it is kept when either of them has CanOperatorChatStore.
    Private Sub SendToOperator(Op As clsOperatorConnection, Args As String)
        Dim Other As clsOperatorConnection = Operators.FirstOrDefault(Function(o) o.Connection = LeadingNumber(Args))
        Dim Separator As Integer = Args.IndexOfAny({CChar(vbTab), ":"c})
        If Separator < 0 Then Exit Sub
        Dim Line As String = Args.Substring(Separator + 1)
        If Other Is Nothing Then
            Op.Send("@MESSAGEBOX:That operator is no longer connected.")
            Exit Sub
        End If
        Other.Send("@FROMCLIENT:" & Op.Connection.ToString & vbLf & Line)
        If Op.User.HasRight(3) Or Other.User.HasRight(3) Then
            OperatorLines.Add(New clsOperatorLine With {.ID = OperatorLines.Count + 1, .FromUser = Op.User.UserName, .ToUser = Other.User.UserName, .Text = Line})
        End If
    End Sub

    ' @GETCLIENTCHAT:user name TAB lowest line ID held (0: none) TAB search text: the 20 lines before
    ' it between the two operators (with the search text, when there is one), oldest first, as
    ' @CLIENTCHAT:user name LF one "ID TAB date (UTC) TAB text TAB Y when the asker said it" a line.
    ' None left: an empty list.
    Private Sub SendOperatorLines(Op As clsOperatorConnection, Args As String)
        Dim Parts() As String = (Args & vbTab & vbTab).Split(CChar(vbTab))
        Dim Before As Integer = LeadingNumber(Parts(1))
        Dim Pair As String() = {Op.User.UserName.ToLowerInvariant, Parts(0).ToLowerInvariant}
        Dim Found As List(Of clsOperatorLine) = OperatorLines.Where(Function(l) Pair.Contains(l.FromUser.ToLowerInvariant) AndAlso Pair.Contains(l.ToUser.ToLowerInvariant) AndAlso
            l.FromUser.ToLowerInvariant <> l.ToUser.ToLowerInvariant AndAlso (Before = 0 OrElse l.ID < Before) AndAlso
            l.Text.IndexOf(Parts(2), StringComparison.OrdinalIgnoreCase) >= 0).ToList
        Dim Lines As IEnumerable(Of String) = Found.Skip(Math.Max(0, Found.Count - 20)).Select(Function(l) l.ID.ToString & vbTab & l.Said.ToString("yyyy-MM-dd HH:mm:ss") & vbTab &
            l.Text.Replace(vbTab, "%TAB%").Replace(vbCr, "%CR%").Replace(vbLf, "%LF%") & vbTab & If(l.FromUser.Equals(Op.User.UserName, StringComparison.OrdinalIgnoreCase), "Y", "N"))
        Op.Send("@CLIENTCHAT:" & Parts(0) & vbLf & String.Join(vbLf, Lines))
    End Sub

    ' Admins and supervisors have rights over every other operator.
    Private Function HasSupervisoryRightsOver(Op As clsOperatorConnection, Other As clsOperatorConnection) As Boolean
        Return Other IsNot Op AndAlso IsSupervisor(Op.User)
    End Function

#End Region

#Region "Operator list"

    ' An operator in the tab-separated form of @CLIENTS and @CLIENTEVENT (dctConnectedUsers.UpdateClient).
    Private Function ClientRecord(Op As clsOperatorConnection) As String
        Return String.Join(vbTab, {Op.Connection.ToString, "", Op.User.DisplayName, Op.User.Department, Op.Status.ToString, "", Op.User.UserName,
            Visitors.LongCount(Function(v) v.ChatOperator Is Op).ToString, UserValue(Op.User, "MaxChats"), Op.User.Rights, "", GroupName(Op.User),
            Op.StatusDescription.Replace(vbTab, " "), "", "", YN(IsSupervisor(Op.User)), YN(IsAdmin(Op.User)), UserValue(Op.User, "Email"), "N"})
    End Function

    ''' <summary>Every other operator hears of a new or changed operator.</summary>
    Private Sub SendClientEvent(Op As clsOperatorConnection)
        For Each Other As clsOperatorConnection In Operators.Where(Function(o) o IsNot Op)
            Other.Send("@CLIENTEVENT:" & ClientRecord(Op))
        Next
    End Sub

    ''' <summary>An operator has gone: the others hear of it, and what they monitored or listened to ends.</summary>
    Private Sub SupervisionOperatorLeft(Op As clsOperatorConnection)
        For Each Other As clsOperatorConnection In Operators
            Other.Send("@CLIENTREMOVE:" & Op.Connection.ToString)
        Next
        For Each ChatUID As String In Monitors.Where(Function(m) m.Value Is Op).Select(Function(m) m.Key).ToList
            Monitors.Remove(ChatUID)
        Next
        ListeningOperators.Remove(Op)
        LogReaders.Remove(Op)
    End Sub

    ' The name of the user's group (clsChatServer.AdminJobs.vb's user groups), as @NAMEDUSER gives it.
    Private Function GroupName(User As clsServerUser) As String
        Dim Group As Dictionary(Of String, String) = UserGroups.FirstOrDefault(Function(g) g("GroupID") = UserValue(User, "GroupID"))
        Return If(Group Is Nothing, "", Value(Group, "UserGroupName"))
    End Function

#End Region

#Region "Super-admin"

    ' The commands only a super-admin (rights flag 1) may give.
    Private Sub SuperAdminCommand(Op As clsOperatorConnection, CMD As String, Args As String)
        If Not Op.User.HasRight(RightSuperAdmin) Then
            WriteLog("Refused to " & Op.User.DisplayName & " (not a super-admin): " & CMD)
            Op.Send("@MESSAGEBOX:Only a super-admin may do that.")
            Exit Sub
        End If
        Select Case CMD
            Case "@SERVERSTATUS" : Op.Send("@SERVERSTATUS:" & StatusXML())
            Case "@GETLOG"
                ' The log so far (HTML-encoded lines), then each new line as @LOG.
                LogReaders.Add(Op)
                Op.Send("@FIRSTLOG:" & String.Join("<br>", ServerLog.Select(AddressOf WebUtility.HtmlEncode)))
            Case "@CLEARLOG"
                ServerLog.Clear()
                WriteLog(Op.User.DisplayName & " cleared the log")
            Case "@ADDTOLOG" : WriteLog(Op.User.DisplayName & ": " & Args)
            Case "@DEBUGON", "@DEBUGOFF"
                DebugLogging = CMD = "@DEBUGON"
                WriteLog(Op.User.DisplayName & " turned debug logging " & If(DebugLogging, "on", "off"))
            Case "@SETPUBLICDNS"
                PublicDNS = Args
                WriteLog(Op.User.DisplayName & " set the public DNS name to " & Args)
            Case "@GETPUBLICIP" : Op.Send("@PUBLICIP:" & If(PublicDNS.Length > 0, PublicDNS, Settings.Address))
            Case "@GETGLOBAL"
                ' The server-wide settings, one "name=value" a line.
                Op.Send("@GETGLOBAL" & vbLf & String.Join(vbLf, {"address=" & Settings.Address, "tcpport=" & TcpPort.ToString, "websocketport=" & WebSocketPort.ToString,
                    "visitorport=" & VisitorPort.ToString, "capabilities=" & Settings.Capabilities, "publicdns=" & PublicDNS, "debuglogging=" & DebugLogging.ToString}))
            Case "@LOADSETTINGS"
                ' The operators fetch every site's details again.
                WriteLog(Op.User.DisplayName & " reloaded the settings")
                For Each Other As clsOperatorConnection In Operators
                    Other.Send("@RELOAD")
                Next
            Case Else
                ' The GeoIP database, the gateway, bot and query services and the site databases
                ' are no part of this stand-in.
                WriteLog(Op.User.DisplayName & " asked for " & CMD & " " & Args & ": not available on this stand-in")
        End Select
    End Sub

    ''' <summary>Keeps a line of the log and sends it to the super-admins reading it.</summary>
    Private Sub LogAdded(Line As String)
        SyncLock Lock
            ServerLog.Add(Line)
            If ServerLog.Count > 1000 Then ServerLog.RemoveAt(0)
            If SendingLog Then Exit Sub
            SendingLog = True
            Try
                For Each Reader As clsOperatorConnection In LogReaders.ToList
                    Reader.Send("@LOG:" & WebUtility.HtmlEncode(Line))
                Next
            Finally
                SendingLog = False
            End Try
        End SyncLock
    End Sub

    ' The server's state in the XML of @SERVERSTATUS, its tags in the order clsServerStatus reads them.
    Private Function StatusXML() As String
        Dim X As New Text.StringBuilder
        Dim Tag = Sub(Name As String, Value As Object) X.Append("<" & Name & ">" & SecurityElement.Escape(Value.ToString) & "</" & Name & ">")
        Tag("Application", "ChatServer stand-in")
        Tag("Build", "1")
        Tag("Started", StartedAt.ToString("yyyy-MM-dd HH:mm:ss"))
        Tag("Client", Settings.Address & ":" & TcpPort.ToString)
        Tag("Chat", Settings.Address & ":" & VisitorPort.ToString)
        Tag("CurrentVisitors", Visitors.Count)
        Tag("PageViews", Visitors.Sum(Function(v) v.Pages.Count))
        Tag("Users", Operators.Count)
        Tag("UsersOnline", Operators.LongCount(Function(o) o.Status = 0))
        Tag("UsersPeak", UsersPeak)
        Tag("DebugMode", If(DebugLogging, "Y", "N"))
        For Each Service As String In {"ServiceGateway", "ServiceQuery", "ServiceBot", "ServiceOffline"}
            Tag(Service, "Not installed")
        Next
        X.Append("<Sites>")
        For Each Site As clsServerSite In Settings.Sites
            X.Append("<Site>")
            Tag("SiteKey", Site.SiteKey)
            Tag("Domain", Site.Domain)
            Tag("Name", Site.Name)
            Tag("CurrentVisitors", Visitors.LongCount(Function(v) v.Site Is Site))
            Tag("PageViews", Visitors.Where(Function(v) v.Site Is Site).Sum(Function(v) v.Pages.Count))
            Tag("Chats", Visitors.LongCount(Function(v) v.Site Is Site AndAlso v.ChatUID.Length > 0))
            Tag("Users", Operators.Count)
            Tag("UsersOnline", Operators.LongCount(Function(o) o.Status = 0))
            X.Append("</Site>")
        Next
        X.Append("</Sites>")
        Return X.ToString
    End Function

#End Region

End Class
