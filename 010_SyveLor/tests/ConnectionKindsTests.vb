Imports System.Threading
Imports Microsoft.Win32
Imports SyveLor
Imports WhosOnFirstCore

''' <summary>
''' The other ways to connect through clsServer against stubs/ChatServer: service and service
''' manager, the local service found through the registry, the OpenId sign-in on the stand-in's
''' sign-in page, and the two-factor request of a chat.
''' </summary>
Public Class ConnectionKindsTests
    Inherits StandInServer

    ' The local server's install folder, and Mono's registry (HKLM) in it: MONO_REGISTRY_PATH is
    ' read when the process first opens the registry, which nothing before this class does.
    Private Shared ReadOnly LocalFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "ConnectionKindsTests-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The registry key the local-service connect reads its values from; Dispose deletes the branch
    ''' above it, so each run starts without these values.
    ''' </summary>
    Private Const LocalKey As String = "SOFTWARE\LorlaRo\WhosOn\7\Settings"

    ''' <summary>
    ''' The shared constructor runs once, before the first instance is built, so the variable is set
    ''' before anything in the class opens the registry.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(LocalFolder, "registry"))
    End Sub

    Public Sub New()
        ' Each user entry starts with user name, password and full name, as the logins below use
        ' them: root with admin, and the OpenId page with signin. Only kim's entry carries
        ' OpenId=True, which sends that login down the OpenId path.
        MyBase.New("capabilities=Version18,Version19", "webport=0", "user=kim|signin|Kim Ode|Support|NYNNNNNNNNNN|OpenId=True", "user=root|admin|Root Admin|IT|YYNNNNNNNNNN")
        ' Each event is recorded under its name, with the status as its value, so a test can wait
        ' for every OpenId step in the order it came.
        AddHandler Server.OpenIdState, Sub(x, Status) Record("OpenIdState", Status)
        AddHandler Server.ServerStatusReceived, Sub() Record("ServerStatusReceived", Nothing)
        AddHandler Server.UsersUpdated, Sub() Record("UsersUpdated", Nothing)
    End Sub

    <Fact>
    Public Sub A_service_manager_logs_in_as_its_user_and_a_service_with_the_authentication_string_alone_neither_hearing_of_visitors()
        ' The visitor arrives before either login, so a session that was sent visitors would have
        ' recorded VisitorUpdated by the end.
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        ' The service manager login sends this string, the same value the user logins pass as
        ' their second argument.
        Server.VelraRioServerAuthString = "demo"
        ' The login only counts once the site list and user list have both arrived, which the
        ' lookup of root's full name depends on.
        Assert.True(Server.ConnectAsServiceManager("localhost:" & ChatServer.TcpPort.ToString, "root", "admin"))
        WaitFor("AllSitesUpdated")
        WaitFor("UsersUpdated")
        Assert.Equal("Root Admin", Server.Users.UserForUsername("root").FullName)
        Server.Disconnect()
        ' The next login waits for Disconnected so that it starts on a closed session.
        WaitFor("Disconnected")

        ' The service login gives only a display name; the server lists the service under that
        ' name, and superadmin commands become allowed.
        Assert.True(Server.ConnectAsService("Reports", True))
        Assert.Equal("Reports", ChatServer.Services.Single.User.DisplayName)
        Assert.True(Server.CanSendSuperAdminCommands)
        Visitor.Say("/chat")
        ' Reading up to the queue message shows that the chat request reached the server while the
        ' service was connected.
        Visitor.ReadUntil("Please wait for an operator.")
        ' Each login asked for the server status too: the third reply comes after anything the visitor caused.
        Assert.True(Server.SuperAdminRequestServerStatus())
        ' Two status replies come from the two logins and the third from this request. SpinUntil
        ' returns False if the count is not 3 within 10 seconds.
        Assert.True(SpinWait.SpinUntil(Function() SeenSoFar("ServerStatusReceived").Count = 3, 10000))
        ' This is checked only after the third reply, so any visitor event sent before it would
        ' already have been recorded.
        Assert.Empty(SeenSoFar("VisitorUpdated"))
        Assert.Empty(SeenSoFar("ChatRequest"))
    End Sub

    <Fact>
    Public Sub A_local_service_connects_where_the_local_servers_registry_values_and_settings_file_point()
        ' Before the registry key exists, the connect fails with an error text rather than
        ' throwing.
        Assert.False(Server.ConnectAsLocalService())
        Assert.Equal("No local server instance", Server.LastErrorText)

        ' The folder is made first so that RootPath names a folder that exists.
        IO.Directory.CreateDirectory(LocalFolder)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(LocalKey)
            Key.SetValue("ChatBind", "127.0.0.1")
            Key.SetValue("RootPath", LocalFolder)
            ' DDFPath is written with a trailing separator, and RootPath without one.
            Key.SetValue("DDFPath", LocalFolder & IO.Path.DirectorySeparatorChar)
            ' Mono would write the values out seconds later, maybe once Dispose has removed the folder.
            Key.Flush()
        End Using
        ' An empty file with the server's executable name; the test never runs it.
        IO.File.WriteAllText(IO.Path.Combine(LocalFolder, "WOServer.exe"), "")
        ' The settings file, as the local server saves it, gives the port and authentication string.
        WriteLocalSettings("")
        ' LocalServer is reset so that the next attempt starts without the details from the one
        ' before.
        Server.LocalServer = Nothing
        Assert.False(Server.ConnectAsLocalService())
        Assert.Equal("No local authentication string", Server.LastErrorText)

        WriteLocalSettings("demo")
        Server.LocalServer = Nothing
        ' LastErrorText is the assertion's message, so a failure shows why the connect refused.
        Assert.True(Server.ConnectAsLocalService("Backup"), Server.LastErrorText)
        WaitFor("Connected")
        WaitFor("AllSitesUpdated")
        ' The address comes from the ChatBind registry value.
        Assert.Equal("127.0.0.1", Server.LocalServer.LocalServerIP)
        ' A settings file saved from the defaults holds no built-in admin web password.
        Assert.Equal("", Server.LocalServer.LocalServerSettings.WebPassword)
    End Sub

    <Fact>
    Public Sub A_user_marked_for_OpenId_signs_in_on_the_page_whose_one_time_token_completes_the_login()
        ' The password is empty because this user's login goes through OpenId; Connect returns
        ' True and the session stops at the OpenId step.
        Assert.True(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "kim", "", "Kim Ode"))
        Assert.Equal(OpenIdState.Started, CType(WaitFor("OpenIdState"), clsOpenIdStatus).State)
        ' The OpenIdState events come in order: Started, then one whose Url is the sign-in page.
        Dim Page As String = CType(WaitFor("OpenIdState"), clsOpenIdStatus).Url
        Assert.True(Server.UsingOpenID)

        ' A token of 0 is refused. The refusal arrives as a user error message, and OpenIdStatus
        ' falls back to NotInitialised, ready for a new attempt.
        Assert.True(Server.ConnectCompleteOpenId(Page & "&token=0"))
        Assert.Equal("The sign-in is not valid.", WaitFor("UserErrorMessageReceived"))
        Assert.Equal(OpenIdState.NotInitialised, Server.OpenIdStatus)

        ' SignIn posts the real password and returns the address the page ends on, whose token
        ' completes the login.
        Assert.True(Server.ConnectCompleteOpenId(SignIn(Page, "signin").ToString))
        WaitFor("Connected")
        WaitFor("AllSitesUpdated")
        Assert.Equal(OpenIdState.NotStarted, Server.OpenIdStatus)
    End Sub

    <Fact>
    Public Sub A_password_login_after_an_OpenId_request_is_told_OpenId_is_off()
        Assert.True(Server.Connect("localhost:" & ChatServer.TcpPort.ToString, "demo", "kim", "", "Kim Ode"))
        WaitFor("OpenIdState")
        WaitFor("OpenIdState")
        ' The login is completed with a password under another user name. The next OpenIdState
        ' reports NotStarted, and the session still receives its site list.
        Assert.True(Server.ConnectCompleteLogin(UserName:="bob", Password:="letmein", DisplayName:="Bob Stone"))
        Assert.Equal(OpenIdState.NotStarted, CType(WaitFor("OpenIdState"), clsOpenIdStatus).State)
        WaitFor("AllSitesUpdated")
    End Sub

    <Fact>
    Public Sub A_two_factor_code_reaches_the_visitor_and_typing_it_validates_the_address()
        LogIn()
        Dim Visitor As TestVisitor = NewVisitor("shop.example", "Dee")
        Dim Chatter As clsChattingVisitor = AcceptedChat(Visitor)
        ' The visitor receives the message with the code appended, then the last argument as a
        ' prompt; the fifth argument is not checked here.
        Assert.True(Server.SendTwoFactorAuthRequest(Chatter, "dee@example.com", "4711", "Your shop code.", "Code sent to dee@example.com", "Please type the code we sent you."))
        Assert.Equal("(Message to dee@example.com) Your shop code. Code: 4711", Visitor.ReadUntil("4711"))
        Visitor.ReadUntil("Please type the code we sent you.")
        ' The code is inside a longer line. That line still reaches the operator as usual, and the
        ' chat gains a server line marking the address as valid.
        Visitor.Say("It is 4711")
        Assert.Equal("It is 4711", WaitFor("ChatLineReceived"))
        Assert.Contains(Chatter.Chat.ChatLines, Function(l) l.IsServerMessage AndAlso l.Text = "dee@example.com is valid")
    End Sub

    Private Sub WriteLocalSettings(AuthenticationString As String)
        ' The settings file gives the chat server's TCP port as the client port and the given
        ' string as the chat password; an empty string is the failing case above.
        Dim Settings As New clsGlobalINISettings With {.ChatClientPort = ChatServer.TcpPort, .ChatPassword = AuthenticationString}
        IO.File.WriteAllText(IO.Path.Combine(LocalFolder, "SETTINGS.XML"), Settings.XML)
    End Sub

    ' Signs in on the OpenId page (its form, then the password posted); the address it ends on.
    Private Shared Function SignIn(Page As String, Password As String) As Uri
        Using Client As New Net.WebClient
            ' The only check on the page is that it serves a form with a password field.
            Assert.Contains("type=""password""", Client.DownloadString(Page))
        End Using
        ' The form goes to /openid, resolved against the page's address, so it reaches the same
        ' host and port.
        Dim Post As Net.HttpWebRequest = CType(Net.WebRequest.Create(New Uri(New Uri(Page), "/openid")), Net.HttpWebRequest)
        Post.Method = "POST"
        Post.ContentType = "application/x-www-form-urlencoded"
        ' The body is the page's query without its leading '?', followed by the password, so every
        ' parameter the page received is posted back.
        Dim Form() As Byte = Text.Encoding.ASCII.GetBytes(New Uri(Page).Query.TrimStart("?"c) & "&password=" & Password)
        Using Body As IO.Stream = Post.GetRequestStream
            Body.Write(Form, 0, Form.Length)
        End Using
        Using Reply As Net.WebResponse = Post.GetResponse
            ' ResponseUri is the address after any redirects, and ConnectCompleteOpenId is given
            ' that address.
            Return Reply.ResponseUri
        End Using
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' With False, DeleteSubKeyTree does not throw when the branch is missing, as it is after
        ' tests that never create it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\LorlaRo", False)
        If IO.Directory.Exists(LocalFolder) Then IO.Directory.Delete(LocalFolder, True)
    End Sub

End Class
