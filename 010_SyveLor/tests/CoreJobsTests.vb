Imports System.Collections.Concurrent
Imports System.Threading
Imports SyveLor

''' <summary>
''' The operator's core jobs through clsServer as a program uses it, against stubs/ChatServer
''' started in this process (see StandInServer).
''' </summary>
Public Class CoreJobsTests
    Inherits StandInServer

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Connect_logs_in_and_takes_the_connection_number_over_TCP_or_WebSocket(OverWebSocket As Boolean)
        ' The test runs once with Nothing, which keeps LogIn's default TCP address, and once with
        ' the server's WebSocket address.
        LogIn(If(OverWebSocket, "ws://localhost:" & ChatServer.WebSocketPort.ToString, Nothing))
        Assert.True(Server.IsConnected)
        ' The connection number the server gave its only operator must equal the one the client
        ' took from the licence data.
        Assert.Equal(ChatServer.Operators.Single.Connection, Server.ServerLicence.MyConnection)
    End Sub

    <Fact>
    Public Sub An_empty_user_name_is_refused_by_Connect_and_a_wrong_password_by_the_server()
        ' Connect returns False at once for an empty user name and sets LastErrorText from
        ' TextStrings.
        Assert.False(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "", "secret", "Ann Lee"))
        Assert.Equal(Server.TextStrings.ErrorNoUserName, Server.LastErrorText)

        ' A wrong password still returns True, because Connect only starts the login; the refusal
        ' comes back as an event.
        Assert.True(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "ann", "wrong", "Ann Lee"))
        Assert.Equal("The user name or password is not valid.", WaitFor("UserErrorMessageReceived"))
        Assert.True(Server.ConnectionFailed)
        Assert.Equal("The user name or password is not valid.", Server.ConnectionFailedReason)
        ' The server closes a refused login's connection.
        WaitFor("Disconnected")
        ' The refused login never raises Connected.
        Assert.Empty(SeenSoFar("Connected"))
    End Sub

    <Fact>
    Public Sub The_site_list_fills_Sites_from_each_sites_details()
        LogIn()
        ' A site can be updated more than once, so the keys are made distinct and sorted before
        ' the comparison.
        Assert.Equal({"1", "2"}, SeenSoFar("SiteUpdated").Select(Function(s) CType(s, clsSite).SiteKey).Distinct.OrderBy(Function(k) k))
        Dim Keys As New List(Of String)
        ' Sites can be enumerated as clsSite items and is also indexed by site key below.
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
        ' This visitor arrives before login, so it comes in the initial list rather than as an
        ' event.
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        LogIn()
        WaitFor("VisitorInitialListUpdated")
        ' Single fails unless the site holds exactly one visitor.
        Dim Listed As clsVisitor = Server.Sites("1").Visitors.Dictionary.Values.Single
        Assert.Equal("Carol", Listed.FriendlyName)

        Dim Dan As TestVisitor = NewVisitor("help.example", "Dan")
        ' A visitor arriving after login comes as VisitorUpdated and is placed on the site for its
        ' domain.
        Dim Arrived As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        Assert.Equal("Dan", Arrived.FriendlyName)
        Assert.Same(Server.Sites("2"), Arrived.Site)
        ' The page command updates the same visitor object; Pages becomes 2, for the first page
        ' and /pricing.
        Dan.Say("/page /pricing")
        Dim Moved As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        Assert.Same(Arrived, Moved)
        Assert.Equal("/pricing", Moved.LastPage)
        Assert.Equal(2, Moved.Pages)

        ' The detail comes back as an event for that visitor, and its pages keep the order they
        ' were viewed in.
        Assert.True(Server.GetVisitDetail(Moved))
        Assert.Same(Moved, WaitFor("VisitorDetailUpdated"))
        Assert.Equal({"/", "/pricing"}, Moved.VisitDetail.PagesViewed.Select(Function(p) p.PageName))

        Dan.Say("/quit")
        Dim Removed As clsVisitorRemovedInfo = CType(WaitFor("VisitorRemoved"), clsVisitorRemovedInfo)
        ' The removal info carries the visitor's GridKey, and the site's visitor list is left
        ' empty.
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
        ' The chat list is looked up by the request's connection. A waiting chat is first in the
        ' queue and has 0 as TalkingToConnection, since nobody has taken it.
        Dim Chatter As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection)
        Assert.Equal(1, Chatter.QueuePosition)
        Assert.Equal(0, Chatter.TalkingToConnection)

        ' With more chats asking, Ordered lists them by name.
        For Each Name In {"Zoe", "Abe"}
            ' Each request is awaited before the next visitor, so all three chats are in the list
            ' before Ordered is read.
            NewVisitor("shop.example", Name).Say("/chat")
            WaitFor("ChatRequest")
        Next
        ' They arrived in the order Carol, Zoe, Abe but come out alphabetically.
        Assert.Equal({"Abe", "Carol", "Zoe"}, Server.ChattingVisitors.Ordered.Select(Function(x) x.Value.VisitorName))
    End Sub

    <Fact>
    Public Sub A_chat_asked_for_while_the_client_starts_up_is_in_its_chat_list_when_offered()
        ' Carol asks once the visitor list is in, which the handler holds the client at, and so
        ' before the client turns chat events on.
        AddHandler Server.VisitorInitialListUpdated, Sub()
                                                         NewVisitor("shop.example", "Carol").Say("/chat")
                                                         ' WaitForList polls the server's visitor array until
                                                         ' its one visitor has a non-empty ChatUID, which
                                                         ' shows the chat is registered on the server.
                                                         WaitForList(Function() ChatServer.Visitors, Function(v) v.Length = 1 AndAlso v(0).ChatUID.Length > 0)
                                                     End Sub
        ' The chat list is read inside the ChatRequest handler, which shows the entry exists when
        ' the offer is raised.
        AddHandler Server.ChatRequest, Sub(x, Request) Record("Offered", Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection))
        LogIn()
        Assert.Equal("Carol", CType(WaitFor("Offered"), clsChattingVisitor).VisitorName)
    End Sub

    <Fact>
    Public Sub An_accepted_chat_carries_lines_and_typing_both_ways()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Chatter.TalkingToMe)

        ' SendTypingStatus is given the chat, so the chat's flag is set before the call.
        Chatter.Chat.IsOperatorTyping = True
        Assert.True(Server.SendTypingStatus(Chatter.Chat))
        Carol.ReadUntil("(Ann Lee is typing...)")
        Assert.True(Server.SendChatMessage(Chatter, "Hello Carol: how can I help?"))
        ' ReadUntil returns the matching line, so the whole line, including the operator's name
        ' prefix, is compared.
        Assert.Equal("Ann Lee: Hello Carol: how can I help?", Carol.ReadUntil("Ann Lee:"))

        Carol.Say("/typing")
        Assert.Equal(True, WaitFor("ChatTypingStatusChanged"))
        Carol.Say("A bigger size, please")
        ' The /typing command reports True; the visitor's next real line clears it to False before
        ' the line event arrives.
        Assert.Equal(False, WaitFor("ChatTypingStatusChanged"))
        Assert.Equal("A bigger size, please", WaitFor("ChatLineReceived"))

        ' The chat's page shows a visitor's placeholders as typed.
        Carol.Say("Is %NAME% here?")
        WaitFor("ChatLineReceived")
        ' The visitor's placeholder is not replaced in the chat's HTML.
        Assert.Contains("Is %NAME% here?", Chatter.Chat.ChatHTML)
    End Sub

    <Fact>
    Public Sub A_chat_another_operator_took_is_refused_with_the_reason()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        AcceptedChat(Carol)

        ' This is a second operator client. Its events go into BlockingCollections, which the test
        ' takes from with 10-second timeouts.
        Dim Bob As New clsServer With {.UseSynchronizationContext = False}
        Dim Errors As New BlockingCollection(Of String)
        Dim ListsIn As New BlockingCollection(Of Boolean)
        AddHandler Bob.UserErrorMessageReceived, Sub(x, Text) Errors.Add(Text)
        AddHandler Bob.ChattingVisitorsUpdated, Sub() ListsIn.Add(True)
        Try
            Assert.True(Bob.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "bob", "letmein", "Bob Stone"))
            ' The second client's chat list already shows the chat as taken by the first
            ' operator's connection.
            Assert.True(ListsIn.TryTake(Nothing, 10000))
            Dim Taken As clsChattingVisitor = Bob.ChattingVisitors.Dictionary.Values.Single
            Assert.Equal(Server.ServerLicence.MyConnection, Taken.TalkingToConnection)
            ' Bob's list is made to look as if the chat were still waiting.
            Taken.TalkingToConnection = 0
            ' StartChat returns True because the request was sent; the server's refusal arrives as
            ' an error message naming who has the chat.
            Assert.True(Bob.StartChat(Taken))
            Dim Reason As String = Nothing
            Assert.True(Errors.TryTake(Reason, 10000))
            Assert.Equal("Ann Lee has already started talking to Carol", Reason)
        Finally
            ' The second client is disconnected even when an assertion fails.
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub EndChat_tells_the_visitor_and_the_servers_CEND_removes_the_chat()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        ' EndChat tells the visitor. The chat leaves the list only when the server's CEND arrives,
        ' which raises ChattingVisitorRemoved with the chat's connection.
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
        ' Leaving mid-chat produces the leave line, marks the chat as finished by the visitor and
        ' then removes it.
        Carol.Say("/quit")
        Assert.Equal("Visitor has left the conversation.", WaitFor("ChatLineReceived"))
        Assert.True(Chatter.Chat.IsFinishedByVisitor)
        Assert.Equal(Chatter.Connection, WaitFor("ChattingVisitorRemoved"))
    End Sub

    <Fact>
    Public Sub The_status_goes_to_the_server_and_the_servers_STATUS_changes_mine()
        ' The status to send at login must be set before LogIn.
        Server.OperatorStatusOnLogin = clsServer.opStatus.Away
        LogIn()
        ' @STATUS came with the start-up data, before the site list was done.
        Assert.Equal(New Object() {CInt(clsServer.opStatus.Away)}, SeenSoFar("MyStatusChanged"))
        Server.OperatorStatus = clsServer.opStatus.Busy
        ' Setting the property sends the new status; the test polls the server's operator for up
        ' to 10 seconds.
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.Operators.Single.Status = clsServer.opStatus.Busy, 10000))
    End Sub

    <Fact>
    Public Sub Disconnect_and_the_server_closing_both_end_the_session()
        LogIn()
        Server.Disconnect()
        WaitFor("Disconnected")
        Assert.False(Server.IsConnected)

        LogIn()
        ' Stopping the server raises ServerClosedSession and then Disconnected.
        ChatServer.Stop()
        WaitFor("ServerClosedSession")
        WaitFor("Disconnected")
    End Sub

End Class
