Imports System.Threading
Imports SyveLor

''' <summary>
''' Blocking and prospects, wrap-up, tags, soft close and recovery, typing in operator and monitored
''' chats, visit data (GeoIP, an earlier visit, the day summary) and translation, through clsServer
''' against stubs/ChatServer (see StandInServer). Site 1 has French visitors, two prospect types
''' and a wrap-up; sue may monitor.
''' </summary>
Public Class VisitDataTests
    Inherits StandInServer

    Private Shared ReadOnly GeoIPFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "VisitDataTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        ' Besides the capabilities and sue's rights, site 1 gets French translation, two prospect
        ' types and a wrap-up with options. The tests below check each of these against site 1.
        ' The web port is later read from ChatServer.WebPort to build TranslateURL.
        MyBase.New("capabilities=Version18,Version19,Translate", "webport=0", "user=sue|watch|Sue King|Sales|NYNNNNNNYNNN", "geoipdatabase=" & GeoIPFolder,
                   "translation=1|fr|tr-user|tr-pass", "prospects=1|Buyer,Returning", "wrapup=1|How did the chat end?|Sold,Not sold")
        ' These two events are recorded here because the tests wait on them by name.
        AddHandler Server.UserMessageReceived, Sub(x, Text) Record("UserMessageReceived", Text)
        AddHandler Server.ChatMonitorAccepted, Sub(x, Chatter) Record("ChatMonitorAccepted", Chatter)
    End Sub

    Private Shared Sub Eventually(Condition As Func(Of Boolean))
        ' Every condition gets the same 10000 ms limit, and the test fails if the condition does
        ' not hold within it.
        Assert.True(SpinWait.SpinUntil(Condition, 10000))
    End Sub

    <Fact>
    Public Sub A_prospect_shows_in_every_operators_copy_and_a_blocked_visitor_is_sent_away_and_refused()
        LogIn()
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        ' The first VisitorUpdated event carries this client's copy of Dee's visitor entry.
        Dim Mine As clsVisitor = CType(WaitFor("VisitorUpdated"), clsVisitor)
        ' Index 0 picks the first prospect type, so the headings read "[Buyer]".
        Server.MarkAsProspect(Mine, 0)
        Eventually(Function() Mine.Prospect AndAlso Mine.ProspectHeadings = "[Buyer]")
        ' While bob's copy is missing, ?. yields Nothing, which never equals the heading, so
        ' polling continues until his copy shows it.
        Eventually(Function() Bob.Sites("1").Visitors.Item(Mine.GridKey)?.ProspectHeadings = "[Buyer]")
        ' The site's last prospect type is named too.
        Server.MarkAsProspect(Mine, 1)
        ' Marking with index 1 adds the second type, and the headings build up into "[Buyer]
        ' [Returning]".
        Eventually(Function() Mine.ProspectHeadings = "[Buyer] [Returning]")

        Dim Chatter As clsChattingVisitor = AcceptedChat(Dee)
        Assert.True(Server.BlockVisitor(Chatter))
        Dee.ReadUntil("You have been blocked")
        Assert.Equal(Mine.GridKey, CType(WaitFor("VisitorRemoved"), clsVisitorRemovedInfo).VisitorKey)
        ' After blocking, a new connection for the same visitor is refused, which surfaces as an
        ' IOException from NewVisitor.
        Assert.ThrowsAny(Of IO.IOException)(Function() NewVisitor("shop.example", "Dee"))
        Assert.False(Server.BlockVisitor(Nothing))
    End Sub

    <Fact>
    Public Sub Tags_and_wrap_up_stay_with_a_chat_closed_softly_and_recovered_and_show_in_its_previous_chat()
        LogIn()
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Dee)
        Eventually(Function() Chatter.Chat.WrapUp.Enabled AndAlso Chatter.Chat.WrapUp.Options = "Sold,Not sold")
        Chatter.Chat.Tags.Add("refund")
        Assert.True(Server.SoftCloseChat(Chatter))
        Dee.ReadUntil("has closed the chat")
        WaitFor("ChattingVisitorRemoved")
        ' Recovered for nobody in particular it is asked for again; recovered for me it is mine.
        Assert.True(Server.RecoverChat(Chatter, False))
        Dim Again As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(CType(WaitFor("ChatRequest"), clsEventChatRequest).Connection)
        Assert.True(Server.StartChat(Again))
        ' Recovery keeps the chat's ChatUID, which is why the previous chat is later found under
        ' the first copy's UID.
        Assert.Equal(Chatter.ChatUID, CType(WaitFor("ChatAccepted"), clsChattingVisitor).ChatUID)
        Assert.True(Server.SoftCloseChat(Again))
        WaitFor("ChattingVisitorRemoved")
        Assert.True(Server.RecoverChat(Again, True))
        Again = CType(WaitFor("ChatAccepted"), clsChattingVisitor)
        ' Recovering a chat that is already active again is refused through a user message.
        Assert.True(Server.RecoverChat(Again, True))
        Assert.Equal("That chat can't be recovered: its visitor has gone or is in another chat.", WaitFor("UserMessageReceived"))
        ' A line of the visitor opens it again, and the operator who takes it gets that line.
        Assert.True(Server.SoftCloseChat(Again))
        WaitFor("ChattingVisitorRemoved")
        Dee.Say("One more thing")
        Again = Server.ChattingVisitors.ChattingVisitorFromConnection(CType(WaitFor("ChatRequest"), clsEventChatRequest).Connection)
        Assert.True(Server.StartChat(Again))
        Assert.Equal("One more thing", WaitFor("ChatLineReceived"))

        ' Sending the wrap-up is refused here. The wrap-up is then filled in locally and goes with
        ' EndChat.
        Assert.False(Server.SendChatWrapUp(Again))
        Again.Chat.WrapUp.Done = True
        Again.Chat.WrapUp.Value = "Sold"
        Assert.True(Server.EndChat(Again))
        Dim Previous As clsPreviousChat = Nothing
        ' The previous chat only appears once the server has it, so the test polls for both the
        ' record's own WrapUpValue and its chat's wrap-up value.
        Eventually(Function()
                       Previous = Server.Sites("1").PreviousChats.Item(Chatter.ChatUID)
                       Return Previous IsNot Nothing AndAlso Previous.WrapUpValue = "Sold" AndAlso Previous.Chat.WrapUp.Value = "Sold"
                   End Function)
        ' The tag added before the first soft close survived two recoveries and reached both the
        ' record and its chat.
        Assert.Equal({"refund"}, Previous.Tags)
        Assert.Equal({"refund"}, Previous.Chat.Tags)
    End Sub

    <Fact>
    Public Sub Typing_reaches_the_other_operator_of_an_operator_chat_and_the_monitor_of_a_chat()
        LogIn(UserName:="sue", Password:="watch")
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Eventually(Function() Server.ConnectedUsers.ConnectedUserFromUserName("bob") IsNot Nothing)
        Dim WithBob As clsChattingVisitor = Server.ChattingVisitors.AddChatWithOperator(Server.ConnectedUsers.ConnectedUserFromUserName("bob"), True)
        Assert.True(Server.SendChatMessage(WithBob, "Got a minute?"))
        Dim WithSue As clsChattingVisitor = Nothing
        Eventually(Function()
                       ' Bob's copy of the operator chat is found through this client's
                       ' connection.
                       WithSue = Bob.ChattingVisitors.ChattingVisitorFromOperatorConnection(Server.ServerLicence.MyConnection)
                       Return WithSue IsNot Nothing
                   End Function)
        WithBob.Chat.IsOperatorTyping = True
        Assert.True(Server.SendTypingStatus(WithBob.Chat))
        Eventually(Function() WithSue.Chat.IsOtherOperatorTyping)
        WithBob.Chat.IsOperatorTyping = False
        Assert.True(Server.SendTypingStatus(WithBob.Chat))
        Eventually(Function() Not WithSue.Chat.IsOtherOperatorTyping)

        ' Sue monitors Bob's chat with Dee: she sees Dee typing (@M1) and Bob typing (@MC1).
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        Dee.Say("/chat")
        ' Dee's request arrives here first, and this client's copy is taken from the request's
        ' connection.
        Dim BobsChat As clsChattingVisitor = Server.ChattingVisitors.ChattingVisitorFromConnection(CType(WaitFor("ChatRequest"), clsEventChatRequest).Connection)
        Dim Held As clsChattingVisitor = Nothing
        Eventually(Function()
                       ' Bob's copy is matched by ChatUID, the chat's ID shared by both clients.
                       Held = Bob.ChattingVisitors.ChattingVisitorFromChatUID(BobsChat.ChatUID)
                       Return Held IsNot Nothing
                   End Function)
        Assert.True(Bob.StartChat(Held))
        Dee.ReadUntil("Bob Stone has joined")
        ' StartMonitor needs the chat held by another operator, so the test waits until this copy
        ' shows bob holding it.
        Eventually(Function() BobsChat.TalkingToConnection > 0)
        Assert.True(Server.StartMonitor(BobsChat))
        Assert.Same(BobsChat, WaitFor("ChatMonitorAccepted"))
        Dee.Say("/typing")
        Eventually(Function() BobsChat.Chat.IsVisitorTyping)
        Held.Chat.IsOperatorTyping = True
        Assert.True(Bob.SendTypingStatus(Held.Chat))
        ' Bob's typing reaches the monitoring client as IsOtherOperatorTyping.
        Eventually(Function() BobsChat.Chat.IsOtherOperatorTyping)
        Held.Chat.IsFinishedByVisitor = True
        ' Once the chat is flagged finished by the visitor, SendTypingStatus returns False.
        Assert.False(Bob.SendTypingStatus(Held.Chat))
    End Sub

    <Fact>
    Public Sub GeoIP_looks_up_the_address_a_visitor_gave_once()
        ' The database 005's import makes from its sample CSV files.
        Dim Data As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' The search climbs from the run folder until one of its ancestors contains the
        ' 005_SelraTro folder, whose tests/data sample files feed the import. Trimming trailing
        ' separators first makes GetDirectoryName return the parent rather than the same folder.
        Do Until IO.Directory.Exists(IO.Path.Combine(Data, "005_SelraTro"))
            Data = IO.Path.GetDirectoryName(Data.TrimEnd("/"c, "\"c))
        Loop
        IO.Directory.CreateDirectory(GeoIPFolder)
        Dim Import As New WhosOnDotNetLibrary.clsWhosOnGeoIP
        Import.Init("QUAROVIO_GEOIP2018")
        Import.DatabasePath = GeoIPFolder
        Import.DatabaseRegisteredTo = "Tests"
        Import.DatabaseEdition = "Full"
        Import.ImportLocationsLanguage = "en"
        Import.ImportPath = IO.Path.Combine(Data, "005_SelraTro", "tests", "data")
        ' LastError becomes the failure message if the import returns False.
        Assert.True(Import.Import(), Import.LastError)
        Import.CloseDatabase()

        LogIn()
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        ' The visitor reports an address before the chat, and the GeoIP lookup for the chat uses
        ' that address.
        Dee.Say("/address 198.51.100.7")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Dee)
        Assert.True(Server.RequestGEOIP(Chatter))
        Eventually(Function() Chatter.LocationCity = "New York")
        Assert.Equal("United States", Chatter.LocationCountry)
        Assert.Equal("Acme Widgets, Inc.", Chatter.LocationOrganization)
        ' The location is looked up once per chat: after it is filled in, a second request returns
        ' False.
        Assert.False(Server.RequestGEOIP(Chatter))
    End Sub

    <Fact>
    Public Sub An_earlier_visit_and_the_day_summary_come_from_this_runs_visits_and_chats()
        ' Carol (the first connection, user name v1) asks to chat and leaves; Dan views two pages.
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        ' Carol asks to chat and leaves while waiting, with no operator logged in, so her request
        ' counts as a missed chat.
        Carol.Say("/chat")
        Carol.ReadUntil("Please wait")
        Carol.Dispose()
        NewVisitor("shop.example", "Dan").Say("/page /pricing")
        Dim Dan = WaitForList(Function() ChatServer.Visitors, Function(v) v.Length = 1 AndAlso v(0).Pages.Count = 2).Single
        ' Bob invites Dan.
        Dim Bob As clsServer = OtherOperator("bob", "letmein")
        Assert.True(Bob.SendInvite(Bob.Sites("1").Visitors.Item(Dan.GridKey)))
        Eventually(Function() Dan.Invited)
        ' The login comes after the visits so that the day's totals arrive from the server rather
        ' than from this client's own counting.
        LogIn()
        Dim Site As clsSite = Server.Sites("1")
        Eventually(Function() Site.TotalsToday.NoPageViews = 3)
        ' Worked example: visitors 2 (Carol and Dan), invites 1 (bob's), requests 1 and missed 1
        ' (Carol's), and page views 3 (Carol 1 plus Dan 2).
        Assert.Equal({2, 1, 1, 1, 3}, {Site.TotalsToday.NoVisitorsToday, Site.TotalsToday.NoChatInvites, Site.TotalsToday.NoChatRequests, Site.TotalsToday.NoChatsMissed, Site.TotalsToday.NoPageViews})

        ' The visit list entry is built by hand. User name v1 is Carol's connection, so its detail
        ' carries her contact name.
        Dim Visit As New clsVisitList With {.IP = "127.0.0.1", .UserName = "v1", .VisitNumber = 1}
        Site.VisitLists.Add(New clsVisitListForDate With {.ForSite = Site})
        Site.VisitLists.Last.Visits.Add(Visit)
        Assert.True(Server.GetVisitDetailForVisitList(Site, Visit))
        Eventually(Function() Visit.VisitDetail?.ContactName = "Carol")
        ' Once the detail is loaded, a second request returns False.
        Assert.False(Server.GetVisitDetailForVisitList(Site, Visit))
    End Sub

    <Fact>
    Public Sub A_chats_visit_detail_links_its_pages_to_the_visitors_site()
        LogIn()
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Dee"))
        ' If(..., "") turns a missing first page into an empty string, so StartsWith keeps polling
        ' instead of failing on Nothing.
        Eventually(Function() If(Chatter.Chat.ChatVisitDetail.PagesViewed.FirstOrDefault()?.PageURL, "").StartsWith("http://shop.example/"))
    End Sub

    <Fact>
    Public Sub A_translated_chat_sends_each_line_with_its_translation_both_ways()
        Server.TranslateURL = "http://127.0.0.1:" & ChatServer.WebPort.ToString & "/"
        LogIn()
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Dee)
        Assert.True(Server.SendChatTranslation(Chatter, True))
        Assert.True(Server.SendChatMessage(Chatter, "Hello"))
        ' The operator's line keeps its own text, and Translated holds the translation marked with
        ' the target language.
        Assert.Equal("[fr] Hello", Chatter.Chat.ChatLines.Last.Translated)
        Dee.ReadUntil("Ann Lee: [fr] Hello")
        Dee.Say("Bonjour")
        WaitFor("ChatLineReceived")
        ' The visitor's line keeps its original text, and LocalLanguageText holds the translation
        ' into the operator's language.
        Assert.Equal("[en] Bonjour", Chatter.Chat.ChatLines.Last.LocalLanguageText)
    End Sub

    <Fact>
    Public Sub A_wrong_translation_account_turns_translation_off_and_the_server_translates_instead()
        Server.TranslateURL = "http://127.0.0.1:" & ChatServer.WebPort.ToString & "/"
        LogIn()
        ' Visitors of site 2 speak the client's language.
        Assert.False(Server.SendChatTranslation(AcceptedChat(NewVisitor("help.example", "Eve")), True))
        ChatServer.Settings.Sites(0).TranslationPassword = "changed"
        Dim Dee As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Dee)
        Assert.True(Server.SendChatTranslation(Chatter, True))
        Assert.True(Server.SendChatMessage(Chatter, "Hello"))
        ' After that failure the client turns translation off, keeps the error in Translated and
        ' sends the untranslated line. Later lines are then translated by the server, as the rest
        ' of the test shows.
        Assert.False(Chatter.Chat.Translation)
        Assert.Equal("Error:The translation account is not valid.", Chatter.Chat.ChatLines.Last.Translated)
        Dee.ReadUntil("Ann Lee: Hello")
        Assert.True(Server.SendChatMessage(Chatter, "Still there?"))
        Dee.ReadUntil("Ann Lee: [fr] Still there?")
        Eventually(Function() Chatter.Chat.ChatLines.Last.Translated = "[fr] Still there?")
    End Sub

    Public Overrides Sub Dispose()
        ' The folder is deleted only after the base Dispose has run.
        MyBase.Dispose()
        If IO.Directory.Exists(GeoIPFolder) Then IO.Directory.Delete(GeoIPFolder, True)
    End Sub

End Class
