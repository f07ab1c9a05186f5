Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Test helper: the server end of one clsSocket connection on this machine, speaking the framing
''' written at the top of clsSocket (UTF-8 messages, each ended by a NUL byte). A test sends the
''' server's messages and reads the client's, in order.
''' </summary>
Public Class LoopbackChatServer
    Implements IDisposable

    Private ReadOnly Listener As TcpListener
    Private Client As TcpClient
    Private Stream As NetworkStream
    Private ReadOnly Pending As New List(Of Byte)

    Public Sub New()
        Listener = New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
    End Sub

    ''' <summary>The address a client connects to: "localhost:port".</summary>
    Public ReadOnly Property Address As String
        Get
            Return "localhost:" & CType(Listener.LocalEndpoint, IPEndPoint).Port.ToString
        End Get
    End Property

    Public Sub Send(Message As String)
        Accept()
        Dim Data() As Byte = Encoding.UTF8.GetBytes(Message & ChrW(0))
        Stream.Write(Data, 0, Data.Length)
    End Sub

    ''' <summary>The client's next message; fails the test after 10 seconds without one.</summary>
    Public Function Receive() As String
        Accept()
        Dim Buffer(4095) As Byte
        Do
            Dim NulAt As Integer = Pending.IndexOf(0)
            If NulAt >= 0 Then
                Dim Message As String = Encoding.UTF8.GetString(Pending.GetRange(0, NulAt).ToArray)
                Pending.RemoveRange(0, NulAt + 1)
                Return Message
            End If
            Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
            If Count <= 0 Then Throw New IO.IOException("The client closed the connection.")
            Pending.AddRange(Buffer.Take(Count))
        Loop
    End Function

    ''' <summary>Reads the client's messages until those read so far satisfy Done; returns them.</summary>
    Public Function ReceiveUntil(Done As Func(Of List(Of String), Boolean)) As List(Of String)
        Dim Messages As New List(Of String)
        Do
            Messages.Add(Receive())
        Loop Until Done(Messages)
        Return Messages
    End Function

    Private Sub Accept()
        If Client IsNot Nothing Then Exit Sub
        Dim Waiting = Listener.AcceptTcpClientAsync()
        If Not Waiting.Wait(10000) Then Throw New TimeoutException("No client connected.")
        Client = Waiting.Result
        Stream = Client.GetStream
        Stream.ReadTimeout = 10000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Client IsNot Nothing Then Client.Close()
        Listener.Stop()
    End Sub
End Class
