Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading
Imports SyveLor
Imports StandIn = ChatServer

''' <summary>
''' The base of the tests of the operator jobs: stubs/ChatServer started in this process on free
''' ports, with the settings below and the test class's own; clsServer as a program uses it
''' (events raised directly, no synchronization context), its events recorded in the order raised;
''' and visitors joining the stand-in's visitor port as a plain TCP client would.
''' </summary>
Public MustInherit Class StandInServer
    Implements IDisposable

    Protected ReadOnly ChatServer As StandIn.clsChatServer
    Protected ReadOnly Server As New clsServer With {.UseSynchronizationContext = False}
    Private ReadOnly Events As New BlockingCollection(Of KeyValuePair(Of String, Object))
    Private ReadOnly Seen As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly Visitors As New List(Of TestVisitor)
    Private ReadOnly Others As New List(Of clsServer)
    Private LoggedInAs As StandIn.clsServerUser

    Protected Sub New(ParamArray MoreSettings As String())
        ChatServer = New StandIn.clsChatServer(StandIn.clsSettings.Parse({"tcpport=0", "websocketport=0", "visitorport=0", "authentication=demo",
            "user=ann|secret|Ann Lee|Sales|NYNNNNNNNNNN", "user=bob|letmein|Bob Stone|Support|NYNNNNNNNNNN",
            "site=1|Example Shop|shop.example", "site=2|Example Help|help.example"}.Concat(MoreSettings))) With {.Quiet = True}
        ChatServer.Start()
        Watch(Server)
    End Sub

    ' Records every event of the core jobs, in the order raised; a test class adds its own with Record.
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

    Protected Sub Record(Name As String, Value As Object)
        Dim Item As New KeyValuePair(Of String, Object)(Name, Value)
        SyncLock Seen
            Seen.Add(Item)
        End SyncLock
        Events.Add(Item)
    End Sub

    ' The values of the events called Name so far.
    Protected Function SeenSoFar(Name As String) As List(Of Object)
        SyncLock Seen
            Return Seen.Where(Function(e) e.Key = Name).Select(Function(e) e.Value).ToList
        End SyncLock
    End Function

    ' The value of the next event called Name; the events before it are passed over.
    Protected Function WaitFor(Name As String) As Object
        Dim Until As Date = Now.AddSeconds(10)
        Dim Item As KeyValuePair(Of String, Object)
        Do While Events.TryTake(Item, CInt(Math.Max(0, Until.Subtract(Now).TotalMilliseconds)))
            If Item.Key = Name Then Return Item.Value
        Loop
        Throw New TimeoutException("No " & Name & " event.")
    End Function

    ' Logs in (as ann unless told) and waits until the start-up is done and the server sends the
    ' login its events.
    Protected Sub LogIn(Optional Address As String = Nothing, Optional UserName As String = "ann", Optional Password As String = "secret")
        LoggedInAs = ChatServer.Settings.Users.First(Function(u) u.UserName = UserName)
        Assert.True(Server.Connect(If(Address, "localhost:" & ChatServer.TcpPort.ToString), "demo", UserName, Password, LoggedInAs.DisplayName), Server.LastErrorText)
        WaitFor("Connected")
        WaitFor("AllSitesUpdated")
        Assert.True(SpinWait.SpinUntil(Function() HasOperator(UserName, Function(o) o.VisitorEvents AndAlso o.ChatEvents), 10000))
    End Sub

    ' Whether the stand-in has the logged-in operator UserName, for whom Condition holds. Its list
    ' changes on its own threads: a read that meets a change counts as not yet.
    Protected Function HasOperator(UserName As String, Condition As Func(Of StandIn.clsOperatorConnection, Boolean)) As Boolean
        Try
            Return ChatServer.Operators.ToArray.Any(Function(o) o IsNot Nothing AndAlso o.User.UserName = UserName AndAlso Condition(o))
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ' The items of a list that clsServer or the stand-in changes on its own threads, once Condition
    ' holds for a copy of them: a copy that meets a change (an item not yet in place) counts as not yet.
    Protected Shared Function WaitForList(Of T As Class)(Items As Func(Of IEnumerable(Of T)), Condition As Func(Of T(), Boolean)) As T()
        Dim Copy As T() = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           Try
                                               Copy = Items().ToArray
                                               Return Array.TrueForAll(Copy, Function(x) x IsNot Nothing) AndAlso Condition(Copy)
                                           Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                                               Return False
                                           End Try
                                       End Function, 10000), "The list never came to hold what the test waits for.")
        Return Copy
    End Function

    Protected Function NewVisitor(Site As String, Name As String) As TestVisitor
        Dim Visitor As New TestVisitor(ChatServer.Settings.Address, ChatServer.VisitorPort, Site, Name)
        Visitors.Add(Visitor)
        Return Visitor
    End Function

    ' Lets the visitor ask for a chat and accepts it.
    Protected Function AcceptedChat(Visitor As TestVisitor) As clsChattingVisitor
        Visitor.Say("/chat Sales")
        Dim Request As clsEventChatRequest = CType(WaitFor("ChatRequest"), clsEventChatRequest)
        Dim Chatter As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection)
        Assert.True(Server.StartChat(Chatter))
        Assert.Same(Chatter, WaitFor("ChatAccepted"))
        Visitor.ReadUntil(LoggedInAs.DisplayName & " has joined the chat.")
        Return Chatter
    End Function

    ' Another operator's clsServer, logged in once the stand-in sends it visitor and chat events;
    ' disconnected with the test.
    Protected Function OtherOperator(UserName As String, Password As String) As clsServer
        Dim Other As New clsServer With {.UseSynchronizationContext = False}
        Others.Add(Other)
        WatchOther(Other, UserName)
        Assert.True(Other.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", UserName, Password, UserName))
        Assert.True(SpinWait.SpinUntil(Function() HasOperator(UserName, Function(o) o.ChatEvents AndAlso o.VisitorEvents), 10000))
        Return Other
    End Function

    ' A test class that records another operator's events adds its handlers here, before it connects.
    Protected Overridable Sub WatchOther(Other As clsServer, UserName As String)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each Visitor As TestVisitor In Visitors
            Visitor.Dispose()
        Next
        For Each Other As clsServer In Others
            Other.Disconnect()
        Next
        Server.Disconnect()
        ChatServer.Stop()
    End Sub

    ''' <summary>A visitor on the stand-in's visitor port, typing lines as with nc.</summary>
    Protected Class TestVisitor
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
