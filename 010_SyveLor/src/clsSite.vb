' Holds the state of one monitored website: its settings, live visitor counts, day and month
' totals, previous-chat and search state, and per-date visit lists. The constructor creates the
' lists and totals objects, places TotalsToday inside TotalsByDay, then zeroes the counters, so
' later members can use these objects without null checks. Visitor counts change through the
' CurrentVisitors setter or the plus and minus helpers, which keep the count at zero or above and
' set ISDirty. DayTotalsFromStringArray parses a server reply into TotalsByDay and TotalsToday.
' The per-date lookups compare only the date part, and they return Nothing or False instead of
' throwing.
Namespace SyveLor
Public Class clsSite
    ''' <summary>
    ''' Backing field for MyServer. TrackingCode reads the gateway addresses and port flag from it.
    ''' </summary>
    Dim ConnectedServer As clsServer
    Public Alerts As List(Of clsAlertItem)
    Public DynamicInvites As List(Of clsDynamicInvite)
    Public DynamicInvitesAvailable As Boolean
    Public SelectedInviteNo As Integer
    Public AllowInvite As Boolean
    Public ChatAllowFileUpload As Boolean
    Public ChatCustomInvitesXML As String = ""
    Public ChatDisableFileSend As Boolean 'Setting for live chat
    Public ChatSkillRulesXML As String = ""
    Public ChatSLAError As Integer
    Public ChatSLAWarning As Integer
    Public ChatOnDemandFieldsEnabled As Boolean 'parsed to allow/disallow on-demand fields for LivePro chat
    Public ChatOnDemandFields As List(Of clsChatSurveyField)      'Holds on-demand survey from server.
    Public Domain As String = ""
    Public Filter As String = ""
    ''' <summary>
    ''' Offset in seconds that SiteCurrentTime adds to UTC. Zero makes SiteCurrentTime return the
    ''' local machine time instead.
    ''' </summary>
    Public UTCBias As Integer
    Public Group As String = ""
    Public GroupNo As Integer
    Public LastAlerts As String = ""
    Public LastAlertsTime As DateTime
    Public LastProspects As String = ""
    Public LastProspectsTime As DateTime
    Public Level As Integer
    Public WorkPeriodID As String = ""
    Public HasCodeEmbedded As Boolean = True
    Public NoWaitedForMoreThan1m As Integer
    Public NoWaitedForMoreThan30s As Integer
    Public Paused As Boolean
    Public ProspectTypes As List(Of String)
    Public SiteKey As String = ""
    Public SiteName As String = ""
    Public ShowVisitorsGroupBy As Integer = 0
    Public ShowVisitorsOfType As Integer = 0
    Public ShowVisitListOfType As Integer = 0
    Public ShowVisitListOfAlertNo As Integer = 0
    Public ShowVisitListGroupBy As Integer = 0
    Public ShowVisitListContaining As String = ""
    Public TwilioEnabled As Boolean
    Public TwilioFrom As String = ""
    Public TwilioSID As String = ""
    Public TwilioToken As String = ""
    Public TwilioCallbackEnabled As Boolean
    Public TwilioCallbackSay As String = ""
    Public VideoChatActive As Boolean
    Public VideoChatUserName As String = ""
    Public VideoChatPassword As String = ""
    Public VideoChatSessionSerial As String = "SESSION_SERIAL"
    Public VideoChatSessionServer As String = ""
    Public VideoChatSessionError As String = ""
    Public RemoteControlActive As Boolean
    Public RemoteControlUsername As String = ""
    Public RemoteControlPassword As String = "REMOTE_CONTROL_PASSWORD"
    Public RemoteControlSessionSerial As String = "SESSION_SERIAL"
    Public RemoteControlSessionServer As String = "cobrowse1.example"
    Public RemoteControlSessionError As String = ""
    Public LastUploadedFile As String = ""
    Public TranslationActive As Boolean
    Public TranslationPassword As String = ""
    Public TranslationUsername As String = ""
    Public UploadedFiles As List(Of String)
    Public VDCustom As Boolean
    Public VDCustomTitle As String = ""
    Public VDCustomURL As String = ""
    Public TicketingActive As Boolean
    Public TicketCategories As String = ""
    Public TicketFromAddress As String = ""
    Public TicketReplyTemplate As String = ""
    ''' <summary>
    ''' Set by the visitor-count mutators and by DayTotalsFromStringArray whenever visible figures
    ''' change. The constructor starts it as True.
    ''' </summary>
    Public ISDirty As Boolean
    Public CanSMS As Boolean
    Public ChatAllowEmoji As Boolean = True
    Public ChatWrapUp As clsChatWrapUp
    Public ChatTags As List(Of String) 'Is the list of all tags that were previously used in this site. It is on-demand.
    Public CRMSettings As clsSiteCRMSettings
    Public Braintree As clsBraintreeSettings
    Public Upscope As clsUpscopeSettings
    Public MitelMicollabPhone As Boolean
    Public DetailReceived As Boolean
    Public DaySummaryReceived As Boolean
    Public MonthSummaryRequested As Boolean
    Public MonthSummaryReceived As Boolean
    Public PreviousChats As dctPreviousChats
    ''' <summary>
    ''' Read by PreviousChatsTodayNeedReload. When it holds the default DateTime, a reload is always
    ''' reported as needed.
    ''' </summary>
    Public PreviousChatsLastRequestedForToday As DateTime
    Public PreviousChatsRequestedForDates As List(Of DateTime)
    Public PreviousChatSelectedChatUID As String = ""
    Public PreviousChatsGridView As Boolean
    Public Visitors As dctVisitors
    Public VisitorsGridView As Boolean
    Public Tickets As dctTickets
    ''' <summary>
    ''' The constructor fills this with seven empty totals, so indexes 0 to 6 are valid.
    ''' </summary>
    Public TotalsWeekDays As List(Of clsDayTotals)
    ''' <summary>
    ''' The constructor puts the same object held in TotalsToday into this list. Changes made
    ''' through either reference show in both.
    ''' </summary>
    Public TotalsByDay As List(Of clsDayTotals)
    Public TotalsLastMonthToCurrentDay As clsDayTotals
    Public TotalsLastMonth As clsDayTotals
    Public TotalsThisMonth As clsDayTotals
    Public TotalsToday As clsDayTotals
    Public ChatSearchRunning As Boolean
    Public ChatSearchRunningPrevious As Boolean
    Public ChatSearchForPrevious As Boolean
    Public ChatSearchResults As List(Of clsPreviousChat)
    Public ChatSearchLastError As String = ""
    Public ChatSearchLastSearchTerm As String = ""
    Public ChatSearchLastFromDate As DateTime
    Public ChatSearchLastToDate As DateTime
    Public ChatSearchSelectedChatUID As String = ""
    Public ChatSearchGridView As Boolean
    Public VisitLists As List(Of clsVisitListForDate)
    Public VisitListsRunning As Boolean
    Public TransferQueues As New List(Of TransferQueue)
    Public ChatTranscriptTemplate As String = ""

    Public ServerRestrictionPreventChatBlock As Boolean

    ''' <summary>
    ''' Never set below zero by this class. The setter and the minus helper clamp it.
    ''' </summary>
    Private intCurrentVisitors As Integer
    ''' <summary>
    ''' High-water mark raised only by the CurrentVisitors setter. ClearTotals and the PeakVisitors
    ''' setter are the only places that lower it.
    ''' </summary>
    Private intPeakVisitors As Integer
    Public StatsLastUpdated As DateTime
    Public MaxVisitorsReached As Boolean

    ''' <summary>
    ''' Cache filled on the first read of DomainForFile.
    ''' </summary>
    Private strDomainForFile As String = ""

    ''' <summary>
    ''' The construction order matters: Alerts must exist before ClearTotals runs, because
    ''' ClearTotals walks it. Any failure is reported through SystemError and is not rethrown, so
    ''' the object may be left partly built.
    ''' </summary>
    Public Sub New()
        Try
            Visitors = New dctVisitors
            ' The child dictionaries get a back-reference to this site.
            Tickets = New dctTickets : Tickets.Site = Me
            PreviousChats = New dctPreviousChats : PreviousChats.ThisSite = Me
            PreviousChatsRequestedForDates = New List(Of DateTime)
            Alerts = New List(Of clsAlertItem)
            DynamicInvites = New List(Of clsDynamicInvite)
            ChatOnDemandFields = New List(Of clsChatSurveyField)
            UploadedFiles = New List(Of String)
            ProspectTypes = New List(Of String)
            TotalsWeekDays = New List(Of clsDayTotals)
            TotalsLastMonthToCurrentDay = New clsDayTotals
            TotalsLastMonth = New clsDayTotals
            TotalsThisMonth = New clsDayTotals
            ' TotalsToday always represents one day, unlike the month totals.
            TotalsToday = New clsDayTotals : TotalsToday.TotalDays = 1
            TotalsByDay = New List(Of clsDayTotals)
            VisitLists = New List(Of clsVisitListForDate)
            TotalsByDay.Add(TotalsToday)
            ChatSearchResults = New List(Of clsPreviousChat)
            ChatWrapUp = New clsChatWrapUp
            CRMSettings = New clsSiteCRMSettings
            Braintree = New clsBraintreeSettings
            Upscope = New clsUpscopeSettings
            ChatTags = New List(Of String)

            Dim intCount As Integer
            For intCount = 0 To 6
                TotalsWeekDays.Add(New clsDayTotals)
            Next

            ' Backdates the stats timestamp by ten seconds. DayTotalsFromStringArray does the
            ' same.
            StatsLastUpdated = Now.AddSeconds(-10)
            ISDirty = True
            ClearTotals()
        Catch
            SystemError("clsSite.New", "")
        End Try
    End Sub

    Public Property MyServer As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property

    ReadOnly Property URL As String
        Get
            Dim TextURL As String

            ' Any domain whose first four letters are "http", in any case, is treated as already
            ' having a scheme.
            If Mid(Domain, 1, 4).ToLower <> "http" Then
                TextURL = ("http://" & Domain)
            Else
                TextURL = Domain
            End If

            If Mid(TextURL, TextURL.Length, 1) <> "/" Then
                TextURL = TextURL & "/" 'Add a / to the end if there is not 1 there already.
            End If

            Return TextURL
        End Get
    End Property

    ''' <summary>
    ''' True only when both CRM integration and the client form in chat are switched on.
    ''' </summary>
    ReadOnly Property CRMTabEnabled As Boolean
        Get
            If CRMSettings.Enabled = True And CRMSettings.ChatShowClientForm = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Default property, so indexing a site with these five arguments returns the CRM URL. Every
    ''' value is URL-encoded into the query string after the server's CRM endpoint. The current
    ''' user's name and the global charts URL are added as well. Returns an empty string when CRM is
    ''' disabled.
    ''' </summary>
    Default ReadOnly Property CRMUrl(ChatUID As String, VisitorName As String, EmailAddress As String, CompanyName As String, PhoneNumber As String) As String
        Get
            If CRMSettings.Enabled = True Then

                Return $"{MyServer.CRMEndpoint}Auth?servername={CRMSettings.ServerUID.URLEncode}&domain={Domain.URLEncode}&source=client&operator={Globals.ThisServer.MyConnectedUser.UserName.URLEncode}&id={ChatUID.URLEncode}&name={VisitorName.URLEncode}&emailaddress={EmailAddress.URLEncode}&companyname={CompanyName.URLEncode}&phonenumber={PhoneNumber.URLEncode}&webchartsurl={Globals.WebChartsURL.URLEncode}"

            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns the first entry whose date part matches, ignoring time. For example, 10:00 and 23:59
    ''' on the same day find the same entry. Returns Nothing when there is no match or when the scan
    ''' fails.
    ''' </summary>
    ReadOnly Property TotalsForDate(ForDate As DateTime) As clsDayTotals
        Get
            Try
                For Each oTotals In TotalsByDay
                    If oTotals.ForDate.Date = ForDate.Date Then Return oTotals
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ReadOnly Property HasTotalsForDate(ForDate As DateTime) As Boolean
        Get
            Try
                For Each oTotals In TotalsByDay
                    If oTotals.ForDate.Date = ForDate.Date Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same date-only, first-match lookup as TotalsForDate, but over VisitLists.
    ''' </summary>
    ReadOnly Property VisitListForDate(ForDate As DateTime) As clsVisitListForDate
        Get
            Try
                For Each oVisitList In VisitLists
                    If oVisitList.ForDate.Date = ForDate.Date Then Return oVisitList
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' An entry existing for the date is not enough. The result is that entry's VisitsReceived
    ''' flag, so a list still being fetched reports False.
    ''' </summary>
    ReadOnly Property HasVisitListForDate(ForDate As DateTime) As Boolean
        Get
            Try
                For Each oVisitList In VisitLists
                    If oVisitList.ForDate.Date = ForDate.Date Then
                        Return oVisitList.VisitsReceived
                    End If
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True if any stored day is strictly earlier than the given date. Together with
    ''' HasTotalsAfterDate, it tells whether there is stored data on either side of a date.
    ''' </summary>
    ReadOnly Property HasTotalsBeforeDate(ForDate As DateTime) As Boolean
        Get
            Try
                For Each oTotals In TotalsByDay
                    If oTotals.ForDate.Date < ForDate.Date Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
    ReadOnly Property HasTotalsAfterDate(ForDate As DateTime) As Boolean
        Get
            Try
                For Each oTotals In TotalsByDay
                    If oTotals.ForDate.Date > ForDate.Date Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Negative values are stored as 0. Writing the current value again does nothing, so ISDirty is
    ''' only set on a real change. Each increase above the peak also raises PeakVisitors.
    ''' </summary>
    Public Property CurrentVisitors As Integer
        Get
            Return intCurrentVisitors
        End Get
        Set(value As Integer)
            If value <> intCurrentVisitors Then
                If value < 0 Then value = 0
                intCurrentVisitors = value
                If intCurrentVisitors > intPeakVisitors Then intPeakVisitors = intCurrentVisitors
                ISDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the value without any check. ClearTotals uses it to reset the peak to 0.
    ''' </summary>
    Public Property PeakVisitors As Integer
        Get
            Return intPeakVisitors
        End Get
        Set(value As Integer)
            intPeakVisitors = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the setter, this does not raise PeakVisitors.
    ''' </summary>
    Public Sub CurrentVisitorsPlusOne()
        intCurrentVisitors += 1
        ISDirty = True
    End Sub
    Public Sub CurrentVisitorMinusOne()
        intCurrentVisitors -= 1
        If intCurrentVisitors < 0 Then intCurrentVisitors = 0
        ISDirty = True
    End Sub

    ''' <summary>
    ''' Returns an empty string in every failure case: translation switched off, credentials
    ''' missing, no target language, same source and target, or an exception. Callers cannot tell
    ''' these cases apart from an empty translation.
    ''' </summary>
    Public Function Translate(Text As String, ToLanguage As String, Optional FromLanguage As String = "") As String
        Try
            If TranslationActive = True And TranslationUsername.Length > 0 And TranslationPassword.Length > 0 And ToLanguage.Length > 0 Then
                ' With no source language given, the application's current language is used. If
                ' that equals ToLanguage, the method returns an empty string.
                If FromLanguage.Length = 0 Then FromLanguage = CurrentLanguage
                If FromLanguage <> ToLanguage Then
                    Return QUAROVIOTranslate.Translate("", TranslationUsername, TranslationPassword, Text, ToLanguage, FromLanguage)
                Else
                    Return "" 'Cannot translate from and to the same language.
                End If
            Else
                Return "" 'This site is not setup for translations.
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' For example, a site named "Shop" with 3 visitors that is paused shows "Shop [3] (Paused)".
    ''' With 0 visitors the bracket is left out.
    ''' </summary>
    ReadOnly Property Description As String
        Get
            Try
                Dim strDescription As String = SiteName
                If CurrentVisitors > 0 Then strDescription &= " [" & CurrentVisitors.ToString & "]"
                If Paused = True Then strDescription &= " (Paused)"
                Return strDescription
            Catch
                Return SiteName
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chooses the plain or SSL gateway address based on Secure, and adds the matching http or
    ''' https scheme. When NoChatButton is set, the snippet blanks sWOResponse before calling
    ''' sWOTrackPage. Returns an empty string on failure, for example when no server is connected.
    ''' </summary>
    ReadOnly Property TrackingCode(Secure As Boolean, Optional NoChatButton As Boolean = False) As String
        Get
            Try
                Dim strGatewayAddress As String = ""
                If Secure = False Then
                    strGatewayAddress = ConnectedServer.GatewayAddress
                Else
                    strGatewayAddress = ConnectedServer.GatewayAddressSSL
                End If
                Dim strTrackingURL As String = strGatewayAddress & "/include.js?domain=" & Domain

                Dim strCode As String = "<!-- Embedded " & AppTitle & " Start"
                ' The HTTP or HTTPS wording is added to the comment only when the gateway does not
                ' use standard ports.
                If ConnectedServer.GatewayUsingStandardPorts = False Then
                    If Secure = False Then
                        strCode &= " for HTTP pages"
                    Else
                        strCode &= " for HTTPS pages"
                    End If
                End If
                strCode &= " -->" & vbNewLine
                strCode &= "<script type='text/javascript' src='http" & IIf(Secure = True, "s", "").ToString & "://" & strTrackingURL & "'></script>" & vbNewLine
                strCode &= "<script type='text/javascript' >" & vbNewLine
                If NoChatButton = True Then strCode &= "sWOResponse='';" & vbNewLine
                ' The call is guarded, so the page does not fail when the included script has not
                ' defined sWOTrackPage.
                strCode &= "if(sWOTrackPage)sWOTrackPage();" & vbNewLine
                strCode &= "</script>" & vbNewLine
                strCode &= "<!-- Embedded " & AppTitle & " End -->" & vbNewLine

                Return strCode
            Catch
                SystemError("clsSite.TrackingCode", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Linear scan that returns the name of the first alert with this number, or an empty string
    ''' when none matches.
    ''' </summary>
    Public Function AlertDescription(ByVal AlertNumber As Integer) As String
        Try
            For i As Integer = 0 To Alerts.Count - 1
                If Alerts.Item(i).AlertNo = AlertNumber Then Return Alerts.Item(i).Name
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Bit n-1 of the mask selects ProspectTypes(n-1); bits past the end of the list are ignored.
    ''' With four types, a mask of 5 (bits 0 and 2) gives "[first] [third]". Zero gives an empty
    ''' string.
    ''' </summary>
    Public Function ProspectTypeHeadings(ByVal ProspectTypesNumber As Integer) As String
        Try
            Dim intCount As Integer
            Dim strText As String = ""
            If ProspectTypesNumber <> 0 Then
                For intCount = 1 To 32
                    ' Computed as Long, so 2^31 for bit 32 does not overflow an Integer.
                    Dim intValue As Long = CLng(2 ^ (intCount - 1))
                    ' A bit is set when masking it out of the number leaves the bit unchanged.
                    If intValue = (intValue And ProspectTypesNumber) Then
                        If intCount <= ProspectTypes.Count Then strText += "[" & ProspectTypes(intCount - 1) & "] "
                    End If
                Next
            End If
            Return strText.Trim
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Despite the name, this is a case-insensitive prefix match on the site name or the domain.
    ''' For example, "sho" matches "Shop", but "hop" does not. Empty input always matches.
    ''' </summary>
    ReadOnly Property Contains(EnteredText As String) As Boolean
        Get
            If EnteredText.Length = 0 Then Return True 'Nothing entered - always contains
            Dim intLen As Integer = EnteredText.Length
            If intLen > 0 Then
                If SiteName.Length >= intLen Then If String.Equals(Mid(SiteName, 1, intLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
                If Domain.Length >= intLen Then If String.Equals(Mid(Domain, 1, intLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' For example, a UTCBias of 3600 returns UTC plus one hour. A bias of 0 returns the machine's
    ''' local time, not UTC.
    ''' </summary>
    ReadOnly Property SiteCurrentTime As DateTime
        Get
            If UTCBias = 0 Then
                Return Now
            Else
                Return DateAdd(DateInterval.Second, UTCBias, Now.ToUniversalTime)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Errors are ignored so a failing alert does not stop the rest from being cleared. The
    ''' constructor calls this after Alerts exists.
    ''' </summary>
    Public Sub ClearTotals()
        On Error Resume Next
        CurrentVisitors = 0
        PeakVisitors = 0
        For intCount As Integer = 0 To Alerts.Count - 1
            Alerts(intCount).ClearTotals()
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the count from the Visitors dictionary. Going through the setter updates the peak
    ''' and ISDirty.
    ''' </summary>
    Public Sub RefreshVisitorTotals()
        Try
            If Visitors Is Nothing Then Exit Sub
            CurrentVisitors = Visitors.Count 'Make sure this is not negative.
            If CurrentVisitors < 0 Then CurrentVisitors = 0
        Catch
            SystemError("clsSite.RefreshVisitorTotals", "")
        End Try
    End Sub

    Public Sub PreviousChatsTodaySetForReload()
        On Error Resume Next
        ' Sixty-one minutes is more than both thresholds that PreviousChatsTodayNeedReload uses,
        ' so the next check reports a reload.
        PreviousChatsLastRequestedForToday = Now.AddMinutes(-61) 'Needs to be over the reload timeout (10, or 60 on Version19) to ask for whole day.
    End Sub

    ReadOnly Property PreviousChatsTodayNeedReload As Boolean
        Get
            Try
                If PreviousChatsLastRequestedForToday = Nothing Then
                    Return True
                End If

                ' Minutes before today's previous chats are fetched again: 10 by default, and 60
                ' when the server reports Version19 capabilities.
                Dim intReloadTimeout As Integer = 10
                If ThisServer.Capabilities.Version19 = True Then intReloadTimeout = 60

                ' DateDiff counts minute boundaries crossed. A request stamped 61 minutes back
                ' gives 61, which is greater than 60, so a reload is reported.
                If DateDiff(DateInterval.Minute, PreviousChatsLastRequestedForToday, Now) > intReloadTimeout Then
                    Return True 'Reload is older than the timeout.
                Else
                    Return False 'No Need to reload.
                End If
            Catch
                Return True 'Best to reload anyway.
            End Try
        End Get
    End Property

    ReadOnly Property DomainForFile As String
        Get
            On Error Resume Next
            If strDomainForFile.Length = 0 Then
                strDomainForFile = Domain.Replace("\", "")
                strDomainForFile = strDomainForFile.Replace("/", "")
                strDomainForFile = strDomainForFile.Replace(":", "")
                strDomainForFile = strDomainForFile.Replace(">", "")
                strDomainForFile = strDomainForFile.Replace("<", "")
                strDomainForFile = strDomainForFile.Replace("|", "")
                strDomainForFile = strDomainForFile.Replace("?", "")
                strDomainForFile = strDomainForFile.Replace("*", "")
                ' Applied after the single-character removals, so "a...b" becomes "a.b".
                strDomainForFile = strDomainForFile.Replace("..", "")
            End If
            Return strDomainForFile
        End Get
    End Property

    ''' <summary>
    ''' Takes the split fields of a day-summary reply. It sets the current visitor count, fills the
    ''' totals for the user's local date, and mirrors them into TotalsToday when the user and the
    ''' site share the same date. Errors go to SystemError and leave whatever was already assigned.
    ''' </summary>
    WriteOnly Property DayTotalsFromStringArray() As String()
        Set(ByVal Value As String())
            Try
                DaySummaryReceived = True 'This flag is used to show charts, panels etc. once totals arrive.

                'Get Current Visitor Numbers for current date: 
                Dim intCounter As Integer
                ' The server's visitor count at index 2 is used only for today. The local Visitors
                ' count then replaces it when the two differ.
                If Globals.ThisServer.MyConnectedUser.LocalTime.Date = Me.SiteCurrentTime.Date Then
                    If Me.Visitors IsNot Nothing Then intCounter = Me.Visitors.Count
                    Me.CurrentVisitors = Value(2).IntFromString
                    If Me.CurrentVisitors <> intCounter And intCounter >= 0 Then Me.CurrentVisitors = intCounter
                End If

                ' Totals are keyed by the connected user's local date, not the site's date. A new
                ' entry is added when none exists for that day.
                Dim ThisTotals As clsDayTotals = Me.TotalsForDate(Globals.ThisServer.MyConnectedUser.LocalTime)

                If ThisTotals Is Nothing Then
                    ThisTotals = New clsDayTotals
                    ThisTotals.ForDate = Globals.ThisServer.MyConnectedUser.LocalTime.Date
                    Me.TotalsByDay.Add(ThisTotals)
                End If

                'Get Totals for date:
                If Value.Count > 5 Then
                    With ThisTotals
                        ' The array length selects between two field layouts. Arrays longer than
                        ' 26 use one index map. Shorter arrays use another, the only one that
                        ' carries rating and sentiment, so in the long layout those two keep their
                        ' earlier values.
                        If Value.Count > 26 Then
                            .NoVisitorsToday = Value(3).IntFromString
                            .NoAlertsToday = Value(4).IntFromString
                            .NoAlertsTodayPaidFor = Value(5).IntFromString
                            .NoNewVisitorsToday = Value(6).IntFromString
                            .NoProspects = Value(9).IntFromString
                            .NoCustomers = Value(10).IntFromString

                            .NoChatInvites = Value(11).IntFromString
                            .NoChatRequests = Value(12).IntFromString
                            .NoChatsMissed = Value(13).IntFromString

                            .NoPageViews = Value(18).IntFromString
                            .Cost = Value(24).DecimalFromString
                            .Revenue = Value(25).DecimalFromString

                            .LastUpdated = Now
                        Else
                            .NoVisitorsToday = Value(3).IntFromString
                            .NoAlertsToday = Value(4).IntFromString
                            .NoAlertsTodayPaidFor = Value(5).IntFromString
                            .NoNewVisitorsToday = Value(6).IntFromString
                            .NoProspects = Value(7).IntFromString
                            .NoCustomers = Value(8).IntFromString
                            .NoChatInvites = Value(9).IntFromString
                            .NoChatRequests = Value(10).IntFromString
                            .NoChatsMissed = Value(11).IntFromString
                            .NoPageViews = Value(12).IntFromString
                            .Cost = Value(15).DecimalFromString
                            .Revenue = Value(16).DecimalFromString
                            .AverageRating = Value(17).IntFromString
                            .AverageSentiment = Value(18).IntFromString

                            .LastUpdated = Now
                        End If
                    End With
                End If

                ' TotalsToday is a separate object, so the parsed figures are copied field by
                ' field to keep it current for today.
                If Globals.ThisServer.MyConnectedUser.LocalTime.Date = Me.SiteCurrentTime.Date Then
                    With Me.TotalsToday
                        .NoVisitorsToday = ThisTotals.NoVisitorsToday
                        .NoAlertsToday = ThisTotals.NoAlertsToday
                        .NoAlertsTodayPaidFor = ThisTotals.NoAlertsTodayPaidFor
                        .NoNewVisitorsToday = ThisTotals.NoNewVisitorsToday
                        .NoProspects = ThisTotals.NoProspects
                        .NoCustomers = ThisTotals.NoCustomers
                        .NoChatInvites = ThisTotals.NoChatInvites
                        .NoChatRequests = ThisTotals.NoChatRequests
                        .NoChatsMissed = ThisTotals.NoChatsMissed
                        .NoPageViews = ThisTotals.NoPageViews
                        .Cost = ThisTotals.Cost
                        .Revenue = ThisTotals.Revenue
                        .AverageRating = ThisTotals.AverageRating
                        .AverageSentiment = ThisTotals.AverageSentiment
                        .TotalDays = 1
                        .LastUpdated = Now
                    End With
                End If

                Me.ISDirty = True
                ' Backdated by ten seconds, as in the constructor.
                Me.StatsLastUpdated = Now.AddSeconds(-10)

            Catch
                SystemError("clsSite.DayTotalsFromStringArray", "")
            End Try
        End Set
    End Property

End Class
End Namespace
