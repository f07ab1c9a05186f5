Imports System.IO
Imports System.Threading
Imports SyveLor

''' <summary>
''' The calls that reach outside services — user photos, bot feedback, video chat and co-browse,
''' GetHTTP/DownloadFile and the CRM post — through clsServer against stubs/ChatServer, on a server
''' with Version19 and a web port; bob has the placeholder photo, cat a co-browse server of her own,
''' and site 1 co-browse and CRM posting on.
''' </summary>
Public Class OutsideServicesTests
    Inherits StandInServer

    Public Sub New()
        MyBase.New("capabilities=Version18,Version19", "webport=0", "photo=bob|photo.jpg",
                   "user=cat|meow|Cat Ray|Sales|NYNNNNNNNNNN|RemoteControlServer=cobrowse.shop.example;RemoteControlLicence=LIC-7",
                   "sitexml=1|<RemoteControl>Y</RemoteControl><RemoteUser>shop</RemoteUser><RemotePassword>pw</RemotePassword><CRM><Enabled>Y</Enabled><Chat><ShowClientButton>Y</ShowClientButton></Chat></CRM>")
        AddHandler Server.UserUpdated, Sub(x, User) Record("UserUpdated", User)
        AddHandler Server.BotFeedback, Sub(x, Feedback) Record("BotFeedback", Feedback)
        AddHandler Server.DocumentUploaded, Sub(x, Document) Record("DocumentUploaded", Document)
    End Sub

    ''' <summary>
    ''' The bytes of the photo.jpg in the test output folder; photo=bob|photo.jpg serves this file
    ''' as bob's photo, so the tests compare against it both raw and as base64.
    ''' </summary>
    Private Shared ReadOnly Photo As Byte() = File.ReadAllBytes(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "photo.jpg"))

    <Fact>
    Public Sub User_photos_are_asked_for_after_the_user_list_and_written_where_the_user_keeps_them()
        Dim PhotoFile As String = New clsUser With {.UserName = "bob"}.PhotoFilePath
        ' Deleted first so that only a photo written during this test can make the comparison
        ' below pass.
        File.Delete(PhotoFile)
        Try
            LogIn()
            ' The first UserUpdated after login is expected to be bob's, raised once his photo has
            ' been fetched and written to his photo path.
            Dim Bob As clsUser = CType(WaitFor("UserUpdated"), clsUser)
            Assert.Equal("bob", Bob.UserName)
            Assert.Equal(Photo, File.ReadAllBytes(Bob.PhotoFilePath))
        Finally
            ' The photo may come once more (a later user list): it is deleted once no more can come.
            Server.Disconnect()
            File.Delete(PhotoFile)
        End Try
    End Sub

    <Fact>
    Public Sub Bot_feedback_and_a_bots_mark_are_kept_with_the_chat_and_the_feedback_comes_back()
        LogIn()
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Dee"))
        ' The two numbers go through as given; True only says the feedback was sent, and it comes
        ' back as a BotFeedback event carrying the same chat and site.
        Assert.True(Server.SendBotFeedback(Chatter.Site, Chatter.ChatUID, 1, 2, "Hi", "Hello, how can I help?"))
        Dim Feedback As clsBotFeedback = CType(WaitFor("BotFeedback"), clsBotFeedback)
        Assert.Equal({Chatter.ChatUID, "Hello, how can I help?"}, {Feedback.ChatUID, Feedback.BetterMessage})
        Assert.Same(Chatter.Site, Feedback.ThisSite)
        Server.BotMarkChatSuccessOrFailure(Chatter, False)
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.KeptChat(Chatter.ChatUID).BotOutcome = "failure", 10000))
        Assert.Single(ChatServer.KeptChat(Chatter.ChatUID).BotFeedback)
    End Sub

    <Fact>
    Public Sub A_video_chat_is_told_to_the_visitor_and_co_browse_uses_the_users_own_server()
        ' Logging in as cat makes her display name the one in the visitor's invitation and her
        ' user settings the source of the co-browse server.
        LogIn(UserName:="cat", Password:="meow")
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Visitor)
        ' What GetVideoChatServer sets from the ordering service's answer (not to be had here).
        Chatter.Site.VideoChatSessionServer = "video.shop.example"
        Assert.True(Server.StartVideoChat(Chatter))
        Visitor.ReadUntil("Cat Ray invites you to a video chat.")
        Assert.True(Server.EndVideoChat(Chatter))
        Visitor.ReadUntil("The video chat has ended.")

        Assert.True(Server.GetRemoteSessionServer(Chatter.Site))
        ' Both values come from cat's RemoteControlServer and RemoteControlLicence, not from site
        ' 1's RemoteUser and RemotePassword.
        Assert.Equal({"cobrowse.shop.example", "LIC-7"}, {Chatter.Site.RemoteControlSessionServer, Chatter.Site.RemoteControlSessionSerial})
        ' Site 2 has no co-browse.
        Assert.False(Server.GetRemoteSessionServer(Server.Sites.Item("2")))
    End Sub

    <Fact>
    Public Sub GetHTTP_and_DownloadFile_fetch_a_page_of_the_web_port_and_a_missing_page_gives_nothing()
        Dim Page As String = "http://127.0.0.1:" & ChatServer.WebPort.ToString & "/operatorimage.aspx?username=bob&format=base64"
        Assert.Equal(Convert.ToBase64String(Photo), Server.GetHTTP(Page))
        Dim Downloaded As New MemoryStream
        Assert.True(Server.DownloadFile(Page, Downloaded))
        ' Base64 text is ASCII only, so decoding the downloaded bytes as ASCII must give the same
        ' string as GetHTTP.
        Assert.Equal(Convert.ToBase64String(Photo), Text.Encoding.ASCII.GetString(Downloaded.ToArray))

        ' ann has no photo, and a fetch that finds nothing gives an empty string rather than an
        ' exception.
        Assert.Equal("", Server.GetHTTP(Page.Replace("bob", "ann")))
        Assert.False(Server.DownloadFile(Page.Replace("operatorimage", "nosuch"), New MemoryStream))
    End Sub

    <Fact>
    Public Sub A_file_the_operator_uploads_is_at_the_address_the_visitor_is_given_and_a_visitors_file_can_be_fetched()
        LogIn()
        Dim Carol As TestVisitor = NewVisitor("shop.example", "Carol")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Carol)
        ' The GUID keeps runs apart, and the space in the name must survive into the address
        ' asserted below.
        Dim Upload As String = Path.Combine(Path.GetTempPath, "menu " & Guid.NewGuid.ToString("N") & ".txt")
        File.WriteAllText(Upload, "Tea 2.50")
        Try
            Assert.True(Server.UploadFile(Chatter, Upload.Replace("/", "\")))
            Assert.True(Server.SendFile(Chatter, Path.GetFileName(Upload)))
        Finally
            ' The local file is gone before the address is fetched, so the content asserted below
            ' must come from the served copy.
            File.Delete(Upload)
        End Try
        ' The file is told in the chat as a link line; the last such line holds the address the
        ' visitor is sent.
        Dim Address As String = Chatter.Chat.ChatLines.ToArray.Last(Function(l) l.IsLink).FileURL
        Assert.StartsWith("http://127.0.0.1:" & ChatServer.WebPort.ToString & "/shop.example/menu ", Address)
        Carol.ReadUntil(" at " & Address)
        Assert.Equal("Tea 2.50", Server.GetHTTP(Address))
        Assert.Equal("", Server.GetHTTP(Address.Replace("menu", "none")))

        Carol.Say("/file receipt.txt Paid 12.50")
        ' The upload's new list of files was told as DocumentUploaded with no file.
        Dim Sent As clsUserUploadedFile
        Do
            Sent = CType(WaitFor("DocumentUploaded"), clsUserUploadedFile)
        Loop While Sent Is Nothing
        ' The visitor is told the same address that the DocumentUploaded event carries.
        Carol.ReadUntil("It is at " & Sent.URL)
        Dim Downloaded As New MemoryStream
        Assert.True(Server.DownloadFile(Sent.URL, Downloaded))
        Assert.Equal("Paid 12.50", Text.Encoding.UTF8.GetString(Downloaded.ToArray))
    End Sub

    <Fact>
    Public Sub A_chat_closed_with_save_to_CRM_on_sends_the_CRM_post_which_is_kept_with_the_chat()
        LogIn()
        Dim Chatter As clsChattingVisitor = AcceptedChat(NewVisitor("shop.example", "Dee"))
        ' As the client's save-to-CRM button sets them.
        Chatter.Chat.SaveToCRMButtonClicked = True
        Chatter.Chat.SaveToCRM = True
        Assert.True(Server.EndChat(Chatter))
        Assert.True(SpinWait.SpinUntil(Function() ChatServer.KeptChat(Chatter.ChatUID).CRMPost = "post", 10000))
    End Sub

End Class
