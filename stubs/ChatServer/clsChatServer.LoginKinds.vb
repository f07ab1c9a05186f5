' Stand-in chat server (see clsChatServer.vb): the other kinds of login that 010's clsSocket sends,
' the OpenId sign-in and the two-factor request.
' - A service or local service (kind=service, localservice) logs in with the authentication string
'   alone. It is kept apart from the operators, so no operator list, chat or visitor event reaches
'   it, and it has the super-admin right only, as clsServer.CanSendSuperAdminCommands lets every
'   service connection send those commands. A service manager (kind=servicemanager) logs in with
'   its user name and password as an operator does; what it asks for after that is up to its flags.
' - OpenId: the sign-in service can't be had. A user whose record says OpenId=True gets @OPENIDON
'   and @OPENIDAUTH with the address of a plain sign-in page on the web port, in place of the
'   service's page; it asks for the user's password and ends on an address that carries a one-time
'   token, which @OPENIDCOMPLETE brings back. A later password login on the same connection gets
'   @OPENIDOFF first.
' - Two-factor request (@SENDTWOFACTORAUTH): no mail or text message can be sent here, so the
'   message and its code are told to the visitor on the visitor port instead.
Imports System.Text.RegularExpressions

Partial Public Class clsChatServer

    Public ReadOnly Services As New List(Of clsOperatorConnection)     'Logged-in service and local-service connections
    ' The OpenId sign-ins under way, by the state their page's address names.
    Private ReadOnly OpenIdSignIns As New Dictionary(Of String, clsOpenIdSignIn)
    Private ReadOnly OpenIdConnections As New HashSet(Of clsOperatorConnection)   'Told @OPENIDON and not logged in since

    Private Class clsOpenIdSignIn
        Public Op As clsOperatorConnection
        Public User As clsServerUser
        Public Values As Dictionary(Of String, String)                  'The values of the login that asked for it
        Public Token As String = ""                                     'Set once the page has signed the user in
    End Class

#Region "Services"

    ' @LOGIN of kind service or localservice: clsSocket sends no user, only the service's name
    ' (service=).
    Private Sub ServiceLogin(Op As clsOperatorConnection, Values As Dictionary(Of String, String))
        Dim Name As String = Value(Values, "service")
        Services.Add(Op)
        LoginAccepted(Op, New clsServerUser With {.DisplayName = If(Name.Length > 0, Name, Values("kind")), .Rights = "YNNNNNNNNNNN"}, Values)
    End Sub

    ' A connection has closed: its OpenId sign-ins are dropped. True when it was a service's.
    Private Function ServiceLeft(Op As clsOperatorConnection) As Boolean
        ForgetOpenId(Op)
        If Not Services.Remove(Op) Then Return False
        LogReaders.Remove(Op)
        WriteLog(Op.User.DisplayName & " left (connection " & Op.Connection.ToString & ")")
        Return True
    End Function

#End Region

#Region "OpenId sign-in"

    ' A login of a user marked for OpenId starts a sign-in (True): @OPENIDON, then the address of
    ' the sign-in page. Any other login goes on with the password, after @OPENIDOFF where this
    ' connection was told @OPENIDON.
    Private Function OpenIdSignIn(Op As clsOperatorConnection, User As clsServerUser, Values As Dictionary(Of String, String)) As Boolean
        ForgetOpenId(Op)
        If User Is Nothing OrElse Not Value(User.Values, "OpenId").Equals("True", StringComparison.OrdinalIgnoreCase) OrElse WebPort = 0 Then
            If OpenIdConnections.Remove(Op) Then Op.Send("@OPENIDOFF")
            Return False
        End If
        Dim State As String = Guid.NewGuid.ToString("N")
        OpenIdSignIns(State) = New clsOpenIdSignIn With {.Op = Op, .User = User, .Values = Values}
        OpenIdConnections.Add(Op)
        Op.Send("@OPENIDON")
        Op.Send("@OPENIDAUTH:" & WebAddress() & "openid?state=" & State)
        WriteLog(User.DisplayName & " is asked to sign in with OpenId")
        Return True
    End Function

    Private Sub ForgetOpenId(Op As clsOperatorConnection)
        For Each State As String In OpenIdSignIns.Where(Function(s) s.Value.Op Is Op).Select(Function(s) s.Key).ToList
            OpenIdSignIns.Remove(State)
        Next
    End Sub

    ' @OPENIDCOMPLETE:{the address the sign-in page ended on}: its token, once, logs the user in.
    Private Sub OpenIdComplete(Op As clsOperatorConnection, Url As String)
        Dim Token As String = Regex.Match(Url, "[?&]token=([0-9a-f]+)").Groups(1).Value
        Dim SignIn As clsOpenIdSignIn = OpenIdSignIns.Values.FirstOrDefault(Function(s) s.Op Is Op AndAlso s.Token.Length > 0 AndAlso s.Token = Token)
        If SignIn Is Nothing Then
            WriteLog("OpenId sign-in refused: the token is not valid.")
            Op.Send("@LOGINFAILED:The sign-in is not valid.")
            Exit Sub
        End If
        ForgetOpenId(Op)
        OpenIdConnections.Remove(Op)
        LoginAccepted(Op, SignIn.User, SignIn.Values)
    End Sub

    ' The sign-in page on the web port (False for any other address). GET /openid?state= shows a
    ' form for the user's password; posted with the right one, it is sent on (303) to the final
    ' address /openid/done?token=, a one-time token.
    Private Function OpenIdPage(Head As String, Body As String, Stream As IO.Stream) As Boolean
        Dim Target As Match = Regex.Match(Head, "^(GET|POST) /openid(/done)?(\?\S*)? ")
        If Not Target.Success Then Return False
        Dim Posted As Boolean = Target.Groups(1).Value = "POST"
        Dim Query As String = "&" & If(Posted, Body, Target.Groups(3).Value.TrimStart("?"c))
        Dim Field = Function(Name As String) Net.WebUtility.UrlDecode(Regex.Match(Query, "&" & Name & "=([^&]*)").Groups(1).Value)
        Dim Status As String = "200 OK", Location As String = "", Page As String
        SyncLock Lock
            Dim SignIn As clsOpenIdSignIn = Nothing
            If Target.Groups(2).Value = "/done" Then
                Page = "Signed in. Go back to the chat client."
            ElseIf Not OpenIdSignIns.TryGetValue(Field("state"), SignIn) Then
                Status = "404 Not Found"
                Page = "There is no such sign-in."
            ElseIf Posted AndAlso Field("password") = SignIn.User.Password Then
                SignIn.Token = Guid.NewGuid.ToString("N")
                Status = "303 See Other"
                Location = "Location: " & WebAddress() & "openid/done?token=" & SignIn.Token & vbCrLf
                Page = ""
            Else
                Page = If(Posted, "The password is not valid.<br>", "") & "<form method=""post"" action=""/openid"">Sign in as " & System.Security.SecurityElement.Escape(SignIn.User.DisplayName) &
                    ": <input type=""hidden"" name=""state"" value=""" & Field("state") & """><input type=""password"" name=""password""><input type=""submit"" value=""Sign in""></form>"
            End If
        End SyncLock
        Dim Data() As Byte = Text.Encoding.UTF8.GetBytes("<html><body>" & Page & "</body></html>")
        Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & Location & "Content-Type: text/html; charset=utf-8" & vbCrLf & "Content-Length: " & Data.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        Stream.Write(Reply, 0, Reply.Length)
        Stream.Write(Data, 0, Data.Length)
        Return True
    End Function

#End Region

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function LoginKindsMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Select Case CMD
            Case "@SENDTWOFACTORAUTH"
                ' site key, chat UID, send to, code, message (tab separated)
                Dim Fields() As String = (Args & vbTab & vbTab & vbTab & vbTab).Split(CChar(vbTab))
                Dim ChatVisitor As clsVisitorConnection = Visitors.FirstOrDefault(Function(v) v.ChatUID.Length > 0 AndAlso v.ChatUID = Fields(1) AndAlso v.Site.SiteKey = Fields(0))
                If ChatVisitor Is Nothing OrElse ChatVisitor.ChatOperator IsNot Op OrElse Fields(2).Length = 0 Then
                    WriteLog("Two-factor request of " & Op.User.DisplayName & " not sent: no chat of theirs " & Fields(1))
                Else
                    ' In place of the mail or text message to the address or number
                    ChatVisitor.Tell("(Message to " & Fields(2) & ") " & Fields(4) & " Code: " & Fields(3))
                    WriteLog("Two-factor code for " & Fields(2) & " told to " & ChatVisitor.Name)
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

End Class
