Imports Xunit
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports SyveLor

''' <summary>
''' clsSocket's framing and login exchange (documented at the top of clsSocket.vb), against a
''' listener in the test that plays the server's side of the TCP connection.
''' </summary>
Public Class clsSocketTests

    ''' <summary>
    ''' Builds a client aimed at the test's listener, whose port is read back from LocalEndpoint
    ''' because the listener is started on port 0. The user name and password set here are the ones
    ''' the login assertions look for.
    ''' </summary>
    Private Shared Function NewSocket(Listener As TcpListener) As clsSocket
        Dim Socket As New clsSocket
        Socket.MyServer = New clsServer
        Socket.ServerAddress = "127.0.0.1"
        Socket.ServerPort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Socket.ServerAuthenticationString = "auth:1"
        Socket.UserUserName = "ann"
        Socket.UserPassword = "secret"
        Return Socket
    End Function

    ' Reads one NUL-ended message from the client.
    Private Shared Function ReadMessage(Stream As NetworkStream) As String
        Dim Bytes As New List(Of Byte)
        Do
            Dim b As Integer = Stream.ReadByte
            ' ReadByte gives -1 when the stream ends and 0 for the NUL ending a message, so either
            ' stops the loop. The bytes are decoded together at the end so that a character spread
            ' over several bytes stays whole.
            If b <= 0 Then Exit Do
            Bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(Bytes.ToArray)
    End Function

    ''' <summary>
    ''' Sends only Count bytes from Start, which lets a test split one encoded buffer into pieces at
    ''' any byte.
    ''' </summary>
    Private Shared Sub Write(Stream As NetworkStream, Data() As Byte, Start As Integer, Count As Integer)
        Stream.Write(Data, Start, Count)
        Stream.Flush()
        ' Lets the client read this piece on its own.
        Thread.Sleep(150)
    End Sub

    <Fact>
    Public Sub MessagesSplitAcrossReadsOrSharingOneReadArriveWholeAfterTheLogin()
        ' Port 0 lets the system pick a free port, so tests don't clash over a fixed one.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Dim Socket As clsSocket = NewSocket(Listener)
            Dim Received As New BlockingCollection(Of String)
            Dim LoggedIn As New ManualResetEventSlim
            ' CMD, header and message are joined with "|" so each arrival is checked as one
            ' string. The BlockingCollection lets the test thread wait for the handler's thread.
            AddHandler Socket.OnDataIn, Sub(CMD, Header, Message) Received.Add(CMD & "|" & Header & "|" & Message)
            AddHandler Socket.OnLoginSuccess, Sub() LoggedIn.Set()

            ' The listener is already started, so Connect succeeds and its connection waits in the
            ' queue until AcceptTcpClient below takes it.
            Assert.True(Socket.Connect())
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Dim Stream As NetworkStream = Client.GetStream
                Dim Login As String = ReadMessage(Stream)
                Assert.StartsWith("@LOGIN:auth:1" & vbLf, Login)
                Assert.Contains(vbLf & "user=ann" & vbLf, Login)
                Assert.Contains(vbLf & "password=secret" & vbLf, Login)

                ' The login reply in two pieces.
                Dim Reply() As Byte = Encoding.UTF8.GetBytes("@LOGINOK" & vbLf & "connection=7" & vbLf & "build=1234" & vbLf & "capabilities=Version18,Version19" & ChrW(0))
                ' "@LOGINOK" and its LF take 9 bytes, so the cut at 10 leaves just the "c" of
                ' "connection" in the first piece.
                Write(Stream, Reply, 0, 10)
                Write(Stream, Reply, 10, Reply.Length - 10)
                Assert.True(LoggedIn.Wait(5000))
                Assert.True(Socket.IsLoggedIn)
                Assert.Equal(7, Socket.MyServer.ServerLicence.MyConnection)
                Assert.True(Socket.MyServer.ServerLicence.Capabilities.Version19)
                Assert.Equal("1234", Socket.ConnectedServerBuildNumber)

                ' Two messages, the cut falling inside the two bytes of "é".
                Dim Two() As Byte = Encoding.UTF8.GetBytes("@MESSAGE:7:a" & vbLf & "Café" & vbLf & "line 2" & ChrW(0) & "@STATUS:3" & ChrW(0))
                ' "@MESSAGE:7:a", LF and "Caf" are 16 bytes, so Cut is 17 and the first piece ends
                ' after the first of the two bytes of "é". The second piece then holds the rest of
                ' that message and all of "@STATUS:3".
                Dim Cut As Integer = Encoding.UTF8.GetByteCount("@MESSAGE:7:a" & vbLf & "Caf") + 1
                Write(Stream, Two, 0, Cut)
                Write(Stream, Two, Cut, Two.Length - Cut)

                Dim First As String = Nothing, Second As String = Nothing
                Assert.True(Received.TryTake(First, 5000))
                Assert.Equal("@MESSAGE|7:a|Café" & vbLf & "line 2", First)
                Assert.True(Received.TryTake(Second, 5000))
                ' With no LF after "@STATUS:3", the expected header is empty and "3" is the
                ' message.
                Assert.Equal("@STATUS||3", Second)
            End Using
        Finally
            ' This runs in Finally so that the port is released even when an assertion throws.
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RefusedLoginGivesTheReasonAndLeavesTheConnectionOpenForAnotherTry()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Dim Socket As clsSocket = NewSocket(Listener)
            Dim Errors As New BlockingCollection(Of String)
            AddHandler Socket.OnError, Sub(Message) Errors.Add(Message)

            Assert.True(Socket.Connect())
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Dim Stream As NetworkStream = Client.GetStream
                ' The login is only read off the stream here, so the refusal that follows answers
                ' it.
                ReadMessage(Stream)
                Dim Refusal() As Byte = Encoding.UTF8.GetBytes("@LOGINFAILED:Wrong password" & ChrW(0))
                Write(Stream, Refusal, 0, Refusal.Length)

                Dim Reason As String = Nothing
                Assert.True(Errors.TryTake(Reason, 5000))
                Assert.Equal("Wrong password", Reason)
                Assert.True(Socket.ConnectionFailed)
                Assert.Equal("Wrong password", Socket.ConnectionFailedReason)
                Assert.False(Socket.IsLoggedIn)

                ' The same connection is still usable after the refusal, so a new login goes out
                ' on it and is read from the same stream.
                Socket.UserPassword = "right"
                Assert.True(Socket.SendLogin())
                Assert.Contains(vbLf & "password=right" & vbLf, ReadMessage(Stream))
            End Using
        Finally
            Listener.Stop()
        End Try
    End Sub

End Class
