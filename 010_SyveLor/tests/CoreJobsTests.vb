Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading
Imports SyveLor
Imports StandIn = ChatServer

''' <summary>
''' The operator's core jobs through clsServer as a program uses it (events raised directly, no
''' synchronization context), against stubs/ChatServer started in this process on free ports,
''' with visitors joining its visitor port as a plain TCP client would.
''' </summary>
Public Class CoreJobsTests
    Implements IDisposable

    Private ReadOnly ChatServer As StandIn.clsChatServer
    Private ReadOnly Server As New clsServer With {.UseSynchronizationContext = False}
    Private ReadOnly Events As New BlockingCollection(Of KeyValuePair(Of String, Object))
    Private ReadOnly Seen As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly Visitors As New List(Of TestVisitor)

    Public Sub New()
        ChatServer = New StandIn.clsChatServer(StandIn.clsSettings.Parse({"tcpport=0", "websocketport=0", "visitorport=0", "authentication=demo",
            "user=ann|secret|Ann Lee|Sales|NYNNNNNNNNNN", "user=bob|letmein|Bob Stone|Support|NYNNNNNNNNNN",
            "site=1|Example Shop|shop.example", "site=2|Example Help|help.example"})) With {.Quiet = True}
        ChatServer.Start()
        Watch(Server)
    End Sub

    ' Records every event of the jobs, in the order raised.
    Private Sub Watch(S As clsServer)
        AddHandler S.Connected, Sub() Record("Connected", Nothing)
        AddHandler S.Disconnected, Sub() Record("Disconnected", Nothing)
        AddHandler S.ServerClosedSession, Sub() Record("ServerClosedSession", Nothing)
        AddHandler S.UserErrorMessageReceived, Sub(x, Text) Record("UserErrorMessageReceived", Text)
        AddHandler S.SiteUpdated, Sub(x, Site) Record("SiteUpdated", Site)
        AddHandler S.AllSitesUpdated, Sub() Record("AllSitesUpdated", Nothing)
        AddHandler S.VisitorInitialListUpdated, Sub() Record("VisitorInitialListUpdated", Nothing)
        AddHandler S.VisitorUpdated, Sub(x, Visitor) Record("VisitorUpdated", Visitor)
        AddHandler S.VisitorDetailUpdated, Sub(x, Visitor) Record("VisitorDetailUpdated", Visitor)
        AddHandler S.VisitorRemoved, Sub(x, Info) Record("VisitorRemoved", Info)
        AddHandler S.ChattingVisitorsUpdated, Sub() Record("ChattingVisitorsUpdated", Nothing)
        AddHandler S.ChatRequest, Sub(x, Request) Record("ChatRequest", Request)
        AddHandler S.ChatAccepted, Sub(x, Chatter) Record("ChatAccepted", Chatter)
        AddHandler S.ChatLineReceived, Sub(x, Chatter) Record("ChatLineReceived", Chatter.Chat.ChatLines.Last.Text)
        AddHandler S.ChatTypingStatusChanged, Sub(x, Chatter) Record("ChatTypingStatusChanged", Chatter.Chat.IsVisitorTyping)
        AddHandler S.ChattingVisitorRemoved, Sub(x, Connection) Record("ChattingVisitorRemoved", Connection)
        AddHandler S.MyStatusChanged, Sub(x, Status) Record("MyStatusChanged", Status)
    End Sub

    Private Sub Record(Name As String, Value As Object)
        Dim Item As New KeyValuePair(Of String, Object)(Name, Value)
        SyncLock Seen
            Seen.Add(Item)
        End SyncLock
        Events.Add(Item)
    End Sub

    ' The values of the events called Name so far.
    Private Function SeenSoFar(Name As String) As List(Of Object)
        SyncLock Seen
            Return Seen.Where(Function(e) e.Key = Name).Select(Function(e) e.Value).ToList
        End SyncLock
    End Function

    ' The value of the next event called Name; the events before it are passed over.
    Private Function WaitFor(Name As String) As Object
        Dim Until As Date = Now.AddSeconds(10)
        Dim Item As KeyValuePair(Of String, Object)
        Do While Events.TryTake(Item, CInt(Math.Max(0, Until.Subtract(Now).TotalMilliseconds)))
            If Item.Key = Name Then Return Item.Value
        Loop
        Throw New TimeoutException("No " & Name & " event.")
    End Function

    ' Logs in as ann and waits until the start-up is done and the server sends her its events.
    Private Sub LogIn(Optional Address As String = Nothing)
        Assert.True(Server.Connect(If(Address, "localhost:" & ChatServer.TcpPort.ToString), "demo", "ann", "secret", "Ann Lee"), Server.LastErrorText)
        WaitFor("Connected")
        WaitFor("AllSitesUpdated")
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.Operators.ToList.Any(Function(o) o.VisitorEvents AndAlso o.ChatEvents), 10000))
    End Sub

    Private Function NewVisitor(Site As String, Name As String) As TestVisitor
        Dim Visitor As New TestVisitor(ChatServer.Settings.Address, ChatServer.VisitorPort, Site, Name)
        Visitors.Add(Visitor)
        Return Visitor
    End Function

    ' Lets the visitor ask for a chat and accepts it.
    Private Function AcceptedChat(Visitor As TestVisitor) As clsChattingVisitor
        Visitor.Say("/chat Sales")
        Dim Request As clsEventChatRequest = CType(WaitFor("ChatRequest"), clsEventChatRequest)
        Dim Chatter As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection)
        Assert.True(Server.StartChat(Chatter))
        Assert.Same(Chatter, WaitFor("ChatAccepted"))
        Visitor.ReadUntil("Ann Lee has joined the chat.")
        Return Chatter
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Connect_logs_in_and_takes_the_connection_number_over_TCP_or_WebSocket(OverWebSocket As Boolean)
        LogIn(If(OverWebSocket, "ws://localhost:" & ChatServer.WebSocketPort.ToString, Nothing))
        Assert.True(Server.IsConnected)
        Assert.Equal(ChatServer.Operators.Single.Connection, Server.ServerLicence.MyConnection)
    End Sub

    <Fact>
    Public Sub An_empty_user_name_is_refused_by_Connect_and_a_wrong_password_by_the_server()
        Assert.False(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "", "secret", "Ann Lee"))
        Assert.Equal(Server.TextStrings.ErrorNoUserName, Server.LastErrorText)

        Assert.True(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "ann", "wrong", "Ann Lee"))
        Assert.Equal("The user name or password is not valid.", WaitFor("UserErrorMessageReceived"))
        Assert.True(Server.ConnectionFailed)
        Assert.Equal("The user name or password is not valid.", Server.ConnectionFailedReason)
        Assert.Empty(SeenSoFar("Connected"))
    End Sub

    <Fact>
    Public Sub The_site_list_fills_Sites_from_each_sites_details()
        LogIn()
        Assert.Equal({"1", "2"}, SeenSoFar("SiteUpdated").Select(Function(s) CType(s, clsSite).SiteKey).Distinct.OrderBy(Function(k) k))
        Dim Keys As New List(Of String)
        For Each Site As clsSite In Server.Sites
            Keys.Add(Site.SiteKey)
        Next
        Assert.Equal({"1", "2"}, Keys.OrderBy(Function(k) k))
        Assert.Equal("Example Help", Server.Sites("2").SiteName)
        Assert.Equal("shop.example", Server.Sites("1").Domain)
        Assert.True(Server.Sites("1").DetailReceived)
    End Sub

    <Fact>
    Public Sub Visitors_show_in_the_initial_list_then_as_events_with_their_visit_detail()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        LogIn()
        WaitFor("VisitorInitialListUpdated")
        Dim Listed As clsVisitor = Server.Sites("1").Visitors.Dictionary.Values.Single
        Assert.Equal("Carol", Listed.FriendlyName)

        Dim Dan As TestVisitor = NewVisitor("help.example", "Dan")
        Dim Arrived As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        Assert.Equal("Dan", Arrived.FriendlyName)
        Assert.Same(Server.Sites("2"), Arrived.Site)
        Dan.Say("/page /pricing")
        Dim Moved As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        Assert.Same(Arrived, Moved)
        Assert.Equal("/pricing", Moved.LastPage)
        Assert.Equal(2, Moved.Pages)

        Assert.True(Server.GetVisitDetail(Moved))
        Assert.Same(Moved, WaitFor("VisitorDetailUpdated"))
        Assert.Equal({"/", "/pricing"}, Moved.VisitDetail.PagesViewed.Select(Function(p) p.PageName))

        Dan.Say("/quit")
        Dim Removed As clsVisitorRemovedInfo = CType(WaitFor("VisitorRemoved"), clsVisitorRemovedInfo)
        Assert.Equal(Moved.GridKey, Removed.VisitorKey)
        Assert.True(Server.Sites("2").Visitors.Dictionary.IsEmpty)
    End Sub

    <Fact>
    Public Sub A_visitor_asking_to_chat_joins_the_chat_list_and_raises_a_chat_request()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Carol.Say("/chat Sales")
        WaitFor("ChattingVisitorsUpdated")
        Dim Request As clsEventChatRequest = CType(WaitFor("ChatRequest"), clsEventChatRequest)
        Assert.Equal("Carol", Request.VisitorName)
        Assert.Equal("Sales", Request.Department)
        Assert.Same(Server.Sites("1"), Request.FromSite)
        Dim Chatter As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection)
        Assert.Equal(1, Chatter.QueuePosition)
        Assert.Equal(0, Chatter.TalkingToConnection)
    End Sub

    <Fact>
    Public Sub An_accepted_chat_carries_lines_and_typing_both_ways()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Chatter.TalkingToMe)

        Chatter.Chat.IsOperatorTyping = True
        Assert.True(Server.SendTypingStatus(Chatter.Chat))
        Carol.ReadUntil("(Ann Lee is typing...)")
        Assert.True(Server.SendChatMessage(Chatter, "Hello Carol: how can I help?"))
        Assert.Equal("Ann Lee: Hello Carol: how can I help?", Carol.ReadUntil("Ann Lee:"))

        Carol.Say("/typing")
        Assert.Equal(True, WaitFor("ChatTypingStatusChanged"))
        Carol.Say("A bigger size, please")
        Assert.Equal(False, WaitFor("ChatTypingStatusChanged"))
        Assert.Equal("A bigger size, please", WaitFor("ChatLineReceived"))
    End Sub

    <Fact>
    Public Sub A_chat_another_operator_took_is_refused_with_the_reason()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        AcceptedChat(Carol)

        Dim Bob As New clsServer With {.UseSynchronizationContext = False}
        Dim Errors As New BlockingCollection(Of String)
        Dim ListsIn As New BlockingCollection(Of Boolean)
        AddHandler Bob.UserErrorMessageReceived, Sub(x, Text) Errors.Add(Text)
        AddHandler Bob.ChattingVisitorsUpdated, Sub() ListsIn.Add(True)
        Try
            Assert.True(Bob.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "bob", "letmein", "Bob Stone"))
            Assert.True(ListsIn.TryTake(Nothing, 10000))
            Dim Taken As clsChattingVisitor = Bob.ChattingVisitors.Dictionary.Values.Single
            Assert.Equal(Server.ServerLicence.MyConnection, Taken.TalkingToConnection)
            ' Bob's list is made to look as if the chat were still waiting.
            Taken.TalkingToConnection = 0
            Assert.True(Bob.StartChat(Taken))
            Dim Reason As String = Nothing
            Assert.True(Errors.TryTake(Reason, 10000))
            Assert.Equal("Ann Lee has already started talking to Carol", Reason)
        Finally
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub EndChat_tells_the_visitor_and_the_servers_CEND_removes_the_chat()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Server.EndChat(Chatter))
        Carol.ReadUntil("Ann Lee has closed the chat.")
        Assert.Equal(Chatter.Connection, WaitFor("ChattingVisitorRemoved"))
        Assert.Null(Server.ChattingVisitors.ChattingVisitorFromConnection(Chatter.Connection))
    End Sub

    <Fact>
    Public Sub A_visitor_leaving_a_chat_finishes_it_and_removes_it()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Carol.Say("/quit")
        Assert.Equal("Visitor has left the conversation.", WaitFor("ChatLineReceived"))
        Assert.True(Chatter.Chat.IsFinishedByVisitor)
        Assert.Equal(Chatter.Connection, WaitFor("ChattingVisitorRemoved"))
    End Sub

    <Fact>
    Public Sub The_status_goes_to_the_server_and_the_servers_STATUS_changes_mine()
        Server.OperatorStatusOnLogin = clsServer.opStatus.Away
        LogIn()
        ' @STATUS came with the start-up data, before the site list was done.
        Assert.Equal(New Object() {CInt(clsServer.opStatus.Away)}, SeenSoFar("MyStatusChanged"))
        Server.OperatorStatus = clsServer.opStatus.Busy
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.Operators.Single.Status = clsServer.opStatus.Busy, 10000))
    End Sub

    <Fact>
    Public Sub Disconnect_and_the_server_closing_both_end_the_session()
        LogIn()
        Server.Disconnect()
        WaitFor("Disconnected")
        Assert.False(Server.IsConnected)

        LogIn()
        ChatServer.Stop()
        WaitFor("ServerClosedSession")
        WaitFor("Disconnected")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Visitor As TestVisitor In Visitors
            Visitor.Dispose()
        Next
        Server.Disconnect()
        ChatServer.Stop()
    End Sub

    ''' <summary>A visitor on the stand-in's visitor port, typing lines as with nc.</summary>
    Private Class TestVisitor
        Implements IDisposable

        Private ReadOnly Client As New TcpClient
        Private ReadOnly Reader As IO.StreamReader
        Private ReadOnly Writer As IO.StreamWriter

        Public Sub New(Address As String, Port As Integer, Site As String, Name As String)
            Client.Connect(Address, Port)
            Client.GetStream.ReadTimeout = 10000
            Reader = New IO.StreamReader(Client.GetStream)
            Writer = New IO.StreamWriter(Client.GetStream) With {.AutoFlush = True, .NewLine = vbLf}
            Say(Site)
            Say(Name)
            ReadUntil("You are on")
        End Sub

        Public Sub Say(Line As String)
            Writer.WriteLine(Line)
        End Sub

        ''' <summary>Reads lines up to the one that holds Text and returns it.</summary>
        Public Function ReadUntil(Text As String) As String
            Do
                Dim Line As String = Reader.ReadLine
                If Line Is Nothing Then Throw New IO.EndOfStreamException("The visitor's connection closed before: " & Text)
                If Line.Contains(Text) Then Return Line
            Loop
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Close()
        End Sub
    End Class

End Class
