Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SyveLor

''' <summary>
''' Library-wide state and text helpers. Being Public in SyveLor, this module shadows
''' Microsoft.VisualBasic.Globals for every file of the library, and 002 reaches SystemError
''' through Imports SyveLor.
''' </summary>
Public Module Globals

#Region " Shared objects "

    Public ThisServer As clsServer                                      'The server object last constructed (set by clsServer.New)
    Public TextStrings As New clsGlobalTextStrings                      'Replaced by the server's own strings in clsServer.New
    Public Sentiment As New clsSentiment                                'Scores chat text for sentiment
    Public StringEncryptor As New clsStringEncryptor                    'Encrypts stored chat lines, suggestions and canned data
    Public Tokenizer As New clsChatKeywordTokenizer                     'Splits chat lines and canned responses into keywords
    Public Emoticons As New List(Of clsEmoticon)                        'Emoticons replaced anywhere in text by LoadEmoticons' words
    Public TextTerms As New List(Of clsEmoticon)                        'Chat abbreviations replaced only as whole words
    Public QUAROVIOTranslate As com.whoson.translate.QUAROVIOTranslationServices 'Translation service, created by clsServer.SetCannedWebServicesURL

#End Region

#Region " Settings "

    Public SystemErrorLast As String = ""                               'The last error reported, or the last login check that failed
    Public AppTitle As String = "WhosOn"                                'Product name shown in titles (the licence key may change it)
    Public AppDomain As String = "http://www.chatvendor.example"        'Vendor web site (the licence key may change it)
    Public BuildNo As String = ""                                       'Client version, set through clsServer.ClientVersion
    Public DefaultTransferMessage As String = ""                        'clsServer.OperatorTransferMessage
    Public DefaultGreeting As String = ""                               'Text of %GREETING%, clsServer.OperatorGreeting
    Public ChatFont As String = "Segoe UI, Tahoma, Arial, sans-serif"   'CSS font-family of generated HTML
    Public CurrentLanguage As String = "en"                             'The operator's language
    Public QUAROVIOTranslateURL As String = "https://translate.whoson.example/psltranslationservices.asmx" 'clsServer.TranslateURL
    Public WebChartsURL As String = ""                                  'Fallback for transcripts when the licence gives none
    Public blnDisableChatLineMerge As Boolean = False                   'clsServer.DisableChatLineAutoMerge
    Public intKeepClosedChatsForDays As Integer = 1                     'Closed chats stay listed this many days (0: not kept)
    Public intKeepClosedChatsMaximum As Integer = 100                   'and at most this many
    Public intOperatorChatCacheDays As Integer = 7                      'Operator-to-operator chats are read from cache this many days (0: off)
    Public Const vbEsc As Char = ChrW(27)                               'Record separator of server lists

    Private strChatHTMLTemplate As String = ""
    ' The Load routines build new tables and then swap them in, so readers on other threads
    ' never see one half filled.
    Private Languages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private CommonWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly RegexEmail As New Regex("[A-Za-z0-9][A-Za-z0-9._%+'\-]*@[A-Za-z0-9][A-Za-z0-9\-]*(\.[A-Za-z0-9\-]+)*\.[A-Za-z]{2,}")
    Private ReadOnly RegexURL As New Regex("(https?://|www\.)[^\s<>""']+", RegexOptions.IgnoreCase)
    Private ReadOnly RegexPhone As New Regex("\+?\(?\d[\d\s\-().]{5,}\d")
    Private ReadOnly RegexLink As New Regex("(?<url>(https?://|www\.)[^\s<>""']+)|(?<email>[A-Za-z0-9][A-Za-z0-9._%+'\-]*@[A-Za-z0-9][A-Za-z0-9\-]*(\.[A-Za-z0-9\-]+)*\.[A-Za-z]{2,})", RegexOptions.IgnoreCase)

#End Region

#Region " Errors "

    ''' <summary>
    ''' Logs an error to SystemError_SyveLor.log and keeps it in SystemErrorLast. A non-empty
    ''' ErrDesc is used in place of Err.Description. The connected server also raises it as
    ''' RunTimeError.
    ''' </summary>
    Public Sub SystemError(ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim Desc As String
        If ErrDesc IsNot Nothing AndAlso ErrDesc.Length > 0 Then
            Desc = ErrDesc
        Else
            Desc = Err.Description
        End If
        Try
            ' The text is cut to 250 characters before line breaks are replaced.
            If Desc.Length > 250 Then Desc = Mid(Desc, 1, 250)
            Desc = Replace(Desc, vbCrLf, " ")
            Dim ErrMsg As String = "SyveLor " & Desc.Trim & " Executing " & ProcName
            SystemErrorLast = ErrMsg
            Try
                Dim LogMsg As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ErrMsg & vbCrLf
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\SystemError_SyveLor.log", LogMsg, True)
            Catch
                ' Logging never throws to the caller.
            End Try
            If ThisServer IsNot Nothing Then ThisServer.PostRunTimeError(ErrMsg)
        Catch q As Exception
            SystemErrorLast = Err.Description
        End Try
    End Sub

#End Region

#Region " Loading "

    ''' <summary>
    ''' Fills the code-to-name table that LanguageNameFromCode reads with the two-letter codes of
    ''' the neutral cultures, e.g. "fr" = "French".
    ''' </summary>
    Public Sub LoadLanguages()
        Try
            Dim Table As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
                If ci.Name.Length > 0 AndAlso Not Table.ContainsKey(ci.Name) Then Table.Add(ci.Name, ci.EnglishName)
                If ci.TwoLetterISOLanguageName.Length = 2 AndAlso Not Table.ContainsKey(ci.TwoLetterISOLanguageName) Then Table.Add(ci.TwoLetterISOLanguageName, ci.EnglishName)
            Next
            Languages = Table
        Catch ex As Exception
            SystemError("Globals.LoadLanguages", "")
        End Try
    End Sub

    ''' <summary>
    ''' Each emoticon and text term stands for a word the sentiment lists score. Emoticons are
    ''' replaced wherever they appear, so the list leaves out ones found inside other text (":/"
    ''' in addresses, ":d" after "re", "&lt;3" in "&lt;30"); longer forms come first (">:(" before
    ''' ":("). Text terms are replaced only where they stand as words. Text is lower-cased first.
    ''' </summary>
    Public Sub LoadEmoticons()
        Try
            Dim NewEmoticons As New List(Of clsEmoticon)
            For Each Pair As String() In {New String() {">:(", "furious"}, New String() {":-)", "happy"}, New String() {":)", "happy"}, New String() {";-)", "happy"},
                                          New String() {";)", "happy"}, New String() {":-d", "happy"}, New String() {":'(", "unhappy"}, New String() {":-(", "unhappy"},
                                          New String() {":(", "unhappy"}}
                NewEmoticons.Add(New clsEmoticon(Pair(0), Pair(1)))
            Next
            Dim NewTextTerms As New List(Of clsEmoticon)
            For Each Pair As String() In {New String() {"lol", "happy"}, New String() {"lmao", "happy"}, New String() {"rofl", "happy"}, New String() {"thx", "thanks"},
                                          New String() {"thanx", "thanks"}, New String() {"gr8", "great"}, New String() {"pls", "please"}, New String() {"plz", "please"}}
                NewTextTerms.Add(New clsEmoticon(Pair(0), Pair(1)))
            Next
            Emoticons = NewEmoticons
            TextTerms = NewTextTerms
        Catch ex As Exception
            SystemError("Globals.LoadEmoticons", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the comma-separated common_words resource into the set IsCommonWord checks.
    ''' </summary>
    Public Sub LoadCommonWords()
        Try
            Dim Words As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each Word As String In My.Resources.common_words.Split({","c, " "c, vbCr(0), vbLf(0), vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                Words.Add(Word)
            Next
            CommonWords = Words
        Catch ex As Exception
            SystemError("Globals.LoadCommonWords", "")
        End Try
    End Sub

    Public Function IsCommonWord(Word As String) As Boolean
        If String.IsNullOrEmpty(Word) Then Return False
        Return CommonWords.Contains(Word)
    End Function

#End Region

#Region " Languages "

    ''' <summary>
    ''' "fr" gives "French". A regional code falls back to its language ("pt-br" gives
    ''' "Portuguese"); an unknown code comes back as given.
    ''' </summary>
    Public Function LanguageNameFromCode(Code As String) As String
        Try
            If String.IsNullOrEmpty(Code) Then Return ""
            Dim Name As String = Nothing
            Dim Table As Dictionary(Of String, String) = Languages
            If Table.TryGetValue(Code.Trim, Name) Then Return Name
            Dim i As Integer = Code.IndexOf("-")
            If i > 0 AndAlso Table.TryGetValue(Code.Substring(0, i), Name) Then Return Name
            Return Code
        Catch ex As Exception
            SystemError("Globals.LanguageNameFromCode", "")
            Return Code
        End Try
    End Function

    ''' <summary>
    ''' An empty code counts as English, the language chats use when none is given.
    ''' </summary>
    Public Function LanguageIsEnglish(Code As String) As Boolean
        If String.IsNullOrEmpty(Code) Then Return True
        Code = Code.Trim.ToLower
        Return Code = "en" OrElse Code.StartsWith("en-")
    End Function

#End Region

#Region " Encoding "

    ''' <summary>
    ''' Keeps a value on one INI line: CR, LF and tab become %CR%, %LF% and %TAB%. DECODELine
    ''' reverses it.
    ''' </summary>
    Public Function ENCODELine(Text As String) As String
        If Text Is Nothing Then Return ""
        Return Text.Replace(vbCr, "%CR%").Replace(vbLf, "%LF%").Replace(vbTab, "%TAB%")
    End Function

    Public Function DECODELine(Text As String) As String
        If Text Is Nothing Then Return ""
        Return Text.Replace("%CR%", vbCr).Replace("%LF%", vbLf).Replace("%TAB%", vbTab)
    End Function

    ''' <summary>
    ''' Text starting with Chr(2) is read as four hex digits per character; anything else is
    ''' returned unchanged.
    ''' </summary>
    Public Function UDecode(Text As String) As String
        Try
            If Text.Length > 0 AndAlso Asc(Mid(Text, 1, 1)) = 2 Then
                Dim CharCode As Integer
                Dim strRM As New StringBuilder
                For i As Integer = 2 To Text.Length Step 4
                    CharCode = CInt(Val("&h" & Mid(Text, i, 4)))
                    If CharCode <> 0 Then strRM.Append(ChrW(CharCode))
                Next
                Return strRM.ToString
            End If
            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Lower-case hex of the MD5 of the UTF-8 text (the form gravatar addresses use).
    ''' </summary>
    Public Function MD5Hash(Text As String) As String
        Try
            Using md5 As MD5 = MD5.Create()
                Dim sb As New StringBuilder
                For Each b As Byte In md5.ComputeHash(Encoding.UTF8.GetBytes(Text))
                    sb.Append(b.ToString("x2"))
                Next
                Return sb.ToString
            End Using
        Catch ex As Exception
            SystemError("Globals.MD5Hash", "")
            Return ""
        End Try
    End Function

#End Region

#Region " Durations, times and sizes "

    ''' <summary>
    ''' Clock form: "4:05" under an hour, "1:02:05" under a day, "2 Days 1:02:05" beyond.
    ''' Negative input gives "".
    ''' </summary>
    Public Function DurationFromSeconds(Seconds As Long) As String
        Try
            If Seconds < 0 Then Return ""
            Dim Span As TimeSpan = TimeSpan.FromSeconds(Seconds)
            If Span.TotalHours < 1 Then Return Span.Minutes & ":" & Span.Seconds.ToString("00")
            Dim Clock As String = Span.Hours & ":" & Span.Minutes.ToString("00") & ":" & Span.Seconds.ToString("00")
            If Span.Days = 0 Then Return Clock
            Return Span.Days & " " & IIf(Span.Days = 1, TextStrings.Day, TextStrings.Days).ToString & " " & Clock
        Catch ex As Exception
            SystemError("Globals.DurationFromSeconds", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Hours and minutes, never days, since work periods add up to more than a day a week:
    ''' 45 gives "45 Mins", 60 gives "1 Hour", 2430 gives "40 Hours 30 Mins".
    ''' </summary>
    Public Function DurationFromMinutes(Minutes As Integer) As String
        Try
            If Minutes < 0 Then Return ""
            Dim Hours As Integer = Minutes \ 60
            Dim Mins As Integer = Minutes Mod 60
            Dim MinText As String = Mins & " " & IIf(Mins = 1, TextStrings.Min, TextStrings.Mins).ToString
            If Hours = 0 Then Return MinText
            Dim HourText As String = Hours & " " & IIf(Hours = 1, TextStrings.Hour, TextStrings.Hours).ToString
            If Mins = 0 Then Return HourText
            Return HourText & " " & MinText
        Catch ex As Exception
            SystemError("Globals.DurationFromMinutes", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A time of day such as "14:05" or "14:05:30" on the zero date, whatever the culture. Text
    ''' that is no time gives the zero date (midnight) instead of an error.
    ''' </summary>
    Public Function VTimeValue(Text As String) As Date
        Try
            Dim Result As Date
            If String.IsNullOrEmpty(Text) Then Return Nothing
            If Date.TryParseExact(Text.Trim, {"H:mm:ss", "H:mm", "H:mm:ss.fff"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, Result) Then Return Result
            If Date.TryParse(Text.Trim, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, Result) Then Return New Date(1, 1, 1).Add(Result.TimeOfDay)
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "512 bytes", "1.5 KB", "2.3 MB", "1.1 GB" (1 KB = 1024 bytes).
    ''' </summary>
    Public Function FormatFileSize(Size As Long) As String
        Try
            If Size < 1024 Then Return Size & " bytes"
            Dim Units() As String = {"KB", "MB", "GB", "TB"}
            Dim Value As Double = Size
            Dim i As Integer = -1
            Do
                Value /= 1024
                i += 1
            Loop While Value >= 1024 And i < Units.Length - 1
            Return Value.ToString("0.0") & " " & Units(i)
        Catch ex As Exception
            SystemError("Globals.FormatFileSize", "")
            Return ""
        End Try
    End Function

#End Region

#Region " Extracting "

    ''' <summary>
    ''' Addresses in the order found, as written. Unique drops repeats, ignoring case.
    ''' </summary>
    Public Function ExtractEmailAddresses(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return ExtractMatches(RegexEmail, Text, Unique)
    End Function

    ''' <summary>
    ''' Web addresses starting "http://", "https://" or "www.", without trailing punctuation.
    ''' </summary>
    Public Function ExtractURLs(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return ExtractMatches(RegexURL, Text, Unique)
    End Function

    Private Function ExtractMatches(Pattern As Regex, Text As String, Unique As Boolean) As List(Of String)
        Dim Found As New List(Of String)
        Try
            If String.IsNullOrEmpty(Text) Then Return Found
            For Each m As Match In Pattern.Matches(Text)
                Dim Value As String = m.Value.TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c, ")"c)
                If Unique AndAlso Found.Exists(Function(f) String.Equals(f, Value, StringComparison.OrdinalIgnoreCase)) Then Continue For
                Found.Add(Value)
            Next
        Catch ex As Exception
            SystemError("Globals.ExtractMatches", "")
        End Try
        Return Found
    End Function

    Public Function ExtractFirstEmailAddress(Text As String) As String
        Dim Found As List(Of String) = ExtractEmailAddresses(Text, False)
        If Found.Count > 0 Then Return Found(0)
        Return ""
    End Function

    ''' <summary>
    ''' The first run of at least seven digits with the usual separators (spaces, dashes, dots,
    ''' brackets and a leading "+"), trimmed; "" when there is none.
    ''' </summary>
    Public Function ExtractFirstPhoneNumber(Text As String) As String
        Try
            If String.IsNullOrEmpty(Text) Then Return ""
            For Each m As Match In RegexPhone.Matches(Text)
                Dim Value As String = m.Value.Trim
                ' An unopened closing bracket at the end belongs to the text around the number.
                If Value.EndsWith(")") AndAlso Not Value.Contains("(") Then Value = Value.TrimEnd(")"c).Trim
                If Value.Count(Function(c) Char.IsDigit(c)) >= 7 Then Return Value
            Next
            Return ""
        Catch ex As Exception
            SystemError("Globals.ExtractFirstPhoneNumber", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A page as the server sends it may carry its title as "&lt;title&gt;…&lt;/title&gt;" after
    ''' the address. The title is returned and the tag taken off the page, so the page is left as
    ''' its address. A page without one returns "".
    ''' </summary>
    Public Function ExtractTitleTag(ByRef Page As String) As String
        Try
            If String.IsNullOrEmpty(Page) Then Return ""
            Dim Title As String = Page.ExtractTag("title")
            If InStr(1, Page, "<title>", CompareMethod.Text) > 0 Then Page = Page.RemoveTag("title").Trim
            Return Title.Trim
        Catch ex As Exception
            SystemError("Globals.ExtractTitleTag", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The file a visitor uploaded into a chat. Text is "file name&lt;Tab&gt;address", or the
    ''' upload's address whose last part is "hash_file name". A file the server already listed in
    ''' UserUploadedFiles is returned as listed.
    ''' </summary>
    Public Function DocumentGetInfoAfterVisitorUpload(Text As String) As clsUserUploadedFile
        Try
            If String.IsNullOrEmpty(Text) Then Return Nothing
            Dim Doc As New clsUserUploadedFile
            Dim i As Integer = Text.IndexOf(vbTab)
            If i > 0 Then
                Doc.FileName = Text.Substring(0, i)
                Doc.URL = Text.Substring(i + 1)
                Doc.HashedFileName = Doc.URL.Substring(Doc.URL.LastIndexOf("/") + 1)
            Else
                Doc.URL = Text
                Doc.HashedFileName = Text.Substring(Text.LastIndexOf("/") + 1)
                Doc.FileName = Doc.HashedFileName
                i = Doc.FileName.IndexOf("_")
                If i > 0 Then Doc.FileName = Doc.FileName.Substring(i + 1)
            End If
            Doc.UploadedByVisitor = True
            Doc.Dated = Now
            Doc.LastAccessed = Doc.Dated
            If ThisServer IsNot Nothing AndAlso ThisServer.UserUploadedFiles IsNot Nothing Then
                Dim Listed As clsUserUploadedFile = ThisServer.UserUploadedFiles.DocumentFromURL(Doc.URL)
                If Listed Is Nothing Then Listed = ThisServer.UserUploadedFiles.DocumentFromHashedFileName(Doc.HashedFileName)
                If Listed IsNot Nothing Then Return Listed
            End If
            Return Doc
        Catch ex As Exception
            SystemError("Globals.DocumentGetInfoAfterVisitorUpload", "")
            Return Nothing
        End Try
    End Function

#End Region

#Region " HTML "

    ''' <summary>
    ''' The server's transcript template (@TRANSCRIPTTEMPLATE), or the built-in one until the
    ''' server sends one.
    ''' </summary>
    Public Function ChatHTMLTemplate() As String
        If strChatHTMLTemplate.Length > 0 Then Return strChatHTMLTemplate
        Try
            Return If(My.Resources.ChatTranscriptTemplateDefault, "")
        Catch ex As Exception
            SystemError("Globals.ChatHTMLTemplate", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An empty template goes back to the built-in one.
    ''' </summary>
    Public Sub SetChatHTMLTemplate(Template As String)
        strChatHTMLTemplate = If(Template, "").Trim
    End Sub

    ''' <summary>
    ''' One header line of a transcript in the layout of clsSurveyResult.LineAsHTML. Value is
    ''' HTML-encoded with inline links unless ValueIsHTML says it is markup already.
    ''' </summary>
    Public Function ChatHTMLSurveyTableRow(Name As String, Value As String, UseDivs As Boolean, ValueIsHTML As Boolean) As String
        Dim strSpanStyles As String = IIf(UseDivs = False, " style='padding-top:0;padding-bottom:0;margin:0;'", "").ToString
        Dim Cell As String = IIf(UseDivs, "span", "td").ToString
        Return " <" & IIf(UseDivs, "div", "tr").ToString & " class='surveyline'>" & vbCrLf &
            "  <" & Cell & " class='surveyheader'" & strSpanStyles & ">" & HTMLEncode(Name) & ":</" & Cell & ">" & vbCrLf &
            "  <" & Cell & " class='surveyvalue'" & strSpanStyles & ">" & IIf(ValueIsHTML, Value, HTMLLineInlineLinks(Value)).ToString & "</" & Cell & ">" & vbCrLf &
            " </" & IIf(UseDivs, "div", "tr").ToString & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' HTML-encodes a line and makes its web and e-mail addresses into links. Line breaks are
    ''' left for the caller.
    ''' </summary>
    Public Function HTMLLineInlineLinks(Text As String) As String
        Try
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim sb As New StringBuilder
            Dim Last As Integer = 0
            For Each m As Match In RegexLink.Matches(Text)
                Dim Value As String = m.Value.TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c, ")"c)
                sb.Append(HTMLEncode(Text.Substring(Last, m.Index - Last)))
                If m.Groups("email").Success Then
                    sb.Append("<a href='mailto:" & HTMLEncode(Value) & "'>" & HTMLEncode(Value) & "</a>")
                Else
                    Dim Href As String = Value
                    If Href.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then Href = "http://" & Href
                    sb.Append("<a href='" & HTMLEncode(Href) & "' target='_blank'>" & HTMLEncode(Value) & "</a>")
                End If
                Last = m.Index + Value.Length
            Next
            sb.Append(HTMLEncode(Text.Substring(Last)))
            Return sb.ToString
        Catch ex As Exception
            SystemError("Globals.HTMLLineInlineLinks", "")
            Return HTMLEncode(Text)
        End Try
    End Function

    ''' <summary>
    ''' Marks each of the words (separated by spaces or commas) in the page's visible text,
    ''' ignoring case. Tags, and the text of head, style and script elements, are left alone.
    ''' </summary>
    Public Function HTMLReplaceHighlighted(HTML As String, Words As String) As String
        Try
            Dim WordList As New List(Of String)
            For Each w As String In Words.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                WordList.Add(Regex.Escape(HTMLEncode(w)))
            Next
            If WordList.Count = 0 Then Return HTML
            Dim Highlight As New Regex("(" & String.Join("|", WordList) & ")", RegexOptions.IgnoreCase)
            Dim sb As New StringBuilder
            Dim Skip As Boolean = False
            For Each Part As String In Regex.Split(HTML, "(<[^>]*>)")
                If Part.StartsWith("<") Then
                    Select Case Regex.Match(Part, "^<(/?[A-Za-z0-9]+)").Groups(1).Value.ToLower
                        Case "head", "style", "script"
                            Skip = True
                        Case "/head", "/style", "/script", "body"
                            Skip = False
                    End Select
                    sb.Append(Part)
                ElseIf Skip Then
                    sb.Append(Part)
                Else
                    sb.Append(Highlight.Replace(Part, "<span class='highlight' style='background-color:yellow;'>$1</span>"))
                End If
            Next
            Return sb.ToString
        Catch ex As Exception
            SystemError("Globals.HTMLReplaceHighlighted", "")
            Return HTML
        End Try
    End Function

#End Region

End Module

End Namespace
