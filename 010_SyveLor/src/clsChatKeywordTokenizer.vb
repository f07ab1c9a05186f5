Imports System.Text.RegularExpressions
Imports SyveLor.PorterStemmerAlgorithm

Namespace SyveLor

''' <summary>
''' Turns chat lines and canned responses into keywords (Globals.Tokenizer). Tokenise gives the
''' distinct words of a text with their counts, flagged where a canned response holds the word;
''' TokeniseAndStem gives the stemmed words in the order written, for matching a line against a
''' response subject word by word. Both leave out common words. Not the sentiment tokenizer.
''' </summary>
Public Class clsChatKeywordTokenizer

    Public CannedResponses As clsCannedResponses           'Looked up for HasCannedResponse
    Public ConnectedUsers As dctConnectedUsers             'Operators' names are never keywords
    ''' <summary>
    ''' Set while the canned responses are being loaded: their own text is tokenised then, and
    ''' the half-built collection is not asked about keywords.
    ''' </summary>
    Public PreparingCannedResponses As Boolean

    Private ReadOnly Stemmer As New PorterStemmer
    Private ReadOnly RegexWord As New Regex("[\p{L}\p{N}]+(?:['\-][\p{L}\p{N}]+)*")
    Private Contractions As Dictionary(Of String, String)

    ''' <summary>
    ''' Lower case on one line with single spaces, curly quotes made straight and contractions
    ''' written out ("what's" gives "what is"). Other punctuation stays, so regular expressions and
    ''' wildcards in response subjects keep working.
    ''' </summary>
    Public Function Normalize(Text As String) As String
        Try
            If String.IsNullOrEmpty(Text) Then Return ""
            Text = Text.Replace(ChrW(8216), "'").Replace(ChrW(8217), "'").Replace(ChrW(8220), """").Replace(ChrW(8221), """")
            Text = Text.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").ToLower
            Dim Words As New List(Of String)
            For Each Word As String In Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' Punctuation after a contraction stays after its expansion: "isn't?" gives "is not?".
                Dim Core As String = Word.TrimEnd("."c, ","c, "!"c, "?"c, ";"c, ":"c)
                Dim Expanded As String = Nothing
                If Core.Contains("'") AndAlso ContractionList.TryGetValue(Core, Expanded) Then Word = Expanded & Word.Substring(Core.Length)
                Words.Add(Word)
            Next
            Return String.Join(" ", Words)
        Catch ex As Exception
            SystemError("clsChatKeywordTokenizer.Normalize", "")
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Adds the words of Text to Keywords (a new list when Nothing) and returns it: a word already
    ''' there has its Count raised, a new one is added with its stem. Words of one character,
    ''' numbers, the visitor's and operators' names and, unless IncludeCommonWords, common words
    ''' are left out.
    ''' </summary>
    Public Function Tokenise(Keywords As List(Of clsChatKeyword), Text As String, VisitorName As String, OperatorName As String, IncludeCommonWords As Boolean) As List(Of clsChatKeyword)
        If Keywords Is Nothing Then Keywords = New List(Of clsChatKeyword)
        Try
            If String.IsNullOrEmpty(Text) Then Return Keywords
            Dim Names As HashSet(Of String) = NameWords(VisitorName, OperatorName)
            For Each m As Match In RegexWord.Matches(Normalize(Text))
                Dim Word As String = m.Value
                If Word.Length < 2 OrElse IsNumeric(Word) OrElse Names.Contains(Word) Then Continue For
                If Not IncludeCommonWords AndAlso IsCommonWord(Word) Then Continue For
                Dim Keyword As clsChatKeyword = Keywords.Find(Function(k) k.Word = Word)
                If Keyword Is Nothing Then
                    Keyword = New clsChatKeyword
                    Keyword.Word = Word
                    Keyword.Count = 1
                    Keyword.WordStemmed = Stem(Word)
                    If Not PreparingCannedResponses AndAlso CannedResponses IsNot Nothing Then Keyword.HasCannedResponse = CannedResponses.ContainsKeyWord(Word)
                    Keywords.Add(Keyword)
                Else
                    Keyword.Count += 1
                End If
            Next
        Catch ex As Exception
            SystemError("clsChatKeywordTokenizer.Tokenise", "")
        End Try
        Return Keywords
    End Function

    ''' <summary>
    ''' The stemmed words of Text in order, repeats kept, common words left out. A response
    ''' subject's wildcards survive as words of their own: "*" and "?" alone, "#" and "%" inside
    ''' a word, with "%" (one character) written as the Like pattern "?". So "ref %%%" gives
    ''' "ref" and "???", which matches the line "ref 123".
    ''' </summary>
    Public Function TokeniseAndStem(Text As String) As List(Of clsChatKeyword)
        Dim Keywords As New List(Of clsChatKeyword)
        Try
            If String.IsNullOrEmpty(Text) Then Return Keywords
            For Each Piece As String In Normalize(Text).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Word As String = Piece.Trim("."c, ","c, ";"c, ":"c, "!"c, "?"c, """"c, "'"c, "("c, ")"c)
                If Word.Length = 0 Then
                    If Piece = "*" OrElse Piece = "?" Then Word = Piece Else Continue For
                End If
                If IsCommonWord(Word) Then Continue For
                Word = Stem(Word).Replace("%", "?")
                Dim Keyword As New clsChatKeyword
                Keyword.Word = Word
                Keyword.WordStemmed = Word
                Keyword.Count = 1
                Keywords.Add(Keyword)
            Next
        Catch ex As Exception
            SystemError("clsChatKeywordTokenizer.TokeniseAndStem", "")
        End Try
        Return Keywords
    End Function

    ' Only plain words are stemmed; numbers and wildcard patterns stay as written.
    Private Function Stem(Word As String) As String
        For Each c As Char In Word
            If Not Char.IsLetter(c) Then Return Word
        Next
        Return Stemmer.stemTerm(Word)
    End Function

    ' The lower-case words of the visitor's and operators' names.
    Private Function NameWords(VisitorName As String, OperatorName As String) As HashSet(Of String)
        Dim Names As New HashSet(Of String)
        Dim AllNames As New List(Of String) From {VisitorName, OperatorName}
        If ConnectedUsers IsNot Nothing Then
            For Each User As clsConnectedUser In ConnectedUsers.Dictionary.Values
                AllNames.Add(User.FullName)
            Next
        End If
        For Each Name As String In AllNames
            If String.IsNullOrEmpty(Name) Then Continue For
            For Each m As Match In RegexWord.Matches(Name.ToLower)
                Names.Add(m.Value)
            Next
        Next
        Return Names
    End Function

    ''' <summary>
    ''' The contractions resource: comma-separated entries "contraction=expansion", e.g.
    ''' "can't=cannot". Read once.
    ''' </summary>
    Private ReadOnly Property ContractionList As Dictionary(Of String, String)
        Get
            If Contractions Is Nothing Then
                Dim List As New Dictionary(Of String, String)
                Try
                    For Each Entry As String In My.Resources.contractions.Split({","c, vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
                        Dim i As Integer = Entry.IndexOf("=")
                        If i > 0 Then List(Entry.Substring(0, i).Trim.ToLower) = Entry.Substring(i + 1).Trim.ToLower
                    Next
                Catch ex As Exception
                    SystemError("clsChatKeywordTokenizer.ContractionList", "")
                End Try
                Contractions = List
            End If
            Return Contractions
        End Get
    End Property

End Class

End Namespace
