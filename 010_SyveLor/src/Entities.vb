' Holds one day's visits for a site and builds visit records from a text feed. Update takes a
' block of newline-separated lines, or a message starting with "Error:", and either replaces or
' extends the Visits list. Each line is parsed by clsVisitList.LineData, which splits
' tab-separated fields and derives country, region and organization from the geo text. The list is
' then sorted with clsVisitList.CompareTo so higher VisitIDs come first, and the lookup properties
' scan it in order. Update reads ForSite, so it must be set before Update is called.
Imports WhosOnFirst.Control
Imports Newtonsoft.Json
Imports System.Net

Namespace SyveLor
    Public Class clsVisitListForDate
        Public ForDate As DateTime
        Public ForSite As clsSite
        Public Visits As List(Of clsVisitList)
        Public LastError As String
        Public VisitsReceived As Boolean
        ''' <summary>
        ''' Starts an hour before construction time; Update moves it to the moment of each call.
        ''' </summary>
        Public LastUpdated As DateTime
        Public Sub New()
            On Error Resume Next
            ForDate = Now.Date
            Visits = New List(Of clsVisitList)
            LastUpdated = Now.AddMinutes(-60)
        End Sub
        ''' <summary>
        ''' Counts visits whose AlertNo equals the argument; any exception, such as Visits being
        ''' Nothing, yields 0.
        ''' </summary>
        Default Public ReadOnly Property CountForAlertType(ByVal AlertNo As Integer) As Integer
            Get
                Try
                    Dim l As Integer = 0
                    For Each vis As clsVisitList In Me.Visits
                        If vis.AlertNo = AlertNo Then l += 1
                    Next
                    Return l
                Catch
                    Return 0
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Highest VisitID in the list, found by a full scan; an empty list, or one whose IDs are
        ''' all zero or negative, gives 0.
        ''' </summary>
        Public ReadOnly Property LastID As Integer
            Get
                Try
                    Dim lid As Integer = 0
                    For Each vis As clsVisitList In Visits
                        If vis.VisitID > lid Then lid = vis.VisitID
                    Next
                    Return lid
                Catch
                    Return 0
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Returns the first visit with a matching VisitID, or Nothing when none matches or the
        ''' scan fails.
        ''' </summary>
        Public ReadOnly Property VisitForID(ByVal ID As Integer) As clsVisitList
            Get
                Try
                    For Each vis As clsVisitList In Me.Visits
                        If vis.VisitID = ID Then Return vis
                    Next
                    Return Nothing
                Catch
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' A visit matches only when IP, UserName and VisitNumber all equal the arguments; the
        ''' first such visit in list order is returned.
        ''' </summary>
        Public ReadOnly Property VisitForIPUserNameVisitNumber(ByVal IP As String, ByVal UserName As String, ByVal VisitNumber As Integer) As clsVisitList
            Get
                Try
                    For Each vis As clsVisitList In Me.Visits
                        If vis.IP = IP AndAlso (vis.UserName = UserName And vis.VisitNumber = VisitNumber) Then Return vis
                    Next
                    Return Nothing
                Catch
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' FromID of 0 with a non-error payload starts a fresh list numbered from 1; otherwise new
        ''' lines are appended and numbered on from the current count, e.g. 5 existing visits plus 3
        ''' new lines get Numbers 6, 7 and 8.
        ''' </summary>
        Public Sub Update(ByVal Data As String, ByVal FromID As Integer)
            Try
                Dim p As Integer
                ' An "Error:" reply with FromID 0 keeps the existing list instead of clearing it;
                ' a missing list is always recreated.
                If (FromID = 0 And Mid(Data, 1, 6) <> "Error:") Or Me.Visits Is Nothing Then
                    Me.Visits = New List(Of clsVisitList)
                    p = 0
                Else
                    p = Me.Visits.Count
                End If
                Me.VisitsReceived = True
                Me.LastUpdated = Now
                ' The text after the six-character prefix becomes LastError and no visits are
                ' added.
                If Mid(Data, 1, 6) = "Error:" Then
                    Me.LastError = Mid(Data, 7)
                Else
                    Me.LastError = ""
                    If Data.Length > 0 Then
                        ' Lines are split on line feed only; empty pieces, such as one after a
                        ' trailing line feed, are skipped.
                        Dim vlist As List(Of String) = Data.Split(vbLf).ToList
                        For Each dline As String In vlist
                            If dline.Length > 0 Then
                                Dim vis As New clsVisitList
                                vis.LineData = dline
                                vis.Site = Me.ForSite
                                vis.IsNewRecord = True
                                ' For any date other than the site's current date every line is
                                ' kept; for today, lines with an empty FirstPage are dropped and
                                ' do not use up a Number. A Nothing ForSite throws here and ends
                                ' the whole update.
                                If Me.ForDate <> Me.ForSite.SiteCurrentTime.Date Or vis.FirstPage.Length > 0 Then
                                    p += 1
                                    vis.Number = p
                                    Me.Visits.Add(vis)
                                End If
                            End If
                        Next
                        ' Numbers are given in arrival order before sorting, so after the sort a
                        ' visit's Number need not match its position.
                        Me.Visits.Sort()
                    End If
                End If
            Catch
                ' Any failure is reported through SystemError; visits already added stay in the
                ' list.
                SystemError("clsVisitListForDate.Update", "")
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One visit record, filled from a tab-separated line and ordered by descending VisitID.
    ''' </summary>
    Public Class clsVisitList
        Implements IComparable(Of clsVisitList)
        Public IP As String = ""
        Public UserName As String = ""
        Public DNS As String = ""
        Public GeoIP As String = ""
        Public VKey As String = ""
        Public VisitID As Integer
        Public VisitNumber As Integer
        Public AlertNo As Integer
        Public VisitDate As DateTime
        Public Visits As Integer
        Public PagesSeen As Integer
        Public SecondsOnSite As Integer
        Public ProspectTypes As Integer
        Public Cost As Single
        Public Revenue As Single
        Public FirstPage As String = ""
        Public FirstDate As DateTime
        Public LastDate As DateTime
        Public OperatingSystem As String = ""
        Public Browser As String = ""
        Public SearchEngine As String = ""
        Public Referrer As String = ""
        Public ReferrerQuery As String = ""
        Public ContactName As String = ""
        Public ContactEmail As String = ""
        Public ContactCompany As String = ""
        Public IsAlert As Boolean
        Public IsSpider As Boolean
        Public IsProspect As Boolean
        Public IsCustomer As Boolean
        Public IsInvited As Boolean
        Public IsChatted As Boolean
        Public Number As Integer
        Public Country As String = ""
        Public Region As String = ""
        Public Organization As String = ""
        Public SiteKey As String = ""
        Public Site As clsSite
        Public IsNewRecord As Boolean
        Public VisitDetail As clsVisitDetail
        Public VisitDetailUpdated As Boolean
        Public ReadOnly Property VisitDuration As String
            Get
                Return DurationFromSeconds(Me.SecondsOnSite)
            End Get
        End Property
        ''' <summary>
        ''' Set only by LineData from the time of day of VisitDate.
        ''' </summary>
        Private intSecondsSinceMidnight As Integer
        ''' <summary>
        ''' Expects 27 tab-separated fields in fixed positions. If a field is missing or a
        ''' conversion fails, the exception is swallowed: fields already assigned stay set, and the
        ''' flags, country, region, organization and seconds-since-midnight are left unset.
        ''' </summary>
        Public WriteOnly Property LineData() As String
            Set(ByVal value As String)
                Try
                    If value.Length = 0 Then Exit Property
                    Dim sa() As String = value.Split(vbTab)
                    Me.SiteKey = sa(0)
                    Me.VKey = sa(1).DecodeTabsAndLf
                    Dim af As String = sa(2)
                    IP = sa(3)
                    Me.GeoIP = sa(4).DecodeTabsAndLf
                    DNS = sa(5).DecodeTabsAndLf
                    VisitID = sa(6).IntFromString
                    AlertNo = sa(7).IntFromString
                    VisitNumber = sa(8).IntFromString
                    Me.VisitDate = sa(9).DateFromString
                    Visits = sa(10).IntFromString
                    PagesSeen = sa(11).IntFromString
                    SecondsOnSite = sa(12).IntFromString
                    ProspectTypes = sa(13).IntFromString
                    ' CSng throws on non-numeric text, which ends parsing at this point.
                    Cost = CSng(sa(14))
                    Me.Revenue = CSng(sa(15))
                    FirstPage = sa(16).DecodeTabsAndLf
                    FirstDate = sa(17).DateFromString
                    LastDate = sa(18).DateFromString
                    Me.OperatingSystem = sa(19)
                    Browser = sa(20)
                    SearchEngine = sa(21)
                    Me.Referrer = sa(22)
                    Me.ReferrerQuery = sa(23)
                    Me.ContactName = sa(24)
                    Me.ContactEmail = sa(25)
                    Me.ContactCompany = sa(26)
                    ' UserName is characters 3 to 17 of VKey, trimmed; a shorter VKey gives a
                    ' shorter or empty name.
                    Me.UserName = Mid(Me.VKey, 3, 15).Trim
                    ' Positions 1 to 6 of the flag field map to alert, invited, chatted, prospect,
                    ' customer and spider, with "1" meaning true; a shorter field leaves the
                    ' remaining flags false because Mid returns an empty string past the end.
                    If af.Length > 0 Then
                        Me.IsAlert = CBool(IIf(Mid(af, 1, 1) = "1", True, False))
                        Me.IsInvited = CBool(IIf(Mid(af, 2, 1) = "1", True, False))
                        Me.IsChatted = CBool(IIf(Mid(af, 3, 1) = "1", True, False))
                        Me.IsProspect = CBool(IIf(Mid(af, 4, 1) = "1", True, False))
                        Me.IsCustomer = CBool(IIf(Mid(af, 5, 1) = "1", True, False))
                        Me.IsSpider = CBool(IIf(Mid(af, 6, 1) = "1", True, False))
                    End If
                    Dim ix As Integer
                    If Me.SearchEngine.Length = 0 And Me.Referrer.Length > 0 Then
                        ix = Me.Referrer.IndexOf("://")
                        If ix > 0 Then Me.SearchEngine = Mid(Me.Referrer, ix + 4).Trim
                    End If
                    ' Example "US (California) - ExampleNet": Country takes the text before "-",
                    ' trimmed, then cut before "(" to "US " (the trailing space stays); Region is
                    ' "California"; Organization is "ExampleNet". With no "-" and no "(", Country
                    ' is the whole GeoIP.
                    If Me.GeoIP.Length > 0 Then
                        ix = Me.GeoIP.IndexOf("-")
                        If ix > 0 Then
                            Me.Country = Mid(Me.GeoIP, 1, ix).Trim
                            ix = Me.Country.IndexOf("(")
                            If ix > 0 Then Me.Country = Mid(Me.Country, 1, ix)
                        Else
                            ix = Me.GeoIP.IndexOf("(")
                            If ix > 0 Then
                                Me.Country = Mid(Me.GeoIP, 1, ix).Trim
                            Else
                                Me.Country = Me.GeoIP
                            End If
                        End If
                        ix = Me.GeoIP.IndexOf("(")
                        If ix > 0 Then
                            Me.Region = Mid(Me.GeoIP, ix + 2)
                            ix = Me.Region.IndexOf(")")
                            If ix > 0 Then Me.Region = Mid(Me.Region, 1, ix)
                        End If
                        ' InStrRev is 1-based, so ix + 2 skips the last "-" and the space after
                        ' it; an organization equal to the region is cleared.
                        ix = InStrRev(Me.GeoIP, "-")
                        If ix > 0 Then
                            Me.Organization = Mid(Me.GeoIP, ix + 2)
                            If Me.Organization = Me.Region Then Me.Organization = ""
                        End If
                    End If
                    ' E.g. 14:05:30 gives 50400 + 300 + 30 = 50730.
                    Me.intSecondsSinceMidnight = (Me.VisitDate.Hour * 3600) + (Me.VisitDate.Minute * 60) + Me.VisitDate.Second
                Catch
                End Try
            End Set
        End Property
        ''' <summary>
        ''' DNS name, or IP when DNS is empty, prefixed with the contact name in brackets when one
        ''' is known, e.g. "(Contact) host.example".
        ''' </summary>
        Public ReadOnly Property DNSAndName As String
            Get
                Try
                    Dim s As String
                    If Me.DNS.Length > 0 Then s = Me.DNS Else s = Me.IP
                    If Me.ContactName.Length > 0 Then s = "(" & Me.ContactName & ") " & s
                    Return s
                Catch
                    Return Me.IP
                End Try
            End Get
        End Property
        Public ReadOnly Property DNSOrIP As String
            Get
                If Me.DNS.Length > 0 Then
                    Return Me.DNS
                Else
                    Return Me.IP
                End If
            End Get
        End Property
        Public ReadOnly Property SecondsSinceMidnight As Integer
            Get
                Return intSecondsSinceMidnight
            End Get
        End Property
        ''' <summary>
        ''' Later visits give smaller values, e.g. 23:59:59 gives 1 and midnight gives 86400.
        ''' </summary>
        Public ReadOnly Property SortOrderFromMidnightDesending As Integer
            Get
                Return 86400 - intSecondsSinceMidnight
            End Get
        End Property
        ''' <summary>
        ''' A blank or whitespace-only term matches every visit; otherwise an ordinal,
        ''' case-insensitive substring search over nine text fields. IP, UserName, Country, Region
        ''' and Organization are not searched, and a Nothing term ends up returning False.
        ''' </summary>
        Default Public ReadOnly Property Contains(ByVal SearchTerm As String) As Boolean
            Get
                Try
                    If SearchTerm.Trim.Length = 0 Then Return True
                    If Me.DNS.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.GeoIP.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.FirstPage.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.Browser.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.OperatingSystem.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.Referrer.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.ContactName.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.ContactEmail.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    If Me.ContactCompany.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) <> -1 Then Return True
                    Return False
                Catch
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns -1 only when this VisitID is larger, otherwise 1, including for equal IDs, so
        ''' List.Sort puts higher IDs first; a Nothing argument throws inside the Try and returns 0.
        ''' </summary>
        Public Function CompareTo(ByVal other As clsVisitList) As Integer Implements IComparable(Of clsVisitList).CompareTo
            Try
                If Me.VisitID > other.VisitID Then
                    Return -1
                Else
                    Return 1
                End If
            Catch
                Return 0
            End Try
        End Function
    End Class
End Namespace
