Imports AldeLor
Imports SyveLor

''' <summary>
''' The site list view over the sites a clsServer holds, filled by its own handling of what a
''' chat server on this machine sends: the site list, each site's details, the day totals and
''' the current visitors.
''' </summary>
Public Class SiteListViewTests
    Implements IDisposable

    Private ReadOnly Fake As New LoopbackChatServer
    Private ReadOnly Server As New clsServer

    ' Three visitors on site 1: 23 tab-separated fields each, the first the grid key "site:IP".
    Private Shared ReadOnly VisitorList As String = "@CV:" & String.Join(Chr(27), From IP In {"10.0.0.1", "10.0.0.2", "10.0.0.3"} Select "1:" & IP & New String(Chr(9), 22))

    ' Site details: tab-separated, 0 key, 1 name, 2 domain, 5 paused, the rest left empty.
    Private Shared Function SiteDetail(Key As String, Name As String, Domain As String, Paused As String) As String
        Dim Fields = Enumerable.Repeat("", 36).ToArray
        Fields(0) = Key : Fields(1) = Name : Fields(2) = Domain : Fields(5) = Paused
        Return "@SD:" & String.Join(vbTab, Fields)
    End Function

    ' Sends the server's messages, then the visitor list, and waits for the users request the
    ' client answers that list with: messages are handled in turn, so by then all of them are.
    Private Sub Handled(ParamArray Messages() As String)
        For Each Message In Messages
            Fake.Send(Message)
        Next
        Fake.Send(VisitorList)
        Fake.ReceiveUntil(Function(Sent) Sent.Contains("@GETUSERSLIST"))
    End Sub

    Public Sub New()
        Assert.True(Server.Connect(Fake.Address, "auth1", "ann", "secret", "Ann Lee"), Server.LastErrorText)
        Fake.Receive()
        Fake.Send("@LOGINOK" & vbLf & "connection=12" & vbLf & "capabilities=Version18")
        ' Site 1 has 42 visitors today (index 3 of its day totals).
        Handled("@SITES:1;2;3;",
                SiteDetail("1", "Shop", "shop.example", "N"),
                SiteDetail("2", "Blog", "blog.example", "Y"),
                SiteDetail("3", "Help", "help.example", "N"),
                "@DS:" & String.Join(vbTab, "1", "", "0", "42", "0", "0"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Disconnect()
        Fake.Dispose()
    End Sub

    Private Shared Function Row(List As colSitesListView, SiteKey As String) As clsSiteListView
        Return List.Single(Function(P) P.SiteKey = SiteKey)
    End Function

    <Fact>
    Public Sub Update_KeepsOneRowPerSiteWithItsNameCountsAndPause()
        Dim List As New colSitesListView

        List.Update(Server.Sites)
        List.Update(Server.Sites)

        Assert.Equal(3, List.Count)
        Dim Shop = Row(List, "1")
        Assert.Equal("Shop [3]", Shop.Name)
        Assert.Equal("shop.example", Shop.Domain)
        Assert.Equal(3, Shop.CurrentVisitors)
        Assert.Equal(42, Shop.TotalVisitors)
        Assert.Equal("", Shop.PausedText)
        Dim Blog = Row(List, "2")
        Assert.Equal("Blog", Blog.Name)
        Assert.True(Blog.Paused)
        Assert.Equal(" (Paused)", Blog.PausedText)
    End Sub

    <Fact>
    Public Sub Update_ShowsOnlyTheSitesMatchingTheSearch()
        Dim List As New colSitesListView

        ' The search matches the start of the name or of the domain, in any case.
        List.Update(Server.Sites, "BL")
        Assert.Equal({"2"}, List.Where(Function(P) P.IsVisible).Select(Function(P) P.SiteKey))

        List.Update(Server.Sites, "")
        Assert.True(List.All(Function(P) P.IsVisible))
    End Sub

    <Fact>
    Public Sub Update_DropsTheRowOfADeletedSite()
        Dim List As New colSitesListView
        List.Update(Server.Sites)

        Handled("@SITEDELETED:2")
        List.Update(Server.Sites)

        Assert.Equal({"1", "3"}, List.Select(Function(P) P.SiteKey).OrderBy(Function(K) K))
    End Sub

    <Fact>
    Public Sub CheckedSitesCommaSeparated_ChecksTheListedKeysOrAllForEmpty()
        Dim List As New colSitesListView
        List.Update(Server.Sites)

        List.CheckedSitesCommaSeparated = "3,,1,"
        Assert.Equal({"1", "3"}, List.CheckedSitesCommaSeparated.Split(","c).OrderBy(Function(K) K))
        Assert.False(Row(List, "2").Checked)

        List.CheckedSitesCommaSeparated = ""
        Assert.True(List.All(Function(P) P.Checked))
    End Sub

End Class
