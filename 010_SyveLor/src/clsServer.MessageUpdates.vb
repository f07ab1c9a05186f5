' Turns text messages from the server into changes on shared client state (Sites,
' ChattingVisitors, MissedChats, ClosedChats, MyConnectedUser, ServerLicence, Users) and then
' raises the matching Post... notification so listeners can refresh. Payloads come in several
' shapes: vbEsc-separated batches and pairs, tab-separated records, line-based name=value settings
' and comma lists. Each handler runs inside Try, and most report failures through SystemError
' instead of passing them on. Outgoing requests all go through SendMessage, and the super-admin
' commands check CanSendSuperAdminCommands first. Option Compare Text makes the = comparisons and
' Select Case string matches in this file case-insensitive.
Option Compare Text

Namespace SyveLor
Partial Public Class clsServer

    Private Sub UpdateVisitorsBatch(Batch As String)
        Try
            Dim lst As List(Of String) = Batch.Split(vbEsc).ToList
            Dim ThisMessage, Cmd As String

            ' Both lists stay Nothing until the first hit, which is how the code after the loop
            ' knows whether to post anything.
            Dim VisitorsUpdated As List(Of clsVisitor) = Nothing
            Dim VisitorsRemoved As List(Of clsVisitorRemovedInfo) = Nothing

            For Each ThisMessage In lst
                If ThisMessage.Length > 0 Then
                    Cmd = Mid(ThisMessage, 1, 3)
                    ThisMessage = Mid(ThisMessage, 5)
                    Select Case Cmd

                        Case "@EV" 'Event occured, but no position change
                            ' Only a non-Nothing result counts as an update. A visitor that Sites
                            ' could not match adds nothing to the list.
                            Dim ThisVisitor As clsVisitor = Sites.UpdateCurrentVisitor(ThisMessage, ChattingVisitors, False, True)
                            If ThisVisitor IsNot Nothing Then
                                If VisitorsUpdated Is Nothing Then VisitorsUpdated = New List(Of clsVisitor)
                                VisitorsUpdated.Add(ThisVisitor)
                            End If

                        Case "@ER" 'Event removed
                            'Note: Returns the clsSite object removed
                            Dim ThisSite As clsSite = Sites.RemoveVisitor(ThisMessage, True)
                            If ThisSite IsNot Nothing Then
                                ' The key is kept exactly as received, next to the site it was
                                ' removed from, so listeners can find the visitor's site after
                                ' Sites no longer holds it.
                                Dim vri As New clsVisitorRemovedInfo
                                vri.VisitorKey = ThisMessage
                                vri.Site = ThisSite
                                If VisitorsRemoved Is Nothing Then VisitorsRemoved = New List(Of clsVisitorRemovedInfo)
                                VisitorsRemoved.Add(vri)
                            End If
                    End Select
                End If
            Next

            ' Updates are posted before removals. If an exception is thrown in the loop, neither
            ' list is posted, although Sites has already been changed for the messages handled
            ' before the failure.
            If VisitorsUpdated IsNot Nothing Then PostVisitorBatchUpdated(VisitorsUpdated)
            If VisitorsRemoved IsNot Nothing Then PostVisitorBatchRemoved(VisitorsRemoved)
        Catch ex As Exception
            SystemError("clsServer.UpdateVisitorsBatch", "")
        End Try
    End Sub

    ''' <summary>
    ''' Expects one tab-separated record with at least six fields: site name, chat UID, source,
    ''' status, message and better message. With fewer fields an index error is raised, caught and
    ''' reported, and no feedback is posted.
    ''' </summary>
    Private Sub HandleBotFeedback(Text As String)
        Try
            Dim fb As New clsBotFeedback
            Dim data() As String = Text.Split(Chr(9))
            Dim SiteName As String = data(0)
            fb.ChatUID = data(1)
            fb.Source = IntFromString(data(2))
            fb.Status = IntFromString(data(3))
            fb.Message = data(4)
            fb.BetterMessage = data(5)
            ' The site lookup comes last. Feedback for a site this client does not hold is dropped
            ' without an error.
            fb.ThisSite = Sites.Item(SiteName)
            If fb.ThisSite Is Nothing Then Exit Sub
            PostBotFeedback(fb)
        Catch ex As Exception
            SystemError("clsServer.BotFeedback", "")
        End Try
    End Sub
    ''' <summary>
    ''' Reads an eleven-field tab-separated call record and appends its chat text to every local
    ''' copy of the chat with that UID: the live chatting visitor, the site's previous chat and the
    ''' missed chat. A UID can be present in more than one of these, and each match gets the line.
    ''' ChatRecord notes whether any copy matched, so a single PostChatUIDUpdated goes out for the
    ''' UID.
    ''' </summary>
    Private Sub CallBackEvent(Text As String)
        Try
            Dim data() As String = Text.Split(Chr(9))
            Dim Status As String = ""
            Dim Info As String = ""
            Dim ChatText As String = ""
            Dim ID As Integer = IntFromString(data(0))
            Dim SiteName As String = data(1)
            Dim ChatUID As String = data(2)
            Dim OpName As String = data(3)
            Dim IP As String = data(4)
            Dim URL As String = data(5)
            Dim CallNumber As String = data(6)
            Dim StartTime As Date = DateFromString(data(7))
            Status = data(8)
            Info = data(9)
            ChatText = data(10)
            ' An unknown site name stops the whole call record before any chat is touched.
            Dim Thisite As clsSite = Sites.Item(SiteName)
            If Thisite Is Nothing Then Exit Sub
            Dim ChatRecord As Boolean = False
            Dim FinishedChatWithCallRecording As Boolean = False

            ' A non-empty Info is wrapped as a link, so Info "R1" becomes
            ' "<link><url>R1</url><name>Call Recording</name></link>". That line is added to chats
            ' only when Status is "ended", which Option Compare Text matches in any case.
            If Info.Length > 0 Then
                Info = "<link><url>" & Info & "</url><name>Call Recording</name></link>"
                If Status = "ended" Then FinishedChatWithCallRecording = True
            End If

            Dim ThisVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromChatUID(ChatUID)
            If ThisVisitor IsNot Nothing Then
                ChatRecord = True
                ThisVisitor.Chat.AddLine(ChatText, True)
                If FinishedChatWithCallRecording = True Then
                    ThisVisitor.Chat.AddLine(Info, True)
                End If
            End If

            Dim PrevChat As clsPreviousChat = Thisite.PreviousChats.Item(ChatUID)
            If PrevChat IsNot Nothing Then
                ChatRecord = True
                ' The previous chat is marked with this client's own operator name before the line
                ' is added, so the new line is tied to this operator.
                PrevChat.Chat.CurrentOperator = MyConnectedUser.MyName
                PrevChat.Chat.AddLine(ChatText, True)
                If FinishedChatWithCallRecording = True Then
                    PrevChat.Chat.AddLine(Info, True)
                End If
            End If

            Dim MissedChat As clsChatMissed = MissedChats.MissedChatFromChatUID(ChatUID)
            If MissedChat IsNot Nothing Then
                ChatRecord = True
                ' A missed chat keeps replies as separate clsChatLine objects stamped with the
                ' user's local time and marked as operator lines, not through Chat.AddLine. The
                ' recording link therefore needs a second, new line object.
                Dim chatline As New clsChatLine(MyConnectedUser.LocalTime)
                chatline.IsOperator = True
                chatline.OperatorName = MyConnectedUser.MyName
                chatline.Text = ChatText
                MissedChat.ResponseLines.Add(chatline)
                If FinishedChatWithCallRecording = True Then
                    chatline = New clsChatLine(MyConnectedUser.LocalTime)
                    chatline.IsOperator = True
                    chatline.OperatorName = MyConnectedUser.MyName
                    chatline.Text = Info
                    MissedChat.ResponseLines.Add(chatline)
                End If
            End If

            If ChatRecord Then PostChatUIDUpdated(ChatUID)
        Catch ex As Exception
            SystemError("clsServer.CallBackEvent", "")
        End Try
    End Sub

    ''' <summary>
    ''' Expects two vbEsc-separated parts: the raw links string, then canned-response data handed to
    ''' CannedResponses.Update. If the second part is missing, LinksFromServer has already been
    ''' replaced when the index error is raised.
    ''' </summary>
    Private Sub UpdateServerSentSettings(ByRef Text As String)
        Try
            Dim data() As String = Text.Split(vbEsc)
            Me.LinksFromServer = data(0)
            Me.CannedResponses.Update(data(1))
        Catch ex As Exception
            SystemError("clsServer.UpdateServerSentSettings", "")
        End Try
    End Sub
    ''' <summary>
    ''' Applies the server's tab-separated record for the logged-in named user, laid out as in the
    ''' index table below. Six fields are required, and each later field is applied only when the
    ''' record is long enough to contain it. Derived rights are then worked out, and
    ''' PostMyUserUpdated is raised once at the end.
    ''' </summary>
    Private Sub UpdateNamedUser(ByRef Text As String)
        Try
            If Text.Length = 0 Then Exit Sub
            Dim lst As String() = Text.Split(Chr(9))
            'Index:      0           1           2               3               4       5       6       7           8               9           10                  11              12      13                          14              15              16                  17
            'Content:    IsAdmin     Name        Department      Email Address   Phone   Mobile  Title   MaxChats    ClientLicence   IsSuper     PasswordForChange   AutoAccept      IsBot   MinPasswordLength   UTCBias         ClientOptions   IsTeamLeader        Group
            If lst.Length < 6 Then Exit Sub
            ' Cnt > n is true exactly when index n exists. For example, a ten-field record sets
            ' title, MaxChats and IsSupervisor, but none of fields 10 to 17.
            Dim Cnt As Integer = lst.Length
            ' ResetClientSettings runs before any server field is applied, so the values below win
            ' over whatever it sets.
            MyConnectedUser.ResetClientSettings()
            MyConnectedUser.IsNamedUser = True
            MyConnectedUser.Rights.Admin = BoolFromString(lst(0))
            ' The server's name and department replace the local ones only when the local value is
            ' empty or the user may not change names. Both lines use the CanChangeName right.
            If MyConnectedUser.MyName.Length = 0 Or MyConnectedUser.Rights.CanChangeName = False Then MyConnectedUser.MyName = lst(1)
            If MyConnectedUser.MyDepartment.Length = 0 Or MyConnectedUser.Rights.CanChangeName = False Then MyConnectedUser.MyDepartment = lst(2)
            MyConnectedUser.MyEmailAddress = lst(3)
            MyConnectedUser.MyPhoneNumber = lst(4)
            MyConnectedUser.MyMobile = lst(5)
            If Cnt > 6 Then MyConnectedUser.MyTitle = lst(6)
            If Cnt > 7 Then MyConnectedUser.MaxChats = IntFromString(lst(7))
            If Cnt > 9 Then MyConnectedUser.IsSupervisor = BoolFromString(lst(9))
            If Cnt > 10 Then MyConnectedUser.RequirePasswordChange = BoolFromString(lst(10))
            If Cnt > 11 Then MyConnectedUser.AutoAcceptChats = BoolFromString(lst(11))
            If Cnt > 12 Then MyConnectedUser.IsBot = BoolFromString(lst(12))
            If Cnt > 13 Then ServerLicence.MinimumPasswordLength = IntFromString(lst(13))
            If Cnt > 14 Then MyConnectedUser.UTCBias = IntFromString(lst(14))
            If Cnt > 15 Then MyConnectedUser.ClientOptions = DecodeTabsAndLf(lst(15))
            If Cnt > 16 Then MyConnectedUser.IsTeamLeader = BoolFromString(lst(16))
            If Cnt > 17 Then MyConnectedUser.GroupName = lst(17)
            ' The minimum is raised to 6 whether or not field 13 was present, so a shorter value
            ' from the server, or none, still ends up as 6.
            If ServerLicence.MinimumPasswordLength < 6 Then ServerLicence.MinimumPasswordLength = 6 'This length also assumed by the client.
            ' The order matters. Rights first copy the plain flags, then Admin forces Supervisor,
            ' then Supervisor grants both edit rights. An admin whose record says IsSuper is false
            ' therefore still ends up with supervisor and edit rights.
            MyConnectedUser.Rights.Supervisor = MyConnectedUser.IsSupervisor
            MyConnectedUser.Rights.TeamLeader = MyConnectedUser.IsTeamLeader
            If MyConnectedUser.Rights.Admin Then 'Administrator rights override
                MyConnectedUser.Rights.Supervisor = True
                MyConnectedUser.IsSupervisor = True
            End If
            If MyConnectedUser.Rights.Supervisor Then 'Super rights override
                MyConnectedUser.Rights.CanEditLocalSettings = True
                MyConnectedUser.Rights.CanEditProperties = True
            End If
            ' Each of phone and mobile fills the other when only one is set. If both are empty,
            ' both stay empty.
            If MyConnectedUser.MyPhoneNumber.Length = 0 And MyConnectedUser.MyMobile.Length > 0 Then MyConnectedUser.MyPhoneNumber = MyConnectedUser.MyMobile
            If MyConnectedUser.MyMobile.Length = 0 And MyConnectedUser.MyPhoneNumber.Length > 0 Then MyConnectedUser.MyMobile = MyConnectedUser.MyPhoneNumber
            ' Reset on every user update. UpdateClientSettings can set it again through its
            ' chatonlycanned setting.
            MyConnectedUser.ChatOnlyCanned = False
            ServerLicence.MyName = MyConnectedUser.MyName
            ServerLicence.MyEmail = MyConnectedUser.MyEmailAddress

            PostMyUserUpdated()
        Catch ex As Exception
            SystemError("clsServer.UpdateNamedUser", "")
        End Try
    End Sub
    ''' <summary>
    ''' Only when the server reports Capabilities.Version18 does each user fetch its own photo from
    ''' WebChartsURL. The loop goes on after a success, so every user is tried. IsGettingImages is
    ''' cleared on both branches. An exception thrown before that point leaves the flag unchanged.
    ''' </summary>
    Private Sub UpdateUserImagesViaWebServices()
        Try
            If Capabilities.Version18 Then
                Dim ImagesUpdated As Boolean
                Dim kvp As KeyValuePair(Of String, clsUser)
                For Each kvp In Users.Dictionary
                    ' ImagesUpdated starts False and is only ever set True, so PostUsersUpdated
                    ' runs when at least one user reports a new photo.
                    If kvp.Value.GetPhotoViaWebService(ServerLicence.WebChartsURL) = True Then ImagesUpdated = True
                Next
                Users.IsGettingImages = False
                If ImagesUpdated Then PostUsersUpdated()
            Else
                Users.IsGettingImages = False
            End If
        Catch ex As Exception
            SystemError("clsServer.UpdateUserImages", "")
        End Try
    End Sub
    Private Sub GetUserImages()
        Try
            'Check how many images need to be requested
            Dim Cnt As Integer
            Dim lst As New List(Of String)
            Dim kvp1 As KeyValuePair(Of String, clsConnectedUser)
            For Each kvp1 In ConnectedUsers.Dictionary
                If kvp1.Value.User IsNot Nothing Then
                    If kvp1.Value.User.PhotoAssigned = True AndAlso kvp1.Value.User.PhotoNeedsDownloading = True Then lst.Add(kvp1.Value.UserName)
                End If
            Next
            Dim kvp2 As KeyValuePair(Of String, clsUser)
            For Each kvp2 In Users.Dictionary
                ' List.Contains compares names ordinally and case-sensitively, because Option
                ' Compare Text does not apply to it.
                If lst.Contains(kvp2.Value.UserName) = False Then
                    If kvp2.Value.PhotoAssigned = True AndAlso kvp2.Value.PhotoNeedsDownloading = True Then
                        lst.Add(kvp2.Value.UserName)
                        ' Cnt counts only additions from this second loop, and the loop stops once
                        ' Cnt passes 25. For example, with 3 connected users and 40 pending users,
                        ' the request names 3 + 26 = 29 users.
                        Cnt += 1
                        If Cnt > 25 Then Exit For
                    End If
                End If
            Next

            If lst.Count > 0 Then
                Me.SendMessage("@GETUSERPHOTOS:" & String.Join(ChrW(9), lst))
            End If
            Users.IsGettingImages = False
        Catch ex As Exception
            SystemError("clsServer.GetUserImages", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one name=value setting per line. Carriage returns are first turned into line feeds, so
    ''' CRLF, CR and LF endings all split the same way, and blank lines are skipped. Each line is
    ''' URL-decoded before it is split at the first "=". Name and value are trimmed, and the name is
    ''' lowercased, so "AutoAwayMins = 15" gives setting "autoawaymins" with value "15".
    ''' </summary>
    Private Sub UpdateClientSettings(Text As String)
        Try
            Dim UpdatedSettings As Boolean
            Text = Text.Replace(Chr(13), Chr(10))
            Dim lst As List(Of String) = Text.Split(Chr(10)).ToList
            For Each ThisMessage As String In lst
                If ThisMessage.Length > 0 Then
                    ThisMessage = URLDecode(ThisMessage)
                    Dim pos As Integer = InStr(1, ThisMessage, "=", CompareMethod.Text)
                    ' A line with no "=" is ignored. InStr is 1-based, so Mid(ThisMessage, 1, pos
                    ' - 1) is the text before the "=".
                    If pos > 0 Then
                        Dim Setting As String = Mid(ThisMessage, 1, pos - 1).Trim
                        ThisMessage = Mid(ThisMessage, pos + 1).Trim

                        ' Set before the name is matched, so even an unrecognised name causes
                        ' PostMyUserUpdated at the end.
                        UpdatedSettings = True
                        Select Case Setting.ToLower
                            Case "alwaysaskforpassword" : MyConnectedUser.AlwaysAskForPassword = BoolFromString(ThisMessage)
                            Case "allowchangepassword" : MyConnectedUser.AllowChangePassword = BoolFromString(ThisMessage)
                            Case "preventchattextcopy" : MyConnectedUser.PreventChatTextCopy = BoolFromString(ThisMessage)
                            Case "chatdefaultmessage"
                                ' This value is decoded a second time with UDecode.
                                ' DefaultGreeting changes only when the result is non-empty.
                                MyConnectedUser.DefaultChatMessage = UDecode(ThisMessage)
                                If MyConnectedUser.DefaultChatMessage.Length > 0 Then DefaultGreeting = MyConnectedUser.DefaultChatMessage

                            Case "remotecontroloptions"
                                If ThisMessage.Length > 0 Then
                                    ' The options are stored lowercased, and "meeting" in any case
                                    ' turns on meeting-only mode. Nothing in this method sets that
                                    ' flag back to False.
                                    MyConnectedUser.RemoteControlOptions = ThisMessage.ToLower
                                    If ThisMessage = "meeting" Then MyConnectedUser.RemoteControlMeetingOnly = True
                                End If

                            Case "remotecontrolserver"
                                If ThisMessage.Length > 0 Then MyConnectedUser.RemoteControlServer = ThisMessage

                            Case "remotecontrollicence"
                                If ThisMessage.Length > 0 Then MyConnectedUser.RemoteControlLicence = ThisMessage

                            Case "remotecontrolpassword"
                                If ThisMessage.Length > 0 Then MyConnectedUser.RemoteControlPassword = ThisMessage

                            ' For most of the settings that follow, the matching ...Override flag
                            ' is set together with the value. Values that read as false are still
                            ' recorded as explicit server choices.
                            Case "popupalerts", "popupalert"
                                MyConnectedUser.PopupAlerts = BoolFromString(ThisMessage)
                                MyConnectedUser.PopupAlertsOverride = True

                            Case "popupchatwarning"
                                MyConnectedUser.PopupChatWarning = BoolFromString(ThisMessage)
                                MyConnectedUser.PopupChatWarningOverride = True

                            Case "autoaway"
                                MyConnectedUser.AutoAway = BoolFromString(ThisMessage)
                                MyConnectedUser.AutoAwayOverride = True

                            Case "autoawaymins"
                                ' Minutes are applied only when they read as a positive number.
                                ' Zero or below leaves both the minutes and the override flags as
                                ' they were.
                                If IntFromString(ThisMessage) > 0 Then
                                    MyConnectedUser.AutoAwayMins = IntFromString(ThisMessage)
                                    MyConnectedUser.AutoAwayMinsOverride = True
                                    MyConnectedUser.AutoAwayOverride = True
                                End If

                            Case "autologoff"
                                MyConnectedUser.AutoLogOff = BoolFromString(ThisMessage)
                                MyConnectedUser.AutoLogOffOverride = True

                            Case "autologoffmins"
                                If IntFromString(ThisMessage) > 0 Then
                                    MyConnectedUser.AutoLogOffMins = IntFromString(ThisMessage)
                                    MyConnectedUser.AutoLogOffMinsOverride = True
                                    MyConnectedUser.AutoLogOffOverride = True
                                End If

                            Case "rssfeed"
                                MyConnectedUser.RssFeedOverride = True
                                ' The override is set first, and "none", "off" or "disabled" are
                                ' stored as an empty feed.
                                Select Case ThisMessage.ToLower
                                    Case "none", "off", "disabled" : ThisMessage = ""
                                End Select
                                MyConnectedUser.RssFeed = ThisMessage

                            Case "hidefeedback"
                                MyConnectedUser.HideFeedback = BoolFromString(ThisMessage)

                            Case "focusonchats"
                                FocusOnChats = BoolFromString(ThisMessage)

                            Case "disablevisitorevents"
                                ' The global enable flag is the inverse of the setting.
                                ' VisitorEventsDisabled is only ever set True here, so a later
                                ' "false" turns events back on without clearing it.
                                blnVisitorEventsEnabled = Not BoolFromString(ThisMessage)
                                If Not blnVisitorEventsEnabled Then
                                    MyConnectedUser.VisitorEventsDisabled = True
                                End If

                            Case "chatonlycanned", "chatcannedonly"
                                MyConnectedUser.ChatOnlyCanned = BoolFromString(ThisMessage)

                            Case "suggestresponses"
                                MyConnectedUser.ShowSuggestions = BoolFromString(ThisMessage)
                        End Select
                    End If
                End If
            Next
            If UpdatedSettings Then PostMyUserUpdated()
        Catch ex As Exception
            SystemError("clsServer.UpdateClientSettings", "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles a comma-separated list of "UID date" entries and removes each chat from the site's
    ''' previous chats, closed chats and missed chats. It then adjusts that day's totals and marks
    ''' data for reload. Entries of one character or fewer, or with no space after the first
    ''' character, are skipped. PostChatUIDDeleted is raised for each well-formed entry, even when
    ''' no local copy existed.
    ''' </summary>
    Private Sub UpdateDeletedChats(ThisSite As clsSite, ChatUIDs As String)
        Try
            Dim lst As List(Of String) = ChatUIDs.Split(",").ToList
            For Each ThisMessage As String In lst
                If ThisMessage.Length > 1 Then
                    Dim pos As Integer = ThisMessage.IndexOf(" ")
                    If pos > 0 Then
                        ' IndexOf is zero-based, so pos is the number of characters before the
                        ' space. For "K9 D1", pos is 2, ChatUID is "K9" and the date text starts
                        ' at character 4, "D1".
                        Dim ChatUID As String = Mid(ThisMessage, 1, pos)
                        Dim DateMessageInitiated As Date = DateFromString(Mid(ThisMessage, pos + 2))

                        'Now, try to remove it from everything on the client
                        If ThisSite.PreviousChats.Item(ChatUID) IsNot Nothing Then ThisSite.PreviousChats.Remove(ChatUID)
                        If ClosedChats.Item(ChatUID) IsNot Nothing Then ClosedChats.Remove(ChatUID)
                        If MissedChats.MissedChatFromChatUID(ChatUID) IsNot Nothing Then MissedChats.Remove(ChatUID)

                        Dim ThisTotal As clsDayTotals = ThisSite.TotalsForDate(DateMessageInitiated)
                        If ThisTotal IsNot Nothing Then
                            ' One request is removed from that day's count, but never below zero.
                            ' LastUpdated is moved 30 minutes into the past.
                            ThisTotal.NoChatRequests -= 1
                            If ThisTotal.NoChatRequests < 0 Then ThisTotal.NoChatRequests = 0
                            ThisTotal.LastUpdated = Now.AddMinutes(-30)
                        End If
                        ThisSite.PreviousChatsTodaySetForReload()

                        ' Deleting a chat from an earlier day clears both month-summary flags, so
                        ' the summary counts as not requested and not received.
                        If DateMessageInitiated.Date <> ThisSite.SiteCurrentTime.Date Then
                            ThisSite.MonthSummaryRequested = False 'May make a difference if chats were deleted at the end of the month that was originally requested
                            ThisSite.MonthSummaryReceived = False
                        End If

                        PostChatUIDDeleted(ChatUID)
                    End If
                End If
            Next
        Catch ex As Exception
            SystemError("clsServer.UpdateDeletedChats", "")
        End Try
    End Sub
    ''' <summary>
    ''' Appends each restriction text to Sites.ServerResictions, creating the list on first use.
    ''' Duplicate texts are kept.
    ''' </summary>
    Private Sub UpdateSiteRestriction(Text As String)
        Try
            If Me.Sites.ServerResictions Is Nothing Then Me.Sites.ServerResictions = New List(Of String)
            Me.Sites.ServerResictions.Add(Text)
        Catch ex As Exception
            SystemError("clsServer.UpdateSiteRestriction", "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns whatever IPPort.Send reports. An exception counts as a failed send, so callers see
    ''' False rather than an error.
    ''' </summary>
    Private Function SendMessage(Message As String) As Boolean
        Try
            Return Me.IPPort.Send(Message)
        Catch ex As Exception
            SystemError("clsServer.SendMessage", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the status actually changes. The old value is kept in MyPrevStatus before the
    ''' new one is posted, and an identical status causes no notification. Failures are not passed
    ''' to SystemError.
    ''' </summary>
    Private Sub UpdateOperatorStatus(NewStatus As Integer)
        Try
            If MyConnectedUser.MyStatus <> NewStatus Then
                MyConnectedUser.MyPrevStatus = MyConnectedUser.MyStatus
                MyConnectedUser.MyStatus = NewStatus
                PostOperatorStatusChanged(NewStatus)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the gateway host for plain connections. It uses the licence's GatewayAddress, or
    ''' VelraRioServer when that is empty, and drops everything from the first ":" onward.
    ''' GatewayPort is then appended unless it is 80 or not positive. For example, "gw:8080" with
    ''' port 8081 gives "gw:8081", and with port 80 it gives "gw".
    ''' </summary>
    Public ReadOnly Property GatewayAddress As String
        Get
            Try
                Dim Port As String = ServerLicence.GatewayAddress
                If Port.Length = 0 Then Port = VelraRioServer
                Dim pos As Integer = Port.IndexOf(":")
                ' pos > 0 means a colon in the very first position is left in place. Mid keeps the
                ' first pos characters, which is the host.
                If pos > 0 Then Port = Mid(Port, 1, pos) 'Get rid of any port addres used to connect to the whosonserver[gateway].
                If ServerLicence.GatewayPort <> 80 And ServerLicence.GatewayPort > 0 Then Port = Port & ":" & ServerLicence.GatewayPort.ToString
                Return Port
            Catch ex As Exception
                SystemError("clsServer.GatewayAddress", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same rule as GatewayAddress, but using GatewayPortSSL, with 443 as the port that is left
    ''' off. This getter has no Try, so exceptions reach the caller.
    ''' </summary>
    Public ReadOnly Property GatewayAddressSSL As String
        Get
            Dim Port As String = ServerLicence.GatewayAddress
            If Port.Length = 0 Then Port = VelraRioServer
            Dim pos As Integer = Port.IndexOf(":")
            If pos > 0 Then Port = Mid(Port, 1, pos) 'Get rid of any port addres used to connect to the whosonserver[gateway].
            If ServerLicence.GatewayPortSSL <> 443 And ServerLicence.GatewayPortSSL > 0 Then Port = Port & ":" & ServerLicence.GatewayPortSSL.ToString
            Return Port
        End Get
    End Property

    Public ReadOnly Property GatewayUsingStandardPorts As Boolean
        Get
            ' True only when both ports are exactly the defaults, 80 and 443. A port of 0, which
            ' the address properties treat as "append nothing", makes this False.
            If ServerLicence.GatewayPort = 80 And ServerLicence.GatewayPortSSL = 443 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property GatewayUsingExternalAddress As Boolean
        Get
            Try
                ' String.Contains is an ordinal, case-sensitive match that Option Compare Text
                ' does not affect. An empty address counts as not external, even though
                ' GatewayAddress then falls back to VelraRioServer.
                If ServerLicence.GatewayAddress.Contains("127.0.0.1") Or ServerLicence.GatewayAddress.Contains("localhost") Or ServerLicence.GatewayAddress.Length = 0 Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                ' An exception, for example when GatewayAddress is Nothing, is treated as not
                ' external.
                Return False
            End Try
        End Get
    End Property

    'Admin/Super Commands
    Public Function SuperAdminRequestServerStatus() As Boolean
        ' Each super-admin function sends one fixed command only when CanSendSuperAdminCommands
        ' allows it. It returns False without sending otherwise, or when an exception is raised,
        ' and returns SendMessage's result in the other cases.
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            Return Me.SendMessage("@SERVERSTATUS")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestServerStatus", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestLog() As Boolean
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            ' The log is requested at most once. The flag is set only after a successful send, so
            ' a failed send can be retried, while every call after a success returns False without
            ' sending.
            If Me.blnFirstLogRequested = True Then Return False
            Dim blnResult As Boolean = Me.SendMessage("@GETLOG")
            If blnResult = True Then Me.blnFirstLogRequested = True
            Return blnResult
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestLog", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestGEOIPUpdate() As Boolean
        'Asks the server to load the GEOIP file
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            Return Me.SendMessage("@LOADGEOIP")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestGEOIPUpdate", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestGatewayServiceRestart() As Boolean
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            Return Me.SendMessage("@RESTARTGATEWAY")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestGatewayServiceRestart", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestBotServiceRestart() As Boolean
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            Return Me.SendMessage("@RESTARTBOT")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestBotServiceRestart", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestQueryServiceRestart() As Boolean
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            Return Me.SendMessage("@RESTARTQUERY")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestQueryServiceRestart", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestClearLog() As Boolean
        'Clears all messages from the log
        Try
            If Me.CanSendSuperAdminCommands = False Then Return False
            ' A True result only means the command was handed to IPPort. Nothing here waits for
            ' the server to confirm the log was cleared.
            Return Me.SendMessage("@CLEARLOG")
        Catch ex As Exception
            SystemError("clsServer.SuperAdminRequestClearLog", "")
            Return False
        End Try
    End Function

End Class
End Namespace
