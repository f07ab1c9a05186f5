Imports AldeLor

Public Class SessionListTests

    ' A list of one session, so MarkInactive's random pick always lands on it.
    Private Shared Function OneSession(Views As Integer, IdleSeconds As Integer) As colSessions
        Dim Sessions As New colSessions
        Sessions.Add(New clsSession With {.SN = 1, .Views = Views, .LastTime = Now.AddSeconds(-IdleSeconds)})
        Return Sessions
    End Function

    <Fact>
    Public Sub MarkInactive_MarksASessionPastItsViewsOrIdleTime()
        Dim PastViews = OneSession(11, 0)
        Assert.Same(PastViews(0), PastViews.MarkInactive(60, 10))
        Assert.True(PastViews(0).Inactive)

        ' Idle longer than the 59 seconds the random limit reaches at most.
        Dim Idle = OneSession(0, 120)
        Assert.Same(Idle(0), Idle.MarkInactive(60, 10))
        Assert.True(Idle(0).Inactive)
    End Sub

    <Fact>
    Public Sub MarkInactive_LeavesASessionWithinItsViewsAndRecentlyUsed()
        ' Used more recently than the 20 seconds the random limit starts at.
        Dim Active = OneSession(10, 5)
        Assert.Null(Active.MarkInactive(60, 10))
        Assert.False(Active(0).Inactive)

        ' A session marked before is not picked again.
        Dim Marked = OneSession(11, 0)
        Marked(0).Inactive = True
        Assert.Null(Marked.MarkInactive(60, 10))
    End Sub

    <Fact>
    Public Sub MarkInactive_GivesNothingForAnEmptyListOrALengthBelow20()
        Assert.Null(New colSessions().MarkInactive(60, 10))

        Dim PastViews = OneSession(11, 0)
        Assert.Null(PastViews.MarkInactive(10, 10))
        Assert.False(PastViews(0).Inactive)
    End Sub

    <Fact>
    Public Sub RemoveInactive_RemovesEveryMarkedSession()
        ' Marked sessions side by side and at both ends.
        Dim Sessions As New colSessions
        For Each Marked In {True, True, False, True, False, True}
            Sessions.Add(New clsSession With {.SN = Sessions.Count + 1, .Inactive = Marked})
        Next

        Sessions.RemoveInactive()

        Assert.Equal({3, 5}, Sessions.Select(Function(S) S.SN))
    End Sub

End Class
