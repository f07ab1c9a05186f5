' Part of stubs/ChatServer, the stand-in for the chat server that 010_SyveLor connects to: one
' operator's connection, over TCP (each message UTF-8 text ended by a NUL byte) or over WebSocket
' (one text message each), as 010's clsSocket.vb documents at its top.
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class clsOperatorConnection

    Public ReadOnly Server As clsChatServer
    Public Connection As Integer                    'This login's connection number, 0 until logged in
    Public User As clsServerUser                    'Nothing until logged in
    Public Status As Integer                        '0 online, 1 busy, 2 be right back, 3 away
    Public StatusDescription As String = ""
    Public VisitorEvents As Boolean                 'Set by @STARTEVENTS: gets @EV and @ER
    Public ChatEvents As Boolean                    'Set by @STARTCHATEVENTS: gets the chat list, @CHAT and @CEND

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As IO.Stream
    Private ReadOnly IsWebSocket As Boolean
    Private WS As WebSocket
    Private ReadOnly SendLock As New Object

    Public Sub New(Server As clsChatServer, Client As TcpClient, IsWebSocket As Boolean)
        Me.Server = Server
        Me.Client = Client
        Me.IsWebSocket = IsWebSocket
        Stream = Client.GetStream
    End Sub

    ''' <summary>Reads the messages until the connection closes; each goes to the server in turn.</summary>
    Public Sub Run()
        Try
            If IsWebSocket Then
                If Not Handshake() Then Exit Sub
                WS = WebSocketProtocol.CreateFromStream(Stream, True, Nothing, TimeSpan.FromSeconds(30))
                Dim Buffer(65535) As Byte
                Dim Message As New IO.MemoryStream
                Do
                    Dim Result As WebSocketReceiveResult = WS.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), CancellationToken.None).GetAwaiter.GetResult
                    If Result.MessageType = WebSocketMessageType.Close Then Exit Do
                    Message.Write(Buffer, 0, Result.Count)
                    If Result.EndOfMessage Then
                        Server.OperatorMessage(Me, Encoding.UTF8.GetString(Message.ToArray))
                        Message.SetLength(0)
                    End If
                Loop
            Else
                Dim Pending As New List(Of Byte)
                Dim Buffer(65535) As Byte
                Do
                    Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                    If Count <= 0 Then Exit Do
                    For i As Integer = 0 To Count - 1
                        If Buffer(i) = 0 Then
                            Server.OperatorMessage(Me, Encoding.UTF8.GetString(Pending.ToArray))
                            Pending.Clear()
                        Else
                            Pending.Add(Buffer(i))
                        End If
                    Next
                Loop
            End If
        Catch ex As Exception
            Server.WriteLog("Operator connection " & Connection.ToString & " lost: " & ex.Message)
        Finally
            Close()
            Server.OperatorLeft(Me)
        End Try
    End Sub

    ' Answers the WebSocket opening handshake (RFC 6455): reads the request up to its empty line
    ' and accepts it with the hash of its Sec-WebSocket-Key.
    Private Function Handshake() As Boolean
        Dim Request As New StringBuilder
        Do Until Request.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = Stream.ReadByte
            If b < 0 Then Return False
            Request.Append(ChrW(b))
        Loop
        Dim Key As String = ""
        For Each Line As String In Request.ToString.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            If Line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then Key = Line.Substring(18).Trim
        Next
        Dim Answer As String
        If Key.Length = 0 Then
            Answer = "HTTP/1.1 400 Bad Request" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
        Else
            Dim Accept As String
            Using Sha As SHA1 = SHA1.Create
                Accept = Convert.ToBase64String(Sha.ComputeHash(Encoding.ASCII.GetBytes(Key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            End Using
            Answer = "HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & Accept & vbCrLf & vbCrLf
        End If
        Dim Data() As Byte = Encoding.ASCII.GetBytes(Answer)
        Stream.Write(Data, 0, Data.Length)
        Return Key.Length > 0
    End Function

    ''' <summary>Sends one message; a connection that fails is closed.</summary>
    Public Sub Send(Message As String)
        Try
            SyncLock SendLock
                If IsWebSocket Then
                    If WS Is Nothing OrElse WS.State <> WebSocketState.Open Then Exit Sub
                    WS.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(Message)), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter.GetResult()
                Else
                    Dim Data() As Byte = Encoding.UTF8.GetBytes(Message & ChrW(0))
                    Stream.Write(Data, 0, Data.Length)
                End If
            End SyncLock
        Catch ex As Exception
            Server.WriteLog("Send to operator connection " & Connection.ToString & " failed: " & ex.Message)
            Close()
        End Try
    End Sub

    Public Sub Close()
        Try
            If WS IsNot Nothing AndAlso WS.State = WebSocketState.Open Then
                WS.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(1000)
            End If
            Client.Close()
        Catch
        End Try
    End Sub

End Class
