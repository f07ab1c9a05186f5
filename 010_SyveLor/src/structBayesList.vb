Namespace SyveLor

''' <summary>
''' One token of a text being scored by clsSentiment: the stemmed token, its first raw form, how
''' often it was seen, its probability (0 when it carries no sentiment) and whether it takes part
''' in the combined score.
''' </summary>
Public Structure structBayesList
    Public Token As String
    Public UnStemmed As String
    Public TokenCount As Integer
    Public Sentiment As Double
    Public UseInFormula As Boolean
End Structure

End Namespace
