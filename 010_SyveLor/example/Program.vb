' 010's example: an operator on the real clsServer. It connects to the chat server (by default
' stubs/ChatServer on this machine), prints what arrives, accepts the first chat request, sends a
' line, prints the visitor's reply, closes the chat and disconnects.
' Arguments: [server address] [authentication string] [user name] [password] [display name]
Imports System.Threading
Imports SyveLor

Module Program

    Private ReadOnly Server As New clsServer
    ''' <summary>
    ''' Handlers set these handles and Main waits on them. All except Requested stay set once set;
    ''' Gone joins each wait so a disconnect ends it.
    ''' </summary>
    Private ReadOnly LoggedIn As New ManualResetEvent(False)
    Private ReadOnly VisitorsListed As New ManualResetEvent(False)
    ''' <summary>
    ''' Auto-reset, so each wait in the request loop takes one request and then waits for a fresh
    ''' one.
    ''' </summary>
    Private ReadOnly Requested As New AutoResetEvent(False)
    Private ReadOnly Accepted As New ManualResetEvent(False)
    Private ReadOnly Replied As New ManualResetEvent(False)
    Private ReadOnly Ended As New ManualResetEvent(False)
    Private ReadOnly Gone As New ManualResetEvent(False)
    ''' <summary>
    ''' Written by the ChatRequest handler before Requested is set, and read by Main after the wait;
    ''' only the latest request is held.
    ''' </summary>
    Private Request As clsEventChatRequest

    Function Main(Args As String()) As Integer
        ' Returns argument i when the caller gave that many, otherwise the default; with two
        ' arguments, Arg(2, "ann") gives "ann" while Arg(1, "demo") gives the second argument.
        Dim Arg = Function(i As Integer, DefaultValue As String) If(Args.Length > i, Args(i), DefaultValue)
        ' No window thread here: the events are raised on the connection's own thread.
        Server.UseSynchronizationContext = False

        AddHandler Server.Connected, Sub() Console.WriteLine("Connected as connection " & Server.ServerLicence.MyConnection.ToString)
        AddHandler Server.UserErrorMessageReceived, Sub(s, Text) Console.WriteLine("Error: " & Text)
        AddHandler Server.MyStatusChanged, Sub(s, Status) Console.WriteLine("My status: " & CType(Status, clsServer.opStatus).ToString)
        AddHandler Server.AllSitesUpdated, Sub()
                                               For Each Site As clsSite In Server.Sites
                                                   Console.WriteLine("Site " & Site.SiteKey & ": " & Site.SiteName & " (" & Site.Domain & ")")
                                               Next
                                               ' Main counts the arrival of the site list as the
                                               ' login having finished.
                                               LoggedIn.Set()
                                           End Sub
        ' The client asks for visitor events once the visitor list is in (@CV, then @STARTEVENTS).
        AddHandler Server.VisitorInitialListUpdated, Sub() VisitorsListed.Set()
        AddHandler Server.VisitorUpdated, Sub(s, Visitor) Console.WriteLine("Visitor " & Visitor.FriendlyName & " on " & Visitor.Site.Domain & Visitor.LastPage & " (" & Visitor.Pages.ToString & " pages)")
        AddHandler Server.VisitorRemoved, Sub(s, Info) Console.WriteLine("Visitor left: " & Info.VisitorKey)
        AddHandler Server.ChatRequest, Sub(s, NewRequest)
                                           Console.WriteLine("Chat request from " & NewRequest.VisitorName & " on " & NewRequest.FromSite.Domain & If(NewRequest.Department.Length > 0, " for " & NewRequest.Department, ""))
                                           Request = NewRequest
                                           Requested.Set()
                                       End Sub
        AddHandler Server.ChatAccepted, Sub(s, ThisChat)
                                            Console.WriteLine("Chat with " & ThisChat.VisitorName & " accepted")
                                            Accepted.Set()
                                        End Sub
        AddHandler Server.ChatTypingStatusChanged, Sub(s, ThisChat) Console.WriteLine(ThisChat.VisitorName & If(ThisChat.Chat.IsVisitorTyping, " is typing...", " stopped typing"))
        AddHandler Server.ChatLineReceived, Sub(s, ThisChat)
                                                ' The line just received is taken as the last one in
                                                ' the chat's list.
                                                Console.WriteLine(ThisChat.VisitorName & " says: " & ThisChat.Chat.ChatLines.Last.Text)
                                                Replied.Set()
                                            End Sub
        AddHandler Server.ChattingVisitorRemoved, Sub(s, Connection)
                                                      Console.WriteLine("Chat closed (visitor connection " & Connection.ToString & ")")
                                                      Ended.Set()
                                                  End Sub
        AddHandler Server.ServerClosedSession, Sub() Console.WriteLine("The server closed the session")
        AddHandler Server.Disconnected, Sub()
                                            Console.WriteLine("Disconnected")
                                            Gone.Set()
                                        End Sub

        If Not Server.Connect(Arg(0, "localhost:8011"), Arg(1, "demo"), Arg(2, "ann"), Arg(3, "secret"), Arg(4, "Ann Lee")) Then
            Console.WriteLine("Connect failed: " & Server.LastErrorText)
            Return 1
        End If
        ' WaitAny returns the index of the handle that fired, or WaitHandle.WaitTimeout after 15
        ' seconds, so anything but 0 means Gone or a timeout. OrElse makes the visitor-list wait
        ' run only after login succeeded.
        If WaitHandle.WaitAny({LoggedIn, Gone}, 15000) <> 0 OrElse WaitHandle.WaitAny({VisitorsListed, Gone}, 15000) <> 0 Then
            Console.WriteLine("Not logged in: " & Server.ConnectionFailedReason)
            Server.Disconnect()
            Return 1
        End If

        Console.WriteLine("Waiting for a chat request (a visitor joins on the stand-in's visitor port with nc, then types /chat)")
        Dim Chatter As clsChattingVisitor = Nothing
        Do While Chatter Is Nothing
            ' Waits with no time limit; a disconnect ends the program with 1.
            If WaitHandle.WaitAny({Requested, Gone}) <> 0 Then Return 1
            ' Gives Nothing when the request's connection is not among the chatting visitors, so
            ' the loop waits for the next request.
            Chatter = Server.ChattingVisitors.ChattingVisitorFromConnection(Request.Connection)
        Loop
        ' OrElse skips the acceptance wait when StartChat fails; otherwise ChatAccepted has 15
        ' seconds to arrive.
        If Not Server.StartChat(Chatter) OrElse Not Accepted.WaitOne(15000) Then
            Console.WriteLine("The chat could not be accepted")
            Server.Disconnect()
            Return 1
        End If
        Server.SendChatMessage(Chatter, "Hello " & Chatter.VisitorName & ", how can I help?")
        Console.WriteLine("Sent the greeting; waiting for the visitor's reply")
        ' Has no time limit and ignores which handle fired, so the chat is ended whether the
        ' visitor replied or the connection dropped.
        WaitHandle.WaitAny({Replied, Gone})

        Server.EndChat(Chatter)
        ' These waits are capped and their results ignored, so Main returns 0 even if the close or
        ' the disconnect is never confirmed.
        Ended.WaitOne(15000)
        Server.Disconnect()
        Gone.WaitOne(15000)
        Return 0
    End Function

End Module
