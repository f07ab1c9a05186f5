Imports System.Threading
Imports SyveLor

''' <summary>
''' Transfer, monitoring and supervision, and super-admin jobs through clsServer's public calls,
''' against stubs/ChatServer started in this process (see StandInServer). Sue may monitor
''' (CanTrain), keeps operator chats (CanOperatorChatStore) and supervises; root is a super-admin.
''' </summary>
Public Class SupervisionJobsTests
    Inherits StandInServer

    Public Sub New()
        MyBase.New("capabilities=Version18,Version19", "user=sue|watch|Sue King|Sales|NYYNNNNNYNNN|Supervisor=True;SkillsList=7", "skill=7|0|Refunds||refund|", "user=root|admin|Root Admin|IT|YYNNNNNNNNNN")
        ' With an empty prefix, the handlers guarded by Prefix.Length add nothing, and
        ' Disconnected is not attached. Watch therefore records only the other events for this
        ' client. The tests read its ChatRequest, ChatAccepted, ChatLineReceived and Disconnected
        ' through WaitFor and SeenSoFar under their bare names.
        Watch(Server, "")
    End Sub

    ' Records the events of these jobs, their names after Prefix.
    Private Sub Watch(S As clsServer, Prefix As String)
        ' The first three handlers record only for another operator's client. For such a client,
        ' ChatLineReceived records the newest clsChatLine object rather than its text, so the
        ' tests cast what "bob.ChatLineReceived" or "sue.ChatLineReceived" gives back to
        ' clsChatLine.
        AddHandler S.ChatRequest, Sub(x, Request) If Prefix.Length > 0 Then Record(Prefix & "ChatRequest", Request)
        AddHandler S.ChatAccepted, Sub(x, Chatter) If Prefix.Length > 0 Then Record(Prefix & "ChatAccepted", Chatter)
        AddHandler S.ChatLineReceived, Sub(x, Chatter) If Prefix.Length > 0 Then Record(Prefix & "ChatLineReceived", Chatter.Chat.ChatLines.Last)
        AddHandler S.Notification, Sub(x, Popup) Record(Prefix & "Notification", Popup)
        AddHandler S.ChatMonitorAccepted, Sub(x, Chatter) Record(Prefix & "ChatMonitorAccepted", Chatter)
        AddHandler S.ChatUpdated, Sub(x, Chatter) Record(Prefix & "ChatUpdated", Chatter)
        ' Only the newest listen line's text is recorded, so the listening test can compare it
        ' directly with the visitor's words.
        AddHandler S.ChattingVisitorListeningUpdated, Sub(x, Chatter) Record(Prefix & "ChattingVisitorListeningUpdated", Chatter.ChatListenLines.Last.Text)
        AddHandler S.ChatOperatorPreviousLinesReceived, Sub(x, Chatter) Record(Prefix & "ChatOperatorPreviousLinesReceived", Chatter)
        AddHandler S.UserMessageReceived, Sub(x, Text) Record(Prefix & "UserMessageReceived", Text)
        AddHandler S.ConnectedUserRemoved, Sub(x, UserName) Record(Prefix & "ConnectedUserRemoved", UserName)
        ' This event carries no value worth keeping: its arrival is the signal. The status itself
        ' is read afterwards from Server.ServerStatus.
        AddHandler S.ServerStatusReceived, Sub() Record(Prefix & "ServerStatusReceived", Nothing)
        AddHandler S.ServerLogInitialReceived, Sub(x, Text) Record(Prefix & "ServerLogInitialReceived", Text)
        AddHandler S.ServerLogReceived, Sub(x, Text) Record(Prefix & "ServerLogReceived", Text)
        AddHandler S.ServerSettingsReceived, Sub(x, Text) Record(Prefix & "ServerSettingsReceived", Text)
        If Prefix.Length > 0 Then AddHandler S.Disconnected, Sub() Record(Prefix & "Disconnected", Nothing)
    End Sub

    ' The value of the first event called Name, once there is one; the events are not taken, as
    ' two operators' events interleave.
    Private Function Seen(Name As String, Optional Where As Func(Of Object, Boolean) = Nothing) As Object
        ' Found is reassigned on every poll, so after SpinUntil succeeds it holds the last
        ' filtered list. With Where left as Nothing, every value matches. The first match in
        ' recording order is returned, and nothing is removed from the record.
        Dim Found As List(Of Object) = Nothing
        If Not SpinWait.SpinUntil(Function()
                                      Found = SeenSoFar(Name).Where(Function(v) Where Is Nothing OrElse Where(v)).ToList
                                      Return Found.Count > 0
                                  End Function, 10000) Then Throw New TimeoutException("No " & Name & " event.")
        Return Found(0)
    End Function

    ' Another operator's events are recorded after "user name.".
    Protected Overrides Sub WatchOther(Other As clsServer, UserName As String)
        ' Every other operator's client is watched with its user name and a dot as the prefix. For
        ' example, bob's transfer request is recorded as "bob.ChatRequest", which keeps the
        ' interleaved events of several clients apart.
        Watch(Other, UserName & ".")
    End Sub

    ' The chat as Other's list has it, once it shows an operator holding it (or none, when Held is False).
    Private Shared Function ChatOf(Other As clsServer, Chatter As clsChattingVisitor, Optional Held As Boolean = True) As clsChattingVisitor
        ' Each client keeps its own clsChattingVisitor object for the same chat, so the lookup
        ' goes through the visitor's Connection, which is the same in every client.
        ' TalkingToConnection > 0 means some operator holds the chat. Comparing that Boolean with
        ' Held lets Held=False wait for an unheld copy instead.
        Dim Found As clsChattingVisitor = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           Found = Other.ChattingVisitors.ChattingVisitorFromConnection(Chatter.Connection)
                                           Return Found IsNot Nothing AndAlso (Found.TalkingToConnection > 0) = Held
                                       End Function, 10000))
        Return Found
    End Function

    <Fact>
    Public Sub TransferChat_to_an_operator_reaches_them_as_a_transfer_request_and_is_confirmed_to_them()
        LogIn()
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        ' TransferChat needs a clsConnectedUser target, so the test first waits until bob shows in
        ' this client's operator list.
        Assert.True(SpinWait.SpinUntil(Function() Server.ConnectedUsers.ConnectedUserFromUserName("bob") IsNot Nothing, 10000))

        Assert.True(Server.TransferChat(Chatter, Server.ConnectedUsers.ConnectedUserFromUserName("bob"), "Carol needs a refund"))
        ' Bob was already logged in when Carol asked to chat, so he may also have recorded an
        ' ordinary request for the same chat. Filtering on IsTransfer picks the transfer.
        Dim Request As clsEventChatRequest = CType(Seen("bob.ChatRequest", Function(r) CType(r, clsEventChatRequest).IsTransfer), clsEventChatRequest)
        Assert.Equal("Carol needs a refund", Request.TransferMessage)
        ' The Connection, not the object, identifies the same visitor across clients.
        Assert.Equal(Chatter.Connection, Request.Connection)
        ' @TRANSFERCONFIRMED: Bob's client takes the chat itself.
        Assert.Equal(Chatter.Connection, CType(Seen("bob.ChatAccepted"), clsChattingVisitor).Connection)
        Carol.ReadUntil("Bob Stone has joined the chat.")
        ' The sending side keeps its copy and marks it transferred out. ChatOf then waits until
        ' that copy shows bob's connection as the holder.
        Assert.True(Chatter.Chat.IsTransferredOut)
        Assert.Equal(Bob.ServerLicence.MyConnection, ChatOf(Server, Chatter).TalkingToConnection)

        ' The operator list follows the operators: Bob leaving is @CLIENTREMOVE.
        Bob.Disconnect()
        ' Bob is the only other operator, so the first removal recorded for this client must be
        ' his user name.
        Assert.Equal("bob", Seen("ConnectedUserRemoved"))
        Assert.Null(Server.ConnectedUsers.ConnectedUserFromUserName("bob"))
    End Sub

    <Fact>
    Public Sub A_chat_transferred_to_a_department_or_a_skill_is_offered_to_its_operators_only()
        LogIn()
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Dim Sue As clsServer = OtherOperator("sue", "watch")
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Carol"))

        ' Only operators of the department are offered the chat. Bob gets the request; sue, in
        ' Sales, does not.
        Assert.True(Server.TransferChatToDepartment(Chatter, "support"))
        Dim Request As clsEventChatRequest = CType(Seen("bob.ChatRequest", Function(r) CType(r, clsEventChatRequest).IsTransfer), clsEventChatRequest)
        Assert.Equal("support", Request.Department)
        ' Not confirmed to one operator: Bob takes it himself.
        Assert.True(Bob.StartChat(ChatOf(Bob, Chatter, False)))
        Seen("bob.ChatAccepted")
        Assert.DoesNotContain(SeenSoFar("sue.ChatRequest"), Function(r) CType(r, clsEventChatRequest).IsTransfer)

        ' Sue has the skill, Ann not.
        Dim BobsChat As clsChattingVisitor = ChatOf(Bob, Chatter)
        ' TransferChatToSkill takes the skill's ID, and the test waits until bob's client has
        ' received skill 7 before using it.
        Assert.True(SpinWait.SpinUntil(Function() Bob.UserSkills.SkillFromID("7") IsNot Nothing, 10000))
        Assert.True(Bob.TransferChatToSkill(BobsChat, "7"))
        Seen("sue.ChatRequest", Function(r) CType(r, clsEventChatRequest).IsTransfer)
        ' The logged-in operator has no SkillsList entry, so this client records no transfer
        ' request for the skill.
        Assert.DoesNotContain(SeenSoFar("ChatRequest"), Function(r) CType(r, clsEventChatRequest).IsTransfer)
    End Sub

    <Fact>
    Public Sub A_transfer_message_with_a_colon_arrives_whole()
        LogIn()
        OtherOperator("bob", "letmein")
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Carol"))
        ' The message contains a colon. The assertion below shows the text after the colon
        ' survives the trip, so the request's message is not cut at that character.
        Assert.True(Server.TransferChatToDepartment(Chatter, "support", "Call Carol at 10:30"))
        Dim Request As clsEventChatRequest = CType(Seen("bob.ChatRequest", Function(r) CType(r, clsEventChatRequest).IsTransfer), clsEventChatRequest)
        Assert.Equal("Call Carol at 10:30", Request.TransferMessage)
    End Sub

    <Fact>
    Public Sub TransferChatToAll_with_no_other_operator_keeps_the_chat_and_says_so()
        LogIn()
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Carol"))
        ' With no other operator online, the call returns False and adds the TransferredUnable
        ' text as the chat's last line, and the chat stays with this operator.
        Assert.False(Server.TransferChatToAll(Chatter))
        Assert.Equal(Server.TextStrings.TransferredUnable, Chatter.Chat.ChatLines.Last.Text)
        Assert.True(Chatter.TalkingToMe)
        ' Nor may a chat that is not mine be transferred.
        Assert.False(Server.TransferChatToQueue(New clsChattingVisitor(Server), 1))
    End Sub

    <Fact>
    Public Sub A_monitor_asked_for_sees_the_chat_and_its_lines_whispers_to_its_operator_and_takes_it_over()
        LogIn()
        Dim Sue As clsServer = OtherOperator("sue", "watch")
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Carol.Say("I need a refund")
        ' The visitor's line must reach this client before monitoring starts; the test then checks
        ' that the monitor receives it as an earlier line.
        Assert.Equal("I need a refund", WaitFor("ChatLineReceived"))

        ' Sue's own copy is fetched first, because StartMonitor and the later calls take her
        ' client's object.
        Dim Watched As clsChattingVisitor = ChatOf(Sue, Chatter)
        Assert.True(Server.RequestMonitor(Chatter))
        Dim Asked As clsEventNotification = CType(Seen("sue.Notification"), clsEventNotification)
        Assert.Equal(clsEventNotification.ePopupType.PopupTypeMonitorRequest, Asked.PopupType)
        ' The notification's Link carries the chat's ChatUID, which tells the asked operator which
        ' chat to watch.
        Assert.Equal(Chatter.ChatUID, Asked.Link)
        Assert.True(Sue.StartMonitor(Watched))
        ' Assert.Same shows that the accepted event hands over the very copy sue started
        ' monitoring.
        Assert.Same(Watched, Seen("sue.ChatMonitorAccepted"))
        ' @MONITOREDCHAT brings the lines so far.
        Assert.True(SpinWait.SpinUntil(Function() Watched.Chat.ChatLines.Any(Function(l) l.Text = "I need a refund"), 10000))
        ' This client's copy learns who monitors it, by display name.
        Assert.True(SpinWait.SpinUntil(Function() Chatter.MonitoredByName = "Sue King", 10000))
        Carol.Say("Order 42")
        ' EndsWith allows text in front of the visitor's words on the monitor's line.
        Assert.EndsWith("Order 42", CType(Seen("sue.ChatLineReceived"), clsChatLine).Text)

        Assert.True(Sue.SendWhisper(Watched, "Offer a voucher"))
        ' The whisper arrives here as a line of the monitored chat, flagged Whispered, so it is
        ' kept apart from what the visitor sees.
        Seen("ChatLineReceived", Function(Text) CStr(Text) = "Offer a voucher")
        Assert.True(Chatter.Chat.ChatLines.Last.Whispered)

        ' Taking over turns sue from monitor into the chat's operator: her copy gets ChatAccepted,
        ' the visitor sees her join, and this client's copy is flagged as acquired.
        Assert.True(Sue.AquireChat(Watched))
        Assert.Same(Watched, Seen("sue.ChatAccepted"))
        Carol.ReadUntil("Sue King has joined the chat.")
        Assert.True(SpinWait.SpinUntil(Function() Chatter.Chat.IsChatWasAquired, 10000))
    End Sub

    <Fact>
    Public Sub Monitoring_needs_the_train_right_and_another_operators_chat()
        LogIn()
        Dim Sue As clsServer = OtherOperator("sue", "watch")
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Carol"))
        ' Ann has no CanTrain right; Sue may not monitor a chat she holds herself.
        Assert.False(Server.StartMonitor(Chatter))
        Assert.False(Server.AquireChat(Chatter))
        Dim Watched As clsChattingVisitor = ChatOf(Sue, Chatter)
        ' This changes only sue's local copy, making the chat look held by herself. StartMonitor
        ' then refuses, since only another operator's chat may be monitored.
        Watched.TalkingToConnection = Sue.ServerLicence.MyConnection
        Assert.False(Sue.StartMonitor(Watched))
    End Sub

    <Fact>
    Public Sub A_supervisor_sets_another_operators_status_and_closes_their_session()
        LogIn()
        Dim Sue As clsServer = OtherOperator("sue", "watch")
        ' Each client must list the other before a clsConnectedUser can be passed as a target.
        Assert.True(SpinWait.SpinUntil(Function() Sue.ConnectedUsers.ConnectedUserFromUserName("ann") IsNot Nothing AndAlso Server.ConnectedUsers.ConnectedUserFromUserName("sue") IsNot Nothing, 10000))
        ' Ann is no supervisor.
        Assert.False(Server.SetOtherOperatorStatus(Server.ConnectedUsers.ConnectedUserFromUserName("sue"), clsServer.opStatus.Away))
        Assert.False(Server.KickOtherOperator(Server.ConnectedUsers.ConnectedUserFromUserName("sue")))

        Dim Ann As clsConnectedUser = Sue.ConnectedUsers.ConnectedUserFromUserName("ann")
        Assert.True(Sue.SetOtherOperatorStatus(Ann, clsServer.opStatus.Away))
        ' The recorded status is an Integer, and Contains compares boxed objects, so the enum is
        ' converted with CInt first; a boxed enum value would never equal the boxed Integer.
        Assert.True(SpinWait.SpinUntil(Function() SeenSoFar("MyStatusChanged").Contains(CInt(clsServer.opStatus.Away)), 10000))
        Assert.True(SpinWait.SpinUntil(Function() Ann.Status = clsServer.opStatus.Away, 10000))

        Assert.True(Sue.KickOtherOperator(Ann))
        ' The closed operator gets a message naming the supervisor by display name, then this
        ' client disconnects, and sue's list drops "ann".
        Assert.Equal("Your user session has been closed by Sue King", Seen("UserMessageReceived"))
        WaitFor("Disconnected")
        Assert.Equal("ann", Seen("sue.ConnectedUserRemoved"))
    End Sub

    <Fact>
    Public Sub A_listening_operator_gets_the_lines_of_chats_they_are_not_in()
        LogIn()
        Dim Sue As clsServer = OtherOperator("sue", "watch")
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        AcceptedChat(Carol)
        Sue.OperatorListenMode = True
        ' A status change after it shows the server has read @STARTLISTENING.
        Sue.OperatorStatus = clsServer.opStatus.Busy
        ' The status change reaching this client's operator list is the sign that the server has
        ' handled the earlier mode switch too.
        Assert.True(SpinWait.SpinUntil(Function() HasOperator("sue", Function(o) o.Status = clsServer.opStatus.Busy), 10000))
        Carol.Say("Is anyone there?")
        ' Sue holds no part in Carol's chat, yet in listen mode she receives the visitor's line
        ' text.
        Assert.Equal("Is anyone there?", Seen("sue.ChattingVisitorListeningUpdated"))
    End Sub

    <Fact>
    Public Sub An_operator_chats_earlier_lines_come_from_the_server_a_page_at_a_time()
        ' This test logs in as sue, the account that keeps operator chats, so the server has that
        ' chat's lines to return.
        LogIn(UserName:="sue", Password:="watch")
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Assert.True(SpinWait.SpinUntil(Function() Server.ConnectedUsers.ConnectedUserFromUserName("bob") IsNot Nothing, 10000))
        Dim WithBob As clsChattingVisitor = Server.ChattingVisitors.AddChatWithOperator(Server.ConnectedUsers.ConnectedUserFromUserName("bob"), True)
        Assert.True(Server.SendChatMessage(WithBob, "Can you take the next chat?"))
        Assert.Equal("Can you take the next chat?", CType(Seen("bob.ChatLineReceived"), clsChatLine).Text)

        ' The local lines are cleared so that any line found afterwards must have come from the
        ' server's page.
        WithBob.Chat.ChatLines.Clear()
        Assert.True(Server.SendGetOperatorChatLines(WithBob))
        Assert.Same(WithBob, Seen("ChatOperatorPreviousLinesReceived"))
        ' The first page holds exactly the one sent line, and it is marked as both an operator
        ' line and an earlier line.
        Dim Earlier As clsChatLine = WithBob.Chat.ChatLines.Single
        Assert.Equal("Can you take the next chat?", Earlier.Text)
        Assert.True(Earlier.IsOperator And Earlier.IsPreviousOperatorLine)
        ' The next page is empty: every line is loaded.
        Assert.True(Server.SendGetOperatorChatLines(WithBob))
        Assert.True(SpinWait.SpinUntil(Function() WithBob.IsOtherOperatorLoadedAllLines, 10000))
        ' A visitor's chat has no operator lines to page.
        Dim Chatter As New clsChattingVisitor(Server)
        ' A visitor chat has no operator lines to page, so the call returns False and marks
        ' everything as already loaded.
        Assert.False(Server.SendGetOperatorChatLines(Chatter))
        Assert.True(Chatter.IsOtherOperatorLoadedAllLines)
    End Sub

    <Fact>
    Public Sub A_super_admin_gets_the_server_status_its_log_and_its_settings()
        LogIn(UserName:="root", Password:="admin")
        ' The status comes at login (from 1.8).
        Seen("ServerStatusReceived")
        Assert.Equal("ChatServer stand-in", Server.ServerStatus.Application)
        ' Dictionary order is not guaranteed, so the site keys are sorted before comparing.
        Assert.Equal({1, 2}, Server.ServerStatus.Sites.Keys.OrderBy(Function(k) k))
        Assert.Equal("Example Help", Server.ServerStatus.Sites(2).SiteName)

        Assert.True(Server.SuperAdminRequestLog())
        Assert.Contains("Root Admin logged in", CStr(Seen("ServerLogInitialReceived")))
        Assert.True(Server.SuperAdminAddToLog("Backup <done>"))
        ' The added text comes back HTML-escaped, with "<" as "&lt;" and ">" as "&gt;", after the
        ' admin's display name and a colon.
        Assert.Contains("Root Admin: Backup &lt;done&gt;", CStr(Seen("ServerLogReceived")))

        ' The raw command blocks until its reply arrives. The same text is also raised as
        ' ServerSettingsReceived, which is checked next.
        Dim Settings As String = Server.SuperAdminSendCustomCommandAndWait("@GETGLOBAL")
        Assert.Contains("tcpport=" & ChatServer.TcpPort.ToString, Settings)
        Assert.Equal(Settings, Seen("ServerSettingsReceived"))
    End Sub

    <Fact>
    Public Sub Super_admin_commands_are_not_sent_without_the_right()
        LogIn()
        ' Without the super-admin right, every super-admin call refuses before sending. The custom
        ' command returns an empty string, and no status event is recorded.
        Assert.False(Server.CanSendSuperAdminCommands)
        Assert.False(Server.SuperAdminRequestServerStatus())
        Assert.False(Server.SuperAdminRequestLog())
        Assert.Equal("", Server.SuperAdminSendCustomCommandAndWait("@GETGLOBAL"))
        Assert.Empty(SeenSoFar("ServerStatusReceived"))
    End Sub

End Class
