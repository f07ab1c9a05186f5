Imports System.Threading
Imports SyveLor

''' <summary>
''' The operator's actions on a visitor through clsServer against stubs/ChatServer: invitations,
''' links and files, field requests, surveys and the preview of the visitor's typing.
''' </summary>
Public Class VisitorActionsTests
    Inherits StandInServer

    Public Sub New()
        ' These tests wait on these four events by name. The preview handler records only the
        ' preview text.
        AddHandler Server.ChatSurveyUpdated, Sub(x, Chatter) Record("ChatSurveyUpdated", Chatter)
        AddHandler Server.ChatPreviewUpdated, Sub(x, Chatter) Record("ChatPreviewUpdated", Chatter.Chat.PreviewMessage)
        AddHandler Server.DocumentUploaded, Sub(x, File) Record("DocumentUploaded", File)
        AddHandler Server.UserMessageReceived, Sub(x, Text) Record("UserMessageReceived", Text)
    End Sub

    <Fact>
    Public Sub An_invited_visitor_is_shown_invited_and_accepting_asks_for_a_chat()
        LogIn()
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Listed As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        Assert.True(Server.SendInvite(Listed))
        Dee.ReadUntil("Ann Lee invites you to chat. Type /chat")
        ' The invited flag arrives in a second VisitorUpdated after the invite.
        Assert.True(CType(WaitFor("VisitorUpdated"), clsVisitor).Invited)
        ' The second argument picks an invitation, and its number appears in the visitor's text.
        Assert.True(Server.SendInvite(Listed, 3))
        Dee.ReadUntil("(invitation 3)")
        Assert.Equal("Dee", AcceptedChat(Dee).VisitorName)
        Assert.False(Server.SendInvite(Nothing))
    End Sub

    <Fact>
    Public Sub Links_and_files_reach_the_visitor_and_a_file_another_operator()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Server.SendLink(Chatter, "https://shop.example/faq"))
        Carol.ReadUntil("Ann Lee sent a link: https://shop.example/faq")
        Assert.True(Server.SendFile(Chatter, "price list.txt"))
        Carol.ReadUntil("sent you the file price list.txt")
        Assert.True(Server.SendFile(Chatter, "map.pdf", "https://shop.example/map.pdf"))
        Carol.ReadUntil("sent you the file map.pdf at https://shop.example/map.pdf")
        Assert.Equal({"https://shop.example/faq", "price list.txt", "map.pdf"}, Chatter.Chat.ChatLines.Where(Function(l) l.IsOperator).Select(Function(l) l.Text))
        ' A link that is only whitespace, or an empty file name, is refused with False.
        Assert.False(Server.SendLink(Chatter, " "))
        Assert.False(Server.SendFile(Chatter, ""))

        ' Bob's client is made here by hand, with synchronization context off so its events are
        ' not tied to a synchronization context. The Finally block disconnects him even when an
        ' assertion fails.
        Dim Bob As New clsServer With {.UseSynchronizationContext = False}
        Try
            Assert.True(Bob.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "bob", "letmein", "Bob Stone"))
            Assert.True(SpinWait.SpinUntil(Function() Server.ConnectedUsers.ConnectedUserFromUserName("bob") IsNot Nothing, 10000))
            Dim WithBob As clsChattingVisitor = Server.ChattingVisitors.AddChatWithOperator(Server.ConnectedUsers.ConnectedUserFromUserName("bob"), True)
            Assert.True(Server.SendFile(WithBob, "notes.txt", "https://shop.example/notes.txt"))
            ' The test waits until bob's copies together hold exactly one line. That line has to
            ' be the file, carrying both its name and its URL.
            Dim Got As clsChatLine = WaitForList(Function() Bob.ChattingVisitors.Dictionary.Values.SelectMany(Function(c) c.Chat.ChatLines), Function(l) l.Length = 1).Single
            Assert.Equal({"notes.txt", "https://shop.example/notes.txt"}, {Got.Text, Got.FileURL})
        Finally
            Bob.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub A_visitor_asked_for_a_file_sends_one_that_reaches_the_chat_and_the_documents()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Server.RequestFile(Chatter))
        Carol.ReadUntil("Ann Lee asks you for a file.")
        Carol.Say("/file receipt.txt Paid 12.50")
        Dim File As clsUserUploadedFile = CType(WaitFor("DocumentUploaded"), clsUserUploadedFile)
        Assert.Equal("receipt.txt", File.FileName)
        Assert.True(File.UploadedByVisitor)
        Dim Line As clsChatLine = Chatter.Chat.ChatLines.Last
        Assert.True(Line.IsLink And Not Line.IsOperator)
        Assert.Equal("receipt.txt", Line.Text)
        ' The file's URL ends with the site's uploads path and the hashed file name, not the name
        ' the visitor gave.
        Assert.EndsWith("/shop.example/uploads/" & File.HashedFileName, Line.FileURL)

        ' A chat waiting for an operator is not mine: nothing is asked of its visitor.
        NewVisitor("shop.example", "Dee").Say("/chat")
        Dim Waiting As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(CType(WaitFor("ChatRequest"), clsEventChatRequest).Connection)
        ' A chat still waiting for an operator is not held by this client, so requests to its
        ' visitor return False.
        Assert.False(Server.RequestFile(Waiting))
        Assert.False(Server.RequestDynamicField(Waiting, "Email", "Your email?"))
    End Sub

    <Fact>
    Public Sub A_field_the_visitor_is_asked_for_comes_back_as_their_answer()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        Assert.True(Server.RequestDynamicField(Chatter, "Order number", "What is your order number?"))
        Carol.ReadUntil("Ann Lee asks: What is your order number? Type /field")
        Carol.Say("/field 4711")
        Assert.Equal("4711", WaitFor("ChatLineReceived"))
        ' The answer arrives both as a chat line and as the field's value in the pre-chat survey,
        ' under the requested field name.
        Assert.Equal("4711", Chatter.Chat.PreChatSurvey("Order number").FieldValue)

        Dim Colour As New clsChatSurveyField With {.FieldName = "Colour", .Prompt = "Which colour?"}
        Colour.AddSelectOption("Red")
        Colour.AddSelectOption("Blue")
        Assert.True(Server.RequestDynamicFieldCustom(Chatter, Colour, ""))
        Carol.ReadUntil("Which colour? (Red, Blue)")
        Carol.Say("/field Blue")
        ' The visitor's lines in a row make one line of the chat.
        Assert.Equal("4711" & vbCrLf & "Blue", WaitFor("ChatLineReceived"))
        Assert.Equal("Blue", Chatter.Chat.PreChatSurvey("Colour").FieldValue)

        ' A custom request without a field object returns False.
        Assert.False(Server.RequestDynamicFieldCustom(Chatter, Nothing, "Which colour?"))
        Assert.True(Server.RequestDynamicField(Chatter, "", "Anything else?"))
        ' A request with an empty field name is still sent, but the server answers with a user
        ' message instead of asking the visitor.
        Assert.Equal("A field request needs the field's name.", WaitFor("UserMessageReceived"))
    End Sub

    <Fact>
    Public Sub Survey_answers_before_and_after_a_chat_and_the_visitors_unsent_text_reach_the_operator()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Carol.Say("/survey Email=carol@example.com; Order=4711")
        Carol.ReadUntil("Your answers go with your next /chat.")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        ' The survey answers given before the chat are attached to it once accepted; the test
        ' waits for the last field.
        Assert.True(SpinWait.SpinUntil(Function() Chatter.Chat.PreChatSurvey("Order") IsNot Nothing, 10000))
        Assert.Equal("carol@example.com", Chatter.Chat.PreChatSurvey("Email").FieldValue)

        Carol.Say("/typing Where is my ord")
        Assert.Equal("Where is my ord", WaitFor("ChatPreviewUpdated"))
        Carol.Say("Where is my order?")
        WaitFor("ChatLineReceived")
        Assert.True(Server.EndChat(Chatter))
        WaitFor("ChattingVisitorRemoved")
        ' The chat is closed: its post-chat survey reaches the closed copy.
        Carol.Say("/survey Rating=5")
        Carol.ReadUntil("Thank you for your answers.")
        ' The post-chat survey updates the closed chat's copy held in ClosedChats, not the removed
        ' live one.
        Dim Closed As clsChattingVisitor = CType(WaitFor("ChatSurveyUpdated"), clsChattingVisitor)
        Assert.Same(Closed, Server.ClosedChats.ChattingVisitorFromChatUID(Chatter.ChatUID))
        Assert.Equal("5", Closed.Chat.PostChatSurvey("Rating").FieldValue)
    End Sub

End Class
