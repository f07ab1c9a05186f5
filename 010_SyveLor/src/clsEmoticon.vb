Namespace SyveLor

''' <summary>
''' An emoticon or chat abbreviation and the word it stands for, e.g. ":)" = "happy". Text
''' preparation swaps Emoticon for Word before words are counted.
''' </summary>
Public Class clsEmoticon
    Public Emoticon As String = ""
    Public Word As String = ""

    Public Sub New(Emoticon As String, Word As String)
        Me.Emoticon = Emoticon
        Me.Word = Word
    End Sub
End Class

End Namespace
