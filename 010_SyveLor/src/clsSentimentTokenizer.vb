' Turns free text into a list of distinct, mostly stemmed word tokens with occurrence counts, plus
' separate tokens for e-mail domains and URL hosts. Tokenise drives the flow. It pulls e-mail
' addresses and URLs out of the raw input and normalises the text with Prepare. It marks the words
' after a negation word with a leading "!" through the first word CanNegate accepts, blanks common
' words and collapses runs of repeated letters. It then counts the remaining words, stems each one
' and merges them into Tokens through AddToken. NegateWords and NegateConjunctionWords must be set
' before Tokenise for any negation marking to happen. Tokens, TokensCount and Data are instance
' fields and are reset on each Tokenise call.
Imports System.Text.RegularExpressions
Imports System.Web
Imports SyveLor.PorterStemmerAlgorithm

Namespace SyveLor

    Public Class clsSentimentTokenizer

        ''' <summary>
        ''' Must be set before Tokenise; a Nothing value throws inside its Try, so Tokenise reports
        ''' through TokenError and returns 0.
        ''' </summary>
        Public InputText As String
        Public OutputText As String
        ''' <summary>
        ''' Nothing until AddToken stores the first token; each new distinct token grows the array
        ''' by one, and Tokenise copies its length into TokensCount.
        ''' </summary>
        Public Tokens() As structToken
        Public TokensCount As Integer
        Public LastError As String = ""
        ''' <summary>
        ''' Token is the stemmed word (prefixed with "!" when negated) or an e-mail or URL fragment;
        ''' UnStemmed is the word as counted before stemming, or the token itself when none is
        ''' given; Instances is the summed count.
        ''' </summary>
        Public Structure structToken
            Public Token As String
            Public UnStemmed As String
            Public Instances As Integer
        End Structure

        ''' <summary>
        ''' Working copy of InputText during Tokenise, overwritten on each call.
        ''' </summary>
        Private Data As String = ""
        Private blnRemoveNegationWords As Boolean = False
        Private blnRemoveEmails As Boolean = False
        Private blnRemoveURLs As Boolean = False

        ' Negation properties

        Private strNegateWordsList() As String
        Private strNegateWords As String = ""
        ''' <summary>UBound of strNegateWordsList.</summary>
        Private NegateWordsLastIndex As Integer = 0
        ''' <summary>
        ''' Words in this list make CanNegate return False, so Tokenise marks them with "!" but
        ''' keeps carrying the negation past them.
        ''' </summary>
        Private strNegateConjunctions As String = ""
        Private strNegateConjuctionsList() As String
        Private NegateConjunctionsLastIndex As Integer = 0

        ' Compiled Regular Expressions

        Private ReadOnly RegexRemoveDuplicateCharacters As New Regex("([a-z])\1{2,}")

        ' Matches

        Private RegexRemoveDuplicateMatch As Match

        ''' <summary>
        ''' When True, Tokenise skips the negation-marking step entirely, so no word gets a "!"
        ''' prefix.
        ''' </summary>
        Public Property RemoveNegationWords As Boolean
            Get
                Return blnRemoveNegationWords
            End Get
            Set(value As Boolean)
                blnRemoveNegationWords = value
            End Set
        End Property

        ''' <summary>
        ''' When True, extracted e-mail addresses are not turned into domain tokens; the extraction
        ''' itself still runs.
        ''' </summary>
        Public Property RemoveEmails As Boolean
            Get
                Return blnRemoveEmails
            End Get
            Set(value As Boolean)
                blnRemoveEmails = value
            End Set
        End Property

        ''' <summary>
        ''' When True, extracted URLs are not turned into host tokens.
        ''' </summary>
        Public Property RemoveURLs As Boolean
            Get
                Return blnRemoveURLs
            End Get
            Set(value As Boolean)
                blnRemoveURLs = value
            End Set
        End Property

        Public Property NegateWords As String
            Get
                Return strNegateWords
            End Get
            Set(value As String)
                ' Entries must be separated by exactly ", ", so "a,b" stays one entry. They are
                ' lower-cased to match Prepare's output. An empty value leaves the old array in
                ' place but sets the last index to 0, which stops lookups.
                strNegateWords = value.ToLower.Trim
                If strNegateWords.Length > 0 Then
                    strNegateWordsList = Split(strNegateWords, ", ")
                    NegateWordsLastIndex = UBound(strNegateWordsList)
                Else
                    NegateWordsLastIndex = 0
                End If
            End Set
        End Property

        ''' <summary>
        ''' Follows the same splitting, lower-casing and empty-value rules as NegateWords.
        ''' </summary>
        Public Property NegateConjunctionWords As String
            Get
                Return strNegateConjunctions
            End Get
            Set(value As String)
                strNegateConjunctions = value.ToLower.Trim
                If strNegateConjunctions.Length > 0 Then
                    strNegateConjuctionsList = Split(strNegateConjunctions, ", ")
                    NegateConjunctionsLastIndex = UBound(strNegateConjuctionsList)
                Else
                    NegateConjunctionsLastIndex = 0
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exact, case-sensitive linear search up to NegateWordsLastIndex, so callers must pass
        ''' lower-cased words as Prepare produces. With NegateWords = "Not, Never" the list is
        ''' {"not", "never"}; "not" matches, while "Not" or "not!" does not. Returns False when no
        ''' list has been set or the current text is empty.
        ''' </summary>
        Public Function IsNegateWord(ByVal Word As String) As Boolean

            If strNegateWordsList IsNot Nothing AndAlso strNegateWords.Length > 0 Then

                Dim x As Integer
                Dim blnFound As Boolean = False

                For x = 0 To NegateWordsLastIndex

                    If strNegateWordsList(x) = Word Then
                        blnFound = True
                        Exit For
                    End If

                Next x

                IsNegateWord = blnFound

            Else

                IsNegateWord = False

            End If

        End Function

        ''' <summary>
        ''' Same lookup as IsNegateWord, against the conjunction list.
        ''' </summary>
        Public Function IsNegateConjunction(ByVal Word As String) As Boolean

            If strNegateConjuctionsList IsNot Nothing AndAlso strNegateConjunctions.Length > 0 Then

                Dim x As Integer
                Dim blnFound As Boolean = False

                For x = 0 To NegateConjunctionsLastIndex

                    If strNegateConjuctionsList(x) = Word Then
                        blnFound = True
                        Exit For
                    End If

                Next x

                IsNegateConjunction = blnFound

            Else

                IsNegateConjunction = False

            End If

        End Function

        ''' <summary>
        ''' Rebuilds Tokens from InputText and returns the number of distinct tokens; returns 0 for
        ''' empty input or on any exception.
        ''' </summary>
        Public Function Tokenise() As Integer

            Try

                Tokens = Nothing
                TokensCount = 0

                If InputText.Length = 0 Then
                    Return 0
                End If

                Dim Position As Integer
                Dim f As Integer

                Dim Word As String = ""

                ' Initialise Porter Stemmer

                Dim objStemmer As New PorterStemmer

                Dim arrURLs As New List(Of String)
                Dim arrEmails As New List(Of String)

                Data = Me.InputText

                ' E-mail extraction runs only when the raw text contains "@", otherwise the list
                ' stays empty; URL extraction always runs. Both read the text before Prepare drops
                ' "@" and turns ":" and "/" into spaces.
                If Data.IndexOf("@") <> -1 Then
                    arrEmails = ExtractEmailAddresses(Data, True)
                End If

                arrURLs = ExtractURLs(Data, True)

                ' Everything after this works on lower-case text with punctuation reduced, so the
                ' word comparisons below assume lower case.
                Data = Prepare(Data)

                ' Splitting on single spaces relies on Prepare having collapsed runs of spaces;
                ' any empty entries left over are skipped by the length checks.
                Dim arrWords() As String = Data.Split(" "c)
                Dim MaximumPosition As Integer = arrWords.Count - 1
                Dim z As Integer
                Dim blnDone As Boolean = False
                Dim [Char] As String

                Dim arrSentimentWords() As String = Nothing
                Dim arrInstancesSentimentWords() As Integer = Nothing

                ' First pass: only words of 2 to 14 characters lose a leading "?" or "-" and may
                ' start a negation.
                For Position = 0 To MaximumPosition
                    arrWords(Position) = arrWords(Position).Trim
                    arrWords(Position) = arrWords(Position).Replace(" ", "")

                    If arrWords(Position).Length < 15 AndAlso arrWords(Position).Length > 1 Then

                        [Char] = Mid(arrWords(Position), 1, 1)
                        If [Char] = "?" OrElse [Char] = "-" Then
                            If arrWords(Position).Length > 1 Then
                                arrWords(Position) = Mid(arrWords(Position), 2)
                            Else
                                arrWords(Position) = ""
                            End If
                        End If

                        ' Work out if positions later in the phrase can be negated due to a negative word

                        If Position < MaximumPosition AndAlso Not blnRemoveNegationWords And arrWords(Position).Length > 1 Then

                            ' A negation word that is already marked does not start a new scope.
                            ' In "not not good" the second "not" becomes "!not" and "good" stays
                            ' unmarked.
                            If Not IsNegated(arrWords(Position)) AndAlso IsNegateWord(arrWords(Position)) Then

                                z = Position + 1
                                blnDone = False

                                ' Walks forward from the next word. Empty slots are skipped. Words
                                ' CanNegate rejects (vowel-less, numeric, containing digits, or
                                ' conjunctions) are marked and the walk continues. The first word
                                ' it accepts is marked and ends the walk. With "but" as a
                                ' conjunction, "not but good" gives "not", "!but", "!good". Words
                                ' already marked are not marked twice.
                                Do

                                    If arrWords(z).Length > 0 Then

                                        If CanNegate(arrWords(z)) Then

                                            If Not IsNegated(arrWords(z)) Then
                                                arrWords(z) = "!" & arrWords(z)
                                            End If

                                            blnDone = True

                                        Else

                                            If Not IsNegated(arrWords(z)) Then
                                                arrWords(z) = "!" & arrWords(z)
                                            End If

                                        End If

                                    End If

                                    ' The walk also stops after the last word.
                                    z += 1

                                Loop Until blnDone = True Or z > MaximumPosition

                            End If

                        End If

                    End If

                Next

                ' Common words are blanked only after marking, so they still take part in the
                ' negation walk; whether a marked form such as "!the" counts as common is left to
                ' IsCommonWord.
                For Position = 0 To MaximumPosition
                    If IsCommonWord(arrWords(Position)) Then
                        arrWords(Position) = ""
                    End If
                Next

                ' Second pass: words of 2 to 99 characters that are not numbers, dates or contain
                ' "@" have letter runs collapsed. If they are then under 25 characters with no
                ' digit, they are counted in the parallel word and count arrays.
                For Position = 0 To arrWords.Count - 1

                    If arrWords(Position).Length < 100 AndAlso arrWords(Position).Length > 1 Then

                        If Not IsNumeric(arrWords(Position)) And Not IsDate(arrWords(Position)) And arrWords(Position).IndexOf("@") = -1 Then

                            arrWords(Position) = RemoveRepeatedLetters(arrWords(Position))

                            If arrWords(Position).Length < 25 And Not HasNumber(arrWords(Position)) Then
                                AddToListIfNotInList(arrSentimentWords, arrInstancesSentimentWords, arrWords(Position))
                            End If

                            ' If there are hyphens, then make sure that individual words on either side are removed

                            If arrWords(Position).IndexOf("-") <> -1 Then

                                ' A hyphenated word with a vowel that is not negated also
                                ' contributes its parts of 2 to 19 characters with a vowel and no
                                ' digit, so "well-known" counts "well-known", "well" and "known".
                                If HasVowel(arrWords(Position)) And Not IsNegated(arrWords(Position)) Then

                                    Dim Word1() As String = arrWords(Position).Split("-"c)
                                    Dim k As Integer

                                    For k = 0 To Word1.Count - 1

                                        If Word1(k).Trim.Length > 1 And Word1(k).Length < 20 AndAlso Not IsNumeric(Word1(k)) And HasVowel(Word1(k)) And Not HasNumber(Word1(k)) Then
                                            AddToListIfNotInList(arrSentimentWords, arrInstancesSentimentWords, Word1(k).Trim)
                                        End If

                                    Next

                                End If

                            End If

                        End If

                    End If

                Next

                ' Third pass: each counted word is stemmed and merged into Tokens; distinct words
                ' that stem alike merge in AddToken and their counts add up.
                If arrSentimentWords IsNot Nothing Then

                    For f = 0 To arrSentimentWords.Count - 1

                        Word = arrSentimentWords(f)
                        Word = Word.Replace("'", "") ' Remove any apostrophes

                        If HasVowel(Word) And Not HasNumber(Word) Then

                            ' The "!" is taken off before stemming and put back after, so "!goods"
                            ' is stemmed as "goods" and stored as "!" plus the stem. blnDone is
                            ' reused here as the negation flag. Words failing the vowel or digit
                            ' check are stored unstemmed.
                            If IsNegated(Word) Then
                                blnDone = True
                                Word = Mid(Word, 2)
                            Else
                                blnDone = False
                            End If

                            Word = objStemmer.stemTerm(Word)

                            If blnDone = True Then
                                Word = "!" & Word
                            End If

                        End If

                        ' UnStemmed keeps the counted form, with any "!" and apostrophes, and the
                        ' count comes from the index-aligned count array.
                        Me.AddToken(Word, arrSentimentWords(f), arrInstancesSentimentWords(f))

                    Next

                End If

                ' Add any email addresses

                If Not blnRemoveEmails AndAlso arrEmails IsNot Nothing Then
                    ' Each address becomes its lower-cased domain, capped at 100 characters.
                    ' IndexOf gives the 0-based "@" position, so for "x@y" Position is 1 and Mid
                    ' from 3 keeps "y". An address starting with "@" is kept whole because
                    ' Position must be above 0.
                    For f = 0 To arrEmails.Count - 1

                        Word = arrEmails(f)
                        Word = Word.Trim.ToLower

                        Position = Word.IndexOf("@")

                        If Position > 0 Then
                            Word = Mid(Word, Position + 2)
                        End If

                        If Word.Length > 100 Then
                            Word = Mid(Word, 1, 100)
                        End If

                        Me.AddToken(Word, "", 1)

                    Next
                End If

                ' Add any URLs

                If Not blnRemoveURLs AndAlso arrURLs IsNot Nothing Then

                    For f = 0 To arrURLs.Count - 1

                        Word = arrURLs(f)
                        Word = Word.Trim.ToLower

                        Position = Word.IndexOf("?")

                        If Position > 0 Then
                            Word = Mid(Word, 1, Position)
                        End If

                        Position = Word.IndexOf("://")

                        ' With "://" at index 4, Mid from 8 starts on the first character after
                        ' the slashes.
                        If Position > 0 Then
                            Word = Mid(Word, Position + 4)
                        End If

                        If Word.Length > 5 Then
                            If Mid(Word, 1, 4) = "www." Then
                                Word = Mid(Word, 5)
                            End If
                        End If

                        ' Only a "/" after the first character cuts, keeping the host before the
                        ' path.
                        Position = Word.IndexOf("/")

                        If Position > 0 Then
                            Word = Mid(Word, 1, Position)
                        End If

                        If Word.Length > 100 Then
                            Word = Mid(Word, 1, 100)
                        End If

                        Me.AddToken(Word, "", 1)

                    Next
                End If

                If Tokens IsNot Nothing Then
                    TokensCount = Tokens.Count
                Else
                    TokensCount = 0
                End If

                objStemmer = Nothing

                Return TokensCount

            Catch

                ' Any exception records LastError and returns 0, leaving whatever Tokens were
                ' built so far; TokensCount stays 0 in that case.
                TokenError("Tokenise")
                Return 0

            End Try

        End Function

        ''' <summary>
        ''' Normalises text for tokenising and returns it. With PreserveLineFeedsAndCase set, the
        ''' text is not lower-cased or trimmed, line feeds become spaces rather than a "crlf" word,
        ''' and periods become spaces instead of a marker word. Returns "" on any exception, which
        ''' leaves Tokenise with no word tokens.
        ''' </summary>
        Public Function Prepare(ByVal Data As String, Optional ByVal PreserveLineFeedsAndCase As Boolean = False) As String

            Dim Position As Integer
            Dim blnReplace As Boolean
            Dim objEmoticon As clsEmoticon
            Dim arrChars() As Char
            Dim Loops As Integer

            Try

                If Not PreserveLineFeedsAndCase Then
                    Data = Data.ToLower.Trim
                    ' Line feeds become a standalone "crlf" word here, before the later step that
                    ' turns any remaining line breaks into spaces.
                    Data = Data.Replace(vbLf, " crlf ")
                    Data = Data.Replace(vbCr, " ")
                    Data = Data.Replace(vbTab, " ")
                End If

                ' Entity decoding happens after lower-casing, and any "&" it produces is turned
                ' into " and " further down.
                Data = HttpUtility.HtmlDecode(Data)

                ' Replace emoticons with their words

                For Each objEmoticon In Emoticons
                    ' Each emoticon found is replaced everywhere, even inside words, with its word
                    ' padded by spaces.
                    Position = Data.IndexOf(objEmoticon.Emoticon)
                    If Position <> -1 Then
                        Data = Data.Replace(objEmoticon.Emoticon, " " & objEmoticon.Word & " ")
                    End If
                Next

                ' Replace text terms only where they stand as whole words

                For Each objEmoticon In TextTerms
                    ' Text terms are replaced only if their first occurrence stands alone.
                    ' Mid(Data, Position, 1) is the character just before the match, and Position
                    ' + length + 1 is the character just after it. For "ab" in "x ab y", Position
                    ' is 2, the checks read the spaces at 1-based 2 and 5, and the term is
                    ' replaced. A match at the very end passes the after-check. Once accepted,
                    ' Replace changes every occurrence.
                    Position = Data.IndexOf(objEmoticon.Emoticon)
                    If Position <> -1 Then

                        blnReplace = True

                        If Position > 0 AndAlso Mid(Data, Position, 1) <> " " Then
                            blnReplace = False
                        End If

                        If blnReplace Then
                            Position = Position + objEmoticon.Emoticon.Length + 1
                            If Data.Length >= Position AndAlso Mid(Data, Position, 1) <> " " Then
                                blnReplace = False
                            End If
                        End If

                        If blnReplace Then
                            Data = Data.Replace(objEmoticon.Emoticon, " " & objEmoticon.Word & " ")
                        End If

                    End If
                Next

                If Data.Length > 0 Then

                    ' ReplaceUnicodeQuotes runs first so the characters it maps to an apostrophe
                    ' are then trimmed by RemoveQuotes along with plain ones.
                    ReplaceUnicodeQuotes(Data)
                    RemoveQuotes(Data, "'")
                    RemoveQuotes(Data, "`")
                    RemoveQuotes(Data, """")
                    ' Runs of "!", "-", "." and "?" shrink to one character, so "!!!" becomes a
                    ' single "!".
                    RemoveRepeatedChars(Data, "!")
                    RemoveRepeatedChars(Data, "-")
                    RemoveRepeatedChars(Data, ".")
                    RemoveRepeatedChars(Data, "?")

                    If Data.Contains(vbCrLf) Then
                        Data = Data.Replace(vbCrLf, " ")
                    End If

                    If Data.Contains(vbLf) Then
                        Data = Data.Replace(vbLf, " ")
                    End If

                    If Data.Contains(vbCr) Then
                        Data = Data.Replace(vbCr, " ")
                    End If

                    If Data.Contains("&") Then
                        Data = Data.Replace("&", " and ")
                    End If

                    ' Keep only letters, digits, white space and the punctuation handled below

                    arrChars = Data.ToCharArray
                    ' Everything but letters, digits, white space and . ; : \ / , ! ? - is dropped
                    ' here, including apostrophes and "@", so "don't" becomes "dont".
                    arrChars = Array.FindAll(arrChars, Function(c As Char) Char.IsLetterOrDigit(c) OrElse Char.IsWhiteSpace(c) OrElse c = "."c OrElse c = ";"c OrElse c = ":"c OrElse c = "\"c OrElse c = "/" OrElse c = ","c OrElse c = "!"c OrElse c = "?"c OrElse c = "-"c)
                    Data = New String(arrChars)

                    ' Spaces before ".", "!" and "?" are removed so the mark attaches to the word
                    ' before it.
                    If Data.IndexOf(" .") <> -1 Then
                        Data = Data.Replace(" .", ".")
                    End If

                    If Data.IndexOf(" ! ") <> -1 Then
                        Data = Data.Replace(" ! ", "! ")
                    End If

                    If Data.IndexOf(" ? ") <> -1 Then
                        Data = Data.Replace(" ? ", "? ")
                    End If

                    If Data.IndexOf(" ?") <> -1 Then
                        Data = Data.Replace(" ?", "?")
                    End If

                    If Data.IndexOf(" !") <> -1 Then
                        Data = Data.Replace(" !", "!")
                    End If

                    ' Commas, slashes, backslashes, semicolons and colons all become word breaks.
                    If Data.IndexOf(",") <> -1 Then
                        Data = Data.Replace(",", " ")
                    End If

                    ' Hyphens standing alone or at a word's edge become spaces, so only hyphens
                    ' inside words such as "well-known" survive for Tokenise's split.
                    If Data.IndexOf("-") <> -1 Then
                        Data = Data.Replace(" - ", " ")
                    End If

                    If Data.IndexOf(" -") <> -1 Then
                        Data = Data.Replace(" -", " ")
                    End If

                    If Data.IndexOf("- ") <> -1 Then
                        Data = Data.Replace("- ", " ")
                    End If

                    If Data.IndexOf("--") <> -1 Then
                        Data = Data.Replace("--", " ")
                    End If

                    If Data.IndexOf("/") <> -1 Then
                        Data = Data.Replace("/", " ")
                    End If

                    If Data.IndexOf("\") <> -1 Then
                        Data = Data.Replace("\", " ")
                    End If

                    If Data.IndexOf(";") <> -1 Then
                        Data = Data.Replace(";", " ")
                    End If

                    If Data.IndexOf(":") <> -1 Then
                        Data = Data.Replace(":", " ")
                    End If

                    ' By default each period becomes a standalone marker word; when preserving, it
                    ' becomes a plain space.
                    If Not PreserveLineFeedsAndCase Then
                        Data = Data.Replace(".", " aflstpa ")
                    Else
                        Data = Data.Replace(".", " ")
                    End If

                    If Data.Length > 1 Then

                        ' Each pass turns double spaces into single ones, roughly halving any run,
                        ' and the 100-pass cap bounds the loop.
                        If Data.IndexOf("  ") <> -1 Then
                            Do
                                Loops += 1
                                Data = Data.Replace("  ", " ")
                            Loop Until Data.IndexOf("  ") = -1 Or Loops = 100
                        End If

                        Data = Data.Trim

                    End If

                End If

                Return Data

            Catch

                TokenError("Prepare")
                Return ""

            End Try

        End Function

        ''' <summary>
        ''' Linear search on Token: a match adds Count to its Instances, otherwise the array grows
        ''' by one and the new entry gets Count. When tokens merge, the first UnStemmed seen stays;
        ''' an empty UnStemmed defaults to the token itself.
        ''' </summary>
        Private Sub AddToken(ByVal Word As String, Optional ByVal UnStemmed As String = "", Optional ByVal Count As Integer = 1)

            Try

                Dim Position As Integer

                Dim blnAdded As Boolean = False

                If Tokens IsNot Nothing Then
                    For Position = 0 To Tokens.Count - 1
                        If Tokens(Position).Token = Word Then
                            Tokens(Position).Instances += Count
                            blnAdded = True
                            Exit For
                        End If
                    Next
                End If

                If blnAdded = False Then

                    If Tokens IsNot Nothing Then
                        ' ReDim Preserve to Tokens.Count makes the new upper bound equal the old
                        ' length, adding exactly one slot at the end.
                        ReDim Preserve Tokens(Tokens.Count)
                    Else
                        ReDim Tokens(0)
                    End If

                    If UnStemmed.Length = 0 Then
                        UnStemmed = Word
                    End If

                    Position = Tokens.Count - 1
                    Tokens(Position).Token = Word
                    Tokens(Position).Instances = Count
                    Tokens(Position).UnStemmed = UnStemmed

                End If

            Catch

                TokenError("AddToken")

            End Try

        End Sub

        ''' <summary>
        ''' Checks only lower-case a, e, i, o and u, so "y" does not count and words like "shh"
        ''' fail; an exception, as from a Nothing word, counts as having a vowel.
        ''' </summary>
        Private Function HasVowel(ByVal Word As String) As Boolean

            Try

                If Word.IndexOf("a") <> -1 Then Return True
                If Word.IndexOf("e") <> -1 Then Return True
                If Word.IndexOf("i") <> -1 Then Return True
                If Word.IndexOf("o") <> -1 Then Return True
                If Word.IndexOf("u") <> -1 Then Return True

                Return False

            Catch
                Return True
            End Try

        End Function

        ''' <summary>
        ''' Checks only the digits 0 to 9; an exception counts as having a number, which keeps the
        ''' word out of the counted and stemmed paths.
        ''' </summary>
        Private Function HasNumber(ByVal Word As String) As Boolean

            Try

                If Word.IndexOf("0") <> -1 Then Return True
                If Word.IndexOf("1") <> -1 Then Return True
                If Word.IndexOf("2") <> -1 Then Return True
                If Word.IndexOf("3") <> -1 Then Return True
                If Word.IndexOf("4") <> -1 Then Return True
                If Word.IndexOf("5") <> -1 Then Return True
                If Word.IndexOf("6") <> -1 Then Return True
                If Word.IndexOf("7") <> -1 Then Return True
                If Word.IndexOf("8") <> -1 Then Return True
                If Word.IndexOf("9") <> -1 Then Return True

                Return False

            Catch
                Return True
            End Try

        End Function

        ''' <summary>
        ''' True for words a negation can end on. One leading "!" is ignored. The word must then
        ''' have a vowel, contain no digit, not be numeric and not be a negation conjunction. An
        ''' exception gives False.
        ''' </summary>
        Private Function CanNegate(ByVal Word As String) As Boolean

            Try

                If Mid(Word, 1, 1) = "!" Then
                    Word = Mid(Word, 2)
                End If

                If HasVowel(Word) = False Then Return False
                If IsNumeric(Word) = True Then Return False
                If Me.IsNegateConjunction(Word) = True Then Return False
                If Me.HasNumber(Word) = True Then Return False

                Return True

            Catch
                Return False
            End Try

        End Function

        Private Function IsNegated(ByVal Word As String) As Boolean

            Try
                ' A lone "!" is not a negated word; at least one character must follow it.
                If Word.Length > 1 AndAlso Mid(Word, 1, 1) = "!" Then Return True
                Return False
            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Collapses any run of three or more identical lower-case letters a to z down to two,
        ''' using the regex that matches a letter followed by at least two copies of itself. Each
        ''' pass shortens the first run found, and Replace applies that to every identical run, so
        ''' "yesss" becomes "yess". At most 28 passes run. Words under 3 characters are returned as
        ''' is. The match is kept in the instance field RegexRemoveDuplicateMatch.
        ''' </summary>
        Private Function RemoveRepeatedLetters(ByVal Word As String) As String

            Try

                Dim s As Integer

                If Word.Length < 3 Then Return Word

                Do

                    RegexRemoveDuplicateMatch = RegexRemoveDuplicateCharacters.Match(Word)

                    If RegexRemoveDuplicateMatch.Success Then
                        ' Mid(..., 1, 2) keeps the first two letters of the matched run.
                        Word = Word.Replace(RegexRemoveDuplicateMatch.Value, Mid(RegexRemoveDuplicateMatch.Value, 1, 2))
                    End If

                    s += 1

                Loop Until RegexRemoveDuplicateMatch.Success = False Or s > 27

                Return Word

            Catch
                Return Word
            End Try

        End Function

        ''' <summary>
        ''' Strips the quote character only at word edges: before or after a space and before "!" or
        ''' "?", so an inner apostrophe as in "don't" is left. Always returns True; errors are
        ''' ignored.
        ''' </summary>
        Private Function RemoveQuotes(ByRef Data As String, ByVal QuoteChar As String) As Boolean

            On Error Resume Next

            If Data.IndexOf(QuoteChar) <> -1 Then
                Data = Data.Replace(QuoteChar & " ", " ")
                Data = Data.Replace(" " & QuoteChar, " ")
                Data = Data.Replace(QuoteChar & "!", "!")
                Data = Data.Replace(QuoteChar & "?", "?")
            End If

            Return True

        End Function

        ''' <summary>
        ''' Maps the four listed code points to an apostrophe in Data; always returns True.
        ''' </summary>
        Private Function ReplaceUnicodeQuotes(ByRef Data As String) As Boolean

            On Error Resume Next

            Data = Data.Replace(ChrW(8216), "'").Replace(ChrW(8217), "'").Replace(ChrW(8220), "'").Replace(ChrW(8221), "'")

            Return True

        End Function


        ''' <summary>
        ''' Reduces any run of Character to one by replacing each doubled pair until none remains,
        ''' so "!!!!!" goes to "!!!", then "!!", then "!". Returns False only on exception.
        ''' </summary>
        Private Function RemoveRepeatedChars(ByRef Data As String, ByVal Character As String) As Boolean

            Try

                Dim Sentence As String
                Dim Position As Integer = -1

                Sentence = Character & Character

                If Data.IndexOf(Sentence) <> -1 Then

                    Do

                        Data = Data.Replace(Sentence, Character)
                        Position = Data.IndexOf(Sentence)

                    Loop Until Position = -1

                End If

                Return True

            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Counts Word in the caller's parallel arrays, which are ByRef so their growth reaches
        ''' Tokenise. An existing entry has its count raised by one, and a new word is appended with
        ''' count 1. Returns the word array's length, or 0 on error.
        ''' </summary>
        Private Function AddToListIfNotInList(ByRef Array As String(), ByRef InstanceArray As Integer(), ByVal Word As String) As Integer

            Try

                Dim Position As Integer
                Dim Found As Boolean

                If Array IsNot Nothing Then
                    For Position = 0 To Array.Count - 1
                        If Array(Position) = Word Then
                            InstanceArray(Position) += 1
                            Found = True
                            Exit For
                        End If
                    Next
                End If

                If Found = False Then
                    If Array IsNot Nothing Then
                        ReDim Preserve Array(Array.Count)
                        ReDim Preserve InstanceArray(Array.Count)
                    Else
                        ReDim Array(0)
                        ReDim InstanceArray(0)
                    End If
                    Array(Array.Count - 1) = Word
                    InstanceArray(Array.Count - 1) = 1
                End If

                Return Array.Count

            Catch
                TokenError("AddToListIfNotInList")
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Inside a Catch block Err describes the caught exception, so LastError carries its
        ''' message plus the procedure name before it is handed to SystemError.
        ''' </summary>
        Private Sub TokenError(ByVal FromProc As String)

            LastError = Err.Description & " From " & FromProc
            SystemError(FromProc, LastError)

        End Sub


    End Class

End Namespace
