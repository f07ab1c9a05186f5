'****************************************************************
'* Stand-in for nsoftware.IPWorksWS.Websocketclient (outside
'* component, not served here), over
'* System.Net.WebSockets.ClientWebSocket. Only the members 010's
'* clsWebSocket calls: a blocking Connect (extra request headers,
'* an HTTP tunnel proxy), text messages in and out, and
'* Disconnect. Incoming messages are raised on a receive thread.
'****************************************************************
Imports System.Net
Imports System.Net.WebSockets
Imports System.Threading

''' <summary>Firewall settings. FirewallType 0 = none, 1 = HTTP tunnel proxy at Host:Port; AutoDetect takes the system's proxy.</summary>
Public Class Firewall
    Public Property AutoDetect As Boolean
    Public Property FirewallType As Integer
    Public Property Host As String = ""
    Public Property Port As Integer = 80
    Public Property User As String = ""
    Public Property Password As String = ""
End Class

Public Class WebsocketclientConnectedEventArgs
    Inherits EventArgs
    ' 0 when the connection is made, else an error code.
    Public Property StatusCode As Integer
    Public Property Description As String = ""
End Class

Public Class WebsocketclientDisconnectedEventArgs
    Inherits EventArgs
    ' The WebSocket close status (1000 = normal closure), or 0 when none was given.
    Public Property StatusCode As Integer
    Public Property Description As String = ""
End Class

Public Class WebsocketclientDataInEventArgs
    Inherits EventArgs
    ' 1 = text message (TextB holds its UTF-8 bytes), 2 = binary message.
    Public Property DataFormat As Integer
    Public Property Text As String = ""
    Public Property TextB As Byte()
    Public Property EOM As Boolean
End Class

Public Class WebsocketclientReadyToSendEventArgs
    Inherits EventArgs
End Class

Public Class WebsocketclientSSLServerAuthenticationEventArgs
    Inherits EventArgs
    Public Property CertEncoded As String = ""
    Public Property Status As String = ""
    Public Property Accept As Boolean
End Class

Public Class Websocketclient

    Public Event OnConnected(sender As Object, e As WebsocketclientConnectedEventArgs)
    Public Event OnDisconnected(sender As Object, e As WebsocketclientDisconnectedEventArgs)
    Public Event OnDataIn(sender As Object, e As WebsocketclientDataInEventArgs)
    Public Event OnReadyToSend(sender As Object, e As WebsocketclientReadyToSendEventArgs)
    ' Declared for its callers; ClientWebSocket gives no per-connection certificate hook, so
    ' wss:// certificates get the system's own check and this is not raised.
    Public Event OnSSLServerAuthentication(sender As Object, e As WebsocketclientSSLServerAuthenticationEventArgs)

    Public Property RuntimeLicense As String = ""
    Public ReadOnly Property Firewall As New Firewall
    ' ClientWebSocket follows no redirect during the handshake: a redirect fails the Connect.
    Public Property FollowRedirects As Boolean
    ' Extra handshake headers, "Name: Value" lines.
    Public Property OtherHeaders As String = ""

    Private Socket As ClientWebSocket
    Private ReadOnly SendLock As New Object
    ' BufferMessage=true raises whole messages; false raises each fragment as it comes.
    Private BufferMessage As Boolean
    Private InBufferSize As Integer = 65536
    Private OutBufferSize As Integer = 16384

    Public ReadOnly Property Connected As Boolean
        Get
            Return Socket IsNot Nothing AndAlso Socket.State = WebSocketState.Open
        End Get
    End Property

    ''' <summary>Sets "Name=Value" (BufferMessage, InBufferSize, OutBufferSize) and returns the value now in force.</summary>
    Public Function Config(ConfigurationString As String) As String
        Dim Parts() As String = ConfigurationString.Split("="c)
        Dim Name As String = Parts(0).Trim.ToLowerInvariant
        Dim HasValue As Boolean = Parts.Length > 1
        Select Case Name
            Case "buffermessage"
                If HasValue Then BufferMessage = Parts(1).Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
                Return BufferMessage.ToString
            Case "inbuffersize"
                If HasValue Then InBufferSize = CInt(Parts(1))
                Return InBufferSize.ToString
            Case "outbuffersize"
                If HasValue Then OutBufferSize = CInt(Parts(1))
                Return OutBufferSize.ToString
            Case Else
                Throw New ArgumentException("Unknown configuration setting: " & Parts(0))
        End Select
    End Function

    ''' <summary>Opens the connection and returns once it is open; a failure raises OnConnected with a nonzero StatusCode and throws.</summary>
    Public Sub Connect(URL As String)
        If Not URL.StartsWith("ws://", StringComparison.OrdinalIgnoreCase) AndAlso Not URL.StartsWith("wss://", StringComparison.OrdinalIgnoreCase) Then URL = "ws://" & URL
        Dim NewSocket As New ClientWebSocket
        NewSocket.Options.SetBuffer(InBufferSize, OutBufferSize)
        For Each HeaderLine As String In OtherHeaders.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim Colon As Integer = HeaderLine.IndexOf(":"c)
            If Colon > 0 Then NewSocket.Options.SetRequestHeader(HeaderLine.Substring(0, Colon).Trim, HeaderLine.Substring(Colon + 1).Trim)
        Next
        Select Case Firewall.FirewallType
            Case 0
                NewSocket.Options.Proxy = If(Firewall.AutoDetect, WebRequest.DefaultWebProxy, Nothing)
            Case 1
                Dim Tunnel As New WebProxy(Firewall.Host, Firewall.Port)
                If Firewall.User.Length > 0 Then Tunnel.Credentials = New NetworkCredential(Firewall.User, Firewall.Password)
                NewSocket.Options.Proxy = Tunnel
            Case Else
                Throw New NotSupportedException("Firewall type " & Firewall.FirewallType & " is not supported; use 0 (none) or 1 (HTTP tunnel).")
        End Select
        Try
            NewSocket.ConnectAsync(New Uri(URL), CancellationToken.None).GetAwaiter().GetResult()
        Catch ex As Exception
            Dim Reason As String = If(ex.InnerException IsNot Nothing, ex.Message & " " & ex.InnerException.Message, ex.Message)
            RaiseEvent OnConnected(Me, New WebsocketclientConnectedEventArgs With {.StatusCode = 1, .Description = Reason})
            Throw
        End Try
        Socket = NewSocket
        RaiseEvent OnConnected(Me, New WebsocketclientConnectedEventArgs With {.StatusCode = 0, .Description = "OK"})
        Dim Receiver As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "Websocketclient receive"}
        Receiver.Start(NewSocket)
        RaiseEvent OnReadyToSend(Me, New WebsocketclientReadyToSendEventArgs)
    End Sub

    ''' <summary>Sends Text as one text message.</summary>
    Public Sub SendText(Text As String)
        If Not Connected Then Throw New InvalidOperationException("Not connected.")
        Dim Data() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
        ' ClientWebSocket allows one send at a time.
        SyncLock SendLock
            Socket.SendAsync(New ArraySegment(Of Byte)(Data), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
        End SyncLock
    End Sub

    ''' <summary>Closes the connection normally; OnDisconnected follows from the receive thread.</summary>
    Public Sub Disconnect()
        If Not Connected Then Return
        Socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).GetAwaiter().GetResult()
    End Sub

    Private Sub ReceiveLoop(State As Object)
        Dim ThisSocket As ClientWebSocket = CType(State, ClientWebSocket)
        Dim Buffer(InBufferSize - 1) As Byte
        Dim Message As New IO.MemoryStream
        Dim CloseCode As Integer
        Dim CloseText As String = ""
        Try
            Do
                Dim Result As WebSocketReceiveResult = ThisSocket.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), CancellationToken.None).GetAwaiter().GetResult()
                If Result.MessageType = WebSocketMessageType.Close Then
                    If Result.CloseStatus.HasValue Then CloseCode = CInt(Result.CloseStatus.Value)
                    CloseText = If(Result.CloseStatusDescription, "")
                    ' Answer the server's close when it started the closing.
                    If ThisSocket.State = WebSocketState.CloseReceived Then ThisSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).GetAwaiter().GetResult()
                    Exit Do
                End If
                Message.Write(Buffer, 0, Result.Count)
                If Result.EndOfMessage OrElse Not BufferMessage Then
                    Dim Data() As Byte = Message.ToArray()
                    Message.SetLength(0)
                    Dim IsText As Boolean = (Result.MessageType = WebSocketMessageType.Text)
                    RaiseEvent OnDataIn(Me, New WebsocketclientDataInEventArgs With {
                        .DataFormat = If(IsText, 1, 2),
                        .TextB = Data,
                        .Text = If(IsText, System.Text.Encoding.UTF8.GetString(Data), ""),
                        .EOM = Result.EndOfMessage})
                End If
            Loop
        Catch ex As Exception
            ' The connection dropped without a close handshake.
            CloseCode = CInt(WebSocketCloseStatus.EndpointUnavailable)
            CloseText = ex.Message
        End Try
        ThisSocket.Dispose()
        RaiseEvent OnDisconnected(Me, New WebsocketclientDisconnectedEventArgs With {.StatusCode = CloseCode, .Description = CloseText})
    End Sub

End Class
