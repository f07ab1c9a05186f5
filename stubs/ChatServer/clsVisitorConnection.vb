' Part of stubs/ChatServer, the stand-in for the chat server that 010_SyveLor connects to: one web
' site visitor, joined with a plain TCP client such as nc. The visitor types text lines: first the
' site and their name, then /page, /chat, /typing, /file, /field, /survey and /quit, and in a chat what they say.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class clsVisitorConnection

    Public ReadOnly Server As clsChatServer
    Public Connection As Integer                    'The visitor's connection number, as clsServer's chats know it
    Public Site As clsServerSite
    Public Name As String = ""
    Public UserName As String = ""                  'Tells visitors from one IP address apart
    Public IP As String = ""
    Public SessionStarted As Date = Now
    Public ReadOnly Pages As New List(Of KeyValuePair(Of Date, String))   'Time and page of each view, in order
    Public LookupAddress As String = ""             'The address GeoIP looks up for the visitor (/address), "": the IP
    Public ProspectTypes As Integer                 'Bit mask of the site's prospect types the visitor is marked as

    ' The visitor's chat: ChatUID is empty when there is none.
    Public ChatUID As String = ""
    Public Department As String = ""
    Public ChatOperator As clsOperatorConnection    'Nothing while the chat waits in the queue
    Public LastVisitorLine As Date
    Public IsTyping As Boolean
    Public Invited As Boolean                       'An operator invited the visitor to chat
    Public ReopeningLine As String = ""             'The line that opened a softly closed chat again, until an operator takes it
    Public AskedField As String = ""                'The field an operator asked for, answered with /field
    Public SurveyAnswers As String = ""             'Pre-chat survey answers (/survey) for the next chat request, as XML

    Private ReadOnly Client As TcpClient
    Private ReadOnly Writer As IO.StreamWriter

    Public Sub New(Server As clsChatServer, Client As TcpClient)
        Me.Server = Server
        Me.Client = Client
        IP = CType(Client.Client.RemoteEndPoint, IPEndPoint).Address.ToString
        Writer = New IO.StreamWriter(Client.GetStream, New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
    End Sub

    Public ReadOnly Property GridKey As String
        Get
            Return Site.SiteKey & ":" & IP & ":" & UserName
        End Get
    End Property

    ''' <summary>Writes one line to the visitor; a failed write closes the connection.</summary>
    Public Sub Tell(Text As String)
        Try
            SyncLock Writer
                Writer.WriteLine(Text)
            End SyncLock
        Catch
            Close()
        End Try
    End Sub

    Public Sub Close()
        Try
            Client.Close()
        Catch
        End Try
    End Sub

    ''' <summary>Asks for the site and the name, then reads the visitor's lines until they leave.</summary>
    Public Sub Run()
        Dim Joined As Boolean
        Try
            Dim Reader As New IO.StreamReader(Client.GetStream, Encoding.UTF8)
            Tell("Welcome. Which site are you visiting? (" & String.Join(", ", Server.Settings.Sites.Select(Function(s) s.Domain)) & ")")
            Do While Site Is Nothing
                Dim Line As String = Reader.ReadLine
                If Line Is Nothing Then Exit Sub
                Site = Server.Settings.Sites.FirstOrDefault(Function(s) s.Domain.Equals(Line.Trim, StringComparison.OrdinalIgnoreCase) OrElse s.SiteKey = Line.Trim)
                If Site Is Nothing Then Tell("No such site here. Which site are you visiting?")
            Loop
            Tell("Your name?")
            Do While Name.Length = 0
                Dim Line As String = Reader.ReadLine
                If Line Is Nothing Then Exit Sub
                Name = Line.Replace(":", " ").Replace(vbTab, " ").Trim
            Loop
            If Server.IsBlocked(Me) Then Tell("You are blocked from this server.") : Exit Sub
            Server.VisitorArrived(Me)
            Joined = True
            Tell("You are on " & Site.Domain & ", page /. Type /page <path> to view a page, /chat [department] to ask for a chat, /typing [text so far] to show the operator you are typing, /file <name> <text> to send a file, /field <answer> to answer an operator's question, /survey name=value; ... to answer a survey, /address <ip> to be looked up (GeoIP) as coming from that address, /quit to leave. In a chat, every other line goes to the operator.")
            Do
                Dim Line As String = Reader.ReadLine
                If Line Is Nothing Then Exit Do
                Line = Line.TrimEnd(ChrW(13))
                Dim Command As String = Line.Split(" "c)(0).ToLowerInvariant
                Dim Argument As String = Line.Substring(Command.Length).Trim
                Select Case Command
                    Case "/page" : Server.VisitorPage(Me, If(Argument.Length > 0, Argument, "/"))
                    Case "/chat" : Server.VisitorAsksChat(Me, Argument)
                    Case "/typing" : Server.VisitorTyping(Me) : Server.VisitorActionsCommand(Me, Command, Argument)
                    Case "/file", "/field", "/survey" : Server.VisitorActionsCommand(Me, Command, Argument)
                    Case "/address" : LookupAddress = Argument
                    Case "/quit" : Exit Do
                    Case Else
                        If Line.Trim.Length > 0 Then Server.VisitorLine(Me, Line)
                End Select
            Loop
        Catch ex As Exception
            Server.WriteLog("Visitor " & Connection.ToString & " lost: " & ex.Message)
        Finally
            If Joined Then Server.VisitorLeft(Me)
            Close()
        End Try
    End Sub

End Class
