' Holds one chat message with its sender flags, timestamp and optional translation, and renders it
' as plain text, as HTML, or as a tab-separated cache record. Assigning Text parses link, upload
' and translation markers and decodes placeholders, while Append merges later fragments into the
' same line. Normalized text and keyword lists are built lazily from LocalLanguageText and kept in
' private fields, so they reflect the text as it stood at first access. IsQuestion and
' IsNotQuestion read those cached values. clsChatKeyword is the token type those lists hold, with
' an optional stemmed form and pattern matching.
Imports System.Text

Namespace SyveLor
''' <summary>
''' The debugger shows the visitor name, or the operator name when the visitor name is empty,
''' followed by the text.
''' </summary>
<DebuggerDisplay("{If(String.IsNullOrEmpty(VisitorName), OperatorName, VisitorName)}: {Text}")>
Public Class clsChatLine
    Implements IComparable(Of clsChatLine)
    ''' <summary>
    ''' Defaults to an empty string so that the Length checks in VisitorInitials and LineAsText
    ''' never meet Nothing.
    ''' </summary>
    Public VisitorName As String = ""
    Public IsDirty As Boolean
    Public IsNew As Boolean
    Public IsPreviousOperatorLine As Boolean
    Public IsNewForListen As Boolean
    Public IsUpdated As Boolean
    Public IsLink As Boolean
    Public IsEmail As Boolean
    Public IsEmailValidated As Boolean
    Public IsFinish As Boolean
    Public IsTransferLine As Boolean
    Public IsCacheSaved As Boolean
    Public IsLeftMessage As Boolean
    Public IsLocal As Boolean
    ''' <summary>
    ''' Set by Append, marking that at least one non-blank fragment was merged into this line.
    ''' </summary>
    Public Continuation As Boolean
    Public Dated As Date
    Public Translated As String = ""
    ''' <summary>
    ''' Filled only once, for non-operator lines, from the first address that ExtractEmailAddresses
    ''' finds in text passed to the Text setter or to Append.
    ''' </summary>
    Public Property Email As String = ""
    Public IsOperator As Boolean
    Public IsServerMessage As Boolean
    Public IsEventLog As Boolean
    Public IsMarkDown As Boolean
    Public OperatorName As String = ""
    Public ImageURL As String = ""
    Public FileURL As String = ""
    Public Whispered As Boolean
    Public TwoFactorCode As String = ""


    ''' <summary>
    ''' Dated is fixed here and is the only key CompareTo uses; both "new" flags start True.
    ''' </summary>
    Sub New(LineDate As Date)
        Dated = LineDate
        IsNew = True
        IsNewForListen = True
    End Sub

    ''' <summary>
    ''' Orders lines by Dated alone, so two lines with the same timestamp compare as 0. If other is
    ''' Nothing, reading other.Dated throws and the Catch also returns 0.
    ''' </summary>
    Public Function CompareTo(other As clsChatLine) As Integer Implements IComparable(Of clsChatLine).CompareTo
        Try
            If Dated = other.Dated Then Return 0
            If Dated > other.Dated Then Return 1
            Return -1
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Backing field for Text; Append writes to it directly, bypassing the setter's marker parsing.
    ''' </summary>
    Private strText As String = ""
    Private strInitials As String = ""
    Private strKeywords As List(Of clsChatKeyword)
    Private strKeywordsStemmed As List(Of clsChatKeyword)
    Private strTextNormalized As String = ""

    ''' <summary>
    ''' Computed once from LocalLanguageText and not reset by later Text or Append calls; an empty
    ''' result is recomputed on every read. A period is added when the result is longer than 4
    ''' characters and ends in anything but ?, !, comma or hyphen. For example, "thanks" (6
    ''' characters) becomes "thanks." while "ok" stays unchanged.
    ''' </summary>
    Public ReadOnly Property TextNormalized As String
        Get
            If strTextNormalized.Length = 0 Then
                strTextNormalized = Tokenizer.Normalize(LocalLanguageText)
                If strTextNormalized.Length > 4 Then
                    Dim strLast = Mid(strTextNormalized, strTextNormalized.Length, 1)
                    If strLast <> "?" AndAlso strLast <> "!" AndAlso strLast <> "," AndAlso strLast <> "-" Then
                        strTextNormalized &= "."
                    End If
                End If
            End If
            Return strTextNormalized
        End Get
    End Property

    Public ReadOnly Property IsQuestion As Boolean
        Get
            Try
                If KeywordsStemmed.Count > 0 Then
                    Dim strCheck = TextNormalized
                    If LocalLanguageText.Contains("?") Then Return True
                    If strCheck.StartsWith("where ") Then Return True
                    If strCheck.StartsWith("who ") Then Return True
                    If strCheck.StartsWith("when ") Then Return True
                    If strCheck.StartsWith("what ") Then Return True
                    If strCheck.StartsWith("why ") Then Return True
                    If strCheck.StartsWith("whose ") Then Return True
                    If strCheck.StartsWith("which ") Then Return True
                    If strCheck.StartsWith("how ") Then Return True
                    If strCheck.StartsWith("do ") Then Return True
                    If strCheck.StartsWith("can ") Then Return True
                    If strCheck.StartsWith("are ") Then Return True
                    If strCheck.StartsWith("could ") Then Return True
                    If strCheck.StartsWith("does ") Then Return True
                    If strCheck.StartsWith("is ") Then Return True
                End If
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Not the exact negation of IsQuestion: the checks also run when the normalized text has no
    ''' vowel, even if there are no keywords. A text of "???" with no keywords therefore gives False
    ''' here and False from IsQuestion. Or evaluates both sides, and any exception yields True.
    ''' </summary>
    Public ReadOnly Property IsNotQuestion As Boolean
        Get
            Try
                If KeywordsStemmed.Count > 0 Or Not TextNormalized.HasVowel Then
                    Dim strCheck = TextNormalized
                    If LocalLanguageText.Contains("?") Then Return False
                    If strCheck.StartsWith("where ") Then Return False
                    If strCheck.StartsWith("who ") Then Return False
                    If strCheck.StartsWith("when ") Then Return False
                    If strCheck.StartsWith("what ") Then Return False
                    If strCheck.StartsWith("why ") Then Return False
                    If strCheck.StartsWith("whose ") Then Return False
                    If strCheck.StartsWith("which ") Then Return False
                    If strCheck.StartsWith("how ") Then Return False
                    If strCheck.StartsWith("do ") Then Return False
                    If strCheck.StartsWith("can ") Then Return False
                    If strCheck.StartsWith("are ") Then Return False
                    If strCheck.StartsWith("could ") Then Return False
                    If strCheck.StartsWith("does ") Then Return False
                    If strCheck.StartsWith("is ") Then Return False
                End If
                Return True
            Catch
                Return True
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter always replaces the stored text and recomputes IsLink, FileURL, Translated and
    ''' IsMarkDown as it goes; the getter returns the processed result.
    ''' </summary>
    Public Property Text As String
        Get
            Return strText
        End Get
        Set(value As String)
            Try
                ' Server messages lose their HTML tags before any marker is looked for.
                If IsServerMessage Then value = value.StripHTMLTags
                ' A "<link>" marker, found case-insensitively, makes this a file link: the url tag
                ' becomes FileURL and the name tag becomes the displayed text.
                If value.IndexOf("<link>", StringComparison.OrdinalIgnoreCase) <> -1 Then
                    IsLink = True
                    FileURL = value.ExtractTag("url")
                    value = value.ExtractTag("name")
                End If
                ' For an upload notice, the file name is everything after the first underscore of
                ' the trimmed detail. For example, "Visitor Uploaded: ab12_report.pdf" gives an
                ' underscore at index 4, so Mid from position 6 yields "report.pdf" and FileURL
                ' becomes "ab12_report.pdf". An underscore at index 0, or none at all, leaves the
                ' value untouched.
                If Mid(value, 1, 17) = "Visitor Uploaded:" Then
                    Dim strDetail = Mid(value, 18).Trim
                    Dim strName As String = ""
                    Dim i = strDetail.IndexOf("_")
                    If i > 0 Then
                        strName = Mid(strDetail, i + 2)
                    End If
                    If strName.Length > 0 Then
                        IsLink = True
                        FileURL = strDetail
                        value = strName
                    End If
                End If
                ' Text after a translated tag goes to Translated and only the part before the
                ' marker is kept as the line text; without a tag, Translated is cleared, so
                ' reassigning Text drops an earlier translation.
                Dim strTranslated = value.ExtractTag("translated")
                If strTranslated.Length > 0 Then
                    Translated = strTranslated
                    Dim i = value.IndexOf("<translated>")
                    If i > 0 Then
                        ' Mid with length i takes exactly the i characters before the marker; if
                        ' the marker sits at index 0, the whole value is kept instead.
                        strText = Mid(value, 1, i).Trim
                    Else
                        strText = value.Trim
                    End If
                Else
                    Translated = ""
                    strText = value.Trim
                End If
                ' Carriage returns are trimmed from the ends before the placeholders are decoded,
                ' so a decoded %CR% at either end survives. Tabs, including decoded %TAB%, end up
                ' as two spaces each.
                strText = strText.TrimEnd(vbCr)
                strText = strText.TrimStart(vbCr)
                strText = strText.Replace("%TAB%", vbTab)
                strText = strText.Replace("%CR%", vbCr)
                strText = strText.Replace("%LF%", vbLf)
                If strText.IndexOf(vbTab) <> -1 Then strText = strText.Replace(vbTab, "  ")
                ' The address is searched in the full raw value, markup included, and only when
                ' '@' appears after index 1.
                If Not IsOperator And value.IndexOf("@") > 1 And Email.Length = 0 Then
                    Dim lstEmails = ExtractEmailAddresses(value, True)
                    If lstEmails.Count > 0 Then Email = lstEmails(0)
                End If
                IsMarkDown = ContainsMarkDown(strText)
            Catch
                ' On failure the error is logged, and fields already changed by the earlier steps
                ' keep their new values.
                SystemError("clsChat.Text.Set", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Visitor lines use the translation unless it is empty or begins with "Error:"; operator lines
    ''' always use the original text. This feeds the keyword lists and TextNormalized.
    ''' </summary>
    Public ReadOnly Property LocalLanguageText As String
        Get
            If Translated.Length > 0 And Not IsOperator And Not Translated.StartsWith("Error:") Then Return Translated
            Return strText
        End Get
    End Property

    ''' <summary>
    ''' Adds a fragment as a new CRLF-separated line; any translation is also appended on its own
    ''' line. A fragment that is blank after trimming changes nothing, not even Continuation.
    ''' Placeholder decoding and link parsing are not applied here, and the cached keywords and
    ''' normalized text are not reset.
    ''' </summary>
    Public Sub Append(NewText As String)
        Try
            NewText = NewText.Trim
            If NewText.Length = 0 Then Exit Sub
            Dim strTranslated = NewText.ExtractTag("translated")
            If strTranslated.Length > 0 Then
                Dim i = NewText.IndexOf("<translated>")
                ' Only the text before the translated marker is kept; when the marker is at the
                ' very start, NewText is left as it is.
                If i > 0 Then NewText = Mid(NewText, 1, i).Trim
                If Translated.Length > 0 Then Translated &= vbCrLf
                Translated &= strTranslated
            End If
            If strText.Length > 0 Then strText &= vbCrLf
            strText &= NewText
            ' IsMarkDown can only switch from False to True here; it is never cleared by an
            ' append.
            If Not IsMarkDown Then IsMarkDown = ContainsMarkDown(strText)
            If Not IsOperator And NewText.IndexOf("@") > 1 And Email.Length = 0 Then
                Dim lstEmails = ExtractEmailAddresses(NewText, True)
                If lstEmails.Count > 0 Then Email = lstEmails(0)
            End If
            Continuation = True
        Catch
            SystemError("clsChat.Append", "")
        End Try
    End Sub

    ''' <summary>
    ''' When IsCurrent is False, the output is the long time for a line on ChatDate's day, otherwise
    ''' the short date and short time. When IsCurrent is True, the previous day gives the Yesterday
    ''' text plus HH:mm. Within the same year and under 7 days' difference the weekday name with
    ''' time is used, e.g. a line three days before ChatDate gives "Tuesday 14:05". A different year
    ''' gives only the long time. Errors fall back to the current time.
    ''' </summary>
    Public ReadOnly Property LineTime(ChatDate As DateTime, Optional IsCurrent As Boolean = False) As String
        Get
            Try
                If IsCurrent Then
                    If Dated.Date = ChatDate.Date Then
                        Return Dated.ToLongTimeString
                    ElseIf Dated.Date = ChatDate.Date.AddDays(-1) Then
                        Return TextStrings.Yesterday & " " & Dated.ToString("HH:mm")
                    ElseIf Dated.Year = ChatDate.Year Then
                        If DateDiff(DateInterval.Day, Dated.Date, ChatDate.Date) < 7 Then
                            Return Dated.ToString("dddd HH:mm")
                        Else
                            Return Dated.ToShortDateString & " " & Dated.ToShortTimeString
                        End If
                    Else
                        Return Dated.ToLongTimeString
                    End If
                Else
                    If Dated.Date = ChatDate.Date Then
                        Return Dated.ToLongTimeString
                    Else
                        Return Dated.ToShortDateString & " " & Dated.ToShortTimeString
                    End If
                End If
            Catch
                Return Now.ToLongTimeString
            End Try
        End Get
    End Property

    Public ReadOnly Property HasLinks As Boolean
        Get
            If Text.IndexOf("www.") <> -1 Then Return True
            If Text.IndexOf("http:") <> -1 Then Return True
            If Text.IndexOf("https:") <> -1 Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property HasEmails As Boolean
        Get
            Try
                Dim i = Text.IndexOf("@")
                If i > 2 AndAlso i < Text.Length - 2 AndAlso Text.IndexOf(".", i + 2) > i Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Produces one "date time: name Says: text" line per piece of Text. A name shorter than
    ''' NameLength is space-padded to exactly that width, e.g. "Ann" becomes "Ann" plus 5 spaces for
    ''' width 8; longer names are not cut.
    ''' </summary>
    Public Function LineAsText(TextStrings As clsChatHeaderTextStrings, NameLength As Integer) As String
        Try
            ' Splitting happens only on CR, and LF is then stripped from each piece, so CRLF and
            ' CR start new lines while an LF-only break just joins the two parts.
            Dim arrLines As List(Of String) = Strings.Split(Text, vbCr).ToList
            Dim strNameOrOperator = If(IsOperator, OperatorName, VisitorName)
            If strNameOrOperator.Length < NameLength Then
                strNameOrOperator &= StrDup(NameLength, " ")
                strNameOrOperator = Mid(strNameOrOperator, 1, NameLength)
            End If
            Dim sbWriter = New StringBuilder
            Dim strText As String = ""
            Dim i As Integer
            For Each strLine In arrLines
                i += 1
                strLine = strLine.Replace(vbCr, "")
                strLine = strLine.Replace(vbLf, "")
                If strLine.Length > 0 Then
                    ' The counter includes skipped empty pieces, so CRLF is omitted only after the
                    ' last piece of the split, not after the last written line.
                    strText = Dated.ToShortDateString & " " & Dated.ToShortTimeString & ": " & strNameOrOperator & " " & TextStrings.Says & ": " & strLine & If(i < arrLines.Count, vbCrLf, String.Empty)
                    sbWriter.Append(strText)
                End If
            Next
            Return sbWriter.ToString
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds markup as table rows by default or as divs when UseDivs is set. The result is either
    ''' a single closed-session notice row, or an operator or visitor wrapper holding a dateline and
    ''' a body. The body is a mailto link, a file link or image, or the text with inline links and
    ''' any translation. It can set IsTransferLine as a lasting side effect.
    ''' </summary>
    Public ReadOnly Property LineAsHTML(ChatDate As DateTime, TextStrings As clsChatHeaderTextStrings, Optional UseDivs As Boolean = False) As String
        Get
            Try
                Dim strReturn As String = ""
                Dim strLine As String = ""
                Dim strNameOrOperator As String = ""
                Dim strTopTag As String = ""
                Dim strDateLineStart As String = ""
                Dim strDateline As String = ""
                Dim strDateLineEnd As String = ""
                Dim strTextStart As String = ""
                Dim strTextEnd As String = ""
                ' In this property strNameOrOperator holds the opening tag of the operator text
                ' cell, not a name.
                If Not UseDivs Then
                    strDateLineStart = "     <tr><td class='says' style='padding-top:0;padding-bottom:0;margin:0;'>"
                    strDateLineEnd = "</td></tr>"
                    strTextStart = "     <tr><td class='linevisitor'>"
                    strTextEnd = "</td></tr>"
                    strNameOrOperator = "     <tr><td class='lineoperator'>"
                Else
                    strDateLineStart = "  <div class='says'>"
                    strDateLineEnd = "</div>"
                    strTextStart = "  <div class='linevisitor'>"
                    strTextEnd = "</div>"
                    strNameOrOperator = "  <div class='lineoperator'>"
                End If
                ' The exact visitor-closed literal is replaced by the encoded localized notice,
                ' and the line is marked as a transfer line from then on.
                If Text = "[VC] Visitor Closed Session" Then
                    strLine = HTMLEncode(TextStrings.VisitorClosedSession)
                    IsTransferLine = True
                End If
                ' An "[OP]" line mentioning a forced close is shown as the operator name followed
                ' by the localized closed-session text.
                If Mid(Text, 1, 4) = "[OP]" Then
                    If Text.Contains("Forced Closed Session") Then
                        strLine = HTMLEncode(OperatorName) & " " & HTMLEncode(TextStrings.OperatorClosedSession)
                        IsTransferLine = True
                    End If
                End If
                ' Non-server text gets inline links; server text is used as is, since its tags
                ' were stripped on assignment. Then LF becomes <br/>, CR is dropped, tabs become
                ' two non-breaking spaces, and each pair of spaces becomes one &nbsp;, so "a  b"
                ' becomes "a&nbsp;b".
                If Not IsLink And Not IsTransferLine Then
                    If Not IsServerMessage Then
                        strLine = Globals.HTMLLineInlineLinks(Text)
                    Else
                        strLine = Text
                    End If
                    strLine = strLine.Replace(vbLf, "<br/>")
                    strLine = strLine.Replace(vbCr, "")
                    strLine = strLine.Replace(vbTab, "&nbsp;&nbsp;")
                    strLine = strLine.Replace("  ", "&nbsp;")
                ElseIf IsTransferLine And strLine.Length = 0 Then
                    strLine = Text
                End If
                ' Transfer lines return at once as a single row or div using the non-current
                ' LineTime format, with no wrapper to close; in div mode server messages also get
                ' a bottom margin.
                If IsTransferLine Then
                    If Not UseDivs Then
                        Return " <tr class='linewrapclosed'><td>" & strLine & " " & LineTime(ChatDate) & "</td></tr>" & vbCrLf
                    Else
                        Return " <div class='linewrapclosed'" & IIf(IsServerMessage, " style='margin-bottom:10px;'", "").ToString & ">" & strLine & " " & LineTime(ChatDate) & "</div>" & vbCrLf
                    End If
                Else
                    If IsOperator Then
                        If Not UseDivs Then
                            strTopTag = " <tr>" & vbCrLf &
                                        "   <td>" & vbCrLf &
                                        "    <table class='linewrapoperator' cellspacing='0' cellpadding='0'>" & vbCrLf
                        Else
                            strTopTag = " <div class='linewrapoperator'>" & vbCrLf
                        End If
                    Else
                        If Not UseDivs Then
                            strTopTag = " <tr>" & vbCrLf &
                                        "   <td>" & vbCrLf &
                                        "    <table class='linewrapvisitor' cellspacing='0' cellpadding='0'>" & vbCrLf
                        Else
                            strTopTag = " <div class='linewrapvisitor'>" & vbCrLf
                        End If
                    End If
                    ' IsEmail takes precedence over IsLink, and its dateline always uses
                    ' VisitorName, even for operator lines.
                    If IsEmail Then
                        strDateline = strDateLineStart & HTMLEncode(VisitorName) & " " & LineTime(ChatDate) & strDateLineEnd
                        strLine = strTextStart & "<a href='mailto:" & HTMLEncode(Email) & "'>" & HTMLEncode(Email) & "</a>" & strTextEnd
                    ElseIf IsLink Then
                        Dim strURL = FileURL
                        ' The isop parameter is added only to the img src; the alt text and the
                        ' anchor href keep the unmodified FileURL.
                        If strURL.Contains("document.aspx?") AndAlso Not strURL.Contains("&isop=") Then strURL &= "&isop=true"
                        strDateline = strDateLineStart & IIf(IsOperator, HTMLEncode(OperatorName), HTMLEncode(VisitorName)).ToString & " " & HTMLEncode(TextStrings.UploadedAFile) & " " & LineTime(ChatDate) & strDateLineEnd
                        ' The extension comes from the last four characters of the display text
                        ' with a leading dot removed. For example, "photo.png" gives "png" and
                        ' "pic.jpeg" gives "jpeg". Listed image types render inline plus a link;
                        ' anything else renders only the link.
                        Dim strImageExt = Right(Text, 4)
                        If Left(strImageExt, 1) = "." Then strImageExt = Mid(strImageExt, 2)
                        Select Case strImageExt.ToLower
                            Case "jpg", "jpeg", "png", "gif", "tif", "tiff", "bmp", "ico"
                                strLine = IIf(IsOperator, strNameOrOperator, strTextStart).ToString & vbCrLf &
                                          "   <div class='imagecontainer'>" & vbCrLf &
                                          "    <img src='" & HTMLEncode(strURL) & "' alt='" & HTMLEncode(FileURL) & "' class='image'>" & vbCrLf &
                                          "   </div>" & vbCrLf &
                                          "   <a href='" & HTMLEncode(FileURL) & "' target='_blank'>" & HTMLEncode(Text) & "</a>" & vbCrLf &
                                          "  " & IIf(IsOperator, strTextEnd, strTextEnd).ToString
                            Case Else
                                strLine = IIf(IsOperator, strNameOrOperator, strTextStart).ToString &
                                          "<a href='" & HTMLEncode(FileURL) & "' target='_blank'>" & HTMLEncode(Text) & "</a>" & IIf(IsOperator, strTextEnd, strTextEnd).ToString
                        End Select
                    Else
                        ' The translation is shown for both operator and visitor lines, even
                        ' though LocalLanguageText ignores it for operators.
                        If Translated.Length > 0 Then
                            strLine &= "<br/><span class='linetranslated'>(" & HTMLEncode(Translated) & ")</span>"
                        End If
                        If IsOperator Then
                            strDateline = strDateLineStart & HTMLEncode(OperatorName) & " " & LineTime(ChatDate) & strDateLineEnd
                            strLine = strNameOrOperator & strLine & strTextEnd
                        Else
                            ' Visitor lines that left a message insert the LeftMessage text
                            ' between the name and the time.
                            strDateline = strDateLineStart & HTMLEncode(VisitorName) & " " & IIf(IsLeftMessage, TextStrings.LeftMessage & " ", "").ToString & " " & LineTime(ChatDate) & strDateLineEnd
                            strLine = strTextStart & strLine & strTextEnd
                        End If
                    End If
                End If
                ' Every non-transfer result is wrapper opener, dateline, body, and then closers
                ' matching the mode: nested table, cell and row, or a single div.
                If strDateline.Length > 0 Then strDateline &= vbCrLf
                strReturn = strTopTag & strDateline & strLine & vbCrLf
                If Not UseDivs Then
                    strReturn &= "    </table>" & vbCrLf & "   </td>" & vbCrLf & " </tr>" & vbCrLf
                Else
                    strReturn &= " </div>" & vbCrLf
                End If
                Return strReturn
            Catch
                SystemError("clsChatLine.LineAsHTML", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Takes the first character of up to three space-separated words, upper-cased, e.g. "mary ann
    ''' lee smith" gives "MAL"; a single word gives one letter. The result is cached, so later
    ''' VisitorName changes are ignored, while an empty name returns "" and is retried on every
    ''' read.
    ''' </summary>
    Public ReadOnly Property VisitorInitials As String
        Get
            If strInitials.Length > 0 Then Return strInitials
            If VisitorName.Length > 0 Then
                If VisitorName.IndexOf(" ") > 0 Then
                    For Each strPart In VisitorName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        strInitials &= strPart(0)
                        If strInitials.Length = 3 Then Exit For
                    Next
                Else
                    strInitials = VisitorName(0)
                End If
                strInitials = strInitials.ToUpper
            End If
            Return strInitials
        End Get
    End Property

    ''' <summary>
    ''' Tokenised once from LocalLanguageText and shared with ContainsCannedKeyword. If Tokenise
    ''' throws, this call returns Nothing but the empty list assigned just before stays cached, so
    ''' later calls return that empty list.
    ''' </summary>
    Public ReadOnly Property KeyWords As List(Of clsChatKeyword)
        Get
            Try
                If strKeywords Is Nothing Then
                    strKeywords = New List(Of clsChatKeyword)
                    strKeywords = Globals.Tokenizer.Tokenise(Nothing, LocalLanguageText, "", "", False)
                End If
                Return strKeywords
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as KeyWords using the stemming tokenizer; IsQuestion and IsNotQuestion
    ''' depend on this list.
    ''' </summary>
    Public ReadOnly Property KeywordsStemmed As List(Of clsChatKeyword)
        Get
            Try
                If strKeywordsStemmed Is Nothing Then
                    strKeywordsStemmed = New List(Of clsChatKeyword)
                    strKeywordsStemmed = Globals.Tokenizer.TokeniseAndStem(LocalLanguageText)
                End If
                Return strKeywordsStemmed
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The keyword is lower-cased and trimmed, and the first word that is exactly equal decides the
    ''' result through its HasCannedResponse flag; the comparison is case-sensitive.
    ''' </summary>
    Public ReadOnly Property ContainsCannedKeyword(Keyword As String) As Boolean
        Get
            Try
                If strKeywords Is Nothing Then
                    strKeywords = New List(Of clsChatKeyword)
                    strKeywords = Globals.Tokenizer.Tokenise(Nothing, LocalLanguageText, "", "", False)
                End If
                Keyword = Keyword.ToLower.Trim
                For Each objWord In strKeywords
                    If objWord.Word = Keyword Then Return objWord.HasCannedResponse
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' While IsUpdated is True, every call re-tokenises and replaces the list shared with KeyWords
    ''' and ContainsCannedKeyword.
    ''' </summary>
    Public ReadOnly Property ContainsAnyCannedKeywords As Boolean
        Get
            Try
                If strKeywords Is Nothing Or IsUpdated Then
                    strKeywords = New List(Of clsChatKeyword)
                    strKeywords = Globals.Tokenizer.Tokenise(Nothing, LocalLanguageText, "", "", False)
                End If
                For Each objWord In strKeywords
                    If objWord.HasCannedResponse Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes one record: a yyyy-MM-dd HH:mm:ss timestamp, a tab, the encrypted text, a tab, Y or N
    ''' for the operator flag, then CRLF. Link lines are wrapped in the Link/URL/Name markup the
    ''' Text setter looks for. Only the stored text is written, not the translation.
    ''' </summary>
    Public ReadOnly Property CacheLine As String
        Get
            Dim strLine = strText
            If IsLink Then strLine = "<Link><URL>" & FileURL & "</URL><Name>" & strLine & "</Name></Link>"
            Return Dated.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & StringEncryptor.EncryptString(strLine) & vbTab & IIf(IsOperator, "Y", "N").ToString & vbCrLf
        End Get
    End Property
End Class

''' <summary>
''' A token from the tokenizer: the word, a count, whether a canned response exists for it, and an
''' optional stemmed form.
''' </summary>
Public Class clsChatKeyword
    Public Word As String = ""
    Public Count As Integer
    Public HasCannedResponse As Boolean
    Private strStemmed As String = ""

    Public Sub New()
        ' intentionally blank
    End Sub

    ''' <summary>
    ''' Returns the word itself until a stem is set; setting an empty string restores that fallback.
    ''' </summary>
    Public Property WordStemmed As String
        Get
            If strStemmed.Length > 0 Then Return strStemmed
            Return Word
        End Get
        Set(value As String)
            strStemmed = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property in which the stored Word and then the stem act as Like patterns
    ''' against the input, so a Word of "pric*" matches "price" and "pricing". Each % in the input
    ''' becomes a ? character first. With no stem set, an empty input matches the empty pattern, and
    ''' a Nothing input throws and yields False.
    ''' </summary>
    Default Public ReadOnly Property Matches(MatchWord As String) As Boolean
        Get
            Try
                MatchWord = MatchWord.Replace("%", "?")
                If MatchWord Like Word Then Return True
                If MatchWord Like strStemmed Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

End Class
End Namespace
