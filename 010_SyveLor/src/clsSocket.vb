Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SyveLor
''' <summary>
''' The connection to the chat server: over TCP, or over the existing clsWebSocket when
''' UseWebSockets is set. It frames the messages, runs the login exchange, fills the server's
''' licence from the login reply and hands every other message to clsServer as OnDataIn.
'''
''' FRAMING
''' - A message is UTF-8 text in one of four forms:
'''     @CMD                   a command alone
'''     @CMD:Text              a command and its text (the text may hold colons)
'''     @CMD:Header LF Body    a command, a header line (which may hold colons) and, after the
'''                            first LF (one CR right before it is dropped), a body that may
'''                            hold any text, LFs included
'''     @CMD LF Body           a command and a body, with no header
'''   CMD is the first line up to its first colon (all of it without one). Received messages reach
'''   OnDataIn(CMD, Header, Message): Header is the text between that colon and the first LF
'''   when there is an LF, else ""; Message is the body after the first LF, or with no LF the
'''   text after the colon. E.g. "@VISITDETAIL:1:10.0.0.1:ann" LF "data" gives ("@VISITDETAIL",
'''   "1:10.0.0.1:ann", "data") and "@STATUS:2" gives ("@STATUS", "", "2").
''' - Over TCP each message is followed by one NUL byte (0x00), in both directions; a message
'''   holds no NUL. Bytes are gathered across reads until the NUL, so a message may arrive in any
'''   number of pieces, and one read may carry several messages.
''' - Over WebSocket (ws:// or wss://, the handshake carrying clsWebSocket's "x-...-Mode: raw"
'''   header) each message is one text message of its own, with no NUL.
'''
''' LOGIN (the client speaks first, as soon as the connection is open)
''' - Client:  @LOGIN:{authentication string} LF then one "name=value" line each (LF between):
'''     kind=operator | service | servicemanager | localservice
'''     user={user name}  password={password}  name={display name}  department={department}
'''     service={a service's name, else empty}  platform={client platform}  status={status at login, a number}
'''   kind is localservice when LocalServiceConnection is set, else service when
'''   ServiceConnection is, else servicemanager when ServiceManagerConnection is, else operator.
'''   Every line is always sent; a value is sent as it is and holds no LF.
''' - Server, one of:
'''   @LOGINOK LF "name=value" lines: connection={this login's connection number},
'''       build={server build number}, capabilities={comma list of the ServerCapabilities flag
'''       names that are on, e.g. Version18,Version19}, chaturl=, dataportalurl=, webchartsurl=,
'''       gateway=, gatewayport=, gatewayportssl=. Unknown names are ignored, missing ones keep
'''       their value. They fill MyServer.ServerLicence (MyConnection, BuildVersion,
'''       Capabilities, ChatURL, DataPortalURL, WebChartsURL, GatewayAddress, GatewayPort,
'''       GatewayPortSSL), ConnectedServerBuildNumber and MyServerStatus (Build, ServerAddress);
'''       IsLoggedIn is set and OnLoginSuccess raised. The server then sends the start-up data
'''       (@NAMEDUSER, @RIGHTS, @SITES ...) as ordinary messages.
'''   @LOGINFAILED:{reason}: ConnectionFailed and ConnectionFailedReason are set and
'''       OnError(reason) is raised. The server may then close the connection (stubs/ChatServer
'''       does after a refused @LOGIN, not after a refused @OPENIDCOMPLETE); while it is open,
'''       SendLogin may try again (e.g. after a new password), or Disconnect ends it.
'''   @OPENIDON: the server asks for an OpenId sign-in instead of the password (state Started).
'''       It then sends @OPENIDAUTH:{sign-in page URL}; once the user has signed in there, the
'''       program calls OpenIdComplete({the URL the page ended on}), which sends
'''       @OPENIDCOMPLETE:{that URL} (state Authenticating), and the server answers @LOGINOK or
'''       @LOGINFAILED as above. @OPENIDOFF: OpenId is off, a password login is wanted (state
'''       NotStarted). These @OPENID... messages also reach OnDataIn after the state is set.
'''   @LOGINOK leaves the OpenId state NotStarted; @LOGINFAILED during an OpenId sign-in leaves it
'''   NotInitialised.
''' - At any time the server may send @MESSAGEBOX:{text} (raised as OnMessageBox, not OnDataIn)
'''   and, when it shuts down, @SERVERCLOSING (raised as OnServerClosing) before it closes the
'''   connection. A closed connection raises OnDisconnected; one lost with an error raises
'''   OnError first.
'''
''' SendAndWait(Command, WaitForCmds) sends Command and returns the text of the first message
''' whose command is in the comma list WaitForCmds (empty: Command's own command), or "" after 30
''' seconds; that message also reaches OnDataIn.
'''
''' THREADS: the messages are read and their events raised, in order, on a receive thread of the
''' connection; DoEvents lets that thread run while the caller waits.
''' </summary>
Public Class clsSocket

    Public Event OnLoginSuccess()
    Public Event OnDataIn(CMD As String, Header As String, Message As String)
    Public Event OnServerClosing()
    Public Event OnDisconnected()
    Public Event OnError(ErrorMessage As String)
    Public Event OnMessageBox(Message As String)

    Public MyServer As clsServer
    Public MyServerStatus As clsServerStatus

    Public ServerAddress As String = "localhost"
    Public ServerPort As Integer = 8011
    Public ServerAuthenticationString As String = ""
    Public UserUserName As String = ""
    Public UserPassword As String = ""
    Public UserDisplayName As String = ""
    Public UserDepartment As String = ""
    Public ClientPlatform As String = ""
    Public ClientSetStatusAtLogin As Integer
    Public ServiceConnection As Boolean
    Public ServiceManagerConnection As Boolean
    Public LocalServiceConnection As Boolean
    Public LocalServiceName As String = ""
    Public UseWebSockets As Boolean

    Public FirewallType As Integer                  '0 = none, 1 = HTTP tunnel (CONNECT) through FirewallHost:FirewallPort
    Public FirewallHost As String = ""
    Public FirewallPort As Integer
    Public FirewallUser As String = ""
    Public FirewallPass As String = ""

    Public DebugLogEnabled As Boolean              'Writes every message in and out to the trace listeners
    Public IsShuttingDown As Boolean
    Public ConnectionFailed As Boolean
    Public ConnectionFailedReason As String = ""
    Public ConnectedServerBuildNumber As String = ""
    Public OpenIdState As WhosOnFirstCore.OpenIdState = WhosOnFirstCore.OpenIdState.Init

    Private blnIsLoggedIn As Boolean
    Private blnClosing As Boolean                  'Set by Disconnect, so the close is not reported as an error
    Private TCP As TcpClient
    Private TCPStream As IO.Stream
    Private ReadOnly SendLock As New Object
    Private WithEvents WS As clsWebSocket

    ' SendAndWait: the commands waited for, and the reply once it comes
    Private ReadOnly WaitLock As New Object
    Private WaitForCommands As String()
    Private WaitReply As String

    Public ReadOnly Property IsConnected As Boolean
        Get
            If UseWebSockets Then Return WS IsNot Nothing AndAlso WS.Connected
            ' Once Disconnect has closed it, Mono's socket may still say Connected when the receive
            ' thread's read returns after the close.
            Return Not blnClosing AndAlso TCP IsNot Nothing AndAlso TCP.Client IsNot Nothing AndAlso TCP.Client.Connected
        End Get
    End Property

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            Return blnIsLoggedIn AndAlso IsConnected
        End Get
    End Property

#Region "Connect and disconnect"

    ''' <summary>
    ''' Opens the connection and sends the login. True when both went out; the login's result
    ''' comes later as OnLoginSuccess or OnError.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            CloseConnection()
            ConnectionFailed = False
            ConnectionFailedReason = ""
            IsShuttingDown = False
            blnClosing = False
            blnIsLoggedIn = False

            If UseWebSockets Then
                WS = New clsWebSocket
                WS.ServerAddress = ServerAddress
                WS.ServerPort = ServerPort
                WS.FireWallType = FirewallType
                WS.FireWallHost = FirewallHost
                WS.FireWallPort = FirewallPort
                WS.FireWallUser = FirewallUser
                WS.FireWallPass = FirewallPass
                If Not WS.Connect() Then
                    ConnectionFailed = True
                    ConnectionFailedReason = WS.ConnectionFailedReason
                    Return False
                End If
            Else
                Dim NewTCP As New TcpClient
                Dim NewStream As IO.Stream
                If FirewallType = 0 Then
                    NewTCP.Connect(ServerAddress, ServerPort)
                    NewStream = NewTCP.GetStream
                ElseIf FirewallType = 1 Then
                    NewTCP.Connect(FirewallHost, If(FirewallPort > 0, FirewallPort, 80))
                    NewStream = NewTCP.GetStream
                    OpenTunnel(NewStream)
                Else
                    Throw New NotSupportedException("Firewall type " & FirewallType.ToString & " is not supported: use 0 (none) or 1 (HTTP tunnel).")
                End If
                TCP = NewTCP
                TCPStream = NewStream
                Dim Reader As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "clsSocket receive"}
                Reader.Start(NewTCP)
            End If

            If MyServerStatus IsNot Nothing Then MyServerStatus.ServerAddress = ServerAddress
            Return SendLogin()

        Catch ex As Exception
            ConnectionFailed = True
            ConnectionFailedReason = ex.Message
            Return False
        End Try
    End Function

    ' Asks an HTTP proxy for a tunnel to the server (CONNECT) and reads its answer up to the
    ' empty line; anything but a 2xx status fails the connect.
    Private Sub OpenTunnel(Stream As IO.Stream)
        Dim Target As String = ServerAddress & ":" & ServerPort.ToString
        Dim Request As String = "CONNECT " & Target & " HTTP/1.1" & vbCrLf & "Host: " & Target & vbCrLf
        If FirewallUser.Length > 0 Then Request &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(FirewallUser & ":" & FirewallPass)) & vbCrLf
        Dim Data() As Byte = Encoding.ASCII.GetBytes(Request & vbCrLf)
        Stream.Write(Data, 0, Data.Length)
        Dim Answer As New StringBuilder
        Do Until Answer.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = Stream.ReadByte
            If b < 0 Then Throw New IO.IOException("The firewall closed the connection.")
            Answer.Append(ChrW(b))
        Loop
        Dim StatusLine() As String = Answer.ToString.Split(" "c)
        If StatusLine.Length < 2 OrElse Not StatusLine(1).StartsWith("2") Then Throw New IO.IOException("The firewall refused the tunnel: " & Answer.ToString.Split(ChrW(13))(0))
    End Sub

    ''' <summary>Closes the connection; OnDisconnected follows.</summary>
    Public Sub Disconnect()
        Try
            blnClosing = True
            If UseWebSockets Then
                If WS IsNot Nothing Then WS.Disconnect()
            ElseIf TCP IsNot Nothing Then
                ' The receive thread sees the end of the stream and reports the disconnection.
                TCP.Client.Shutdown(SocketShutdown.Both)
                TCP.Close()
            End If
        Catch ex As Exception
            SystemError("clsSocket.Disconnect", "")
        End Try
    End Sub

    ' Drops an earlier connection without reporting it: its receive thread finds it is no
    ' longer the current one.
    Private Sub CloseConnection()
        Dim OldTCP As TcpClient = TCP
        Dim OldWS As clsWebSocket = WS
        TCP = Nothing
        TCPStream = Nothing
        WS = Nothing
        If OldTCP IsNot Nothing Then OldTCP.Close()
        If OldWS IsNot Nothing Then OldWS.Disconnect()
    End Sub

    Private Sub ConnectionClosed(ErrorMessage As String)
        blnIsLoggedIn = False
        If ErrorMessage.Length > 0 AndAlso Not blnClosing Then RaiseEvent OnError(ErrorMessage)
        RaiseEvent OnDisconnected()
    End Sub

    ''' <summary>Lets the receive thread handle what has arrived while the caller waits.</summary>
    Public Sub DoEvents()
        Thread.Sleep(10)
    End Sub

#End Region

#Region "Login"

    ''' <summary>Sends the @LOGIN message from the current settings.</summary>
    Public Function SendLogin() As Boolean
        Dim Kind As String = "operator", ServiceName As String = ""
        If LocalServiceConnection Then
            Kind = "localservice" : ServiceName = LocalServiceName
        ElseIf ServiceConnection Then
            Kind = "service" : ServiceName = MyServer.MyConnectedUser.MyName
        ElseIf ServiceManagerConnection Then
            Kind = "servicemanager"
        End If
        Return Send("@LOGIN:" & ServerAuthenticationString & vbLf &
                    "kind=" & Kind & vbLf &
                    "user=" & UserUserName & vbLf &
                    "password=" & UserPassword & vbLf &
                    "name=" & UserDisplayName & vbLf &
                    "department=" & UserDepartment & vbLf &
                    "service=" & ServiceName & vbLf &
                    "platform=" & ClientPlatform & vbLf &
                    "status=" & ClientSetStatusAtLogin.ToString)
    End Function

    ''' <summary>Completes an OpenId sign-in with the URL the sign-in page ended on.</summary>
    Public Function OpenIdComplete(OpenIdUrl As String) As Boolean
        If Not Send("@OPENIDCOMPLETE:" & OpenIdUrl) Then Return False
        OpenIdState = WhosOnFirstCore.OpenIdState.Authenticating
        Return True
    End Function

    ' Fills the licence from the "name=value" lines of @LOGINOK.
    Private Sub LoginSucceeded(Body As String)
        Dim Licence As clsLicence = MyServer.ServerLicence
        For Each Line As String In Body.Split(ChrW(10))
            Dim EqualsSign As Integer = Line.IndexOf("="c)
            If EqualsSign < 1 Then Continue For
            Dim Value As String = Line.Substring(EqualsSign + 1).TrimEnd(ChrW(13))
            Select Case Line.Substring(0, EqualsSign).Trim.ToLowerInvariant
                Case "connection" : Licence.MyConnection = Value.IntFromString
                Case "build"
                    ConnectedServerBuildNumber = Value
                    Licence.BuildVersion = Value.IntFromString
                    If MyServerStatus IsNot Nothing Then MyServerStatus.Build = Value
                Case "capabilities" : Licence.Capabilities = CapabilitiesFromList(Value)
                Case "chaturl" : Licence.ChatURL = Value
                Case "dataportalurl" : Licence.DataPortalURL = Value
                Case "webchartsurl" : Licence.WebChartsURL = Value
                Case "gateway" : Licence.GatewayAddress = Value
                Case "gatewayport" : Licence.GatewayPort = Value.IntFromString
                Case "gatewayportssl" : Licence.GatewayPortSSL = Value.IntFromString
            End Select
        Next
        OpenIdState = WhosOnFirstCore.OpenIdState.NotStarted
        ConnectionFailed = False
        ConnectionFailedReason = ""
        blnIsLoggedIn = True
        RaiseEvent OnLoginSuccess()
    End Sub

    ' Each name in the comma list turns on the ServerCapabilities flag of that name.
    Private Shared Function CapabilitiesFromList(List As String) As ServerCapabilities
        Dim Caps As New ServerCapabilities
        For Each Name As String In List.Split(","c)
            Dim Flag As Reflection.PropertyInfo = GetType(ServerCapabilities).GetProperty(Name.Trim, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If Flag IsNot Nothing AndAlso Flag.PropertyType Is GetType(Boolean) Then Flag.SetValue(Caps, True)
        Next
        Return Caps
    End Function

#End Region

#Region "Sending"

    ''' <summary>Sends one message; False when not connected or the send fails.</summary>
    Public Function Send(Message As String) As Boolean
        Try
            If Not IsConnected Then Return False
            ' The login is logged without its password.
            If DebugLogEnabled Then Trace.WriteLine("clsSocket > " & If(Message.StartsWith("@LOGIN:"), "@LOGIN", Message))
            If UseWebSockets Then Return WS.SendWebSocket(Message)
            Dim Data() As Byte = Encoding.UTF8.GetBytes(Message & ChrW(0))
            SyncLock SendLock
                TCPStream.Write(Data, 0, Data.Length)
            End SyncLock
            Return True
        Catch ex As Exception
            ConnectionFailedReason = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends Command and waits up to 30 seconds for a reply whose command is in the comma list
    ''' WaitForCmds (empty: the command sent); returns the reply's text, or "" when none came. The
    ''' reply also reaches OnDataIn as usual.
    ''' </summary>
    Public Function SendAndWait(Command As String, Optional WaitForCmds As String = "") As String
        Dim Commands As String = WaitForCmds
        If Commands.Length = 0 Then Commands = SplitMessage(Command)(0)
        SyncLock WaitLock
            WaitForCommands = Commands.ToUpperInvariant.Split(","c).Select(Function(c) c.Trim).ToArray
            WaitReply = Nothing
            If Not Send(Command) Then WaitForCommands = Nothing : Return ""
            Dim Until As Date = Now.AddSeconds(30)
            Do While WaitReply Is Nothing AndAlso Now < Until
                Monitor.Wait(WaitLock, 100)
            Loop
            WaitForCommands = Nothing
            Return If(WaitReply, "")
        End SyncLock
    End Function

#End Region

#Region "Receiving"

    ''' <summary>Splits a message into its command, header and text (see FRAMING above).</summary>
    Public Shared Function SplitMessage(Message As String) As String()
        Dim Header As String = ""
        Dim Body As String = ""
        Dim FirstLine As String = Message
        Dim LF As Integer = Message.IndexOf(ChrW(10))
        If LF >= 0 Then
            FirstLine = Message.Substring(0, LF).TrimEnd(ChrW(13))
            Body = Message.Substring(LF + 1)
        End If
        Dim CMD As String = FirstLine
        Dim Colon As Integer = FirstLine.IndexOf(":"c)
        If Colon >= 0 Then
            CMD = FirstLine.Substring(0, Colon)
            If LF >= 0 Then Header = FirstLine.Substring(Colon + 1) Else Body = FirstLine.Substring(Colon + 1)
        End If
        Return {CMD, Header, Body}
    End Function

    ' Reads the TCP stream, cuts it at each NUL and handles every whole message in turn.
    Private Sub ReceiveLoop(State As Object)
        Dim MyTCP As TcpClient = CType(State, TcpClient)
        Dim Stream As IO.Stream = TCPStream
        Dim Pending As New IO.MemoryStream
        Dim Buffer(65535) As Byte
        Dim ErrorMessage As String = ""
        Try
            Do
                Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                If Count <= 0 Then Exit Do
                Dim Start As Integer = 0
                For i As Integer = 0 To Count - 1
                    If Buffer(i) = 0 Then
                        Pending.Write(Buffer, Start, i - Start)
                        ' The message is decoded only once whole, so a character split between
                        ' two reads comes out right.
                        Dim Message As String = Encoding.UTF8.GetString(Pending.ToArray)
                        Pending.SetLength(0)
                        Start = i + 1
                        If MyTCP Is TCP Then MessageReceived(Message)
                    End If
                Next
                Pending.Write(Buffer, Start, Count - Start)
            Loop
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        ' A connection replaced by a newer Connect is not reported.
        If MyTCP Is TCP Then
            MyTCP.Close()
            ConnectionClosed(ErrorMessage)
        End If
    End Sub

    Private Sub WS_OnDataIn(Message As String) Handles WS.OnDataIn
        MessageReceived(Message)
    End Sub

    Private Sub WS_OnDisconnect() Handles WS.OnDisconnect
        ConnectionClosed(WS.LastError)
    End Sub

    ' Handles one received message: the login exchange here, everything else to OnDataIn.
    Private Sub MessageReceived(Message As String)
        Try
            If DebugLogEnabled Then Trace.WriteLine("clsSocket < " & Message)
            Dim Parts() As String = SplitMessage(Message)
            Dim CMD As String = Parts(0)

            Select Case CMD.ToUpperInvariant
                Case "@LOGINOK"
                    LoginSucceeded(Parts(2))
                    Exit Sub
                Case "@LOGINFAILED"
                    If OpenIdState = WhosOnFirstCore.OpenIdState.Started OrElse OpenIdState = WhosOnFirstCore.OpenIdState.Authenticating Then OpenIdState = WhosOnFirstCore.OpenIdState.NotInitialised
                    ConnectionFailed = True
                    ConnectionFailedReason = Parts(2)
                    RaiseEvent OnError(Parts(2))
                    Exit Sub
                Case "@MESSAGEBOX"
                    RaiseEvent OnMessageBox(Parts(2))
                    Exit Sub
                Case "@SERVERCLOSING"
                    RaiseEvent OnServerClosing()
                    Exit Sub
                Case "@OPENIDON"
                    OpenIdState = WhosOnFirstCore.OpenIdState.Started
                Case "@OPENIDOFF"
                    OpenIdState = WhosOnFirstCore.OpenIdState.NotStarted
            End Select

            ' A reply SendAndWait is waiting for
            SyncLock WaitLock
                If WaitForCommands IsNot Nothing AndAlso WaitForCommands.Contains(CMD.ToUpperInvariant) Then
                    WaitReply = Parts(2)
                    Monitor.PulseAll(WaitLock)
                End If
            End SyncLock

            RaiseEvent OnDataIn(CMD, Parts(1), Parts(2))
        Catch ex As Exception
            SystemError("clsSocket.MessageReceived", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
