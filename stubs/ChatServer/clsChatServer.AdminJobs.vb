' Stand-in chat server (see clsChatServer.vb): the operator jobs of previous chats, user reports, users and administration.
' Every chat of this run is kept from the visitor's request to its end; an ended chat is a previous
' chat (@CHATS at login, @NEWPREVCHAT and its lines as @PREVCHAT when it ends). The reports are
' counted from those chats. Users, user groups and work periods are kept in memory and changed by
' the operators who may save settings. Mail can't be sent here: a transcript is kept in
' SentTranscripts and logged. The chat search web service of clsServer.CannedWebServices is served
' on the web port (setting webport), whose address the login reply names as webchartsurl.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Partial Public Class clsChatServer

    Public WebPort As Integer                       'The web services' port once started (0: none)

    ' The address of the web port's root, "http://address:port/".
    Private Function WebAddress() As String
        Return "http://" & Settings.Address & ":" & WebPort.ToString & "/"
    End Function

    ' Every chat of this run, in the order asked for; Ended is set once it is over.
    Private ReadOnly Chats As New List(Of clsServerChat)
    ''' <summary>The transcripts operators had sent (@SENDTRANSCRIPT), in place of the mail server.</summary>
    Public ReadOnly SentTranscripts As New List(Of Net.Mail.MailMessage)
    Private ReadOnly UserGroups As New List(Of Dictionary(Of String, String))
    Private ReadOnly WorkPeriods As New List(Of Dictionary(Of String, String))
    ' The files operators uploaded (@UPLOAD), as @UPLOADEDFILES lists them: name, hashed name, URL
    ' (empty: the chats' addresses on the web port give it, clsChatServer.VisitorActions.vb), dated,
    ' last accessed, size, user, visitor name, by a visitor, pinned, site key. The hashed name is the
    ' SHA-1 of the contents, "_" and the name.
    Private ReadOnly UploadedFiles As New List(Of String())

    ' The fields of the records, by the names that clsUser/clsUserGroup/clsWorkPeriod.INIData write:
    ' @USERS (dctUsers.Update; "" is sent empty, so no password leaves the server), @USERSLIST (its
    ' short form), @USERGROUPS (dctUserGroups.Update) and @WORKPERIODS (colWorkPeriods.Update).
    Private Shared ReadOnly UserFields() As String = {"UserName", "", "Admin", "KeepLog", "FullName", "Department", "Email", "Phone", "Title", "SMS", "Rights", "SiteKeys",
        "AutoAcceptChats", "MaxChats", "Lang", "SkillsList", "WorkPeriodID", "Photo", "GroupID", "", "ExternalID", "Bio", "Supervisor", "IsBot"}
    Private Shared ReadOnly UserListFields() As String = {"UserName", "Admin", "Supervisor", "FullName", "Department", "Email", "PhotoAssigned", "IsBot", "SiteKeys",
        "SkillsList", "WorkPeriodID", "MaxChats", "Phone", "CanOperatorChatStore"}
    Private Shared ReadOnly GroupFields() As String = {"GroupID", "UserGroupName", "Department", "Admin", "Rights", "SiteKeys", "WorkPeriodID", "Lang", "MaxChats",
        "AutoAcceptChats", "SkillIDList", "XMLTag", "ModeratorList", "Supervisor"}
    Private Shared ReadOnly WorkPeriodFields() As String = {"ID", "Name", "CreatedByUser", "Day1", "Day2", "Day3", "Day4", "Day5", "Day6", "Day7"}

    ' The reports (colUserReports.UpdateFromServer): ID, name, group, chart type (ChartTypes: 0 line,
    ' 1 bar), chart field, chart label, flags (report, label is a date, from/to dates, for date,
    ' alerts) and site keys (empty: all).
    Private Shared ReadOnly Reports() As String = {"1" & vbTab & "Chats per operator" & vbTab & "Chats" & vbTab & "1" & vbTab & "Chats" & vbTab & "Operator" & vbTab & "YNYNN" & vbTab,
        "2" & vbTab & "Chats per day" & vbTab & "Chats" & vbTab & "0" & vbTab & "Chats" & vbTab & "Date" & vbTab & "YYYNN" & vbTab}

    ''' <summary>Start-up data for a new login of these jobs.</summary>
    Private Sub AdminJobsLoginData(Op As clsOperatorConnection)
        Dim U As clsServerUser = Op.User
        ' @NAMEDUSER (clsServer.UpdateNamedUser): admin, name, department, email, phone, mobile, title,
        ' maximum chats, client licence, supervisor, password change, auto accept, bot, minimum
        ' password length, UTC bias, client options (tabs and line ends as %TAB%, %CR%, %LF%),
        ' team leader, group.
        Dim Group As Dictionary(Of String, String) = UserGroups.FirstOrDefault(Function(g) g("GroupID") = UserValue(U, "GroupID"))
        Op.Send("@NAMEDUSER:" & String.Join(vbTab, {YN(IsAdmin(U)), U.DisplayName, U.Department, UserValue(U, "Email"), UserValue(U, "Phone"), UserValue(U, "SMS"),
            UserValue(U, "Title"), UserValue(U, "MaxChats"), "", YN(IsSupervisor(U)), "N", UserValue(U, "AutoAcceptChats"), UserValue(U, "IsBot"), "6", "0",
            UserValue(U, "ClientOptions").Replace(vbTab, "%TAB%").Replace(vbCr, "%CR%").Replace(vbLf, "%LF%"), "N", If(Group Is Nothing, "", Value(Group, "UserGroupName"))}))
        ' The chats that have ended, a day of a site at a time, then the lines of each.
        For Each ChatsOfDay In Chats.Where(Function(c) c.Ended <> Date.MinValue).GroupBy(Function(c) c.Site.SiteKey & ":" & c.Requested.ToString("yyyy-MM-dd"))
            Op.Send("@CHATS:" & ChatsOfDay.Key & vbLf & String.Join(Chr(27), ChatsOfDay.Select(AddressOf PreviousChatRow)))
            For Each Chat As clsServerChat In ChatsOfDay
                Op.Send(PreviousChatLines(Chat))
            Next
        Next
        SendUploadedFiles(Op)
    End Sub

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function AdminJobsMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Dim U As clsServerUser = Op.User
        Select Case CMD
            Case "@GETCHATVISIT"
                ' site:ip:user name:chat: the visit of a chat going on or over
                Dim ChatUID As String = Args.Substring(Args.LastIndexOf(":"c) + 1)
                Dim Chat As clsServerChat = KeptChat(ChatUID)
                Dim Live As clsVisitorConnection = Visitors.FirstOrDefault(Function(v) v.ChatUID = ChatUID)
                If Chat IsNot Nothing Then Op.Send("@VISITDETAILCHAT:" & Args & vbLf & If(Live IsNot Nothing, VisitDetail(Live), Chat.VisitDetail))
            Case "@DELETECHATS"
                ' site LF chat UIDs (comma or line separated): supervisors only
                Dim SiteKey As String = Args.Split(ChrW(10))(0)
                If Not IsSupervisor(U) Then
                    Op.Send("@MESSAGEBOX:Only a supervisor may delete chats.")
                    Return True
                End If
                Dim UIDs As String() = Args.Substring(SiteKey.Length).Split({","c, ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                Dim Deleted As List(Of clsServerChat) = Chats.Where(Function(c) c.Site.SiteKey = SiteKey AndAlso c.Ended <> Date.MinValue AndAlso UIDs.Contains(c.ChatUID)).ToList
                If Deleted.Count = 0 Then Return True
                Chats.RemoveAll(AddressOf Deleted.Contains)
                ' @DELETEDCHATS: site LF "chat UID<space>time it was asked for" each, comma separated
                SendToAll("@DELETEDCHATS:" & SiteKey & vbLf & String.Join(",", Deleted.Select(Function(c) c.ChatUID & " " & c.Requested.ToString("yyyy-MM-dd HH:mm:ss"))))
                WriteLog(U.DisplayName & " deleted " & Deleted.Count.ToString & " chat(s) of site " & SiteKey)
            Case "@SENDTRANSCRIPT"
                ' site, chat, to, from, subject, SMS (Y/N), message; tab separated
                Dim Fields() As String = (Args & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab).Split(ChrW(9))
                Dim Chat As clsServerChat = KeptChat(Fields(1))
                If Chat Is Nothing OrElse Fields(2).Length = 0 Then Return True
                Dim Body As New Text.StringBuilder(If(Fields(6).Length > 0, Fields(6) & vbCrLf & vbCrLf, ""))
                For Each Line As String In Chat.Lines
                    Dim Parts() As String = Line.Split({vbTab}, 3, StringSplitOptions.None)
                    Body.AppendLine(Parts(0) & " " & If(Parts(1) = "0", Chat.VisitorName, Chat.Operators(CInt(Parts(1)) - 1).DisplayName) & ": " & Parts(2))
                Next
                Try
                    SentTranscripts.Add(New Net.Mail.MailMessage(If(Fields(3).Length > 0, Fields(3), "chat@" & Chat.Site.Domain), Fields(2), Fields(4), Body.ToString))
                    WriteLog("Transcript of the chat with " & Chat.VisitorName & " for " & Fields(2) & " (" & Chat.Lines.Count.ToString & " lines)")
                Catch ex As FormatException
                    Op.Send("@MESSAGEBOX:The transcript was not sent: " & ex.Message)
                End Try
            Case "@GETREPORTS"
                If CanViewReports(U) Then Op.Send("@REPORTS:" & String.Join(Chr(27), Reports))
            Case "@RUNREPORT"
                Op.Send(ReportResults(U, Args))
            Case "@GETUSERS"
                SendUsers(Op, MaySaveSettings(U))
            Case "@GETUSERSLIST"
                SendUsers(Op, False)
            Case "@GETSKILLS"
                SendSkills(Op)
            Case "@GETUSERGROUPS"
                Op.Send("@USERGROUPS:" & RecordsText(UserGroups, GroupFields))
            Case "@GETWORKPERIODS"
                Op.Send("@WORKPERIODS:" & RecordsText(WorkPeriods, WorkPeriodFields))
            Case "@PUTUSER", "@DELETEUSER", "@PUTUSERGROUP", "@DELETEUSERGROUP", "@PUTWORKPERIOD", "@DELETEWORKPERIOD"
                If Not MaySaveSettings(U) Then
                    Op.Send("@MESSAGEBOX:You may not change the users or their settings.")
                    Return True
                End If
                Dim Refusal As String = ChangeUsers(Op, CMD, Args)
                If Refusal.Length > 0 Then
                    Op.Send("@MESSAGEBOX:" & Refusal)
                Else
                    WriteLog(U.DisplayName & ": " & CMD & " " & Args.Split(ChrW(10))(0))
                End If
            Case "@BROADCAST"
                If Not IsAdmin(U) Then
                    Op.Send("@MESSAGEBOX:Only an administrator may send a broadcast message.")
                    Return True
                End If
                For Each Other As clsOperatorConnection In Operators.Where(Function(o) o IsNot Op)
                    Other.Send("@MESSAGEBOX:" & U.DisplayName & ": " & Args)
                Next
                WriteLog(U.DisplayName & " broadcast: " & Args)
            Case "@CHANGEPASSWORD"
                ' user:old password:new password
                Dim Fields() As String = (Args & "::").Split(":"c)
                If Not Fields(0).Equals(U.UserName, StringComparison.OrdinalIgnoreCase) OrElse Fields(1) <> U.Password Then
                    Op.Send("@MESSAGEBOX:The password was not changed: the old password is not valid.")
                ElseIf Fields(2).Length < 6 Then
                    Op.Send("@MESSAGEBOX:The password was not changed: the new password needs at least 6 characters.")
                Else
                    U.Password = Fields(2)
                    Op.Send("@PASSWORDCHANGED:" & Fields(2))
                    WriteLog(U.DisplayName & " changed their password")
                End If
            Case "@UPLOAD"
                ' site:file name LF the contents in Base64: listed under its hash, then @UPLOADED:site:file name
                Dim Header As String = Args.Split(ChrW(10))(0)
                Dim Contents() As Byte
                Try
                    Contents = Convert.FromBase64String(Args.Substring(Header.Length).Trim)
                Catch ex As FormatException
                    Op.Send("@MESSAGEBOX:The file was not uploaded: " & ex.Message)
                    Return True
                End Try
                Dim Name As String = Clean(Header.Substring(Header.IndexOf(":"c) + 1))
                Dim Hashed As String = HashedName(Contents, Name)
                UploadedFiles.RemoveAll(Function(f) f(1) = Hashed)
                Dim SiteKey As String = Header.Substring(0, Math.Max(0, Header.IndexOf(":"c)))
                KeepFile(Settings.Sites.FirstOrDefault(Function(s) s.SiteKey = SiteKey), Name, Contents)
                UploadedFiles.Add({Name, Hashed, "", Now.ToString("yyyy-MM-dd HH:mm:ss"), Now.ToString("yyyy-MM-dd HH:mm:ss"), Contents.Length.ToString, U.UserName, "", "N", "N", SiteKey})
                Op.Send("@UPLOADED:" & Header.Substring(0, Header.IndexOf(":"c) + 1) & Name)
                SendUploadedFiles(Op)
                WriteLog(U.DisplayName & " uploaded " & Name & " (" & Contents.Length.ToString & " bytes)")
            Case "@CLIENTOPTIONS"
                ' Kept for the user and sent back in @NAMEDUSER at their next login.
                U.Values("ClientOptions") = Args
            Case Else
                Return False
        End Select
        Return True
    End Function

#Region "Chats"

    ' Called by the main piece as a chat is asked for, joined, spoken in and ended.
    Private Sub ChatOpened(Visitor As clsVisitorConnection)
        Chats.Add(New clsServerChat With {.ChatUID = Visitor.ChatUID, .Site = Visitor.Site, .IP = Visitor.IP, .UserName = Visitor.UserName, .VisitorName = Visitor.Name,
            .Department = Visitor.Department, .Requested = Now})
    End Sub

    Private Sub ChatJoined(Visitor As clsVisitorConnection, Op As clsOperatorConnection)
        Dim Chat As clsServerChat = ChatOf(Visitor)
        If Chat Is Nothing Then Exit Sub
        If Not Chat.Operators.Contains(Op.User) Then Chat.Operators.Add(Op.User)
        If Chat.Accepted = Date.MinValue Then Chat.Accepted = Now
    End Sub

    ' A line of the chat: Op is Nothing for the visitor's.
    Private Sub ChatLine(Visitor As clsVisitorConnection, Op As clsOperatorConnection, Line As String)
        Dim Chat As clsServerChat = ChatOf(Visitor)
        If Chat Is Nothing Then Exit Sub
        Chat.Lines.Add(Now.ToString("HH:mm:ss") & vbTab & If(Op Is Nothing, 0, Chat.Operators.IndexOf(Op.User) + 1).ToString & vbTab & Clean(Line))
    End Sub

    ' The chat is over: it becomes a previous chat, and every operator gets its row and its lines.
    Private Sub ChatClosed(Visitor As clsVisitorConnection)
        Dim Chat As clsServerChat = ChatOf(Visitor)
        If Chat Is Nothing Then Exit Sub
        Chat.Ended = Now
        Chat.VisitDetail = VisitDetail(Visitor)
        SendToAll("@NEWPREVCHAT:" & Chat.Site.SiteKey & ":" & Chat.Requested.ToString("yyyy-MM-dd") & vbLf & PreviousChatRow(Chat))
        SendToAll(PreviousChatLines(Chat))
    End Sub

    Private Function ChatOf(Visitor As clsVisitorConnection) As clsServerChat
        Return Chats.LastOrDefault(Function(c) c.ChatUID = Visitor.ChatUID AndAlso c.Ended = Date.MinValue)
    End Function

    ' A previous chat in the tab-separated form of dctPreviousChats.UpdatePreviousChat: row key
    ' (site:ip:user name), DNS, location, visit number, chat, operators, their departments, start,
    ' end, visitor, seconds waited, seconds chatted, invited, rating, left message email and text,
    ' skills, missed, missed seen, by, wanted department, sentiment, wrap-up, language, callback,
    ' callback time, phone, summary, tags, channel, state.
    Private Shared Function PreviousChatRow(Chat As clsServerChat) As String
        Dim Missed As Boolean = Chat.Operators.Count = 0
        Return String.Join(vbTab, {Chat.Site.SiteKey & ":" & Chat.IP & ":" & Chat.UserName, Chat.IP, "", "1", Chat.ChatUID,
            String.Join(",", Chat.Operators.Select(Function(u) u.DisplayName)), String.Join(",", Chat.Operators.Select(Function(u) u.Department).Distinct),
            Chat.Requested.ToString("yyyy-MM-dd HH:mm:ss"), Chat.Ended.ToString("yyyy-MM-dd HH:mm:ss"), Chat.VisitorName,
            CInt(If(Missed, Chat.Ended, Chat.Accepted).Subtract(Chat.Requested).TotalSeconds).ToString, If(Missed, 0, CInt(Chat.Ended.Subtract(Chat.Accepted).TotalSeconds)).ToString,
            "N", "0", "", "", "", YN(Missed), "N", "", Chat.Department, "0", Chat.WrapUpValue, "en", "N", "", "", "", String.Join(",", Chat.Tags), "", "0"})
    End Function

    ' @PREVCHAT: site:chat LF the chat in the form of clsChat.ChatData: the header (site:ip:user
    ' name, visitor, operators, start, left message email and text, end), then after Esc the lines
    ' (time, speaker, text; CR between), empty surveys, and the wrap-up and tags
    ' (clsChatServer.VisitData.vb).
    Private Shared Function PreviousChatLines(Chat As clsServerChat) As String
        Return "@PREVCHAT:" & Chat.Site.SiteKey & ":" & Chat.ChatUID & vbLf &
            String.Join(vbTab, {Chat.Site.SiteKey & ":" & Chat.IP & ":" & Chat.UserName, Chat.VisitorName, String.Join(",", Chat.Operators.Select(Function(u) u.DisplayName)),
                Chat.Requested.ToString("yyyy-MM-dd HH:mm:ss"), "", "", Chat.Ended.ToString("yyyy-MM-dd HH:mm:ss"), ""}) &
            Chr(27) & String.Join(vbCr, Chat.Lines) & Chr(27) & Chr(27) & Chr(27) & WrapUpAndTags(Chat)
    End Function

    Private Sub SendToAll(Message As String)
        For Each Op As clsOperatorConnection In Operators
            Op.Send(Message)
        Next
    End Sub

    ' A value with none of the separators the records use.
    Private Shared Function Clean(Text As String) As String
        Return Text.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(Chr(27), " ")
    End Function

#End Region

#Region "Chat search web service"

    ' One HTTP request on a connection of the web port: the SOAP call ChatSearchCompressed of
    ' CannedResponseService.asmx is answered; anything else is not found.
    Private Sub WebRequest(Client As TcpClient)
        Try
            Using Client
                Dim Stream As NetworkStream = Client.GetStream
                Dim Head As New Text.StringBuilder
                Do Until Head.ToString.EndsWith(vbCrLf & vbCrLf)
                    Dim b As Integer = Stream.ReadByte
                    If b < 0 Then Exit Sub
                    Head.Append(ChrW(b))
                Loop
                If Head.ToString.IndexOf("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) >= 0 Then Stream.Write(Text.Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf), 0, 25)
                Dim Body(CInt(Val(Regex.Match(Head.ToString, "Content-Length:\s*(\d+)", RegexOptions.IgnoreCase).Groups(1).Value)) - 1) As Byte
                Dim Count As Integer = 0
                Do While Count < Body.Length
                    Dim n As Integer = Stream.Read(Body, Count, Body.Length - Count)
                    If n <= 0 Then Exit Sub
                    Count += n
                Loop
                Dim Request As String = Text.Encoding.UTF8.GetString(Body)
                ' The OpenId sign-in page (clsChatServer.LoginKinds.vb) answers its own addresses.
                If OpenIdPage(Head.ToString, Request, Stream) Then Exit Sub
                Dim Status As String = "404 Not Found", Answer As String = "", Data() As Byte = Nothing
                If Head.ToString.StartsWith("POST /CannedResponseService.asmx") AndAlso Request.Contains("<ChatSearchCompressed ") Then
                    Status = "200 OK"
                    Answer = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                        "<ChatSearchCompressedResponse xmlns=""http://www.livechat-vendor.example/webservices/kb/""><ChatSearchCompressedResult>" &
                        System.Security.SecurityElement.Escape(ChatSearch(Request)) & "</ChatSearchCompressedResult></ChatSearchCompressedResponse></soap:Body></soap:Envelope>"
                ElseIf Head.ToString.StartsWith("GET ") AndAlso WebPage(Head.ToString.Split(" "c)(1), Answer) Then
                    ' A page of clsChatServer.OutsideServices.vb
                    Status = "200 OK"
                ElseIf Head.ToString.StartsWith("POST /psltranslationservices.asmx", StringComparison.OrdinalIgnoreCase) AndAlso Request.Contains("<Translate ") Then
                    Status = "200 OK" : Answer = TranslateAnswer(Request)
                ElseIf Head.ToString.StartsWith("GET ") AndAlso KeptFile(Head.ToString.Split(" "c)(1), Data) Then
                    ' A file sent in a chat (clsChatServer.VisitorActions.vb)
                    Status = "200 OK"
                End If
                Dim ContentType As String = If(Data Is Nothing, "text/xml; charset=utf-8", "application/octet-stream")
                If Data Is Nothing Then Data = Text.Encoding.UTF8.GetBytes(Answer)
                Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & "Content-Type: " & ContentType & vbCrLf & "Content-Length: " & Data.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Reply, 0, Reply.Length)
                Stream.Write(Data, 0, Data.Length)
            End Using
        Catch ex As Exception
            WriteLog("Web request failed: " & ex.Message)
        End Try
    End Sub

    ' ChatSearchCompressed(UserName, Password, SiteKey, FromDate, ToDate, SearchText): the ended
    ' chats of the site between the dates with the text, as "site:from:to" LF the rows (one a
    ' line) compressed as ExtensionMethods.CompressToBase64String does (4 bytes of the UTF-16
    ' length, then gzip), or "Error:" and why. A row is tab separated as
    ' clsServer.CannedWebServices_ChatSearchCompressedCompleted reads it (Version19 form).
    Private Function ChatSearch(Request As String) As String
        Dim Tag = Function(Name As String) Net.WebUtility.HtmlDecode(Regex.Match(Request, "<" & Name & ">(.*?)</" & Name & ">", RegexOptions.Singleline).Groups(1).Value)
        SyncLock Lock
            Dim U As clsServerUser = Settings.Users.FirstOrDefault(Function(x) x.UserName.Equals(Tag("UserName"), StringComparison.OrdinalIgnoreCase) AndAlso x.Password = Tag("Password"))
            If U Is Nothing Then Return "Error:The user name or password is not valid."
            Dim SiteKey As String = Tag("SiteKey"), Wanted As String = Tag("SearchText")
            If Not Settings.Sites.Any(Function(s) s.SiteKey = SiteKey) Then Return "Error:There is no site " & SiteKey & "."
            Dim FromDate As Date = CDate(Tag("FromDate")).Date, ToDate As Date = CDate(Tag("ToDate")).Date
            Dim Rows As New List(Of String)
            For Each Chat As clsServerChat In Chats.Where(Function(c) c.Ended <> Date.MinValue AndAlso c.Site.SiteKey = SiteKey AndAlso c.Requested.Date >= FromDate AndAlso c.Requested.Date <= ToDate AndAlso
                (c.VisitorName & vbTab & String.Join(vbTab, c.Operators.Select(Function(o) o.DisplayName)) & vbTab & String.Join(vbTab, c.Lines)).IndexOf(Wanted, StringComparison.OrdinalIgnoreCase) >= 0)
                Dim Missed As Boolean = Chat.Operators.Count = 0
                Rows.Add(String.Join(vbTab, {SiteKey, Chat.ChatUID, "", Chat.Requested.ToString("yyyy-MM-dd HH:mm:ss"), Chat.Ended.ToString("yyyy-MM-dd HH:mm:ss"), Chat.IP, Chat.VisitorName, "1",
                    Chat.IP, Chat.UserName, "", "", String.Join(",", Chat.Operators.Select(Function(o) o.DisplayName)), String.Join(",", Chat.Operators.Select(Function(o) o.Department).Distinct),
                    Chat.Department, "", CInt(If(Missed, Chat.Ended, Chat.Accepted).Subtract(Chat.Requested).TotalSeconds).ToString, "N", YN(Missed), "N", "", "0", "0", "", "", "", "", "", "N", "", "", "", "", ""}))
            Next
            Dim Plain() As Byte = Text.Encoding.Unicode.GetBytes(String.Join(vbLf, Rows))
            Using Packed As New IO.MemoryStream
                Packed.Write(BitConverter.GetBytes(Plain.Length), 0, 4)
                Using Zip As New IO.Compression.GZipStream(Packed, IO.Compression.CompressionMode.Compress, True)
                    Zip.Write(Plain, 0, Plain.Length)
                End Using
                Return SiteKey & ":" & FromDate.ToString("yyyy-MM-dd") & ":" & ToDate.ToString("yyyy-MM-dd") & vbLf & Convert.ToBase64String(Packed.ToArray)
            End Using
        End SyncLock
    End Function

#End Region

#Region "Reports"

    ' @RUNREPORT: the report's ExecuteXML (ID, SiteKey, FromDate, ToDate, AlertNo, Contains). The
    ' answer is @REPORTRESULTS: the same tags (and Error when refused) LF the column names, their
    ' SQL types and the rows, Esc between rows and tabs between fields.
    Private Function ReportResults(U As clsServerUser, Request As String) As String
        Dim Tag = Function(Name As String) Net.WebUtility.HtmlDecode(Regex.Match(Request, "<" & Name & ">(.*?)</" & Name & ">", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value)
        Dim ID As String = Tag("ID"), SiteKey As String = Tag("SiteKey"), Contains As String = Tag("Contains")
        Dim FromDate As Date = If(IsDate(Tag("FromDate")), CDate(Tag("FromDate")).Date, Date.MinValue)
        Dim ToDate As Date = If(IsDate(Tag("ToDate")) AndAlso CDate(Tag("ToDate")) > Date.MinValue, CDate(Tag("ToDate")).Date, Date.MaxValue.Date)
        Dim Header As String = "<ID>" & ID & "</ID><SiteKey>" & SiteKey & "</SiteKey><FromDate>" & Tag("FromDate") & "</FromDate><ToDate>" & Tag("ToDate") &
            "</ToDate><Contains>" & System.Security.SecurityElement.Escape(Contains) & "</Contains>"
        Dim Refusal As String = ""
        If Not CanViewReports(U) Then
            Refusal = "You may not view reports."
        ElseIf Not Reports.Any(Function(r) r.StartsWith(ID & vbTab)) Then
            Refusal = "There is no report " & ID & "."
        ElseIf Not Settings.Sites.Any(Function(s) s.SiteKey = SiteKey) Then
            Refusal = "There is no site " & SiteKey & "."
        End If
        If Refusal.Length > 0 Then Return "@REPORTRESULTS:" & Header & "<Error>" & System.Security.SecurityElement.Escape(Refusal) & "</Error>" & vbLf

        ' The ended chats of the site between the dates, with the text in their visitor, operators or lines.
        Dim Found As List(Of clsServerChat) = Chats.Where(Function(c) c.Ended <> Date.MinValue AndAlso c.Site.SiteKey = SiteKey AndAlso c.Requested.Date >= FromDate AndAlso c.Requested.Date <= ToDate AndAlso
            (Contains.Length = 0 OrElse (c.VisitorName & vbTab & String.Join(vbTab, c.Operators.Select(Function(o) o.DisplayName)) & vbTab & String.Join(vbTab, c.Lines)).IndexOf(Contains, StringComparison.OrdinalIgnoreCase) >= 0)).ToList
        Dim Rows As New List(Of String)
        If ID = "1" Then
            Rows.Add("Operator" & vbTab & "Chats" & vbTab & "Average wait")
            Rows.Add("varchar" & vbTab & "int" & vbTab & "int")
            For Each ByOperator In Found.SelectMany(Function(c) c.Operators.Select(Function(o) New With {.Name = o.DisplayName, .Wait = c.Accepted.Subtract(c.Requested).TotalSeconds})).GroupBy(Function(x) x.Name).OrderBy(Function(g) g.Key)
                Rows.Add(ByOperator.Key & vbTab & ByOperator.Count.ToString & vbTab & CInt(ByOperator.Average(Function(x) x.Wait)).ToString)
            Next
        Else
            Rows.Add("Date" & vbTab & "Chats" & vbTab & "Missed")
            Rows.Add("date" & vbTab & "int" & vbTab & "int")
            For Each ByDay In Found.GroupBy(Function(c) c.Requested.Date).OrderBy(Function(g) g.Key)
                Rows.Add(ByDay.Key.ToString("yyyy-MM-dd") & vbTab & ByDay.Count.ToString & vbTab & ByDay.Count(Function(c) c.Operators.Count = 0).ToString)
            Next
        End If
        Return "@REPORTRESULTS:" & Header & vbLf & String.Join(Chr(27), Rows)
    End Function

#End Region

#Region "Users and administration"

    ' @UPLOADEDFILES: the files the operator uploaded.
    Private Sub SendUploadedFiles(Op As clsOperatorConnection)
        Op.Send("@UPLOADEDFILES:" & String.Join(Chr(27), UploadedFiles.Where(Function(f) f(6) = Op.User.UserName).Select(Function(f) String.Join(vbTab, f))))
    End Sub

    ' Sends the users in the full form (to those who may change them) or the short one, then the
    ' skills that their SkillsList values name (from 1.8 they come with the user list).
    Private Sub SendUsers(Op As clsOperatorConnection, Full As Boolean)
        Dim Fields() As String = If(Full, UserFields, UserListFields)
        Op.Send(If(Full, "@USERS:", "@USERSLIST:") & String.Join(Chr(27), Settings.Users.Select(Function(u) String.Join(vbTab, Fields.Select(Function(f) UserValue(u, f))))))
        SendSkills(Op)
    End Sub

    ' @SKILLS (colUserSkills.Update): ID, parent ID, name, description, made by, changed by, keywords, site keys.
    Private Sub SendSkills(Op As clsOperatorConnection)
        Op.Send("@SKILLS:" & String.Join(Chr(27), Settings.Skills.Select(Function(s) String.Join(vbTab, {s(0), s(1), s(2), s(3), "", "", s(4), s(5)}))))
    End Sub

    ' Does a @PUT… or @DELETE… of users, groups or work periods; returns why it was refused, or "".
    ' The operators who may change them get the new lists; the others the new short user list.
    Private Function ChangeUsers(Op As clsOperatorConnection, CMD As String, Args As String) As String
        Dim INI As Dictionary(Of String, String) = ReadINI(Args)
        Select Case CMD
            Case "@PUTUSER"
                Dim Name As String = Value(INI, "UserName")
                Dim User As clsServerUser = Settings.Users.FirstOrDefault(Function(u) u.UserName.Equals(If(INI("") = "NEW", Name, INI("")), StringComparison.OrdinalIgnoreCase))
                If INI("") = "NEW" Then
                    If Name.Length = 0 OrElse Value(INI, "Password").Length = 0 Then Return "A new user needs a user name and a password."
                    If User IsNot Nothing Then Return "There is already a user " & Name & "."
                    User = New clsServerUser With {.UserName = Name}
                    Settings.Users.Add(User)
                ElseIf User Is Nothing Then
                    Return "There is no user " & INI("") & "."
                End If
                For Each Pair As KeyValuePair(Of String, String) In INI
                    Select Case Pair.Key.ToLowerInvariant
                        Case "", "username"
                        Case "password" : If Pair.Value.Length > 0 Then User.Password = Pair.Value
                        Case "fullname" : User.DisplayName = Pair.Value
                        Case "department" : User.Department = Pair.Value
                        Case "rights" : User.Rights = Pair.Value
                        Case Else : User.Values(Pair.Key) = Pair.Value
                    End Select
                Next
            Case "@DELETEUSER"
                If Settings.Users.RemoveAll(Function(u) u.UserName.Equals(Args, StringComparison.OrdinalIgnoreCase)) = 0 Then Return "There is no user " & Args & "."
            Case "@PUTUSERGROUP"
                If PutRecord(UserGroups, "GroupID", INI) Is Nothing Then Return "There is no user group " & INI("") & "."
            Case "@DELETEUSERGROUP"
                If UserGroups.RemoveAll(Function(g) g("GroupID") = Args) = 0 Then Return "There is no user group " & Args & "."
                ' Its users go with it, as the client drops them too (dctUsers.RemoveAllInGroup).
                Settings.Users.RemoveAll(Function(u) UserValue(u, "GroupID") = Args)
            Case "@PUTWORKPERIOD"
                Dim Period As Dictionary(Of String, String) = PutRecord(WorkPeriods, "ID", INI)
                If Period Is Nothing Then Return "There is no work period " & INI("") & "."
                If Value(Period, "CreatedByUser").Length = 0 Then Period("CreatedByUser") = Op.User.UserName
            Case "@DELETEWORKPERIOD"
                If WorkPeriods.RemoveAll(Function(p) p("ID") = Args) = 0 Then Return "There is no work period " & Args & "."
                ' Its users have none left.
                For Each User As clsServerUser In Settings.Users.Where(Function(u) UserValue(u, "WorkPeriodID") = Args)
                    User.Values("WorkPeriodID") = ""
                Next
        End Select
        For Each Other As clsOperatorConnection In Operators
            Dim Full As Boolean = MaySaveSettings(Other.User)
            SendUsers(Other, Full)
            If Full AndAlso CMD.Contains("GROUP") Then Other.Send("@USERGROUPS:" & RecordsText(UserGroups, GroupFields))
            If Full AndAlso CMD.Contains("WORKPERIOD") Then Other.Send("@WORKPERIODS:" & RecordsText(WorkPeriods, WorkPeriodFields))
        Next
        Return ""
    End Function

    ' "[section]" LF "name=value" lines (the INIData of clsUser, clsUserGroup, clsWorkPeriod); the
    ' section is under the name "".
    Private Shared Function ReadINI(Text As String) As Dictionary(Of String, String)
        Dim INI As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"", ""}}
        For Each Line As String In Text.Split(ChrW(10)).Select(Function(l) l.TrimEnd(ChrW(13)))
            If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                INI("") = Line.Substring(1, Line.Length - 2)
            ElseIf Line.Contains("=") Then
                INI(Line.Substring(0, Line.IndexOf("="c))) = Clean(Line.Substring(Line.IndexOf("="c) + 1))
            End If
        Next
        Return INI
    End Function

    ' Stores a group or work period: section [NEW] adds one under the next free number, another
    ' section changes the one of that ID. Nothing when there is none.
    Private Shared Function PutRecord(List As List(Of Dictionary(Of String, String)), IDName As String, INI As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim Record As Dictionary(Of String, String)
        If INI("") = "NEW" Then
            Record = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Record(IDName) = (List.Select(Function(r) Val(r(IDName))).DefaultIfEmpty(0).Max + 1).ToString
            List.Add(Record)
        Else
            Record = List.FirstOrDefault(Function(r) r(IDName) = INI(""))
            If Record Is Nothing Then Return Nothing
        End If
        For Each Pair As KeyValuePair(Of String, String) In INI.Where(Function(p) p.Key.Length > 0 AndAlso Not p.Key.Equals(IDName, StringComparison.OrdinalIgnoreCase))
            Record(Pair.Key) = Pair.Value
        Next
        Return Record
    End Function

    Private Shared Function RecordsText(List As List(Of Dictionary(Of String, String)), Fields() As String) As String
        Return String.Join(Chr(27), List.Select(Function(r) String.Join(vbTab, Fields.Select(Function(f) Value(r, f)))))
    End Function

    Private Shared Function Value(Record As Dictionary(Of String, String), Name As String) As String
        Dim Found As String = Nothing
        Return If(Record.TryGetValue(Name, Found), Found, "")
    End Function

    ' A field of the user's record by its clsUser.INIData name ("" is always empty).
    Private Shared Function UserValue(U As clsServerUser, Name As String) As String
        Select Case Name.ToLowerInvariant
            Case "" : Return ""
            Case "username" : Return U.UserName
            Case "fullname" : Return U.DisplayName
            Case "department" : Return U.Department
            Case "rights" : Return U.Rights
            Case "photoassigned" : Return YN(Value(U.Values, "Photo").Length > 0)
            Case "canoperatorchatstore" : Return YN(U.HasRight(3))
            Case Else : Return Value(U.Values, Name)
        End Select
    End Function

    ' The rights of clsUserRights.Flags by position (1 SuperAdmin, 3 CanOperatorChatStore, 8
    ' CanSaveSettings, 10 CanViewReports), and the Admin and Supervisor values of the record.
    Private Shared Function MaySaveSettings(U As clsServerUser) As Boolean
        Return U.HasRight(RightSuperAdmin) OrElse U.HasRight(8)
    End Function

    Private Shared Function CanViewReports(U As clsServerUser) As Boolean
        Return U.HasRight(RightSuperAdmin) OrElse U.HasRight(10)
    End Function

    Private Shared Function IsAdmin(U As clsServerUser) As Boolean
        Return U.HasRight(RightSuperAdmin) OrElse Value(U.Values, "Admin").Equals("True", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsSupervisor(U As clsServerUser) As Boolean
        Return IsAdmin(U) OrElse Value(U.Values, "Supervisor").Equals("True", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function YN(Value As Boolean) As String
        Return If(Value, "Y", "N")
    End Function

#End Region

End Class

''' <summary>A chat of the stand-in, from the visitor's request to its end.</summary>
Public Class clsServerChat
    Public ChatUID As String = ""
    Public Site As clsServerSite
    Public IP As String = ""
    Public UserName As String = ""
    Public VisitorName As String = ""
    Public Department As String = ""
    Public ReadOnly Operators As New List(Of clsServerUser)   'Each operator who joined, in order
    Public Requested As Date
    Public Accepted As Date                                  'MinValue while no operator has joined
    Public Ended As Date                                     'MinValue while it goes on
    Public ReadOnly Lines As New List(Of String)             'Time, speaker (0 the visitor, else the place in Operators from 1) and text, tab separated
    Public VisitDetail As String = ""                        'The visit as it was when the chat ended (@VISITDETAILCHAT)
    Public WrapUpValue As String = ""                        'The wrap-up its operator chose (clsChatServer.VisitData.vb)
    Public ReadOnly Tags As New List(Of String)
End Class
