' Models canned chat responses as nodes of a parent/child tree, and carries their fields to and
' from XML through a separate update class. Setting Subject classifies it as a bracketed regular
' expression, a wildcard pattern or plain text, and fills the normalized text, regex flag,
' wildcard cache and token lists that SubjectMatchesChatLine later reads. Setting Response builds
' a keyword dictionary from the response, the current Subject and the current Keywords string, so
' Subject and Keywords must be set before Response for their words to be included. The Contains
' members search that text and those keywords, and SubjectMatchesChatLine scores how well the
' subject fits an incoming chat line. CompareTo orders nodes by the numeric Key built from
' ParentID and ID.
Imports System.Text.RegularExpressions

Namespace SyveLor

Public Class clsCannedResponse
    Implements IComparable(Of clsCannedResponse)

    Public ID As String = ""
    Public ParentID As String = ""
    Public SkillID As String = ""
    Public SiteKeys As String = ""
    Public CreatedByUser As String = ""
    Public Attachments As String = ""
    Public Dated As Date
    ''' <summary>
    ''' HasChildren is a plain flag kept by callers; ContainsChildrenContains only looks at Children
    ''' when it is True, whatever the list holds.
    ''' </summary>
    Public HasChildren As Boolean
    Public NodeAdded As Boolean
    Public IsRoot As Boolean
    Public IsNew As Boolean
    Public IsNewWaitingUpdate As Boolean
    Public IsEdited As Boolean
    Public IsBeingEdited As Boolean
    Public IsTreeExpanded As Boolean
    Public IsMyCanned As Boolean
    Public SentCount As Integer
    Public SentLast As Date
    Private strKeywords As String = ""
    Private strResponse As String = ""
    Private strSubject As String = ""
    Private strSubjectNormalized As String = ""
    ''' <summary>
    ''' Holds the subject text between the outer square brackets when the subject is a regular
    ''' expression, and is empty otherwise; it is set as a side effect of reading SubjectHasRegEx.
    ''' </summary>
    Private strSubjectRegEx As String = ""


    Private MyParent As clsCannedResponse
    Private myChildren As New List(Of clsCannedResponse)

    Private siteList As List(Of String)

    ''' <summary>
    ''' Keyed by word; entries are added but never removed, so words from earlier Response values
    ''' stay after the text changes or is blanked.
    ''' </summary>
    Private ReadOnly kwDictionary As New Dictionary(Of String, clsChatKeyword)
    ''' <summary>
    ''' Both stay Nothing until a non-regex Subject is set; readers rely on their Try blocks or
    ''' rebuild them.
    ''' </summary>
    Private kwListSubject As List(Of clsChatKeyword)
    Private kwListSubjectStemmed As List(Of clsChatKeyword)

    Private blnHasResponse As Boolean
    ''' <summary>
    ''' Cache flag for SubjectHasWildCards, cleared by the Subject setter so the next read
    ''' re-examines the new subject.
    ''' </summary>
    Private blnSubjectWildCardsChecked As Boolean
    Private blnSubjectHasWildCards As Boolean
    Private blnSubjectHasRegEx As Boolean

    ''' <summary>
    ''' The site list is split from SiteKeys once, on first read, and cached, so later changes to
    ''' SiteKeys are not seen. Matching is exact and case-sensitive with untrimmed entries: for
    ''' SiteKeys "A, B", "A" is found but "B" is not, because the stored entry is " B".
    ''' </summary>
    Default Public ReadOnly Property AvailableForSite(SiteKey As String) As Boolean
        Get
            Try
                If siteList Is Nothing Then
                    siteList = New List(Of String)
                    siteList = SiteKeys.Split(","c).ToList
                End If
                Return siteList.Contains(SiteKey)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property HasAttachments As Boolean
        Get
            If Attachments.Length > 0 Then Return True Else Return False
        End Get
    End Property

    Public ReadOnly Property ResponseOrSubject As String
        Get
            If strResponse.Length > 0 Then Return strResponse Else Return Subject
        End Get
    End Property

    Public ReadOnly Property SubjectOrResponse As String
        Get
            If Subject.Length > 0 Then Return Subject.Compress() Else Return strResponse
        End Get
    End Property

    Public Property Children As List(Of clsCannedResponse)
        Get
            Return myChildren
        End Get
        Set(value As List(Of clsCannedResponse))
            myChildren = value
        End Set
    End Property

    Public Property Parent As clsCannedResponse
        Get
            Return MyParent
        End Get
        Set(value As clsCannedResponse)
            MyParent = value
        End Set
    End Property

    Public ReadOnly Property Key As String
        Get
            ' Left-pads each ID to five characters and joins them, then drops hyphens; ParentID
            ' "12" and ID "345" give "0001200345". A longer ID keeps only its last five
            ' characters.
            Return (Right("00000" & ParentID, 5) & Right("00000" & ID, 5)).Replace("-", "")
        End Get
    End Property

    Public Property Response As String
        Get
            Return strResponse
        End Get
        Set(value As String)
            ' Compares before trimming, so assigning " x " over a stored "x" still runs the
            ' update; the stored value is always trimmed.
            If value <> strResponse Then
                strResponse = value.Trim
                If strResponse.Length > 0 Then
                    blnHasResponse = True
                    ' The keyword dictionary is built from the Subject and Keywords values current
                    ' at this moment.
                    SetKeywordsFromResponse()
                Else
                    ' The flag clears, but keywords already in the dictionary are kept.
                    blnHasResponse = False
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ResponseNotBlank As Boolean
        Get
            Return blnHasResponse
        End Get
    End Property

    Public Property Subject As String
        Get
            Return strSubject
        End Get
        Set(value As String)
            Try
                If value <> strSubject Then
                    blnSubjectWildCardsChecked = False
                    strSubject = value.Trim
                    ' The value is unused, but the read sets blnSubjectHasRegEx, strSubjectRegEx
                    ' and the wildcard cache, which the branch below and SubjectMatchesChatLine
                    ' depend on.
                    Dim wc = SubjectHasWildCards
                    If blnSubjectHasRegEx = False Then
                        strSubjectNormalized = Tokenizer.Normalize(strSubject)
                        kwListSubject = Tokenizer.Tokenise(Nothing, strSubjectNormalized, "", "", False)
                        kwListSubjectStemmed = Tokenizer.TokeniseAndStem(strSubjectNormalized)
                    Else
                        ' For a regex subject only the bracket-free pattern is normalized; the
                        ' token lists keep whatever an earlier plain subject produced, or stay
                        ' Nothing.
                        strSubjectNormalized = Tokenizer.Normalize(strSubjectRegEx)
                    End If
                End If
            Catch
                ' If tokenizing fails, the raw trimmed subject is used as the normalized text.
                strSubjectNormalized = strSubject
            End Try
        End Set
    End Property

    Public ReadOnly Property SubjectNormalized As String
        Get
            Return strSubjectNormalized
        End Get
    End Property

    Public ReadOnly Property SubjectKeywords As String
        Get
            Try
                Dim tmpString = ""
                ' With no token list, For Each on Nothing throws and the catch returns an empty
                ' string.
                For Each kw In kwListSubject
                    tmpString &= kw.Word & " "
                Next
                Return tmpString.Trim
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property SubjectHasWildCards As Boolean
        Get
            Try
                If blnSubjectWildCardsChecked Then Return blnSubjectHasWildCards
                If SubjectHasRegEx = False Then
                    ' %, * and # mark a subject as a wildcard pattern; a regex subject is never
                    ' treated as wildcard even if it holds these characters.
                    If strSubject.Contains("%") Or strSubject.Contains("*") Or strSubject.Contains("#") Then
                        blnSubjectHasWildCards = True
                    Else
                        blnSubjectHasWildCards = False
                    End If
                Else
                    blnSubjectHasWildCards = False
                End If
                blnSubjectWildCardsChecked = True
                Return blnSubjectHasWildCards
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property SubjectHasRegEx As Boolean
        Get
            Try
                ' "And" evaluates both sides, so an empty subject makes the second Mid start at 0,
                ' which throws and lands in the catch as False. "[ab+c]" sets strSubjectRegEx to
                ' "ab+c".
                If Mid(strSubject, 1, 1) = "[" And Mid(strSubject, strSubject.Length, 1) = "]" Then
                    blnSubjectHasRegEx = True
                    strSubjectRegEx = Mid(strSubject, 2)
                    strSubjectRegEx = Mid(strSubjectRegEx, 1, strSubjectRegEx.Length - 1)
                Else
                    blnSubjectHasRegEx = False
                    strSubjectRegEx = ""
                End If
                Return blnSubjectHasRegEx
            Catch
                blnSubjectHasRegEx = False
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property SubjectKeywordsStemmed As String
        Get
            Try
                Dim tmpString = ""
                For Each kw In kwListSubjectStemmed
                    tmpString &= kw.Word & " "
                Next
                Return tmpString.Trim
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property ResponseKeywords As String
        Get
            Try
                Dim tmpString = ""
                For Each kw In kwDictionary
                    tmpString &= kw.Value.Word & " "
                Next
                Return tmpString.Trim
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Merges tokens from response and subject, then the manual Keywords, into kwDictionary; the
    ''' first entry for each word wins, and manual keywords only get a new entry with Count 1 when
    ''' the word is absent.
    ''' </summary>
    Private Sub SetKeywordsFromResponse()
        Try
            Dim kwList = Tokenizer.Tokenise(Nothing, strResponse & " " & strSubject, "", "", False)
            For Each kw In kwList
                If kwDictionary.ContainsKey(kw.Word) = False Then
                    kwDictionary.Add(kw.Word, kw)
                End If
            Next
            If strKeywords.Length > 0 Then
                ' Spaces and commas both separate keywords: "Refund, Return policy" becomes
                ' "refund", "", "return", "policy", and the empty piece is skipped below.
                Dim kwList2 = strKeywords.ToLower.Trim.Replace(" ", ",").Split(","c).ToList
                For Each kw In kwList2
                    If kw.Length > 0 Then
                        If kwDictionary.ContainsKey(kw) = False Then
                            Dim chatKeyword = New clsChatKeyword
                            chatKeyword.Word = kw
                            chatKeyword.Count = 1
                            kwDictionary.Add(kw, chatKeyword)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Call SystemError("clsCannedResponse.SetKeywordsFromResponse", "")
        End Try
    End Sub

    Public Property Keywords As String
        Get
            Return strKeywords
        End Get
        Set(value As String)
            ' Only stores the text; the dictionary picks it up the next time Response changes.
            If value <> strKeywords Then
                strKeywords = value.Trim
            End If
        End Set
    End Property

    ''' <summary>Determines whether the response text contains the search text</summary>
    ''' <param name="SearchText">Text to look for</param>
    Public Function Contains(SearchText As String) As Boolean
        Try
            ' A Nothing search text makes IndexOf throw, which is logged and gives False.
            If strResponse.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
            Return False
        Catch
            Call SystemError("clsCannedResponse.Contains", "")
            Return False
        End Try
    End Function

    Public ReadOnly Property ContainsKeyword(Keyword As String) As Boolean
        Get
            Try
                Keyword = Keyword.Trim.ToLower
                If Keyword.Length = 0 Then Return False
                ' The lookup uses the dictionary's default comparer, so the lowercased keyword
                ' must match the stored word's case exactly.
                Return kwDictionary.ContainsKey(Keyword)
            Catch
                Call SystemError("clsCannedResponse.ContainsKeyword", "")
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Determines whether any keyword STARTS with the supplied fragment
    ''' </summary>
    ''' <param name="Keyword">Keyword we are looking for the start of</param>
    ''' <returns>True: At least one of the keywords starts with the supplied parameter</returns>
    Public ReadOnly Property ContainsKeywordBeginningWith(Keyword As String) As Boolean
        Get
            Try
                If Keyword Is Nothing Then Return False
                Keyword = Keyword.Trim.ToLower
                If Keyword.Length = 0 Then Return False
                If kwDictionary IsNot Nothing Then
                    If kwDictionary.Count > 0 Then
                        Dim l = Keyword.Length
                        For Each kw In kwDictionary
                            ' Prefix test against every dictionary word, using Mid so a word
                            ' shorter than the fragment just compares as itself.
                            If Mid(kw.Value.Word, 1, l) = Keyword Then Return True
                        Next
                    End If
                End If
                If strKeywords.Length > 0 Then
                    ' Only the first occurrence in the raw Keywords text is examined; ix is
                    ' 0-based and Mid is 1-based, so Mid(strKeywords, ix, 1) is the character just
                    ' before the match. For "tax,refund" and "ref", ix is 4 and that character is
                    ' ",", giving True.
                    Dim ix = strKeywords.IndexOf(Keyword, StringComparison.OrdinalIgnoreCase)
                    If ix >= 0 Then
                        If ix > 0 Then
                            If Mid(strKeywords, ix, 1) = "," Then
                                Return True
                            End If
                        Else
                            Return True
                        End If
                    End If
                End If
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property ContainsWord(Word As String) As Boolean
        Get
            Try
                Word = Word.Trim
                If Word.Length = 0 Then Return False
                If blnHasResponse = False Then Return False
                ' Only the first occurrence is tested, and only its end: ix becomes the 1-based
                ' position of the character after the match. In "Hello there." the word "there"
                ' gives 6+5+1 = 12, which is "." and matches, while "the" gives 10, "r", and
                ' fails. A match ending the text counts as True.
                Dim ix = strResponse.IndexOf(Word, StringComparison.OrdinalIgnoreCase)
                If ix >= 0 Then
                    ix += Word.Length + 1
                    If strResponse.Length >= ix Then
                        Dim szSeparator = Mid(strResponse, ix, 1)
                        Select Case szSeparator
                            Case " ", ",", ".", ";", ":", "?", ")", ">", "]", "'", """"
                                Return True
                            Case Else

                        End Select
                    Else
                        Return True
                    End If
                End If
                Return False
            Catch
                Call SystemError("clsCannedResponse.ContainsWord", "")
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property ContainsWords(Words As List(Of String)) As Boolean
        Get
            Try
                If blnHasResponse = False Then Return False
                If Words Is Nothing Then Return False
                ' Any word found ends the search with True; a Nothing entry throws, is logged and
                ' gives False.
                For Each szWord In Words
                    If szWord.Length > 0 Then
                        If ContainsWord(szWord) = True Then Return True
                    End If
                Next
            Catch
                Call SystemError("clsCannedResponse.ContainsWords", "")
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property ContainsChildrenContains(SearchTerm As String) As Boolean
        Get
            Try
                If SearchTerm.Trim.Length = 0 Then Return True 'Assume first letter typed in search box so show canned
                ' Terms are split on commas but not trimmed, so "a, b" searches for " b" with its
                ' space.
                Dim SearchList = SearchTerm.Split(","c).ToList
                For Each Term In SearchList
                    If Term.Length > 0 Then

                        '-- Compare against root CR
                        If blnHasResponse Then
                            If strResponse.IndexOf(Term, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                        End If
                        If strSubject.IndexOf(Term, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True

                        '-- Compare against each sub item
                        If HasChildren Then
                            ' Only direct children are searched, not their descendants.
                            For Each cr In Children
                                If cr.ResponseNotBlank Then
                                    If cr.Response.IndexOf(Term, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                        Return True
                                    End If
                                End If
                                If cr.Subject.IndexOf(Term, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                    Return True
                                End If
                            Next
                        End If

                    End If
                Next
                Return False
            Catch
                ' Unlike the other search members, a failure here reports a match, so the item
                ' stays visible.
                Return True
            End Try
        End Get
    End Property

    Public ReadOnly Property ContainsKeywords(KeyWords As List(Of String)) As Boolean
        Get
            Try
                If KeyWords Is Nothing Then Return False
                For Each w In KeyWords
                    If w.Length > 0 Then
                        If ContainsKeyword(w) = True Then Return True
                    End If
                Next
            Catch
                Call SystemError("clsCannedresponse.ContainsKeywords", "")
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property ContainsAllKeywords(KeyWords As List(Of String)) As Boolean
        Get
            Try
                If KeyWords Is Nothing Then Return False
                For Each w In KeyWords
                    If w.Length > 0 Then
                        If ContainsKeyword(w) = False Then Return False
                    End If
                Next
                ' Blank entries are ignored, so an empty list, or one of only blanks, counts as
                ' all matched.
                Return True
            Catch
                Call SystemError("clsCannedresponse.ContainsKeywords", "")
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Scores the subject against a chat line: 1000 for an exact normalized match, 999 for a regex
    ''' or wildcard match, otherwise the number of matched non-wildcard stemmed keywords, and 0 for
    ''' no match or no response text.
    ''' </summary>
    Public ReadOnly Property SubjectMatchesChatLine(ChatLine As clsChatLine) As Integer
        Get
            Try
                If blnHasResponse = False Then Return 0
                If blnSubjectHasRegEx Then
                    'Testing mode may build an invalid regular expression
                    Try
                        ' A regex subject returns here, so it is never scored on keywords; an
                        ' invalid pattern throws and scores 0.
                        If Regex.IsMatch(ChatLine.TextNormalized, strSubjectNormalized, RegexOptions.IgnoreCase) = True Then Return 999 Else Return 0
                    Catch
                        Return 0
                    End Try
                Else
                    '-- Exact match strSubject is not RegEx
                    If strSubjectNormalized.ToLower = ChatLine.TextNormalized Then Return 1000
                    '-- Strip ? and ! from incoming chat normalized text
                    Dim chatText = ChatLine.TextNormalized
                    ' The ? and ! stripping only feeds the wildcard test; the exact comparison
                    ' above uses the chat text unchanged, lowercasing only the subject side.
                    chatText = chatText.Replace("?", "")
                    chatText = chatText.Replace("!", "")
                    '-- Test wildcards first
                    If blnSubjectHasWildCards Then
                        Dim wildText = strSubjectNormalized
                        wildText = wildText.Replace("?", "")
                        ' After this rewrite the VB Like operator treats % as one character, * as
                        ' any run and # as one digit; any ? in the subject was removed first so it
                        ' cannot act as a wildcard itself.
                        wildText = wildText.Replace("%", "?")
                        Try
                            If chatText Like wildText Then Return 999
                        Catch
                            'Wildcard did not compile
                        End Try
                    End If
                End If

                ' Rebuilt from the raw Subject, not the normalized one, when the Subject setter
                ' never filled it.
                If kwListSubjectStemmed Is Nothing Then kwListSubjectStemmed = Tokenizer.TokeniseAndStem(Subject)

                If kwListSubjectStemmed IsNot Nothing Then

                    Dim chatPtr As Integer
                    If Not ChatLine.KeywordsStemmed Is Nothing Then

                        'Incoming line and Subject row contain the same number of keywords
                        If ChatLine.KeywordsStemmed.Count = kwListSubjectStemmed.Count Or blnSubjectHasWildCards Then

                            ' Keyword scoring only runs when both sides have the same count of
                            ' stemmed keywords, or the subject has wildcards; a subject of "reset
                            ' password" never scores against a three-keyword chat line.
                            Dim isMatched = True
                            Dim isOneMatch = False
                            Dim sc = 0
                            For Each kw In kwListSubjectStemmed
                                If chatPtr < ChatLine.KeywordsStemmed.Count Then
                                    isOneMatch = True
                                    ' Position by position, the subject keyword's default property
                                    ' is given the chat's stemmed word at the same index, and the
                                    ' first mismatch rejects the whole line.
                                    If kw(ChatLine.KeywordsStemmed(chatPtr).WordStemmed) = False Then
                                        isMatched = False
                                        Exit For
                                    Else
                                        ' Wildcard keywords can match but add nothing to the
                                        ' score.
                                        If kw.Word <> "*" And kw.Word <> "?" Then
                                            sc += 1
                                        End If
                                    End If
                                End If
                                chatPtr += 1
                            Next

                            If (isOneMatch) Then
                                If blnSubjectHasWildCards = True And isMatched = True Then
                                    ' With wildcards a chat line may hold more keywords than the
                                    ' subject, but not fewer.
                                    If ChatLine.KeywordsStemmed.Count < kwListSubjectStemmed.Count Then isMatched = False
                                End If
                            End If

                            ' Two plain keywords matched in order return 2, so keyword scores rank
                            ' below the 999 and 1000 match scores.
                            If isMatched Then Return sc

                        End If
                    End If
                End If

                Return 0

            Catch
                Return 0
            End Try
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overloads Function CompareTo(other As clsCannedResponse) As Integer Implements IComparable(Of clsCannedResponse).CompareTo
        Try
            If Key = other.Key Then Return 0
            ' Keys are ten digits, so they are compared as Long values, which hold any such key.
            ' A key that is not numeric makes the catch report the two items as equal.
            If CLng(Key) > CLng(other.Key) Then Return 1
            Return -1
        Catch
            Return 0
        End Try
    End Function

End Class

''' <summary>
''' Flat record of one canned response's fields for sending or receiving as XML; IDs are Integers
''' here, unlike the String IDs of clsCannedResponse.
''' </summary>
Public Class clsCannedUpdateInfo

    Public CannedID As Integer = 0
    Public ParentCannedID As Integer = 0
    Public SkillID As Integer = 0
    Public CreatedByUser As String = ""
    Public Dated As Date
    Public Subject As String = ""
    Public Content As String = ""
    Public Keywords As String = ""
    Public Attachments As String = ""
    Public SiteKeys As String = ""

    Public Sub New()
        ' A new record is stamped with the local time of its creation.
        Dated = Now()
    End Sub

    Public Property XML As String
        Get
            ' Builds a CannedResponse section with the ten fields, using the writer's compact
            ' output with blank tags turned off.
            Dim objXML As New clsXML
            objXML.EmitSmall = True
            objXML.EmitBlankTags = False
            objXML.XMLSectionStart("CannedResponse")
            objXML.Append(CannedID, "CannedID")
            objXML.Append(ParentCannedID, "ParentCannedID")
            objXML.Append(SkillID, "SkillID")
            objXML.Append(CreatedByUser, "CreatedByUser")
            objXML.Append(Dated, "Dated")
            objXML.Append(Subject, "Subject")
            objXML.Append(Content, "Content")
            objXML.Append(Keywords, "Keywords")
            objXML.Append(Attachments, "Attachments")
            objXML.Append(SiteKeys, "SiteKeys")
            objXML.XMLSectionEnd("CannedResponse")
            Return objXML.GetXML()
        End Get
        Set(value As String)
            Dim objXML As New clsXML
            ' Reads the same ten tag names the getter writes into the matching fields.
            objXML.XML = value
            objXML.Extract(CannedID, "CannedID")
            objXML.Extract(ParentCannedID, "ParentCannedID")
            objXML.Extract(SkillID, "SkillID")
            objXML.Extract(CreatedByUser, "CreatedByUser", False, False)
            objXML.Extract(Dated, "Dated")
            objXML.Extract(Subject, "Subject", False, False)
            objXML.Extract(Content, "Content", False, False)
            objXML.Extract(Keywords, "Keywords", False, False)
            objXML.Extract(Attachments, "Attachments", False, False)
            objXML.Extract(SiteKeys, "SiteKeys", False, False)
        End Set
    End Property
End Class

End Namespace
