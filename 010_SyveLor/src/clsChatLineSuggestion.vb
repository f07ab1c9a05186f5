' Holds one remembered chat line with its site key, send count and last send time, orders lines by
' how often and how recently they were sent, and tests whether a line begins with typed text.
Imports SyveLor

Namespace SyveLor
Public Class clsChatLineSuggestion
    Implements IComparable(Of clsChatLineSuggestion)

    Public SiteKey As String = ""
    Public Text As String = ""
    Public SentCount As Integer
    Public LastSent As Date = Now
    ''' <summary>
    ''' Line feeds, carriage returns and tabs become %LF%, %CR% and %TAB% tokens so the text fits in
    ''' one tab-separated record, and the setter turns the tokens back.
    ''' </summary>
    Public Property TextEncoded As String
        Get
            Return Text.Replace(vbLf, "%LF%").Replace(vbCr, "%CR%").Replace(vbTab, "%TAB%")
        End Get
        Set(value As String)
            Text = value
            Text = Text.Replace("%LF%", vbLf)
            Text = Text.Replace("%CR%", vbCr)
            Text = Text.Replace("%TAB%", vbTab)
        End Set
    End Property

    ''' <summary>
    ''' Orders lines in descending order: a count of 5 sorts before a count of 3, and when counts
    ''' are equal the later LastSent comes first.
    ''' </summary>
    Public Function CompareTo(other As clsChatLineSuggestion) As Integer Implements IComparable(Of clsChatLineSuggestion).CompareTo
        Try
            If SentCount = other.SentCount Then
                If LastSent = other.LastSent Then
                    Return 0
                ElseIf LastSent > other.LastSent Then
                    Return -1
                Else
                    Return 1
                End If
            ElseIf SentCount > other.SentCount Then
                Return -1
            Else
                Return 1
            End If
        Catch
            Globals.SystemError("clsChatLineSuggestion.CompareTo", "")
            Return 0
        End Try
    End Function

    Public Sub New()
        SentCount = 1
    End Sub

    ''' <summary>
    ''' True only when the text is strictly longer than the entered text and begins with it,
    ''' ignoring case: "hel" matches "Hello there", but "Hello" does not match "hello".
    ''' </summary>
    Default Public ReadOnly Property StartsWith(EnteredText As String) As Boolean
        Get
            Dim l As Integer = EnteredText.Length
            If l > 0 And Text.Length > l Then
                Return String.Equals(Mid(Text, 1, l), EnteredText, StringComparison.OrdinalIgnoreCase)
            Else
                Return False
            End If
        End Get
    End Property
End Class
End Namespace
