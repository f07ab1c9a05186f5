Imports nsoftware.IPWorks

Namespace SyveLor
''' <summary>
''' Holds a snapshot of one server's state and licence, rebuilt from the XML document assigned to
''' the XML property. Scalar fields are overwritten in place on each parse. Sites is kept in step
''' with the server's site list: sites are added and reused by key, and sites the server stops
''' reporting are removed.
''' </summary>
Public Class clsServerStatus
    Public RegisteredUser As String = ""
    Public RegisteredContact As String = ""
    Public RegisteredEmail As String = ""
    Public SerialNumber As String = ""
    Public IsEvaluation As Boolean
    ''' <summary>
    ''' These defaults apply until an XML payload supplies the Started, UpdatesUntil or
    ''' EvaluationExpires elements, so an unparsed instance shows an evaluation ending 30 days from
    ''' today.
    ''' </summary>
    Public EvaluationExpires As Date = Now.Date.AddDays(30)
    Public UpdatesUntil As Date = Now.Date
    Public LicencedUsers As Integer
    Public LicencedSites As Integer
    Public GEOIPVersion As String = ""
    Public ISPSLHosted As Boolean
    Public ServerAddress As String = "localhost"
    Public Application As String = ""
    Public Build As String = ""
    Public StartedDate As Date
    Public HostNameClients As String = ""
    Public HostNameChat As String = ""
    Public CurrentVisitors As Integer
    Public PeakVisitors As Integer
    Public PageViews As Integer
    Public UsersConnected As Integer
    Public UsersOnline As Integer
    Public PendingDNS As Integer
    Public PendingTouch As Integer
    Public UsersPeak As Integer
    Public UsersPeakToday As Integer
    Public BytesServed As Integer
    Public ChatsToday As Integer
    Public DatabaseSize As String = ""
    Public FreeDiskSpaceList As New List(Of String)
    Public QueryServerJobs As Integer
    Public DebugLogModeOn As Boolean
    Public WebChartsURL As String = ""
    Public WebClientURL As String = ""
    Public ChatURL As String = ""
    Public PortalURL As String = ""
    Public GatewayExternal As String = ""
    Public GatewayPort As Integer
    Public GatewayPortSSL As Integer
    Public GatewayServiceStatus As String = ""
    Public QueryServiceStatus As String = ""
    Public OfflineServiceStatus As String = ""
    Public BotServiceStatus As String = ""
    Public SystemLocale As String = ""
    Public ServerUID As String = ""
    Public MinimumPasswordLength As Integer
    Public Suspended As Boolean
    Public SuspendedReason As String = ""
    Public PublicHostName As String = ""

    ''' <summary>
    ''' Keyed by SiteKey. Site objects are reused across parses, so a reference held by a caller
    ''' stays valid and sees later updates until the site is removed for no longer being reported.
    ''' </summary>
    Public Sites As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, clsServerStatusSite)

    ''' <summary>
    ''' Holds the last payload assigned to XML; the setter compares against it to skip reparsing
    ''' identical data.
    ''' </summary>
    Private strXML As String = ""
    ''' <summary>
    ''' Holds the raw FreeDiskSpace fragment between extraction and the loop that splits it into
    ''' FreeDiskSpaceList entries.
    ''' </summary>
    Private strDiskSpaceXML As String = ""
    Private strPublicIP As String = ""
    ''' <summary>
    ''' Lowest SiteKey seen in the last parse, which FirstSite looks up; it stays 0 until a payload
    ''' has been parsed.
    ''' </summary>
    Private intFirstSiteKey As Integer

    Public Property XML As String
        Get
            Return strXML
        End Get
        Set(value As String)
            Dim objXML As clsXML
            Dim objSitesList As clsXML
            Dim objSiteXML As clsXML
            Dim intSiteKey As Integer
            Dim intPort As Integer
            Dim strSitesList As String
            Dim strSiteXML As String
            Dim strStartup As String

            Try

                ' Reassigning the same string does nothing, so every field keeps its current value
                ' and Sites is neither rescanned nor pruned.
                If value <> strXML Then
                    strXML = value
                    objXML = New clsXML

                    objXML.XML = value

                    objXML.Extract(Me.Application, "Application", False, False)
                    objXML.Extract(Me.Build, "Build", False, False)
                    ' Strips the build text when it appears after the first character. For
                    ' example, Application "Server 5.1 Pro" with Build "5.1" becomes "Server  Pro"
                    ' and then "Server Pro" once the doubled space is collapsed. A match at
                    ' position 0 is left in place.
                    If Me.Application.IndexOf(Me.Build) > 0 Then
                        'Remove because build text now added
                        Me.Application = Me.Application.Replace(Build, "")
                        Me.Application = Me.Application.Replace("  ", " ")
                    End If

                    objXML.Extract(Me.StartedDate, "Started")
                    objXML.Extract(Me.HostNameClients, "Client", False, False)
                    objXML.Extract(Me.HostNameChat, "Chat", False, False)


                    objXML.Extract(Me.CurrentVisitors, "CurrentVisitors")
                    objXML.Extract(Me.PeakVisitors, "PeakVisitors")
                    objXML.Extract(Me.PageViews, "PageViews")
                    objXML.Extract(Me.UsersConnected, "Users")
                    objXML.Extract(Me.UsersOnline, "UsersOnline")
                    objXML.Extract(Me.UsersPeak, "UsersPeak")
                    objXML.Extract(Me.UsersPeakToday, "UsersPeakToday")
                    objXML.Extract(Me.PendingDNS, "PendingDNS")
                    objXML.Extract(Me.BytesServed, "BytesServed")
                    objXML.Extract(Me.ChatsToday, "ChatsToday")


                    objXML.Extract(Me.DatabaseSize, "DBSize", False, False)
                    objXML.Extract(strDiskSpaceXML, "FreeDiskSpace", False, False)
                    objXML.Extract(Me.DebugLogModeOn, "DebugMode")
                    objXML.Extract(Me.GEOIPVersion, "GeoIPVersion", False, False)

                    objXML.Extract(Me.WebChartsURL, "WebChartsURL", False, False)
                    objXML.Extract(Me.WebClientURL, "WebClientURL", False, False)
                    objXML.Extract(Me.ChatURL, "ChatURL", False, False)
                    objXML.Extract(Me.PortalURL, "PortalURL", False, False)
                    objXML.Extract(Me.GatewayExternal, "GatewayExternal", False, False)
                    objXML.Extract(Me.GatewayPort, "GatewayPort")
                    objXML.Extract(Me.GatewayPortSSL, "GatewayPortSSL")

                    objXML.Extract(Me.SerialNumber, "SerialNumber", False, False)
                    objXML.Extract(Me.RegisteredUser, "RegisteredUser", False, False)
                    objXML.Extract(Me.RegisteredContact, "RegisteredUserContact", False, False)
                    objXML.Extract(Me.RegisteredEmail, "RegisteredUserEmail", False, False)
                    objXML.Extract(Me.UpdatesUntil, "UpdatesUntil")
                    objXML.Extract(Me.IsEvaluation, "Evaluation")
                    objXML.Extract(Me.EvaluationExpires, "EvaluationExpires")
                    objXML.Extract(Me.LicencedUsers, "LicencedUsers")
                    objXML.Extract(Me.LicencedSites, "LicencedSites")

                    objXML.Extract(Me.ISPSLHosted, "ISPSLHosted")

                    objXML.Extract(Me.GatewayServiceStatus, "ServiceGateway", False, False)
                    objXML.Extract(Me.QueryServiceStatus, "ServiceQuery", False, False)
                    objXML.Extract(Me.BotServiceStatus, "ServiceBot", False, False)
                    objXML.Extract(Me.OfflineServiceStatus, "ServiceOffline", False, False)
                    objXML.Extract(Me.SystemLocale, "SystemLocale", False, False)
                    objXML.Extract(Me.ServerUID, "ServerUid", False, False)
                    objXML.Extract(Me.MinimumPasswordLength, "MinimumPasswordLength")
                    objXML.Extract(Me.Suspended, "Suspended")
                    objXML.Extract(Me.SuspendedReason, "SuspendedReason", False, False)

                    ' The list is cleared even when the new payload has no FreeDiskSpace element,
                    ' so the previous drives never linger.
                    Me.FreeDiskSpaceList.Clear()
                    If strDiskSpaceXML.Length > 0 Then
                        ' A fragment containing an error tag yields the single entry "No Drives"
                        ' instead of per-drive entries.
                        If strDiskSpaceXML.IndexOf("<error>") = -1 Then
                            Dim objDisksContainer As New clsXML
                            Dim objDiskXML As New clsXML
                            Dim strDrive As String = ""
                            Dim strDiskLetter As String = ""
                            Dim strDiskSpaceAvalable As String = ""

                            objDisksContainer.XML = strDiskSpaceXML
                            ' This loop ends only when Extract leaves strDrive empty, so it
                            ' depends on each call yielding the next drive element in turn.
                            objDisksContainer.Extract(strDrive, "drive", True, False)
                            If strDrive.Length > 0 Then
                                Do
                                    objDiskXML.XML = strDrive
                                    objDiskXML.Extract(strDiskLetter, "letter", False, False)
                                    objDiskXML.Extract(strDiskSpaceAvalable, "space", False, False)
                                    ' Each entry is letter and space joined by one space, e.g.
                                    ' letter "C" and space "40" give "C 40"; FreeDiskSpace later
                                    ' joins these with commas.
                                    Me.FreeDiskSpaceList.Add(strDiskLetter & " " & strDiskSpaceAvalable)
                                    objDisksContainer.Extract(strDrive, "drive", True, False)
                                Loop Until strDrive.Length = 0
                            End If

                        Else
                            Me.FreeDiskSpaceList.Add("No Drives")
                        End If
                    End If

                    objSiteXML = New clsXML
                    objSitesList = New clsXML
                    strSiteXML = ""
                    strSitesList = ""
                    ' Sentinel starting values; intSiteKey is overwritten by each site's SiteKey
                    ' before it is used.
                    intSiteKey = -1000000000
                    intPort = -1000000000
                    Dim Site As clsServerStatusSite = Nothing

                    ' Collects every key present in this payload so that stale dictionary entries
                    ' can be found afterwards.
                    Dim SitesFromServer As New List(Of Integer)

                    ' Any real key replaces this on the first comparison. With site keys 5, 2 and
                    ' 9 the result is 2; with no sites it stays 99999999, and FirstSite then finds
                    ' nothing unless such a key exists.
                    intFirstSiteKey = 99999999 'Silly high number so we know the lowest value is the startup site BECAUSE IT'S CREATED FIRST :)


                    objXML.Extract(strSitesList, "Sites", True, False)
                    If strSitesList.Length > 0 Then
                        objSitesList.XML = strSitesList
                        objSitesList.Extract(strSiteXML, "Site", True, False)
                        If strSiteXML.Length > 0 Then
                            Do
                                objSiteXML.XML = strSiteXML
                                objSiteXML.Extract(intSiteKey, "SiteKey")
                                ' An existing site object is updated in place; only an unknown key
                                ' creates and registers a new one, so duplicate keys in one
                                ' payload update the same object.
                                If Not Sites.TryGetValue(intSiteKey, Site) Then
                                    Site = New clsServerStatusSite
                                    Site.SiteKey = intSiteKey
                                    Sites.TryAdd(intSiteKey, Site)
                                End If

                                SitesFromServer.Add(intSiteKey)

                                If intSiteKey < intFirstSiteKey Then
                                    intFirstSiteKey = intSiteKey
                                End If
                                objSiteXML.Extract(Site.Domain, "Domain", False, False)
                                objSiteXML.Extract(Site.SiteName, "Name", False, False)
                                objSiteXML.Extract(Site.Paused, "Paused")
                                objSiteXML.Extract(Site.CurrentVisitors, "CurrentVisitors")
                                objSiteXML.Extract(Site.TotalVisitors, "TotalVisitors")
                                objSiteXML.Extract(Site.PageViews, "PageViews")
                                objSiteXML.Extract(Site.Chats, "Chats")
                                objSiteXML.Extract(Site.ChatsMissed, "ChatsMissed")
                                objSiteXML.Extract(Site.ConnectedUsers, "Users")
                                objSiteXML.Extract(Site.UsersOnLine, "UsersOnline")
                                objSiteXML.Extract(Site.LastError, "LastError", False, False)
                                objSiteXML.Extract(Site.DatabaseOwn, "DatabaseOwn")
                                objSiteXML.Extract(Site.DatabaseName, "DatabaseName", False, False)
                                objSiteXML.Extract(Site.ConnectionString, "ConnectionString", False, False)
                                objSiteXML.Extract(Site.AzureArchiveEnabled, "AzureArchiveEnabled")
                                objSiteXML.Extract(Site.AzureArchiveEndPoint, "AzureArchiveEndPoint", False, False)
                                objSiteXML.Extract(Site.AzureArchiveKey, "AzureArchiveKey", False, False)
                                objSiteXML.Extract(Site.ExternalArchiveEnabled, "ExternalArchiveEnabled")
                                objSiteXML.Extract(Site.ExternalArchiveURL, "ExternalArchiveCallbackURL", False, False)
                                objSiteXML.Extract(Site.ExternalArchivePath, "ExternalArchivePath", False, False)
                                objSiteXML.Extract(Site.MaxVisitorsReached, "MaxReached")

                                ' This advances to the next Site element; the loop stops when none
                                ' is returned, mirroring the drive loop above.
                                objSitesList.Extract(strSiteXML, "Site", True, False)
                            Loop Until strSiteXML.Length = 0
                        End If

                        ' Pruning runs only when the counts differ. For example, with dictionary
                        ' keys {1,2,3} and server keys {1,3}, the counts are 3 against 2,
                        ' FirstSiteNotReceived returns site 2, and it is removed.
                        If Me.Sites.Count <> SitesFromServer.Count Then
                            'Need to remove any sites that no longer exist
                            Dim OldSite As clsServerStatusSite = FirstSiteNotReceived(SitesFromServer) 'site has been deleted
                            If OldSite IsNot Nothing Then
                                Do
                                    ' TryRemove writes the removed value back into OldSite. The
                                    ' next lookup then searches the shrunken dictionary, and a
                                    ' failed removal stops the loop so it cannot spin on the same
                                    ' site.
                                    If Sites.TryRemove(OldSite.SiteKey, OldSite) Then
                                        OldSite = FirstSiteNotReceived(SitesFromServer)
                                        'Loop until not found
                                    Else
                                        OldSite = Nothing
                                    End If
                                Loop Until OldSite Is Nothing
                            End If

                        End If

                    End If
                End If
            Catch ex As Exception
                ' Any parse failure is logged and swallowed. strXML has already been updated, so
                ' resending the same payload will not retry the parse, and fields assigned before
                ' the failure keep their new values.
                SystemError("clsServerStatus.XML", "")
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Returns the first dictionary site whose key is absent from SitesList, or Nothing when all
    ''' are present. Enumerating the concurrent dictionary does not throw if it changes meanwhile,
    ''' and any other error also yields Nothing.
    ''' </summary>
    Private ReadOnly Property FirstSiteNotReceived(SitesList As List(Of Integer)) As clsServerStatusSite
        Get
            Try
                For Each kvp As KeyValuePair(Of Integer, clsServerStatusSite) In Sites
                    If Not SitesList.Contains(kvp.Value.SiteKey) Then
                        Return kvp.Value
                    End If
                Next
                Return Nothing

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the site with the lowest key from the last parse. It returns Nothing before any
    ''' parse, when that key is no longer in Sites, or when the key is 0 or negative.
    ''' </summary>
    Public ReadOnly Property FirstSite As clsServerStatusSite
        Get
            Try
                If intFirstSiteKey > 0 Then
                    Dim objResult As clsServerStatusSite = Nothing

                    If Sites.TryGetValue(intFirstSiteKey, objResult) Then
                        Return objResult
                    End If


                End If

                Return Nothing

            Catch
                Return Nothing
            End Try
        End Get
    End Property


    Public ReadOnly Property UpTime As String
        Get
            Try
                ' Counts whole seconds from StartedDate to now and hands the count to the duration
                ' formatter; any failure gives an empty string.
                Return DateDiff(DateInterval.Second, Me.StartedDate, Now).DurationFromSecondsLong

            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Joins FreeDiskSpaceList with ", ", e.g. ["C 40", "D 10"] gives "C 40, D 10". An empty list
    ''' gives "".
    ''' </summary>
    Public ReadOnly Property FreeDiskSpace As String
        Get
            Dim strSpace As String
            Dim strResult As String

            Try
                strSpace = ""
                strResult = ""

                For Each strSpace In FreeDiskSpaceList
                    If strResult.Length > 0 Then strResult &= ", "
                    strResult &= strSpace

                Next

                Return strResult
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Property PublicIP As String
        Get
            Return strPublicIP
        End Get
        Set(value As String)
            Try
                strPublicIP = value

                ' Performs a blocking DNS lookup on every assignment to resolve a host name. If
                ' the lookup fails, PublicHostName falls back to the raw value, so it is never
                ' left unset.
                Dim IPHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(value)
                PublicHostName = IPHostEntry.HostName
            Catch
                PublicHostName = value
            End Try

        End Set
    End Property


End Class


''' <summary>
''' Plain per-site data, filled field by field from a Site element by clsServerStatus.XML and keyed
''' there by SiteKey.
''' </summary>
Public Class clsServerStatusSite
    Public SiteKey As Integer
    Public SiteName As String = ""
    Public Domain As String = ""

    Public CurrentVisitors As Integer
    Public TotalVisitors As Integer
    Public PageViews As Integer

    Public Chats As Integer
    Public ChatsMissed As Integer
    Public UsersOnLine As Integer
    Public Paused As Boolean

    Public ConnectedUsers As Integer
    Public LastError As String = ""
    Public DatabaseOwn As Boolean
    Public DatabaseName As String = ""
    Public ConnectionString As String = ""

    Public AzureArchiveEnabled As Boolean
    Public AzureArchiveEndPoint As String = ""
    Public AzureArchiveKey As String = ""

    Public ExternalArchiveEnabled As Boolean
    Public ExternalArchiveURL As String = ""
    Public ExternalArchivePath As String = ""
    Public MaxVisitorsReached As Boolean

End Class


''' <summary>
''' Keeps a list of news articles from an RSS feed or a server payload, and tracks read state and
''' when the feed was last checked. Both fetch methods share one Rss component.
''' </summary>
Public Class clsNewsFeed
    Public Articles As List(Of clsNewsArticle)

    ''' <summary>
    ''' A single component is reused by GetArticles and GetRecent, which is why each call reapplies
    ''' timeout, redirect and proxy settings before fetching.
    ''' </summary>
    Private ReadOnly IPRSS As Rss

    Private blnHasNews As Boolean
    Private dteLastChecked As Date
    Private strRSSUrl As String = "https://news.vendor.example/newsfeed/"
    Private strRSSLatestUrl As String = "https://news.vendor.example/newsfeed/latest/"
    ''' <summary>
    ''' Settings failures are logged rather than thrown. LastChecked starts two days back so
    ''' NeedsRefresh reports True for a new instance.
    ''' </summary>
    Public Sub New()
        Try
            Articles = New List(Of clsNewsArticle)
            IPRSS = New Rss
            IPRSS.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            IPRSS.FollowRedirects = RssFollowRedirects.frAlways
            IPRSS.Proxy.AutoDetect = True
            IPRSS.Firewall.AutoDetect = True
            Me.LastChecked = Now.AddDays(-2)
        Catch
            Globals.SystemError("clsNewsFeed.New", "")
        End Try
    End Sub

    Public Property RSSUrl As String
        Get
            Return strRSSUrl
        End Get
        Set(value As String)
            ' An empty assignment is ignored so the feed address can never be blanked;
            ' RSSLatestURL has no such guard.
            If value.Length > 0 Then strRSSUrl = value
        End Set
    End Property

    Public Property RSSLatestURL As String
        Get
            Return strRSSLatestUrl
        End Get
        Set(value As String)
            strRSSLatestUrl = value
        End Set
    End Property

    Public Property HasNews As Boolean
        Get
            Return blnHasNews
        End Get
        Set(value As Boolean)
            blnHasNews = value
        End Set
    End Property

    Public Property LastChecked As Date
        Get
            ' A default Date means it was never set, so the getter backfills two days ago,
            ' matching the constructor.
            If dteLastChecked = Nothing Then
                dteLastChecked = Now.AddDays(-2)
            End If
            Return dteLastChecked
        End Get
        Set(value As Date)
            dteLastChecked = value
        End Set
    End Property

    Public ReadOnly Property NeedsRefresh As Boolean
        Get
            If dteLastChecked = Nothing Then Return True
            ' Refresh is needed when the last check is more than 47 hour boundaries old (48 or
            ' more), or when no news is held yet. For example, a check made yesterday with HasNews
            ' True gives False.
            If DateDiff(DateInterval.Hour, Me.LastChecked, Now) > 47 Or blnHasNews = False Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Downloads the full feed and merges items into Articles by Guid. Existing articles are
    ''' updated in place, and unknown ones are appended. Returns the total article count, or 0 on
    ''' any failure.
    ''' </summary>
    Public Function GetArticles() As Integer
        Dim intArticle As Integer
        Dim objArticle As clsNewsArticle
        Dim strID As String
        Dim blnNew As Boolean

        Try
            ' Called before GetFeed on the shared component; the request settings are then
            ' reapplied, and the timeout here is 15 against 10 in GetRecent.
            IPRSS.Interrupt()
            IPRSS.FollowRedirects = RssFollowRedirects.frAlways
            IPRSS.Timeout = 15
            IPRSS.Proxy.AutoDetect = True
            IPRSS.Firewall.AutoDetect = True
            IPRSS.GetFeed(strRSSUrl)

            ' Articles already held before this fetch mean newly appearing items count as new and
            ' are marked unread. On a first load into an empty list, every item is marked read.
            If Articles.Count > 0 Then blnNew = True


            For intArticle = 0 To IPRSS.Items.Count - 1
                strID = IPRSS.Items(intArticle).Guid

                objArticle = Me.ArticleByID(strID)
                If objArticle Is Nothing Then
                    objArticle = New clsNewsArticle
                    objArticle.ID = strID
                    objArticle.IsRead = Not blnNew
                    Articles.Add(objArticle)
                End If

                objArticle.Author = IPRSS.Items(intArticle).Author
                Dim dtePublished As Date
                ' An unparseable publication date leaves PublishedDate as it was, which keeps the
                ' previous date for an existing article.
                If Date.TryParse(IPRSS.Items(intArticle).PubDate, dtePublished) Then objArticle.PublishedDate = dtePublished
                objArticle.Title = IPRSS.Items(intArticle).Title.HTMLDecode
                objArticle.Summary = IPRSS.Items(intArticle).Description.HTMLDecode

                objArticle.Category = IPRSS.Items(intArticle).Category
                ' Missing categories default to "Blog Post". All categories are then proper-cased,
                ' e.g. "news update" becomes "News Update".
                If objArticle.Category.Length = 0 Then objArticle.Category = "Blog Post"

                objArticle.Category = StrConv(objArticle.Category, VbStrConv.ProperCase)
                objArticle.URL = IPRSS.Items(intArticle).Link
            Next

            Return Articles.Count

        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fetches the latest feed and returns only its first item as a detached article that is not
    ''' added to Articles. It returns Nothing when the feed is empty or the fetch fails.
    ''' </summary>
    Private Function GetRecent() As clsNewsArticle
        Dim objArticle As clsNewsArticle

        Try
            IPRSS.Interrupt()
            IPRSS.Proxy.AutoDetect = True
            IPRSS.Firewall.AutoDetect = True
            IPRSS.Timeout = 10
            IPRSS.FollowRedirects = RssFollowRedirects.frAlways
            IPRSS.GetFeed(strRSSLatestUrl)

            If IPRSS.Items.Count > 0 Then
                objArticle = New clsNewsArticle
                objArticle.Author = IPRSS.Items(0).Author
                Dim dtePublished As Date
                If Date.TryParse(IPRSS.Items(0).PubDate, dtePublished) Then objArticle.PublishedDate = dtePublished
                objArticle.ID = IPRSS.Items(0).Guid
                objArticle.Title = IPRSS.Items(0).Title.HTMLDecode
                objArticle.Category = IPRSS.Items(0).Category
                objArticle.Summary = IPRSS.Items(0).Description.HTMLDecode
                objArticle.URL = IPRSS.Items(0).Link

                Return objArticle
            Else
                Return Nothing
            End If

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Linear search by exact ID match; returns the first match or Nothing, and also logs and
    ''' returns Nothing on error.
    ''' </summary>
    Public Function ArticleByID(ID As String) As clsNewsArticle
        Dim objArticle As clsNewsArticle

        Try
            For Each objArticle In Me.Articles
                If objArticle.ID = ID Then
                    Return objArticle
                End If
            Next

            Return Nothing

        Catch
            Globals.SystemError("clsNewsFeed.ArticleByID", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The getter emits each article's own XML on its own line. The setter rebuilds the list from
    ''' article elements, so the two round-trip through clsNewsArticle.XML.
    ''' </summary>
    Public Property XML As String
        Get
            Dim objResult As Text.StringBuilder
            Dim objArticle As clsNewsArticle

            Try
                objResult = New Text.StringBuilder()

                For Each objArticle In Me.Articles
                    objResult.AppendLine(objArticle.XML)
                Next

                Return objResult.ToString

            Catch
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim objXML As clsXML
            Dim objArticle As clsNewsArticle
            Dim strArticleXML As String = ""

            Try
                ' The list is cleared before the empty check, so assigning "" empties Articles
                ' while leaving HasNews unchanged.
                Articles.Clear()
                If value.Length > 0 Then
                    objXML = New clsXML
                    objXML.XML = value
                    objXML.Extract(strArticleXML, "article", True, False)
                    If strArticleXML.Length > 0 Then
                        Do
                            objArticle = New clsNewsArticle
                            objArticle.XML = strArticleXML
                            Me.Articles.Add(objArticle)
                            objXML.Extract(strArticleXML, "article", True, False)
                        Loop Until strArticleXML.Length = 0
                    End If
                    ' Sort uses clsNewsArticle's own comparison; afterwards only the first 30 are
                    ' kept. For example, 35 articles give RemoveRange(30, 5).
                    Articles.Sort()
                    If Articles.Count > 30 Then
                        Articles.RemoveRange(30, Articles.Count - 30)
                    End If
                    ' HasNews is set whenever a non-empty value was parsed, even if it held no
                    ' article elements.
                    Me.blnHasNews = True
                End If
            Catch
                Globals.SystemError("clsNewsFeed.XML.Set", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Merges articles from a server payload, matched by their id tag, into the existing list. It
    ''' records the check time, trims to 20, and returns whether any articles remain.
    ''' </summary>
    Public Function UpdateFromServer(Data As String) As Boolean
        Dim objXML As clsXML
        Dim objArticle As clsNewsArticle
        Dim strArticleXML As String = ""
        Dim strID As String = ""

        Try
            objXML = New clsXML
            strArticleXML = ""
            strID = ""
            ' The timestamp is taken before parsing, so NeedsRefresh treats a failed update as a
            ' completed check.
            dteLastChecked = Now

            objXML.XML = Data
            objXML.Extract(strArticleXML, "article", True, False)
            If strArticleXML.Length > 0 Then
                Do
                    strID = strArticleXML.ExtractTag("id")
                    objArticle = Me.ArticleByID(strID)
                    If objArticle Is Nothing Then
                        objArticle = New clsNewsArticle
                        Me.Articles.Add(objArticle)
                    End If
                    ' New and existing articles are both filled through XMLServer, so an existing
                    ' article is updated rather than duplicated.
                    objArticle.XMLServer = strArticleXML
                    objXML.Extract(strArticleXML, "article", True, False)
                Loop Until strArticleXML.Length = 0
            End If

            Me.Articles.Sort()
            ' This cap is 20, tighter than the 30 kept when loading through XML.
            If Me.Articles.Count > 20 Then
                Me.Articles.RemoveRange(20, Me.Articles.Count - 20)
            End If
            If Me.Articles.Count > 0 Then
                blnHasNews = True
            Else
                blnHasNews = False
            End If
            Return blnHasNews
        Catch
            Globals.SystemError("clsNewsFeeed.UpdateFromServer", "")
            Return False
        End Try
    End Function

    Public ReadOnly Property HasNew As Boolean
        Get
            Dim objRecent As clsNewsArticle
            Dim blnFound As Boolean

            Try
                ' Reading this property counts as a check and resets LastChecked, which affects
                ' NeedsRefresh.
                dteLastChecked = Now

                ' An empty list always reports news without fetching anything.
                If Articles.Count = 0 Then
                    Return True
                End If

                objRecent = Me.GetRecent

                blnFound = False
                If Not objRecent Is Nothing Then
                    For Each objArticle As clsNewsArticle In Me.Articles
                        If objArticle.ID = objRecent.ID Then
                            blnFound = True
                            Exit For
                        End If
                    Next
                Else
                    ' When the latest feed cannot be read or is empty, it reports nothing new
                    ' rather than guessing.
                    Return False
                End If

                ' True only when the latest item's ID is absent from Articles; an exception here
                ' reports True.
                Return Not (blnFound)

            Catch
                Return True
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any article has IsRead False; an empty list gives False.
    ''' </summary>
    Public ReadOnly Property HasUnRead As Boolean
        Get
            Try
                For Each objArticle As clsNewsArticle In Me.Articles
                    If objArticle.IsRead = False Then
                        Return True
                    End If
                Next

                Return False

            Catch
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Counts articles with IsRead False, giving 0 on an empty list or an error.
    ''' </summary>
    Public ReadOnly Property UnReadCount As Integer
        Get
            Dim intResult As Integer
            Try
                For Each objArticle As clsNewsArticle In Me.Articles
                    If objArticle.IsRead = False Then
                        intResult += 1
                    End If
                Next

                Return intResult

            Catch
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Errors during the loop are swallowed, so articles already visited stay marked read.
    ''' </summary>
    Public Sub MarkAllAsRead()
        Try
            For Each objArticle As clsNewsArticle In Me.Articles
                objArticle.IsRead = True
            Next
        Catch

        End Try
    End Sub

End Class
End Namespace
