Imports System.Threading
Imports SyveLor

''' <summary>
''' The operator's jobs of canned responses and the keywords they suggest, tickets, missed chats
''' and the sentiment of chat lines, through clsServer against stubs/ChatServer.
''' </summary>
Public Class ResponseJobsTests
    Inherits StandInServer

    ''' <summary>
    ''' cat has the rights string that the refused-response test shows ann lacking; canned 1 is a
    ''' bare subject later used as a parent, 3 has content and the keywords refund and money, and 4
    ''' and 5 are personal sign-offs owned by ann and cat.
    ''' </summary>
    Public Sub New()
        MyBase.New("user=cat|meow|Cat Ray|Sales|YYNNNNYNNNNN",
                   "canned=1|0||0|Greetings|||", "canned=3|0||0|Refunds|We refund within 5 days.|refund,money|",
                   "canned=4|0||-1|My sign-off|Thanks from Ann.||ann", "canned=5|0||-1|My sign-off|Thanks from Cat.||cat")
        ' ChatCannedResponsesReceived carries no value; the tests only count or await it.
        AddHandler Server.ChatCannedResponsesReceived, Sub() Record("ChatCannedResponsesReceived", Nothing)
        AddHandler Server.MissedChatUpdated, Sub(x, Missed) Record("MissedChatUpdated", Missed)
        AddHandler Server.MissedChatRemoved, Sub(x, ChatUID) Record("MissedChatRemoved", ChatUID)
        AddHandler Server.ChatUIDUpdated, Sub(x, ChatUID) Record("ChatUIDUpdated", ChatUID)
        AddHandler Server.UserMessageReceived, Sub(x, Text) Record("UserMessageReceived", Text)
    End Sub

    ' A visitor asks to chat and leaves before anyone takes the chat.
    Private Function MissedChat() As clsChatMissed
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        Visitor.Say("/chat Sales")
        WaitFor("ChatRequest")
        ' Closing the visitor's connection after the request reached the operator but before any
        ' StartChat is what turns it into a missed chat.
        Visitor.Dispose()
        ' WaitFor skips the events in between, so this is the first MissedChatUpdated after the
        ' request.
        Return CType(WaitFor("MissedChatUpdated"), clsChatMissed)
    End Function

    <Fact>
    Public Sub Canned_responses_arrive_after_login_with_only_my_own_personal_ones_and_follow_a_super_admins_changes()
        LogIn(UserName:="cat", Password:="meow")
        ' With the fetch at login on, the responses arrive on their own shortly after login; the
        ' wait covers that asynchronous arrival.
        Assert.True(SpinWait.SpinUntil(Function() SeenSoFar("ChatCannedResponsesReceived").Any, 10000))
        Dim Responses As clsCannedResponses = Server.CannedResponses
        Assert.Equal("Refunds", Responses.ResponseFromID("3").Subject)
        Assert.True(Responses.ResponseFromID("5").IsMyCanned)
        ' Response 4 belongs to ann, so cat's list never holds it, while her own 5 is there and
        ' marked as hers.
        Assert.Null(Responses.ResponseFromID("4"))

        ' The content holds <, & and a line feed to show they come back unchanged after travelling
        ' inside the XML of the command.
        Dim Update As New clsCannedUpdateInfo With {.Subject = "Opening hours", .Content = "9 to 5 <weekdays>" & vbLf & "& Saturdays", .Keywords = "hours"}
        Assert.True(Server.SuperAdminSendCustomCommand("@CANNEDRESPONSEUPDATE:" & Update.XML))
        WaitFor("ChatCannedResponsesReceived")
        ' No CannedID is given, so this adds a response; the test expects it under ID 6, after the
        ' settings' 1, 3, 4 and 5.
        Assert.Equal("9 to 5 <weekdays>" & vbLf & "& Saturdays", Responses.ResponseFromID("6").Response)

        Assert.True(Server.SuperAdminSendCustomCommand("@CANNEDRESPONSEDELETE:3"))
        WaitFor("ChatCannedResponsesReceived")
        ' Deleting 3 leaves the new response where it was added, at the top under Root.
        Assert.Null(Responses.ResponseFromID("3"))
        Assert.Same(Responses.Root, Responses.ResponseFromID("6").Parent)

        ' "Opening hours" moves from the top to "Greetings".
        Dim Hours As clsCannedResponse = Responses.ResponseFromID("6")
        ' Giving CannedID 6 updates the existing response instead of adding one, and
        ' ParentCannedID 1 moves it under Greetings.
        Assert.True(Server.SuperAdminSendCustomCommand("@CANNEDRESPONSEUPDATE:" & New clsCannedUpdateInfo With {.CannedID = 6, .ParentCannedID = 1, .Subject = "Opening hours"}.XML))
        WaitFor("ChatCannedResponsesReceived")
        ' Hours was taken before the move, so Assert.Same shows the update changes that object in
        ' place rather than replacing it.
        Assert.Same(Responses.ResponseFromID("1"), Hours.Parent)
        Assert.DoesNotContain(Hours, Responses.Root.Children)
    End Sub

    <Fact>
    Public Sub Without_the_fetch_at_login_canned_responses_wait_for_GetCannedResponses_and_a_change_needs_a_subject()
        ' Set before LogIn so that no fetch follows the login; Received stays False until
        ' GetCannedResponses asks.
        Server.GetCannedResponsesAfterLoginEnabled = False
        LogIn(UserName:="cat", Password:="meow")
        Assert.False(Server.CannedResponses.Received)
        Server.GetCannedResponses()
        WaitFor("ChatCannedResponsesReceived")
        Assert.Equal("Refunds", Server.CannedResponses.ResponseFromID("3").Subject)

        Assert.True(Server.SuperAdminSendCustomCommand("@CANNEDRESPONSEUPDATE:" & New clsCannedUpdateInfo With {.Content = "No subject"}.XML))
        Assert.Equal("A canned response needs a subject.", WaitFor("UserMessageReceived"))
    End Sub

    <Fact>
    Public Sub A_visitors_line_suggests_the_words_a_canned_response_has_as_keywords()
        LogIn()
        Assert.True(SpinWait.SpinUntil(Function() SeenSoFar("ChatCannedResponsesReceived").Any, 10000))
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Visitor)
        ' money and refund are keywords of response 3; back is picked out as a keyword with no
        ' response.
        Visitor.Say("I would like my money back, the refund never came")
        WaitFor("ChatLineReceived")
        Dim Line As clsChatLine = Chatter.Chat.ChatLines.Last
        ' Sorted so the assert does not depend on the order in which the line's keywords are
        ' listed.
        Assert.Equal({"money", "refund"}, Line.KeyWords.Where(Function(k) k.HasCannedResponse).Select(Function(k) k.Word).OrderBy(Function(w) w))
        Assert.Contains(Line.KeyWords, Function(k) k.Word = "back" AndAlso Not k.HasCannedResponse)
        ' Only response 3 has a keyword starting with ref, and its Keywords keep the stored order
        ' refund,money.
        Assert.Equal({"refund", "money"}, Server.CannedResponses.ListContainingKeywordsBeginningWith("ref").Single.Keywords.Split(","c))
    End Sub

    <Fact>
    Public Sub The_sentiment_of_a_chat_follows_the_visitors_lines()
        LogIn()
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Visitor)
        Visitor.Say("Thank you, this is great, I love it and I am very happy")
        WaitFor("ChatLineReceived")
        Dim Happy As Integer = Chatter.SentimentScore
        ' The score is kept until the chat has another line: an operator's line keeps the visitor's next one apart.
        Assert.True(Server.SendChatMessage(Chatter, "I am sorry to hear that"))
        Visitor.Say("This is terrible. I hate it, the service is awful and I am angry")
        WaitFor("ChatLineReceived")
        ' The failure message shows both scores.
        Assert.True(Chatter.SentimentScore < Happy, Chatter.SentimentScore.ToString & " after " & Happy.ToString)
    End Sub

    <Fact>
    Public Sub A_ticket_sent_for_a_chat_is_listed_counted_and_kept_out_of_other_views()
        LogIn()
        Dim Missed As clsChatMissed = MissedChat()
        Missed.PreviousChat.Ticket = New clsPreviousChatTicket With {.Subject = "Call Dee about the refund", .Important = True}
        ' The ticket rides on the missed chat's previous chat, so a missed chat is made first.
        Assert.True(Server.SendTicket(Missed.PreviousChat), SystemErrorLast)

        Assert.True(Server.GetTickets(), "GetTickets")
        Dim Site As clsSite = Server.Sites("1")
        ' Both the ticket and its single response must be in place, since they arrive on
        ' clsServer's own threads.
        Assert.True(SpinWait.SpinUntil(Function() Site.Tickets.Count = 1 AndAlso Site.Tickets(0).Responses.Count = 1, 10000), Site.Tickets.Count.ToString)
        Dim Ticket As clsTicket = Site.Tickets(0)
        Assert.Equal("Call Dee about the refund", Ticket.Subject)
        ' The creator is the logged-in operator's display name, ann's Ann Lee.
        Assert.Equal("Ann Lee", Ticket.CreatedByUser)
        Assert.Equal(5, Ticket.Priority)
        Assert.Equal(1, Server.Sites.TicketsCurrentViewTotal)

        Assert.True(Server.GetTicketCounts())
        Assert.True(SpinWait.SpinUntil(Function() Site.Tickets.CountTotal = 1 AndAlso Site.Tickets.CountNew = 1, 10000))

        ' A filter that matches nothing in the ticket's subject empties the view once GetTickets
        ' asks again.
        Server.Sites.TicketsFilter = "invoice"
        Server.GetTickets()
        Assert.True(SpinWait.SpinUntil(Function() Server.Sites.TicketsCurrentViewTotal = 0, 10000))
        ' A chat with no ticket details sends nothing.
        Assert.False(Server.SendTicket(New clsPreviousChat))
    End Sub

    <Fact>
    Public Sub A_missed_chat_is_responded_to_once_and_then_removed()
        LogIn(UserName:="cat", Password:="meow")
        Dim Missed As clsChatMissed = MissedChat()
        Assert.Equal("Dee", Missed.VisitorName)
        ' The object the event carried is the same one MissedChats holds under its ChatUID.
        Assert.Same(Missed, Server.MissedChats.MissedChatFromChatUID(Missed.ChatUID))

        Assert.True(Server.MissedChatResponseStarted(Missed))
        Assert.Equal("cat", CType(WaitFor("MissedChatUpdated"), clsChatMissed).ResponseStartedBy)
        Assert.True(Server.CallBackStart(Missed.Site, Missed.ChatUID, "555 0100", "Hello Dee"))
        Assert.Equal(Missed.ChatUID, WaitFor("ChatUIDUpdated"))
        Assert.Contains("was not placed", Missed.ResponseLines.Single.Text)

        ' A response line is added before completing, as the reply that completes the missed chat.
        Missed.ResponseLines.Add(New clsChatLine(Now) With {.Text = "Sorry we missed you, Dee."})
        Assert.True(Server.MissedChatResponseComplete(Missed))
        Assert.Equal(Missed.ChatUID, WaitFor("MissedChatRemoved"))
        ' Once removed, the lookup by ChatUID gives Nothing.
        Assert.Null(Server.MissedChats.MissedChatFromChatUID(Missed.ChatUID))
    End Sub

    <Fact>
    Public Sub Without_the_right_or_while_another_responds_a_missed_chat_is_refused()
        LogIn()
        Dim Missed As clsChatMissed = MissedChat()
        ' True only means the request was sent: ann lacks the right, so the refusal comes as a
        ' user message.
        Assert.True(Server.MissedChatResponseStarted(Missed))
        Assert.Equal("You may not respond to missed chats.", WaitFor("UserMessageReceived"))

        ' Another operator gets the missed chats with the login, and responds to this one.
        Dim Other As New clsServer With {.UseSynchronizationContext = False}
        Try
            Assert.True(Other.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "cat", "meow", "Cat Ray"))
            Dim OthersMissed As clsChatMissed = Nothing
            ' The missed chats come with the other operator's login asynchronously, so its list is
            ' polled for this ChatUID.
            Assert.True(SpinWait.SpinUntil(Function()
                                               OthersMissed = Other.MissedChats.MissedChatFromChatUID(Missed.ChatUID)
                                               Return OthersMissed IsNot Nothing
                                           End Function, 10000))
            Assert.True(Other.MissedChatResponseStarted(OthersMissed))
            Assert.Equal("cat", CType(WaitFor("MissedChatUpdated"), clsChatMissed).ResponseStartedBy)

            ChatServer.Settings.Users.First(Function(u) u.UserName = "ann").Rights = "NYNNNNYNNNNN"
            Assert.True(Server.MissedChatResponseComplete(Missed))
            Assert.Equal("cat is already responding to the missed chat of Dee.", WaitFor("UserMessageReceived"))
        Finally
            Other.Disconnect()
        End Try
    End Sub

End Class
