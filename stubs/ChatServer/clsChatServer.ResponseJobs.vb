' Stand-in chat server (see clsChatServer.vb): the operator jobs of canned responses, tickets, missed chats.
' - Canned responses: the library of the settings' "canned=" lines, sent on @GETCANNEDRESPONSES.
'   A super-admin changes it with @CANNEDRESPONSEUPDATE:{a CannedResponse XML section, as 010's
'   clsCannedUpdateInfo writes it; CannedID 0 or none adds a new one} and @CANNEDRESPONSEDELETE:{ID}
'   (010 sends them with SuperAdminSendCustomCommand); every operator gets @CANNEDRESPONSEUPDATED
'   or @CANNEDRESPONSEDELETED.
' - Tickets: each made from the e-mail that 010's SendTicket sends as @ADDTICKET (its headers give
'   the fields, the whole mail is the first response); listed by view on @GETTICKETS and counted
'   on @GETTICKETCOUNTS. Nothing here closes a ticket.
' - Missed chats: a chat whose visitor left before any operator took it. Operators with the
'   CanRespondToMissedChats right respond to one (@MISSEDCHATRESPONDING, ...CANCEL, ...RESPONDED);
'   the reply is kept and logged, as there is no mail server here. @CALLBACKSTART is answered with
'   a failed @CHATCALLBACKEVENT: there is no telephone line here, so no call is placed.
Imports System.Text.RegularExpressions

Partial Public Class clsChatServer

    Private Class clsServerCanned
        Public ID As String = "", ParentID As String = "0", SiteKeys As String = "", SkillID As String = "0"
        Public Subject As String = "", Content As String = "", Attachments As String = "", Keywords As String = "", CreatedByUser As String = ""
        Public Dated As Date = Now
    End Class

    Private Class clsServerTicket
        Public ID As Integer
        Public UID As String = Guid.NewGuid.ToString("N")
        Public Dated As Date = Now
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)   'Of the e-mail it was made from
        Public ReadOnly Responses As New List(Of String)                                        'Response records, in order
    End Class

    Private Class clsServerMissedChat
        Public Visitor As clsVisitorConnection      'Gone; kept for its details
        Public ChatUID As String = ""
        Public Dated As Date
        Public WaitedForSeconds As Integer
        Public ResponseStartedBy As String = ""     'User name of the operator responding, or ""
    End Class

    Private CannedList As List(Of clsServerCanned)
    Private ReadOnly Tickets As New List(Of clsServerTicket)
    Private ReadOnly MissedChats As New List(Of clsServerMissedChat)
    Private LastCallback As Integer

    ' Positions of the flags in a user's rights (clsUserRights.Flags).
    Private Const RightSuperAdmin As Integer = 1
    Private Const RightRespondToMissedChats As Integer = 7
    Private Const RightSeeOtherDepts As Integer = 11

    ''' <summary>Start-up data for a new login of these jobs.</summary>
    Private Sub ResponseJobsLoginData(Op As clsOperatorConnection)
        Op.Send("@MISSEDCHATS:" & String.Join(Chr(27), MissedChats.Select(AddressOf MissedChatRecord)))
    End Sub

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function ResponseJobsMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Select Case CMD
            Case "@GETCANNEDRESPONSES"
                Op.Send("@CANNEDRESPONSES:" & String.Join(Chr(27), Canned.Select(AddressOf CannedRecord)))
            Case "@CANNEDRESPONSEUPDATE", "@CANNEDRESPONSEDELETE"
                If Not Op.User.HasRight(RightSuperAdmin) Then
                    Op.Send("@MESSAGEBOX:Only a super-admin may change the canned responses.")
                ElseIf CMD = "@CANNEDRESPONSEUPDATE" Then
                    UpdateCanned(Op, Args)
                Else
                    DeleteCanned(Op, Args.Trim)
                End If
            Case "@ADDTICKET" : AddTicket(Op, Args)
            Case "@GETTICKETS"
                ' query type, page, filter (tab-separated); 50 tickets a page
                Dim Query() As String = (Args & vbTab & vbTab).Split(ChrW(9))
                Dim View As List(Of clsServerTicket) = TicketView(Op, LeadingNumber(Query(0)), Query(2))
                Dim Page As List(Of clsServerTicket) = View.Skip((Math.Max(1, LeadingNumber(Query(1))) - 1) * 50).Take(50).ToList
                Op.Send("@TICKETSCOUNT:" & View.Count.ToString)
                Op.Send("@TICKETS:" & String.Join(Chr(27), Page.Select(AddressOf TicketRecord)))
                For Each Ticket As clsServerTicket In Page
                    Op.Send("@TICKETRESPONSES:" & Ticket.ID.ToString & vbLf & String.Join(Chr(27), Ticket.Responses))
                Next
            Case "@GETTICKETCOUNTS"
                ' query type, filter: per site its key, the view's type, count, overdue and new (never opened: all, as nothing here opens one)
                Dim Query() As String = (Args & vbTab).Split(ChrW(9))
                Dim View As List(Of clsServerTicket) = TicketView(Op, LeadingNumber(Query(0)), Query(1))
                Op.Send("@TICKETSCOUNTS:" & String.Join(Chr(27), Settings.Sites.Select(Function(s) String.Join(vbTab, {s.SiteKey, (LeadingNumber(Query(0)) And 3).ToString,
                    View.LongCount(Function(t) Header(t, "X-WhosOn-sitekey") = s.SiteKey).ToString,
                    View.LongCount(Function(t) Header(t, "X-WhosOn-sitekey") = s.SiteKey AndAlso t.Dated.AddDays(1) < Now).ToString,
                    View.LongCount(Function(t) Header(t, "X-WhosOn-sitekey") = s.SiteKey).ToString}))))
            Case "@MISSEDCHATRESPONDING", "@MISSEDCHATRESPONDINGCANCEL", "@MISSEDCHATRESPONDED"
                ' chat UID, then for RESPONDED a colon and the reply's lines, each ended by Esc
                Dim ChatUID As String = Args.Split(":"c)(0)
                Dim Missed As clsServerMissedChat = MissedChats.FirstOrDefault(Function(m) m.ChatUID = ChatUID)
                If Missed Is Nothing Then
                    Op.Send("@MESSAGEBOX:There is no such missed chat.")
                ElseIf Not Op.User.HasRight(RightRespondToMissedChats) Then
                    Op.Send("@MESSAGEBOX:You may not respond to missed chats.")
                ElseIf Missed.ResponseStartedBy.Length > 0 AndAlso Missed.ResponseStartedBy <> Op.User.UserName Then
                    Op.Send("@MESSAGEBOX:" & Missed.ResponseStartedBy & " is already responding to the missed chat of " & Missed.Visitor.Name & ".")
                ElseIf CMD = "@MISSEDCHATRESPONDED" Then
                    MissedChats.Remove(Missed)
                    SendToChatOperators("@CMCR:" & ChatUID, False)
                    WriteLog(Op.User.DisplayName & " replied to the missed chat of " & Missed.Visitor.Name & " (no mail server here, the reply is not sent): " &
                             Args.Substring(ChatUID.Length).TrimStart(":"c).Replace(Chr(27), " / "))
                Else
                    Missed.ResponseStartedBy = If(CMD = "@MISSEDCHATRESPONDING", Op.User.UserName, "")
                    SendToChatOperators("@CMCE:" & MissedChatRecord(Missed), False)
                End If
            Case "@CALLBACKSTART"
                ' site key:chat UID:phone number, LF, the text to say
                Dim Fields() As String = (Args.Split(ChrW(10))(0) & "::").Split(":"c)
                Dim Missed As clsServerMissedChat = MissedChats.FirstOrDefault(Function(m) m.ChatUID = Fields(1))
                Dim Caller As clsVisitorConnection = If(Missed IsNot Nothing, Missed.Visitor, Visitors.FirstOrDefault(Function(v) v.ChatUID.Length > 0 AndAlso v.ChatUID = Fields(1)))
                If Caller Is Nothing OrElse Caller.Site.SiteKey <> Fields(0) Then
                    Op.Send("@MESSAGEBOX:There is no such chat to call back.")
                Else
                    LastCallback += 1
                    Op.Send("@CHATCALLBACKEVENT:" & String.Join(vbTab, {LastCallback.ToString, Fields(0), Fields(1), Op.User.DisplayName, Caller.IP, "", Fields(2),
                        Now.ToString("yyyy-MM-dd HH:mm:ss"), "failed", "", "The call to " & Fields(2) & " was not placed: this server has no telephone line."}))
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

#Region "Canned responses"

    ' The library, read from the settings' "canned=" lines on first use:
    ' ID|parent ID|site keys|skill ID (-1: the creator's own)|subject|content|keywords|created by
    Private Function Canned() As List(Of clsServerCanned)
        If CannedList Is Nothing Then
            CannedList = New List(Of clsServerCanned)
            For Each Line As String In Settings.CannedResponses
                Dim Parts() As String = (Line & "|||||||").Split("|"c)
                CannedList.Add(New clsServerCanned With {.ID = Parts(0).Trim, .ParentID = Parts(1).Trim, .SiteKeys = Parts(2).Trim, .SkillID = Parts(3).Trim,
                    .Subject = Parts(4), .Content = Parts(5), .Keywords = Parts(6), .CreatedByUser = Parts(7).Trim})
            Next
        End If
        Return CannedList
    End Function

    ' One response in the tab-separated form of @CANNEDRESPONSES (clsCannedResponses.UpdateFromString).
    Private Shared Function CannedRecord(R As clsServerCanned) As String
        Return String.Join(vbTab, {R.ID, R.ParentID, R.SiteKeys, R.SkillID, R.Dated.ToString("yyyy-MM-dd HH:mm:ss"),
            EncodeTabsAndLf(R.Subject), EncodeTabsAndLf(R.Content), EncodeTabsAndLf(R.Attachments), EncodeTabsAndLf(R.Keywords), EncodeTabsAndLf(R.CreatedByUser)})
    End Function

    Private Shared Function EncodeTabsAndLf(Text As String) As String
        Return Text.Replace(Chr(27), " ").Replace(vbTab, "%TAB%").Replace(vbCr, "%CR%").Replace(vbLf, "%LF%")
    End Function

    ' One response as the CannedResponse XML section of @CANNEDRESPONSEUPDATED (clsCannedUpdateInfo).
    Private Shared Function CannedXML(R As clsServerCanned) As String
        Dim Values As New Dictionary(Of String, String) From {{"CannedID", R.ID}, {"ParentCannedID", R.ParentID}, {"SkillID", R.SkillID},
            {"CreatedByUser", R.CreatedByUser}, {"Dated", R.Dated.ToString("yyyy-MM-dd HH:mm:ss")}, {"Subject", R.Subject}, {"Content", R.Content},
            {"Keywords", R.Keywords}, {"Attachments", R.Attachments}, {"SiteKeys", R.SiteKeys}}
        Return "<CannedResponse>" & String.Concat(Values.Select(Function(v) "<" & v.Key & ">" & System.Security.SecurityElement.Escape(v.Value).Replace(vbTab, "&#x9;").Replace(vbCr, "&#xD;").Replace(vbLf, "&#xA;") & "</" & v.Key & ">")) & "</CannedResponse>"
    End Function

    ' Adds or replaces one response from its XML section and tells every operator.
    Private Sub UpdateCanned(Op As clsOperatorConnection, XML As String)
        Dim Values As New Dictionary(Of String, String)
        ' The values are escaped, so a tag holding no "<" is one of the response's fields.
        For Each Tag As Match In Regex.Matches(XML, "<(\w+)>([^<]*)</\1>")
            Dim Text As String = Tag.Groups(2).Value
            ' clsXML writes text with characters above 255 as Chr(2) and four hex digits a character.
            If Text.StartsWith(Chr(2)) Then Text = String.Concat(Enumerable.Range(0, (Text.Length - 1) \ 4).Select(Function(i) ChrW(Convert.ToInt32(Text.Substring(1 + i * 4, 4), 16))))
            Values(Tag.Groups(1).Value) = Net.WebUtility.HtmlDecode(Text)
        Next
        Dim Value As Func(Of String, String, String) = Function(Name, Missing) If(Values.ContainsKey(Name), Values(Name), Missing)
        If Value("Subject", "").Length = 0 Then
            Op.Send("@MESSAGEBOX:A canned response needs a subject.")
            Exit Sub
        End If
        Dim R As clsServerCanned = Canned.FirstOrDefault(Function(c) c.ID = Value("CannedID", "0"))
        If R Is Nothing OrElse R.ID = "0" Then
            R = New clsServerCanned With {.ID = (Canned.Select(Function(c) LeadingNumber(c.ID)).DefaultIfEmpty(0).Max + 1).ToString}
            Canned.Add(R)
        End If
        R.ParentID = Value("ParentCannedID", "0") : R.SkillID = Value("SkillID", "0") : R.SiteKeys = Value("SiteKeys", "")
        R.Subject = Value("Subject", "") : R.Content = Value("Content", "") : R.Keywords = Value("Keywords", "") : R.Attachments = Value("Attachments", "")
        R.CreatedByUser = Value("CreatedByUser", Op.User.UserName) : R.Dated = Now
        For Each Other As clsOperatorConnection In Operators
            Other.Send("@CANNEDRESPONSEUPDATED:" & CannedXML(R))
        Next
        WriteLog(Op.User.DisplayName & " saved canned response " & R.ID & ": " & R.Subject)
    End Sub

    ' Removes one response and the ones under it, and tells every operator.
    Private Sub DeleteCanned(Op As clsOperatorConnection, ID As String)
        If ID = "0" OrElse Canned.RemoveAll(Function(c) c.ID = ID) = 0 Then
            Op.Send("@MESSAGEBOX:There is no canned response " & ID & " to delete.")
            Exit Sub
        End If
        Do While Canned.RemoveAll(Function(c) c.ParentID <> "0" AndAlso Not Canned.Any(Function(p) p.ID = c.ParentID)) > 0
        Loop
        For Each Other As clsOperatorConnection In Operators
            Other.Send("@CANNEDRESPONSEDELETED:" & ID)
        Next
        WriteLog(Op.User.DisplayName & " deleted canned response " & ID)
    End Sub

#End Region

#Region "Tickets"

    ' @ADDTICKET:{an e-mail}: its headers (up to the first empty line) give the ticket's fields.
    Private Sub AddTicket(Op As clsOperatorConnection, Mail As String)
        Dim Ticket As New clsServerTicket With {.ID = Tickets.Count + 1}
        Dim Name As String = ""
        For Each Line As String In Mail.Replace(vbCrLf, vbLf).Split(ChrW(10))
            If Line.Length = 0 Then Exit For
            If Char.IsWhiteSpace(Line(0)) AndAlso Name.Length > 0 Then
                Ticket.Headers(Name) &= " " & Line.Trim
            ElseIf Line.Contains(":") Then
                Name = Line.Substring(0, Line.IndexOf(":"c))
                Ticket.Headers(Name) = Line.Substring(Name.Length + 1).Trim
            End If
        Next
        Dim SiteKey As String = Header(Ticket, "X-WhosOn-sitekey")
        If Not Settings.Sites.Any(Function(s) s.SiteKey = SiteKey) Then
            Op.Send("@MESSAGEBOX:The ticket names no site of this server.")
            Exit Sub
        End If
        Tickets.Add(Ticket)
        ' The mail is the first response: ticket ID, response ID, date, from, source, private, sent, from user, closed, rating, attachments, CC
        Ticket.Responses.Add(String.Join(vbTab, {Ticket.ID.ToString, "1", Ticket.Dated.ToString("yyyy-MM-dd HH:mm:ss"), Op.User.UserName, Header(Ticket, "X-WhosOn-source"),
            "N", "N", "Y", "N", "0", "N", ""}))
        For Each Other As clsOperatorConnection In Operators
            Other.Send("@TICKETEVENT:" & SiteKey & ":" & Ticket.ID.ToString)
        Next
        WriteLog(Op.User.DisplayName & " added ticket " & Ticket.ID.ToString & ": " & Header(Ticket, "Subject"))
    End Sub

    Private Shared Function Header(Ticket As clsServerTicket, Name As String) As String
        Dim Value As String = Nothing
        Return If(Ticket.Headers.TryGetValue(Name, Value), Value.Replace(vbTab, " ").Replace(Chr(27), " "), "")
    End Function

    ' The tickets of a view (dctSites.TicketsQueryType): the operator's own (made or taken by them)
    ' unless flag 1 asks for other users' too; flag &H10, sent without the CanSeeOtherDepts right,
    ' keeps those requested of no or the operator's department; Filter is found in the subject,
    ' visitor name or e-mail address. Flag 2 (closed ones too) adds none: nothing closes a ticket.
    Private Function TicketView(Op As clsOperatorConnection, QueryType As Integer, Filter As String) As List(Of clsServerTicket)
        Dim OwnOnly As Boolean = (QueryType And 1) = 0
        Dim OwnDept As Boolean = (QueryType And &H10) <> 0 OrElse Not Op.User.HasRight(RightSeeOtherDepts)
        Return Tickets.Where(Function(t) (Not OwnOnly OrElse {Header(t, "X-WhosOn-createdby"), Header(t, "X-WhosOn-takenbyuser")}.Any(Function(n) n.Length > 0 AndAlso (n = Op.User.UserName OrElse n = Op.User.DisplayName))) AndAlso
            (Not OwnDept OrElse Header(t, "X-WhosOn-requesteddept").Length = 0 OrElse Header(t, "X-WhosOn-requesteddept").Equals(Op.User.Department, StringComparison.OrdinalIgnoreCase)) AndAlso
            (Filter.Length = 0 OrElse {Header(t, "Subject"), Header(t, "X-WhosOn-name"), Header(t, "X-WhosOn-email")}.Any(Function(f) f.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0))).ToList
    End Function

    ' A ticket in the 35 tab-separated fields of @TICKETS (dctSites.UpdateTicket).
    Private Shared Function TicketRecord(T As clsServerTicket) As String
        Return String.Join(vbTab, {T.ID.ToString, T.UID, Header(T, "X-WhosOn-sitekey"), Header(T, "X-WhosOn-source"), "0", Header(T, "X-WhosOn-category"), "N",
            Header(T, "X-WhosOn-createdby"), "", Header(T, "X-WhosOn-requesteddept"), "0", Header(T, "X-WhosOn-takenbyuser"), Header(T, "X-WhosOn-takenbydept"), "0",
            Header(T, "X-WhosOn-name"), Header(T, "X-WhosOn-company"), Header(T, "X-WhosOn-country"), Header(T, "X-WhosOn-email"), "0", Header(T, "X-WhosOn-visitorip"),
            Header(T, "X-WhosOn-visitorusername"), Header(T, "X-WhosOn-visitorvisitno"), Header(T, "X-WhosOn-phone"), Header(T, "X-WhosOn-priority"), "0",
            T.Responses.Count.ToString, T.Dated.ToString("yyyy-MM-dd HH:mm:ss"), T.Dated.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss"), T.Dated.ToString("yyyy-MM-dd HH:mm:ss"),
            "", "", Header(T, "Subject"), "", "", ""})
    End Function

#End Region

#Region "Missed chats"

    ''' <summary>The visitor left a chat no operator took (clsChatServer.VisitorLeft): it becomes a missed chat.</summary>
    Private Sub ChatMissed(Visitor As clsVisitorConnection)
        Dim Missed As New clsServerMissedChat With {.Visitor = Visitor, .ChatUID = Visitor.ChatUID, .Dated = Now,
            .WaitedForSeconds = CInt(Now.Subtract(Visitor.LastVisitorLine).TotalSeconds)}
        MissedChats.Add(Missed)
        SendToChatOperators("@CMCE:" & MissedChatRecord(Missed), False)
        WriteLog("The chat of " & Visitor.Name & " was missed")
    End Sub

    ' A missed chat in the tab-separated form of @MISSEDCHATS and @CMCE (dctMissedChats.Update);
    ' the last three fields (callback wanted, when, phone number) are read from Version19 servers.
    Private Shared Function MissedChatRecord(M As clsServerMissedChat) As String
        Dim V As clsVisitorConnection = M.Visitor
        Return String.Join(vbTab, {V.Site.SiteKey, M.ChatUID, V.IP, V.Name, V.Site.Domain, V.Department, "en", "N", "", M.Dated.ToString("yyyy-MM-dd HH:mm:ss"),
            M.WaitedForSeconds.ToString, V.UserName, "1", "", "", "", "", If(M.ResponseStartedBy.Length > 0, "Y", "N"), M.ResponseStartedBy, "N", "", ""})
    End Function

#End Region

End Class
