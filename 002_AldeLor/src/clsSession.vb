''' <summary>
''' One session of the session list: its number, its page views, the time it was last used, and
''' whether MarkInactive has picked it for removal.
''' </summary>
Public Class clsSession
    Public Property SN As Integer
    Public Property Inactive As Boolean
    Public Property Views As Integer
    Public Property LastTime As Date = Now
End Class
