Namespace SyveLor.PorterStemmerAlgorithm

    ''' <summary>
    ''' The Porter stemming algorithm (M.F. Porter, "An algorithm for suffix stripping", Program
    ''' 14(3), 1980), written from its published definition. stemTerm takes one lower-case word
    ''' and returns its stem: "connected", "connecting" and "connection" all give "connect".
    ''' Words of one or two letters are returned unchanged.
    ''' </summary>
    Public Class PorterStemmer

        Public Function stemTerm(ByVal Word As String) As String
            Try
                If Word Is Nothing OrElse Word.Length <= 2 Then Return Word
                Dim w As String = Word
                w = Step1a(w)
                w = Step1b(w)
                w = Step1c(w)
                w = Step2(w)
                w = Step3(w)
                w = Step4(w)
                w = Step5(w)
                Return w
            Catch
                Return Word
            End Try
        End Function

#Region " Definitions "

        ' A consonant is a letter other than a, e, i, o, u, and other than y after a consonant.
        Private Function IsConsonant(w As String, i As Integer) As Boolean
            Select Case w(i)
                Case "a"c, "e"c, "i"c, "o"c, "u"c
                    Return False
                Case "y"c
                    Return i = 0 OrElse Not IsConsonant(w, i - 1)
                Case Else
                    Return True
            End Select
        End Function

        ' m in [C](VC){m}[V]: the number of vowel-consonant sequences in the stem.
        Private Function Measure(Stem As String) As Integer
            Dim m As Integer = 0
            Dim i As Integer = 0
            Dim n As Integer = Stem.Length
            While i < n AndAlso IsConsonant(Stem, i)
                i += 1
            End While
            While i < n
                While i < n AndAlso Not IsConsonant(Stem, i)
                    i += 1
                End While
                If i >= n Then Exit While
                While i < n AndAlso IsConsonant(Stem, i)
                    i += 1
                End While
                m += 1
            End While
            Return m
        End Function

        ' *v*: the stem contains a vowel.
        Private Function HasVowel(Stem As String) As Boolean
            For i As Integer = 0 To Stem.Length - 1
                If Not IsConsonant(Stem, i) Then Return True
            Next
            Return False
        End Function

        ' *d: the stem ends with a double consonant.
        Private Function EndsDoubleConsonant(Stem As String) As Boolean
            Dim n As Integer = Stem.Length
            Return n >= 2 AndAlso Stem(n - 1) = Stem(n - 2) AndAlso IsConsonant(Stem, n - 1)
        End Function

        ' *o: the stem ends consonant-vowel-consonant, the last not w, x or y.
        Private Function EndsCVC(Stem As String) As Boolean
            Dim n As Integer = Stem.Length
            If n < 3 Then Return False
            If Not IsConsonant(Stem, n - 1) OrElse IsConsonant(Stem, n - 2) OrElse Not IsConsonant(Stem, n - 3) Then Return False
            Dim c As Char = Stem(n - 1)
            Return c <> "w"c AndAlso c <> "x"c AndAlso c <> "y"c
        End Function

        ' Replaces the first suffix of the list that ends the word, when its stem has a measure
        ' above MinMeasure. Only that longest match is tried; True when a suffix matched at all.
        Private Function ReplaceSuffix(ByRef w As String, Rules As String(,), MinMeasure As Integer) As Boolean
            For r As Integer = 0 To Rules.GetUpperBound(0)
                If w.EndsWith(Rules(r, 0)) Then
                    Dim Stem As String = w.Substring(0, w.Length - Rules(r, 0).Length)
                    If Measure(Stem) > MinMeasure Then w = Stem & Rules(r, 1)
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Steps "

        Private Function Step1a(w As String) As String
            If w.EndsWith("sses") Then Return w.Substring(0, w.Length - 2)
            If w.EndsWith("ies") Then Return w.Substring(0, w.Length - 2)
            If w.EndsWith("ss") Then Return w
            If w.EndsWith("s") Then Return w.Substring(0, w.Length - 1)
            Return w
        End Function

        Private Function Step1b(w As String) As String
            If w.EndsWith("eed") Then
                If Measure(w.Substring(0, w.Length - 3)) > 0 Then Return w.Substring(0, w.Length - 1)
                Return w
            End If
            Dim Stem As String = Nothing
            If w.EndsWith("ed") AndAlso HasVowel(w.Substring(0, w.Length - 2)) Then
                Stem = w.Substring(0, w.Length - 2)
            ElseIf w.EndsWith("ing") AndAlso HasVowel(w.Substring(0, w.Length - 3)) Then
                Stem = w.Substring(0, w.Length - 3)
            End If
            If Stem Is Nothing Then Return w
            ' After -ed or -ing is removed the stem is tidied up.
            If Stem.EndsWith("at") OrElse Stem.EndsWith("bl") OrElse Stem.EndsWith("iz") Then Return Stem & "e"
            If EndsDoubleConsonant(Stem) Then
                Dim c As Char = Stem(Stem.Length - 1)
                If c <> "l"c AndAlso c <> "s"c AndAlso c <> "z"c Then Return Stem.Substring(0, Stem.Length - 1)
                Return Stem
            End If
            If Measure(Stem) = 1 AndAlso EndsCVC(Stem) Then Return Stem & "e"
            Return Stem
        End Function

        Private Function Step1c(w As String) As String
            If w.EndsWith("y") AndAlso HasVowel(w.Substring(0, w.Length - 1)) Then Return w.Substring(0, w.Length - 1) & "i"
            Return w
        End Function

        Private Shared ReadOnly Step2Rules As String(,) = SortedLongestFirst({
            {"ational", "ate"}, {"tional", "tion"}, {"enci", "ence"}, {"anci", "ance"}, {"izer", "ize"},
            {"abli", "able"}, {"alli", "al"}, {"entli", "ent"}, {"eli", "e"}, {"ousli", "ous"},
            {"ization", "ize"}, {"ation", "ate"}, {"ator", "ate"}, {"alism", "al"}, {"iveness", "ive"},
            {"fulness", "ful"}, {"ousness", "ous"}, {"aliti", "al"}, {"iviti", "ive"}, {"biliti", "ble"}})

        Private Function Step2(w As String) As String
            ReplaceSuffix(w, Step2Rules, 0)
            Return w
        End Function

        Private Shared ReadOnly Step3Rules As String(,) = SortedLongestFirst({
            {"icate", "ic"}, {"ative", ""}, {"alize", "al"}, {"iciti", "ic"}, {"ical", "ic"}, {"ful", ""}, {"ness", ""}})

        Private Function Step3(w As String) As String
            ReplaceSuffix(w, Step3Rules, 0)
            Return w
        End Function

        Private Shared ReadOnly Step4Suffixes As String() = {
            "al", "ance", "ence", "er", "ic", "able", "ible", "ant", "ement", "ment", "ent", "ion", "ou",
            "ism", "ate", "iti", "ous", "ive", "ize"}

        Private Function Step4(w As String) As String
            Dim Longest As String = ""
            For Each Suffix As String In Step4Suffixes
                If Suffix.Length > Longest.Length AndAlso w.EndsWith(Suffix) Then Longest = Suffix
            Next
            If Longest.Length = 0 Then Return w
            Dim Stem As String = w.Substring(0, w.Length - Longest.Length)
            If Measure(Stem) <= 1 Then Return w
            ' -ion goes only after s or t.
            If Longest = "ion" AndAlso Not (Stem.EndsWith("s") OrElse Stem.EndsWith("t")) Then Return w
            Return Stem
        End Function

        Private Function Step5(w As String) As String
            ' 5a: a final e goes when m > 1, or when m = 1 and the stem does not end cvc.
            If w.EndsWith("e") Then
                Dim Stem As String = w.Substring(0, w.Length - 1)
                Dim m As Integer = Measure(Stem)
                If m > 1 OrElse (m = 1 AndAlso Not EndsCVC(Stem)) Then w = Stem
            End If
            ' 5b: a final double l loses one l when m > 1.
            If w.EndsWith("ll") AndAlso Measure(w) > 1 Then w = w.Substring(0, w.Length - 1)
            Return w
        End Function

        ' Rules are tried longest suffix first, so the longest matching suffix decides.
        Private Shared Function SortedLongestFirst(Rules As String(,)) As String(,)
            Dim Order As List(Of Integer) = Enumerable.Range(0, Rules.GetLength(0)).OrderByDescending(Function(r) Rules(r, 0).Length).ToList
            Dim Sorted(Rules.GetUpperBound(0), 1) As String
            For i As Integer = 0 To Order.Count - 1
                Sorted(i, 0) = Rules(Order(i), 0)
                Sorted(i, 1) = Rules(Order(i), 1)
            Next
            Return Sorted
        End Function

#End Region

    End Class

End Namespace
