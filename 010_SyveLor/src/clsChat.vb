' Holds one chat conversation for the operator side: the visitor, site, status flags, surveys,
' wrap-up, tags and an ordered list of chat lines. Lines arrive one at a time through AddLine and
' its sibling methods, which fold quick messages from one speaker into the previous line. They can
' also arrive all at once through the ChatData setter, which parses an escape-separated record,
' rebuilds the lines and surveys and sorts them. Read-only properties derive text and HTML
' transcripts, keywords, sentiment, duration and contact details from that list. Keyword and
' sentiment work is cached against the line count, so it only advances when new lines are stored.
Imports System.Text
Namespace SyveLor
Public Class clsChat
    Public ChattingVisitor As clsChattingVisitor
    Public Visitor As clsVisitor
    Public IsDirty As Boolean
    Public IsTest As Boolean
    Public Site As clsSite
    ''' <summary>
    ''' Set from the visitor's site in the constructor or from the first header field in ChatData.
    ''' It is half of the encrypted key in TranscriptURL and DataURL, and the fallback key for
    ''' Suggestions when Site is Nothing.
    ''' </summary>
    Public SiteKey As String = ""
    Public HasStartedChatting As Boolean
    Public HasSentMessage As Boolean
    Public IsMonitoredByMe As Boolean
    Public IsTransferredOut As Boolean 'used when we get start chat for a chat visitor that has been sucesfully transferred out (web chat with no operators)
    Public IsVisitorTyping As Boolean
    Public IsOtherOperatorTyping As Boolean
    Public IsClosing As Boolean
    Public IsClosed As Boolean
    Public IsRemoved As Boolean
    Public IsFinishedByVisitor As Boolean
    Public IsChatWasAquired As Boolean
    Public IsChatAquireRequested As Boolean
    Public AquiredFrom As String = ""
    ''' <summary>
    ''' Each visitor line or link sets this True and each operator line sets it False, so after any
    ''' add it tells whether the visitor spoke last. The ChatData setter only sets it for visitor
    ''' lines when this operator is talking to or monitoring the visitor.
    ''' </summary>
    Public IsWaitingForResponse As Boolean
    ''' <summary>
    ''' Updated only when a visitor link arrives or a loaded visitor line sets the waiting flag, and
    ''' always from the local clock rather than CurrentTime; AddLine does not touch it.
    ''' </summary>
    Public WaitingSince As DateTime
    Public IsOtherOperator As Boolean
    Public IsPrevious As Boolean
    Public Connection As Integer
    Public Domain As String = ""
    Public IPAddress As String = ""
    Public Language As String = ""
    Public Translation As Boolean
    Public ChatUID As String = ""
    Public Username As String = ""
    Public VisitDetailRequestedCount As Integer
    Public VisitDetailReceived As Boolean
    Public ChatVisitDetail As clsVisitDetail
    Public CurrentOperator As String = ""
    ''' <summary>
    ''' Nothing here is DateTime.MinValue; the constructor replaces it with the local time.
    ''' </summary>
    Public CurrentOperatorLastKeyPress As DateTime = Nothing
    ''' <summary>
    ''' The operator's unsent text: Suggestions needs at least three characters of it, and AddLine
    ''' clears it once an operator line is stored.
    ''' </summary>
    Public CurrentOperatorTypedText As String = ""
    Public CurrentOperatorTypedTextCaretPosition As Integer
    Public CurrentOperatorTypedTextSelection As String = ""
    Public ChatWaitingForOperator As Boolean
    Public DateStarted As DateTime
    Public DateFinished As DateTime
    ''' <summary>
    ''' Every derived property reads this list. The ChatData setter clears, rebuilds and sorts it,
    ''' while the Add methods only append to it or merge into its last entry.
    ''' </summary>
    Public ChatLines As New List(Of clsChatLine)
    ''' <summary>
    ''' Points at the latest stored visitor line; after a merge this is the earlier line that took
    ''' in the new text.
    ''' </summary>
    Public LastVisitorLine As clsChatLine
    Public SaveToCRM As Boolean
    Public SaveToCRMButtonClicked As Boolean
    Public LastServerSuggestion As String = ""
    Public LastServerSuggestionAttachment As String = ""
    Public PreChatSurvey As clsSurvey
    Public PostChatSurvey As clsSurvey
    Public WrapUp As clsChatWrapUp
    Public Tags As List(Of String)
    Public TagsSent As String = ""
    Public Notes As String = ""
    Public LeftMessageEmail As String = ""
    Public LeftMessageText As String = ""
    Public LeftMessagePhone As String = ""
    Public PreviewMessage As String = ""
    Public PreviewReceived As DateTime
    ''' <summary>
    ''' Together with the survey and left-message values these feed EmailAddress and PhoneNumber,
    ''' which prefer the left message, then the survey, then what was pulled out of the visitor's
    ''' text.
    ''' </summary>
    Public LastEmailExtracted As String = ""
    Public LastEmailFromSurvey As String = ""
    Public LastPhoneExtracted As String = ""
    Public LastPhoneFromSurvey As String = ""
    ''' <summary>
    ''' Comma-separated operator names; chat data records refer to operators by their 1-based
    ''' position in this list.
    ''' </summary>
    Private strOperatorNames As String = ""
    ''' <summary>
    ''' Keyword list built up over the chat and shared by KeyWords and NonLatinKeyWords; both add to
    ''' it and hand back this same list.
    ''' </summary>
    Private strKeywords As List(Of clsChatKeyword)

    ''' <summary>
    ''' Number of chat lines already scanned for keywords. KeyWords and NonLatinKeyWords both read
    ''' and advance it, so a call to one moves the start point for the other.
    ''' </summary>
    Private intChatLinesCount As Integer

    Private ConnectedServer As clsServer
    Private blnIsOperatorTyping As Boolean

    'Sentiment analysis variables
    Private intLastLineCountForSentiment As Integer
    ''' <summary>
    ''' Last score from SentimentScore. It holds for the line count stored alongside it and is
    ''' returned unchanged while that count stays the same.
    ''' </summary>
    Private intLastSentimentScore As Integer

    'resuse variables
    Private strChatURL As String = ""
    Private strVisitorName As String = ""

    Public HasBeenRead As Boolean


    ''' <summary>
    ''' Everything runs inside one Try, so a failure is logged through SystemError and leaves the
    ''' chat only partly set up. With a visitor, the start time, IP address, user name and site
    ''' details come from it and ChatVisitDetail is created. Without one, ChatVisitDetail stays
    ''' Nothing until ChatData receives visit detail. Both surveys are given this chat instance.
    ''' </summary>
    Sub New(ThisChattingVisitor As clsChattingVisitor, ForServer As clsServer)
        Try
            MyServer = ForServer
            ChattingVisitor = ThisChattingVisitor
            ChatLines = New List(Of clsChatLine)
            PreChatSurvey = New clsSurvey(Me, False)
            PostChatSurvey = New clsSurvey(Me, True)
            WrapUp = New clsChatWrapUp()
            Tags = New List(Of String)
            CurrentOperatorTypedText = ""
            CurrentOperatorLastKeyPress = Now
            ' The local time is only a default; when a visitor is given, its own clock replaces it
            ' just below.
            DateStarted = Now
            If ThisChattingVisitor IsNot Nothing Then
                DateStarted = ThisChattingVisitor.CurrentTime
                IPAddress = ThisChattingVisitor.IPAddress
                Username = ThisChattingVisitor.VisitorUsername
                If ThisChattingVisitor.Site IsNot Nothing Then
                    Site = ThisChattingVisitor.Site
                    SiteKey = ThisChattingVisitor.Site.SiteKey
                    Domain = ThisChattingVisitor.Site.Domain
                    ChatVisitDetail = New clsVisitDetail(SiteKey, IPAddress, Username)
                    ChatVisitDetail.Site = Site
                Else
                    ' The visit detail is still created when there is no site, using an empty site
                    ' key.
                    ChatVisitDetail = New clsVisitDetail("", IPAddress, Username)
                End If
            End If
            strKeywords = New List(Of clsChatKeyword)
        Catch ex As Exception
            SystemError("clsChat.New", "")
        End Try
    End Sub

    ''' <summary>
    ''' The setter stores only a changed value and does nothing else, so assigning the same name has
    ''' no effect.
    ''' </summary>
    Public Property VisitorName As String
        Get
            Return strVisitorName
        End Get
        Set(value As String)
            If Not value = strVisitorName Then
                strVisitorName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' New lines are stamped with this value, so line times follow the visitor's clock when there
    ''' is a visitor and the local clock otherwise.
    ''' </summary>
    Public ReadOnly Property CurrentTime As DateTime
        Get
            If ChattingVisitor IsNot Nothing Then
                Return ChattingVisitor.CurrentTime
            Else
                Return Now
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built lazily from the licence's chat address plus chat.aspx and the domain, preferring
    ''' Site.Domain over the Domain field, and cached once non-empty. For a base B and domain shop
    ''' it yields B followed by chat.aspx?domain=shop. It stays empty, and is tried again on the
    ''' next read, while MyServer is Nothing or no domain is known. The setter replaces any cached
    ''' value.
    ''' </summary>
    Public Property ChatURL As String
        Get
            If (strChatURL.Length = 0 AndAlso
               MyServer IsNot Nothing) Then
                If Site IsNot Nothing Then
                    If Site IsNot Nothing Then strChatURL = MyServer.ServerLicence.ChatURL & "chat.aspx?domain=" & Site.Domain
                ElseIf Domain.Length > 0 Then
                    strChatURL = MyServer.ServerLicence.ChatURL & "chat.aspx?domain=" & Domain
                End If
            End If
            Return strChatURL
        End Get
        Set(value As String)
            strChatURL = value
        End Set
    End Property


    ''' <summary>
    ''' Turns the chat address into a folder for the chat's domain: page names are cut out, a
    ''' trailing slash is ensured, then the domain and a slash are appended. A chat URL set to
    ''' B/chatstart.htm with Domain shop becomes B, then B/, then B/shop/. Any exception, including
    ''' MyServer being Nothing when no chat address exists, gives an empty string.
    ''' </summary>
    Public ReadOnly Property ChatDownloadURL() As String
        Get
            Try
                Dim url As String = ChatURL
                If url.Length = 0 Then url = MyServer.ServerLicence.ChatURL

                url = url.Replace("/chatstart.htm", "")
                url = url.Replace("/chat.aspx", "")
                ' Mid is 1-based here and reads the last character. On an empty address Mid gets a
                ' start of 0 and throws, which the Catch turns into an empty result.
                If Not Mid(url, url.Length, 1) = "/" Then url = url & "/"
                url = url & Domain & "/"
                Return url
            Catch
                Return ""
            End Try
        End Get
    End Property


    Public Property MyServer() As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property

    ''' <summary>
    ''' The transcript link carries SiteKey and ChatUID joined by a colon, encrypted and URL-encoded
    ''' into the k parameter. A caller-supplied base wins over the licence's web charts address;
    ''' with neither, or on any error, the result is empty. ChatHTML uses this link first and falls
    ''' back to DataURL when it is empty.
    ''' </summary>
    Public ReadOnly Property TranscriptURL(Optional UseWebChartsURL As String = "") As String
        Get
            Try
                If MyServer IsNot Nothing AndAlso UseWebChartsURL.Length = 0 Then
                    UseWebChartsURL = MyServer.ServerLicence.WebChartsURL
                End If
                If UseWebChartsURL.Length > 0 Then
                    Dim Encryptor As New clsStringEncryptor
                    Dim s As String = Encryptor.EncryptString(SiteKey & ":" & ChatUID)
                    Return UseWebChartsURL & "chatview.aspx?k=" & s.URLEncode
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The pre- and post-chat survey answers as a JavaScript array literal for a transcript page,
    ''' one [survey, name, value] entry an answer, e.g. [["pre","Name","Ann"],["post","Rating","5"]].
    ''' Internal fields are left out, as in ChatHTML. The answers carry no links, so the web charts
    ''' address the transcript passes is not needed here.
    ''' </summary>
    Public ReadOnly Property SurveysJavascriptArray(Optional UseWebChartsURL As String = "") As String
        Get
            Try
                Dim Entries As New List(Of String)
                ' Pre-chat answers come first, then post-chat ones, each in the survey's field
                ' order.
                For Each ThisSurvey In {PreChatSurvey, PostChatSurvey}
                    For Each field In ThisSurvey.Fields
                        ' IIf returns Object, hence ToString. JavaScriptStringEncode escapes
                        ' quotes, backslashes and control characters in names and values, so each
                        ' stays inside its double-quoted literal.
                        If Not field.IsInternal Then Entries.Add("[""" & IIf(ThisSurvey.IsPostChat, "post", "pre").ToString & """,""" & Web.HttpUtility.JavaScriptStringEncode(field.FieldName) & """,""" & Web.HttpUtility.JavaScriptStringEncode(field.FieldValue) & """]")
                    Next
                Next
                Return "[" & String.Join(",", Entries) & "]"
            Catch
                ' On failure the error is logged and an empty array literal is returned, so the
                ' page script still receives valid syntax.
                SystemError("clsChat.SurveysJavascriptArray", "")
                Return "[]"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same encrypted SiteKey:ChatUID token as TranscriptURL, but places it after a
    ''' #/ViewTranscript/ route on the data portal address. The result is empty when no address is
    ''' known or on error.
    ''' </summary>
    Public ReadOnly Property DataURL(Optional UseDataURL As String = "") As String
        Get
            Try
                If MyServer IsNot Nothing AndAlso UseDataURL.Length = 0 Then
                    UseDataURL = MyServer.ServerLicence.DataPortalURL
                End If
                If UseDataURL.Length > 0 Then
                    Dim Encryptor As New clsStringEncryptor
                    Dim s As String = Encryptor.EncryptString(SiteKey & ":" & ChatUID)
                    Return UseDataURL & "#/ViewTranscript/" & s.URLEncode
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Precedence is the left-message email, then the survey email, then the address found in the
    ''' visitor's chat text; the result is empty when none is set.
    ''' </summary>
    Public ReadOnly Property EmailAddress As String
        Get
            If LeftMessageEmail.Length > 0 Then
                Return LeftMessageEmail
            ElseIf LastEmailFromSurvey.Length > 0 Then
                Return LastEmailFromSurvey
            ElseIf LastEmailExtracted.Length > 0 Then
                Return LastEmailExtracted
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same precedence as EmailAddress, applied to phone numbers.
    ''' </summary>
    Public ReadOnly Property PhoneNumber As String
        Get
            If LeftMessagePhone.Length > 0 Then
                Return LeftMessagePhone
            ElseIf LastPhoneFromSurvey.Length > 0 Then
                Return LastPhoneFromSurvey
            ElseIf LastPhoneExtracted.Length > 0 Then
                Return LastPhoneExtracted
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' A chat counts as active until it is closing, closed, removed or finished by the visitor; any
    ''' one of these flags makes it inactive.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
        Get
            If (IsClosed Or IsFinishedByVisitor Or IsClosing Or IsRemoved) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only for an inactive chat whose wrap-up is enabled and not yet done.
    ''' </summary>
    Public ReadOnly Property IsWaitingForWrapUp As Boolean
        Get
            If Not IsActive AndAlso WrapUp.Enabled And WrapUp.Done = False Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing when fewer than three characters are typed or no site key is known.
    ''' Otherwise the server is asked for suggestions for that key and the typed text, with the key
    ''' taken from Site when present and from the SiteKey field when not. MyServer being Nothing
    ''' throws, which is logged and also gives Nothing, so callers must handle Nothing.
    ''' </summary>
    Public ReadOnly Property Suggestions() As List(Of String)
        Get
            Try
                If CurrentOperatorTypedText.Length < 3 Then Return Nothing
                Dim SelectedSiteKey = ""
                If Site IsNot Nothing Then
                    SelectedSiteKey = Site.SiteKey
                Else
                    SelectedSiteKey = SiteKey
                End If
                If SelectedSiteKey.Length > 0 Then
                    Return MyServer.ChatSuggestions(SelectedSiteKey, CurrentOperatorTypedText)
                Else
                    Return Nothing
                End If
            Catch
                SystemError("clsChat.Suggestions", "")
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property LanguageName As String
        Get
            Return LanguageNameFromCode(Language)
        End Get
    End Property

    ''' <summary>
    ''' Elapsed time as text, up to CurrentTime for an active chat and up to DateFinished otherwise;
    ''' a finished chat with an unset DateFinished, or any non-positive span, gives an empty string.
    ''' Under a minute it returns the seconds and the Seconds label, e.g. 45. For 125 seconds, mins
    ''' is 2 and the remainder 5, giving 2, the Mins label, then Str(5), whose leading sign space
    ''' separates it, and the Secs label. Exactly 120 seconds gives only the minutes part.
    ''' </summary>
    Public ReadOnly Property Duration() As String
        Get
            Try
                ' Comparing a DateTime with Nothing tests for DateTime.MinValue, so an unset start
                ' gives an empty string.
                If DateStarted = Nothing Then
                    Return ""
                Else
                    Dim sec As Integer
                    Dim mins As Integer
                    Dim txt As String
                    Dim Start As DateTime
                    Dim Finish As DateTime
                    Start = DateStarted
                    If IsActive Then
                        Finish = CurrentTime
                    Else
                        Finish = DateFinished
                    End If
                    If Finish > Start Then
                        ' DateDiff counts the second boundaries crossed between the two times.
                        sec = CInt(DateDiff(DateInterval.Second, Start, Finish))
                        If sec <= 0 Then
                            Return "" 'Timei out is zero
                        ElseIf sec < 60 Then
                            '<1 min, show as secs
                            Return sec.ToString & " " & TextStrings.Seconds
                        Else
                            mins = sec \ 60
                            txt = mins.ToString & " " & TextStrings.Mins
                            If sec - (mins * 60) > 0 Then
                                txt = txt & Str(sec - (mins * 60)) & " " & TextStrings.Secs
                            End If
                            Return txt.Trim
                        End If
                    Else
                        Return ""
                    End If
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only a real change is stored, and only then, once chatting has started and a server is set,
    ''' is the new state sent to the server. Assigning the same value again sends nothing. AddLine
    ''' sets this False for each operator line, which sends a stop notice only when it was True.
    ''' </summary>
    Public Property IsOperatorTyping As Boolean
        Get
            Return blnIsOperatorTyping
        End Get
        Set(value As Boolean)
            If Not value = blnIsOperatorTyping Then
                blnIsOperatorTyping = value
                If HasStartedChatting AndAlso MyServer IsNot Nothing Then
                    MyServer.SendTypingStatus(Me)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Searches the department and skills text, every chat line including whispers and server
    ''' messages, and the pre-chat survey. Chat lines are matched ignoring case; the department text
    ''' is lowered but SearchText is used as given. The post-chat survey is not searched. Errors are
    ''' logged and count as no match.
    ''' </summary>
    Public ReadOnly Property Contains(SearchText As String) As Boolean
        Get
            Try
                If ChattingVisitor IsNot Nothing AndAlso ChattingVisitor.DepartmentAndSkills.ToLower.ToLower.Contains(SearchText) Then Return True
                For Each cl As clsChatLine In ChatLines
                    If cl.Text.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                Next
                If PreChatSurvey.Contains(SearchText) Then Return True
                Return False
            Catch
                SystemError("clsChat.Contains", "")
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property NonLatinKeyWords(Responses As clsCannedResponses) As List(Of clsChatKeyword)
        Get
            If intChatLinesCount <= ChatLines.Count And ChatLines.Count > 0 Then
                For Each cr As clsCannedResponse In Responses.Responses
                    ' Responses without keywords are skipped. The split pieces are not trimmed, so
                    ' a space after a comma stays part of the keyword.
                    If Not cr.Keywords.Equals("") Then
                        Dim KeywordSearch() As String = cr.Keywords.Split(","c)
                        For Each kw As String In KeywordSearch
                            If Me.ChatText(intChatLinesCount, True).Contains(kw) Then
                                Dim NewKeyWord As New clsChatKeyword
                                NewKeyWord.Word = kw
                                NewKeyWord.HasCannedResponse = True
                                NewKeyWord.Count = 1

                                ' Duplicates are matched on the exact Word, so an existing
                                ' tokenised keyword with the same text blocks the canned-response
                                ' entry.
                                If (strKeywords.Where(Function(t) t.Word = NewKeyWord.Word).Count()) = 0 Then
                                    strKeywords.Add(NewKeyWord)
                                End If

                            End If
                        Next
                    End If
                Next

                intChatLinesCount = ChatLines.Count
            End If
            Return strKeywords
        End Get
    End Property


    Public ReadOnly Property KeyWords() As List(Of clsChatKeyword)
        Get
            Try
                ' Visitor text after the stored line is tokenised into the existing list, and
                ' the stored count then moves to the current line count. Returns Nothing if
                ' tokenising throws.
                If intChatLinesCount < ChatLines.Count And ChatLines.Count > 0 Then
                    strKeywords = Tokenizer.Tokenise(strKeywords, ChatText(intChatLinesCount + 1, True), VisitorName, "", False)
                    intChatLinesCount = ChatLines.Count

                End If
                Return strKeywords
            Catch
                SystemError("clsChat.Keywords", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scores only chats whose language is English and not translated; other chats, and empty ones,
    ''' give 0. The analysed text is every visitor line plus operator lines from the second operator
    ''' line on, leaving out link, cache-saved, server, transfer, finish and whispered lines. For
    ''' operator, visitor, operator, the first line is skipped and the other two are sent. The
    ''' result is cached against the line count.
    ''' </summary>
    Public ReadOnly Property SentimentScore As Integer
        Get
            Try
                If Not LanguageIsEnglish(Language) Or Translation Then Return 0
                If ChatLines.Count = 0 Then Return 0
                Dim NumLines As Integer
                Dim Counter As Integer
                Dim Line As clsChatLine
                Dim Content As String
                Dim OperatorCount As Integer

                NumLines = ChatLines.Count

                ' The cache key is only the line count. AddLine merges into the last line without
                ' changing that count, so merged text is not scored until another line is stored.
                If NumLines = intLastLineCountForSentiment Then Return intLastSentimentScore

                Dim sb As New StringBuilder
                'Fetch text from line of conversation
                For Counter = 0 To ChatLines.Count - 1
                    Line = ChatLines(Counter)
                    If Line.IsOperator = True Then OperatorCount += 1
                    'Only pass to client conversation visitor messages
                    If (OperatorCount > 1 Or Not Line.IsOperator) AndAlso (Not Line.IsLink And Not Line.IsCacheSaved And Not Line.IsServerMessage And Not Line.IsTransferLine And Not Line.IsFinish And Not Line.Whispered) Then
                        sb.AppendLine(Line.LocalLanguageText)
                    End If

                Next
                Content = sb.ToString
                If Content.Length > 0 Then
                    intLastSentimentScore = Sentiment.Analyse(Content)
                Else
                    ' When no text qualifies the score is 0, and that 0 is cached like any other
                    ' result.
                    intLastSentimentScore = 0
                End If

                intLastLineCountForSentiment = NumLines

                Return intLastSentimentScore

            Catch
                ' On error 0 is returned, but the cached score and count keep their previous
                ' values.
                SystemError("clsChat.SentimentVisitorScore", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached score without recomputing, so it lags until SentimentScore is read again.
    ''' </summary>
    Public ReadOnly Property SentimentScoreLast As Integer
        Get
            Return intLastSentimentScore
        End Get
    End Property

    Public ReadOnly Property ChatText(Optional FromLine As Integer = 0, Optional JustVisitor As Boolean = False) As String
        Get
            Dim sb As New StringBuilder
            Dim Line As clsChatLine
            Dim LineCount As Integer
            Dim Counter As Integer

            For Counter = 0 To ChatLines.Count - 1
                Line = ChatLines(Counter)
                LineCount += 1
                If (FromLine = 0 Or LineCount >= FromLine) AndAlso (Not Line.IsServerMessage And Not Line.Whispered) AndAlso (Not JustVisitor Or Not Line.IsOperator) Then
                    sb.AppendLine(Line.LocalLanguageText)
                End If
            Next

            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' FromLine is a 0-based index here, unlike in ChatText. The result is True when the next line
    ''' comes from the same side, has the same whisper state and operator name, and is at most one
    ''' minute boundary later. Times 10:00:05 and 10:01:55 cross one boundary and count; 10:00:50
    ''' and 10:02:00 cross two and do not. The last index gives False, and a negative index gives
    ''' False through the logged exception.
    ''' </summary>
    Public ReadOnly Property HasContinuation(FromLine As Integer) As Boolean
        Get
            Try

                If FromLine >= ChatLines.Count - 1 Then Return False

                Dim Answer, NextLine As clsChatLine

                Answer = ChatLines(FromLine)
                NextLine = ChatLines(FromLine + 1)

                If Answer Is Nothing Or NextLine Is Nothing Then Return False

                If Answer.IsOperator = NextLine.IsOperator AndAlso Answer.Whispered = NextLine.Whispered AndAlso Answer.OperatorName = NextLine.OperatorName AndAlso DateDiff(DateInterval.Minute, Answer.Dated, NextLine.Dated) <= 1 Then Return True
                Return False

            Catch
                SystemError("clsChat.IsContinuation", "")
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property KeywordsHTML As String
        Get
            Try

                Dim sb As New StringBuilder
                Dim kw As clsChatKeyword
                Dim Div As String

                'Opening
                sb.AppendLine("<!DOCTYPE html>")
                sb.AppendLine("<html>")
                sb.AppendLine("<head>")
                sb.AppendLine(" <title>WhosOn Chat</title>")
                sb.AppendLine(" <style>")
                sb.AppendLine("   html {border:0;}")
                sb.AppendLine("   body {border:0;margin:0;color: #303030;font-family:" & ChatFont & ";font-size:80%;background-color:White;}")
                sb.AppendLine("   .container {padding-left:3px;padding-right:3px;}")
                sb.AppendLine("   .kw {padding:3px;background:Gray;border-radius:6px;float:left;margin-left:2px;margin-top:2px;}")
                sb.AppendLine("   .kw a {text-decoration:none;color:White;}")
                sb.AppendLine("   .line {padding-left:10px;padding-bottom:8px;}")
                sb.AppendLine(" </style>")
                sb.AppendLine("</head>")
                sb.AppendLine("<body>")
                sb.AppendLine("<div class='container'>")

                'Cannned response words then non with a link
                For Each kw In KeyWords
                    If kw.HasCannedResponse Then
                        Div = "<div class='kw'><a href='kw://" & System.Net.WebUtility.HtmlEncode(kw.Word) & "'>" & System.Net.WebUtility.HtmlEncode(kw.Word) & "</a></div>"
                        sb.AppendLine(Div)
                    End If
                Next
                For Each kw In KeyWords
                    If Not kw.HasCannedResponse Then
                        Div = "<div class='kw'>" & System.Net.WebUtility.HtmlEncode(kw.Word) & "</div>"
                        sb.AppendLine(Div)
                    End If
                Next

                'End
                sb.AppendLine("</div></body>")

                Return sb.ToString

            Catch
                SystemError("clsChat.KeywordsHTML", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Plain-text transcript in the chat's language. It holds header facts about the site and
    ''' visitor, each survey's non-internal answers after a blank line, the notes (skipped when
    ''' equal to the left-message text, which ChatData already stores as a chat line), a blank line,
    ''' every non-whispered chat line and finally any wrap-up value. Header items that are empty on
    ''' the visitor are omitted; with no visitor only the site and name appear.
    ''' </summary>
    Public ReadOnly Property ToText As String
        Get
            Try
                Dim sb As New StringBuilder
                Dim tx As clsChatHeaderTextStrings
                Dim sc As String
                Dim NameLength As Integer

                tx = New clsChatHeaderTextStrings(Language)
                sc = ": "

                If Site IsNot Nothing Then sb.AppendLine(tx.Site & sc & Site.SiteName)
                sb.AppendLine(tx.Name & sc & VisitorName)
                If ChattingVisitor IsNot Nothing Then
                    If ChattingVisitor.ContactEmail.Length > 0 Then sb.AppendLine(tx.EmailAddress & sc & ChattingVisitor.ContactEmail)
                    If ChattingVisitor.ContactTelephone.Length > 0 Then sb.AppendLine(tx.PhoneNumber & sc & ChattingVisitor.ContactTelephone)
                    If ChattingVisitor.Location.Length > 0 Then sb.AppendLine(tx.Location & sc & ChattingVisitor.Location)
                    If ChattingVisitor.TalkingToName.Length > 0 Then sb.AppendLine(tx.ChattedTo & sc & ChattingVisitor.TalkingToName)
                    If ChattingVisitor.DepartmentAndSkills.Length > 0 Then sb.AppendLine(tx.Skill & sc & ChattingVisitor.DepartmentAndSkills)
                    If Not ChattingVisitor.StartDate = Nothing Then sb.AppendLine(tx.Started & sc & ChattingVisitor.StartDate.ToLongDateString & " " & ChattingVisitor.StartDate.ToLongTimeString)

                End If

                'Pre chat surveys
                If PreChatSurvey.Count > 0 Then
                    sb.AppendLine("")
                    For Each fld As clsSurveyResult In PreChatSurvey.Fields
                        If Not fld.IsInternal Then sb.AppendLine(fld.FieldName & sc & fld.FieldValue)

                    Next
                End If

                'Post chat surveys
                If PostChatSurvey.Count > 0 Then
                    sb.AppendLine("")
                    For Each fld As clsSurveyResult In PostChatSurvey.Fields
                        If Not fld.IsInternal Then sb.AppendLine(fld.FieldName & sc & fld.FieldValue)
                    Next
                End If

                'Chat notes
                If Notes.Length > 0 And Notes <> LeftMessageText Then sb.AppendLine(Notes)

                sb.AppendLine("")

                ' Passed to LineAsText as the name width: the longer of the visitor name and the
                ' operator talked to, e.g. Ann (3) and Robert (6) gives 6.
                NameLength = VisitorName.Length
                If ChattingVisitor IsNot Nothing Then
                    If ChattingVisitor.TalkingToName.Length > NameLength Then NameLength = ChattingVisitor.TalkingToName.Length
                End If

                For Each cl As clsChatLine In ChatLines
                    If Not cl.Whispered Then sb.AppendLine(cl.LineAsText(tx, NameLength))
                Next

                'Wrap up
                If Not String.IsNullOrEmpty(WrapUp.Value) Then
                    sb.AppendLine("Wraup: " & WrapUp.Value)
                End If

                Return sb.ToString()

            Catch
                SystemError("clsChat.ToText", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fills an HTML transcript template: a custom template wins, then the site's transcript
    ''' template, then the default. Sample content between start and end markers is collapsed to
    ''' single placeholders and % tokens are replaced. The survey, notes and chat blocks, logo,
    ''' links, title and a ChatUID comment are then written in. ForWebView forces div layout and
    ''' leaves out the wrap-up and links. Highlighting runs last, on the finished page. Errors give
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property ChatHTML(Optional UseDivs As Boolean = False, Optional UseWebChartsURL As String = "", Optional CustomHTMLTemplate As String = "", Optional ForWebView As Boolean = False, Optional HighlightWords As String = "") As String
        Get
            Try

                Dim sb As New StringBuilder
                Dim html As String
                Dim count1 As Integer
                Dim count2 As Integer
                Dim chatline As clsChatLine
                Dim field As clsSurveyResult
                Dim s As clsChatHeaderTextStrings
                Dim logo As String
                Dim NotesHTML As String

                If ForWebView Then UseDivs = True

                ' WebChartsURL, a name from outside this class, is used when no address is passed.
                ' A trailing slash is added so page names can be appended directly.
                If UseWebChartsURL.Length = 0 Then UseWebChartsURL = WebChartsURL
                If UseWebChartsURL.Length > 0 Then
                    If Not Mid(UseWebChartsURL, UseWebChartsURL.Length, 1) = "/" Then UseWebChartsURL = UseWebChartsURL & "/"
                End If

                If Site IsNot Nothing Then
                    If CustomHTMLTemplate.Length = 0 Then
                        If Site.ChatTranscriptTemplate.Length > 0 Then
                            html = Site.ChatTranscriptTemplate
                        Else
                            html = ChatHTMLTemplate()
                        End If
                    Else
                        html = CustomHTMLTemplate
                    End If
                Else
                    html = ChatHTMLTemplate()
                End If

                ' IndexOf is 0-based and Mid is 1-based, so Mid(html, 1, count1) keeps everything
                ' before the start marker. count2 + 21 is the first character after the
                ' 20-character end marker. A start marker at index 0 is not collapsed because of
                ' the > 0 test.
                count1 = html.IndexOf("<!-- start surveys -->", StringComparison.OrdinalIgnoreCase)
                count2 = html.IndexOf("<!-- end surveys -->", StringComparison.OrdinalIgnoreCase)
                If count1 > 0 And count2 > count1 Then html = Mid(html, 1, count1) & "<!-- surveys -->" & Mid(html, count2 + 21)

                count1 = html.IndexOf("<!-- start chat -->", StringComparison.OrdinalIgnoreCase)
                count2 = html.IndexOf("<!-- end chat -->", StringComparison.OrdinalIgnoreCase)
                ' Same scheme: the end chat marker is 17 characters, hence count2 + 18.
                If count1 > 0 And count2 > count1 Then html = Mid(html, 1, count1) & "<!-- chat -->" & Mid(html, count2 + 18)

                count1 = html.IndexOf("<!-- start notes -->", StringComparison.OrdinalIgnoreCase)
                count2 = html.IndexOf("<!-- end notes -->", StringComparison.OrdinalIgnoreCase)
                ' The end notes marker is 18 characters, hence count2 + 19.
                If count1 > 0 And count2 > count1 Then html = Mid(html, 1, count1) & "<!-- notes -->" & Mid(html, count2 + 19)

                'tidy up
                html = html.Replace("<!-- start surveys -->", "<!-- surveys -->")
                ' Any start marker left uncollapsed, such as one at index 0 or one without an end
                ' marker, becomes the plain placeholder so the later replacements still find it.
                html = html.Replace("<!-- start chat -->", "<!-- chat -->")
                html = html.Replace("<!-- start notes -->", "<!-- notes -->")
                ' Placeholders are replaced only when a % is present, and in the template alone,
                ' before the chat's own text goes in, so a visitor's % tokens stay as typed.
                If html.IndexOf("%") <> -1 Then html = ChatTextReplacements(html)

                'logo
                If UseWebChartsURL.Length > 0 Then
                    ' The logo is filled in only when a web charts address is known, and is empty
                    ' when there is no site. Otherwise the logo placeholder stays in the page as
                    ' an HTML comment.
                    logo = ""
                    If Site IsNot Nothing Then
                        logo = " <a href='" & Site.URL & "' target='_blank'>" & vbCrLf &
                    "   <img src='" & UseWebChartsURL & "siteimage.aspx?sitekey=" & Site.SiteKey & "&imagetype=5' alt='" & Site.SiteName & "'>" & vbCrLf &
                    " </a>"
                    End If
                    html = html.Replace("<!-- logo -->", logo)
                End If

                'Pre Chat Surveys
                sb.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & vbCrLf)
                ' This first block holds the site and visitor facts. Header labels use the chat
                ' language when there is a visitor and English otherwise, and s is set on both
                ' paths because later blocks use it. The site row receives ready-made link markup
                ' with the site name encoded.
                If ChattingVisitor IsNot Nothing Then
                    s = New clsChatHeaderTextStrings(Language)
                    If Site IsNot Nothing Then
                        sb.Append(ChatHTMLSurveyTableRow(s.Site, "<a href='" & Site.URL & "' target='blank'>" & Site.SiteName.HTMLEncode & "</a>", UseDivs, True))
                    End If
                Else
                    s = New clsChatHeaderTextStrings("en")
                End If
                sb.Append(ChatHTMLSurveyTableRow(s.Name, VisitorName, UseDivs, False))
                If ChattingVisitor IsNot Nothing Then
                    If ChattingVisitor.ContactEmail.Length > 0 Then sb.Append(ChatHTMLSurveyTableRow(s.EmailAddress, ChattingVisitor.ContactEmail, UseDivs, False))
                    If ChattingVisitor.ContactTelephone.Length > 0 Then sb.Append(ChatHTMLSurveyTableRow(s.PhoneNumber, ChattingVisitor.ContactTelephone, UseDivs, False))
                    If ChattingVisitor.Location.Length > 0 Then sb.Append(ChatHTMLSurveyTableRow(s.Location, ChattingVisitor.Location, UseDivs, False))
                    If ChattingVisitor.TalkingToName.Length > 0 Then sb.Append(ChatHTMLSurveyTableRow(s.ChattedTo, ChattingVisitor.TalkingToName, UseDivs, False))
                    If ChattingVisitor.DepartmentAndSkills.Length > 0 Then sb.Append(ChatHTMLSurveyTableRow(s.Skill, ChattingVisitor.DepartmentAndSkills, UseDivs, False))
                    If Not ChattingVisitor.StartDate = Nothing Then sb.Append(ChatHTMLSurveyTableRow(s.Started, ChattingVisitor.StartDate.ToLongDateString & " " & ChattingVisitor.StartDate.ToLongTimeString, UseDivs, False))
                End If
                sb.Append("</" & IIf(UseDivs, "div", "table").ToString & ">" & vbCrLf)
                ' Each survey's non-internal answers go into their own container block; an empty
                ' survey adds no block.
                If PreChatSurvey.Count > 0 Then
                    sb.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & vbCrLf)
                    For Each field In PreChatSurvey.Fields
                        If Not field.IsInternal Then sb.Append(field.LineAsHTML(UseDivs))
                    Next
                    sb.Append(IIf(UseDivs, "</div>", "</table>").ToString & vbCrLf)
                End If

                'Post chat surveys
                If PostChatSurvey.Count > 0 Then
                    sb.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " class='container'>" & vbCrLf)
                    For Each field In PostChatSurvey.Fields
                        If Not field.IsInternal Then sb.Append(field.LineAsHTML(UseDivs))
                    Next
                    sb.Append(IIf(UseDivs, "</div>", "</table>").ToString & vbCrLf)
                End If

                ' All three blocks go into the surveys placeholder together.
                html = html.Replace("<!-- surveys -->", sb.ToString)

                'Chat notes
                If Notes.Length > 0 And Notes <> LeftMessageText Then
                    ' Notes are HTML-encoded and their CRLFs turned into <br/>. Without notes, or
                    ' when they equal the left-message text, the placeholder is removed instead.
                    sb.Clear()
                    NotesHTML = Notes.HTMLEncode
                    NotesHTML = NotesHTML.Replace(vbCrLf, "<br/>")
                    If UseDivs Then
                        sb.Append("<div class='container notescontainer'>" & vbCrLf)
                        sb.Append(" <div class='notes'>" & NotesHTML & "</div>" & vbCrLf)
                        sb.Append("</div>" & vbCrLf)
                    Else
                        sb.Append("<table style='width:100%;' class='container notescontainer'>" & vbCrLf)
                        sb.Append(" <tr><td class='notes'>" & NotesHTML & "</td></tr>" & vbCrLf)
                        sb.Append("</table>" & vbCrLf)
                    End If
                    html = html.Replace("<!-- notes -->", sb.ToString)
                Else
                    html = html.Replace("<!-- notes -->", "")
                End If

                'Conversation
                sb.Clear()

                ' The table layout gets a spacer paragraph before the conversation; the div layout
                ' does not.
                If Not UseDivs Then sb.Append("<p>&nbsp;</p>" & vbCrLf)
                sb.Append("<" & IIf(UseDivs, "div", "table style='width:100%;'").ToString & " id='chatbox' class='container'>" & vbCrLf)
                For Each chatline In ChatLines
                    'Only shows none whipser lines in chat room user view
                    If Not chatline.Whispered Then
                        ' Each line is rendered against the chat's start time and the header
                        ' strings chosen above.
                        sb.Append(chatline.LineAsHTML(DateStarted, s, UseDivs)) 'These are the lines
                    End If

                Next
                sb.Append(IIf(UseDivs, "</div>", "</table>").ToString & vbCrLf)

                'Wrapup
                If Not ForWebView Then sb.Append(WrapUpHTML(s))

                ' The chat placeholder receives the conversation plus, outside the web view, the
                ' wrap-up block, which is empty unless wrap-up is enabled and done.
                html = html.Replace("<!-- chat -->", sb.ToString)

                'URL's and logo
                Dim TranscriptURL As String = Me.TranscriptURL(UseWebChartsURL)
                If TranscriptURL.Length = 0 Then TranscriptURL = Me.DataURL()

                ' Links need a site and no web view; otherwise both placeholders are removed. When
                ' there is a site but an empty address, that placeholder stays as an HTML comment.
                If Not ForWebView And Not Site Is Nothing Then
                    If ChatURL.Length > 0 Then html = html.Replace("<!-- chatlink -->", " <a class='buttoncontainer' href='" & ChatURL & "' target='_blank'>" & s.ContinueTheConversation & "</a>")
                    If TranscriptURL.Length > 0 Then html = html.Replace("<!-- transcriptlink -->", " <a class='buttoncontainer' href='" & TranscriptURL & "' target='_blank'>" & s.ViewInBrowser.HTMLEncode & "</a>")
                Else
                    html = html.Replace("<!-- chatlink -->", "")
                    html = html.Replace("<!-- transcriptlink -->", "")
                End If

                'Title
                html = html.Replace("<title>WhosOn Chat</title>", "<title>" & ChatTitle(s).HTMLEncode & "</title>")

                ' The title is swapped only when the template contains that exact default title
                ' element. Replace acts on every closing body tag, so each one gets the ChatUID
                ' comment before it.
                html = html.Replace("</body>", "<!-- uid " & ChatUID & " -->" & vbCrLf & "</body>")

                If HighlightWords.Length > 0 Then html = HTMLReplaceHighlighted(html, HighlightWords)

                Return html

            Catch
                SystemError("clsChat.ChatHTML", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the page title from the chat-with text and the visitor name, plus the operator talked
    ''' to and the site name when known, joined with the translated "and" and site labels. Errors
    ''' give an empty string.
    ''' </summary>
    Private Function ChatTitle(TextStrings As clsChatHeaderTextStrings) As String
        Try
            If ChattingVisitor IsNot Nothing AndAlso
                ChattingVisitor.TalkingToName.Length > 0 Then
                If Site IsNot Nothing Then
                    Return TextStrings.ChatWith & " " & VisitorName & " " & TextStrings.AndString & " " & ChattingVisitor.TalkingToName & " " & TextStrings.Site & " " & Site.SiteName
                Else
                    Return TextStrings.ChatWith & " " & VisitorName & " " & TextStrings.AndString & " " & ChattingVisitor.TalkingToName
                End If
            Else
                If Site IsNot Nothing Then
                    Return TextStrings.ChatWith & " " & VisitorName & " " & TextStrings.AndString & " " & Site.SiteName
                Else
                    Return TextStrings.ChatWith & " " & VisitorName
                End If
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Empty unless wrap-up is both enabled and done; otherwise the message and the chosen value
    ''' are HTML-encoded into a fixed block.
    ''' </summary>
    Public ReadOnly Property WrapUpHTML(TextStrings As clsChatHeaderTextStrings) As String
        Get
            Try

                If WrapUp.Enabled = False Then Return ""
                If WrapUp.Done = False Then Return ""

                Dim sb As New StringBuilder

                sb.Append("<div id='wrapup' class='wrapupcontainer'>" & vbCrLf)
                sb.Append(" <div class='wrapupmessage'>" & WrapUp.Message.HTMLEncode & "</div>" & vbCrLf)
                sb.Append(" <div class='surveyheader'>" & TextStrings.WrapUp & ":</div>" & vbCrLf)
                sb.Append(" <div class='surveyvalue'>" & WrapUp.Value.HTMLEncode & "</div>" & vbCrLf)
                sb.Append("</div>" & vbCrLf)

                Return sb.ToString

            Catch
                SystemError("clsChat.WrapUpHTML", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds a server message as an operator-side line named after the site, or "Server" when there
    ''' is no site. It is appended directly, never merged, and leaves the waiting and typing flags
    ''' unchanged.
    ''' </summary>
    Public Sub AddLineServerMessage(Text As String)
        Try
            Dim cl As New clsChatLine(CurrentTime)

            cl.IsServerMessage = True
            cl.IsOperator = True
            If Site IsNot Nothing Then
                cl.OperatorName = Site.SiteName
            Else
                cl.OperatorName = "Server"
            End If
            cl.Text = Text
            ChatLines.Add(cl)

        Catch
            SystemError("clsChat.AddLineServerMessage", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stores a visitor or operator message. Translated text is reshaped first, then the line is
    ''' stamped with CurrentTime and the waiting flag, typing flags and contact details are updated.
    ''' Finally the text is either merged into the previous line or appended as a new one. An error
    ''' is logged, and a message that had not yet been stored is dropped.
    ''' </summary>
    Public Sub AddLine(Text As String, IsOperator As Boolean)
        Try
            Dim LastLine As clsChatLine 'Vis only
            Dim line As clsChatLine

            LastLine = Nothing
            If ChatLines.Count > 0 Then LastLine = ChatLines(ChatLines.Count - 1)

            If Translation Then

                'Just add the translation at the end
                Dim p As Integer = InStrRev(Text, "(")
                'No break for translation if nothing before brackets
                If p > 0 AndAlso Mid(Text, Text.Length, 1) = ")" Then
                    'Have to get the LastIndexOf within the main string not the last bracked item
                    Dim tr As String = Mid(Text, p + 1)
                    ' A trailing bracketed part becomes the visible text and the rest goes inside
                    ' translated tags. For "Hola (Hello)", the last ( is at position 6, tr becomes
                    ' "Hello" and the prefix "Hola ", giving "Hello<translated>Hola</translated>".
                    tr = Mid(tr, 1, tr.Length - 1)
                    Text = Mid(Text, 1, p - 1)
                    Text = tr.Trim & "<translated>" & Text.Trim & "</translated>"
                End If

            End If

            line = New clsChatLine(CurrentTime)
            line.IsOperator = IsOperator
            line.Text = Text
            ' Finish lines are recognised only by these two exact texts, ignoring case.
            If Text.ToLower = "visitor has left the conversation." Or Text.ToLower = "chat has been aquired by admin or supervisor." Then
                line.IsFinish = True
            End If
            ' Operator lines take the current operator's trimmed name and clear the waiting and
            ' typing flags; clearing typing may send a typing notice. Visitor lines take the
            ' visitor name, set waiting, clear visitor typing and drop the preview text.
            If line.IsOperator Then
                line.OperatorName = CurrentOperator.Trim
                IsWaitingForResponse = False
                IsOperatorTyping = False
            Else
                line.VisitorName = VisitorName
                IsWaitingForResponse = True
                IsVisitorTyping = False
                PreviewMessage = ""

                ' Only the first email found in the visitor's lines is kept.
                If line.Email.Length > 0 AndAlso LastEmailExtracted.Length = 0 Then LastEmailExtracted = line.Email
                If LastPhoneExtracted.Length = 0 Then
                    ' A phone number is kept only when the whole message is the number, since any
                    ' other result from the extraction is discarded. Once a number is kept, later
                    ' messages are not checked.
                    LastPhoneExtracted = ExtractFirstPhoneNumber(Text)
                    If Not LastPhoneExtracted = Text Then LastPhoneExtracted = ""
                End If
                If ChattingVisitor IsNot Nothing Then
                    ' When the visitor types the code sent for the email check, ValidateEmail runs
                    ' before this message is stored, so its confirmation line comes ahead of the
                    ' message.
                    If ChattingVisitor.TwoFactorCodeSent.Length > 0 AndAlso Text.Contains(ChattingVisitor.TwoFactorCodeSent) Then
                        'Say email address is validated
                        ValidateEmail(ChattingVisitor.TwoFactorCodeSent, ChattingVisitor.TwoFactorCodeForEmail)
                    End If
                End If
            End If
            If IsOperator Then
                CurrentOperatorTypedText = ""
            End If

            '******************Important*********************************************************************************
            'Merge IMPORTANT: if changing what if shown on seperate line also must update BASIC function ExcludeFromMerge
            'globally in globals.mod    
            If Not blnDisableChatLineMerge AndAlso
                LastLine IsNot Nothing AndAlso
                Not line.IsFinish AndAlso
                line.Translated.Length = 0 AndAlso
                Not line.IsLink AndAlso
                Not line.IsServerMessage AndAlso Not line.IsMarkDown AndAlso
                LastLine.IsOperator = line.IsOperator AndAlso
                LastLine.OperatorName = line.OperatorName AndAlso
                Not LastLine.IsLink AndAlso
                LastLine.Translated.Length = 0 AndAlso Not LastLine.IsMarkDown AndAlso
                DateDiff(DateInterval.Second, LastLine.Dated, line.Dated) <= 15 Then

                ' Merging needs the same side and operator name, a gap of 15 seconds or less from
                ' the last line, and neither line a link, markdown or translated; the new line
                ' must also not be a finish line. The last line's time moves forward, so a run
                ' keeps merging while each gap stays within 15 seconds. Messages at 10:00:00,
                ' 10:00:10 and 10:00:24 form one line, while one at 10:00:45 starts a new line.
                ' The line count does not change.
                LastLine.Dated = line.Dated
                LastLine.Append(Text)

                'Force showing as having been updated, with new text or user know it is a new line
                LastLine.IsUpdated = True

                'Set last visitor again Feb 2017
                If line.IsOperator = False And line.IsServerMessage = False Then
                    LastVisitorLine = LastLine
                End If

                Exit Sub

            End If


            'Add the new line
            ChatLines.Add(line)

            ' LastVisitorLine follows each new visitor line.
            If line.IsOperator = False And line.IsServerMessage = False Then
                LastVisitorLine = line
            End If


        Catch
            SystemError("clsChat.AddLine", "")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the stored code and email first, so each code acts only once. Every line holding
    ''' emails that contains the address and carries the matching code is marked validated and
    ''' updated. A server line "&lt;address&gt; is valid" is then appended, stamped with the site's
    ''' clock and named after the site. ChattingVisitor.Site must be set; if it is not, the
    ''' exception is logged after the lines have been marked.
    ''' </summary>
    Private Sub ValidateEmail(ValidateCode As String, EmailAddress As String)
        Try
            Dim line As clsChatLine
            ChattingVisitor.TwoFactorCodeSent = ""
            ChattingVisitor.TwoFactorCodeForEmail = ""
            'Update the line by the two factor code
            For Each line In ChatLines
                If line.HasEmails AndAlso line.Text.Contains(EmailAddress) Then
                    'Does the line have the validate code
                    If line.TwoFactorCode = ValidateCode Then
                        line.IsEmailValidated = True
                        line.IsUpdated = True
                    End If
                End If
            Next
            line = New clsChatLine(ChattingVisitor.Site.SiteCurrentTime)
            line.IsServerMessage = True
            line.IsOperator = True
            line.OperatorName = ChattingVisitor.SiteName
            line.Text = EmailAddress & " is valid"
            ChatLines.Add(line)

        Catch
            SystemError("clsChat.ValidateEmail", "")
        End Try
    End Sub

    ''' <summary>
    ''' A visitor file link is always its own line and is never merged. It sets the waiting flag
    ''' with a local WaitingSince time and becomes the last visitor line.
    ''' </summary>
    Public Sub AddLineLinkFromVisitor(FileName As String, URL As String)
        Try
            Dim line As New clsChatLine(CurrentTime)
            line.Text = FileName
            line.FileURL = URL
            line.IsOperator = False
            line.IsLink = True
            line.VisitorName = VisitorName
            IsWaitingForResponse = True
            WaitingSince = Date.Now
            IsVisitorTyping = False
            ChatLines.Add(line)
            LastVisitorLine = line
        Catch
            SystemError("clsChat.AddLineLinkFromVisitor", "")
        End Try
    End Sub

    ''' <summary>
    ''' Whispered lines are left out of ChatText, ToText and ChatHTML, but they are still stored and
    ''' written by ChatData. This method leaves the typing flags unchanged.
    ''' </summary>
    Public Sub AddLineWhisperFromMe(Text As String, MyName As String)
        Try
            Dim line As New clsChatLine(CurrentTime)
            line.Text = Text
            line.IsOperator = True
            line.Whispered = True
            line.OperatorName = MyName
            ChatLines.Add(line)
        Catch
            SystemError("clsChat.AddLineWhisperFromMe", "")
        End Try
    End Sub

    ''' <summary>
    ''' Works like a whisper from me, but also clears both typing flags; clearing operator typing
    ''' can send a typing notice to the server.
    ''' </summary>
    Public Sub AddLineWhisperFromOperator(Text As String, OperatorName As String)
        Try
            Dim line As New clsChatLine(CurrentTime)
            line.Text = Text
            line.IsOperator = True
            line.Whispered = True
            line.OperatorName = OperatorName
            IsVisitorTyping = False
            IsOperatorTyping = False
            ChatLines.Add(line)
        Catch
            SystemError("clsChat.AddLineWhisperFromOperator", "")
        End Try
    End Sub

    ''' <summary>
    ''' Comma-separated list that ThisOperator and ThisOperatorIndex use to translate between names
    ''' and 1-based positions.
    ''' </summary>
    Public Property OperatorNames() As String
        Get
            Return strOperatorNames
        End Get
        Set(ByVal value As String)
            strOperatorNames = value
        End Set
    End Property

    ''' <summary>
    ''' The getter writes five sections joined by the escape character: header, lines, pre-chat
    ''' survey, post-chat survey and wrap-up. The header starts with an empty field, where the
    ''' setter expects site key, IP and user name joined by colons. Visitor name, operator names,
    ''' start time as yyyy-MM-dd HH:mm:ss, left-message email and left-message text follow. Lines,
    ''' survey fields and the wrap-up record each end with a carriage return.
    ''' </summary>
    Public Property ChatData() As String
        Get
            Dim s As String = vbTab & VisitorName & vbTab & OperatorNames & vbTab & DateStarted.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & LeftMessageEmail & vbTab & LeftMessageText
            Dim sb As New StringBuilder
            Dim cl As clsChatLine
            Dim sbPre As StringBuilder
            Dim sbPost As StringBuilder
            Dim f As clsSurveyResult
            Dim WrapUpLine As String

            'Lines
            For Each cl In ChatLines
                ' Each line is "HH:mm:ss<tab>speaker<tab>text" ended by vbCr. Speaker 0 is the
                ' visitor, 99 a server message, and other operator lines carry their 1-based
                ' position in OperatorNames.
                sb.Append(cl.Dated.ToString("HH:mm:ss") & vbTab & IIf(cl.IsServerMessage, "99", IIf(cl.IsOperator, ThisOperatorIndex(cl.OperatorName).ToString, "0")).ToString & vbTab & cl.Text & vbCr)
            Next

            'Pre chat survey
            sbPre = New StringBuilder
            For Each f In PreChatSurvey.Fields
                ' CRLF and lone CR in values become %CRLF%, because CR ends a record; the setter
                ' turns %CRLF% back into CRLF.
                sbPre.Append(f.FieldName & vbTab & Replace(Replace(f.FieldValue, vbCrLf, "%CRLF%"), vbCr, "%CRLF%") & vbCr)
            Next

            'Post chat survey
            sbPost = New StringBuilder
            For Each f In PostChatSurvey.Fields
                sbPost.Append(f.FieldName & vbTab & Replace(Replace(f.FieldValue, vbCrLf, "%CRLF%"), vbCr, "%CRLF%") & vbCr)
            Next

            'WrapUp
            WrapUpLine = WrapUp.Message & vbTab & WrapUp.Value & vbCr

            Return s & vbEsc & sb.ToString & vbEsc & sbPre.ToString & vbEsc & sbPost.ToString & vbEsc & WrapUpLine
        End Get

        Set(ByVal Data As String)
            ' Rebuilds the chat from such a record. An optional VisitDetail tag is cut out first,
            ' then the header, line, survey, wrap-up and tag sections are read in turn; an empty
            ' header leaves everything unchanged. Lines, both surveys, wrap-up fields and tags are
            ' cleared and refilled, and the lines are merged and sorted. New-line flags are then
            ' reset on lines that were already shown. Any error is logged and stops the load at
            ' that point.
            Try
                Dim Lines As New List(Of String)
                Dim strParts() As String
                Dim DT As Date
                Dim Conv As Date
                Dim Conv1 As String = ""
                Dim oIndex As Integer
                Dim cl As clsChatLine
                Dim LastCl As clsChatLine
                Dim IsLink As Boolean
                Dim Header As String = ""
                Dim Extract() As String
                Dim PreChat As String = ""
                Dim PostChat As String = ""
                Dim WrapUpLine As String = ""
                Dim TagLines As String = ""
                Dim VisitDetail As String = ""
                Dim DoNotSort As Boolean
                Dim LatestLineTime As DateTime

                If Data Is Nothing Then Exit Property

                ' The visit detail is taken out before splitting, so its text is never counted as
                ' part of the escape-separated sections.
                If Data.Contains("<VisitDetail>") Then
                    VisitDetail = Data.ExtractTag("VisitDetail")
                    Data = Data.RemoveTag("VisitDetail")
                End If

                'Extract header, Conversation, Pre chat survey, Post chat survey
                Extract = Data.Split(vbEsc)

                'Get header record
                If Extract.ToStringFromArray(0).Length > 0 Then
                    ' Header field 0 holds SiteKey:IP:Username, and a non-empty site key needs
                    ' MyServer to look up the site. Fields 1 to 5 are visitor name, operator
                    ' names, start time, left-message email and left-message text; field 6, when
                    ' present, is the finish time.
                    strParts = Split(Extract(0), vbTab)
                    Header = strParts.ToStringFromArray(0)
                    If Header.Length > 0 Then
                        Dim Details() As String = Header.Split(":"c)
                        SiteKey = Details.ToStringFromArray(0)
                        IPAddress = Details.ToStringFromArray(1)
                        Username = Details.ToStringFromArray(2)
                        If SiteKey.Length > 0 Then Site = MyServer.Sites(SiteKey)
                    End If
                    VisitorName = strParts.ToStringFromArray(1)
                    OperatorNames = strParts.ToStringFromArray(2)
                    DateStarted = strParts.ToStringFromArray(3).DateFromString
                    LeftMessageEmail = strParts.ToStringFromArray(4)
                    LeftMessageText = strParts.ToStringFromArray(5)
                    If UBound(strParts) > 5 Then DateFinished = strParts.ToStringFromArray(6).DateFromString

                    ' The email field can carry "email|phone". For "a@b|123", i1 is 3, the phone
                    ' becomes "123" and the email "a@b". A leading bar leaves the email empty.
                    If LeftMessageEmail.Length > 0 Then
                        Dim i1 As Integer = LeftMessageEmail.IndexOf("|")
                        If Not i1 = -1 Then
                            LeftMessagePhone = Mid(LeftMessageEmail, i1 + 2)
                            If i1 > 0 Then
                                LeftMessageEmail = Mid(LeftMessageEmail, 1, i1)
                            Else
                                LeftMessageEmail = ""
                            End If
                        End If
                    End If

                Else
                    Exit Property
                End If

                ' Sections 4 and 5, wrap-up and tags, are optional; missing ones stay empty.
                Lines = Split(Extract.ToStringFromArray(1), vbCr).ToList
                PreChat = Extract.ToStringFromArray(2)
                PostChat = Extract.ToStringFromArray(3)
                If UBound(Extract) > 3 Then WrapUpLine = Extract.ToStringFromArray(4)
                If UBound(Extract) > 4 Then TagLines = Extract.ToStringFromArray(5)

                'Get last time latest chat line (dated) prior to update
                'Then when adding new lines we know which are actually now
                'So only these get new and to show as new
                If ChatLines.Count > 0 And Not IsChatAquireRequested Then
                    ' When lines are already loaded and no acquire is pending, the latest
                    ' non-whisper time is kept. After the rebuild and sort, only lines later than
                    ' it stay marked as new.
                    DoNotSort = True
                    For Each cl In ChatLines
                        If Not cl.Whispered Then
                            If cl.Dated > LatestLineTime Then LatestLineTime = cl.Dated
                        End If

                    Next
                End If

                'Clear lines and surveys and call group clear listen lines and listen surveys
                ChatLines.Clear()
                ' The listen copies are cleared too, because they are refilled from the same
                ' records below in listen mode.
                If ChattingVisitor IsNot Nothing Then
                    ChattingVisitor.ChatListenLines.Clear()
                    ChattingVisitor.ChatListenSurvey.Clear()
                End If

                'Add each conversation line
                For Each line As String In Lines
                    ' Blank records are skipped.
                    If line.Trim.Length > 0 Then
                        strParts = Split(line, vbTab)
                        cl = New clsChatLine(CurrentTime)
                        IsLink = False
                        ' A record with no tab continues the previous line. It copies side,
                        ' operator, time, visitor name and whisper state from the last line added
                        ' so far; when there is none, it becomes a default line holding just the
                        ' text.
                        If UBound(strParts) = 0 Then
                            LastCl = New clsChatLine(CurrentTime)
                            If ChatLines.Count > 0 Then
                                LastCl = ChatLines(ChatLines.Count - 1)

                                cl.Continuation = True
                                cl.IsOperator = LastCl.IsOperator
                                cl.OperatorName = LastCl.OperatorName
                                cl.Dated = LastCl.Dated
                                cl.VisitorName = LastCl.VisitorName
                                cl.Whispered = LastCl.Whispered
                            End If
                            cl.Text = strParts.ToStringFromArray(0)

                        Else
                            ' Speaker 0 is the visitor, 99 a server message, and any other number
                            ' a 1-based operator position.
                            oIndex = strParts.ToStringFromArray(1).IntFromString 'Operator index in list
                            Conv = strParts.ToStringFromArray(0).DateFromString
                            Conv1 = strParts.ToStringFromArray(2)

                            If oIndex = 0 Then
                                '2015 change so document is entirly operator Eg: Bob good morning [TRSF] Site transfer succesful the transfers will be picked up from data stream
                                cl.IsOperator = False
                                cl.VisitorName = VisitorName
                                cl.Dated = Conv

                                ' Visitor records starting with these six-character tags are
                                ' transfer notices. [TFER] text is rewritten by
                                ' TransferTextReplace, and the other two tags are simply dropped.
                                Select Case Mid(Conv1, 1, 6)
                                    Case "[TFER]"
                                        '[TFER] Site transfer sucessful received from old file or been able to pick this up. Only line item
                                        '02 May 2017
                                        cl.IsTransferLine = True
                                        cl.Text = TransferTextReplace(Conv1)
                                    Case "[TRSF]", "[TRSS]"
                                        cl.IsTransferLine = True
                                        cl.Text = Mid(Conv1, 7).Trim

                                    Case Else
                                        cl.Text = Conv1
                                        ' Ordinary visitor text sets waiting only when this
                                        ' operator is talking to or monitoring the visitor. Later
                                        ' operator records clear it, so after the loop it reflects
                                        ' the last relevant record.
                                        If ChattingVisitor IsNot Nothing AndAlso (ChattingVisitor.TalkingToMe Or ChattingVisitor.MonitoredByMe) Then
                                            IsWaitingForResponse = True
                                            WaitingSince = Date.Now
                                        End If

                                End Select
                            Else
                                ' DT ends as the time of the last server message and dates the
                                ' left-message line added below.
                                If oIndex = 99 Then
                                    cl.IsServerMessage = True
                                    If Site IsNot Nothing Then cl.OperatorName = Site.SiteName
                                    DT = Conv
                                Else
                                    cl.OperatorName = ThisOperator(oIndex)
                                End If
                                cl.Dated = Conv
                                cl.IsOperator = True
                                cl.Text = Conv1
                                ' Any operator or server record marks chatting as started.
                                HasStartedChatting = True
                                If cl.Text.IndexOf(" ") = -1 AndAlso (Not cl.Text.IndexOf("http://") = -1 Or Not cl.Text.IndexOf("https://") = -1 Or Not cl.Text.IndexOf("mailto:") = -1) Then
                                    IsLink = True
                                End If
                                IsWaitingForResponse = False
                                ' Checked only while the visitor has not yet talked to this user,
                                ' and the server's connected user must be set at that point.
                                If ChattingVisitor IsNot Nothing AndAlso ChattingVisitor.HasTalkedToMe = False AndAlso cl.OperatorName = MyServer.MyConnectedUser.MyName Then
                                    ChattingVisitor.HasTalkedToMe = True
                                End If
                            End If
                        End If
                        ' Here every visitor line overwrites the extracted email, so the last one
                        ' wins. The phone keeps the first number found, whether or not it is the
                        ' whole message.
                        If cl.IsOperator = False Then
                            If cl.Email.Length > 0 Then LastEmailExtracted = cl.Email
                            If LastPhoneExtracted.Length = 0 Then LastPhoneExtracted = ExtractFirstPhoneNumber(cl.Text)
                        End If

                        'Conversation line merge not used for local version from completed chat transcripts
                        'Set the Conversation change to use merge line class as now when new records change
                        'So to be always be consistant
                        If Not blnDisableChatLineMerge AndAlso ChatLines.Count > 0 AndAlso Not cl.IsLink AndAlso cl.Translated.Length = 0 AndAlso Not IsLink AndAlso Not cl.IsTransferLine AndAlso Not cl.IsServerMessage Then
                            ' Loading merges within a 30-second window and also needs the same
                            ' whisper state and no transfer lines. The earlier line keeps its own
                            ' time, so the window runs from the start of the run: 10:00:00 and
                            ' 10:00:20 merge, but 10:00:40 is 40 seconds after the kept time and
                            ' starts a new line. The merged record's text is emptied so it is not
                            ' stored a second time.
                            LastCl = ChatLines(ChatLines.Count - 1)

                            If LastCl IsNot Nothing AndAlso Not LastCl.IsTransferLine AndAlso Not LastCl.IsLink AndAlso Not LastCl.IsServerMessage AndAlso LastCl.Translated.Length = 0 AndAlso LastCl.IsOperator = cl.IsOperator AndAlso LastCl.OperatorName = cl.OperatorName AndAlso LastCl.Whispered = cl.Whispered AndAlso DateDiff(DateInterval.Second, LastCl.Dated, cl.Dated) <= 30 Then
                                LastCl.Append(cl.Text)
                                cl.Text = ""

                            End If
                        End If

                        If cl.Text.Length > 0 Then
                            ' In listen mode each stored line is copied into the visitor's listen
                            ' list, and its local text is appended to the visitor's full listen
                            ' text.
                            If ChattingVisitor IsNot Nothing AndAlso MyServer.OperatorListenMode Then
                                ChattingVisitor.ChatListenLines.Add(cl)
                                ChattingVisitor.ChatListenFullTextVisitor.AppendLine(cl.LocalLanguageText)
                            End If
                            ChatLines.Add(cl)
                        End If

                    End If
                Next

                'Add left message - Some formats may not have it and it will already be in chat history
                If LeftMessageText.Length > 0 Then
                    ' The left message becomes a visitor line dated at the last server message,
                    ' else the start, else the finish. A missing email or phone is pulled from the
                    ' text, and any known email and phone are appended on their own lines. For
                    ' example, "Please call" plus a phone becomes that text, a CRLF, then the
                    ' number.
                    If DT = Nothing Then DT = DateStarted
                    If DT = Nothing Then DT = DateFinished
                    Dim msg As String = LeftMessageText
                    cl = New clsChatLine(CurrentTime)
                    cl.IsOperator = False
                    cl.VisitorName = VisitorName
                    cl.Text = LeftMessageText
                    cl.Dated = DT
                    cl.IsLeftMessage = True
                    If LeftMessageEmail.Length = 0 Then LeftMessageEmail = ExtractFirstEmailAddress(LeftMessageText)
                    If LeftMessagePhone.Length = 0 Then LeftMessagePhone = ExtractFirstPhoneNumber(LeftMessageText)
                    If LeftMessageEmail.Length > 0 Then
                        If msg.Length > 0 Then msg &= vbCrLf
                        msg &= LeftMessageEmail
                    End If
                    If LeftMessagePhone.Length > 0 Then
                        If msg.Length > 0 Then msg &= vbCrLf
                        msg &= LeftMessagePhone
                    End If
                    cl.Text = msg
                    ChatLines.Add(cl)
                End If

                'Add chat aquired 31 May 2017
                If IsChatAquireRequested Then
                    ' A pending acquire adds a finish line naming where the chat was acquired
                    ' from, marked new, and then clears the request. Since the new-line reset
                    ' below is skipped in this case, all loaded lines keep their new flags.
                    cl = New clsChatLine(CurrentTime)
                    cl.IsFinish = True
                    cl.OperatorName = AquiredFrom
                    cl.IsOperator = True
                    cl.IsFinish = True
                    cl.IsNew = True
                    cl.Text = TextStrings.ReplaceValues(TextStrings.ChatAquiredFrom, cl.OperatorName, "", "")
                    ChatLines.Add(cl)
                    IsChatAquireRequested = False
                End If

                'PreSurveys
                PreChatSurvey.Clear()
                ' Each record is a name, a tab and a value, with %CRLF% turned back into CRLF. In
                ' listen mode the answers are copied into the visitor's listen survey; post-chat
                ' answers below are not.
                If PreChat.Length > 0 Then

                    Lines = Split(PreChat, vbCr).ToList

                    For Each line As String In Lines
                        If line.Length > 0 Then
                            strParts = Split(line, vbTab)
                            Dim PreLine As New clsSurveyResult
                            PreLine.FieldName = strParts.ToStringFromArray(0)
                            PreLine.FieldValue = strParts.ToStringFromArray(1)
                            PreLine.FieldValue = PreLine.FieldValue.Replace("%CRLF%", vbCrLf)
                            PreChatSurvey.Add(PreLine)
                            'Add to operator listen to
                            If ChattingVisitor IsNot Nothing AndAlso MyServer.OperatorListenMode Then
                                ChattingVisitor.ChatListenSurvey.Add(PreLine)
                            End If
                        End If
                    Next
                End If

                'PostSurvey
                PostChatSurvey.Clear()
                If PostChat.Length > 0 Then
                    Lines = Split(PostChat, vbCr).ToList

                    For Each line As String In Lines
                        If line.Length > 0 Then
                            strParts = Split(line, vbTab)
                            Dim PreLine As New clsSurveyResult
                            PreLine.FieldName = strParts.ToStringFromArray(0)
                            PreLine.FieldValue = strParts.ToStringFromArray(1)
                            PreLine.FieldValue = PreLine.FieldValue.Replace("%CRLF%", vbCrLf)
                            PostChatSurvey.Add(PreLine)
                        End If
                    Next
                End If

                WrapUp.Fields.Clear()
                ' A record's position in the section decides its role. The second field of record
                ' 0 becomes the wrap-up message, and the second field of record 1 the value,
                ' stored together with the message as the first field. Record 2 adds one extra
                ' field when its value is non-empty. Later records are ignored, and w counts empty
                ' records too.
                If WrapUpLine.Length > 0 Then
                    Lines = Split(WrapUpLine, vbCr).ToList

                    Dim wr As New clsSurveyResult
                    Dim w As Integer = 0
                    For Each line As String In Lines
                        If line.Length > 0 Then
                            strParts = Split(line, vbTab)
                            Select Case w
                                Case 0
                                    wr.FieldName = strParts.ToStringFromArray(1)
                                Case 1
                                    wr.FieldValue = strParts.ToStringFromArray(1)
                                    WrapUp.Message = wr.FieldName
                                    WrapUp.Value = wr.FieldValue
                                    WrapUp.Fields.Add(wr)
                                Case 2
                                    If strParts(1).Length > 0 Then
                                        Dim WrLine As New clsSurveyResult
                                        WrLine.FieldName = strParts.ToStringFromArray(0)
                                        WrLine.FieldValue = strParts.ToStringFromArray(1)
                                        WrapUp.Fields.Add(WrLine)
                                    End If
                            End Select
                        End If
                        w += 1
                    Next
                End If

                Tags.Clear()
                ' Each non-empty record is one tag.
                If TagLines.Length > 0 Then
                    Lines = Split(TagLines, vbCr).ToList
                    For Each line As String In Lines
                        If line.Length > 0 Then
                            Tags.Add(line)
                        End If
                    Next
                End If

                'Visit Detail - If included
                If VisitDetail.Length > 0 Then
                    ' The visit detail object is created when missing, linked to the site and
                    ' updated from the extracted text.
                    If ChatVisitDetail Is Nothing Then
                        ChatVisitDetail = New clsVisitDetail(SiteKey, IPAddress, Username)
                    End If
                    ChatVisitDetail.Site = Site
                    VisitDetailReceived = True
                    ChatVisitDetail.Update(VisitDetail, True)
                End If

                'Sort all chat lines
                ChatLines.Sort()

                'Now set as not being new if it was set as being new becuase of now having more recent items
                If DoNotSort Then
                    ' Lines dated strictly before the previous latest time lose their new,
                    ' listen-new and updated flags; lines at or after that time keep them.
                    For Each cl In ChatLines
                        If cl.Dated < LatestLineTime Then
                            cl.IsNew = False
                            cl.IsNewForListen = False
                            cl.IsUpdated = False
                        End If
                    Next
                End If


            Catch
                SystemError("clsChat.ChatData.Set", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Turns a [TFER] record into readable text. After the prefix is removed, the first word is the
    ''' transfer type and the rest the value: type 0 means an operator position, 1 a name, and 2 a
    ''' skill list described by the server. For "[TFER] Site transfer successful 1 Sales", Pos is 1,
    ''' the type 1 and the value "Sales", giving "Transferred To Sales". Without a space the type
    ''' stays 0 and the value stays empty.
    ''' </summary>
    Private Function TransferTextReplace(Text As String) As String
        Try

            Dim TypeOfTx As Integer
            Dim Name As String = ""
            Dim Value As String = ""

            Text = Text.Replace("[TFER] Site transfer succesful", "")
            'Handle corrected miss spelling in server demo
            Text = Text.Replace("[TFER] Site transfer successful", "")
            Text = Text.Trim
            Dim Pos As Integer = Text.IndexOf(" ")

            If Pos > 0 Then
                TypeOfTx = Mid(Text, 1, Pos).IntFromString
                Value = Mid(Text, Pos + 2)
            End If
            Select Case TypeOfTx
                Case 0
                    Name = ThisOperator(Value.IntFromString)
                Case 1
                    Name = Value
                Case 2
                    Name = "Skills: " & ConnectedServer.UserSkills.SkillsDescriptionFromList(Value)
            End Select
            Return "Transferred To " & Name
        Catch
            SystemError("clsChat.TransferTextReplacement", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' OpIndex is 1-based. Values of 99 or more give an empty name, and a list without commas is
    ''' returned whole. An index past the end also returns the whole list: for "Ann,Bob", 2 gives
    ''' "Bob" and 3 gives "Ann,Bob". An index of 0 throws inside and is caught, which also returns
    ''' the whole list.
    ''' </summary>
    Private Function ThisOperator(OpIndex As Integer) As String
        Try
            If OpIndex >= 99 Then Return ""
            If OperatorNames.IndexOf(",") = -1 Then
                Return OperatorNames
            Else
                Dim strOperators() As String = OperatorNames.Split(","c)
                If OpIndex <= strOperators.Count Then
                    Return strOperators(OpIndex - 1)
                Else
                    Return OperatorNames
                End If
            End If
        Catch
            Return OperatorNames
        End Try
    End Function

    ''' <summary>
    ''' Reverse of ThisOperator: 1 when the list holds a single name, else the 1-based position of
    ''' an exact match. For "Ann,Bob", "Bob" gives 2. An unknown name leaves Index at 0 and so also
    ''' gives 1. Names are compared without trimming.
    ''' </summary>
    Private Function ThisOperatorIndex(OperatorName As String) As Integer
        Try
            Dim Index As Integer
            If OperatorNames.IndexOf(",") = -1 Then
                Return 1
            Else
                Dim strOperators() As String = OperatorNames.Split(","c)
                For i As Integer = 0 To strOperators.Count - 1
                    If strOperators(i) = OperatorName Then
                        Index = i
                        Exit For
                    End If
                Next
                Return Index + 1
            End If
        Catch
            SystemError("clsChat.ThisOperatorIndex", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Replaces %-tokens, ignoring case, with the greeting, time, visitor, site, signed-in user and
    ''' survey values. Site tokens need a site, and user tokens need a server with a connected user;
    ''' otherwise the tokens stay. Date and time tokens use the local clock, not CurrentTime. Tabs
    ''' become two spaces at the end. Empty text gives an empty string, text without % is returned
    ''' unchanged, and on error the partly replaced text is returned.
    ''' </summary>
    Public Function ChatTextReplacements(Text As String) As String
        Try
            If Text.Length = 0 Then Return ""
            If Text.IndexOf("%") = -1 Then Return Text
            Text = Replace(Text, "%GREETING%", DefaultGreeting, , , vbTextCompare)
            ' TimeOfDay is the Visual Basic property that gives the current time of day.
            Text = Replace(Text, "%TIMEOFDAY%", TimeOfDay.ToShortTimeString, , , vbTextCompare)
            Text = Replace(Text, "%NAME%", VisitorName, , , vbTextCompare)
            Text = Replace(Text, "%DATE%", Now.ToShortDateString, , , vbTextCompare)
            Text = Replace(Text, "%TIME%", Now.ToShortTimeString, , , vbTextCompare)
            Text = Replace(Text, "%DAY%", Now.DayOfWeek.ToString, , , vbTextCompare)
            Text = Replace(Text, "%NOW%", Now.ToLongDateString & " " & Now.ToLongTimeString, , , vbTextCompare)
            If Site IsNot Nothing Then
                Text = Replace(Text, "%SITENAME%", Site.SiteName, , , vbTextCompare)
                Text = Replace(Text, "%DOMAIN%", Site.Domain, , , vbTextCompare)
            End If
            If MyServer IsNot Nothing AndAlso MyServer.MyConnectedUser IsNot Nothing Then
                Text = Replace(Text, "%MYNAME%", MyServer.MyConnectedUser.MyName, , , vbTextCompare)
                Text = Replace(Text, "%MYSMS%", MyServer.MyConnectedUser.MyMobile, , , vbTextCompare)
                Text = Replace(Text, "%MYDEPT%", MyServer.MyConnectedUser.MyDepartment, , , vbTextCompare)
                Text = Replace(Text, "%MYTITLE%", MyServer.MyConnectedUser.MyTitle, , , vbTextCompare)
                Text = Replace(Text, "%MYEMAIL%", MyServer.MyConnectedUser.MyEmailAddress, , , vbTextCompare)
                Text = Replace(Text, "%MYPHONE%", MyServer.MyConnectedUser.MyPhoneNumber, , , vbTextCompare)
            End If
            If PreChatSurvey IsNot Nothing Then Text = PreChatSurvey.FieldReplacements(Text)
            If PostChatSurvey IsNot Nothing Then Text = PostChatSurvey.FieldReplacements(Text)

            '25 Jan 2017
            Text = Replace(Text, vbTab, "  ")

            Return Text
        Catch
            SystemError("clsChat.ChatTextReplacements", "")
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Returns the first visitor line, ignoring server messages and whispers, that reports itself
    ''' as a question; the result is Nothing when there is none or on error.
    ''' </summary>
    Public ReadOnly Property FirstQuestion As clsChatLine
        Get
            Try
                Dim cl As clsChatLine
                Dim cln As clsChatLine
                cln = Nothing

                For Each cl In ChatLines
                    If Not cl.IsServerMessage And Not cl.Whispered Then
                        If Not cl.IsOperator AndAlso cl.IsQuestion Then
                            cln = cl
                            Exit For
                        End If
                    End If
                Next

                Return cln
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the first operator line, at or after the first question, that is not a server
    ''' message or whisper and reports itself as not a question. The result is Nothing when there is
    ''' no question, no such answer, or an error.
    ''' </summary>
    Public ReadOnly Property FirstAnswer As clsChatLine
        Get
            Try
                Dim cln As clsChatLine
                Dim cl As clsChatLine
                Dim cls As clsChatLine
                Dim proceed As Boolean

                cln = FirstQuestion
                If cln Is Nothing Then Return Nothing
                cls = Nothing

                For Each cl In ChatLines
                    If cl Is cln Then proceed = True
                    If proceed Then
                        If Not cl.IsServerMessage And Not cl.Whispered Then
                            If cl.IsOperator AndAlso cl.IsNotQuestion Then
                                cls = cl
                                Exit For
                            End If
                        End If
                    End If

                Next

                Return cls
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Normalised text of the chat without server messages and without the opening operator line.
    ''' Output starts at the first visitor line or the second operator line, whichever comes first,
    ''' and then takes every later non-server line, whispers included. For operator, operator,
    ''' visitor, the second and third lines are kept; for operator, visitor, operator, the last two
    ''' are.
    ''' </summary>
    Public ReadOnly Property TextNormalized As String
        Get
            Dim sb As New StringBuilder
            Dim cl As clsChatLine
            Dim alltext As Integer
            Dim optext As Integer
            Dim Counter As Integer
            Dim proceed As Boolean

            For Counter = 0 To ChatLines.Count - 1
                cl = ChatLines(Counter)
                alltext += 1
                If Not cl.IsServerMessage Then
                    If cl.IsOperator Then
                        optext += 1
                        If optext > 1 Then proceed = True
                    Else
                        proceed = True
                    End If

                    If proceed Then
                        sb.AppendLine(cl.TextNormalized)
                    End If
                End If
            Next

            Return sb.ToString()
        End Get
    End Property


    ''' <summary>
    ''' MemberwiseClone copies fields shallowly. The clone shares ChatLines, the surveys, wrap-up,
    ''' tags, keyword list and server with the original, so changes to those through either copy
    ''' show in both.
    ''' </summary>
    Public Function Clone() As clsChat
        Return CType(Me.MemberwiseClone, clsChat)
    End Function

End Class
End Namespace
