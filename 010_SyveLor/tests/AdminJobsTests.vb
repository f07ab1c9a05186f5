Imports System.Threading
Imports SyveLor

' Every clsServer makes itself Globals.ThisServer (one for the whole process), which the previous
' chats, users and canned responses read: the test classes, each with its own, must run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Previous chats, user reports, users and administration through clsServer against
''' stubs/ChatServer, on a server with Version19 and an administrator dee besides ann and bob.
''' </summary>
Public Class AdminJobsTests
    Inherits StandInServer

    ''' <summary>
    ''' The base class is given the server's settings: a capabilities list with Version18, Version19
    ''' and SendClientOptions, a webport setting of 0, and a user line adding dee with Admin and
    ''' Supervisor. The older-server class below passes no capabilities, and the two classes are
    ''' compared on that.
    ''' </summary>
    Public Sub New()
        MyBase.New("capabilities=Version18,Version19,SendClientOptions", "webport=0", "user=dee|opensesame|Dee Park|Sales|NYNNNNNYNYNN|Admin=True;Supervisor=True")
        ' Each handler passes the event's payload to Record under the event's name, so WaitFor
        ' with that name returns it. For example, WaitFor("ChatUIDDeleted") returns the deleted
        ' chat's UID. Names such as ChatLineReceived, ChatRequest and UserErrorMessageReceived are
        ' waited for but not recorded here.
        AddHandler Server.ChatPreviousListReceived, Sub(x, Site) Record("ChatPreviousListReceived", Site)
        AddHandler Server.ChatPreviousListSingleReceived, Sub(x, Chat) Record("ChatPreviousListSingleReceived", Chat)
        AddHandler Server.ChatPreviousReceived, Sub(x, Chat) Record("ChatPreviousReceived", Chat)
        AddHandler Server.ChatUIDDeleted, Sub(x, ChatUID) Record("ChatUIDDeleted", ChatUID)
        AddHandler Server.ReportReceived, Sub(x, Results) Record("ReportReceived", Results)
        ' UsersUpdated has no payload, so Nothing is recorded; the tests only wait for it to
        ' happen.
        AddHandler Server.UsersUpdated, Sub() Record("UsersUpdated", Nothing)
        AddHandler Server.ChatUploadComplete, Sub(x, Chatter) Record("ChatUploadComplete", Chatter)
        AddHandler Server.ChatSearchReceived, Sub(x, Site) Record("ChatSearchReceived", Site)
    End Sub

    ' Dee talks to a visitor Carol and ends the chat; returns the previous chat it became.
    Private Function EndedChat() As clsPreviousChat
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Server.SendChatMessage(Chatter, "Hello Carol")
        ' Carol reads until the operator's line reaches her before she answers. This fixes the
        ' transcript order that is asserted later: "Hello Carol" first, then her question.
        Carol.ReadUntil("Hello Carol")
        Carol.Say("Where is my order?")
        ' Waiting for her line at the operator's side puts it in the chat before EndChat ends the
        ' chat.
        WaitFor("ChatLineReceived")
        Assert.True(Server.EndChat(Chatter))
        ' The ended chat comes back as ChatPreviousListSingleReceived carrying the
        ' clsPreviousChat. The callers compare this very object with Assert.Same.
        Return CType(WaitFor("ChatPreviousListSingleReceived"), clsPreviousChat)
    End Function

    ' Another operator's clsServer, logged in and past its start-up.
    Private Shadows Function OtherOperator(UserName As String, Password As String, Optional Messages As Concurrent.ConcurrentQueue(Of String) = Nothing) As clsServer
        Dim Other As New clsServer With {.UseSynchronizationContext = False}
        ' AllSitesUpdated is taken as the end of start-up. Its handler sets the event, so WaitOne
        ' returns as soon as start-up is done, or fails after 10 seconds with the user's name.
        Dim Started As New ManualResetEvent(False)
        AddHandler Other.AllSitesUpdated, Sub() Started.Set()
        If Messages IsNot Nothing Then AddHandler Other.UserMessageReceived, Sub(x, Text) Messages.Enqueue(Text)
        ' The last argument is the user name again. Elsewhere, Bob.Connect passes "Bob Stone" in
        ' that place.
        Assert.True(Other.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", UserName, Password, UserName))
        Assert.True(Started.WaitOne(10000), "No start-up for " & UserName)
        Return Other
    End Function

#Region "Previous chats"

    <Fact>
    Public Sub An_ended_chat_becomes_a_previous_chat_with_its_lines_visit_and_transcript()
        ' The tests that need supervisor or administrator work log in as dee, who was given Admin
        ' and Supervisor in the constructor.
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Chat As clsPreviousChat = EndedChat()
        ' The chat is kept in site "1"'s PreviousChats, keyed by its ChatUID, as the same object
        ' that the event carried.
        Assert.Same(Chat, Server.Sites("1").PreviousChats(Chat.ChatUID))
        ' TakenByUser holds dee's full name and WantsDept holds her department, both taken from
        ' her user line.
        Assert.Equal({"Carol", "Dee Park", "Sales"}, {Chat.VisitorName, Chat.TakenByUser, Chat.WantsDept})
        Assert.False(Chat.Missed)

        ' Its lines follow as @PREVCHAT and make the transcript.
        Assert.Same(Chat, WaitFor("ChatPreviousReceived"))
        ' ChatLines keeps the two lines in the order they were said. IsOperator is True only for
        ' Dee's greeting.
        Assert.Equal({"Hello Carol", "Where is my order?"}, Chat.Chat.ChatLines.Select(Function(l) l.Text))
        Assert.Equal({True, False}, Chat.Chat.ChatLines.Select(Function(l) l.IsOperator))
        Assert.Contains("Dee Park", Chat.ToText)

        ' Asking for the visit detail is answered with another ChatPreviousReceived for the same
        ' object, after which VisitDetailReceived is set.
        Server.RequestVisitDetailForPreviousChat(Chat)
        Assert.Same(Chat, WaitFor("ChatPreviousReceived"))
        Assert.True(Chat.Chat.VisitDetailReceived)

        ' The arguments are the recipient, the sender and an empty last string. The mail is looked
        ' for in the ChatServer's SentTranscripts until exactly one mail is there.
        Assert.True(Server.SendTranscriptPreviousChat(Chat, "carol@example.com", "dee@shop.example", ""))
        Dim Mail As Net.Mail.MailMessage = WaitForList(Function() ChatServer.SentTranscripts, Function(m) m.Length > 0).Single
        Assert.Equal("carol@example.com", Mail.To.Single.Address)
        Assert.Equal(Chat.TranscriptSubject, Mail.Subject)
        Assert.Contains("Carol: Where is my order?", Mail.Body)
        ' With no address given, the chat's contact email is used.
        Chat.ContactEmail = "carol@shop.example"
        ' The recipient is empty this time, so the mail goes to ContactEmail. It is the second
        ' recorded mail, index 1, once there are two.
        Assert.True(Server.SendTranscriptPreviousChat(Chat, "", "dee@shop.example", ""))
        Assert.Equal("carol@shop.example", WaitForList(Function() ChatServer.SentTranscripts, Function(m) m.Length = 2)(1).To.Single.Address)
    End Sub

    <Fact>
    Public Sub A_login_gets_the_chats_that_ended_before_it()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Chat As clsPreviousChat = EndedChat()

        Dim Lists As New Concurrent.ConcurrentQueue(Of clsSite)
        Dim Bob As New clsServer With {.UseSynchronizationContext = False}
        AddHandler Bob.ChatPreviousListReceived, Sub(x, Site) Lists.Enqueue(Site)
        ' Bob logs in only after dee's chat has ended, so the chat can reach him only through his
        ' start-up data.
        Assert.True(Bob.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "bob", "letmein", "Bob Stone"))
        Try
            Assert.True(SpinWait.SpinUntil(Function() Bob.Sites("1") IsNot Nothing AndAlso Bob.Sites("1").PreviousChats(Chat.ChatUID) IsNot Nothing, 10000))
            Dim Seen As clsPreviousChat = Bob.Sites("1").PreviousChats(Chat.ChatUID)
            Assert.Equal("Dee Park", Seen.TakenByUser)
            ' This test ended one chat today, so the count for today is 1.
            Assert.Equal(1, Bob.Sites("1").PreviousChats.CountForDate(Today))
            ' The list's event follows the chats it brings.
            Assert.True(SpinWait.SpinUntil(Function() Lists.Contains(Bob.Sites("1")), 10000))
            ' The chat's detail is received later than the chat itself, so it is polled
            ' separately.
            Assert.True(SpinWait.SpinUntil(Function() Seen.ChatDetailReceived, 10000))
        Finally
            ' Bob is disconnected in Finally, so his connection to the ChatServer ends even when
            ' an assertion fails.
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub A_chat_no_operator_took_is_kept_as_missed()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Erin As TestVisitor = NewVisitor("help.example", "Erin")
        ' "/chat" asks for a chat, and "/quit" leaves before any operator accepts it.
        Erin.Say("/chat")
        WaitFor("ChatRequest")
        Erin.Say("/quit")
        Dim Chat As clsPreviousChat = CType(WaitFor("ChatPreviousListSingleReceived"), clsPreviousChat)
        ' A chat that no operator accepted is Missed, with no TakenByUser and 0 seconds of
        ' chatting.
        Assert.True(Chat.Missed)
        Assert.Equal("", Chat.TakenByUser)
        Assert.Equal(0, Chat.ChattedForSeconds)
        ' A new missed chat marks today's chats to be asked for again.
        Assert.True(SpinWait.SpinUntil(Function() Server.MissedChats.MissedChatFromChatUID(Chat.ChatUID) IsNot Nothing, 10000))
        ' Erin came from help.example, and the reload flag is checked on site "2".
        Assert.True(Server.Sites("2").PreviousChatsTodayNeedReload)
    End Sub

    <Fact>
    Public Sub The_chat_search_web_service_finds_the_chats_with_the_text()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Chat As clsPreviousChat = EndedChat()
        ' The arguments are the user name, password, site 1, a date range of today only, and the
        ' text to search for. The answer comes as ChatSearchReceived with the site, whose
        ' ChatSearchResults hold the chats found.
        Server.CannedWebServices.ChatSearchCompressedAsync("dee", "opensesame", 1, Today, Today, "my order")
        Dim Found As clsPreviousChat = CType(WaitFor("ChatSearchReceived"), clsSite).ChatSearchResults.Single
        Assert.Equal({Chat.ChatUID, "Carol", "Dee Park"}, {Found.ChatUID, Found.VisitorName, Found.TakenByUser})
        Assert.True(Found.IsFromSearch)

        ' Text no chat holds finds none; a wrong password is told as an error.
        Server.CannedWebServices.ChatSearchCompressedAsync("dee", "opensesame", 1, Today, Today, "refund")
        Assert.Empty(CType(WaitFor("ChatSearchReceived"), clsSite).ChatSearchResults)
        ' With a wrong password the answer is an error message rather than an empty search result.
        Server.CannedWebServices.ChatSearchCompressedAsync("dee", "wrong", 1, Today, Today, "")
        Assert.Contains("The user name or password is not valid.", CStr(WaitFor("UserErrorMessageReceived")))
    End Sub

    <Fact>
    Public Sub A_supervisor_deletes_previous_chats_for_every_operator()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Chat As clsPreviousChat = EndedChat()
        ' An empty ChatUID is refused with False.
        Assert.False(Server.DeleteChats(Server.Sites("1"), ""))
        Assert.True(Server.DeleteChats(Server.Sites("1"), Chat.ChatUID))
        ' The deletion is confirmed by ChatUIDDeleted with the UID, and the chat is gone from the
        ' local list.
        Assert.Equal(Chat.ChatUID, WaitFor("ChatUIDDeleted"))
        Assert.Null(Server.Sites("1").PreviousChats(Chat.ChatUID))
        ' Today's chats are then due to be asked for again.
        Assert.True(Server.Sites("1").PreviousChatsTodayNeedReload)

        ' The server no longer has it: a later login gets no chats.
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Try
            ' OtherOperator returns only after start-up, so Bob's site "1" holds all the previous
            ' chats he was sent.
            Assert.Null(Bob.Sites("1").PreviousChats(Chat.ChatUID))
        Finally
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub Only_a_supervisor_may_delete_chats()
        LogIn()
        ' The default login is not a supervisor, so DeleteChats returns False.
        Assert.False(Server.MyConnectedUser.IsSupervisor)
        Assert.False(Server.DeleteChats(Server.Sites("1"), "any"))
    End Sub

#End Region

#Region "User reports"

    <Fact>
    Public Sub A_report_counts_the_chats_of_the_site_and_dates_asked_for()
        LogIn(UserName:="dee", Password:="opensesame")
        ' dee's login brings two reports, and the test waits until both are listed. The chat is
        ' ended afterwards, so the report has that chat to count.
        Dim Reports As clsUserReport() = WaitForList(Function() Server.UserReports.List, Function(r) r.Length = 2)
        EndedChat()
        Dim PerOperator As clsUserReport = Reports.Single(Function(r) r.Name = "Chats per operator")
        ' The report is run for site key "1", from today to today.
        PerOperator.ExecuteSiteKey = "1"
        PerOperator.ExecuteFromDate = Today
        PerOperator.ExecuteToDate = Today
        Assert.True(Server.RequestReport(PerOperator))
        Dim Results As clsUserReportResultSet = CType(WaitFor("ReportReceived"), clsUserReportResultSet)
        Assert.Same(PerOperator, Results.ThisReport)
        ' RequestingData is clear once the result set has come back.
        Assert.False(PerOperator.RequestingData)
        Assert.Equal("", Results.LastError)
        Assert.Equal({"Operator", "Chats", "Average wait"}, Results.ColumnNames)
        ' Result lines are tab-separated columns. Cutting each line at its last tab drops the
        ' "Average wait" value, leaving "Dee Park" and the count 1.
        Assert.Equal({"Dee Park" & vbTab & "1"}, Results.Lines.Select(Function(l) l.Substring(0, l.LastIndexOf(vbTab))))

        ' Another day has none.
        PerOperator.ExecuteFromDate = Today.AddDays(-3)
        ' A range that ends yesterday holds no chats, so the result has no lines.
        PerOperator.ExecuteToDate = Today.AddDays(-1)
        Server.RequestReport(PerOperator)
        Assert.Empty(CType(WaitFor("ReportReceived"), clsUserReportResultSet).Lines)
    End Sub

    <Fact>
    Public Sub Reports_need_the_right_to_view_them()
        LogIn()
        ' The default user gets no reports listed.
        Assert.Empty(Server.UserReports.List)
        ' A request all the same is refused by the server, not answered.
        Dim Report As New clsUserReport With {.ID = 1, .ExecuteSiteKey = "1"}
        Server.UserReports.Add(Report)
        ' RequestReport still returns True, because the request goes out. The refusal arrives as a
        ' ReportReceived whose LastError holds the server's text and which has no data.
        Assert.True(Server.RequestReport(Report))
        Dim Results As clsUserReportResultSet = CType(WaitFor("ReportReceived"), clsUserReportResultSet)
        Assert.Equal("You may not view reports.", Results.LastError)
        Assert.False(Results.HasData)
    End Sub

#End Region

#Region "Users and administration"

    <Fact>
    Public Sub An_administrator_adds_a_user_who_can_then_log_in_and_deletes_them()
        LogIn(UserName:="dee", Password:="opensesame")
        ' The user list must arrive before bob can be looked up in it.
        WaitFor("UsersUpdated")
        Assert.NotNull(Server.Users.UserForUsername("bob"))
        ' IsNew marks Cat as a user to add. The CanChat right is set before sending, and her own
        ' login later shows it.
        Dim Cat As New clsUser With {.IsNew = True, .UserName = "cat", .Password = "meowmeow", .FullName = "Cat Vine", .Department = "Support", .Email = "cat@shop.example"}
        Cat.Rights.CanChat = True
        Assert.True(Server.SendUser(Cat))
        WaitFor("UsersUpdated")
        ' The list keeps the very object that was sent, and the ChatServer's stored settings hold
        ' her email.
        Assert.Same(Cat, Server.Users.UserForUsername("cat"))
        Assert.Equal("cat@shop.example", ChatServer.Settings.Users.Single(Function(u) u.UserName = "cat").Values("Email"))

        Dim Other As clsServer = OtherOperator("cat", "meowmeow")
        Try
            Assert.Equal("Cat Vine", Other.MyConnectedUser.MyName)
            Assert.True(Other.MyConnectedUser.Rights.CanChat)
        Finally
            Other.Disconnect()
        End Try

        ' The local list drops Cat at once, while the ChatServer's settings are polled until she
        ' is gone.
        Assert.True(Server.DeleteUser(Cat))
        Assert.Null(Server.Users.UserForUsername("cat"))
        WaitForList(Function() ChatServer.Settings.Users, Function(Users) Not Users.Any(Function(u) u.UserName = "cat"))
    End Sub

    <Fact>
    Public Sub Work_periods_and_user_groups_are_kept_by_the_server()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Period As New clsWorkPeriod With {.IsNew = True, .Description = "Weekdays"}
        ' The time is sent as "10:00" and comes back from the server as "10:00:00".
        Period.FirstPeriodStart(6) = "10:00"
        Assert.True(Server.SendWorkPeriod(Period))
        ' The list comes again after each change (@PUTWORKPERIOD, @GETWORKPERIODS and the @USERS that
        ' follows), each time built anew.
        Dim Kept As clsWorkPeriod = WaitForList(Function() Server.WorkPeriods.List, Function(p) p.Length = 1).Single
        ' The ID "1" and CreatedByUser "dee" are filled in by the server, not by the object that
        ' was sent.
        Assert.Equal({"1", "Weekdays", "dee", "10:00:00"}, {Kept.ID, Kept.Description, Kept.CreatedByUser, Kept.FirstPeriodStart(6)})

        ' The group refers to the kept period by its ID, and the server returns it as "1".
        Dim Group As New clsUserGroup With {.IsNew = True, .GroupName = "Night shift", .WorkPeriodID = Kept.ID}
        Assert.True(Server.SendUserGroup(Group))
        Dim KeptGroup As clsUserGroup = WaitForList(Function() Server.UserGroups.Dictionary.Values, Function(g) g.Length = 1).Single
        Assert.Equal({"1", "Night shift", "1"}, {KeptGroup.GroupID, KeptGroup.GroupName, KeptGroup.WorkPeriodID})

        Assert.True(Server.DeleteUserGroup(KeptGroup))
        Assert.True(Server.DeleteWorkPeriod(Kept))
        Assert.True(SpinWait.SpinUntil(Function() Server.WorkPeriods.Count = 0 AndAlso Server.UserGroups.Count = 0, 10000))

        ' The server has them no more: a new login of dee, once the server has read the deletions (a
        ' status change after them shows it has), gets empty lists.
        Server.OperatorStatus = clsServer.opStatus.Busy
        Assert.True(SpinWait.SpinUntil(Function() HasOperator("dee", Function(o) o.Status = clsServer.opStatus.Busy), 10000))
        Dim Again As clsServer = OtherOperator("dee", "opensesame")
        Try
            Assert.True(SpinWait.SpinUntil(Function() Again.Users.Received, 10000))
            ' A count of zero is also the count before any list arrives, so it cannot be waited
            ' for. The pause gives the lists time to arrive before zero is asserted.
            Thread.Sleep(500)
            Assert.Equal(0, Again.WorkPeriods.Count)
            Assert.Equal(0, Again.UserGroups.Count)
        Finally
            Again.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub Changing_users_needs_the_right_to_save_settings()
        LogIn()
        ' The default user lacks the right, so all three calls return False.
        Assert.False(Server.SendUser(New clsUser With {.IsNew = True, .UserName = "cat", .Password = "meowmeow"}))
        Assert.False(Server.SendWorkPeriod(New clsWorkPeriod With {.IsNew = True}))
        Assert.False(Server.SendBroadcastMessage("Hello"))
        ' The stored users stay at three: ann, bob and dee.
        Assert.Equal(3, ChatServer.Settings.Users.Count)
    End Sub

    <Fact>
    Public Sub A_broadcast_reaches_the_other_operators()
        Dim Messages As New Concurrent.ConcurrentQueue(Of String)
        ' Bob connects first and collects every UserMessageReceived text into Messages.
        Dim Bob As clsServer = OtherOperator("bob", "letmein", Messages)
        Try
            LogIn(UserName:="dee", Password:="opensesame")
            ' An empty broadcast is refused with False.
            Assert.False(Server.SendBroadcastMessage(""))
            Assert.True(Server.SendBroadcastMessage("Lunch at one"))
            Assert.True(SpinWait.SpinUntil(Function() Messages.Count > 0, 10000))
            ' Bob receives the text prefixed with the sender's full name and a colon.
            Assert.Equal({"Dee Park: Lunch at one"}, Messages)
        Finally
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub A_new_password_and_client_options_hold_at_the_next_login()
        LogIn(UserName:="dee", Password:="opensesame")
        ' A wrong old password makes the change fail with False.
        Assert.False(Server.OperatorChangePassword("wrong", "topsecret"))
        ' The options go first: the new password at the server then shows it has read both.
        Assert.True(Server.OperatorSetOptions("sound=off" & vbTab & "lines=20"))
        Assert.True(Server.OperatorChangePassword("opensesame", "topsecret"))
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.Settings.Users.Single(Function(u) u.UserName = "dee").Password = "topsecret", 10000))

        Dim Again As clsServer = OtherOperator("dee", "topsecret")
        Try
            ' A new login of dee gets back the options exactly as set, tab included, and keeps her
            ' Admin right.
            Assert.Equal("sound=off" & vbTab & "lines=20", Again.MyConnectedUser.ClientOptions)
            Assert.True(Again.MyConnectedUser.Rights.Admin)
        Finally
            Again.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub A_file_uploaded_in_a_chat_joins_the_operators_uploaded_files()
        LogIn(UserName:="dee", Password:="opensesame")
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Carol"))
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath, "price list.txt")
        ' "Tea 2.50" is eight ASCII characters, so the Size asserted below is 8.
        IO.File.WriteAllText(Path, "Tea 2.50")
        Try
            ' UploadFile is given the path with backslashes in place of slashes, and FileName
            ' still comes out as "price list.txt".
            Assert.True(Server.UploadFile(Chatter, Path.Replace("/", "\")))
            Assert.Same(Chatter, WaitFor("ChatUploadComplete"))
            Dim Uploaded As clsUserUploadedFile = WaitForList(Function() Server.UserUploadedFiles.List, Function(f) f.Length = 1).Single
            Assert.Equal({"price list.txt", "dee"}, {Uploaded.FileName, Uploaded.UploadedByUser})
            Assert.Equal(8, Uploaded.Size)
            ' The stored name ends with an underscore followed by the original file name.
            Assert.EndsWith("_price list.txt", Uploaded.HashedFileName)
            Assert.Equal(1, Uploaded.SiteKey)
        Finally
            ' The temporary file is deleted in Finally whether or not the assertions pass.
            IO.File.Delete(Path)
        End Try
    End Sub

#End Region

End Class

''' <summary>The same administrator on a server without Version19 and SendClientOptions.</summary>
Public Class AdminJobsOnOlderServerTests
    Inherits StandInServer

    Public Sub New()
        ' No capabilities argument is passed here. dee has SkillsList=1, and a skill line is also
        ' given.
        MyBase.New("user=dee|opensesame|Dee Park|Sales|NYNNNNNYNYNN|Admin=True;Supervisor=True;SkillsList=1", "skill=1|0|Orders|||")
        AddHandler Server.UsersUpdated, Sub() Record("UsersUpdated", Nothing)
    End Sub

    <Fact>
    Public Sub An_older_server_gets_no_reports_chat_deletion_or_client_options_and_the_short_user_list()
        LogIn(UserName:="dee", Password:="opensesame")
        ' A user joins the list before its fields are read: the list's event comes once they are.
        WaitFor("UsersUpdated")
        ' Without Version19 there are no reports, and deleting chats and setting options both
        ' return False.
        Assert.Empty(Server.UserReports.List)
        Assert.False(Server.DeleteChats(Server.Sites("1"), "any"))
        Assert.False(Server.OperatorSetOptions("sound=off"))
        ' Its user list has no skills, sites or work periods of a user.
        Assert.Equal("", Server.Users.UserForUsername("dee").SkillsList)
    End Sub

End Class
