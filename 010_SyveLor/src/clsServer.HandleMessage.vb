Option Compare Text

Namespace SyveLor
Partial Public Class clsServer

    Private Sub HandleMessage(ByVal CMD As String, ByVal Header As String, ByVal Text As String)
        Dim i As KeyValuePair(Of String, clsSite)
        Dim site As clsSite
        Dim blnIsChatter As Boolean
        Dim u As clsConnectedUser
        Dim uOld As clsConnectedUser
        Dim blnSecondValue As Boolean
        Dim ch As clsChattingVisitor
        Dim chMissed As clsChatMissed
        Dim ch2 As clsChattingVisitor
        Dim iSaveConnection As Integer
        Dim v As clsVisitor
        Dim chSite As clsSite
        Dim removeInfo As clsVisitorRemovedInfo
        Dim uF As clsConnectedUser
        Dim chChat As clsChattingVisitor
        Dim cmChat As clsEventChatRequest
        Dim ch2Chat As clsChattingVisitor
        Dim chOpMonitor As clsChattingVisitor
        Dim chOpEndedMonitoring As clsChattingVisitor
        Dim chOpMonitoredChat As clsChattingVisitor
        Dim chChatMessage As clsChattingVisitor
        Dim chChatWhisper As clsChattingVisitor
        Dim chTyping As clsChattingVisitor
        Dim chMessage As clsChattingVisitor
        Dim chMessageServer As clsChattingVisitor
        Dim chMessageTranslated As clsChattingVisitor
        Dim chMessageFIltered As clsChattingVisitor
        Dim chListen As clsChattingVisitor
        Dim chListenVisitor As clsChattingVisitor
        Dim chListenTransfer As clsChattingVisitor
        Dim chListenSurvey As clsChattingVisitor
        Dim chPreview As clsChattingVisitor
        Dim chChat2 As clsChattingVisitor
        Dim file As clsUserUploadedFile
        Dim fileUploaded As clsUserUploadedFile
        Dim chChatFromOperator As clsChattingVisitor
        Dim chLinkChatFromOperator As clsChattingVisitor
        Dim chOperatorChatPrevious As clsChattingVisitor
        Dim v2 As clsVisitor
        Dim visitList As clsVisitList
        Dim chVDetail As clsChattingVisitor
        Dim prev As clsPreviousChat
        Dim chGEO As clsChattingVisitor
        Dim newPreviousChats As clsSite
        Dim newPrev As clsPreviousChat
        Dim newVisitList As clsSite
        Dim newPrevSingle As clsPreviousChat
        Dim newMissedChat As clsChatMissed
        Dim chChatVisitPrevSingle As clsChattingVisitor
        Dim newPrevVisitor As clsPreviousChat
        Dim newSentiment As clsChattingVisitor
        Dim newClosedChatsSentiment As clsChattingVisitor
        Dim newPreviousChatSentiment As clsPreviousChat
        Dim chVisitorPrevious As clsChattingVisitor
        Dim newUser As clsUser
        Dim iCount As Integer

        Try
            Select Case CMD

                Case "@SITES"
                    'Sites received
                    Sites.ListReceived(Text)
                    ' The list holds only the sites. Their details are requested separately.
                    GetSiteDetails()

                Case "@SITESXML"
                    iCount = Sites.UpdateAllFromXML(Text)
                    ' When no sites were updated, nothing is notified and nothing is sent.
                    If iCount > 0 Then
                        For Each i In Sites.Dictionary
                            ' Entries that hold Nothing are skipped.
                            If i.Value IsNot Nothing Then
                                'Had sites details, now, if the welcome page is active, send the "new" info
                                If ChattingVisitors.SiteReceived(i.Value) Then PostChattingVisitorsUpdated()

                                'Missed chats waiting for site info
                                MissedChats.SiteReceived(i.Value)
                            End If
                        Next
                        ' Called once after the loop, not once for each site.
                        SendDirtySites()
                    End If

                Case "@SD", "@SDXML"
                    ' Service connections ignore site detail messages completely, including the
                    ' SendDirtySites call.
                    If Not blnIsServiceConnection Then
                        'Some info about a site
                        If CMD = "@SD" Then
                            site = Sites.Update(Text)
                        Else
                            site = Sites.UpdateFromXML(Text)
                        End If
                        If site IsNot Nothing Then
                            'Had sites details, now, if the welcome page is active, send the "new" info
                            If ChattingVisitors.SiteReceived(site) Then PostChattingVisitorsUpdated()

                            'Missed chats waiting for site info
                            MissedChats.SiteReceived(site)

                            'If in Site summary mode, get the day info
                            GetDaySummary(site)
                        End If

                        ' Sent even if the update returned no site, so sites flagged dirty earlier
                        ' still go out.
                        SendDirtySites()
                    End If

                Case "@DS"
                    'Daily summary totals updated
                    Sites.UpdateTotals(Text)
                    SendDirtySites()

                Case "@CT"
                    'Daily summary category totals updated
                    If Sites.UpdateCTTotals(Text) Then SendDirtySites()

                Case "@ST"
                    'Daily summary subcategory totals updated
                    If Sites.UpdateSTTotals(Text) Then SendDirtySites()

                Case "@RIGHTS"
                    ' The same flags string is given to both the licence rights and this
                    ' operator's rights.
                    ServerLicence.Rights.Flags = Text
                    MyConnectedUser.Rights.Flags = Text
                    PostMyUserUpdated()

                    ' These requests depend on the server version. Before 1.8, skills are asked
                    ' for here. From 1.8 they arrive with the user list. Canned responses and
                    ' reports need 1.9. Server status is requested only from 1.8.
                    If Not Capabilities.Version18 Then
                        'Get the skills list (in version 1.8, it comes with the user list)
                        SendMessage("@GETSKILLS")
                    Else
                        'Version 1.8 supports response templates (canned responses)
                        If Capabilities.Version19 Then
                            GetCannedResponses()

                            ' Bots never request reports, even if they hold the reports right.
                            If MyConnectedUser.Rights.CanViewReports And Not MyConnectedUser.IsBot Then
                                'Can view reports, so get the reports info
                                SendMessage("@GETREPORTS")
                            End If
                        End If

                        SuperAdminRequestServerStatus()
                    End If

                Case "@OPENINGMESSAGE"
                    ' The text is decoded once and the result is copied into DefaultGreeting.
                    MyConnectedUser.DefaultChatMessage = Text.DecodeTabsAndLf
                    DefaultGreeting = MyConnectedUser.DefaultChatMessage

                Case "@VISITORS", "@CHATTING"
                    'List of all the visitors
                    blnIsChatter = (CMD = "@CHATTING")
                    If ChattingVisitors.Update(Sites, Text, ClosedChats, blnIsChatter) Then
                        If ClosedChats IsNot Nothing Then ClosedChats.RemoveOld()

                        'If the welcome page is active, send the "new" info
                        PostChattingVisitorsUpdated()
                    End If

                    ' Runs once per client, because InitialListReceived stays True. Chat events
                    ' and listening are requested only after the first list has been stored, so
                    ' later events have entries to update.
                    If Not ChattingVisitors.InitialListReceived Then
                        'On startup, need to ask for details of other chats
                        ChattingVisitors.InitialListReceived = True
                        If Not blnNoEvents Then SendMessage("@STARTCHATEVENTS")

                        ' blnListenModeStarted makes sure @STARTLISTENING is sent at most once.
                        If blnListenMode And Not blnListenModeStarted Then
                            'Now the lists have been downloaded from server, tell server to listen fir events
                            blnListenModeStarted = True
                            SendMessage("@STARTLISTENING")
                        End If
                    End If

                Case "@CLIENTS"
                    If ConnectedUsers.Update(Text) Then
                        ConnectedUserDepartments.Update(ConnectedUsers)
                        PostConnectedUsersUpdated()
                    End If

                Case "@CLIENTEVENT"
                    ' A single client event also refreshes skill counts. The full @CLIENTS list
                    ' above only rebuilds departments.
                    u = ConnectedUsers.UpdateClient(Text)
                    If u IsNot Nothing Then
                        'List of connected users is updated, also need a way for a connected user object to raise events
                        ConnectedUserDepartments.Update(ConnectedUsers)
                        UserSkills.RefreshUserCounts(ConnectedUsers)
                        PostConnectedUserUpdated(u)
                    End If

                Case "@CLIENTREMOVE"
                    ' Departments and skill counts are rebuilt from what remains after the
                    ' removal. Nothing is posted when the client was not found.
                    uOld = ConnectedUsers.RemoveClient(Text)
                    If uOld IsNot Nothing Then
                        ConnectedUserDepartments.Update(ConnectedUsers)
                        UserSkills.RefreshUserCounts(ConnectedUsers)
                        PostConnectedUserRemoved(uOld.UserName)
                    End If

                Case "@CEV", "@CEV2"
                    'List of all the visitors
                    If CMD = "@CEV2" Then blnSecondValue = True
                    ch = ChattingVisitors.UpdateChatter(Sites, Text, blnSecondValue)
                    If ch IsNot Nothing Then
                        'If the welcome page is active, send the "new" visitor
                        If ch.Updated Then PostChattingVisitorUpdated(ch)
                    End If

                Case "@MISSEDCHATS"
                    'Details of missed chats
                    MissedChats.Update(Sites, Text, False)

                Case "@CMCE"
                    'A missed chat event
                    chMissed = MissedChats.Update(Sites, Text, True)
                    If chMissed IsNot Nothing Then PostMissedChatUpdated(chMissed)

                Case "@CMCR"
                    'A missed chat being removed
                    MissedChats.Remove(Text)
                    PostMissedChatRemoved(Text)

                Case "@CEND"
                    'Chat has ended
                    ch2 = ChattingVisitors.RemoveChat(Text)
                    If ch2 IsNot Nothing Then
                        ' The connection number is copied before RemoveMarkedForRemove and
                        ' RemoveOld run, so the posted value is the one from the chat just
                        ' removed.
                        iSaveConnection = ch2.Connection

                        'Remove any chats that are waiting to be removed
                        ChattingVisitors.RemoveMarkedForRemove(ClosedChats)

                        'Make sure they are removed after a while
                        If ClosedChats IsNot Nothing Then ClosedChats.RemoveOld()
                    End If
                    ' This is posted even when RemoveChat found nothing. In that case
                    ' iSaveConnection keeps its zero starting value, because it is declared inside
                    ' this Sub and only set in the If above.
                    PostChattingVisitorRemoved(iSaveConnection)

                    'one chat ended, so make sure new ones can be grabbed for this operator
                    ClosedChatResetBusy()

                Case "@CV"
                    'List of all visitors on the site
                    Sites.UpdateAllVisitors(Text, ChattingVisitors)
                    PostAllVisitorsUpdated()
                    SendDirtySites()
                    ' @STARTEVENTS is sent only after the full visitor list has been stored, so
                    ' visitor events have entries to update.
                    If blnVisitorEventsEnabled Then SendMessage("@STARTEVENTS")

                    ' Super admins and bots get the full @GETUSERS. From 1.8 other operators get
                    ' only @GETUSERSLIST. Before 1.8 other operators request nothing here.
                    If MyConnectedUser.Rights.SuperAdmin Or MyConnectedUser.IsBot Then
                        'Get details of other users, if not already done
                        SendMessage("@GETUSERS")
                    ElseIf Capabilities.Version18 Then
                        SendMessage("@GETUSERSLIST")
                    End If

                Case "@EV"
                    'A visitor has been updated
                    v = Sites.UpdateCurrentVisitor(Text, ChattingVisitors, False, False)
                    If v IsNot Nothing Then
                        PostVisitorUpdated(v)

                        'Made the page visit detail received
                        If v.VisitDetailUpdated Then
                            PostVisitorDetailUpdated(v)
                            v.VisitDetailUpdated = False
                        End If
                        If v.VisitDetailForChatUpdated Then
                            'Visitor is being chatted to, so updated the chat detail
                            ch2 = ChattingVisitors.ChattingVisitorFromVisitor(v)
                            PostChatVisitDetailUpdated(ch2)
                            v.VisitDetailForChatUpdated = False
                        End If
                    End If

                Case "@ER"
                    'A visitor has been removed
                    chSite = Sites.RemoveVisitor(Text, False)
                    If chSite IsNot Nothing Then
                        ' The listener receives both the removed visitor's key and the site it
                        ' belonged to.
                        removeInfo = New clsVisitorRemovedInfo
                        removeInfo.VisitorKey = Text
                        removeInfo.Site = chSite
                        PostVisitorRemoved(removeInfo)
                    End If

                Case "@EVB"
                    'A visitor batch has been updated
                    UpdateVisitorsBatch(Text)

                Case "@FV"
                    'A form visitor has been updated
                    v2 = Sites.UpdateFormVisitor(Text)
                    If v2 IsNot Nothing Then PostVisitorUpdated(v2)

                Case "@POPUP"
                    'A chat request is being posted
                    SendPostPopup(Text)

                Case "@CHAT"
                    'A request to chat has been made
                    StartNewChat(Text)

                Case "@PRECHATSURVEY"
                    'Pre chat survey response
                    chChat = ChattingVisitors.UpdateSurvey(Header, Text, False)
                    If chChat IsNot Nothing Then PostChatSurveyUpdated(chChat)

                Case "@POSTCHATSURVEY"
                    'Post chat survey response
                    chChat = ChattingVisitors.UpdateSurvey(Header, Text, True)
                    ' A post-chat survey can arrive after the chat has left ChattingVisitors, so
                    ' the closed chats are searched second.
                    If chChat Is Nothing Then
                        chChat = ClosedChats.UpdateSurvey(Header, Text, True)
                    End If
                    If chChat IsNot Nothing Then PostChatSurveyUpdated(chChat)

                Case "@CURRENTCHAT"
                    'Non chat text being updated
                    chChat = ChattingVisitors.UpdateCurrentChat(Header, Text)
                    If chChat IsNot Nothing Then PostChatUpdated(chChat)

                Case "@ACCEPTCHAT"
                    'Another operator has accepted the chat
                    ch2Chat = ChattingVisitors.AutoAcceptChat(Text)
                    If ch2Chat IsNot Nothing Then
                        'chat text needed when starting chat
                        With ch2Chat
                            .IsAutoAccepted = True
                            .HasTalkedToMe = True
                            .Chat.IsWaitingForResponse = True
                            .Chat.WaitingSince = System.DateTime.Now
                        End With
                        'Tell server to accept the chat
                        If StartChat(ch2Chat) Then
                            cmChat = New clsEventChatRequest
                            With cmChat
                                .Connection = ch2Chat.Connection
                                .VisitorName = ch2Chat.VisitorName
                                .Department = ch2Chat.Department
                                .IsAutoAccept = True
                            End With
                            ' The new-chat event and the request count depend on a known site.
                            ' With no site the chat is still started, but nothing is posted to the
                            ' screen and no total is counted.
                            If ch2Chat.Site Is Nothing = False Then
                                cmChat.FromSite = ch2Chat.Site
                                ' The site is only flagged dirty here. This branch does not call
                                ' SendDirtySites, so the new total goes out with a later call.
                                ch2Chat.Site.TotalsToday.NoChatRequests += 1
                                ch2Chat.Site.ISDirty = True

                                'Send it to the screen
                                PostNewChat(cmChat)
                            End If
                        End If
                    End If

                Case "@CHATACCEPTED"
                    'My chat accepted
                    chChat = ChattingVisitors.ChatAccepted(Text)
                    If chChat IsNot Nothing Then
                        chChat.HasTalkedToMe = True
                        chChat.Chat.IsChatWasAquired = False
                        chChat.Chat.IsTransferredOut = False

                        ' A MaxChats of zero or less turns auto-busy off. Example: with MaxChats =
                        ' 3, the third accepted chat gives 3 >= 3, so status switches to Busy.
                        ' Both sides of And are always evaluated.
                        If ChattingVisitors.CountMyActiveChats >= MyConnectedUser.MaxChats And MyConnectedUser.MaxChats > 0 Then
                            ' Only an Available operator is switched. Any other status is left
                            ' alone, and AutoBusyActive is set only when this code changed the
                            ' status.
                            If OperatorStatus = opStatus.OnLine Then
                                'Set the busy status, because max number of chats reached
                                OperatorStatus = opStatus.Busy
                                MyConnectedUser.AutoBusyActive = True

                                PostOperatorStatusChanged(OperatorStatus)
                            End If
                        End If

                        PostChatAccepted(chChat)

                        'Get the detail needed when the chat was initiated
                        RequestVisitDetailForChat(chChat)
                    End If

                Case "@CHATAQUIRED"
                    'Another operator Is requesting monitoring
                    chChat = ChattingVisitors.ChatAquired(Text)
                    If chChat IsNot Nothing Then PostChatUpdated(chChat)

                Case "@CHATWRAPUP"
                    'New in version 1.8 wrap up code
                    ChattingVisitors.UpdateChatWrapUp(Header, Text)

                Case "@MONITORING"
                    'My request to monitor a chat has been accepted
                    chOpMonitor = ChattingVisitors.UpdateMonitoring(Text)
                    If chOpMonitor IsNot Nothing Then
                        'Get the detail needed when the chat was initiated
                        RequestVisitDetailForChat(chOpMonitor)

                        PostMonitorAccepted(chOpMonitor)
                    End If

                Case "@MONITORSTOP"
                    'My monitor has ended
                    chOpEndedMonitoring = ChattingVisitors.OperatorEndedMonitoring(Text)
                    If chOpEndedMonitoring IsNot Nothing Then
                        'make sure it's not being used for any other purpose
                        If Not chOpEndedMonitoring.Chat.IsChatAquireRequested Then
                            PostChatUpdated(chOpEndedMonitoring)
                        End If
                    End If

                Case "@REQUESTMONITOR"
                    'Another user is requesting monitoring
                    PostMonitorRequest(Text)

                Case "@MONITOREDCHAT"
                    'This chat is being monitored, and if true, I an in control
                    chOpMonitoredChat = ChattingVisitors.UpdateMonitoredChat(Header, Text)
                    If chOpMonitoredChat IsNot Nothing Then PostChatUpdated(chOpMonitoredChat)

                Case "@MONITORV"
                    'something the visitor is typing when being monitored
                    chChatMessage = ChattingVisitors.ChatMonitorMessageReceived(Text, False)
                    If chChatMessage IsNot Nothing Then PostChatLineReceived(chChatMessage)

                Case "@MONITORC"
                    'Something the operator is typing when being monitored
                    chChatMessage = ChattingVisitors.ChatMonitorMessageReceived(Text, True)
                    If chChatMessage IsNot Nothing Then PostChatLineReceived(chChatMessage)

                Case "@WHISPER"
                    'A whisper from another monitor
                    chChatWhisper = ChattingVisitors.ChatWhisperReceived(Header, Text)
                    If chChatWhisper IsNot Nothing Then PostChatLineReceived(chChatWhisper)

                ' The command itself goes to TypingStatus, because the eight variants differ only
                ' in name.
                Case "@1", "@0", "@C1", "@C0", "@M0", "@M1", "@MC0", "@MC1"
                    'Is the other client typing?
                    chTyping = ChattingVisitors.TypingStatus(CMD, Text)
                    If chTyping IsNot Nothing Then PostTypingStatusChanged(chTyping)

                Case "@MESSAGE"
                    'You're talking to me
                    chMessage = ChattingVisitors.UpdateMessage(Header, Text, False)
                    If chMessage IsNot Nothing Then PostChatLineReceived(chMessage)

                Case "@MESSAGESERVER"
                    'The server Is automatically sending something (URL tracking)
                    chMessageServer = ChattingVisitors.UpdateMessage(Header, Text, True)
                    If chMessageServer IsNot Nothing Then PostChatLineReceived(chMessageServer)

                Case "@SENDTOTRANSLATED"
                    chMessageTranslated = ChattingVisitors.UpdateMessageTranslated(Header, Text)
                    If chMessageTranslated IsNot Nothing Then PostChatUpdated(chMessageTranslated)

                Case "@SENDTOFILTERED"
                    chMessageFIltered = ChattingVisitors.UpdateMessageFiltered(Header, Text)
                    If chMessageFIltered IsNot Nothing Then PostChatUpdated(chMessageFIltered)

                Case "@LISTENC"
                    'Someone else is typing
                    chListen = ChattingVisitors.UpdateListeningMessage(Text, True)
                    If chListen IsNot Nothing Then PostChattingVisitorListeningUpdated(chListen)

                Case "@LISTENV"
                    'Visitor is typing
                    chListenVisitor = ChattingVisitors.UpdateListeningMessage(Text, False)
                    If chListenVisitor IsNot Nothing Then PostChattingVisitorListeningUpdated(chListenVisitor)

                Case "@LISTENTRANSFER"
                    chListenTransfer = ChattingVisitors.UpdateListeningTransfer(Text)
                    If chListenTransfer IsNot Nothing Then PostChattingVisitorListeningUpdated(chListenTransfer)

                Case "@LISTENSURVEY"
                    chListenSurvey = ChattingVisitors.UpdateListeningSurvey(Text)
                    If chListenSurvey IsNot Nothing Then PostChattingVisitorListeningUpdated(chListenSurvey)

                Case "@PREVIEW"
                    'updated page visited
                    chPreview = ChattingVisitors.UpdatePreview(Header, Text)
                    If chPreview IsNot Nothing Then PostChatPreviewUpdated(chPreview)

                Case "@READ"
                    'Return receipt
                    RaiseEvent ReadRecieved(Me, Text)

                Case "@UPLOADED"
                    'Just send from website, when an agent uploads a file
                    chSite = Sites.UploadComplete(Text)
                    If chSite IsNot Nothing Then
                        For Each ch In ChattingVisitors.Dictionary.Values
                            ' With Option Compare Text this = is case-insensitive. Every chat
                            ' whose last uploaded file matches the site's gets its own line and
                            ' its own post, so one upload can notify several chats.
                            If ch.LastUploadedFile = chSite.LastUploadedFile Then
                                ch.Chat.AddLine($"{TextStrings.UploadedFile} {ch.LastUploadedFile}", True)
                                PostChatUploadComplete(ch)
                            End If
                        Next
                    End If

                Case "@FILEUPLOAD"
                    'Visitor is uploading a file
                    chChat2 = ChattingVisitors.UpdateFileUpload(Header, Text)
                    If chChat2 IsNot Nothing Then
                        ' Document info is fetched only on 1.8 or later servers. The chat line is
                        ' posted only to an operator who is monitoring the chat or talking in it.
                        If Capabilities.Version18 Then
                            file = DocumentGetInfoAfterVisitorUpload(Text)
                            If file IsNot Nothing Then PostDocumentUploaded(file)
                        End If

                        If chChat2.MonitoredByMe Or chChat2.TalkingToMe Then
                            PostChatLineReceived(chChat2)
                        End If
                    End If

                Case "@FILEUPLOADED"
                    'Just send from website, when an agent uploads a file
                    fileUploaded = DocumentGetInfoAfterVisitorUpload(Text)
                    If fileUploaded IsNot Nothing Then PostDocumentUploaded(fileUploaded)

                Case "@FROMCLIENT"
                    'A connected user is sending something, and I am monitoring the chat
                    iCount = IntFromString(Header)
                    chChatFromOperator = ChattingVisitors.UpdateMessageFromOperatorChat(ConnectedUsers, iCount, Text)
                    If chChatFromOperator IsNot Nothing Then PostChatLineReceived(chChatFromOperator)

                Case "@LINKFROMCLIENT"
                    'A connected user is sending a link, and i am monitoring the chat
                    iCount = IntFromString(Header)
                    chLinkChatFromOperator = ChattingVisitors.UpdateLinkFromOperatorChat(ConnectedUsers, iCount, Text)
                    If chLinkChatFromOperator IsNot Nothing Then PostChatLineReceived(chLinkChatFromOperator)

                Case "@CLIENTCHAT"
                    'Chat lines for previous operator/operator chats are being sent to me
                    chOperatorChatPrevious = ChattingVisitors.UpdateChatLinesForOperatorChat(ConnectedUsers, Header, Text)
                    If chOperatorChatPrevious IsNot Nothing Then PostOperatorPreviousChatLinesReceived(chOperatorChatPrevious)

                Case "@TRANSFER"
                    'Transfer request from another operator
                    PostTransferRequest(Text)

                ' These commands are listed so they are consumed here and do nothing.
                Case "@TRANSFERREQUEST", "@TRANSFERACCEPTED"
                    '2 is sent when an operator is requesting transfer - handled at server
                    '3 is sent when the other operator is accepting transfer - handled at server.

                Case "@TRANSFERCONFIRMED"
                    'Transfer confirmed from my profile
                    chOperatorChatPrevious = ChattingVisitors.ActiveChatFromConnection(IntFromString(Text))
                    If chOperatorChatPrevious IsNot Nothing Then StartChat(chOperatorChatPrevious)

                ' Consumed on purpose with no action.
                Case "@TRANSFERDECLINED"

                Case "@VISITDETAIL"
                    'Main visit detail update
                    v = Sites.UpdateVisitDetail(Header, Text)
                    If v IsNot Nothing Then PostVisitDetailReceived(v)

                Case "@VISITDETAILPREV"
                    'Visit detail in main list has been updated
                    visitList = Sites.UpdateVisitDetailForVisitList(Header, Text)
                    If visitList IsNot Nothing Then PostVisitListDetailReceived(visitList)

                Case "@VISITDETAILCHAT"
                    'Page visited during chat has been updated
                    chVDetail = Sites.UpdateVisitDetailForChat(ChattingVisitors, Header, Text)
                    If chVDetail IsNot Nothing Then PostChatVisitDetailUpdated(chVDetail)
                    prev = Sites.UpdatePreviousChatVisitDetail(Header, Text)
                    If prev IsNot Nothing Then PostChatPreviousReceived(prev)

                Case "@GEOIP"
                    'for current and chatting visitors, maybe also visitor list
                    chGEO = ChattingVisitors.UpdateGEOIP(Text)
                    If chGEO IsNot Nothing Then PostChattingVisitorUpdated(chGEO)

                Case "@QUERY"
                    'new monthly query has been parsed
                    If Sites.UpdateMonthlySummary(Text) Then SendDirtySites()

                Case "@MONTHSUMMARY"
                    'new monthly query has been parsed
                    If Sites.UpdateMonthlySummaryNew(Text) Then SendDirtySites()

                Case "@CHATS"
                    'New previous chats are being sent
                    newPreviousChats = Sites.UpdatePreviousChats(Header, Text)
                    If newPreviousChats IsNot Nothing Then
                        ' The search-running flag is cleared before the post, so listeners see the
                        ' search as finished.
                        newPreviousChats.ChatSearchRunningPrevious = False
                        PostChatPreviousListReceived(newPreviousChats)
                    End If

                Case "@NEWPREVCHAT"
                    'New previous chat is being sent
                    newPrevSingle = Sites.UpdateSinglePreviousChat(Header, Text)
                    If newPrevSingle IsNot Nothing Then PostChatPreviousListSingleReceived(newPrevSingle)

                Case "@CHATSEARCH"
                    'New previous chats are being sent after a search (since ver 1.8)
                    UpdateChatSearchResults(Header, Text)

                Case "@VISITLIST"
                    'Page visit list for a visitor, usually after clicking on connected chat graph circle
                    newVisitList = Sites.UpdateVisitList(Header, Text)
                    If newVisitList IsNot Nothing Then PostVisitListReceived(newVisitList)

                Case "@PREVCHAT"
                    'Previous chat and chat lines to a previous chat viewer or for a chat currently being monitored (replay)
                    newPrev = Sites.UpdatePreviousChat(Header, Text)
                    newMissedChat = MissedChats.UpdateMissedChatPrevious(Header, Text)
                    ' Both lookups always run. The missed-chat replay is posted only when no
                    ' previous chat matched, so the same replay is not posted twice.
                    If newMissedChat IsNot Nothing And newPrev Is Nothing Then
                        'Replay of a missed chat
                        PostChatPreviousReceived(newMissedChat.PreviousChat)
                    End If
                    If newPrev IsNot Nothing Then PostChatPreviousReceived(newPrev)

                    ' One @PREVCHAT can post up to three updates: the site's previous chat or
                    ' missed chat, the listen copy, and the visitor's previous chat.
                    If OperatorListenMode Then
                        'update any listen versions of this previous chat
                        chChatVisitPrevSingle = ChattingVisitors.UpdatePreviousChatForListen(Header, Text)
                        If chChatVisitPrevSingle IsNot Nothing Then PostChattingVisitorListeningUpdated(chChatVisitPrevSingle)
                    End If

                    'Visitor previous chats
                    newPrevVisitor = ChattingVisitors.UpdatePreviousChatForVisitor(Header, Text)
                    If newPrevVisitor IsNot Nothing Then PostChatPreviousReceived(newPrevVisitor)

                Case "@CHATSCORED"
                    'When a sentiment is automatically scored, sent from the server
                    newSentiment = ChattingVisitors.UpdateServerScoredSentiment(Text)
                    newPreviousChatSentiment = Sites.UpdatePreviousChatSentiment(Text)
                    If newPreviousChatSentiment IsNot Nothing Then
                        ' The site's today list is marked for reload before the whole site is
                        ' posted, so listeners rebuild that list rather than patch one entry.
                        newPreviousChatSentiment.Site.PreviousChatsTodaySetForReload()
                        PostChatPreviousListReceived(newPreviousChatSentiment.Site)
                    End If
                    newClosedChatsSentiment = ClosedChats.UpdateServerScoredSentiment(Text)
                    ' Only one update is posted. The active chat is preferred over the closed one
                    ' when both matched.
                    If newSentiment IsNot Nothing Or newClosedChatsSentiment IsNot Nothing Then
                        'quickest way to update old and new sentiment info
                        If newSentiment IsNot Nothing Then
                            PostChatUpdated(newSentiment)
                        Else
                            PostChatUpdated(newClosedChatsSentiment)
                        End If
                    End If

                Case "@CHATCALLBACKEVENT"
                    'Callback event has taken place, the saved callback needs to be updated
                    CallBackEvent(Text)

                Case "@BOTFEEDBACK"
                    'Bot sending feedback about last message
                    HandleBotFeedback(Text)

                Case "@PREVCHATS", "@PREVCHATSFORCHANNEL"
                    'List of previous chats for visitor
                    chVisitorPrevious = ChattingVisitors.UpdatePreviousChatsForVisitor(Header, Text, CMD.Equals("@PREVCHATSFORCHANNEL"))
                    If chVisitorPrevious IsNot Nothing Then PostChattingVisitorUpdated(chVisitorPrevious)

                Case "@USERS"
                    'Details of operators
                    If Users.Update(Text, ConnectedUsers, False) Then
                        ConnectedUserDepartments.UpdateForUsers(Users)

                        If Not blnIsServiceManagerConnection And blnGetUserPhotos Then
                            ' On 1.9 photos are requested at once. Older servers get them through
                            ' the timer. Service-manager connections and clients with photos
                            ' turned off skip this.
                            If Capabilities.Version19 Then
                                GetUserImages()
                            Else
                                GetUserImagesTimer.Start()
                            End If
                        End If

                        PostUsersUpdated()
                    End If

                    ' Work periods and groups are requested after every @USERS, even when the
                    ' update reported no change.
                    If MyConnectedUser.Rights.CanSaveSettings Or MyConnectedUser.IsBot Then
                        'Get the work periods (not in prior versions)
                        SendMessage("@GETWORKPERIODS")
                        SendMessage("@GETUSERGROUPS")
                    End If

                Case "@USERPHOTO"
                    'profile photo
                    newUser = Users.UserForUsername(Header)
                    If newUser IsNot Nothing Then
                        'Save locally and show the image
                        newUser.PhotoBase64 = Text
                        ' PostUserUpdated is called only when PhotoWrite returns True.
                        If newUser.PhotoWrite() Then
                            PostUserUpdated(newUser)
                        End If
                    End If

                Case "@USERSLIST"
                    'Details of operators (since version 1.8)
                    If Users.Update(Text, ConnectedUsers, True) Then
                        ConnectedUserDepartments.UpdateForUsers(Users)
                        If Not blnIsServiceManagerConnection And blnGetUserPhotos Then
                            If Capabilities.Version19 Then
                                GetUserImages()
                            Else
                                GetUserImagesTimer.Start()
                            End If
                        End If
                        PostUsersUpdated()
                    End If

                Case "@USER"
                    'details of one operator
                    newUser = Users.UpdateSingleUser(Text, ConnectedUsers)
                    If newUser IsNot Nothing Then
                        'Assign departments
                        ConnectedUserDepartments.UpdateForSingleUser(newUser)

                        'Office/online status may have changed for a chat
                        uF = ConnectedUsers.ConnectedUserFromUserName(newUser.UserName)
                        ' Only a user who is connected has chats updated and an event posted. An
                        ' update for an offline user is stored without any event.
                        If uF IsNot Nothing Then
                            'Make sure it has the current user definition
                            ChattingVisitors.UpdateChatWithOperator(uF)
                            PostUserUpdated(newUser)
                        End If
                    End If

                Case "@USERGROUPS"
                    'Details of operator groups
                    If UserGroups.Update(Text) Then
                        Users.AssignGroups()
                        PostUsersUpdated()
                    End If

                Case "@SKILLS"
                    'Details of skills
                    UserSkills.Update(Text)
                    ' Skills are applied to users only after the user list has arrived.
                    If Users.Received Then Users.UpdateSkills()

                Case "@CANNEDRESPONSES"
                    CannedResponses.UncompressedData = Text
                    PostChatCannedResponsesReceived()

                Case "@CANNEDRESPONSEUPDATED"
                    CannedResponses.UpdateSingleFromXML = Text
                    PostChatCannedResponsesReceived()

                Case "@CANNEDRESPONSEDELETED"
                    ' The ID goes through IntFromString and back to a string, so the delete key is
                    ' always in numeric form.
                    If CannedResponses.DeleteForID(CStr(IntFromString(Text))) Then PostChatCannedResponsesReceived()

                Case "@UPLOADEDFILES"
                    'File list for uploaded files
                    UserUploadedFiles.UpdateFromServer(Text)

                    ' Nothing is posted in place of a file to signal that the whole list changed,
                    ' not a single file.
                    PostDocumentUploaded(Nothing)

                Case "@DELETEDFILES"
                    'Files deleted
                    UserUploadedFiles.Delete(Text)
                    PostDocumentUploaded(Nothing)

                Case "@WORKPERIODS"
                    'Work periods
                    WorkPeriods.Update(Text)
                    Users.AssignWorkPeriods()
                    PostUsersUpdated()

                Case "@STATUS"
                    'Operator status updated
                    UpdateOperatorStatus(IntFromString(Text))

                Case "@SERVERSTATUS"
                    'Server status received
                    ServerStatus.XML = Text
                    PostServerStatusReceived()

                Case "@NAMEDUSER"
                    'New named user is being sent (Sent by the server, but SuperAdmin is not logged in
                    'This message is sent by the server at startup or if changed from the server (while in listening or monitoring mode)
                    UpdateNamedUser(Text)

                Case "@CLIENTSETTINGS"
                    'SuperAdmin concurrent settings
                    UpdateClientSettings(Text)

                Case "@SITERESTRICTION"
                    'Site restriction are set in SuperAdmin
                    UpdateSiteRestriction(Text)

                Case "@SERVERSETTINGS"
                    'Server settings (only changed if superadmin, but also sent when logging in)
                    UpdateServerSentSettings(Text)

                Case "@TICKETSCOUNT"
                    'Number of tickets shown in the currently selected tickets view
                    Sites.TicketsCurrentViewTotal = IntFromString(Text)

                Case "@TICKETSCOUNTS"
                    'Number of tickets per view has been updated
                    Sites.UpdateTicketCounts(Text)
                    SendDirtySites()

                Case "@TICKETS"
                    'Details of trouble tickets (up to 50 at a time)
                    Sites.UpdateTickets(Text)

                Case "@TICKETRESPONSES"
                    'Trouble ticket responses (for one ticket for a specific site)
                    Sites.UpdateTicketResponses(IntFromString(Header), Text)

                ' All these ticket commands are consumed here with no local update.
                Case "@TICKETEVENT", "@TICKETDELETED", "@TICKETCLOSED", "@TICKET", "@TICKETOPENED", "@TICKETALEADYOPEN", "@VISITORTICKETS", "@TICKETURL", "@TICKETMIME"
                    'Newly added Trouble tickets, so just get a new list

                Case "@FIRSTLOG"
                    'Server is starting, and is sending the initial server log
                    PostServerLogReceived(Text, True)

                Case "@LOG"
                    'Another log event on the server
                    PostServerLogReceived(Text, False)

                Case "@GETGLOBAL"
                    'Server Global settings received
                    PostServerSettingsReceived(Text)
                    SuperAdminRequestServerStatus()

                Case "@RELOAD"
                    'Reload settings for each site
                    For Each newSite As KeyValuePair(Of String, clsSite) In Sites.Dictionary
                        ' Clearing DetailReceived on every site makes GetSiteDetails request all
                        ' of them again.
                        newSite.Value.DetailReceived = False
                    Next
                    GetSiteDetails()

                Case "@SITETRANSCRIPTTEMPLATE"
                    Dim sTrascriptSite As clsSite
                    ' Header carries the site key. Unknown sites are ignored.
                    sTrascriptSite = Sites.Item(Header)
                    If sTrascriptSite IsNot Nothing Then sTrascriptSite.ChatTranscriptTemplate = Text

                Case "@TRANSCRIPTTEMPLATE"
                    SetChatHTMLTemplate(Text)

                Case "@REPORTS"
                    'New reports received
                    UserReports.UpdateFromServer(Text)

                Case "@REPORTRESULTS"
                    'Reports results are being updated (single result)
                    Dim reportResults As clsUserReportResultSet = UserReports.UpdateResults(Header, Text)
                    If reportResults IsNot Nothing Then
                        ' A result is posted only if its site is still in Sites.
                        If Sites.Item(reportResults.SiteKey) IsNot Nothing Then
                            PostReportReceived(reportResults)
                        End If
                    End If

                Case "@DELETEDCHATS"
                    'Chats deleted in the server on startup
                    Dim changedSite As clsSite = Sites.Item(Header)
                    If changedSite IsNot Nothing Then
                        ' text here is the Text parameter, because Visual Basic identifiers are
                        ' case-insensitive.
                        UpdateDeletedChats(changedSite, text)
                        PostSiteUpdated(changedSite)
                    End If

                Case "@SITE"
                    'Need to reload the site, or just invalidate the current configuration
                    Dim newSite As clsSite = Sites.Item(Text)
                    ' A known site is only invalidated. An unknown key adds a new site holding
                    ' just the key, so GetSiteDetails fetches its details.
                    If newSite IsNot Nothing Then
                        newSite.DetailReceived = False
                    Else
                        newSite = New clsSite
                        newSite.SiteKey = Text
                        Sites.Add(newSite)
                    End If
                    GetSiteDetails()

                Case "@SITEDELETED"
                    'A site has been deleted in the server - remove it here
                    Dim removeSite As clsSite = Sites.Item(Text)
                    If removeSite IsNot Nothing Then
                        ' The site is removed by the SiteKey of the site that was found.
                        Sites.Remove(removeSite.SiteKey)
                        PostAllSitesUpdated()
                    End If

                Case "@PASSWORDCHANGED"
                    'Password change is complete, update memory
                    VelraRioServerPassword = Text
                    If MyConnectedUser IsNot Nothing Then MyConnectedUser.RequirePasswordChange = False
                    ' The stored password and IPPort's password are kept the same. IPPort is
                    ' checked for Nothing first.
                    If IPPort IsNot Nothing Then IPPort.UserPassword = Text

                Case "@PUBLICIP"
                    'Publick IP Address has been entered (prior to 2.0), sent from the server
                    ServerStatus.PublicIP = Text
                    PostServerStatusReceived()

                Case "@NEWSFEED"
                    'news feed updated
                    If NewsFeed IsNot Nothing Then
                        If NewsFeed.UpdateFromServer(Text) Then
                            PostNewsUpdated()
                        End If
                    End If

                Case "@OPENIDON"
                    'OpenId as been switched on
                    PostOpenIdState(IPPort.OpenIdState, "")

                Case "@OPENIDOFF"
                    'OpenId as been switched off
                    PostOpenIdState(IPPort.OpenIdState, "")

                Case "@OPENIDAUTH"
                    'Auth token from OpenId popup page
                    PostOpenIdState(IPPort.OpenIdState, Text)

            End Select

        Catch ex As Exception
            ' An empty second argument is passed, so only the location name identifies the failing
            ' message.
            Call SystemError("clsServer.HandleMessage", "")
        End Try

    End Sub

End Class
End Namespace
