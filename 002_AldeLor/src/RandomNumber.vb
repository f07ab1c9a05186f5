''' <summary>
''' The random source the lists share, so repeated picks made in quick succession do not repeat.
''' </summary>
Public Module modRandom
    Public RandomNumber As New Random
End Module
