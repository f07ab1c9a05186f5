' Stand-in chat server (see clsChatServer.vb): the operator jobs of blocking and prospects, wrap-up,
' tags, soft close and recovery, typing in operator and monitored chats, visit data (GeoIP, earlier
' visits, the day summary) and translation.
' Blocked addresses, the visits of this run and the chats with translation on are kept in memory.
' GeoIP looks addresses up with 006's clsWhosOnGeoIP in the MetaGeoIP.db3 of the folder that the
' setting geoipdatabase names (made by 005's import); a visitor's /address gives the address to
' look up for their own. The translation service can't be had: the web port serves its Translate
' call (psltranslationservices.asmx) as a plain stand-in that translates nothing and only marks
' the text with the language asked for ("[fr] Hello"), after checking the site's translation
' account (setting translation).
Imports System.Text.RegularExpressions
Imports WhosOnDotNetLibrary

Partial Public Class clsChatServer

    Private ReadOnly BlockedAddresses As New HashSet(Of String)
    ' Every visitor of this run, those who left included, in the order they came (@GETPREVVISIT, @DS).
    Private ReadOnly AllVisits As New List(Of clsVisitorConnection)
    ' The chats whose operator turned translation on (@TRANSLATION), by ChatUID.
    Private ReadOnly TranslatedChats As New HashSet(Of String)
    ' The chat each visitor's operator closed softly (@SOFTCLOSECHAT), by visitor, until it opens again.
    Private ReadOnly SoftClosed As New Dictionary(Of clsVisitorConnection, String)
    Private GeoIP As clsWhosOnGeoIP                 'Opened at the first lookup

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function VisitDataMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Select Case CMD
            Case "@BLOCK"
                ' ip: its visitors are sent away and refused from now on.
                BlockedAddresses.Add(Args.Trim)
                For Each Blocked As clsVisitorConnection In Visitors.Where(Function(v) v.IP = Args.Trim).ToList
                    Blocked.Tell("You have been blocked from this site.")
                    Blocked.Close()
                Next
                WriteLog(Op.User.DisplayName & " blocked " & Args)
            Case "@SETPROSPECT"
                ' site:ip:user name:index of the site's prospect type (from 0):0; every operator's
                ' copy of the visit gets the type in its bit mask (@EV).
                Dim Parts() As String = (Args & "::::").Split(":"c)
                Visitor = Visitors.FirstOrDefault(Function(v) v.GridKey = Parts(0) & ":" & Parts(1) & ":" & Parts(2))
                Dim Index As Integer = LeadingNumber(Parts(3))
                If Visitor Is Nothing OrElse Index >= Visitor.Site.ProspectTypes.Length Then Return True
                Visitor.ProspectTypes = Visitor.ProspectTypes Or (1 << Index)
                SendVisitorEvent(Visitor)
                WriteLog(Op.User.DisplayName & " marked " & Visitor.Name & " as " & Visitor.Site.ProspectTypes(Index))
            Case "@CHATADDTAGS"
                ' site:chat LF the tags, tab separated (none: no tags)
                Dim Chat As clsServerChat = ChatOfOperator(Op, Args.Split(ChrW(10))(0))
                If Chat Is Nothing Then Return True
                Chat.Tags.Clear()
                Chat.Tags.AddRange(Args.Substring(Args.IndexOf(ChrW(10)) + 1).Split({vbTab}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Clean))
                PreviousChatChanged(Chat)
            Case "@CHATWRAPUPCOMPLETE"
                ' site:chat:the wrap-up chosen
                Dim Parts() As String = Args.Split(":".ToCharArray, 3)
                Dim Chat As clsServerChat = If(Parts.Length = 3, ChatOfOperator(Op, Parts(0) & ":" & Parts(1)), Nothing)
                If Chat Is Nothing Then Return True
                Chat.WrapUpValue = Clean(Parts(2))
                PreviousChatChanged(Chat)
            Case "@SOFTCLOSECHAT"
                ' The chat ends, but opens again when the visitor says something (or the operator recovers it).
                If Visitor Is Nothing OrElse Visitor.ChatOperator IsNot Op Then Return True
                SoftClosed(Visitor) = Visitor.ChatUID
                EndChat(Visitor, Op.User.DisplayName & " has closed the chat. Type a line to open it again.")
            Case "@UNCLOSECHAT"
                ' chat TAB site TAB Y (the chat is mine) or N (back to the queue)
                Dim Parts() As String = (Args & vbTab & vbTab).Split(CChar(vbTab))
                Visitor = SoftClosed.Where(Function(s) s.Value = Parts(0) AndAlso s.Key.Site.SiteKey = Parts(1)).Select(Function(s) s.Key).FirstOrDefault
                If Visitor Is Nothing OrElse Not Visitors.Contains(Visitor) OrElse Visitor.ChatUID.Length > 0 Then
                    Op.Send("@MESSAGEBOX:That chat can't be recovered: its visitor has gone or is in another chat.")
                Else
                    Reopen(Visitor, If(Parts(2) = "Y", Op, Nothing))
                End If
            Case "@C1", "@C0"
                ' The other operator of an operator chat sees this one typing.
                Dim Other As clsOperatorConnection = Operators.FirstOrDefault(Function(o) o.Connection = LeadingNumber(Args))
                If Other IsNot Nothing AndAlso Other IsNot Op Then Other.Send(CMD & ":" & Op.Connection.ToString)
            Case "@GETGEOIP"
                LookUpAddress(Op, Args.Trim)
            Case "@GETPREVVISIT"
                ' site:ip:user name:visit number, of a visit of this run (every visit here is a first one)
                Dim Parts() As String = (Args & ":::").Split(":"c)
                Dim Visit As clsVisitorConnection = AllVisits.FirstOrDefault(Function(v) v.GridKey = Parts(0) & ":" & Parts(1) & ":" & Parts(2))
                If Visit IsNot Nothing Then Op.Send("@VISITDETAILPREV:" & Args & vbLf & VisitDetail(Visit))
            Case "@GETDS"
                Dim Site As clsServerSite = Settings.Sites.FirstOrDefault(Function(s) s.SiteKey = Args.Trim)
                If Site IsNot Nothing Then Op.Send("@DS:" & DaySummary(Site))
            Case "@TRANSLATION"
                ' connection:Y or N
                If Visitor Is Nothing OrElse Visitor.ChatOperator IsNot Op Then Return True
                If Args.EndsWith(":Y") Then TranslatedChats.Add(Visitor.ChatUID) Else TranslatedChats.Remove(Visitor.ChatUID)
                SendChatList()
            Case Else
                Return False
        End Select
        Return True
    End Function

#Region "Block, prospects, wrap-up, tags, soft close"

    ''' <summary>Whether the visitor comes from a blocked address (then refused once named).</summary>
    Public Function IsBlocked(Visitor As clsVisitorConnection) As Boolean
        SyncLock Lock
            If BlockedAddresses.Contains(Visitor.IP) Then WriteLog("Refused " & Visitor.Name & " from the blocked address " & Visitor.IP)
            Return BlockedAddresses.Contains(Visitor.IP)
        End SyncLock
    End Function

    ' The chat "site:chat" if the operator took part in it (it may have ended).
    Private Function ChatOfOperator(Op As clsOperatorConnection, SiteAndChat As String) As clsServerChat
        Return Chats.LastOrDefault(Function(c) c.Site.SiteKey & ":" & c.ChatUID = SiteAndChat AndAlso c.Operators.Contains(Op.User))
    End Function

    ' An ended chat whose tags or wrap-up changed: every operator gets its previous chat again.
    Private Sub PreviousChatChanged(Chat As clsServerChat)
        If Chat.Ended = Date.MinValue Then Exit Sub
        SendToAll("@NEWPREVCHAT:" & Chat.Site.SiteKey & ":" & Chat.Requested.ToString("yyyy-MM-dd") & vbLf & PreviousChatRow(Chat))
        SendToAll(PreviousChatLines(Chat))
    End Sub

    ' The wrap-up and tags sections of @PREVCHAT (clsChat.ChatData): the message and the value, each
    ' after a tab, on lines of their own (CR), then Esc and the tags one a line.
    Private Shared Function WrapUpAndTags(Chat As clsServerChat) As String
        If Chat.WrapUpValue.Length = 0 AndAlso Chat.Tags.Count = 0 Then Return ""
        Return vbTab & Chat.Site.WrapUpMessage & vbCr & vbTab & Chat.WrapUpValue & Chr(27) & String.Join(vbCr, Chat.Tags)
    End Function

    ' A chat its operator accepted: the site's wrap-up settings go with it (@CHATWRAPUP,
    ' clsChatWrapUp.XML reads the tags in this order).
    Private Sub SendWrapUpSettings(Op As clsOperatorConnection, Visitor As clsVisitorConnection)
        Dim Site As clsServerSite = Visitor.Site
        If Site.WrapUpMessage.Length = 0 Then Exit Sub
        Op.Send("@CHATWRAPUP:" & Visitor.Connection.ToString & vbLf & "<Enabled>Y</Enabled><Message>" & Security.SecurityElement.Escape(Site.WrapUpMessage) &
            "</Message><Options>" & Security.SecurityElement.Escape(Site.WrapUpOptions) & "</Options><Required>N</Required><Show>Y</Show>")
    End Sub

    ' A soft-closed chat opens again under its ChatUID: for Op, or in the queue when Op is Nothing.
    Private Sub Reopen(Visitor As clsVisitorConnection, Op As clsOperatorConnection)
        Visitor.ChatUID = SoftClosed(Visitor)
        SoftClosed.Remove(Visitor)
        Dim Chat As clsServerChat = KeptChat(Visitor.ChatUID)
        If Chat IsNot Nothing Then Chat.Ended = Date.MinValue
        Visitor.LastVisitorLine = Now
        SendChatList()
        If Op IsNot Nothing Then
            AcceptChat(Op, Visitor)
        Else
            SendToChatOperators(ChatRequestMessage(Visitor), True)
            SendVisitorEvent(Visitor)
            Visitor.Tell("The chat is open again. Please wait for an operator.")
        End If
        WriteLog("The chat of " & Visitor.Name & " is open again")
    End Sub

    ''' <summary>A line of a visitor whose chat was closed softly opens it again; False when there is none.</summary>
    Private Function ReopenedByVisitor(Visitor As clsVisitorConnection) As Boolean
        If Not SoftClosed.ContainsKey(Visitor) Then Return False
        Reopen(Visitor, Nothing)
        Return True
    End Function

#End Region

#Region "Typing in monitored chats"

    ' The monitor of the visitor's chat sees the typing: Prefix @M1/@M0 for the visitor's, @MC1/@MC0
    ' for its operator's (ChattingVisitors.TypingStatus), with the visitor's connection.
    Private Sub TypingToMonitor(Visitor As clsVisitorConnection, Prefix As String)
        Dim Monitor As clsOperatorConnection = MonitorOf(Visitor)
        If Monitor IsNot Nothing Then Monitor.Send(Prefix & Visitor.Connection.ToString)
    End Sub

#End Region

#Region "Visit data"

    ' @GETGEOIP:ip → @GEOIP:ip:Country - City (Region) - Organisation, looked up for the address
    ' the last visitor from that IP gave with /address (or the IP itself).
    Private Sub LookUpAddress(Op As clsOperatorConnection, IP As String)
        If GeoIP Is Nothing Then
            ' Opened the way 005's import program opens it, behind the database's access check.
            Dim Opening As New clsWhosOnGeoIP
            Opening.Init("QUAROVIO_GEOIP2018")
            Opening.DatabasePath = Settings.GeoIPFolder
            If Settings.GeoIPFolder.Length = 0 OrElse Not Opening.OpenDatabase() Then
                WriteLog("No GeoIP database to look " & IP & " up in (setting geoipdatabase): " & Opening.LastError)
                Exit Sub
            End If
            GeoIP = Opening
        End If
        Dim Given As clsVisitorConnection = AllVisits.LastOrDefault(Function(v) v.IP = IP AndAlso v.LookupAddress.Length > 0)
        Dim Address As String = If(Given Is Nothing, IP, Given.LookupAddress)
        If GeoIP.LookupIP(Address) Then
            Op.Send("@GEOIP:" & IP & ":" & GeoIP.LastResultLocationDetail)
        Else
            WriteLog("GeoIP found nothing for " & Address & " " & GeoIP.LastError)
        End If
    End Sub

    ' A site's totals of today in the tab-separated form of @DS (clsSite.DayTotalsFromStringArray,
    ' 19 fields): site, -, visitors now, visitors today, alerts, paid alerts, new visitors,
    ' prospects, customers, invites, chat requests, missed chats, page views, -, -, cost, revenue,
    ' rating, sentiment. Counted from this run's visits and chats; what it has none of is 0.
    Private Function DaySummary(Site As clsServerSite) As String
        Dim Visits As List(Of clsVisitorConnection) = AllVisits.Where(Function(v) v.Site Is Site AndAlso v.SessionStarted.Date = Now.Date).ToList
        Dim SiteChats As List(Of clsServerChat) = Chats.Where(Function(c) c.Site Is Site AndAlso c.Requested.Date = Now.Date).ToList
        Return String.Join(vbTab, {Site.SiteKey, "", Visitors.LongCount(Function(v) v.Site Is Site).ToString, Visits.Count.ToString, "0", "0", Visits.Count.ToString,
            Visits.LongCount(Function(v) v.ProspectTypes <> 0).ToString, "0", Visits.LongCount(Function(v) v.Invited).ToString, SiteChats.Count.ToString,
            SiteChats.LongCount(Function(c) c.Ended <> Date.MinValue AndAlso c.Operators.Count = 0).ToString, Visits.Sum(Function(v) v.Pages.Count).ToString,
            "", "", "0", "0", "0", "0"})
    End Function

#End Region

#Region "Site settings"

    ' The settings of these jobs in a site's @SD record (dctSites.Update): translation on, its
    ' account, and the prospect types (Esc after each).
    Private Shared Sub VisitDataSiteRecord(Site As clsServerSite, Fields() As String)
        Fields(9) = If(Site.TranslationLanguage.Length > 0, "Y", "N")
        Fields(10) = Site.TranslationUser
        Fields(11) = Site.TranslationPassword
        Fields(25) = String.Concat(Site.ProspectTypes.Select(Function(p) p & Chr(27)))
    End Sub

    ' The tags of @SDXML from Translation on, in the order dctSites.UpdateFromXML reads them.
    Private Shared ReadOnly SiteXMLOrder() As String = {"Translation", "OnDemandFields", "RemoteControl", "RemoteUser", "RemotePassword", "VideoChat", "VideoChatUser",
        "VideoChatPassword", "VDCustom", "VDCustomURL", "VDCustomTitle", "Invites", "ProspectTypes", "Alerts", "WrapUpSettings", "TranscriptTemplate", "CRM", "Braintree",
        "Upscope", "MitelCollab", "Tags", "MaxReached"}

    ' The same in @SDXML after the domain, each in its place among the site's sitexml tags (the
    ' client reads them in order and skips a tag that comes too early).
    Private Shared Function VisitDataSiteXML(Site As clsServerSite) As String
        Dim E = Function(Text As String) Security.SecurityElement.Escape(Text)
        Dim Before = Function(Tag As String, XML As String) SiteXMLOrder.Skip(Array.IndexOf(SiteXMLOrder, Tag) + 1).Select(Function(t) XML.IndexOf("<" & t & ">")).Where(Function(i) i >= 0).DefaultIfEmpty(XML.Length).Min
        Dim Result As String = Site.MoreXML
        If Site.ProspectTypes.Length > 0 Then Result = Result.Insert(Before("ProspectTypes", Result), "<ProspectTypes>" & String.Concat(Site.ProspectTypes.Select(Function(p) "<Name>" & E(p) & "</Name>")) & "</ProspectTypes>")
        If Site.TranslationLanguage.Length > 0 Then Result = Result.Insert(Before("Translation", Result), "<Translation>Y</Translation><TranslationUser>" & E(Site.TranslationUser) & "</TranslationUser><TranslationPassword>" & E(Site.TranslationPassword) & "</TranslationPassword>")
        Return Result
    End Function

#End Region

#Region "Translation"

    ' The language of the visitor's chat: the site's visitors' language (setting translation), or en.
    Private Shared Function ChatLanguage(Visitor As clsVisitorConnection) As String
        Return If(Visitor.Site.TranslationLanguage.Length > 0, Visitor.Site.TranslationLanguage, "en")
    End Function

    ' Y when the visitor's chat has translation on (the chat list's Translating field).
    Private Function TranslatingYN(Visitor As clsVisitorConnection) As String
        Return YN(TranslatedChats.Contains(Visitor.ChatUID))
    End Function

    ' An operator's line as the visitor of a translated chat reads it: the translation the client
    ' sent along (text<translated>…</translated>); the text alone when that was an error; and a
    ' line sent without one is translated here and sent back as @SENDTOTRANSLATED.
    Private Function ForVisitor(Op As clsOperatorConnection, Visitor As clsVisitorConnection, Line As String) As String
        If Not TranslatedChats.Contains(Visitor.ChatUID) Then Return Line
        Dim Tag As Match = Regex.Match(Line, "<translated>(.*?)</translated>", RegexOptions.Singleline)
        If Tag.Success Then Return If(Tag.Groups(1).Value.StartsWith("Error:"), Line.Substring(0, Tag.Index), Tag.Groups(1).Value)
        Dim Translated As String = StandInTranslation(Line, ChatLanguage(Visitor))
        Op.Send("@SENDTOTRANSLATED:" & Visitor.Connection.ToString & vbLf & Line & "<translated>" & Translated & "</translated>")
        Return Translated
    End Function

    ' What a visitor says in a translated chat travels with its translation for the operator.
    Private Function VisitorLineTranslation(Visitor As clsVisitorConnection, Line As String) As String
        If Not TranslatedChats.Contains(Visitor.ChatUID) Then Return ""
        Dim OperatorLanguage As String = UserValue(Visitor.ChatOperator.User, "Lang")
        Return "<translated>" & StandInTranslation(Line, If(OperatorLanguage.Length > 0, OperatorLanguage, "en")) & "</translated>"
    End Function

    ' No translation can be had here: the text marked with the language it was asked in.
    Private Shared Function StandInTranslation(Text As String, ToLanguage As String) As String
        Return "[" & ToLanguage & "] " & Text
    End Function

    ' The web port's Translate(AuthenticationString, UserName, Password, Text, ToLanguage,
    ' FromLanguage) of psltranslationservices.asmx (010's TranslateWebServices): the stand-in
    ' translation, or "Error:" and why for an account no site has.
    Private Function TranslateAnswer(Request As String) As String
        Dim Tag = Function(Name As String) Net.WebUtility.HtmlDecode(Regex.Match(Request, "<" & Name & ">(.*?)</" & Name & ">", RegexOptions.Singleline).Groups(1).Value)
        Dim Result As String
        If Settings.Sites.Any(Function(s) s.TranslationUser.Length > 0 AndAlso s.TranslationUser = Tag("UserName") AndAlso s.TranslationPassword = Tag("Password")) Then
            Result = StandInTranslation(Tag("Text"), Tag("ToLanguage"))
        Else
            Result = "Error:The translation account is not valid."
        End If
        WriteLog("Translate to " & Tag("ToLanguage") & ": " & Result)
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<TranslateResponse xmlns=""http://www.livechat-vendor.example/webservices/translate/""><TranslateResult>" & Security.SecurityElement.Escape(Result) &
            "</TranslateResult></TranslateResponse></soap:Body></soap:Envelope>"
    End Function

#End Region

End Class
