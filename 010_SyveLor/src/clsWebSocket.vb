Imports System.Text
Imports nsoftware.IPWorksWS

Namespace SyveLor
''' <summary>
''' Wraps the IPWorks client. It builds a new client on each Connect and passes incoming text, send
''' readiness and disconnection on as its own events.
''' </summary>
Public Class clsWebSocket

    Private WithEvents WebSocket As Websocketclient
    Public Event OnDataIn(Message As String)
    Public Event OnReadyToSend()
    Public Event OnDisconnect()
    Public LastError As String
    Public ServerPort As Integer = 8013
    Public FireWallType As Integer

    Public FireWallPort As Integer
    Public FireWallHost As String = ""
    Public FireWallUser As String = ""
    Public FireWallPass As String = ""

    Dim strServerAddress As String = "localhost"
    Public ConnectionFailed As Boolean
    Public ConnectionFailedReason As String = ""

    Public Property ServerAddress As String
        Get
            Return strServerAddress
        End Get
        Set(ByVal value As String)
            strServerAddress = value
        End Set
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            '	Return connected property of WebSocket if associated
            '	otherwise return false.
            If WebSocket IsNot Nothing Then Return WebSocket.Connected Else Return False
        End Get
    End Property

    Public Function Connect() As Boolean

        Try

            ' Assigning a new client to the WithEvents field unhooks these handlers from any
            ' earlier instance, so that instance's events no longer arrive here.
            WebSocket = New Websocketclient
            WebSocket.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            WebSocket.Config("BufferMessage=true")
            WebSocket.Config("InBufferSize=131072")
            WebSocket.Config("OutBufferSize=32768")
            ' Auto-detection is turned on for every connection. The explicit settings below apply
            ' only when FireWallType is nonzero.
            WebSocket.Firewall.AutoDetect = True
            WebSocket.FollowRedirects = True
            WebSocket.OtherHeaders = "x-WhosOn-Mode: raw" & vbNewLine

            If FireWallType <> 0 Then
                WebSocket.Firewall.FirewallType = FireWallType
                WebSocket.Firewall.Host = FireWallHost
                ' A zero port leaves the component's own default port in place.
                If FireWallPort <> 0 Then WebSocket.Firewall.Port = FireWallPort
                WebSocket.Firewall.User = FireWallUser
                WebSocket.Firewall.Password = FireWallPass
            Else
                WebSocket.Firewall.FirewallType = 0
            End If

            ' Reset before connecting, so that OnConnected, raised during the attempt, can mark a
            ' failure for this attempt only.
            ConnectionFailed = False
            ConnectionFailedReason = ""

            '	Assume to connect once only in most cases - connection failure
            '	will force the safety monitor to keep trying.
            Try
                ' With the defaults this builds "localhost:8013". A port of 0 or less sends the
                ' address alone.
                WebSocket.Connect(ServerAddress & IIf(ServerPort > 0, ":" & ServerPort.ToString, "").ToString)
            Catch
                ConnectionFailed = True
                ConnectionFailedReason = Err.Description
                Return False
            End Try

            '	New check for connectability
            Return WebSocket.Connected

        Catch
            ConnectionFailed = True
            ConnectionFailedReason = Err.Description
            Return False
        End Try

    End Function


    Public Sub Disconnect()

        '	Issue a disconnection
        On Error Resume Next
        ' Errors here are ignored, and a client that is not connected is left alone.
        If WebSocket IsNot Nothing Then
            If WebSocket.Connected Then WebSocket.Disconnect()
        End If

    End Sub

    Public Function SendWebSocket(Message As String) As Boolean

        Try
            ' An empty message is never sent and reports False.
            If Message.Length = 0 Then Return False

            ' Before the first Connect, WebSocket is Nothing. The exception is caught, LastError
            ' is set and False is returned.
            If WebSocket.Connected Then
                WebSocket.SendText(Message)
                Return True
            End If

            Return False

        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    Private Sub WebSocket_OnConnected(ByVal sender As Object, ByVal e As WebsocketclientConnectedEventArgs) Handles WebSocket.OnConnected
        On Error Resume Next
        '*--------------------------------*
        '*   OnConnected is fired when a *
        '*     connection is completed.  *
        '*--------------------------------*
        '
        If e.StatusCode > 0 Then
            ' A positive StatusCode marks the attempt as failed and keeps the component's
            ' description as the reason.
            ConnectionFailed = True
            ConnectionFailedReason = e.Description
        End If
    End Sub

    Private Sub WebSocket_OnSSLServerAuthentication(sender As Object, e As WebsocketclientSSLServerAuthenticationEventArgs) Handles WebSocket.OnSSLServerAuthentication
        '	The certificate is accepted only when the component's own validation accepts it
    End Sub

    Private Sub WebSocket_OnDataIn(ByVal sender As Object, ByVal e As WebsocketclientDataInEventArgs) Handles WebSocket.OnDataIn
        Try
            Dim TextData As String
            ' With DataFormat 1 the raw bytes are decoded as UTF-8 by first converting them to
            ' UTF-16. Any other format uses the component's Text.
            If e.DataFormat = 1 Then
                Dim utf8bytes = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Unicode, e.TextB)
                TextData = System.Text.Encoding.Unicode.GetString(utf8bytes)
            Else
                TextData = e.Text
            End If
            ' An exception thrown by an OnDataIn handler is caught and logged here.
            RaiseEvent OnDataIn(TextData)
        Catch
            SystemError("clsWebSocket.OnDataIn", "")
        End Try
    End Sub

    Private Sub WebSocket_OnDisconnected(ByVal sender As Object, ByVal e As WebsocketclientDisconnectedEventArgs) Handles WebSocket.OnDisconnected
        On Error Resume Next

        '*--------------------------------*
        '*   OnDisconnected is fired when *
        '*     the connection to the     *
        '*    WebSocket server is dropped, *
        '*      reset, timed out, etc.   *
        '*--------------------------------*
        '
        If e.StatusCode <> 0 And e.StatusCode <> 1000 Then
            ' Status 1000 is the WebSocket normal closure code and 0 means no error, so both leave
            ' LastError empty. Any other status keeps the description.
            LastError = e.Description
        Else
            LastError = ""
        End If
        ' Raised for every disconnection, normal or not, and LastError tells them apart.
        RaiseEvent OnDisconnect()
    End Sub

    Private Sub WebSocket_OnReadyToSend(ByVal sender As Object, ByVal e As WebsocketclientReadyToSendEventArgs) Handles WebSocket.OnReadyToSend
        '*--------------------------------*
        '*   OnReadyToSend is fired when  *
        '*   the network does not have     *
        '*   buffer space after a SendText*
        '*   call and the component has   *
        '*    sent as many characters as  *
        '*     it can.  This event will   *
        '*   fire when buffer space is    *
        '*  available and more data can   *
        '*     be sent to the network.    *
        '*--------------------------------*
        '
        RaiseEvent OnReadyToSend()
    End Sub

End Class
End Namespace
