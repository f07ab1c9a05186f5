' Holds the client's set of monitored sites in a concurrent dictionary keyed by the site key's
' string form, and applies many kinds of server message to them. Server text arrives as tab- and
' escape-separated records, colon-separated headers or XML sections. Each Update method parses one
' shape, finds the site by key (and sometimes creates it), writes fields, child collections and
' totals into it, and usually sets ISDirty. Sites should enter through Add so they receive
' MyServer, any server restriction and a place in the internal count. DSFieldNumber works only
' after UpdateMonthlySummary has stored a header row in dsFieldNames.
Option Explicit On
Imports System.Collections.Concurrent

Namespace SyveLor

Public Class dctSites
    ''' <summary>
    ''' Keyed by the site key's string form. Add, Remove and Clear keep intCount in step with it, so
    ''' writing to it directly bypasses that count and the per-site setup that Add does.
    ''' </summary>
    Public Dictionary As ConcurrentDictionary(Of String, clsSite) = New ConcurrentDictionary(Of String, clsSite)
    ''' <summary>
    ''' Column names from the header row of the last UpdateMonthlySummary message. DSFieldNumber
    ''' searches it, and it stays Nothing until that method has run.
    ''' </summary>
    Private dsFieldNames() As String
    Private ConnectedServer As clsServer
    ''' <summary>
    ''' Tally of successful adds minus removes. Remove floors it at zero and Clear resets it;
    ''' callers read it through Count rather than through Dictionary.Count.
    ''' </summary>
    Private intCount As Integer
    ''' <summary>
    ''' Ticket view state held for callers. Within this class only TicketsShowOtherUsers and
    ''' TicketsShowClosed are read, by TicketsQueryType.
    ''' </summary>
    Public TicketsCurrentPage As Integer = 1
    Public TicketsShowOtherUsers As Boolean
    Public TicketsShowClosed As Boolean
    Public TicketsFilter As String = ""
    Public TicketsCurrentViewTotal As Integer
    ''' <summary>
    ''' Entries of the form key:option. When this list is set, Add checks each new site against it,
    ''' so it must be assigned before sites are added for them to pick up a restriction.
    ''' </summary>
    Public ServerResictions As List(Of String)

    ''' <summary>
    ''' Packs the view options into a code: bit 0 for other users, bit 1 for closed tickets, and
    ''' &amp;H10 when the connected user cannot see other departments. Example: with both options on
    ''' the code is 3; without the department right it becomes 3 Or &amp;H10 = 19, and with the
    ''' right, And &amp;HF removes that bit and leaves 3. Reading this property needs MyServer and
    ''' its connected user to be set, otherwise it throws.
    ''' </summary>
    Public ReadOnly Property TicketsQueryType As Integer
        Get
            TicketsQueryType = 0
            If TicketsShowOtherUsers = True Then TicketsQueryType = 1
            ' The checks run in order and later ones overwrite earlier ones, so only the four
            ' combinations 0 to 3 of the two flags can result before the department bit is
            ' applied.
            If TicketsShowOtherUsers = False And TicketsShowClosed = True Then TicketsQueryType = 2
            If TicketsShowOtherUsers = True And TicketsShowClosed = True Then TicketsQueryType = 3
            If MyServer.MyConnectedUser.Rights.CanSeeOtherDepts = False Then
                TicketsQueryType = TicketsQueryType Or &H10
            Else
                TicketsQueryType = TicketsQueryType And &HF
            End If
        End Get
    End Property

    ''' <summary>
    ''' Plain accessor over ConnectedServer. Add copies this value into each site it registers, so
    ''' it should be set before sites are added.
    ''' </summary>
    Public Property MyServer As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property

    ''' <summary>
    ''' Resets each non-null site's live visitor count to zero and gives it a fresh, empty visitor
    ''' collection, which drops the old visitor objects. UpdateAllVisitors calls this before
    ''' rebuilding the lists from a full snapshot. A failure is logged and ends the loop, leaving
    ''' later sites untouched.
    ''' </summary>
    Public Sub ClearCurrentVisitors()

        Try

            For Each KV In Dictionary
                If KV.Value IsNot Nothing Then
                    KV.Value.CurrentVisitors = 0
                    KV.Value.Visitors = New dctVisitors
                End If
            Next

        Catch ex As Exception
            SystemError("colSites.ClearCurrentVisitors")
        End Try

    End Sub

    ''' <summary>
    ''' Registers a site under its key's string form. The server reference is assigned before the
    ''' insert, so the passed object gets it even when the key already exists and Nothing is
    ''' returned. On success the count rises and, when ServerResictions is set, the site's
    ''' restriction is applied. Example: adding a second site with key 7 leaves the first one in
    ''' place and returns Nothing.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsSite) As clsSite

        Try

            ThisItem.MyServer = MyServer

            ' TryAdd makes the insert atomic, so when two threads add the same key at once only
            ' one of them succeeds.
            If Dictionary.TryAdd(ThisItem.SiteKey.ToString, ThisItem) Then
                intCount += 1
                If ServerResictions IsNot Nothing Then CheckServerRestrictions(ThisItem)
                Add = ThisItem
            Else
                Add = Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.Add")
            Add = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Scans the restriction list for the first entry whose trimmed text before the colon equals
    ''' this site's key. It applies the option after the colon, compared in lower case, and then
    ''' stops, even if the option is not recognised. Example: "7:PreventBlockChatVisitor" gives
    ''' intPos 1, so Mid(…, 1, 1) returns key "7" and Mid(…, 3) returns the option, which sets
    ''' ServerRestrictionPreventChatBlock.
    ''' </summary>
    Private Sub CheckServerRestrictions(ThisSite As clsSite)

        Try

            Dim strRestriction As String
            Dim intPos As Integer

            For Each strRestriction In ServerResictions

                If strRestriction.Length > 0 Then
                    intPos = strRestriction.IndexOf(":")
                    ' Entries that are empty, have no colon, or start with a colon would give no
                    ' key, so they are skipped.
                    If intPos > 0 Then
                        If Mid(strRestriction, 1, intPos).Trim = ThisSite.SiteKey Then
                            ' IndexOf is zero-based and Mid is one-based, so intPos + 2 is the
                            ' first character after the colon.
                            Select Case Mid(strRestriction, intPos + 2).ToLower
                                Case "preventblockchatvisitor"
                                    ThisSite.ServerRestrictionPreventChatBlock = True
                            End Select
                            Exit For
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            SystemError("colSites.CheckServerRestrictions")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the tracked count, except that an empty collection reads as -1, not 0.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Count = intCount
            If Count = 0 Then Count = -1
        End Get
    End Property

    ''' <summary>
    ''' Sums CurrentVisitors across all sites. Any exception during the walk, such as a null site
    ''' value, gives 0 rather than a partial sum.
    ''' </summary>
    Public ReadOnly Property CurrentVisitors As Integer
        Get
            Dim I As Integer
            Try
                For Each KV In Dictionary
                    I += KV.Value.CurrentVisitors
                Next
                Return I
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Chat requests today across all sites, taken from each site's TotalsToday. A failure returns
    ''' 0.
    ''' </summary>
    Public ReadOnly Property ChatsToday As Integer
        Get
            Dim I As Integer
            Try
                For Each KV In Dictionary
                    I += KV.Value.TotalsToday.NoChatRequests
                Next
                Return I
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Missed chats today across sites. As with the other totals, any exception returns 0.
    ''' </summary>
    Public ReadOnly Property ChatsMissedToday As Integer
        Get
            Dim I As Integer

            Try
                For Each KV In Dictionary
                    I += KV.Value.TotalsToday.NoChatsMissed
                Next
                Return I
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Page views today summed over sites, or 0 if the walk fails.
    ''' </summary>
    Public ReadOnly Property PageViewsToday As Integer
        Get
            Dim I As Integer
            Try
                For Each KV In Dictionary
                    I += KV.Value.TotalsToday.NoPageViews
                Next
                Return I
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Removes by key string and returns False when the key is absent or the removal throws. The
    ''' count drops only on a real removal and is clamped at zero.
    ''' </summary>
    Public Function Remove(Index As String) As Boolean

        Try
            Dim ThisSite As clsSite = Nothing
            If Dictionary.TryRemove(Index, ThisSite) Then
                intCount -= 1
                If intCount < 0 Then intCount = 0
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets the count and the contents together. ListReceived depends on this to replace the
    ''' whole set.
    ''' </summary>
    Public Sub Clear()
        intCount = 0
        Dictionary.Clear()
    End Sub

    ''' <summary>
    ''' Positional access: returns the value at Index in the dictionary's current enumeration order,
    ''' or Nothing when Index lies outside 0..Count-1. ConcurrentDictionary does not tie that order
    ''' to insertion order, so a position is not a stable identity across adds and removes.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As clsSite
        Get
            Try
                If Index >= 0 And Index < Dictionary.Count Then
                    Item = Dictionary.ElementAt(Index).Value
                Else
                    Item = Nothing
                End If
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Key lookup that returns Nothing for a missing key instead of throwing. Most of the Update
    ''' methods below find their site through this.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As String) As clsSite
        Get
            Try
                If Dictionary.ContainsKey(Index) Then
                    Item = Dictionary(Index)
                Else
                    Item = Nothing
                End If
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lets For Each walk the sites themselves: a snapshot of the values, so sites added or removed
    ''' meanwhile don't disturb the loop.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of clsSite)
        Return Dictionary.Values.GetEnumerator()
    End Function

    Public ReadOnly Property SiteFromGridKey(GridKey As String) As clsSite
        Get
            Try

                Dim Key As String
                Dim Res() As String
                Res = GridKey.Split(New Char() {":"c})
                Key = Res(0)
                Return Dictionary(Key)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the first site whose Domain exactly equals DomainName, or Nothing. When several
    ''' sites share a domain, enumeration order decides which one is returned.
    ''' </summary>
    Public ReadOnly Property SiteFromDomain(DomainName As String) As clsSite
        Get
            Try

                For Each KV In Dictionary

                    If KV.Value.Domain = DomainName Then
                        Return KV.Value
                    End If

                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' First site, in enumeration order, that reports no embedded tracking code. Returns Nothing if
    ''' every site has it or if the walk fails.
    ''' </summary>
    Public ReadOnly Property FirstSiteWithoutTrackingCode As clsSite
        Get
            Try

                For Each KV In Dictionary

                    If Not KV.Value.HasCodeEmbedded Then
                        Return KV.Value
                    End If

                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as one site lacks embedded code. An exception reports False.
    ''' </summary>
    Public ReadOnly Property AnySitesWithoutTrackingCode As Boolean
        Get
            Try
                For Each KV In Dictionary
                    If KV.Value.HasCodeEmbedded = False Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Joins the keys with commas and trims the trailing one. Keys 3 and 9 give "3,9" or "9,3",
    ''' depending on enumeration order; no sites give an empty string.
    ''' </summary>
    Public ReadOnly Property SiteKeysCommaSeparated As String
        Get

            Dim strReturn As String

            Try

                strReturn = ""

                For Each KV In Dictionary
                    strReturn &= KV.Value.SiteKey.ToString & ","
                Next

                If strReturn.Length > 0 Then strReturn = Mid(strReturn, 1, strReturn.Length - 1)
                Return strReturn

            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Replaces the whole set from a semicolon-separated key list. Clear runs first, so all
    ''' existing sites and their state are discarded, then each non-empty segment becomes a bare
    ''' site added through Add. Example: "4;8;" yields two sites, because the empty last segment is
    ''' skipped. For a duplicate key only the first site is kept, since Add refuses the second.
    ''' </summary>
    Public Function ListReceived(ByRef Text As String) As Boolean

        Try

            Dim X() As String
            Dim ThisSite As clsSite

            X = Text.Split(";"c)

            Clear()

            For I = 0 To UBound(X)
                If X(I).Length > 0 Then
                    ThisSite = New clsSite
                    ThisSite.SiteKey = X(I)
                    Add(ThisSite)
                End If
            Next

            Return True

        Catch ex As Exception
            SystemError("colSites.ListReceived")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Walks the repeated Site elements of one XML document, feeds each to UpdateFromXML and
    ''' returns how many were applied. The loop depends on successive Extract calls on the same
    ''' clsXML object returning the next Site section and then an empty string once none remain.
    ''' </summary>
    Public Function UpdateAllFromXML(Data As String) As Integer

        Try
            Dim X As clsXML
            Dim site As String
            ' Local counter that shadows the intCount field. It counts successful updates only and
            ' leaves the site count alone.
            Dim intCount As Integer

            X = New clsXML
            site = ""

            X.XML = Data
            X.Extract(site, "Site", True, False)

            If site.Length > 0 Then

                Do

                    ' A site whose update throws returns Nothing and is not counted, but the loop
                    ' still moves on to the next Site element.
                    If UpdateFromXML(site) IsNot Nothing Then
                        intCount += 1
                    End If
                    X.Extract(site, "Site", True, False)

                Loop Until site.Length = 0

            End If

            Return intCount

        Catch ex As Exception
            SystemError("colSites.UpdateAllFromXML")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Applies one Site XML element: finds the site by SiteKey, or creates and adds it, then
    ''' overwrites its settings. Prospect types, alerts and on-demand fields are rebuilt from
    ''' scratch on each call, whereas chat tags are only added to. After extraction it normalises
    ''' values, turns off features whose credentials are missing and rebuilds the dynamic invites.
    ''' It then marks the site dirty and returns it; any exception is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function UpdateFromXML(Data As String) As clsSite

        Try

            Dim X As clsXML
            Dim ThisSite As clsSite
            Dim Alert As clsAlertItem
            Dim SiteKey As String
            Dim strSection As String
            Dim intTemp As Integer


            X = New clsXML
            SiteKey = ""
            strSection = ""

            X.XML = Data
            X.Extract(SiteKey, "SiteKey", False, False)

            ThisSite = Item(SiteKey)

            If ThisSite Is Nothing Then
                ThisSite = New clsSite
                ThisSite.SiteKey = SiteKey
                Add(ThisSite)
            End If

            With ThisSite

                ' These collections are replaced before extraction, so a section missing from this
                ' message leaves them empty rather than holding data from an earlier message.
                .DetailReceived = True
                .ProspectTypes = New Collections.Generic.List(Of String)
                .Alerts = New Collections.Generic.List(Of clsAlertItem)
                .ChatOnDemandFields = New List(Of clsChatSurveyField)
                .ChatOnDemandFieldsEnabled = False

                X.Extract(.SiteName, "Name", False, False)
                X.Extract(.Domain, "Domain", False, False)
                X.Extract(.Paused, "Paused")
                X.Extract(.UTCBias, "Bias")
                X.Extract(.WorkPeriodID, "WorkPeriodID", False, False)
                X.Extract(.TwilioEnabled, "Twilio")
                X.Extract(.TwilioFrom, "TwilioFromNumber", False, False)
                X.Extract(.TwilioSID, "TwilioSID", False, False)
                X.Extract(.TwilioToken, "TwilioToken", False, False)
                X.Extract(.TwilioCallbackEnabled, "TwilioCallback")
                X.Extract(.TwilioCallbackSay, "TwilioCallbackSay", False, False)

                X.Extract(.ChatSLAWarning, "SLAWarning")
                X.Extract(.ChatSLAError, "SLAError")
                ' AllowUpload arrives as a number and becomes the boolean set below: any value
                ' above zero allows upload, and zero or a negative value does not.
                X.Extract(intTemp, "AllowUpload")
                X.Extract(.ChatDisableFileSend, "DisableFileSend")
                X.Extract(.ChatAllowEmoji, "ChatAllowEmoji")

                X.Extract(.HasCodeEmbedded, "HasCodeEmbedded")

                X.Extract(.TranslationActive, "Translation")
                X.Extract(.TranslationUsername, "TranslationUser", False, False)
                X.Extract(.TranslationPassword, "TranslationPassword", False, False)

                If intTemp > 0 Then
                    .ChatAllowFileUpload = True
                Else
                    .ChatAllowFileUpload = False
                End If

                ' Each Field element becomes a clsChatSurveyField parsed from its own XML. The
                ' on-demand flag turns on only when at least one field is found.
                X.Extract(strSection, "OnDemandFields", True, False)
                If strSection.Length > 0 Then

                    Dim X2 As New clsXML
                    Dim strField As String
                    Dim NewField As clsChatSurveyField

                    strField = ""
                    X2.XML = strSection

                    X2.Extract(strField, "Field", True, False)

                    ' The loop ends when the next Extract yields an empty string. An empty first
                    ' field skips the inner Extract, so the loop exits at once.
                    Do
                        If strField.Length > 0 Then
                            NewField = New clsChatSurveyField
                            NewField.XML = strField
                            .ChatOnDemandFields.Add(NewField)
                            .ChatOnDemandFieldsEnabled = True
                            X2.Extract(strField, "Field", True, False)
                        End If
                    Loop Until strField.Length = 0

                End If

                X.Extract(.RemoteControlActive, "RemoteControl")
                X.Extract(.RemoteControlUsername, "RemoteUser", False, False)
                X.Extract(.RemoteControlPassword, "RemotePassword", False, False)

                X.Extract(.VideoChatActive, "VideoChat")
                X.Extract(.VideoChatUserName, "VideoChatUser", False, False)
                X.Extract(.VideoChatPassword, "VideoChatPassword", False, False)


                X.Extract(.VDCustom, "VDCustom")
                X.Extract(.VDCustomURL, "VDCustomURL", False, False)
                X.Extract(.VDCustomTitle, "VDCustomTitle", False, False)

                ' The raw invite XML is stored as it is and parsed later by ExtractDynamicInvites.
                X.Extract(.ChatCustomInvitesXML, "Invites", True, False)

                ' Each Name element becomes one prospect type, kept in message order, in the list
                ' that was reset above.
                X.Extract(strSection, "ProspectTypes", True, False)

                If strSection.Length > 0 Then

                    Dim X2 As New clsXML
                    Dim strProspect As String

                    strProspect = ""
                    X2.XML = strSection

                    X2.Extract(strProspect, "Name", False, False)

                    Do
                        .ProspectTypes.Add(strProspect)
                        X2.Extract(strProspect, "Name", False, False)
                    Loop Until strProspect.Length = 0

                End If

                ' Each Alert element is parsed into a new clsAlertItem. The list was reset above,
                ' so afterwards it holds only this message's alerts.
                X.Extract(strSection, "Alerts", True, False)

                If strSection.Length > 0 Then

                    Dim X2 As New clsXML
                    Dim strAlert As String

                    strAlert = ""
                    X2.XML = strSection

                    X2.Extract(strAlert, "Alert", True, False)

                    Do
                        Alert = New clsAlertItem
                        Alert.XML = strAlert
                        .Alerts.Add(Alert)
                        X2.Extract(strAlert, "Alert", True, False)
                    Loop Until strAlert.Length = 0

                End If

                X.Extract(strSection, "WrapUpSettings", True, False)
                If strSection.Length > 0 Then
                    .ChatWrapUp.ReceivedFromServer = True
                    .ChatWrapUp.XML = strSection
                End If

                X.Extract(.ChatTranscriptTemplate, "TranscriptTemplate", False, False)

                ' CRM and the integration sections after it overwrite their settings objects only
                ' when the section is present, so an absent section keeps the previous settings.
                X.Extract(strSection, "CRM", True, False)
                If strSection.Length > 0 Then
                    .CRMSettings.XML = strSection
                End If

                X.Extract(strSection, "Braintree", False, False)
                If strSection.Length > 0 Then
                    .Braintree.XML = strSection
                End If

                X.Extract(strSection, "Upscope", False, False)
                If strSection.Length > 0 Then
                    .Upscope.XML = strSection
                End If

                ' Only presence matters for this section: any non-empty value sets the phone flag
                ' on, and this method never clears it.
                X.Extract(strSection, "MitelCollab", False, False)
                If strSection.Length > 0 Then
                    .MitelMicollabPhone = True
                End If

                ' Tags are merged into the existing list without duplicates, and the list is not
                ' reset first. A tag absent from this message therefore stays in the list after
                ' this call.
                X.Extract(strSection, "Tags", True, False)
                If strSection.Length > 0 Then

                    Dim strTag As String = ""
                    Dim X2 As New clsXML
                    X2.XML = strSection
                    X2.Extract(strTag, "Tag", False, False)

                    Do
                        If strTag.Length > 0 Then
                            If .ChatTags.Contains(strTag) = False Then
                                .ChatTags.Add(strTag)
                            End If
                        End If
                        X2.Extract(strTag, "Tag", False, False)
                    Loop Until strTag.Length = 0

                End If

                X.Extract(.MaxVisitorsReached, "MaxReached")

                ' Replaces the transfer queue list from this message's TransferQueues section.
                ExtractQueueTransferRules(X, ThisSite)

                ' A work period of "0" is stored as an empty string, the same normalisation that
                ' Update applies.
                If .WorkPeriodID = "0" Then .WorkPeriodID = ""

                ' The XML path always sets Level to 0 and allows invites, whereas Update derives
                ' both from the record's level field.
                .AllowInvite = True
                .Level = 0

                ' Each feature is forced off when either of its credential strings is empty,
                ' whatever flag the message carried. SMS capability then follows the first of
                ' these flags.
                If .TwilioSID.Length = 0 Or .TwilioToken.Length = 0 Then .TwilioEnabled = False
                If .RemoteControlUsername.Length = 0 Or .RemoteControlPassword.Length = 0 Then .RemoteControlActive = False
                If .VideoChatUserName.Length = 0 Or .VideoChatPassword.Length = 0 Then .VideoChatActive = False
                .CanSMS = .TwilioEnabled

                ' With no invite XML the invite list is cleared directly; otherwise
                ' ExtractDynamicInvites rebuilds it from the stored XML.
                If .ChatCustomInvitesXML.Length > 0 Then
                    ExtractDynamicInvites(ThisSite)
                Else
                    .DynamicInvitesAvailable = False
                    .DynamicInvites.Clear()
                End If

                .ISDirty = True

                ' Optional tab-separated day totals. The whole split array is handed to the site,
                ' as UpdateTotals also does.
                Dim strDaySummary As String = ""
                X.Extract(strDaySummary, "DaySummary", False, False)

                If strDaySummary.Length > 0 Then
                    Dim Arr() As String = strDaySummary.Split(Chr(9))
                    .DayTotalsFromStringArray = Arr
                End If

            End With

            Return ThisSite

        Catch ex As Exception
            SystemError("dctSites.UpdateFromXML")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the site's transfer queue list from the TransferQueues section, one TransferQueue
    ''' per Rule element. The list is replaced before the Try, so an empty section or a parse
    ''' failure leaves the site with an empty list rather than the old one. Each queue starts with
    ''' status NotAvailable, and its name, number, counts and wait come from the rule.
    ''' </summary>
    Private Shared Sub ExtractQueueTransferRules(X As clsXML, ThisSite As clsSite)

        Dim Section As String = ""
        ThisSite.TransferQueues = New List(Of TransferQueue)

        Try

            X.Extract(Section, "TransferQueues", True, False)

            If Section.Length > 0 Then

                Dim Rule As String = ""
                Dim X2 As New clsXML
                Dim TQueue As TransferQueue

                X2.XML = Section
                X2.Extract(Rule, "Rule", True, False)

                ' The condition is checked before each pass, so an empty first Rule adds nothing.
                ' The loop depends on the next Extract returning an empty string once the rules
                ' run out.
                Do While (Rule.Length > 0)

                    Dim X3 As New clsXML
                    TQueue = New TransferQueue

                    X3.XML = Rule
                    With TQueue

                        X3.Extract(.Name, "Name", False, False)
                        X3.Extract(.Number, "Number", False, False)

                        X3.Extract(.CurrentQueueCount, "Count")
                        X3.Extract(.ExpectedWait, "CurrentWait")
                        X3.Extract(.MaxInQueue, "MaxSessions")

                        .Status = TransferQueue.TransferQueueStatus.NotAvailable

                    End With

                    ThisSite.TransferQueues.Add(TQueue)
                    X2.Extract(Rule, "Rule", True, False)

                Loop

            End If

        Catch ex As Exception
            SystemError("clsSocket.Send")
        End Try


    End Sub

    ''' <summary>
    ''' Applies a tab-separated site record and returns the site, creating it when the key in field
    ''' 0 is unknown. Fields are positional: 1 name, 2 domain, 3 group number, 4 group, 5 paused, 6
    ''' alerts, 7 level, 9–11 translation, 12 UTC bias, 13–15 custom video, 16 invite XML, 17
    ''' uploaded files, 18–20 remote control, 21–24 ticketing, 25 prospect types, 26–29 chat
    ''' options, then optional trailing fields. A record shorter than 30 fields throws partway,
    ''' after some fields are already written, and Nothing is returned.
    ''' </summary>
    Public Function Update(ByRef Text As String) As clsSite

        Try

            Dim Parts() As String
            Dim Left() As String

            Dim X As Integer
            Dim Y As Integer
            Dim Z As Integer
            Dim LastX As Integer

            Dim SiteParts() As String
            Dim Alerts() As String

            Dim NoItems As Integer
            Dim LastSiteVersion As String

            Dim AlertIndex As Integer

            Dim ThisSite As clsSite

            Parts = Text.Split(vbTab)

            NoItems = Parts.Count
            ' Reads the same field that is stored as Domain below. Indexing it here means a record
            ' with fewer than three parts fails at this point.
            LastSiteVersion = Parts(2)

            ThisSite = Item(Parts(0))

            If ThisSite Is Nothing Then
                ThisSite = New clsSite
                ThisSite.SiteKey = Parts(0)
                Add(ThisSite)
            End If

            With ThisSite

                .DetailReceived = True

                .SiteName = Parts(1)
                .Domain = Parts(2)
                .GroupNo = Parts(3).IntFromString
                .Group = Parts(4)
                .Paused = Parts(5).BoolFromString
                .Level = Parts(7).IntFromString

                ' Invites are allowed only at level 0; any other level blocks them.
                If .Level = 0 Then
                    .AllowInvite = True
                Else
                    .AllowInvite = False
                End If

                .TranslationActive = Parts(9).BoolFromString
                .TranslationUsername = Parts(10)
                .TranslationPassword = Parts(11)

                .UTCBias = Parts(12).IntFromString

                .VDCustom = Parts(13).BoolFromString
                .VDCustomURL = Parts(14)
                .VDCustomTitle = Parts(15)

                .ChatCustomInvitesXML = Parts(16)

                .RemoteControlActive = Parts(18).BoolFromString
                .RemoteControlUsername = Parts(19)
                .RemoteControlPassword = Parts(20)

                .TicketingActive = Parts(21).BoolFromString
                .TicketCategories = Parts(22)
                .TicketFromAddress = Parts(23)
                .TicketReplyTemplate = Parts(24)

                ' Prospect types are separated by the escape character and replace the whole list.
                ' An empty field still yields one empty entry, because Split returns one element
                ' for an empty string.
                Alerts = Parts(25).Split(vbEsc)
                .ProspectTypes = New Collections.Generic.List(Of String)

                For I = 0 To UBound(Alerts)
                    .ProspectTypes.Add(Alerts(I))
                Next

                .ChatSLAWarning = Parts(26).IntFromString
                .ChatSLAError = Parts(27).IntFromString
                ' Same rule as the XML path: any upload value above zero allows file upload.
                .ChatAllowFileUpload = IIf(Parts(28).IntFromString > 0, True, False)
                .ChatDisableFileSend = Parts(29).BoolFromString

                ' Optional trailing fields are read only when the record is long enough: video
                ' chat needs more than 32 parts, SMS more than 34 and emoji more than 35. When a
                ' record is too short, video and SMS keep their previous values, while emoji
                ' defaults to True.
                If Parts.Count > 32 Then
                    .VideoChatActive = Parts(30).BoolFromString
                    .VideoChatUserName = Parts(31)
                    .VideoChatPassword = Parts(32)
                End If

                ' Runs after the fields are read, so remote control is turned off whenever either
                ' credential is empty, overriding field 18.
                If .RemoteControlUsername.Length = 0 Or .RemoteControlPassword.Length = 0 Then .RemoteControlActive = False

                If NoItems > 34 Then .CanSMS = Parts(33).BoolFromString

                If NoItems > 35 Then
                    .ChatAllowEmoji = Parts(34).BoolFromString
                Else
                    .ChatAllowEmoji = True
                End If

                ' The embedded-code state from the record is used only when the server licence
                ' reports Version18 and the field is present and non-empty. In every other case
                ' the site is treated as having code embedded.
                If MyServer.ServerLicence.Capabilities.Version18 Then

                    If NoItems > 36 Then
                        If Parts(35).Length > 0 Then
                            .HasCodeEmbedded = Parts(35).BoolFromString
                        Else
                            .HasCodeEmbedded = True
                        End If
                    Else
                        .HasCodeEmbedded = True
                    End If

                    ' The work period is updated only when the record has more than 37 parts, and
                    ' "0" is stored as an empty string.
                    If NoItems > 37 Then
                        .WorkPeriodID = Parts(36)
                        If .WorkPeriodID = "0" Then .WorkPeriodID = ""
                    End If

                Else
                    .HasCodeEmbedded = True
                End If

                ' Uploaded file names are pipe-separated, merged without duplicates and then
                ' sorted. Names already held but absent from this record are kept.
                If Parts(17).Length > 0 Then

                    Left = Parts(17).Split("|"c)

                    For X = 0 To Left.Count - 1

                        If Left(X).Length > 0 Then
                            If .UploadedFiles.Contains(Left(X)) = False Then
                                .UploadedFiles.Add(Left(X))
                            End If
                        End If

                    Next

                    .UploadedFiles.Sort()

                End If

                ' Each escape-separated alert is "number|name|colour|icon". It updates the alert
                ' with the same number or appends a new one, and alerts the record does not
                ' mention keep their old values. Example: "3|Hot|255|1" updates alert 3 if present
                ' and otherwise adds it. An entry with fewer than four pipe parts throws and
                ' aborts the rest of the update.
                Alerts = Parts(6).Split(vbEsc)

                For X = 0 To UBound(Alerts)
                    If Alerts(X).Length > 0 Then

                        SiteParts = Alerts(X).Split("|"c)

                        LastX = -1
                        For Y = 0 To .Alerts.Count - 1
                            If .Alerts(Y).AlertNo = SiteParts(0).IntFromString Then
                                LastX = Y
                                Exit For
                            End If
                        Next

                        If LastX = -1 Then
                            .Alerts.Add(New clsAlertItem)
                            LastX = .Alerts.Count - 1
                        End If

                        With .Alerts(LastX)
                            .SiteKey = ThisSite.SiteKey
                            .AlertNo = SiteParts(0).IntFromString
                            .Name = SiteParts(1)
                            .Colour = SiteParts(2).IntFromString
                            .Icon = SiteParts(3).IntFromString
                        End With

                    End If
                Next

                ' Dynamic invites are parsed only below level 2. At higher levels the list is
                ' cleared even when invite XML is present.
                If .ChatCustomInvitesXML.Length > 0 And .Level < 2 Then
                    ExtractDynamicInvites(ThisSite)
                Else
                    .DynamicInvitesAvailable = False
                    .DynamicInvites.Clear()
                End If

                .ISDirty = True

            End With

            Return ThisSite

        Catch ex As Exception
            SystemError("colSites.Update")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the site's dynamic invite list from UseXML when it is given, otherwise from the
    ''' stored ChatCustomInvitesXML. Each invite element supplies a name, number, enabled flag, type
    ''' and image. A deleted invite is kept but disabled, and DynamicInvitesAvailable becomes True
    ''' once any enabled invite is seen. The list and flag are reset before parsing, so a failure
    ''' partway leaves only the invites read so far.
    ''' </summary>
    Private Sub ExtractDynamicInvites(ThisSite As clsSite, Optional UseXML As String = "")

        Try

            Dim strInvite As String
            Dim X As clsXML
            Dim X2 As clsXML

            Dim Invite As clsDynamicInvite
            Dim Deleted As Boolean

            strInvite = ""
            X = New clsXML
            X2 = New clsXML

            ThisSite.DynamicInvitesAvailable = False
            ThisSite.DynamicInvites.Clear()

            If UseXML.Length > 0 Then
                X.XML = UseXML
            Else
                X.XML = ThisSite.ChatCustomInvitesXML
            End If

            X.Extract(strInvite, "invite", True, False)

            If strInvite.Length > 0 Then

                Do

                    Invite = New clsDynamicInvite
                    X2.XML = strInvite

                    X2.Extract(Invite.InviteName, "name", False, False)
                    X2.Extract(Invite.Number, "number")
                    X2.Extract(Invite.IsEnabled, "enabled")
                    X2.Extract(Invite.InviteType, "type")
                    X2.Extract(Invite.FileName, "image", False, False)
                    X2.Extract(Deleted, "deleted")

                    If Deleted Then Invite.IsEnabled = False

                    If ThisSite.DynamicInvitesAvailable = False AndAlso Invite.IsEnabled Then ThisSite.DynamicInvitesAvailable = True

                    ThisSite.DynamicInvites.Add(Invite)
                    ' Runs after the Add, so an invite without a number takes its one-based
                    ' position: the third invite with number 0 becomes number 3.
                    If Invite.Number = 0 Then Invite.Number = ThisSite.DynamicInvites.Count

                    ' Parsing stops when no invite remains or once the list exceeds 100 entries,
                    ' so at most 101 invites are kept.
                    X.Extract(strInvite, "invite", True, False)

                Loop Until strInvite.Length = 0 Or ThisSite.DynamicInvites.Count > 100

            End If

        Catch ex As Exception
            SystemError("colSites.ExtractDynamicInvites")
        End Try

    End Sub

    ''' <summary>
    ''' Applies per-site day totals from escape-separated records, each tab-separated with the site
    ''' key first. The whole record, key included, is passed to the site. Unknown site keys and
    ''' empty records are skipped, and False is returned only when an exception stops the loop.
    ''' </summary>
    Public Function UpdateTotals(ByRef Text As String) As Boolean
        Try

            Dim Parts() As String
            Dim TotalString() As String
            Dim X As Integer
            Dim ThisSite As clsSite
            Dim strSiteKey As String

            Parts = Text.Split(vbEsc)

            For X = 0 To UBound(Parts)

                If Parts(X).Length > 0 Then

                    TotalString = Parts(X).Split(Chr(9))

                    strSiteKey = TotalString(0)

                    ThisSite = Item(strSiteKey)

                    If ThisSite IsNot Nothing Then
                        ThisSite.DayTotalsFromStringArray = TotalString
                    End If

                End If

            Next

            Return True

        Catch ex As Exception
            SystemError("UpdateTotals")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates live visitor counts from escape-separated records of the form key, tab, count. A
    ''' site is marked dirty only when its count actually changes, so a repeated identical message
    ''' sets no dirty flag.
    ''' </summary>
    Public Function UpdateCTTotals(ByRef Text As String) As Boolean

        Try

            Dim X As Integer
            Dim Parts() As String
            Dim TotalString() As String
            Dim intCurrentVisitors As Integer
            Dim ThisSite As clsSite
            Dim strSiteKey As String

            Parts = Text.Split(vbEsc)

            For X = 0 To UBound(Parts)

                If Parts(X).Length > 0 Then

                    TotalString = Parts(X).Split(Chr(9))
                    strSiteKey = TotalString(0)
                    ' A record without a tab makes TotalString(1) throw, which ends processing of
                    ' the whole message.
                    intCurrentVisitors = TotalString(1).IntFromString

                    ThisSite = Item(strSiteKey)

                    If ThisSite IsNot Nothing AndAlso ThisSite.CurrentVisitors <> intCurrentVisitors Then
                        ThisSite.CurrentVisitors = intCurrentVisitors
                        ThisSite.ISDirty = True
                    End If
                End If

            Next

            Return True

        Catch ex As Exception
            SystemError("colSites.UpdateCTTotals")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies one tab-separated record: key, current visitors, peak, visitors today, page views,
    ''' chat requests and chats missed. Returns False for an unknown site; a record shorter than
    ''' seven fields throws and also returns False.
    ''' </summary>
    Public Function UpdateSTTotals(ByRef Text As String) As Boolean

        Try

            Dim FullString() As String
            Dim ThisSite As clsSite

            FullString = Text.Split(Chr(9))
            ThisSite = Item(FullString(0))

            If ThisSite IsNot Nothing Then
                ThisSite.CurrentVisitors = FullString(1).IntFromString
                ThisSite.PeakVisitors = FullString(2).IntFromString
                ThisSite.TotalsToday.NoVisitorsToday = FullString(3).IntFromString
                ThisSite.TotalsToday.NoPageViews = FullString(4).IntFromString
                ThisSite.TotalsToday.NoChatRequests = FullString(5).IntFromString
                ThisSite.TotalsToday.NoChatsMissed = FullString(6).IntFromString
                ThisSite.ISDirty = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateSTTotals")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the sites' visitors from a full escape-separated snapshot. Existing visitors are
    ''' discarded first. Each record is then applied with AllSent set, so no lookup is made and no
    ''' daily counter moves. Finally each site recomputes its visitor totals from its new
    ''' collection.
    ''' </summary>
    Public Sub UpdateAllVisitors(ByRef strCurrentVisitors As String,
          ChattingVisitors As ChattingVisitors)

        Try

            Dim strVisitor() As String
            Dim I As Integer

            ClearCurrentVisitors()

            strVisitor = strCurrentVisitors.Split(vbEsc)

            For I = 0 To UBound(strVisitor)
                ' Length is used as a boolean here: any non-zero length counts as True, so empty
                ' records are skipped.
                If strVisitor(I).Length Then
                    UpdateCurrentVisitor(strVisitor(I), ChattingVisitors, True, False)
                End If
            Next

            For Each KV In Dictionary
                KV.Value.RefreshVisitorTotals()
            Next

        Catch ex As Exception
            SystemError("colSites.UpdateVisitors")
        End Try
    End Sub

    ''' <summary>
    ''' Header is "siteKey:date", and Text holds that day's previous chats for the site. The date is
    ''' recorded as requested and the site's chat store is updated. If that day's totals exist and
    ''' their request or missed counts differ from the recounted chats, the totals are overwritten
    ''' and the site is marked dirty. Empty Text changes nothing but still returns the site; an
    ''' unknown site returns Nothing.
    ''' </summary>
    Public Function UpdatePreviousChats(Header As String, ByRef Text As String) As clsSite

        Try

            Dim NewHeader() As String
            Dim ThisSite As clsSite
            Dim ChatDate As Date
            Dim Totals As clsDayTotals
            Dim intNo As Integer
            Dim intMissed As Integer

            NewHeader = Header.Split(":"c)

            ThisSite = Item(NewHeader(0))
            ' The date is parsed before the site check, so an unparseable date fails the call even
            ' for an unknown site.
            ChatDate = Date.Parse(NewHeader(1))

            If ThisSite Is Nothing Then
                Return Nothing
            Else

                If Text.Length > 0 Then
                    ' Only the date part is stored, and only once, so repeated deliveries for the
                    ' same day do not grow the list.
                    If ThisSite.PreviousChatsRequestedForDates.Contains(ChatDate.Date) = False Then
                        ThisSite.PreviousChatsRequestedForDates.Add(ChatDate.Date)
                    End If
                    ' Text goes to the site's chat store as a whole, and the counts below are
                    ' taken from that store after the update.
                    ThisSite.PreviousChats.Update(ThisSite, Text)
                    Totals = ThisSite.TotalsForDate(ChatDate.Date)
                    If Totals IsNot Nothing Then
                        intNo = ThisSite.PreviousChats.CountForDate(ChatDate.Date)
                        intMissed = ThisSite.PreviousChats.CountMissedForDate(ChatDate.Date)
                        ' Example: totals of 5 requests and 1 missed, against recounts of 6 and 1,
                        ' trigger the overwrite. Equal counts leave both the totals and the dirty
                        ' flag alone.
                        If intNo <> Totals.NoChatRequests Or intMissed <> Totals.NoChatsMissed Then
                            Totals.NoChatRequests = ThisSite.PreviousChats.CountForDate(ChatDate.Date)
                            Totals.NoChatsMissed = ThisSite.PreviousChats.CountMissedForDate(ChatDate.Date)
                            ThisSite.ISDirty = True
                        End If
                    End If
                End If

                Return ThisSite
            End If

        Catch ex As Exception
            SystemError("colSites.UpdatePreviousChats")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same header, date recording and totals reconciliation as UpdatePreviousChats, but for a
    ''' single chat record. The totals are checked only when the chat store returns a chat. The
    ''' result is that chat, or Nothing for empty Text or an unknown site.
    ''' </summary>
    Public Function UpdateSinglePreviousChat(Header As String, ByRef Text As String) As clsPreviousChat

        Try

            Dim NewHeader() As String
            Dim ThisSite As clsSite
            Dim ChatDate As Date
            Dim NewChat As clsPreviousChat
            Dim Totals As clsDayTotals
            Dim intNo As Integer
            Dim intMissed As Integer

            NewHeader = Header.Split(":"c)

            ThisSite = Item(NewHeader(0))
            ChatDate = Date.Parse(NewHeader(1))

            If ThisSite Is Nothing Then
                Return Nothing
            Else

                If Text.Length > 0 Then

                    If ThisSite.PreviousChatsRequestedForDates.Contains(ChatDate.Date) = False Then
                        ThisSite.PreviousChatsRequestedForDates.Add(ChatDate.Date)
                    End If

                    NewChat = ThisSite.PreviousChats.UpdateSingle(ThisSite, Text)

                    If NewChat IsNot Nothing Then
                        Totals = ThisSite.TotalsForDate(ChatDate.Date)
                        If Totals IsNot Nothing Then
                            intNo = ThisSite.PreviousChats.CountForDate(ChatDate.Date)
                            intMissed = ThisSite.PreviousChats.CountMissedForDate(ChatDate.Date)
                            If intNo <> Totals.NoChatRequests Or intMissed <> Totals.NoChatsMissed Then
                                Totals.NoChatRequests = ThisSite.PreviousChats.CountForDate(ChatDate.Date)
                                Totals.NoChatsMissed = ThisSite.PreviousChats.CountMissedForDate(ChatDate.Date)
                                ThisSite.ISDirty = True
                            End If
                        End If
                    End If

                    Return NewChat

                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateSinglePreviousChat")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header is "siteKey:date:pageSize". Finds the site's visit list for that date, creating and
    ''' registering one when none exists, passes it the data and page size, and clears the site's
    ''' VisitListsRunning flag. An empty header returns Nothing, and an unknown or empty key returns
    ''' Nothing without changing anything.
    ''' </summary>
    Public Function UpdateVisitList(Header As String, ByRef Data As String) As clsSite

        Try

            If Header.Length > 0 Then

                Dim ThisSite As clsSite = Nothing
                Dim NewHeader() As String
                Dim ForSiteKey As String
                Dim ForDate As Date
                Dim PageSize As Integer
                Dim NewVisitList As clsVisitListForDate

                ' A header with fewer than three colon-separated parts throws, and the handler
                ' returns Nothing.
                NewHeader = Split(Header, ":")

                ForSiteKey = NewHeader(0)
                ForDate = NewHeader(1).DateFromString
                PageSize = NewHeader(2).IntFromString

                If ForSiteKey.Length > 0 Then

                    ThisSite = Item(ForSiteKey)

                    If ThisSite IsNot Nothing Then

                        ' The site keeps one visit list per date; the lookup returns Nothing when
                        ' this date has none yet.
                        NewVisitList = ThisSite.VisitListForDate(ForDate)

                        If NewVisitList Is Nothing Then
                            NewVisitList = New clsVisitListForDate
                            NewVisitList.ForDate = ForDate
                            NewVisitList.ForSite = ThisSite
                            ThisSite.VisitLists.Add(NewVisitList)
                        End If

                        NewVisitList.Update(Data, PageSize)
                        ThisSite.VisitListsRunning = False

                    End If
                End If

                Return ThisSite

            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateVisitList")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header is "siteKey:chatUID:score". The score is stored on the matching previous chat, which
    ''' is returned; an unknown site or chat gives Nothing.
    ''' </summary>
    Public Function UpdatePreviousChatSentiment(Header As String) As clsPreviousChat

        Try

            Dim NewHeader() As String
            Dim ThisSite As clsSite

            NewHeader = Header.Split(":"c)

            ThisSite = Item(NewHeader(0))
            Dim ChatUID As String = NewHeader(1)
            Dim Sentiment As Integer = NewHeader(2).IntFromString

            If ThisSite Is Nothing Then
                Return Nothing
            Else

                Dim PrevChat As clsPreviousChat = ThisSite.PreviousChats.Item(ChatUID)

                If PrevChat IsNot Nothing Then PrevChat.SentimentScore = Sentiment

                Return PrevChat

            End If

        Catch ex As Exception
            SystemError("colSites.UpdatePreviousChatSentiment")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header is "siteKey:chatUID". The chat detail text is applied to a search result only if
    ''' detail was requested for it, which clears that request. It is also applied, separately, to
    ''' the copy in the site's previous chats if one exists, so the same text can update both
    ''' objects. The search result is returned in preference to the previous-chat copy.
    ''' </summary>
    Public Function UpdatePreviousChat(Header As String, ByRef Text As String) As clsPreviousChat

        Try

            Dim NewHeader() As String
            Dim ChatUID As String
            Dim ThisSite As clsSite

            NewHeader = Header.Split(":"c)
            ChatUID = NewHeader(1)

            ThisSite = Item(NewHeader(0))

            If ThisSite Is Nothing Then Return Nothing

            Dim Prev As clsPreviousChat = Nothing
            Dim PrevChat As clsPreviousChat

            For Each PrevChat In ThisSite.ChatSearchResults

                ' Only the first matching search result with a pending request is updated; results
                ' that were not waiting for detail are left as they are.
                If PrevChat.ChatUID = ChatUID AndAlso PrevChat.ChatDetailRequested Then
                    Prev = PrevChat
                    Prev.UpdateChatDetail(ThisSite.MyServer, Text, ChatUID)
                    Prev.ChatDetailRequested = False
                    Prev.Chat.Domain = ThisSite.Domain
                    Prev.Chat.SiteKey = ThisSite.SiteKey
                    Prev.Chat.Site = ThisSite
                    Prev.Chat.IsPrevious = True
                    Exit For
                End If

            Next

            Dim Prev2 As clsPreviousChat = ThisSite.PreviousChats.Item(ChatUID)

            If Prev2 IsNot Nothing Then
                Prev2.UpdateChatDetail(ThisSite.MyServer, Text, ChatUID)
                Prev2.Chat.Domain = ThisSite.Domain
                Prev2.Chat.SiteKey = ThisSite.SiteKey
                Prev2.Chat.Site = ThisSite
                Prev2.Site = ThisSite
                Prev2.Chat.IsPrevious = True
            End If

            If Prev IsNot Nothing Then
                Return Prev
            Else
                Return Prev2
            End If

        Catch ex As Exception
            SystemError("colSites.UpdatePreviousChat")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Key is "siteKey:ip:userName:chatUID", and its first part is used both to find the site and
    ''' as the visitor argument. The visit detail is applied to the matching previous chat, which is
    ''' returned. Empty Data, an unknown site or an unknown chat give Nothing.
    ''' </summary>
    Public Function UpdatePreviousChatVisitDetail(Key As String, ByRef Data As String) As clsPreviousChat

        Try

            Dim KeyParts() As String
            Dim Visitor As String
            Dim IP As String
            Dim UserName As String
            Dim ChatUID As String
            Dim PrevChat As clsPreviousChat = Nothing
            Dim ThisSite As clsSite

            If Data.Length = 0 Then Return Nothing

            KeyParts = Key.Split(":"c)

            Visitor = KeyParts(0)
            IP = KeyParts(1).Trim
            UserName = KeyParts(2).Trim
            ChatUID = KeyParts(3).Trim

            ThisSite = Item(Visitor)

            If ThisSite Is Nothing Then
                Return Nothing
            Else

                PrevChat = ThisSite.PreviousChats.Item(ChatUID)

                If PrevChat IsNot Nothing Then
                    PrevChat.UpdateVisitDetail(Visitor, IP, UserName, Data)
                End If

                Return PrevChat

            End If

        Catch ex As Exception
            SystemError("colSites.UpdatePreviousChatVisitDetail")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Splits on the escape character and applies each non-empty ticket record through
    ''' UpdateTicket. UpdateTicket catches its own failures, so one bad record does not stop the
    ''' loop, and this returns True unless the split itself fails.
    ''' </summary>
    Public Function UpdateTickets(ByRef strData As String) As Boolean

        Try
            Dim arrTickets() As String
            Dim Row As Integer

            arrTickets = strData.Split(vbEsc)

            For Row = 0 To arrTickets.Count - 1
                If arrTickets(Row).Length Then
                    UpdateTicket(arrTickets(Row))
                End If
            Next

            Return True

        Catch ex As Exception
            SystemError("colSites.UpdateTickets")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Applies one tab-separated ticket record of at least 35 fields: 0 numeric ID, 1 UID, 2 site
    ''' key, then status, people, visitor details, priority, dates and text. The ticket is looked up
    ''' by UID within its site. A new ticket gets its ID, site and UID set once and is added, and
    ''' the site is marked dirty. Later records for the same UID overwrite the remaining fields but
    ''' not the ID. An unknown site returns Nothing.
    ''' </summary>
    Public Function UpdateTicket(ByRef strTicket As String) As clsTicket

        Try

            Dim arrTicket() As String
            Dim TicketUID As String
            Dim siteKey As String
            Dim ThisSite As clsSite
            Dim ThisTicket As clsTicket

            If strTicket.Length = 0 Then Return Nothing

            arrTicket = strTicket.Split(Chr(9))

            TicketUID = arrTicket(1)
            siteKey = arrTicket(2)

            ThisSite = Item(siteKey)

            If ThisSite Is Nothing Then Return Nothing

            ' Tickets are matched by UID within the site, not by the numeric ID in field 0.
            ThisTicket = ThisSite.Tickets.Item(TicketUID)

            If ThisTicket Is Nothing Then

                ThisTicket = New clsTicket
                ThisTicket.ID = arrTicket(0).IntFromString
                ThisTicket.SiteKey = siteKey
                ThisTicket.Site = ThisSite

                ThisTicket.TicketUID = TicketUID

                ThisSite.Tickets.Add(ThisTicket)
                ThisSite.ISDirty = True

            End If

            With ThisTicket
                .Source = arrTicket(3)
                .Status = arrTicket(4).IntFromString
                .Category = arrTicket(5).IntFromString
                .OpenedOnce = arrTicket(6).BoolFromString
                .CreatedByUser = arrTicket(7)
                .RequestedUser = arrTicket(8)
                .RequestedDept = arrTicket(9)
                .RequestedSkillID = arrTicket(10).IntFromString
                .TakenByUser = arrTicket(11)
                .TakenByDept = arrTicket(12)
                .TakenBySkillID = arrTicket(13).IntFromString
                .VisitorName = arrTicket(14)
                .VisitorCompany = arrTicket(15)
                .VisitorCountry = arrTicket(16)
                .VisitorEmail = arrTicket(17)
                .VisitorTimeZone = arrTicket(18).IntFromString
                .VisitorIP = arrTicket(19)
                .VisitorUserName = arrTicket(20)
                .VisitorVisitNo = arrTicket(21).IntFromString
                .TelephoneNo = arrTicket(22)
                .Priority = arrTicket(23).IntFromString
                .Importance = arrTicket(24).IntFromString

                .ResponseCount = arrTicket(25).IntFromString

                ' The created and due dates must parse. The last-response, last-visitor-response
                ' and closed dates are optional and keep their previous values when their field is
                ' empty. Parsing uses the current culture, and a bad date aborts the update
                ' partway and returns Nothing.
                .Dated = Date.Parse(arrTicket(26))
                .DueDate = Date.Parse(arrTicket(27))

                If arrTicket(28).Length > 0 Then
                    .LastResponse = Date.Parse(arrTicket(28))
                End If
                If arrTicket(29).Length > 0 Then
                    .LastVisitorResponse = Date.Parse(arrTicket(29))
                End If

                If arrTicket(30).Length > 0 Then .ClosedDate = Date.Parse(arrTicket(30))

                .Subject = arrTicket(31)
                .AttachmentNames = arrTicket(32)
                .AssignedByUser = arrTicket(33)
                .Notes = arrTicket(34)

            End With

            Return ThisTicket

        Catch ex As Exception
            SystemError("colSites.UpdateTicket")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header is colon-separated, with the site key first and the numeric ticket ID third; the
    ''' second part is not read. The MIME text is stored on the ticket found by ID, which is
    ''' returned, or Nothing if there is no such ticket.
    ''' </summary>
    Public Function UpdateTicketMime(Header As String, ByRef Mime As String) As clsTicket

        Try
            Dim NewHeader() As String
            Dim ThisSite As clsSite
            Dim ThisTicket As clsTicket

            NewHeader = Header.Split(":"c)
            ThisSite = Item(NewHeader(0))

            If ThisSite IsNot Nothing Then
                ThisTicket = ThisSite.Tickets.TicketFromID(NewHeader(2).IntFromString)
                If ThisTicket IsNot Nothing Then
                    ThisTicket.Mime = Mime
                    Return ThisTicket
                End If
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colSites.UpdateTicketMime")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Searches every site's tickets, in enumeration order, for this numeric ID. The first ticket
    ''' found receives the responses; no match returns Nothing.
    ''' </summary>
    Public Function UpdateTicketResponses(ID As Integer, ByRef strData As String) As clsTicket

        Dim Kv As KeyValuePair(Of String, clsSite)

        Try
            Dim Ticket As clsTicket
            Dim Site As clsSite

            For Each Kv In Dictionary
                Ticket = Kv.Value.Tickets.TicketFromID(ID)
                If Ticket IsNot Nothing Then
                    Ticket.UpdateResponses(strData)
                    Return Ticket
                End If

            Next

            Return Nothing

        Catch ex As Exception
            SystemError("colSites.UpdateTicketResponses")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Each escape-separated record holds, tab-separated, the site key, a type, a count, an overdue
    ''' count and a new count. The count always replaces CountTotal, and also replaces CountPending
    ''' when the type is 3. Example: key 7, type 3, counts 4, 1, 2 sets total 4, pending 4, overdue
    ''' 1 and new 2; with type 1, pending keeps its previous value.
    ''' </summary>
    Public Function UpdateTicketCounts(ByRef strCounts As String) As Boolean

        Try
            Dim arrCount() As String
            Dim X As Integer
            Dim ThisSite As clsSite
            Dim siteKey As String

            arrCount = strCounts.Split(vbEsc)

            For X = 0 To arrCount.Count - 1

                If arrCount(X).Length > 0 Then
                    Dim Result() As String = arrCount(X).Split(Chr(9))
                    siteKey = Result(0)
                    ThisSite = Item(siteKey)

                    If ThisSite IsNot Nothing Then
                        ThisSite.Tickets.CountTotal = Result(2).IntFromString

                        If Result(1).IntFromString = 3 Then
                            ThisSite.Tickets.CountPending = Result(2).IntFromString
                        End If

                        ThisSite.Tickets.CountOverDue = Result(3).IntFromString
                        ThisSite.Tickets.CountNew = Result(4).IntFromString
                    End If

                End If

            Next

            Return True

        Catch ex As Exception
            SystemError("colSites.UpdateTicketCounts")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies one tab-separated visitor record of at least 23 fields (shorter ones return Nothing)
    ''' to the visitor whose grid key is in field 0; the first two colon parts of that key are the
    ''' site key and the IP. Normal calls reuse the existing visitor and bump daily counters.
    ''' AllSent forces a fresh visitor, skips the counters and returns Nothing, while AsBatch only
    ''' skips the counters. Each call refreshes the visitor's fields and flags, links it to any
    ''' matching chat, and records a page change in loaded details.
    ''' </summary>
    Public Function UpdateCurrentVisitor(ByRef strCurrentVisitor As String,
          Optional ByRef ChattingVisitors As ChattingVisitors = Nothing, Optional AllSent As Boolean = False, Optional AsBatch As Boolean = False) As clsVisitor

        Try

            Dim Fields() As String

            Dim strSite As String = ""
            Dim strIP As String
            Dim strGridKey As String = ""
            Dim strBits As String
            Dim ThisSite As clsSite
            Dim NewVisitor As clsVisitor
            Dim NewIt As Boolean
            Dim ChattingVisitor As clsChattingVisitor = Nothing

            Fields = strCurrentVisitor.Split(Chr(9))

            If Fields.Count < 23 Then Return Nothing

            ' A grid key without a colon makes Key(1) throw. This inner handler then returns
            ' Nothing without logging.
            Try
                strGridKey = Fields(0)
                Dim Key() As String = strGridKey.Split(":"c)
                strSite = Key(0)
                strIP = Key(1)
            Catch ex As Exception
                Return Nothing
            End Try


            If strSite.Length = 0 Then Return Nothing

            ThisSite = Item(strSite)

            ' Unlike most of the updaters here, a visitor for an unknown site creates that site,
            ' so visitor messages alone can populate the collection.
            If ThisSite Is Nothing Then
                ThisSite = New clsSite
                ThisSite.SiteKey = strSite
                Add(ThisSite)
            End If

            ' With AllSent the lookup is skipped. UpdateAllVisitors has just replaced every
            ' visitor collection, so each record builds a new visitor.
            If AllSent = False Then
                NewVisitor = ThisSite.Visitors.Item(strGridKey)
            Else
                NewVisitor = Nothing
            End If


            ' Referrer, session start, IP and location are set only when the visitor is first
            ' created; later records do not change them.
            If NewVisitor Is Nothing Then

                NewVisitor = New clsVisitor

                With NewVisitor

                    .GridKey = strGridKey
                    .Site = ThisSite
                    .SiteKey = strSite
                    .Referrer = Fields(20)
                    ' Only a time of day is taken from field 21; it is placed on the site's
                    ' current date.
                    .SessionStarted = ThisSite.SiteCurrentTime.Date.Add(Globals.VTimeValue(Fields(21)).TimeOfDay)
                    .IP = strIP

                    SplitGeoIP(NewVisitor, Fields(19))

                    ThisSite.Visitors.Add(NewVisitor)
                    ThisSite.ISDirty = True
                    NewIt = True

                End With

            Else
                NewIt = False
            End If

            With NewVisitor

                .Number = Fields(1).IntFromString
                .VisitNumber = Fields(2).IntFromString
                .AlertNumber = Fields(3).IntFromString
                .Pages = Fields(4).IntFromString
                .LastStatus = Fields(5).IntFromString
                .Dns = Fields(6)
                .DnsGroup = Fields(7)
                .UserName = Fields(8)
                .LastPage = Fields(9)
                .LastPageTitle = Globals.ExtractTitleTag(.LastPage)
                .LastPageDateTime = ThisSite.SiteCurrentTime.Date.Add(Globals.VTimeValue(Fields(11)).TimeOfDay)
                .Browser = Fields(12)
                .OpSys = Fields(13)
                .FriendlyName = Fields(15)
                .Company = Fields(16)
                .Email = Fields(17)
                .Telephone = Fields(18)
                .ProspectTypes = Fields(22).IntFromString

                ' Headings are recomputed only when the prospect-type value changes, so an
                ' unchanged value costs no lookup.
                If .ProspectTypes <> .ProspectTypesPrev Then
                    .ProspectTypesPrev = .ProspectTypes
                    .ProspectHeadings = ThisSite.ProspectTypeHeadings(.ProspectTypes)
                End If

                ' Field 14 is a string of one-character flags read by one-based position: 1
                ' spider, 3 not moving, 4 chatting, 5 prospect, 6 new prospect, 7 customer, 8 new
                ' customer, 10 invited, 11 callback, 12 polling, 14 own organisation, 15 SSL.
                ' Positions 2, 9 and 13 are not read, and Mid past the end yields an empty string.
                strBits = Fields(14)
                .Spider = Mid(strBits, 1, 1).BoolFromString
                .NotMoving = Mid(strBits, 3, 1).BoolFromString
                .Chatting = Mid(strBits, 4, 1).BoolFromString
                .Prospect = Mid(strBits, 5, 1).BoolFromString
                .ProspectNew = Mid(strBits, 6, 1).BoolFromString
                .Customer = Mid(strBits, 7, 1).BoolFromString
                .CustomerNew = Mid(strBits, 8, 1).BoolFromString
                .Invited = Mid(strBits, 10, 1).BoolFromString
                .WaitingForCallBack = Mid(strBits, 11, 1).BoolFromString
                .Polling = Mid(strBits, 12, 1).BoolFromString
                .OrganisationIsOwn = Mid(strBits, 14, 1).BoolFromString
                .LastPageSSL = Mid(strBits, 15, 1).BoolFromString
                .LastDateTime = Now

                ' The chat for the same site, IP and user name is pointed at this visitor object,
                ' so the chat follows the visitor even when the object was just created.
                If ChattingVisitors IsNot Nothing Then
                    ChattingVisitor = ChattingVisitors.ChattingVisitorFromIP(.Site.SiteKey, .IP, .UserName)
                    If ChattingVisitor IsNot Nothing Then
                        If ChattingVisitor.Chat IsNot Nothing Then
                            ChattingVisitor.Chat.Visitor = NewVisitor
                        End If
                    End If

                End If

                ' A page is recorded only after the first page, and only when it differs from the
                ' last recorded one, so repeated records for the same page add nothing. The new
                ' page goes to the visitor's visit detail if loaded, and to the chat's visit
                ' detail if that has been received.
                If .Pages > 1 AndAlso .LastPage <> .PreviousPage Then

                    .PreviousPage = .LastPage
                    Dim NewPage As New clsVisitDetailPage
                    NewPage.PageName = .LastPage
                    NewPage.PageStatus = .LastStatus.ToString
                    NewPage.PageTitle = .LastPageTitle
                    NewPage.PageTime = .LastPageDateTime
                    NewPage.PageURL = .LastPageURL
                    NewPage.PageSSL = .LastPageSSL

                    If .VisitDetail IsNot Nothing Then
                        .VisitDetail.PagesViewed.Add(NewPage)
                        .VisitDetailUpdated = True
                    End If

                    If ChattingVisitors IsNot Nothing AndAlso ChattingVisitor IsNot Nothing Then
                        If ChattingVisitor.Chat IsNot Nothing Then
                            ChattingVisitor.Chat.Visitor = NewVisitor
                            If ChattingVisitor.Chat.ChatVisitDetail IsNot Nothing And ChattingVisitor.Chat.VisitDetailReceived = True Then
                                ChattingVisitor.Chat.ChatVisitDetail.PagesViewed.Add(NewPage)
                                .VisitDetailForChatUpdated = True
                            End If
                        End If
                    End If

                End If

                ' Daily counters move only for normal single updates. A new visitor adds one
                ' current visitor and one visitor today, plus one new visitor when its visit
                ' number is 1. Prospects and customers are counted once per visitor through their
                ' flags, and page views rise by one on each such update.
                If AllSent = False And AsBatch = False Then
                    If NewIt Then
                        ThisSite.CurrentVisitorsPlusOne()
                        ThisSite.TotalsToday.NoVisitorsToday += 1
                        If .VisitNumber = 1 Then
                            ThisSite.TotalsToday.NoNewVisitorsToday += 1
                        End If
                    End If

                    ' If this is the first view of this visitor coming in then update todays total
                    If .Prospect And .TodayProspectCountUpdated = False Then
                        .TodayProspectCountUpdated = True
                        ThisSite.TotalsToday.NoProspects += 1
                        ThisSite.ISDirty = True
                    End If

                    ' If this is the first view of this visitor coming in then update todays total
                    If .Customer And .TodayCustomerCountUpdated = False Then
                        .TodayCustomerCountUpdated = True
                        ThisSite.TotalsToday.NoCustomers += 1
                        ThisSite.ISDirty = True
                    End If

                    ThisSite.TotalsToday.NoPageViews += 1

                End If

            End With

            ' AllSent calls return Nothing even on success, so UpdateAllVisitors gets no
            ' per-record result.
            If AllSent = False Then
                Return NewVisitor
            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateCurrentVisitor")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Splits location text on " - ". Three or more parts give country, city and organisation; two
    ''' give country and organisation; with no separator the whole text goes into country and the
    ''' other two are cleared. City is cut before any "(": "France - Paris (IDF) - Org" gives city
    ''' "Paris", because Substring(0, intB - 1) also drops the space. Empty text leaves the visitor
    ''' unchanged.
    ''' </summary>
    Private Sub SplitGeoIP(ByRef Vis As clsVisitor, Data As String)

        Try

            With Vis

                If Data.Length > 0 Then
                    ' IndexOf > 0 ignores a separator at the very start, so such text falls into
                    ' the country-only branch.
                    If Data.IndexOf(" - ") > 0 Then
                        Dim Res() As String = Split(Data, " - ")
                        .CountryName = Res(0).Trim
                        If Res.GetUpperBound(0) > 1 Then
                            .City = Res(1).Trim
                            .OrganisationName = Res(2).Trim
                            Dim intB As Integer = .City.IndexOf("(")
                            If intB > 0 Then .City = .City.Substring(0, intB - 1)
                        Else
                            .OrganisationName = Res(1).Trim
                        End If
                    Else
                        .CountryName = Data
                        .City = ""
                        .OrganisationName = ""
                    End If
                End If

            End With

        Catch ex As Exception
            SystemError("colSites.SplitGeoIP")
        End Try

    End Sub

    ''' <summary>
    ''' The record holds, tab-separated, a grid key, form, variable and value. The latest form
    ''' values are stored on the visitor, and each value is also kept under a "form~variable" name
    ''' in two parallel lists, replacing an earlier value or appending a new pair. Example: form
    ''' "signup" with variable "email" is stored under "signup~email". An unknown site or visitor
    ''' returns Nothing.
    ''' </summary>
    Public Function UpdateFormVisitor(ByRef strFormText As String) As clsVisitor

        Try

            Dim strFormFields() As String
            Dim strGridKey As String
            Dim strFormName As String
            Dim strVariableName As String
            Dim strVariableData As String
            Dim ThisSite As clsSite
            Dim ThisVisitor As clsVisitor
            Dim intData As Integer

            strFormFields = strFormText.Split(Chr(9))

            strGridKey = strFormFields(0)
            ThisSite = SiteFromGridKey(strGridKey)

            If ThisSite Is Nothing Then Return Nothing

            ThisVisitor = ThisSite.Visitors.Item(strGridKey)

            If ThisVisitor IsNot Nothing Then

                ThisVisitor.LastFormFrmName = strFormFields(1)
                ThisVisitor.LastFormVarName = strFormFields(2)
                ThisVisitor.LastFormVarData = strFormFields(3)

                ' IndexOf on the names list gives the slot in FormVarData, so the two lists must
                ' stay the same length and in the same order.
                intData = ThisVisitor.FormVarNames.IndexOf(strFormFields(1) & "~" & strFormFields(2))

                If intData >= 0 Then
                    ThisVisitor.FormVarData.Item(intData) = strFormFields(3)
                Else
                    ThisVisitor.FormVarNames.Add(strFormFields(1) & "~" & strFormFields(2))
                    ThisVisitor.FormVarData.Add(strFormFields(3))
                End If

                Return ThisVisitor

            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateFromVisitor")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes the visitor by grid key and returns its site. The current-visitor count is
    ''' decremented only outside batches, matching UpdateCurrentVisitor, which also skips its
    ''' counters when AsBatch is set.
    ''' </summary>
    Public Function RemoveVisitor(GridKey As String, Optional ByVal AsBatch As Boolean = False) As clsSite
        Try

            Dim ThisSite As clsSite = SiteFromGridKey(GridKey)

            If ThisSite Is Nothing Then Return Nothing
            If ThisSite.Visitors.Item(GridKey) IsNot Nothing Then
                If AsBatch = False Then
                    ThisSite.CurrentVisitorMinusOne()
                End If
                ' The visitor is looked up before removal, so a grid key that is not present
                ' returns Nothing and leaves the count alone.
                ThisSite.Visitors.Remove(GridKey)
                Return ThisSite
            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.RemoveVisitor")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Key is "siteKey:ip:userName", possibly with more parts. It is rebuilt from the trimmed parts
    ''' so it can be looked up in the site's visitor collection. A fresh visit detail replaces any
    ''' earlier one before the data is parsed into it. Empty data, an unknown site or an unknown
    ''' visitor return Nothing.
    ''' </summary>
    Public Function UpdateVisitDetail(Key As String, ByRef Data As String) As clsVisitor

        Try

            Dim KeyParts() As String
            Dim Visitor As String
            Dim IP As String
            Dim UserName As String
            Dim TotalsItem As clsTotalsItem = Nothing
            Dim ThisSite As clsSite
            Dim ThisVisitor As clsVisitor

            If Data.Length = 0 Then Return Nothing

            KeyParts = Key.Split(":"c)

            Visitor = KeyParts(0)
            IP = KeyParts(1).Trim
            UserName = KeyParts(2).Trim
            Key = Visitor & ":" & IP & ":" & UserName

            ThisSite = Item(Visitor)

            If ThisSite IsNot Nothing Then

                ThisVisitor = ThisSite.Visitors.Item(Key)

                If ThisVisitor IsNot Nothing Then
                    ThisVisitor.VisitDetailUpdated = True
                    ' Links the detail back to its visitor; the visit-list and chat variants below
                    ' set their own back-reference instead.
                    ThisVisitor.VisitDetail = New clsVisitDetail(Visitor, IP, UserName)
                    ThisVisitor.VisitDetail.Visitor = ThisVisitor
                    ThisVisitor.VisitDetail.Update(Data, False)
                    Return ThisVisitor
                Else
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.UpdateVisitDetail")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Key is "siteKey:ip:userName:visitNumber". Searches the site's visit lists in order and
    ''' attaches a fresh visit detail to the first visit that matches the IP, user name and visit
    ''' number. The visit number converts implicitly from text, so a non-numeric value throws and
    ''' Nothing is returned.
    ''' </summary>
    Public Function UpdateVisitDetailForVisitList(Key As String, ByRef Data As String) As clsVisitList

        Try

            Dim KeyParts() As String
            Dim Visitor As String
            Dim IP As String
            Dim UserName As String
            Dim VisitNumber As Integer
            Dim ThisSite As clsSite
            Dim ThisVisit As clsVisitList = Nothing

            If Data.Length = 0 Then Return Nothing

            KeyParts = Key.Split(":"c)

            Visitor = KeyParts(0)
            IP = KeyParts(1).Trim
            UserName = KeyParts(2).Trim
            VisitNumber = KeyParts(3)

            Key = Visitor & ":" & IP & ":" & UserName

            ThisSite = Item(Visitor)

            If ThisSite IsNot Nothing Then
                For Each VList As clsVisitListForDate In ThisSite.VisitLists
                    ThisVisit = VList.VisitForIPUserNameVisitNumber(IP, UserName, VisitNumber)
                    If ThisVisit IsNot Nothing Then Exit For
                Next

            End If

            If ThisVisit IsNot Nothing Then
                ThisVisit.VisitDetailUpdated = True
                ThisVisit.VisitDetail = New clsVisitDetail(Visitor, IP, UserName)
                ThisVisit.VisitDetail.Visit = ThisVisit
                ThisVisit.VisitDetail.Update(Data, False)
            End If

            Return ThisVisit

        Catch ex As Exception
            SystemError("colSites.UpdateVisitDetailForVisitList")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Updates both the live visitor's detail, when the visitor is found, and a separate detail
    ''' object on the matching chat, which is parsed with the second flag set to True. The chat's
    ''' detail is linked to the visitor when one exists, and the chat's contact email is filled from
    ''' the detail only while it is still empty. ChattingVisitors must not be Nothing. Returns the
    ''' chat, or Nothing when no chat matches.
    ''' </summary>
    Public Function UpdateVisitDetailForChat(ChattingVisitors As ChattingVisitors, Key As String, ByRef Data As String) As clsChattingVisitor

        Try

            Dim KeyParts() As String
            Dim Visitor As String
            Dim IP As String
            Dim UserName As String
            Dim TotalsItem As clsTotalsItem = Nothing
            Dim ThisSite As clsSite
            Dim ThisVisitor As clsVisitor = Nothing

            If Data.Length = 0 Then Return Nothing

            KeyParts = Key.Split(":"c)

            Visitor = KeyParts(0)
            IP = KeyParts(1).Trim
            UserName = KeyParts(2).Trim
            Key = Visitor & ":" & IP & ":" & UserName

            ThisSite = Item(Visitor)

            If ThisSite IsNot Nothing Then

                ThisVisitor = ThisSite.Visitors.Item(Key)

                If ThisVisitor IsNot Nothing Then
                    ThisVisitor.VisitDetailUpdated = True
                    ThisVisitor.VisitDetail = New clsVisitDetail(Visitor, IP, UserName)
                    ThisVisitor.VisitDetail.Visitor = ThisVisitor
                    ThisVisitor.VisitDetail.Update(Data, False)
                End If

            End If

            ' Looked up whether or not a live visitor was found, so chat detail is still applied
            ' for a visitor no longer in the site's list.
            Dim ChattingVisitor = ChattingVisitors.ChattingVisitorFromIP(Visitor, IP, UserName)

            If ChattingVisitor IsNot Nothing Then
                ChattingVisitor.Chat.VisitDetailReceived = True
                ChattingVisitor.Chat.ChatVisitDetail = New clsVisitDetail(Visitor, IP, UserName)
                ChattingVisitor.Chat.ChatVisitDetail.ChattingVisitor = ChattingVisitor
                If ThisVisitor IsNot Nothing Then
                    ChattingVisitor.Chat.Visitor = ThisVisitor
                    ChattingVisitor.Chat.ChatVisitDetail.Visitor = ThisVisitor
                End If
                ChattingVisitor.Chat.ChatVisitDetail.Update(Data, True)
                If ChattingVisitor.ContactEmail.Length = 0 Then ChattingVisitor.ContactEmail = ChattingVisitor.Chat.ChatVisitDetail.ContactEmail
            End If

            Return ChattingVisitor

        Catch ex As Exception
            SystemError("colSites.UpdateVisitDetailForChat")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies a monthly summary in XML: a numeric SiteKey and repeated Day elements, each with a
    ''' Date and pipe-separated Data. Except for the connected user's local today, each day's
    ''' figures are added into the weekday buckets and stored in that day's totals. They are also
    ''' added into the this-month, last-month-to-date and last-month buckets when the date falls in
    ''' their ranges. The buckets are only added to here, so applying the same summary twice counts
    ''' its days twice.
    ''' </summary>
    Public Function UpdateMonthlySummaryNew(ByRef Data As String) As Boolean

        Try
            If Data.Length = 0 Then Return False

            Dim X As New clsXML
            Dim Y As New clsXML

            Dim ThisSite As clsSite = Nothing
            Dim NewTotals As clsDayTotals = Nothing

            Dim ForDate As Date
            Dim dateMonthStart As Date, dateNextMonthStart As Date, dateLastMonthStart As Date
            Dim datePrevMonthStart As Date, dateLastMonthEnd As Date, datePrevMonthEnd As Date

            Dim strDay As String = ""

            Dim NoVisitsToday As Integer
            Dim NoAlertsToday As Integer
            Dim NoAlertsTodayPaidFor As Integer
            Dim NoNewVisitorsToday As Integer
            Dim DayOfWeekForDate As Integer
            Dim NoProspectsToday As Integer
            Dim NoPageviews As Integer
            Dim NoCustomers As Integer
            Dim Cost As Decimal
            Dim Revenue As Decimal
            Dim NoChatRequests As Integer
            Dim NoChatInvites As Integer
            Dim NoChatsMissed As Integer

            Dim AvgRating As Integer
            Dim AvgSentiment As Integer
            Dim SiteKey As Integer

            Dim DaySummary As String = ""

            X.XML = Data
            X.Extract(SiteKey, "SiteKey")

            If SiteKey > 0 Then
                ThisSite = Item(SiteKey.ToString)
            End If

            If ThisSite Is Nothing Then Return False

            ' Ranges come from the site's own clock. Example: on day 15 of a month, month start is
            ' day 1, dateNextMonthStart holds day 15 (today), datePrevMonthStart is day 15 of the
            ' previous month, and last month runs from its 1st to its last day.
            dateMonthStart = DateSerial(ThisSite.SiteCurrentTime.Year, ThisSite.SiteCurrentTime.Month, 1)
            dateNextMonthStart = ThisSite.SiteCurrentTime.Date
            dateLastMonthStart = DateAdd(DateInterval.Month, -1, dateMonthStart)
            datePrevMonthStart = ThisSite.SiteCurrentTime.Date
            datePrevMonthStart = DateAdd(DateInterval.Month, -1, datePrevMonthStart)
            dateLastMonthEnd = DateAdd(DateInterval.Day, -1, dateMonthStart)
            datePrevMonthEnd = DateAdd(DateInterval.Month, -1, dateLastMonthStart)
            datePrevMonthEnd = DateAdd(DateInterval.Day, -1, datePrevMonthEnd)

            ' These flags are set as soon as the site is found, before any day is parsed, so a
            ' summary with no days still marks the month summary as received.
            ThisSite.MonthSummaryReceived = True
            ThisSite.ISDirty = True
            ThisSite.StatsLastUpdated = Now.AddSeconds(-10)

            X.Extract(strDay, "Day", False, False)
            If strDay.Length > 0 Then

                Do

                    Y.XML = strDay

                    Y.Extract(ForDate, "Date")
                    Y.Extract(DaySummary, "Data", False, False)

                    If DaySummary.Length > 0 Then

                        ' Positions are fixed: 0 visits, 1 free alerts, 2 paid alerts, 3 new
                        ' visitors, 5 prospects, 6 customers, 7 invites, 8 chat requests, 9 missed
                        ' chats, 10 page views, 13 cost and 14 revenue. Rating and sentiment, at
                        ' 15 and 16, are read only when the record has more than 15 fields.
                        Dim Fields() As String = DaySummary.Split("|"c)

                        NoVisitsToday = Fields(0).IntFromString
                        NoAlertsToday = Fields(1).IntFromString
                        NoAlertsTodayPaidFor = Fields(2).IntFromString
                        NoNewVisitorsToday = Fields(3).IntFromString
                        Dim NoField4 As Integer = Fields(4).IntFromString
                        NoProspectsToday = Fields(5).IntFromString
                        NoCustomers = Fields(6).IntFromString
                        NoChatInvites = Fields(7).IntFromString
                        NoChatRequests = Fields(8).IntFromString
                        NoChatsMissed = Fields(9).IntFromString
                        NoPageviews = Fields(10).IntFromString
                        Dim NoField11 As Integer = Fields(11).IntFromString
                        Dim [TYpe] As String = Fields(12)
                        Cost = Fields(13).DecimalFromString
                        Revenue = Fields(14).DecimalFromString

                        If Fields.Count > 15 Then
                            AvgRating = Fields(15).IntFromString
                            AvgSentiment = Fields(16).IntFromString
                        End If

                        ' Weekday with Sunday first, minus one, gives 0 for Sunday through 6 for
                        ' Saturday, the index into TotalsWeekDays; DayNumber stores that index
                        ' plus one.
                        DayOfWeekForDate = Weekday(ForDate, FirstDayOfWeek.Sunday) - 1

                        ' This check compares against the connected user's local date, while the
                        ' month checks below use the site's clock.
                        If ForDate <> Globals.ThisServer.MyConnectedUser.LocalTime.Date Then

                            With ThisSite.TotalsWeekDays(DayOfWeekForDate)
                                .ForDate = ForDate
                                .DayNumber = DayOfWeekForDate + 1
                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites
                                .NoChatsMissed += NoChatsMissed
                                .AverageRating += AvgRating
                                .AverageSentiment += AvgSentiment
                                .TotalDays += 1
                            End With

                            ' Per-day totals are overwritten rather than added to, so replaying a
                            ' day leaves them unchanged. A day with no totals yet is created and
                            ' marked as coming from the monthly summary.
                            NewTotals = ThisSite.TotalsForDate(ForDate)

                            If NewTotals Is Nothing Then
                                NewTotals = New clsDayTotals
                                NewTotals.ForDate = ForDate
                                NewTotals.FromMonthlySummary = True
                                ThisSite.TotalsByDay.Add(NewTotals)
                            End If

                            With NewTotals
                                .NoVisitorsToday = NoVisitsToday
                                .NoAlertsToday = NoAlertsToday
                                .NoAlertsTodayPaidFor = NoAlertsTodayPaidFor
                                .NoNewVisitorsToday = NoNewVisitorsToday
                                .NoProspects = NoProspectsToday
                                .NoCustomers = NoCustomers
                                .NoChatInvites = NoChatInvites
                                .NoChatRequests = NoChatRequests
                                .NoChatsMissed = NoChatsMissed
                                .NoPageViews = NoPageviews
                                .Cost = Cost
                                .Revenue = Revenue
                                .AverageRating = AvgRating
                                .AverageSentiment = AvgSentiment
                            End With

                        End If

                        ' This month runs from day 1 up to the site's today, but today itself is
                        ' skipped; in the example, days 1 to 14 are counted.
                        If ForDate >= dateMonthStart And ForDate <= dateNextMonthStart Then

                            If ForDate <> ThisSite.SiteCurrentTime.Date Then

                                With ThisSite.TotalsThisMonth

                                    .ForDate = ForDate

                                    .NoVisitorsToday += NoVisitsToday
                                    .NoNewVisitorsToday += NoNewVisitorsToday
                                    .NoAlertsToday += NoAlertsToday
                                    .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                    .NoProspects += NoProspectsToday
                                    .NoPageViews += NoPageviews
                                    .NoCustomers += NoCustomers
                                    .Cost += Cost
                                    .Revenue += Revenue
                                    .NoChatRequests += NoChatRequests
                                    .NoChatInvites += NoChatInvites
                                    .NoChatsMissed += NoChatsMissed
                                    .AverageRating += AvgRating
                                    .AverageSentiment += AvgSentiment

                                    .TotalDays += 1

                                End With

                            End If

                        End If

                        ' Last month to date runs, inclusive, from the 1st of last month to the
                        ' same day one month back: days 1 to 15 of last month in the example.
                        If ForDate >= dateLastMonthStart And ForDate <= datePrevMonthStart Then

                            With ThisSite.TotalsLastMonthToCurrentDay

                                .ForDate = ForDate

                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites
                                .NoChatsMissed += NoChatsMissed
                                .AverageRating += AvgRating
                                .AverageSentiment += AvgSentiment

                                .TotalDays += 1

                            End With

                        End If

                        ' Covers the whole of last month. Days up to the 15th in the example fall
                        ' in both this range and the one above, so they are added to both buckets.
                        If ForDate >= dateLastMonthStart And ForDate <= dateLastMonthEnd Then

                            With ThisSite.TotalsLastMonth

                                .ForDate = ForDate

                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites
                                .NoChatsMissed += NoChatsMissed
                                .AverageRating += AvgRating
                                .AverageSentiment += AvgSentiment

                                .TotalDays += 1

                            End With

                        End If

                    End If

                    X.Extract(strDay, "Day", False, False)

                Loop Until strDay.Length = 0

            End If

            Return True

        Catch ex As Exception
            SystemError("clsSite.UpdateMonthlySummaryNew")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies the older monthly summary format: escape-separated rows, where row 0 names the
    ''' tab-separated columns and each data row holds the site key in column 0 and the date in
    ''' column 1. Columns are found by name through DSFieldNumber, so their order may vary. A named
    ''' column missing from the header gives index -1, which makes the first data row throw and
    ''' fails the call. Buckets are filled as in UpdateMonthlySummaryNew, but ranges use the local
    ''' clock (Now) instead of the site's, and missed chats, rating and sentiment are not handled.
    ''' </summary>
    Public Function UpdateMonthlySummary(ByRef Data As String) As Boolean

        Try

            If Data.Length = 0 Then Return False

            Dim ServerReply() As String
            Dim DayLine() As String
            Dim ForDate As Date
            Dim Y As Integer
            Dim X As Integer

            Dim ThisSite As clsSite = Nothing

            Dim NoVisitsToday As Integer
            Dim NoAlertsToday As Integer
            Dim NoAlertsTodayPaidFor As Integer
            Dim NoNewVisitorsToday As Integer
            Dim DayOfWeekForDate As Integer
            Dim NoProspectsToday As Integer
            Dim NoPageviews As Integer
            Dim NoCustomers As Integer
            Dim Cost As Decimal
            Dim Revenue As Decimal
            Dim NoChatRequests As Integer
            Dim NoChatInvites As Integer

            Dim dateMonthStart As Date, dateNextMonthStart As Date, dateLastMonthStart As Date, datePrevMonthStart As Date
            Dim dateLastMonthEnd As Date, datePrevMonthEnd As Date
            Dim NewTotals As clsDayTotals = Nothing

            dateMonthStart = DateSerial(Now.Year, Date.Now.Month, 1)
            dateNextMonthStart = Now.Date
            dateLastMonthStart = DateAdd(DateInterval.Month, -1, dateMonthStart)
            datePrevMonthStart = Now.Date
            datePrevMonthStart = DateAdd(DateInterval.Month, -1, datePrevMonthStart)
            dateLastMonthEnd = DateAdd(DateInterval.Day, -1, dateMonthStart)
            datePrevMonthEnd = DateAdd(DateInterval.Month, -1, dateLastMonthStart)
            datePrevMonthEnd = DateAdd(DateInterval.Day, -1, datePrevMonthEnd)

            ServerReply = Data.Split(vbEsc)

            ' Stored in the field so DSFieldNumber can search it; this has to happen before any of
            ' the column lookups below.
            dsFieldNames = ServerReply(0).Split(Chr(9))

            Dim NoVisitsDS As Integer = DSFieldNumber("Visits")
            Dim NoNewVisitorsDS As Integer = DSFieldNumber("NewVisitors")
            Dim NoAlertsTodayDS As Integer = DSFieldNumber("AlertsFree")
            Dim NoAlertsTodayPaidForDS As Integer = DSFieldNumber("AlertsPaid")
            Dim NoProspectsTodayDS As Integer = DSFieldNumber("Prospects")
            Dim NoPageviewsDS As Integer = DSFieldNumber("PageViews")
            Dim NoCustomersDS As Integer = DSFieldNumber("Customers")
            Dim CostDS As Integer = DSFieldNumber("Cost")
            Dim RevenueDS As Integer = DSFieldNumber("Revenue")
            Dim NoChatRequestsDS As Integer = DSFieldNumber("Chats")
            Dim NoChatInvitesDS As Integer = DSFieldNumber("Invites")

            NewTotals = Nothing

            ' Reads rows from index 2 up to the second-to-last, so row 1 and the final row are
            ' never treated as data. Example: a header, one other row, three day rows and a
            ' trailing row give indexes 2 to 4.
            For Y = 2 To UBound(ServerReply) - 1

                If String.IsNullOrEmpty(ServerReply(Y)) = False Then

                    DayLine = ServerReply(Y).Split(Chr(9))

                    NoVisitsToday = DayLine(NoVisitsDS).IntFromString
                    NoNewVisitorsToday = DayLine(NoNewVisitorsDS).IntFromString
                    NoAlertsToday = DayLine(NoAlertsTodayDS).IntFromString
                    NoAlertsTodayPaidFor = DayLine(NoAlertsTodayPaidForDS).IntFromString
                    NoProspectsToday = DayLine(NoProspectsTodayDS).IntFromString
                    NoPageviews = DayLine(NoPageviewsDS).IntFromString
                    NoCustomers = DayLine(NoCustomersDS).IntFromString
                    Cost = DayLine(CostDS).DecimalFromString
                    Revenue = DayLine(RevenueDS).DecimalFromString
                    NoChatRequests = DayLine(NoChatRequestsDS).IntFromString
                    NoChatInvites = DayLine(NoChatInvitesDS).IntFromString

                    ' The site is looked up only after every column has been read, so each row
                    ' must contain all the named columns even when its site is unknown.
                    ThisSite = Item(DayLine(0))

                    If ThisSite IsNot Nothing Then

                        ThisSite.MonthSummaryReceived = True
                        ThisSite.ISDirty = True
                        ThisSite.StatsLastUpdated = Now.AddSeconds(-10)

                        ForDate = DayLine(1).DateFromString
                        ' Weekday with its default first day, Sunday, gives the same 0–6
                        ' Sunday-first index as the XML path.
                        DayOfWeekForDate = Weekday(ForDate) - 1

                        If ForDate <> Globals.ThisServer.MyConnectedUser.LocalTime.Date Then

                            With ThisSite.TotalsWeekDays(DayOfWeekForDate)
                                .ForDate = ForDate
                                .DayNumber = DayOfWeekForDate + 1
                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites
                                .TotalDays += 1
                            End With

                            NewTotals = ThisSite.TotalsForDate(ForDate)

                            If NewTotals Is Nothing Then
                                NewTotals = New clsDayTotals
                                NewTotals.ForDate = ForDate
                                ThisSite.TotalsByDay.Add(NewTotals)
                            End If

                            With NewTotals
                                .NoVisitorsToday = NoVisitsToday
                                .NoAlertsToday = NoAlertsToday
                                .NoAlertsTodayPaidFor = NoAlertsTodayPaidFor
                                .NoNewVisitorsToday = NoNewVisitorsToday
                                .NoProspects = NoProspectsToday
                                .NoCustomers = NoCustomers
                                .NoChatInvites = NoChatInvites
                                .NoChatRequests = NoChatRequests
                                .NoPageViews = NoPageviews
                                .Cost = Cost
                                .Revenue = Revenue
                            End With

                        End If

                        If ForDate >= dateMonthStart And ForDate <= dateNextMonthStart Then

                            ' Uses the local date here, in line with the Now-based ranges above.
                            If ForDate <> Now.Date Then

                                With ThisSite.TotalsThisMonth

                                    .ForDate = ForDate

                                    .NoVisitorsToday += NoVisitsToday
                                    .NoNewVisitorsToday += NoNewVisitorsToday
                                    .NoAlertsToday += NoAlertsToday
                                    .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                    .NoProspects += NoProspectsToday
                                    .NoPageViews += NoPageviews
                                    .NoCustomers += NoCustomers
                                    .Cost += Cost
                                    .Revenue += Revenue
                                    .NoChatRequests += NoChatRequests
                                    .NoChatInvites += NoChatInvites

                                    .TotalDays += 1

                                End With

                            End If

                        End If

                        If ForDate >= dateLastMonthStart And ForDate <= datePrevMonthStart Then

                            With ThisSite.TotalsLastMonthToCurrentDay

                                .ForDate = ForDate

                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites

                                .TotalDays += 1

                            End With

                        End If

                        If ForDate >= dateLastMonthStart And ForDate <= dateLastMonthEnd Then

                            With ThisSite.TotalsLastMonth

                                .ForDate = ForDate

                                .NoVisitorsToday += NoVisitsToday
                                .NoNewVisitorsToday += NoNewVisitorsToday
                                .NoAlertsToday += NoAlertsToday
                                .NoAlertsTodayPaidFor += NoAlertsTodayPaidFor
                                .NoProspects += NoProspectsToday
                                .NoPageViews += NoPageviews
                                .NoCustomers += NoCustomers
                                .Cost += Cost
                                .Revenue += Revenue
                                .NoChatRequests += NoChatRequests
                                .NoChatInvites += NoChatInvites

                                .TotalDays += 1

                            End With

                        End If

                    End If

                End If

            Next

            Return True

        Catch ex As Exception
            SystemError("colSites.UpdateDaySummary")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Linear, exact-match search of the stored header names. Returns the zero-based column, or -1
    ''' when the name is absent or no header has been stored yet; in the second case the exception
    ''' is caught.
    ''' </summary>
    Private Function DSFieldNumber(FieldName As String) As Integer

        Try

            For I = 0 To dsFieldNames.Count - 1
                If FieldName = dsFieldNames(I) Then
                    Return I
                End If
            Next

            Return -1

        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Text is "siteKey:fileName", split at the first colon only, so a file name may contain
    ''' colons: "12:report:v2.pdf" gives site "12" and file "report:v2.pdf". A new name is added,
    ''' the list is re-sorted, LastUploadedFile is set and the site is marked dirty. A name already
    ''' held changes nothing, but the site is still returned. No colon, or an unknown site, gives
    ''' Nothing.
    ''' </summary>
    Public Function UploadComplete(Text As String) As clsSite

        Try

            Dim X As Integer
            Dim strSiteKey As String
            Dim ThisSite As clsSite
            Dim FileName As String

            ' InStr is one-based, so Mid(Text, 1, X - 1) is everything before the colon and
            ' Mid(Text, X + 1) is everything after it.
            X = InStr(Text, ":")

            If X > 0 Then
                strSiteKey = Mid(Text, 1, X - 1)
                FileName = Mid(Text, X + 1)
                ThisSite = Item(strSiteKey)


                If ThisSite Is Nothing Then
                    Return Nothing
                Else
                    If ThisSite.UploadedFiles.Contains(FileName) = False Then
                        ThisSite.UploadedFiles.Add(FileName)
                        ThisSite.UploadedFiles.Sort()
                        ThisSite.LastUploadedFile = FileName
                        ThisSite.ISDirty = True
                    End If
                    Return ThisSite
                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception
            SystemError("colSites.UploadComplete")
            Return Nothing
        End Try

    End Function

End Class
End Namespace
