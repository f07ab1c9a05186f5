' Holds the operator-side state of one visitor's chat: contact and location details, which
' operator connection the chat is assigned to or monitored by, and the clsChat created in the
' constructor. Most read-only properties build display text, status lines, wait times and URLs
' from these fields, the chat and the connected server each time they are read. A few values are
' cached in private fields and reset by the setters that change their inputs, such as Initials by
' VisitorName and the operator name by TalkingToConnection. For chats between other operators,
' LastLineCacheSave appends the newest line to per-day files under the user's application data
' folder, and CacheLoad reads those files back into the chat.
Imports System.Text
Namespace SyveLor
''' <summary>
''' Most public fields are assigned directly by other code; the properties below derive their
''' results from those fields, the Chat object and the connected server rather than storing results
''' of their own.
''' </summary>
Public Class clsChattingVisitor
#Region "Enums"
    ''' <summary>
    ''' Each state has an explicit number with gaps between groups, so any code that stores or
    ''' compares the numbers depends on these values staying as they are.
    ''' </summary>
    Public Enum ChatState
        NotStarted = -1
        Created = 0
        PreChat = 1
        Accepted = 2
        Chatting = 3
        SoftClose = 25
        HardClose = 50
        PostChat = 51
        Completed = 52
    End Enum
#End Region
#Region "Variables"
    Public Site As clsSite
    ''' <summary>
    ''' Lines seen while listening to a chat; SentimentListenScore uses their count as its cache
    ''' key, and LastListenLine reads the final entry.
    ''' </summary>
    Public ChatListenLines As List(Of clsChatLine)
    Public ChatListenSurvey As clsSurvey
    ''' <summary>
    ''' Visitor text gathered while listening; SentimentListenScore passes the whole buffer to
    ''' Sentiment.Analyse whenever the listen line count changes.
    ''' </summary>
    Public ChatListenFullTextVisitor As StringBuilder
    Public ChatUID As String = ""
    Public Connection As Integer
    ''' <summary>
    ''' Start of the current wait. WaitedForSeconds measures from it while no operator is assigned,
    ''' and the default date value counts as unset.
    ''' </summary>
    Public ConnectedDateNow As Date
    Public LastDateNow As Date
    Public IPAddress As String = ""
    Public DateChanged As Date
    Public Department As String = ""
    Public Domain As String = ""
    Public ImageUrl As String = ""
    Public IsDirty As Boolean
    Public IsOtherOperator As Boolean
    Public IsOtherOperatorLowestLineID As Integer
    Public IsOtherOperatorLoadNotAvailable As Boolean
    Public IsOtherOperatorLoadedAllLines As Boolean
    Public IsOtherOperatorUsername As String = ""
    Public IsRemoved As Boolean
    Public IsAutoAccepted As Boolean
    Public IsTransfer As Boolean
    Public IsTransferred As Boolean
    Public IsSoftClosed As Boolean
    Public Language As String = ""
    Public StartDate As Date
    Public ClosedDate As Date
    Public MonitoredByName As String = ""
    Public NoChatting As Integer
    Public Translating As Boolean
    Public VisitorUsername As String = ""
    Public WantsSkills As String = ""
    ''' <summary>
    ''' Used as the wait time instead of LastDateNow once an operator connection is assigned.
    ''' </summary>
    Public SecondsSinceLast As Integer
    ''' <summary>
    ''' Any positive value adds the queued marker to WaitedForSmall, and to WaitedFor only for
    ''' non-async channels.
    ''' </summary>
    Public QueuePosition As Integer
    Public Notified30 As Boolean
    Public Notified60 As Boolean
    Public CustomColumnValues As String = ""
    Public HasTalkedToMe As Boolean
    Public LocationCity As String = ""
    Public LocationCountry As String = ""
    Public LocationOrganization As String = ""
    Public ChatSearchText As String = ""
    Public CannedSearchText As List(Of String)
    Public CannedResponsesOpen As Boolean
    Public LastUploadedFile As String = ""
    ''' <summary>
    ''' A non-zero value overrides every locally computed score in SentimentScore.
    ''' </summary>
    Public SentimentScoreServer As Integer
    Public VideoChatActive As Boolean
    Public TwoFactorCodeSent As String = ""
    Public TwoFactorCodeForEmail As String = ""
    ''' <summary>
    ''' Compared without regard to case by IsAsync, ChannelIsAsync and Location; the empty string
    ''' counts as the plain chat channel.
    ''' </summary>
    Public Channel As String = ""
    Public State As ChatState
    Public PreviousChats As dctPreviousChats
    Public PreviousChatsRequested As Boolean
    Public ContactGravitarRequested As Boolean
    Public ContactCompany As String = ""
    Public ContactStreet As String = ""
    Public ContactCity As String = ""
    Public ContactPostCode As String = ""
    Public ContactCountry As String = ""
    Public ContactWeb As String = ""
    Public Office365Saved As Boolean
    Public OperatorInLineChatActive As Boolean
    Public OperatorInLineChatWith As clsChattingVisitor
    ''' <summary>
    ''' Set by the LastCEV setter: True when the latest assignment changed the value, False when it
    ''' repeated the current one.
    ''' </summary>
    Public Updated As Boolean
    ''' <summary>
    ''' Cache for Initials; the VisitorName setter empties it so the next read rebuilds it.
    ''' </summary>
    Private strInitials As String = ""
    Private blnContactGravitarExists As Boolean
    Private strContactGravitarFileName As String = ""
    ''' <summary>
    ''' This field and the next form a cache pair: the last listen score and the listen line count
    ''' it was computed for.
    ''' </summary>
    Private intLastSentimentScoreListen As Integer
    Private intLastLineCountForSentimentListen As Integer
    Private ConnectedServer As clsServer
    Private strContactName As String = ""
    ''' <summary>
    ''' TalkingToConnection, TalkingToName and TalkingToBot share these three fields; a change of
    ''' connection clears the name and bot flag before they are looked up again.
    ''' </summary>
    Private intTalkingToConnection As Integer
    Private blnTalkingToBot As Boolean
    Private strTalkingToName As String = ""
    Private strContactEmail As String = ""
    Private strContactPhone As String = ""
    Private strSkillIDs As String = ""
    Private strLastCEV As String = ""
    Private strVisitorName As String = ""
    ''' <summary>
    ''' Kept in step with strSkillIDs by the RequiredSkillIDs setter, which replaces the list rather
    ''' than changing it in place.
    ''' </summary>
    Private strSkillsList As List(Of String)
    Private objChat As clsChat
#End Region
#Region "Creation"
    ''' <summary>
    ''' Creates the Chat first, passing this visitor and the server, because the listen survey below
    ''' is built on that Chat; both timestamps start at the current time.
    ''' </summary>
    Public Sub New(Server As clsServer)
        Try
            ConnectedServer = Server
            Chat = New clsChat(Me, Server)
            ConnectedDateNow = Now
            LastDateNow = Now
            CannedSearchText = New List(Of String)
            ChatListenLines = New List(Of clsChatLine)
            ChatListenSurvey = New clsSurvey(Chat, False)
            ChatListenFullTextVisitor = New StringBuilder
            PreviousChats = New dctPreviousChats
            strSkillsList = New List(Of String)
        Catch ex As Exception
            ' On an exception the remaining collections stay Nothing and the error is only
            ' reported, so later property reads may fail on them.
            SystemError("clsChattingVisitor.New", "")
        End Try
    End Sub
    Public Property VisitorName As String
        Get
            Return strVisitorName
        End Get
        Set(value As String)
            ' Changing the name clears the cached Initials.
            If value <> strVisitorName Then
                strVisitorName = value
                strInitials = ""
            End If
        End Set
    End Property
    Public Property Chat As clsChat
        Get
            Return objChat
        End Get
        Set(value As clsChat)
            If value IsNot objChat Then
                objChat = value
            End If
        End Set
    End Property
#End Region
#Region "Read"
    ''' <summary>
    ''' Async when the channel is one of the four named messaging channels or contains "async"
    ''' anywhere, e.g. "webasync"; "chat" and "" are not. Unlike IsAsync, this needs Channel to be
    ''' non-Nothing.
    ''' </summary>
    Public ReadOnly Property ChannelIsAsync As Boolean
        Get
            Select Case Channel.ToLower
                Case "facebook", "teams", "whatsapp", "sms"
                    Return True
                Case "chat", ""
                    Return False
                Case Else
                    Return Channel.ToLower.Contains("async")
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Uses the site's own clock when a site is attached, falling back to the local clock;
    ''' AddCachedLines stamps rebuilt lines with it.
    ''' </summary>
    Public ReadOnly Property CurrentTime As Date
        Get
            If Site IsNot Nothing Then Return Site.SiteCurrentTime
            Return Now
        End Get
    End Property
    Public Property RequiredSkillIDs As String
        Get
            Return strSkillIDs
        End Get
        Set(value As String)
            ' A Nothing value throws at Length and the exception is swallowed, leaving the IDs,
            ' list and description unchanged.
            Try
                If value.Length > 0 Then
                    strSkillIDs = value
                    ' Splits on commas without trimming, e.g. "3,7" gives "3" and "7", while "3,
                    ' 7" gives "3" and " 7"; the description comes from the server's skill table
                    ' for the same string.
                    strSkillsList = strSkillIDs.Split(",").ToList
                    WantsSkills = ConnectedServer.UserSkills.SkillsDescriptionFromList(value)
                Else
                    strSkillsList = New List(Of String)
                    strSkillIDs = ""
                    WantsSkills = ""
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property LastCEV As String
        Get
            Return strLastCEV
        End Get
        Set(value As String)
            If value <> strLastCEV Then
                strLastCEV = value
                Updated = True
            Else
                Updated = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the current list instance; because the setter swaps in a new list, a caller holding
    ''' an earlier reference does not see later changes.
    ''' </summary>
    Public ReadOnly Property RequiredSkillsList As List(Of String)
        Get
            Return strSkillsList
        End Get
    End Property
    ''' <summary>
    ''' An explicitly set email wins; otherwise the address recorded on the Chat is used, and ""
    ''' when there is no Chat.
    ''' </summary>
    Public Property ContactEmail As String
        Get
            If strContactEmail.Length > 0 Then
                Return strContactEmail
            ElseIf Chat IsNot Nothing Then
                Return Chat.EmailAddress
            End If
            Return ""
        End Get
        Set(value As String)
            strContactEmail = value
        End Set
    End Property
    ''' <summary>
    ''' Same fallback as ContactEmail: the explicit value first, then the Chat's phone number, then
    ''' "".
    ''' </summary>
    Public Property ContactTelephone As String
        Get
            If strContactPhone.Length > 0 Then
                Return strContactPhone
            ElseIf Chat IsNot Nothing Then
                Return Chat.PhoneNumber
            End If
            Return ""
        End Get
        Set(value As String)
            strContactPhone = value
        End Set
    End Property
    ''' <summary>
    ''' The server this object is connected to
    ''' </summary>
    Public Property MyServer As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property
    Public ReadOnly Property SentimentScore As Integer
        Get
            ' Comparing an Integer with Nothing tests for zero, so any non-zero server score is
            ' returned as it stands.
            If SentimentScoreServer <> Nothing Then
                Return SentimentScoreServer
            ElseIf LanguageIsEnglish(Language) Then
                ' For English chats the live chat score is used when this operator is the one
                ' talking or monitoring; otherwise the score comes from the listened text.
                ' Non-English chats give 0.
                If (TalkingToMe Or Chat.IsMonitoredByMe) Then
                    Return Chat.SentimentScore
                Else
                    Return SentimentListenScore
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private ReadOnly Property SentimentListenScore As Integer
        Get
            Try
                ' Each early exit returns 0, the Integer value of Nothing.
                If ChatListenLines.Count = 0 Then Return Nothing
                If ChatListenFullTextVisitor Is Nothing Then Return Nothing
                ' With more than 20 chatting visitors on the server, no analysis is run at all.
                If ConnectedServer IsNot Nothing AndAlso ConnectedServer.ChattingVisitors.Count > 20 Then Return Nothing 'Too many to do sentiment analysis on, keep it simple
                Dim lngLines = ChatListenLines.Count
                ' Analysis runs only when the line count has changed since the last run, so
                ' repeated reads between new lines return the cached score.
                If lngLines = intLastLineCountForSentimentListen Then
                    Return intLastSentimentScoreListen
                End If
                intLastSentimentScoreListen = Sentiment.Analyse(ChatListenFullTextVisitor.ToString)
                intLastLineCountForSentimentListen = lngLines
                Return intLastSentimentScoreListen
            Catch ex As Exception
                SystemError("clsChattingVisitor.SentimentListenScore", "")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' As the default property, visitor("text") tests whether the text appears, ignoring case, in
    ''' any of the visitor, contact, location, site or operator fields, and then in the chat itself.
    ''' </summary>
    Default Public ReadOnly Property Contains(SearchText As String) As Boolean
        Get
            Try
                ' An empty or Nothing search matches every visitor, so an unfiltered list shows
                ' all of them.
                If String.IsNullOrEmpty(SearchText) Then Return True
                If VisitorName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If ContactCompany.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If ContactEmail.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If LocationCountry.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If LocationCity.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If SiteName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                If Site IsNot Nothing Then
                    If Site.Domain.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                End If
                If TalkingToName.Length > 0 AndAlso TalkingToName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                ' The chat content is checked last and its answer is final; without a Chat the
                ' result is False.
                If Chat IsNot Nothing Then Return Chat.Contains(SearchText)
                Return False
            Catch ex As Exception
                SystemError("clsChattingVisitor.Contains", "")
                Return False
            End Try
        End Get
    End Property
    Public Property ContactGravitarExists As Boolean
        Get
            ' Only a True result is cached; while it is False and an email exists, the file system
            ' is checked again on every read.
            If blnContactGravitarExists = False AndAlso ContactEmail.Length > 0 Then blnContactGravitarExists = My.Computer.FileSystem.FileExists(ContactGravitarFileName)
            Return blnContactGravitarExists
        End Get
        Set(value As Boolean)
            blnContactGravitarExists = value
        End Set
    End Property
    Public Property ContactGravitarFileName As String
        Get
            ' The path is built once from the app data folder and the lowercased, filename-cleaned
            ' email; it is kept even if ContactEmail later changes, until it is set explicitly.
            If strContactGravitarFileName.Length = 0 AndAlso ContactEmail.Length > 0 Then
                strContactGravitarFileName = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & ContactEmail.RemoveInvalidFileNameChars.ToLower & ".jpg"
            End If
            Return strContactGravitarFileName
        End Get
        Set(value As String)
            strContactGravitarFileName = value
        End Set
    End Property
    Public ReadOnly Property ContactGravitarURL As String
        Get
            If ContactEmail.Length > 0 Then
                ' The avatar service is addressed by the lowercase MD5 of the trimmed, lowercased
                ' email; s=50 asks for a 50-pixel image and d=404 asks for a 404 response instead
                ' of a default image.
                Return "https://s.gravatar.com/avatar/" & MD5Hash(ContactEmail.RemoveInvalidFileNameChars.ToLower.Trim).ToLower & ".jpg?s=50&d=404"
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' An explicit contact name wins; otherwise the visitor's name is used.
    ''' </summary>
    Public Property ContactName As String
        Get
            If strContactName.Length > 0 Then Return strContactName
            Return VisitorName
        End Get
        Set(value As String)
            strContactName = value
        End Set
    End Property
    Public ReadOnly Property ContactFirstName As String
        Get
            ' Splits at the first space, e.g. "Ann Lee" gives IndexOf 3, so Mid from 1 for 3
            ' characters returns "Ann"; a name with no space, or starting with a space, is
            ' returned whole.
            Dim sp = ContactName.IndexOf(" ")
            If sp > 0 Then Return Mid(ContactName, 1, sp).Trim
            Return ContactName
        End Get
    End Property
    Public ReadOnly Property ContactSurname As String
        Get
            Dim sp = ContactName.IndexOf(" ")
            ' Mid is 1-based, so sp + 2 starts just after the space: "Ann Lee" gives Mid from 5,
            ' which is "Lee". No space gives "".
            If sp > 0 Then Return Mid(ContactName, sp + 2).Trim
            Return ""
        End Get
    End Property
    Public ReadOnly Property Initials As String
        Get
            Try
                If strInitials.Length = 0 Then
                    ' Takes the first character of each space-separated word, uppercased, skips
                    ' words that start with a non-letter, and stops adding after three, e.g. "ann
                    ' 2nd lee may roe" gives "ALM".
                    Dim strParts() As String = VisitorName.Split(" ")
                    Dim strChar As String
                    For intLoop = 0 To strParts.Count - 1
                        If strParts(intLoop).Length > 0 Then
                            strChar = Mid(strParts(intLoop), 1, 1).ToUpper
                            If Char.IsLetter(GetChar(strChar, 1)) Then
                                If strInitials.Length < 3 Then strInitials &= strChar
                            End If
                        End If
                    Next
                End If
                Return strInitials
            Catch ex As Exception
                SystemError("clsChattingVisitor.Initials", "")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' A finished chat this operator took part in reads as a chat with this operator; an unassigned
    ''' chat gives ""; otherwise the assigned operator's name is inserted into the chatting-to text.
    ''' </summary>
    Public ReadOnly Property ChattingTo As String
        Get
            If Chat.IsActive = False AndAlso HasTalkedToMe Then
                Return TextStrings.ReplaceValues(TextStrings.ChatWith, MyServer.MyConnectedUser.MyName, "", "")
            ElseIf TalkingToConnection = 0 Then
                Return ""
            Else
                Return TextStrings.ReplaceValues(TextStrings.ChattingTo, TalkingToName, "", "")
            End If
        End Get
    End Property
    Public ReadOnly Property ActiveAndWaiting As Boolean
        Get
            ' And does not short-circuit, so every condition, including MonitoredByMe, is
            ' evaluated even when an earlier one is False.
            If IsOtherOperator = False And TalkingToMe = True And Chat.IsActive = True And MonitoredByMe = False Then
                Return Chat.IsWaitingForResponse
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Monitoring by this operator takes priority over any name in MonitoredByName.
    ''' </summary>
    Public ReadOnly Property MonitoredBy As String
        Get
            If Chat.IsMonitoredByMe Then
                Return TextStrings.Monitoring
            ElseIf MonitoredByName.Length = 0 Then
                Return ""
            Else
                Return TextStrings.ReplaceValues(TextStrings.MonitoredBy, MonitoredByName, "", "")
            End If
        End Get
    End Property
    Public ReadOnly Property IsAsync As Boolean
        Get
            ' Same classification as ChannelIsAsync, but a Nothing or empty channel returns False
            ' without throwing.
            If String.IsNullOrEmpty(Channel) Then Return False
            If Channel.ToLower.Contains("async") Then Return True
            If Channel.ToLower.Equals("facebook") Then Return True
            If Channel.ToLower.Equals("sms") Then Return True
            If Channel.ToLower.Equals("teams") Then Return True
            If Channel.ToLower.Equals("whatsapp") Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Starts with the visitor's name and appends markers: closed or missed for an inactive chat
    ''' depending on whether chatting ever started, waiting when unassigned, and typing or waiting
    ''' when assigned. Any exception falls back to the bare name.
    ''' </summary>
    Public ReadOnly Property Title As String
        Get
            Try
                Dim strReturn As String = VisitorName
                If Chat.IsMonitoredByMe Then strReturn &= " " & TextStrings.ReplaceValues(TextStrings.ChattingTo, TalkingToName, "", "")
                If Chat.IsActive = False Then
                    If Chat.HasStartedChatting Then
                        strReturn &= " (" & TextStrings.Closed & ")"
                    Else
                        strReturn &= " (" & TextStrings.Missed & ")"
                    End If
                Else
                    If TalkingToConnection = 0 Then
                        strReturn &= " (" & TextStrings.Waiting & ")"
                    Else
                        If Chat.IsVisitorTyping Then strReturn &= " (" & TextStrings.Typing & ")"
                        If Chat.IsWaitingForResponse Then strReturn &= " (" & TextStrings.Waiting & ")"
                    End If
                End If
                Return strReturn
            Catch ex As Exception
                Return VisitorName
            End Try
        End Get
    End Property
    Public ReadOnly Property Greeting As String
        Get
            ' A greeting is produced only for this operator's own chats, never when monitoring or
            ' for chats between other operators.
            If Not Chat.IsMonitoredByMe And Not IsOtherOperator Then
                Return ChatTextReplacements(DefaultGreeting)
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Several markers can stack, e.g. a closed chat that never started gets both the closed and
    ''' the missed marker.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Try
                Dim strReturn As String
                If Chat.IsMonitoredByMe Then
                    strReturn = "Monitoring Chat With " & VisitorName.Trim & " And " & TalkingToName
                Else
                    strReturn = TextStrings.ReplaceValues(TextStrings.ChatWith, VisitorName, "", "")
                End If
                If Chat.IsFinishedByVisitor Then strReturn &= " (Has Left The Chat)"
                If Chat.IsVisitorTyping Then strReturn &= " (" & TextStrings.Typing & ")"
                If Chat.IsClosed Then strReturn &= " (" & TextStrings.Closed & ")"
                If Chat.HasStartedChatting = False Then strReturn &= " (" & TextStrings.Missed & ")"
                ' Waiting is shown only when the chat is unassigned or assigned to this operator,
                ' and never for chats between other operators.
                If TalkingToConnection = 0 Or TalkingToConnection = MyServer.MyConnectedUser.MyConnection Then
                    If Chat.IsWaitingForResponse Then
                        If IsOtherOperator = False Then strReturn &= " (" & TextStrings.Waiting & ")"
                    End If
                End If
                If Chat.IsMonitoredByMe Then
                    If Chat.IsOperatorTyping = True Then strReturn &= " (" & TalkingToName & " " & TextStrings.Typing & ")"
                Else
                    If MonitoredByName.Length > 0 Then strReturn &= " (Monitored By " & MonitoredByName & ")"
                End If
                Return strReturn
            Catch ex As Exception
                Return VisitorName
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The site name is appended for visitor chats; chats between other operators have no site, so
    ''' only the chat-with text is used.
    ''' </summary>
    Public ReadOnly Property TranscriptSubject As String
        Get
            If IsOtherOperator = False Then
                Return TextStrings.ReplaceValues(TextStrings.ChatWith, TalkingToName, "", "") & " " & TextStrings.OnS & " " & SiteName
            Else
                Return TextStrings.ReplaceValues(TextStrings.ChatWith, TalkingToName, "", "")
            End If
        End Get
    End Property
    ''' <summary>
    ''' The transcript file name is the subject with characters invalid in file names removed.
    ''' </summary>
    Public ReadOnly Property TranscriptFileName As String
        Get
            Return RemoveInvalidFileNameChars(TranscriptSubject)
        End Get
    End Property
    ''' <summary>
    ''' Inactive chats report wrap-up, closing time with duration, or the missed time; active chats
    ''' report the wait when unassigned, or the chatting-to text with an auto-accept marker.
    ''' </summary>
    Public ReadOnly Property ChatStatusDescription As String
        Get
            If Chat.IsActive = False Then
                If Chat.HasStartedChatting Then
                    If Chat.IsWaitingForWrapUp Then
                        Return TextStrings.WaitingForWrapUp
                    Else
                        Return TextStrings.ClosedAt & " " & Chat.DateFinished.ToShortTimeString & " " & TextStrings.ChattedFor & ": " & Chat.Duration
                    End If
                Else
                    Return TextStrings.MissedAt & " " & Chat.DateFinished.ToShortTimeString
                End If
            Else
                If TalkingToConnection = 0 Then
                    Return WaitedFor
                Else
                    Return ChattingTo & IIf(IsAutoAccepted, " (" & TextStrings.AutoAccept & ")", "").ToString
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only the wait part of ChatStatusDescription, and "" once an operator is assigned.
    ''' </summary>
    Public ReadOnly Property ChatStatusWaitedForDescription As String
        Get
            If TalkingToConnection = 0 Then
                Return WaitedFor
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only the inactive part of ChatStatusDescription; active chats give "".
    ''' </summary>
    Public ReadOnly Property ChatStatusClosedDescription As String
        Get
            If Chat.IsActive = False Then
                If Chat.HasStartedChatting Then
                    If Chat.IsWaitingForWrapUp Then
                        Return TextStrings.WaitingForWrapUp
                    Else
                        Return TextStrings.ClosedAt & " " & Chat.DateFinished.ToShortTimeString & " " & TextStrings.ChattedFor & ": " & Chat.Duration
                    End If
                Else
                    Return TextStrings.MissedAt & " " & Chat.DateFinished.ToShortTimeString
                End If
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property TalkingToConnection As Integer
        Get
            Return intTalkingToConnection
        End Get
        Set(value As Integer)
            Try
                ' Assigning the same connection again does nothing, so the cached name survives
                ' repeated updates.
                If value <> intTalkingToConnection Then
                    strTalkingToName = ""
                    blnTalkingToBot = False
                    intTalkingToConnection = value
                    ' Zero or negative means no operator, so the name stays empty and the bot flag
                    ' False; a connection not found among connected users also leaves them that
                    ' way.
                    If intTalkingToConnection > 0 Then
                        Dim objUser = MyServer.ConnectedUsers.ConnectedUserFromConnection(TalkingToConnection)
                        If objUser IsNot Nothing Then
                            strTalkingToName = objUser.FullName
                            blnTalkingToBot = objUser.IsBot
                        End If
                    End If
                End If
            Catch
                strTalkingToName = ""
            End Try
        End Set
    End Property
    Public ReadOnly Property TalkingToBot As Boolean
        Get
            Return blnTalkingToBot
        End Get
    End Property
    Public Property TalkingToName As String
        Get
            Try
                ' Fills the cache lazily, so a name that was not found when the connection was set
                ' is looked up again on later reads.
                If strTalkingToName.Length = 0 Then
                    If TalkingToConnection > 0 Then
                        Dim objUser = MyServer.ConnectedUsers.ConnectedUserFromConnection(TalkingToConnection)
                        If objUser IsNot Nothing Then
                            strTalkingToName = objUser.FullName
                            blnTalkingToBot = objUser.IsBot
                        End If
                    Else
                        ' With no operator assigned but a past conversation with this operator,
                        ' this operator's name is used.
                        If HasTalkedToMe Then
                            strTalkingToName = MyServer.MyConnectedUser.MyName
                            ' Assigning Nothing to a Boolean stores False.
                            blnTalkingToBot = Nothing
                        End If
                    End If
                End If
                Return strTalkingToName
            Catch
                Return ""
            End Try
        End Get
        Set(value As String)
            If value <> strTalkingToName Then strTalkingToName = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the department and skill text with " - ", e.g. "Sales" and "French" give "Sales -
    ''' French", and an empty department gives just "French".
    ''' </summary>
    Public ReadOnly Property DepartmentAndSkills As String
        Get
            Try
                Dim strReturn As String = Department
                If WantsSkills.Length > 0 Then
                    If strReturn.Length > 0 Then strReturn &= " - "
                    strReturn &= WantsSkills
                End If
                Return strReturn
            Catch ex As Exception
                Return Department
            End Try
        End Get
    End Property
    Public ReadOnly Property WaitedForSeconds As Integer
        Get
            Dim intReturn As Integer
            If TalkingToConnection = 0 Then
                ' A Date compared with Nothing is compared with the default date, so an unset
                ' LastDateNow counts as no wait.
                If LastDateNow > Nothing Then
                    intReturn = CInt(DateDiff(DateInterval.Second, LastDateNow, Now))
                Else
                    intReturn = 0
                End If
            Else
                intReturn = SecondsSinceLast
            End If
            ' Negative results, such as a start time later than the local clock, are reported as
            ' 0.
            If intReturn < 0 Then intReturn = 0
            Return intReturn
        End Get
    End Property
    Public ReadOnly Property WaitedForSmall As String
        Get
            Try
                Dim intSecs As Integer = WaitedForSeconds
                ' Minutes and zero-padded seconds, e.g. 125 seconds gives 2 \ 60 = 2 and 125 Mod
                ' 60 = 5, so "2:05".
                Return (intSecs \ 60).ToString & ":" & (intSecs Mod 60).ToString("00") & IIf(QueuePosition > 0, " (" & TextStrings.Queued & ")", "").ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property WaitedFor As String
        Get
            Try
                Dim Seconds As Integer = WaitedForSeconds
                ' No wait gives "", which ChatStatusDescription then shows as empty.
                If Seconds = 0 Then Return ""
                Dim strReturn As String
                ' Under a minute shows the count with the seconds text, e.g. "45" and the
                ' localized seconds word; longer waits use the duration formatter.
                If Seconds < 60 Then
                    strReturn = Seconds.ToString & " " & TextStrings.Seconds
                Else
                    strReturn = CLng(Seconds).DurationFromSecondsLong
                End If
                If QueuePosition > 0 AndAlso ChannelIsAsync = False Then strReturn &= " (" & TextStrings.Queued & ")"
                Return strReturn
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public Property Location As String
        Get
            ' A non-default channel replaces the geographic location entirely.
            If ChannelIsEmptyOrDefault(Channel) = False Then
                If Channel.ToLower = "whatsapp" OrElse Channel.ToLower = "sms" Then
                    ' WhatsApp and SMS add the visitor's username with any "whatsapp_" prefix
                    ' removed, e.g. channel "whatsapp" and username "whatsapp_abc" give "whatsapp
                    ' abc".
                    Return String.Format("{0} {1}", Channel.Replace("async", ""), VisitorUsername.Replace("whatsapp_", ""))
                Else
                    Return Channel.Replace("async", "")
                End If
            End If
            If LocationCountry.Length > 0 Then
                Dim strReturn As String
                ' Country, then city in brackets if known, then organization after " - ", e.g. "UK
                ' (Leeds) - Org"; with no country the result is "" even if a city is known.
                strReturn = LocationCountry & IIf(LocationCity.Length > 0, " (" & LocationCity & ")", "").ToString
                If LocationOrganization.Length > 0 Then strReturn &= " - " & LocationOrganization
                Return strReturn
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' An empty value leaves all three location fields unchanged.
            If value.Length > 0 Then
                If value.IndexOf(" - ") > 0 Then
                    Dim strValues() As String = Split(value, " - ")
                    LocationCountry = strValues(0).Trim
                    ' Three or more parts are read as country, city and organization; with two
                    ' parts the second becomes the organization and the city keeps its previous
                    ' value.
                    If strValues.GetUpperBound(0) > 1 Then
                        LocationCity = strValues(1).Trim
                        LocationOrganization = strValues(2).Trim
                        Dim intFind As Integer = LocationCity.IndexOf("(")
                        ' Cuts the city before a bracket and the character in front of it, e.g.
                        ' "Paris (IDF)" finds "(" at 6 and keeps the first 5 characters, "Paris".
                        If intFind > 0 Then LocationCity = LocationCity.Substring(0, intFind - 1)
                    Else
                        LocationOrganization = strValues(1).Trim
                    End If
                Else
                    ' A value without " - " after its first character is taken wholly as the
                    ' country and clears city and organization.
                    LocationCountry = value
                    LocationCity = ""
                    LocationOrganization = ""
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Site name with the department and skills in brackets when there are any; "" when no site is
    ''' attached.
    ''' </summary>
    Public ReadOnly Property SiteName As String
        Get
            If Site IsNot Nothing Then
                Return Site.SiteName & IIf(DepartmentAndSkills.Length > 0, " (" & DepartmentAndSkills & ")", "").ToString
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' True when the assigned connection equals this operator's own connection number.
    ''' </summary>
    Public ReadOnly Property TalkingToMe As Boolean
        Get
            If TalkingToConnection = ConnectedServer.MyConnectedUser.MyConnection Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Compares display names exactly, so a case difference counts as a different person.
    ''' </summary>
    Public ReadOnly Property MonitoredByMe As Boolean
        Get
            If MonitoredByName = ConnectedServer.MyConnectedUser.MyName Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property CanMonitor As Boolean
        Get
            Dim cMyUser As clsConnectedMyUser = ConnectedServer.MyConnectedUser
            Dim objUser As clsConnectedUser = ConnectedServer.ConnectedUsers.ConnectedUserFromConnection(TalkingToConnection)
            ' Monitoring needs the training right, an assigned operator, a team leader only within
            ' their own group, an operator other than oneself, and no other monitor already on the
            ' chat.
            If cMyUser.Rights.CanTrain = False Then
                Return False
            ElseIf TalkingToConnection <= 0 Then
                Return False
            ElseIf cMyUser.IsTeamLeader AndAlso (objUser Is Nothing OrElse cMyUser.GroupName <> objUser.UserGroup) Then
                Return False
            Else
                If TalkingToConnection = cMyUser.MyConnection Then
                    Return False
                Else
                    If String.IsNullOrEmpty(MonitoredByName) Or MonitoredByMe = True Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property LastMessage As String
        Get
            Dim strRet As String = ""
            If Chat IsNot Nothing Then
                For intLoop = 0 To Chat.ChatLines.Count - 1
                    With Chat.ChatLines(intLoop)
                        ' Keeps overwriting with each non-operator line, so the text of the last
                        ' visitor line remains.
                        If .IsOperator = False Then
                            strRet = .Text
                        End If
                    End With
                Next
            End If
            ' Multi-line text keeps only what follows the last line feed, trimmed, e.g. "Hi" line
            ' feed "Thanks" gives "Thanks".
            If strRet.IndexOf(vbLf) <> -1 Then
                Dim sp = InStrRev(strRet, vbLf)
                If sp > 0 Then strRet = Mid(strRet, sp + 1).Trim
            End If
            Return strRet
        End Get
    End Property
    Public ReadOnly Property LastChatLine As clsChatLine
        Get
            If Chat IsNot Nothing Then
                If Chat.ChatLines.Count > 0 Then
                    ' The most recent chat line, or Nothing when there is no Chat or no lines.
                    Return Chat.ChatLines(Chat.ChatLines.Count - 1)
                End If
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property LastListenLine As clsChatLine
        Get
            If ChatListenLines.Count > 0 Then
                Return ChatListenLines(ChatListenLines.Count - 1)
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property VideoChatURL As String
        Get
            Try
                If Site IsNot Nothing AndAlso Site.VideoChatActive Then
                    Dim strURL As String = MyServer.ServerLicence.ChatURL
                    ' Rewrites the licence chat URL to the video page, e.g. a path ending
                    ' "/chat/chatstart.htm" becomes "/newchat/chat.aspx" and then
                    ' "/newchat/videochat.aspx".
                    strURL = strURL.Replace("chatstart.htm", "chat.aspx")
                    strURL = strURL.Replace("/chat/", "/newchat/")
                    ' A URL with no chat page gets a trailing slash first so that the page name is
                    ' appended as a new path segment.
                    If strURL.IndexOf("chat.aspx") = -1 AndAlso Mid(strURL, strURL.Length, 1) <> "/" Then strURL &= "/"
                    If strURL.IndexOf("chat.aspx") <> -1 Then
                        strURL = strURL.Replace("chat.aspx", "videochat.aspx")
                    Else
                        strURL &= "videochat.aspx"
                    End If
                    ' Only the operator's name is URL-encoded; the domain and chat UID are
                    ' appended as they are.
                    strURL &= "?domain=" & Site.Domain & "&chatuid=" & ChatUID & "&operatormode=true&name=" & URLEncode(MyServer.MyConnectedUser.MyName)
                    Return strURL
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
#End Region
#Region "Cache"
    Public Function LastLineCacheSave() As Boolean
        Try
            ' Returning Nothing from a Boolean function gives False, so these early exits report
            ' nothing saved.
            If Globals.ThisServer.Capabilities.Version19 Then Return Nothing
            If IsOtherOperator = False Then Return Nothing
            ' Only chats between other operators are cached, and only when the cache period is
            ' non-zero and there is a line to save.
            If Chat.ChatLines.Count = 0 Then Return False
            If intOperatorChatCacheDays = 0 Then Return Nothing
            'this only shows operator chats and only saves the last line
            Dim objLine As clsChatLine = Chat.ChatLines(Chat.ChatLines.Count - 1)
            'Save it to the file
            Dim strFolder As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & TalkingToName.RemoveInvalidFileNameChars & "\"
            If My.Computer.FileSystem.DirectoryExists(strFolder) = False Then My.Computer.FileSystem.CreateDirectory(strFolder)
            strFolder &= VisitorName.RemoveInvalidFileNameChars & "\"
            If My.Computer.FileSystem.DirectoryExists(strFolder) = False Then My.Computer.FileSystem.CreateDirectory(strFolder)
            ' One file per day, named from the line's date so that CacheLoad can sort the names
            ' and age them.
            Dim strFile As String = strFolder & "\" & objLine.Dated.ToString("yyyy-MM-dd") & ".enc"
            Try
                ' Appends the line's cache form, so each save adds to that day's file.
                My.Computer.FileSystem.WriteAllText(strFile, objLine.CacheLine, True)
                Return True
            Catch
                Return False
            End Try
        Catch ex As Exception
            SystemError("clsChat.CacheSaveNew", "")
            Return False
        End Try
    End Function
    Public Function CacheLoad() As Boolean
        Try
            ' Looks in the same operator and visitor folders that LastLineCacheSave writes to.
            If IsOtherOperator = False Then Return False
            If intOperatorChatCacheDays = 0 Then Return Nothing
            Dim strOperatorFolder As String = Me.TalkingToName
            Dim strFolder As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & strOperatorFolder.RemoveInvalidFileNameChars & "\" & VisitorName.RemoveInvalidFileNameChars & "\"
            If My.Computer.FileSystem.DirectoryExists(strFolder) = False Then Return False
            Dim colFiles As New List(Of String)
            For Each strFile In My.Computer.FileSystem.GetFiles(strFolder, FileIO.SearchOption.SearchTopLevelOnly, "*.enc")
                ' Keeps only the file name so it can be parsed as a date and joined back onto the
                ' folder path.
                Dim sp = InStrRev(strFile, "\")
                If sp > 0 Then
                    strFile = Mid(strFile, sp + 1)
                End If
                colFiles.Add(strFile)
            Next
            If colFiles.Count = 0 Then Return False
            ' The year-month-day names sort in date order, so lines are added to the chat oldest
            ' first.
            colFiles.Sort()
            For Each strFile In colFiles
                If strFile.Length > 0 Then
                    Dim dtmDate As Date = DateFromString(strFile.Replace(".enc", ""))
                    ' Files younger than the cache period in days are loaded, older ones deleted,
                    ' e.g. with a period of 7 a file 3 days old is loaded and one 10 days old is
                    ' removed.
                    If DateDiff(DateInterval.Day, dtmDate, Now) < intOperatorChatCacheDays Then
                        Dim strLines As String = My.Computer.FileSystem.ReadAllText(strFolder & strFile)
                        If strLines.Length > 0 Then
                            AddCachedLines(strLines, strOperatorFolder, VisitorName)
                        End If
                    Else
                        Try
                            ' A failed delete is ignored, so the file is tried again on the next
                            ' load.
                            My.Computer.FileSystem.DeleteFile(strFolder & strFile)
                        Catch
                        End Try
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            SystemError("clsChattingVisitor.CacheLoad", "")
            Return False
        End Try
    End Function
    Private Function AddCachedLines(Text As String, OpName As String, VisName As String) As Boolean
        Try
            ' Splits on both carriage return and line feed characters and drops the empty pieces
            ' between them.
            Dim cLines() As String = Text.Split(vbCrLf.ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
            Dim cParts() As String
            Dim strLine As String
            Dim dtmDate As Date
            Dim strText As String = ""
            Dim blnIsLink As Boolean
            Dim strFileURL As String = ""
            Dim oNewLine As clsChatLine
            For intLines = 0 To cLines.Count - 1
                strLine = cLines(intLines)
                If strLine.Length > 0 Then
                    cParts = strLine.Split(vbTab)
                    ' Each line holds date, encrypted text and operator flag separated by tabs;
                    ' lines with fewer than three fields are skipped.
                    If cParts.Count >= 3 Then
                        dtmDate = DateFromString(cParts(0))
                        strText = StringEncryptor.DecryptString(cParts(1))
                        ' Link lines carry the URL and the display name as tags in the decrypted
                        ' text; other lines clear both link fields.
                        If strText.IndexOf("<Link>") <> -1 Then
                            blnIsLink = True
                            strFileURL = strText.ExtractTag("URL")
                            strText = strText.ExtractTag("Name")
                        Else
                            strFileURL = ""
                            blnIsLink = False
                        End If
                        ' Rebuilt lines are flagged as already cached and attributed to the
                        ' operator or visitor name passed in by CacheLoad.
                        oNewLine = New clsChatLine(CurrentTime)
                        With oNewLine
                            .IsOperator = BoolFromString(cParts(2))
                            .Text = strText
                            .Dated = dtmDate
                            .IsCacheSaved = True
                            .IsLink = blnIsLink
                            .FileURL = strFileURL
                            If .IsOperator Then
                                .OperatorName = OpName
                            Else
                                .VisitorName = VisName
                            End If
                            ' Lines are appended to the Chat, so loading twice would add them
                            ' twice.
                            Chat.ChatLines.Add(oNewLine)
                        End With
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            SystemError("clsChattingVisitor.AddCachedLines", "")
            Return False
        End Try
    End Function
#End Region
#Region "Actions"


    Public ReadOnly Property CurrentPageURL As String
        Get
            Try
                ' A live visitor's last page wins; otherwise the last entry in the recorded visit
                ' pages is used, and "" when neither exists.
                If Chat.Visitor IsNot Nothing Then
                    Return Chat.Visitor.LastPageURL
                ElseIf Chat.ChatVisitDetail IsNot Nothing Then
                    If Chat.ChatVisitDetail.PagesViewed.Count > 0 Then
                        Dim cPage = Chat.ChatVisitDetail.PagesViewed(Chat.ChatVisitDetail.PagesViewed.Count - 1)
                        If cPage IsNot Nothing Then Return cPage.PageURL
                    End If
                End If
                Return ""
            Catch ex As Exception
                SystemError("clsChattingVisitor.CurrentPageURL", "")
                Return ""
            End Try
        End Get
    End Property
    Public Function ChatTextReplacements(Text As String) As String
        Try
            If Text Is Nothing Then Return ""
            ' The greeting is expanded first, so any placeholders it contains are replaced by the
            ' later steps; all matching ignores case.
            Text = Replace(Text, "%GREETING%", DefaultGreeting,,, CompareMethod.Text)
            Text = Replace(Text, "%TIMEOFDAY%", TimeOfDay,,, CompareMethod.Text)
            Text = Replace(Text, "%NAME%", VisitorName,,, CompareMethod.Text)
            Text = Replace(Text, "%MYNAME%", MyServer.MyConnectedUser.MyName,,, CompareMethod.Text)
            Text = Replace(Text, "%MYSMS%", MyServer.MyConnectedUser.MyMobile,,, CompareMethod.Text)
            Text = Replace(Text, "%MYDEPT%", MyServer.MyConnectedUser.MyDepartment,,, CompareMethod.Text)
            Text = Replace(Text, "%DATE%", Now.ToShortDateString,,, CompareMethod.Text)
            Text = Replace(Text, "%TIME%", Now.ToShortTimeString,,, CompareMethod.Text)
            Text = Replace(Text, "%DAY%", Now.DayOfWeek.ToString,,, CompareMethod.Text)
            Text = Replace(Text, "%NOW%", Now.ToLongDateString & " " & Now.ToLongTimeString,,, CompareMethod.Text)
            Text = Replace(Text, "%MYTITLE%", MyServer.MyConnectedUser.MyTitle,,, CompareMethod.Text)
            Text = Replace(Text, "%MYEMAIL%", MyServer.MyConnectedUser.MyEmailAddress,,, CompareMethod.Text)
            Text = Replace(Text, "%MYPHONE%", MyServer.MyConnectedUser.MyPhoneNumber,,, CompareMethod.Text)
            If Site IsNot Nothing Then
                Text = Replace(Text, "%SITENAME%", Site.SiteName,,, CompareMethod.Text)
                Text = Replace(Text, "%DOMAIN%", Site.Domain,,, CompareMethod.Text)
            End If
            ' Pre-chat survey fields are substituted last, after the built-in placeholders.
            If Chat IsNot Nothing Then Text = Chat.PreChatSurvey.FieldReplacements(Text)
            'Remove any tabs
            Text = Replace(Text, vbTab, "  ")
            Return Text
        Catch ex As Exception
            SystemError("clsChattingVisitor.ChatTextReplacements", "")
        End Try
        ' When a replacement throws, the text is returned as far as it had been processed.
        Return Text
    End Function
    Private Function TimeOfDay() As String
        Dim Hour As Integer = Now.Hour
        ' Hours 1 to 11 give morning, 12 to 17 afternoon, and all others evening, including hour
        ' 0, e.g. 17:59 is afternoon and 18:00 evening.
        If Hour >= 1 And Hour <= 11 Then
            Return "Morning"
        ElseIf Hour >= 12 And Hour <= 17 Then
            Return "Afternoon"
        Else
            Return "Evening"
        End If
    End Function
    Public ReadOnly Property ChatDownloadURL As String
        Get
            Try
                ' Uses the chat's own URL, or the licence URL when it is empty, strips the start
                ' page name, makes sure of a trailing slash and appends the visitor's Domain
                ' field, e.g. "/chat/chat.aspx" becomes "/chat/" followed by the domain and "/".
                Dim strURL As String = Chat.ChatURL
                If strURL.Length = 0 Then strURL = MyServer.ServerLicence.ChatURL
                strURL = strURL.Replace("/chatstart.htm", "")
                strURL = strURL.Replace("/chat.aspx", "")
                If Mid(strURL, strURL.Length, 1) <> "/" Then strURL &= "/"
                strURL &= Domain & "/"
                Return strURL
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property CRMTabActive As Boolean
        Get
            If IsOtherOperator = False And MonitoredByMe = False AndAlso Site IsNot Nothing Then
                Return Site.CRMTabEnabled
            Else
                ' Returning Nothing gives False, so the tab is hidden for chats between other
                ' operators, when monitoring, or without a site.
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property CustomTabActive As Boolean
        Get
            If IsOtherOperator = False And MonitoredByMe = False AndAlso Site IsNot Nothing Then
                Return Site.VDCustom
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property CustomTabTitle As String
        Get
            ' Falls back to "Custom" when the site has no title of its own.
            If Site IsNot Nothing AndAlso Site.VDCustomTitle.Length > 0 Then
                Return Site.VDCustomTitle
            Else
                Return "Custom"
            End If
        End Get
    End Property
    Public ReadOnly Property CustomTabURL As String
        Get
            Try
                If IsOtherOperator = True Or MonitoredByMe = True Then Return ""
                If Site Is Nothing Then Return ""
                Dim strURL As String = Site.VDCustomURL
                ' Placeholders are matched without regard to case; most values are URL-encoded,
                ' while the site key, chat UID and visit number are inserted as they are.
                strURL = Replace(strURL, "{ip}", URLEncode(IPAddress),,, CompareMethod.Text)
                strURL = Replace(strURL, "{username}", URLEncode(VisitorUsername),,, CompareMethod.Text)
                strURL = Replace(strURL, "{domain}", URLEncode(Site.Domain),,, CompareMethod.Text)
                strURL = Replace(strURL, "{sitekey}", Site.SiteKey,,, CompareMethod.Text)
                strURL = Replace(strURL, "{organization}", URLEncode(LocationOrganization),,, CompareMethod.Text)
                strURL = Replace(strURL, "{city}", URLEncode(ContactCity),,, CompareMethod.Text)
                strURL = Replace(strURL, "{country}", URLEncode(ContactCountry),,, CompareMethod.Text)
                strURL = Replace(strURL, "{name}", URLEncode(VisitorName),,, CompareMethod.Text)
                strURL = Replace(strURL, "{company}", URLEncode(ContactCompany),,, CompareMethod.Text)
                strURL = Replace(strURL, "{email}", URLEncode(ContactEmail),,, CompareMethod.Text)
                strURL = Replace(strURL, "{phone}", URLEncode(ContactTelephone),,, CompareMethod.Text)
                strURL = Replace(strURL, "{chatuid}", ChatUID,,, CompareMethod.Text)
                strURL = Replace(strURL, "{operatorname}", URLEncode(TalkingToName),,, CompareMethod.Text)
                strURL = Replace(strURL, "{operatorusername}", URLEncode(MyServer.VelraRioServerUserName),,, CompareMethod.Text)
                ' Visit details are substituted first, so their {vkey} and {dns} values win over
                ' the live visitor's values below.
                If Chat.ChatVisitDetail IsNot Nothing Then
                    strURL = Replace(strURL, "{lattitude}", URLEncode(Chat.ChatVisitDetail.Lattitude),,, CompareMethod.Text)
                    strURL = Replace(strURL, "{latitude}", URLEncode(Chat.ChatVisitDetail.Lattitude),,, CompareMethod.Text)
                    strURL = Replace(strURL, "{longitude}", URLEncode(Chat.ChatVisitDetail.Longitude),,, CompareMethod.Text)
                    strURL = Replace(strURL, "{visitno}", Chat.ChatVisitDetail.VisitNumber.ToString,,, CompareMethod.Text)
                    strURL = Replace(strURL, "{dns}", URLEncode(Chat.ChatVisitDetail.DNS),,, CompareMethod.Text)
                    strURL = Replace(strURL, "{vkey}", URLEncode(Chat.ChatVisitDetail.VisitorKey),,, CompareMethod.Text)
                End If
                strURL = Replace(strURL, "{lastpage}", URLEncode(CurrentPageURL),,, CompareMethod.Text)
                If Chat.Visitor IsNot Nothing Then
                    strURL = Replace(strURL, "{vkey}", URLEncode(Chat.Visitor.GridKey),,, CompareMethod.Text)
                    strURL = Replace(strURL, "{dns}", URLEncode(Chat.Visitor.Dns),,, CompareMethod.Text)
                Else
                    ' With no live visitor and no visit detail, {dns} falls back to the IP
                    ' address.
                    strURL = Replace(strURL, "{dns}", URLEncode(IPAddress),,, CompareMethod.Text)
                End If
                ' Any placeholder named after a pre-chat survey field, such as {FieldName}, takes
                ' that field's encoded value.
                For Each cField In Chat.PreChatSurvey.Fields
                    strURL = Replace(strURL, "{" & cField.FieldName & "}", URLEncode(cField.FieldValue),,, CompareMethod.Text)
                Next
                Return strURL
            Catch ex As Exception
                SystemError("clsChattingVisitor.CustomTabURL", "")
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property CRMURL As String
        Get
            Try
                If IsOtherOperator = True Or MonitoredByMe = True Then Return ""
                If Site Is Nothing Then Return ""
                ' The site's default property builds the CRM template from the chat UID, name,
                ' email, company and phone; an empty template, or CRM settings that are not
                ' enabled, give "".
                Dim strURL As String = Site(ChatUID, VisitorName, ContactEmail, ContactCompany, ContactTelephone)
                If strURL.Length > 0 Then
                    If Site.CRMSettings.Enabled Then
                        ' Unlike CustomTabURL, these replacements are case-sensitive and take the
                        ' operator's name and username from ThisServer.
                        strURL = strURL.Replace("{ip}", URLEncode(IPAddress))
                        strURL = strURL.Replace("{username}", URLEncode(VisitorUsername))
                        strURL = strURL.Replace("{domain}", URLEncode(Site.Domain))
                        strURL = strURL.Replace("{sitekey}", URLEncode(Site.SiteKey))
                        strURL = strURL.Replace("{name}", URLEncode(ContactName))
                        strURL = strURL.Replace("{chatuid}", URLEncode(ChatUID))
                        strURL = strURL.Replace("{operatorname}", URLEncode(ThisServer.MyConnectedUser.MyName))
                        strURL = strURL.Replace("{operatorusername}", URLEncode(ThisServer.MyConnectedUser.UserName))
                        strURL = strURL.Replace("{name}", URLEncode(ContactName))
                        strURL = strURL.Replace("{company}", URLEncode(ContactCompany))
                        strURL = strURL.Replace("{email}", URLEncode(ContactEmail))
                        strURL = strURL.Replace("{phone}", URLEncode(ContactTelephone))
                        strURL = strURL.Replace("{organization}", URLEncode(LocationOrganization))
                        strURL = strURL.Replace("{city}", URLEncode(LocationCity))
                        strURL = strURL.Replace("{country}", URLEncode(LocationCountry))
                        Return strURL
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                SystemError("clsChattingVisitor.CrmURL", "")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so the clone shares the Chat, lists, StringBuilder
    ''' and other reference fields with the original.
    ''' </summary>
    Public Function Clone() As clsChattingVisitor
        Return DirectCast(Me.MemberwiseClone, clsChattingVisitor)
    End Function
#End Region
End Class
End Namespace
