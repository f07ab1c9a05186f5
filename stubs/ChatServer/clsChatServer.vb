' Stand-in for the chat server that 010_SyveLor's clsServer connects to (that server can't be had).
' It keeps the users and sites of its settings file, and the visitors and chats of this run, in
' memory; checks each operator login; routes every line between a visitor and the operator talking
' to them; and sends the messages that clsServer.HandleMessage reads, in the
' framing and login exchange that 010's clsSocket.vb documents. Commands it does not serve are
' logged and left unanswered.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class clsChatServer

    Public ReadOnly Settings As clsSettings
    Public ReadOnly Operators As New List(Of clsOperatorConnection)   'Logged-in operators
    Public ReadOnly Visitors As New List(Of clsVisitorConnection)     'Visitors who named site and themselves
    Public TcpPort As Integer                       'The ports in use once started (a setting of 0 takes a free one)
    Public WebSocketPort As Integer
    Public VisitorPort As Integer
    Public Quiet As Boolean                         'No log lines on the console

    ' Every change of the lists above, and every message it causes, happens under this lock.
    Private ReadOnly Lock As New Object
    Private ReadOnly Listeners As New List(Of TcpListener)
    Private LastConnection As Integer

    Public Sub New(Settings As clsSettings)
        Me.Settings = Settings
    End Sub

#Region "Start and stop"

    Public Sub Start()
        TcpPort = Listen(Settings.TcpPort, Sub(c) RunThread(AddressOf New clsOperatorConnection(Me, c, False).Run))
        WebSocketPort = Listen(Settings.WebSocketPort, Sub(c) RunThread(AddressOf New clsOperatorConnection(Me, c, True).Run))
        VisitorPort = Listen(Settings.VisitorPort, Sub(c) RunThread(AddressOf New clsVisitorConnection(Me, c).Run))
        If Settings.WebPort >= 0 Then WebPort = Listen(Settings.WebPort, Sub(c) RunThread(Sub() WebRequest(c)))
    End Sub

    ' Listens on the settings' address and hands each new connection on; returns the port.
    Private Function Listen(Port As Integer, Accepted As Action(Of TcpClient)) As Integer
        Dim Listener As New TcpListener(IPAddress.Parse(Settings.Address), Port)
        Listener.Start()
        Listeners.Add(Listener)
        RunThread(Sub()
                      Try
                          Do
                              Accepted(Listener.AcceptTcpClient)
                          Loop
                      Catch
                          ' The listener was stopped.
                      End Try
                  End Sub)
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Shared Sub RunThread(Work As ThreadStart)
        Dim Worker As New Thread(Work) With {.IsBackground = True}
        Worker.Start()
    End Sub

    ''' <summary>Tells every operator the server is closing (@SERVERCLOSING) and closes every connection.</summary>
    Public Sub [Stop]()
        SyncLock Lock
            For Each Listener As TcpListener In Listeners
                Listener.Stop()
            Next
            For Each Op As clsOperatorConnection In Operators.Concat(Services).ToList
                Op.Send("@SERVERCLOSING")
                Op.Close()
            Next
            For Each Visitor As clsVisitorConnection In Visitors.ToList
                Visitor.Tell("The server is closing.")
                Visitor.Close()
            Next
        End SyncLock
    End Sub

    Public Sub WriteLog(Text As String)
        If Not Quiet Then Console.WriteLine(Now.ToString("HH:mm:ss") & " " & Text)
        LogAdded(Now.ToString("HH:mm:ss") & " " & Text)
    End Sub

#End Region

#Region "Operators"

    ''' <summary>Handles one message from an operator's connection.</summary>
    Public Sub OperatorMessage(Op As clsOperatorConnection, Message As String)
        SyncLock Lock
            Dim Colon As Integer = Message.IndexOf(":"c)
            Dim CMD As String = If(Colon < 0, Message, Message.Substring(0, Colon)).ToUpperInvariant
            Dim Args As String = If(Colon < 0, "", Message.Substring(Colon + 1))
            If CMD = "@LOGIN" Then
                Login(Op, Args)
                Exit Sub
            End If
            If CMD = "@OPENIDCOMPLETE" AndAlso Op.User Is Nothing Then
                OpenIdComplete(Op, Args)
                Exit Sub
            End If
            If Op.User Is Nothing Then
                WriteLog("Ignored before login: " & CMD)
                Exit Sub
            End If
            Dim Visitor As clsVisitorConnection = VisitorFromConnection(LeadingNumber(Args))
            Select Case CMD
                Case "@GETSD"
                    Dim Site As clsServerSite = Settings.Sites.FirstOrDefault(Function(s) s.SiteKey = Args)
                    If Site IsNot Nothing Then Op.Send("@SD:" & SiteRecord(Site))
                Case "@GETSDXML"
                    ' Servers with Version19 send the site detail as XML (dctSites.UpdateFromXML reads the tags in this order).
                    Dim Site As clsServerSite = Settings.Sites.FirstOrDefault(Function(s) s.SiteKey = Args)
                    If Site IsNot Nothing Then Op.Send("@SDXML:<Site><SiteKey>" & Site.SiteKey & "</SiteKey><Name>" & System.Security.SecurityElement.Escape(Site.Name) & "</Name><Domain>" & System.Security.SecurityElement.Escape(Site.Domain) & "</Domain>" & VisitDataSiteXML(Site) & "</Site>")
                Case "@GET"
                    Op.Send("@CV:" & String.Join(Chr(27), Visitors.Select(AddressOf VisitorRecord)))
                    Op.Send("@CHATTING:" & ChatList())
                Case "@STARTEVENTS" : Op.VisitorEvents = True
                Case "@STOPEVENTS" : Op.VisitorEvents = False
                Case "@STARTCHATEVENTS"
                    Op.ChatEvents = True
                    ' The chat list first, as a chat asked for since @GET is in no list the
                    ' client holds; then the chats already waiting are offered at once.
                    Op.Send("@CHATTING:" & ChatList())
                    If Op.User.CanChat Then
                        For Each Waiting As clsVisitorConnection In Visitors.Where(Function(v) v.ChatUID.Length > 0 AndAlso v.ChatOperator Is Nothing)
                            Op.Send(ChatRequestMessage(Waiting))
                        Next
                    End If
                Case "@GETVISIT"
                    ' site:ip:username:visit number
                    Dim Key() As String = Args.Split(":"c)
                    Visitor = Visitors.FirstOrDefault(Function(v) Key.Length > 2 AndAlso v.GridKey = Key(0) & ":" & Key(1) & ":" & Key(2))
                    If Visitor IsNot Nothing Then Op.Send("@VISITDETAIL:" & Visitor.GridKey & vbLf & VisitDetail(Visitor))
                Case "@CHAT"
                    If Visitor IsNot Nothing AndAlso Visitor.ChatUID.Length > 0 Then AcceptChat(Op, Visitor)
                Case "@SENDTO"
                    ' connection, then a tab (servers from 1.8) or a colon, then the line
                    If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then
                        Dim Line As String = Args.Substring(Visitor.Connection.ToString.Length + 1)
                        Visitor.Tell(Op.User.DisplayName & ": " & ForVisitor(Op, Visitor, Line))
                        ChatLine(Visitor, Op, Line)
                        WriteLog(Op.User.DisplayName & " to " & Visitor.Name & ": " & Line)
                        ChatLineSaid(Visitor, Op, Line)
                    End If
                Case "@1", "@0"
                    If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then Visitor.Tell("(" & Op.User.DisplayName & If(CMD = "@1", " is typing...)", " stopped typing.)"))
                    If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then TypingToMonitor(Visitor, "@MC" & CMD.Substring(1) & ":")
                Case "@CLOSECHAT"
                    If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then EndChat(Visitor, Op.User.DisplayName & " has closed the chat.")
                Case "@LEAVE"
                    If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then RequeueChat(Visitor)
                Case "@STATUS"
                    ' status, then a tab and the description when there is one
                    Op.Status = LeadingNumber(Args)
                    Op.StatusDescription = If(Args.Contains(vbTab), Args.Substring(Args.IndexOf(vbTab) + 1), "")
                    WriteLog(Op.User.DisplayName & " status: " & Op.Status.ToString & " " & Op.StatusDescription)
                    SendClientEvent(Op)
                Case Else
                    ' The other pieces of this class serve the remaining operator jobs.
                    If Not (SupervisionMessage(Op, CMD, Args, Visitor) OrElse ResponseJobsMessage(Op, CMD, Args, Visitor) OrElse AdminJobsMessage(Op, CMD, Args, Visitor) OrElse
                        VisitorActionsMessage(Op, CMD, Args, Visitor) OrElse LoginKindsMessage(Op, CMD, Args, Visitor) OrElse OutsideServicesMessage(Op, CMD, Args, Visitor) OrElse VisitDataMessage(Op, CMD, Args, Visitor)) Then WriteLog("Not served: " & CMD)
            End Select
        End SyncLock
    End Sub

    ' @LOGIN:{authentication string} LF name=value lines (clsSocket.SendLogin)
    Private Sub Login(Op As clsOperatorConnection, Args As String)
        Dim Lines() As String = Args.Split(ChrW(10))
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Line As String In Lines.Skip(1)
            Dim EqualsSign As Integer = Line.IndexOf("="c)
            If EqualsSign > 0 Then Values(Line.Substring(0, EqualsSign)) = Line.Substring(EqualsSign + 1).TrimEnd(ChrW(13))
        Next
        Dim User As clsServerUser = Settings.Users.FirstOrDefault(Function(u) Values.ContainsKey("user") AndAlso u.UserName.Equals(Values("user"), StringComparison.OrdinalIgnoreCase))
        Dim Refusal As String = ""
        Dim Kind As String = If(Values.ContainsKey("kind"), Values("kind"), "")
        If Not {"operator", "servicemanager", "service", "localservice"}.Contains(Kind) Then
            Refusal = "This server does not take logins of the kind """ & Kind & """."
        ElseIf Lines(0).TrimEnd(ChrW(13)) <> Settings.Authentication Then
            Refusal = "The authentication string is not valid."
        ElseIf Kind.EndsWith("service") Then
            ' A service or local service logs in with no user name or password (clsChatServer.LoginKinds.vb).
            ServiceLogin(Op, Values)
            Exit Sub
        ElseIf OpenIdSignIn(Op, User, Values) Then
            ' The user signs in on the OpenId page instead of with a password (clsChatServer.LoginKinds.vb).
            Exit Sub
        ElseIf User Is Nothing OrElse Not Values.ContainsKey("password") OrElse Values("password") <> User.Password Then
            Refusal = "The user name or password is not valid."
        End If
        If Refusal.Length > 0 Then
            WriteLog("Login refused: " & Refusal)
            Op.Send("@LOGINFAILED:" & Refusal)
            ' A refused login is not kept: the server closes the connection.
            Op.Close()
            Exit Sub
        End If
        LoginAccepted(Op, User, Values)
    End Sub

    ' Gives an accepted login its connection number, the login reply and the start-up data. A
    ' service's connection (clsChatServer.LoginKinds.vb) is kept apart from the operators and gets
    ' no operator's start-up data.
    Private Sub LoginAccepted(Op As clsOperatorConnection, User As clsServerUser, Values As Dictionary(Of String, String))
        LastConnection += 1
        Op.Connection = LastConnection
        Op.User = User
        Op.Status = If(Values.ContainsKey("status"), LeadingNumber(Values("status")), 0)
        If Not Services.Contains(Op) Then Operators.Add(Op)
        WriteLog(User.DisplayName & " logged in on connection " & Op.Connection.ToString)
        Op.Send("@LOGINOK" & vbLf & "connection=" & Op.Connection.ToString & vbLf & "build=1" & vbLf & "capabilities=" & Settings.Capabilities &
            If(WebPort > 0, vbLf & "webchartsurl=" & WebAddress(), ""))
        Op.Send("@RIGHTS:" & User.Rights)
        Op.Send("@STATUS:" & Op.Status.ToString)
        Op.Send("@SITES:" & String.Join(";", Settings.Sites.Select(Function(s) s.SiteKey)) & ";")
        If Services.Contains(Op) Then Exit Sub
        SupervisionLoginData(Op) : ResponseJobsLoginData(Op) : AdminJobsLoginData(Op) : OutsideServicesLoginData(Op)
    End Sub

    ''' <summary>An operator's connection has closed: their chats go back to the queue.</summary>
    Public Sub OperatorLeft(Op As clsOperatorConnection)
        SyncLock Lock
            If ServiceLeft(Op) Then Exit Sub
            If Not Operators.Remove(Op) Then Exit Sub
            WriteLog(Op.User.DisplayName & " left (connection " & Op.Connection.ToString & ")")
            SupervisionOperatorLeft(Op)
            For Each Visitor As clsVisitorConnection In Visitors.Where(Function(v) v.ChatOperator Is Op).ToList
                RequeueChat(Visitor)
            Next
        End SyncLock
    End Sub

    ' The operator takes a waiting chat: they get @CHATACCEPTED, every chat-event operator the
    ' new chat list, and the visitor a notice. A chat another operator took is refused.
    Private Sub AcceptChat(Op As clsOperatorConnection, Visitor As clsVisitorConnection)
        If Visitor.ChatOperator IsNot Nothing AndAlso Visitor.ChatOperator IsNot Op Then
            Op.Send("@MESSAGEBOX:" & Visitor.ChatOperator.User.DisplayName & " has already started talking to " & Visitor.Name)
            Exit Sub
        End If
        Visitor.ChatOperator = Op
        ChatJoined(Visitor, Op)
        Op.Send(ChatAcceptedMessage(Visitor))
        SendWrapUpSettings(Op, Visitor)
        ' The line that opened a softly closed chat again (VisitorLine) goes to the operator who takes it.
        If Visitor.ReopeningLine.Length > 0 Then Op.Send("@MESSAGE:" & Visitor.Connection.ToString & vbLf & Visitor.ReopeningLine & VisitorLineTranslation(Visitor, Visitor.ReopeningLine))
        Visitor.ReopeningLine = ""
        SendChatList()
        SendVisitorEvent(Visitor)
        Visitor.Tell(Op.User.DisplayName & " has joined the chat.")
        WriteLog(Op.User.DisplayName & " accepted the chat of " & Visitor.Name)
    End Sub

    ' The chat's operator has gone: the chat waits in the queue again and is offered anew.
    Private Sub RequeueChat(Visitor As clsVisitorConnection)
        Visitor.Tell(Visitor.ChatOperator.User.DisplayName & " has left the chat. Please wait for another operator.")
        Visitor.ChatOperator = Nothing
        SendChatList()
        ' A chat being transferred goes to the transfer's operators only (clsChatServer.Supervision.vb).
        If Not OfferTransfer(Visitor) Then SendToChatOperators(ChatRequestMessage(Visitor), True)
    End Sub

#End Region

#Region "Visitors"

    Public Sub VisitorArrived(Visitor As clsVisitorConnection)
        SyncLock Lock
            LastConnection += 1
            Visitor.Connection = LastConnection
            Visitor.UserName = "v" & Visitor.Connection.ToString
            Visitors.Add(Visitor)
            AllVisits.Add(Visitor)
            WriteLog(Visitor.Name & " arrived on " & Visitor.Site.Domain & " (connection " & Visitor.Connection.ToString & ")")
            VisitorPage(Visitor, "/")
        End SyncLock
    End Sub

    ''' <summary>A page view: every operator with visitor events gets @EV.</summary>
    Public Sub VisitorPage(Visitor As clsVisitorConnection, Page As String)
        SyncLock Lock
            Visitor.Pages.Add(New KeyValuePair(Of Date, String)(Now, Page.Replace(vbTab, " ")))
            SendVisitorEvent(Visitor)
            If Visitor.Pages.Count > 1 Then Visitor.Tell("You are on page " & Page)
        End SyncLock
    End Sub

    ''' <summary>The visitor asks to chat: the chat joins the queue and is offered to the operators.</summary>
    Public Sub VisitorAsksChat(Visitor As clsVisitorConnection, Department As String)
        SyncLock Lock
            If Visitor.ChatUID.Length > 0 Then
                Visitor.Tell("You are already in a chat.")
                Exit Sub
            End If
            Visitor.ChatUID = Guid.NewGuid.ToString("N")
            Visitor.Department = Department.Replace(":", " ")
            Visitor.LastVisitorLine = Now
            ChatOpened(Visitor)
            SendChatList()
            SendToChatOperators(ChatRequestMessage(Visitor), True)
            SendPreChatSurvey(Visitor)
            SendVisitorEvent(Visitor)
            Visitor.Tell("Please wait for an operator.")
            WriteLog(Visitor.Name & " asks to chat")
        End SyncLock
    End Sub

    ''' <summary>A line the visitor says in a chat goes to its operator as @MESSAGE.</summary>
    Public Sub VisitorLine(Visitor As clsVisitorConnection, Line As String)
        SyncLock Lock
            If Visitor.ChatUID.Length = 0 AndAlso ReopenedByVisitor(Visitor) Then
                ' The line that opened the chat again is kept with it for the operator who takes it.
                Visitor.ReopeningLine = Line
                ChatLine(Visitor, Nothing, Line)
            ElseIf Visitor.ChatUID.Length = 0 Then
                Visitor.Tell("(Type /chat to ask for a chat.)")
            ElseIf Visitor.ChatOperator Is Nothing Then
                Visitor.Tell("(No operator has joined yet. Please wait.)")
            Else
                Visitor.LastVisitorLine = Now
                If Visitor.IsTyping Then Visitor.ChatOperator.Send("@0:" & Visitor.Connection.ToString)
                If Visitor.IsTyping Then TypingToMonitor(Visitor, "@M0:")
                Visitor.IsTyping = False
                Visitor.ChatOperator.Send("@MESSAGE:" & Visitor.Connection.ToString & vbLf & Line & VisitorLineTranslation(Visitor, Line))
                ChatLine(Visitor, Nothing, Line)
                WriteLog(Visitor.Name & " to " & Visitor.ChatOperator.User.DisplayName & ": " & Line)
                ChatLineSaid(Visitor, Nothing, Line)
            End If
        End SyncLock
    End Sub

    Public Sub VisitorTyping(Visitor As clsVisitorConnection)
        SyncLock Lock
            If Visitor.ChatOperator Is Nothing Then Exit Sub
            Visitor.IsTyping = True
            Visitor.ChatOperator.Send("@1:" & Visitor.Connection.ToString)
            TypingToMonitor(Visitor, "@M1:")
        End SyncLock
    End Sub

    ''' <summary>The visitor has gone: their chat ends and the operators get @ER.</summary>
    Public Sub VisitorLeft(Visitor As clsVisitorConnection)
        SyncLock Lock
            If Not Visitors.Remove(Visitor) Then Exit Sub
            If Visitor.ChatUID.Length > 0 Then
                If Visitor.ChatOperator IsNot Nothing Then Visitor.ChatOperator.Send("@MESSAGE:" & Visitor.Connection.ToString & vbLf & "Visitor has left the conversation.")
                If Visitor.ChatOperator Is Nothing Then ChatMissed(Visitor)
                EndChat(Visitor, "")
            End If
            For Each Op As clsOperatorConnection In Operators.Where(Function(o) o.VisitorEvents)
                Op.Send("@ER:" & Visitor.GridKey)
            Next
            WriteLog(Visitor.Name & " left")
        End SyncLock
    End Sub

    ' Ends the visitor's chat: the visitor gets Notice, every chat-event operator @CEND.
    Private Sub EndChat(Visitor As clsVisitorConnection, Notice As String)
        ChatClosed(Visitor)
        Dim ChatUID As String = Visitor.ChatUID
        Visitor.ChatUID = ""
        Visitor.ChatOperator = Nothing
        Visitor.IsTyping = False
        If Notice.Length > 0 Then Visitor.Tell(Notice)
        If Visitors.Contains(Visitor) Then SendVisitorEvent(Visitor)
        SendToChatOperators("@CEND:" & ChatUID, False)
        WriteLog("The chat of " & Visitor.Name & " ended")
    End Sub

#End Region

#Region "Messages"

    Private Sub SendVisitorEvent(Visitor As clsVisitorConnection)
        For Each Op As clsOperatorConnection In Operators.Where(Function(o) o.VisitorEvents)
            Op.Send("@EV:" & VisitorRecord(Visitor))
        Next
    End Sub

    Private Sub SendChatList()
        SendToChatOperators("@CHATTING:" & ChatList(), False)
    End Sub

    Private Sub SendToChatOperators(Message As String, ChattersOnly As Boolean)
        For Each Op As clsOperatorConnection In Operators.Where(Function(o) o.ChatEvents AndAlso (o.User.CanChat Or Not ChattersOnly))
            Op.Send(Message)
        Next
    End Sub

    ' @CHAT: connection:domain:visitor name:department (clsServer.StartNewChat)
    Private Shared Function ChatRequestMessage(Visitor As clsVisitorConnection) As String
        Return "@CHAT:" & Visitor.Connection.ToString & ":" & Visitor.Site.Domain & ":" & Visitor.Name & ":" & Visitor.Department
    End Function

    ' The chats, one a line separated by Esc, in the tab-separated form of @CHATTING
    ' (ChattingVisitors.UpdateChatter, new format).
    Private Function ChatList() As String
        Dim Waiting As Integer = 0
        Dim Lines As New List(Of String)
        For Each Visitor As clsVisitorConnection In Visitors.Where(Function(v) v.ChatUID.Length > 0)
            If Visitor.ChatOperator Is Nothing Then Waiting += 1
            Lines.Add(String.Join(vbTab, {Visitor.Connection.ToString, Visitor.IP, Visitor.Name, Visitor.Site.Domain,
                CInt(Now.Subtract(Visitor.LastVisitorLine).TotalSeconds).ToString,
                If(Visitor.ChatOperator Is Nothing, Waiting, 0).ToString,
                If(Visitor.ChatOperator Is Nothing, 0, Visitor.ChatOperator.Connection).ToString,
                Visitor.Department, ChatLanguage(Visitor), TranslatingYN(Visitor), Visitor.ChatUID, MonitorName(Visitor), "", Visitor.UserName, "0", "", ""}))
        Next
        Return String.Join(Chr(27), Lines)
    End Function

    ' A site in the tab-separated form of @SD (dctSites.Update): key, name, domain, then the
    ' settings this stand-in has none of, empty or off.
    Private Shared Function SiteRecord(Site As clsServerSite) As String
        Dim Fields(29) As String
        For i As Integer = 0 To Fields.Length - 1
            Fields(i) = ""
        Next
        Fields(0) = Site.SiteKey
        Fields(1) = Site.Name
        Fields(2) = Site.Domain
        Fields(3) = "0"
        Fields(5) = "N"
        Fields(7) = "0"
        ' Ticketing is on, mail from the site's own domain (clsServer.SendTicket needs the address).
        Fields(21) = "Y"
        Fields(23) = "tickets@" & Site.Domain
        VisitDataSiteRecord(Site, Fields)
        Return String.Join(vbTab, Fields)
    End Function

    ' A visitor in the tab-separated form of @EV and @CV (dctSites.UpdateCurrentVisitor).
    Private Shared Function VisitorRecord(Visitor As clsVisitorConnection) As String
        Dim LastPage As KeyValuePair(Of Date, String) = Visitor.Pages.Last
        ' Flags by position: 4 chatting, 5 prospect; the others are off.
        Dim Flags As String = "NNN" & If(Visitor.ChatUID.Length > 0, "Y", "N") & If(Visitor.ProspectTypes <> 0, "Y", "N") & "NNNNNNNNNN"
        ' 10 invited (clsChatServer.VisitorActions.vb)
        If Visitor.Invited Then Mid(Flags, 10, 1) = "Y"
        Return String.Join(vbTab, {Visitor.GridKey, Visitor.Connection.ToString, "1", "0", Visitor.Pages.Count.ToString, "200",
            Visitor.IP, "", Visitor.UserName, LastPage.Value, "", LastPage.Key.ToString("HH:mm:ss"), "nc", "", Flags,
            Visitor.Name, "", "", "", "", "", Visitor.SessionStarted.ToString("HH:mm:ss"), Visitor.ProspectTypes.ToString})
    End Function

    ' A visit in the form of @VISITDETAIL (clsVisitDetail.Update): tab-separated fields, Esc, the
    ' pages viewed one a line (CR), Esc, and no form fields.
    Private Shared Function VisitDetail(Visitor As clsVisitorConnection) As String
        Dim Fields(43) As String
        For i As Integer = 0 To Fields.Length - 1
            Fields(i) = ""
        Next
        Fields(1) = Visitor.IP
        Fields(2) = Visitor.IP
        Fields(3) = Visitor.UserName
        Fields(5) = "1"
        Fields(7) = "nc"
        Fields(13) = Visitor.SessionStarted.ToString("yyyy-MM-dd HH:mm:ss")
        Fields(19) = If(Visitor.ChatUID.Length > 0, "Y", "N")
        Fields(22) = Visitor.ProspectTypes.ToString
        Fields(23) = "1"
        Fields(29) = Visitor.Name
        Dim Pages As IEnumerable(Of String) = Visitor.Pages.Select(Function(p) p.Key.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & p.Value & vbTab & vbTab & "200")
        Return String.Join(vbTab, Fields) & Chr(27) & String.Join(vbCr, Pages) & Chr(27)
    End Function

    Private Function VisitorFromConnection(Connection As Integer) As clsVisitorConnection
        Return Visitors.FirstOrDefault(Function(v) v.Connection = Connection)
    End Function

    ' The number a text starts with ("12:..." gives 12), or 0.
    Private Shared Function LeadingNumber(Text As String) As Integer
        Dim Digits As String = New String(Text.TakeWhile(AddressOf Char.IsDigit).ToArray)
        Return If(Digits.Length > 0 AndAlso Digits.Length < 10, CInt(Digits), 0)
    End Function

#End Region

End Class
