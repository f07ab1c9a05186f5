' Scores a piece of text from 1 (most negative) to 100 (most positive), and returns 0 for text
' with no tokens or on error. Analyse loads the generic word lists from resources on first use,
' hands the text to the Tokenizer and fills BayesList with one entry per token. ScoreToken and
' GenericScore give each token a score where below 0.5 means positive and above means negative; a
' leading "!" flips polarity and unmatched words are zeroed out. The tokens farthest from 0.5 are
' then combined with a naive-Bayes-style product and inverted into the final score. BayesList and
' Tokenizer are per-instance state reset by every Analyse call, so concurrent calls on one
' instance share and overwrite them.
Namespace SyveLor
    Public Class clsSentiment

        ''' <summary>
        ''' These flags are copied onto the Tokenizer at the start of every Analyse call, replacing
        ''' whatever a caller set there.
        ''' </summary>
        Private ReadOnly blnRemoveEmailAddresses As Boolean = False
        Private ReadOnly blnRemoveURLs As Boolean = False
        ''' <summary>
        ''' Each Analyse call recomputes this value, so the initial 25 is replaced before use.
        ''' </summary>
        Private FormulaRelevantListSize As Integer = 25
        Private LastError As String = ""

        ''' <summary>
        ''' These lists are defaults only. Analyse copies them onto the Tokenizer when its own lists
        ''' are empty, so lists a caller sets on Tokenizer are kept.
        ''' </summary>
        Private ReadOnly strNegateWords As String = "not,no,never,neither,none,nor,nothing,nobody,nowhere,negative,didnt,couldnt,wouldnt,wasnt,dont,wont,cant,werent,havent,hasnt,isnt,cannot,mustnt,mightnt,shant,without,neednt,hardly"
        Private ReadOnly strNegateConjuctionWords As String = "a,and,at,all,as,about,although,around,amoung,after,against,by,before,between,because,but,during,except,either,for,from,if,in,its,into,like,my,means,now,no,necessarily,on,or,of,one,once,over,out,really,so,since,than,that,they,though,through,this,to,way,with,while,where,when,whether,without,under,until,unless,your"

        Private intLastScore As Integer = 0

        Private ReadOnly blnUseGenericLists As Boolean = True
        Private blnGenericListsCreated As Boolean = False
        Private ReadOnly blnHasGenericIgnoreWords As Boolean = False

        Private ReadOnly GenericPositiveStrongWords As New List(Of String)
        Private ReadOnly GenericPositiveWeakWords As New List(Of String)
        Private ReadOnly GenericNegativeStrongWords As New List(Of String)
        Private ReadOnly GenericNegativeWeakWords As New List(Of String)
        Private ReadOnly GenericBadWords As New List(Of String)
        Private GenericIgnoreWords As New List(Of String)

        ''' <summary>
        ''' Scores read as a degree of negativity: 0.3 strong positive, 0.47 weak positive, 0.5
        ''' neutral, 0.57 weak negative, 0.7 strong negative.
        ''' </summary>
        Private Const GenericNegativeStrong As Double = 0.7
        Private Const GenericNegativeWeak As Double = 0.57
        Private Const GenericPositiveWeak As Double = 0.47
        Private Const GenericPositiveStrong As Double = 0.3
        Private Const GenericNeutral As Double = 0.5
        Private ReadOnly Random As New Random

        Public Tokenizer As New clsSentimentTokenizer

        ''' <summary>
        ''' Collects candidate tokens for the formula. Sorting relies on clsRelevant.CompareTo to
        ''' put the heaviest first, and RelevantForIndex is a linear search that returns Nothing
        ''' when no entry has that token index.
        ''' </summary>
        Private Class colRelevant
            Public List As New List(Of clsRelevant)

            Public Sub Add(ThisRelevant As clsRelevant)
                On Error Resume Next
                List.Add(ThisRelevant)
            End Sub

            Public ReadOnly Property RelevantForIndex(Index As Integer) As clsRelevant
                Get
                    For Each item As clsRelevant In List
                        If item.Index = Index Then
                            Return item
                        End If
                    Next
                    Return Nothing
                End Get
            End Property

            Public Sub SortMostRelevant()
                On Error Resume Next
                List.Sort()
            End Sub

        End Class

        Private Class clsRelevant
            Implements IComparable(Of clsRelevant)

            Public Index As Integer
            Public Value As Double
            Public Count As Integer
            Public DistanceFrom50 As Double


            ''' <summary>
            ''' Repeated tokens gain 5% of their distance per occurrence, capped at five
            ''' occurrences. Distance 0.2 with Count 3 gives 0.2 + 0.03 = 0.23, and Count 8 gives
            ''' 0.25.
            ''' </summary>
            ReadOnly Property Weight As Double
                Get
                    If Count = 1 Then
                        Return DistanceFrom50
                    End If
                    Try
                        Dim Extra As Double = DistanceFrom50
                        Extra *= 0.05

                        Dim mult As Integer = Count
                        If mult > 5 Then
                            mult = 5
                        End If

                        Extra *= mult

                        Dim dblReturn As Double = DistanceFrom50 + Extra
                        Return Math.Round(dblReturn, 3)
                    Catch
                        Return DistanceFrom50
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' The comparison is reversed so that List.Sort orders by descending Weight.
            ''' </summary>
            Function CompareTo(other As clsRelevant) As Integer Implements IComparable(Of clsRelevant).CompareTo
                ' Highest weight first
                Try
                    If other Is Nothing Then Return 0
                    If other.Weight = Weight Then
                        Return 0
                    ElseIf other.Weight > Weight Then
                        Return 1
                    Else
                        Return -1
                    End If
                Catch
                    Return 0
                End Try
            End Function
        End Class

        ''' <summary>
        ''' Holds one structBayesList per token and is rebuilt by Analyse. Elements are assigned in
        ''' place by index, and ScoreToken reads and writes them by the same index.
        ''' </summary>
        Private BayesList() As structBayesList

        ''' <summary>
        ''' Returns False while blnHasGenericIgnoreWords keeps its initial False, so no token is
        ''' skipped.
        ''' </summary>
        ReadOnly Property IsGenericIgnoreWord(Word As String) As Boolean
            Get
                If Not blnHasGenericIgnoreWords Then Return False
                Return GenericIgnoreWords.Contains(Word)
            End Get
        End Property


        Public Function Analyse(Text As String) As Integer

            Try

                Dim dblSentiment As Double = 0.0
                Dim colRel As New colRelevant
                Dim Rel As clsRelevant
                Dim intUsing As Integer = 0
                Dim intCount As Integer = 0
                Dim booCheckingSmallList As Boolean
                Dim dblComb As Double
                Dim dblN As Double
                Dim dblI As Double
                Dim intNuse As Integer
                Dim intUse As Integer

                ' Word lists are loaded once per instance, before any token is scored.
                If blnUseGenericLists And Not blnGenericListsCreated Then CreateGenericLists()

                BayesList = Nothing

                If Tokenizer.NegateWords.Length = 0 Then Tokenizer.NegateWords = strNegateWords
                If Tokenizer.NegateConjunctionWords.Length = 0 Then Tokenizer.NegateConjunctionWords = strNegateConjuctionWords

                Tokenizer.RemoveURLs = blnRemoveURLs
                Tokenizer.RemoveEmails = blnRemoveEmailAddresses

                Tokenizer.InputText = Text
                Tokenizer.Tokenise()

                ' Zero here stays distinct from real scores, which are never below 1.
                If Tokenizer.TokensCount = 0 Then Return 0

                ' ReDim takes an upper bound, so the array has TokensCount + 1 elements.
                ReDim BayesList(Tokenizer.TokensCount)

                ' The relevant-list size is 10% of the token count clamped to 40..100: 600 tokens
                ' give 60, 200 give 20 raised to 40, and 2000 give 200 cut to 100. With fewer
                ' tokens than that size, every token goes into the formula and no ranking is done.
                FormulaRelevantListSize = PercentageOf(Tokenizer.TokensCount, 10)
                If FormulaRelevantListSize < 40 Then FormulaRelevantListSize = 40
                If FormulaRelevantListSize > 100 Then FormulaRelevantListSize = 100

                If Tokenizer.TokensCount < FormulaRelevantListSize Then booCheckingSmallList = True

                ' Check all words collected using generic lists
                For intCount = 0 To Tokenizer.Tokens.Count - 1
                    BayesList(intCount).UnStemmed = Tokenizer.Tokens(intCount).UnStemmed
                    BayesList(intCount).Token = Tokenizer.Tokens(intCount).Token
                    BayesList(intCount).TokenCount = Tokenizer.Tokens(intCount).Instances

                    ScoreToken(intCount)

                    ' Weight (with abs) is how far from the neutral 0.5 number, where less than neutral is
                    ' positive and above neutral is negative 

                    dblSentiment = 0.0

                    ' Scores are folded onto the negative side of 0.5 so both polarities measure
                    ' distance alike: 0.302 becomes 0.698, a distance of 0.198. Zero, the neutral
                    ' marker, is left out.
                    If BayesList(intCount).Sentiment <> 0.0 Then
                        If BayesList(intCount).Sentiment > GenericNeutral Then
                            dblSentiment = BayesList(intCount).Sentiment
                        Else
                            dblSentiment = 1 - BayesList(intCount).Sentiment
                        End If

                        dblSentiment = Math.Round(dblSentiment, 5)
                    End If

                    ' Only non-neutral tokens become candidates, and only when ranking is needed.
                    If Not booCheckingSmallList And dblSentiment <> 0.0 Then
                        Rel = New clsRelevant
                        Rel.Index = intCount
                        Rel.Value = dblSentiment
                        Rel.Count = BayesList(intCount).TokenCount
                        Rel.DistanceFrom50 = Math.Round(Math.Abs(GenericNeutral - dblSentiment), 3)
                        colRel.Add(Rel)
                    End If
                Next

                If Not booCheckingSmallList Then
                    ' After sorting, the first FormulaRelevantListSize candidates, highest weight
                    ' first, are flagged for the formula.
                    colRel.SortMostRelevant()

                    intUse = 0
                    For Each Rel In colRel.List
                        intUse += 1
                        ' Set to true up to FormulaRelevantListSize
                        BayesList(Rel.Index).UseInFormula = True
                        If intUse >= FormulaRelevantListSize Then Exit For
                    Next

                Else
                    For intCount = 0 To Tokenizer.TokensCount - 1
                        BayesList(intCount).UseInFormula = True
                    Next
                End If

                ' Seeds the products with the first usable token. The next loop skips that same
                ' token via intUsing, so each token is multiplied in once and intNuse ends as the
                ' number of tokens used.
                For intCount = 0 To Tokenizer.Tokens.Count - 1
                    If BayesList(intCount).UseInFormula And BayesList(intCount).Sentiment <> 0.0 Then
                        dblComb = BayesList(intCount).Sentiment
                        dblN = 1 - BayesList(intCount).Sentiment
                        intNuse += 1
                        Exit For
                    End If
                Next

                For intCount = 0 To Tokenizer.Tokens.Count - 1
                    If BayesList(intCount).UseInFormula And BayesList(intCount).Sentiment <> 0.0 Then
                        intUsing += 1
                        If intUsing > 1 Then
                            dblComb *= BayesList(intCount).Sentiment
                            dblN *= (1 - BayesList(intCount).Sentiment)
                            intNuse += 1
                        End If
                    End If
                Next

                ' At least three scored tokens are needed; otherwise the result is a neutral 50.
                ' Ignoring jitter, scores 0.3, 0.3 and 0.7 give dblComb 0.063 and dblN 0.147, so
                ' dblI = 0.063 / 0.21 = 30, which becomes 70 after inversion below.
                If dblComb <> 0.0 And dblN <> 0.0 And intNuse > 2 Then
                    dblI = dblComb / (dblComb + dblN)
                    dblI *= 100
                    If dblI < 1 Then dblI = 0
                    If dblI > 100 Then dblI = 100
                Else
                    dblI = 50
                End If

                ' After rounding, the value is inverted so higher means more positive. A dblI
                ' below 1 was already set to 0 and so ends as 100.
                dblI = Math.Round(dblI)

                ' Turn 0 score to a 1

                dblI = 100 - dblI
                If dblI = 0 Then dblI = 1

                intLastScore = CInt(dblI)

                Return intLastScore

            Catch
                SentimentError("Analyse")
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' A Number of 1 or less gives 10. CSng then CInt rounds half to even, so 605 tokens at 10%
        ''' is 60.5, returned as 60.
        ''' </summary>
        Private Function PercentageOf(ByVal Number As Integer, ByVal Percentage As Integer) As Integer
            Try
                If Number > 1 Then
                    Return CInt(CSng(Percentage / 100 * Number))
                Else
                    Return 10
                End If
            Catch
                Return 10
            End Try
        End Function

        Private Function ScoreToken(T As Integer) As Boolean
            Try
                ' Only unmatched words score exactly 0.5, since jittered list scores never land on
                ' it. Those words are then set to 0, which Analyse treats as excluded.
                If Not IsGenericIgnoreWord(BayesList(T).Token) Then
                    BayesList(T).Sentiment = GenericScore(BayesList(T).Token)

                    ' Make strong sentiment words with a repeat count even stronger
                    If BayesList(T).TokenCount > 1 And BayesList(T).Sentiment <> GenericNeutral Then
                        ' Each repeat adds one hundredth, capped at ten, pushing the score further
                        ' from neutral. A 0.7 word seen 4 times becomes 0.74, and a 0.3 word seen
                        ' 15 times becomes 0.2.
                        Dim intMult As Integer = BayesList(T).TokenCount
                        If intMult > 10 Then intMult = 10
                        Dim strength As Double = intMult / 100

                        If BayesList(T).Sentiment > GenericNeutral Then
                            BayesList(T).Sentiment += strength
                        Else
                            BayesList(T).Sentiment -= strength
                        End If
                    End If

                    ' Take all neutral scored words out of the formula calc
                    If BayesList(T).Sentiment = GenericNeutral Then BayesList(T).Sentiment = 0
                End If
                Return True
            Catch
                SentimentError("ScoreToken")
                Return False
            End Try
        End Function

        Private Function GenericScore(Word As String) As Double
            Try
                Dim dblScore As Double = GenericNeutral ' Neutral startpoint

                Dim booNegate As Boolean

                ' A leading "!" marks a negated token. It is stripped before lookup and swaps each
                ' list's score for its opposite polarity.
                If Mid(Word, 1, 1) = "!" Then
                    booNegate = True
                    Word = Mid(Word, 2)
                Else
                    booNegate = False
                End If

                Word = RemoveExclamation(Word)

                ' Lists are checked in this order and the first match wins. Bad words score as
                ' weak negative, or weak positive when negated.
                If GenericPositiveStrongWords.Contains(Word) Then
                    dblScore = CDbl(IIf(Not booNegate, GenericPositiveStrong, GenericNegativeStrong))
                ElseIf GenericPositiveWeakWords.Contains(Word) Then
                    dblScore = CDbl(IIf(Not booNegate, GenericPositiveWeak, GenericNegativeWeak))
                ElseIf GenericNegativeStrongWords.Contains(Word) Then
                    dblScore = CDbl(IIf(Not booNegate, GenericNegativeStrong, GenericPositiveStrong))
                ElseIf GenericNegativeWeakWords.Contains(Word) Then
                    dblScore = CDbl(IIf(Not booNegate, GenericNegativeWeak, GenericPositiveWeak))
                ElseIf GenericBadWords.Contains(Word) Then
                    dblScore = CDbl(IIf(Not booNegate, GenericNegativeWeak, GenericPositiveWeak))
                End If

                If dblScore <> GenericNeutral Then
                    dblScore = RandomizeScore(dblScore)
                End If

                Return dblScore
            Catch
                Return GenericNeutral
            End Try
        End Function

        Private Function RandomizeScore(Score As Double) As Double
            Try
                ' Next(1, 10) yields 1 to 9: values 1-4 add that many thousandths and 5-9 subtract
                ' one. So 0.7 becomes 0.699 or 0.701-0.704, and repeated analysis of the same text
                ' can differ slightly.
                Dim r As Integer = Random.Next(1, 10)
                Dim Thousandths As Integer = CInt((Score * 1000))
                If r < 5 Then
                    Thousandths += r
                Else
                    Thousandths -= 1
                End If

                Return Thousandths / 1000
            Catch
                Return Score
            End Try
        End Function

        Private Function RemoveExclamation(Word As String) As String
            Try
                ' Remove !, ?, #, % and * marks, keeping a leading !

                Dim booNegate As Boolean = False

                ' A leading "!" is remembered and restored after all marks are stripped, so
                ' negation survives: "!good?!" becomes "!good".
                If Mid(Word, 1, 1) = "!" Then booNegate = True

                Word = Word.Replace("!", "")
                Word = Word.Replace("?", "")
                Word = Word.Replace("#", "")
                Word = Word.Replace("%", "")
                Word = Word.Replace("*", "")

                If booNegate Then Word = "!" & Word

                Return Word
            Catch
                Return Word
            End Try
        End Function

#Region " Sentiment Functions "

        Private Sub SentimentError(FromProc As String)
            ' Err.Description holds the exception text of the Catch block that called this, and
            ' LastError keeps the latest message.
            LastError = Err.Description & " " & FromProc
            Globals.SystemError(FromProc, LastError)
        End Sub

        Private Sub CreateGenericLists()
            Try

                Dim strWord As String = ""
                ' Resources are comma-separated; empty entries from doubled or trailing commas are
                ' skipped.
                For Each strWord In My.Resources.positive_strong_stemmed.Split(",")
                    If strWord.Length > 0 Then GenericPositiveStrongWords.Add(strWord)
                Next

                For Each strWord In My.Resources.positive_weak_stemmed.Split(",")
                    If strWord.Length > 0 Then GenericPositiveWeakWords.Add(strWord)
                Next

                For Each strWord In My.Resources.negative_strong_stemmed.Split(",")
                    If strWord.Length > 0 Then GenericNegativeStrongWords.Add(strWord)
                Next

                For Each strWord In My.Resources.negative_weak_stemmed.Split(",")
                    If strWord.Length > 0 Then GenericNegativeWeakWords.Add(strWord)
                Next

                For Each strWord In My.Resources.badwords_stemmed.Split(",")
                    If strWord.Length > 0 Then GenericBadWords.Add(strWord)
                Next

                ' The flag is set only after all five lists load, so an exception part way leaves
                ' it False and Analyse loads the lists again on the next call.
                blnGenericListsCreated = True

            Catch
                SentimentError("CreateGenericLists")
            End Try
        End Sub

#End Region

    End Class
End Namespace
