'****************************************************************
'* Stand-in for nsoftware.IPWorks.Rss (outside component, not
'* served here). Only the members 010_SyveLor's news feed calls:
'* fetch an RSS 2.0 feed over HTTP and list its items.
'****************************************************************
Imports System.Net
Imports System.Xml.Linq

Public Enum RssFollowRedirects
    frNever = 0
    frAlways = 1
End Enum

''' <summary>One item of a feed; fields the feed leaves out are empty.</summary>
Public Class RSSItem
    Public Property Author As String = ""
    Public Property Category As String = ""
    Public Property Description As String = ""
    Public Property Guid As String = ""
    Public Property Link As String = ""
    Public Property PubDate As String = ""
    Public Property Title As String = ""
End Class

Public Class Rss

    Public Property RuntimeLicense As String = ""
    Public Property FollowRedirects As RssFollowRedirects
    Public ReadOnly Property Firewall As New Firewall
    Public ReadOnly Property Proxy As New Proxy
    ' Seconds; zero waits without limit.
    Public Property Timeout As Integer = 60
    ' The items of the last feed fetched.
    Public ReadOnly Property Items As New List(Of RSSItem)

    Private CurrentRequest As HttpWebRequest

    ''' <summary>Aborts a fetch in progress (from another thread); with none running it does nothing.</summary>
    Public Sub Interrupt()
        Dim Request As HttpWebRequest = CurrentRequest
        If Request IsNot Nothing Then Request.Abort()
    End Sub

    ''' <summary>Fetches the feed at URL and replaces Items with its channel's items.</summary>
    Public Sub GetFeed(URL As String)
        Dim Request As HttpWebRequest = HttpTransfer.CreateRequest(URL, FollowRedirects = RssFollowRedirects.frAlways, Proxy.AutoDetect OrElse Firewall.AutoDetect, Timeout)
        Dim Feed As XDocument
        CurrentRequest = Request
        Try
            Using Response As WebResponse = Request.GetResponse()
                Using Body As IO.Stream = Response.GetResponseStream()
                    Feed = XDocument.Load(Body)
                End Using
            End Using
        Finally
            CurrentRequest = Nothing
        End Try
        Items.Clear()
        For Each Item As XElement In Feed.Root.Elements("channel").Elements("item")
            Items.Add(New RSSItem With {
                .Author = ElementText(Item, "author"),
                .Category = ElementText(Item, "category"),
                .Description = ElementText(Item, "description"),
                .Guid = ElementText(Item, "guid"),
                .Link = ElementText(Item, "link"),
                .PubDate = ElementText(Item, "pubDate"),
                .Title = ElementText(Item, "title")})
        Next
    End Sub

    Private Shared Function ElementText(Item As XElement, Name As String) As String
        Dim Element As XElement = Item.Element(Name)
        Return If(Element Is Nothing, "", Element.Value)
    End Function

End Class
