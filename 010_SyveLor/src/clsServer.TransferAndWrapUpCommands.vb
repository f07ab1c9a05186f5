' Sends the operator's end-of-chat, transfer, missed-chat and related commands to the server, each
' as an "@COMMAND:" string with colon-separated fields passed to SendMessage. Every transfer
' method adds a transfer line to the chat history, sets IsTransferredOut and then calls LeaveChat.
' LeaveChat sends tags and any CRM post before "@LEAVE", and may switch an auto-busy operator back
' online. Tag and wrap-up changes are copied onto the matching ClosedChats entry so both copies
' agree. Option Compare Text makes string = and <> comparisons here case-insensitive, for example
' user names, languages and the "Error:" prefix.
Option Compare Text

Namespace SyveLor
Partial Public Class clsServer

	''' <summary>
	''' Sends tags only when their tab-joined form differs from Chat.TagsSent, so repeated calls
	''' with tags {"a","b"} send "a&lt;tab&gt;b" once. It returns True even when nothing was sent,
	''' and False for other-operator or monitored chats.
	''' </summary>
	Public Function SendChatTags(ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			If ThisChattingVisitor.IsOtherOperator Or ThisChattingVisitor.Chat.IsMonitoredByMe Then Return False
			If ThisChattingVisitor.Chat.Tags.Count > 0 Then
				Dim Tags = String.Join(vbTab, ThisChattingVisitor.Chat.Tags)
				' Ordinal comparison counts a case change such as "vip" to "VIP" as new tags,
				' which the Option Compare Text = operator would not.
				If Not String.Equals(Tags, ThisChattingVisitor.Chat.TagsSent, StringComparison.Ordinal) Then
					ThisChattingVisitor.Chat.TagsSent = Tags
					SendMessage("@CHATADDTAGS:" & ThisChattingVisitor.Site.SiteKey & ":" & ThisChattingVisitor.ChatUID & vbLf & Tags)
				End If
			ElseIf ThisChattingVisitor.Chat.TagsSent.Length > 0 Then
				' When every tag has been removed, the header is sent with an empty body once, and
				' TagsSent is reset so later calls do not send it again.
				ThisChattingVisitor.Chat.TagsSent = ""
				SendMessage("@CHATADDTAGS:" & ThisChattingVisitor.Site.SiteKey & ":" & ThisChattingVisitor.ChatUID & vbLf)
			End If
			' The closed-chat copy is refreshed even when no message went out, so it always holds
			' the live tag list.
			Dim ClosedChat = ClosedChats.ChattingVisitorFromChatUID(ThisChattingVisitor.ChatUID)
			If ClosedChat IsNot Nothing Then
				ClosedChat.Chat.Tags.Clear()
				For Each Tag In ThisChattingVisitor.Chat.Tags
					ClosedChat.Chat.Tags.Add(Tag)
				Next
			End If
			Return True
		Catch
			SystemError("clsServer.SendChatTags", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Pushes tags first. The wrap-up is sent only once, when Done is set and Sent is not, and only
	''' True reports that it was sent. Sent is then set here and on the closed-chat copy, so a
	''' repeat call returns False.
	''' </summary>
	Public Function SendChatWrapUp(ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			SendChatTags(ThisChattingVisitor)
			If Not ThisChattingVisitor.Chat.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.WrapUp.Done And Not ThisChattingVisitor.Chat.WrapUp.Sent Then
				' Tabs become spaces, so "Sale<tab>closed" is sent as "Sale closed".
				SendMessage("@CHATWRAPUPCOMPLETE:" & ThisChattingVisitor.Site.SiteKey & ":" & ThisChattingVisitor.ChatUID & ":" & ThisChattingVisitor.Chat.WrapUp.Value.Replace(vbTab, " "))
				ThisChattingVisitor.Chat.WrapUp.Sent = True
				Dim ClosedChat = ClosedChats.ChattingVisitorFromChatUID(ThisChattingVisitor.ChatUID)
				If ClosedChat IsNot Nothing Then
					ClosedChat.Chat.WrapUp.Done = True
					ClosedChat.Chat.WrapUp.Sent = True
					ClosedChat.Chat.WrapUp.Value = ThisChattingVisitor.Chat.WrapUp.Value
				End If
				Return True
			End If
			Return False
		Catch
			SystemError("clsServer.SendChatWrapUp", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Leaves each chat that this operator is in or is monitoring, or ends it when Close is set,
	''' then cancels any missed-chat response this user started. It returns True unless an exception
	''' occurs, whether or not anything was sent.
	''' </summary>
	Public Function LeaveAllChats(Optional ByVal Close As Boolean = False) As Boolean
		Try
			IPPort.IsShuttingDown = True
			Dim Sent = False
			If ChattingVisitors IsNot Nothing Then
				For Each Key In ChattingVisitors.Dictionary
					If Not Key.Value.IsOtherOperator Then
						If Key.Value.TalkingToMe Or Key.Value.Chat.IsMonitoredByMe Then
							If Close Then
								' Marking the chat as closing makes it end rather than be left,
								' the same route LeaveChat takes for closing chats.
								Key.Value.Chat.IsClosing = True
								If EndChat(Key.Value) Then Sent = True
							Else
								If LeaveChat(Key.Value) Then Sent = True
							End If
						End If
					End If
				Next
			End If
			If MissedChats IsNot Nothing Then
				For Each Key In MissedChats.Dictionary
					' ResponseStartedBy is compared with the user name case-insensitively under
					' Option Compare Text.
					If Key.Value.ResponseStarted And Key.Value.ResponseStartedBy = MyConnectedUser.UserName Then
						If MissedChatResponseCancelled(Key.Value) Then Sent = True
					End If
				Next
			End If
			If Sent Then
				' When any message was sent, events are pumped for about one second so queued
				' sends can go out. The test runs after the body, so DoEvents is called at least
				' once.
				Dim Counter As Date = Now().AddSeconds(1)
				Do
					IPPort.DoEvents()
				Loop While Now <= Counter
			End If
			Return True
		Catch
			SystemError("clsServer.LeaveAllChats", "")
			Return False
		End Try
	End Function

	Public Function LeaveChat(ByRef ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If ThisChattingVisitor.Chat Is Nothing Then Return False
			' An own chat already marked closing is ended instead of left.
			If ThisChattingVisitor.Chat.IsClosing And Not ThisChattingVisitor.IsOtherOperator Then Return EndChat(ThisChattingVisitor)
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
				ThisChattingVisitor.TalkingToConnection = 0
				ThisChattingVisitor.Chat.IsOperatorTyping = False
				ThisChattingVisitor.Chat.IsVisitorTyping = False
				ThisChattingVisitor.Chat.IsWaitingForResponse = False
				ThisChattingVisitor.Chat.DateFinished = ThisChattingVisitor.CurrentTime
				ThisChattingVisitor.SecondsSinceLast = 0
			End If
			' No message is sent when the visitor has already finished the chat.
			If Not ThisChattingVisitor.Chat.IsOtherOperator And Not ThisChattingVisitor.Chat.IsFinishedByVisitor Then
				If Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
					' Tags and the CRM post go out before "@LEAVE" so they are sent while the chat
					' is still open.
					SendChatTags(ThisChattingVisitor)
					SendCRMPost(ThisChattingVisitor)
					SendMessage("@LEAVE:" & ThisChattingVisitor.Connection.ToString)
				Else
					SendMessage("@STOPMONITOR:" & ThisChattingVisitor.Connection.ToString)
				End If
			End If
			If ThisChattingVisitor.Chat.IsOtherOperator Then
				Dim OtherUser = ConnectedUsers.ConnectedUserFromConnection(ThisChattingVisitor.Connection)
				If OtherUser IsNot Nothing Then
					' Flags are cleared only when the user on that connection matches the chat's
					' name, compared without regard to case.
					If OtherUser.FullName = ThisChattingVisitor.VisitorName Then
						OtherUser.IsChattingToMe = False
						OtherUser.IsWaitingForResponseFromMe = False
					End If
				End If
				' Only operator chats leave ChattingVisitors here; visitor chats stay in the
				' collection.
				ChattingVisitors.Remove(ThisChattingVisitor.ChatUID)
			Else
				If Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
					' Leaving an own chat lowers the active count, which may let the operator drop
					' back from auto-busy.
					ClosedChatResetBusy()
				End If
			End If
			' Cleared last because every branch above depends on the monitoring flag.
			ThisChattingVisitor.Chat.IsMonitoredByMe = False
			Return True
		Catch
			SystemError("clsServer.LeaveChat", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Requires the Version19 capability, a site, and CRM enabled on that site. It acts only when
	''' the client button is shown and was clicked. With auto-posting on and SaveToCRM off it sends
	''' ":disable". Otherwise a plain post goes out only if SaveToCRM is set, so with auto-posting
	''' off and SaveToCRM off nothing is sent.
	''' </summary>
	Private Sub SendCRMPost(ThisChattingVisitor As clsChattingVisitor)
		Try
			If Not Capabilities.Version19 Then Exit Sub
			If ThisChattingVisitor.Site Is Nothing Then Exit Sub
			If Not ThisChattingVisitor.Site.CRMSettings.Enabled Then Exit Sub
			If Not ThisChattingVisitor.Chat.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
				If ThisChattingVisitor.Site.CRMSettings.ChatShowClientButton And ThisChattingVisitor.Chat.SaveToCRMButtonClicked Then
					If ThisChattingVisitor.Site.CRMSettings.ChatAutoPosting And Not ThisChattingVisitor.Chat.SaveToCRM Then
						SendMessage("@CRMPOST:" & ThisChattingVisitor.Site.SiteKey & ":" & ThisChattingVisitor.ChatUID & ":disable")
					Else
						If ThisChattingVisitor.Chat.SaveToCRM Then
							SendMessage("@CRMPOST:" & ThisChattingVisitor.Site.SiteKey & ":" & ThisChattingVisitor.ChatUID)
						End If
					End If
				End If
			End If
		Catch
			SystemError("clsServer.SendCRMPost", "")
		End Try
	End Sub

	''' <summary>
	''' Undoes only a busy status that was set automatically. With MaxChats 3 and 2 active chats the
	''' operator goes back online and the change is posted; with 3 active the operator stays busy.
	''' </summary>
	Private Sub ClosedChatResetBusy()
		Try
			If MyConnectedUser.AutoBusyActive Then
				If ChattingVisitors.CountMyActiveChats < MyConnectedUser.MaxChats Then
					If OperatorStatus = opStatus.Busy Then
						OperatorStatus = opStatus.OnLine
						MyConnectedUser.AutoBusyActive = False
						PostOperatorStatusChanged(OperatorStatus)
					End If
				End If
			End If
		Catch
			SystemError("clsServer.ClosedChatResetBusy", "")
		End Try
	End Sub

	''' <summary>
	''' Needs a chat this operator is in and a target user. An empty message is replaced by
	''' OperatorTransferMessage and then run through ChatTextReplacements. For an own chat it sends
	''' both connections and the message, records "transferred to" with the target's name, and
	''' leaves the chat. A monitored or operator chat gets only an "unable" line and False.
	''' </summary>
	Public Function TransferChat(ByRef ThisChattingVisitor As clsChattingVisitor, ByRef ToUser As clsConnectedUser, Optional ByVal TransferMessage As String = "") As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			If ToUser Is Nothing Then Return False
			If TransferMessage.Length = 0 Then TransferMessage = OperatorTransferMessage
			Dim TransferLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
			TransferLine.IsTransferLine = True
			TransferMessage = ThisChattingVisitor.ChatTextReplacements(TransferMessage)
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe And Not ThisChattingVisitor.IsOtherOperator Then
				SendMessage("@TRANSFER:" & ThisChattingVisitor.Connection.ToString & ":" & ToUser.Connection.ToString & ":" & TransferMessage)
				TransferLine.Text = TextStrings.TransferredTo & " " & ToUser.FullName
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				ThisChattingVisitor.Chat.IsTransferredOut = True
				Return LeaveChat(ThisChattingVisitor)
			Else
				TransferLine.Text = TextStrings.TransferredUnable
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				Return False
			End If
		Catch
			SystemError("clsServer.TransferChat", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Works like TransferChat but names a department, and an empty department is rejected before
	''' anything is recorded.
	''' </summary>
	Public Function TransferChatToDepartment(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal Department As String, Optional ByVal TransferMessage As String = "") As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			If Department.Length = 0 Then Return False
			If TransferMessage.Length = 0 Then TransferMessage = OperatorTransferMessage
			TransferMessage = ThisChattingVisitor.ChatTextReplacements(TransferMessage)
			Dim TransferLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
			TransferLine.IsTransferLine = True
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe And Not ThisChattingVisitor.IsOtherOperator Then
				SendMessage("@TRANSFERDEPT:" & ThisChattingVisitor.Connection.ToString & ":" & Department & ":" & TransferMessage)
				TransferLine.Text = TextStrings.TransferredTo & " " & Department
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				ThisChattingVisitor.Chat.IsTransferredOut = True
				Return LeaveChat(ThisChattingVisitor)
			Else
				TransferLine.Text = TextStrings.TransferredUnable
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				Return False
			End If
		Catch
			SystemError("clsServer.TransferChatTpDepartment", "")
			Return False
		End Try
	End Function

	Public Function TransferChatToQueue(ByRef ThisChattingVisitor As clsChattingVisitor, ByVal QueueNo As Integer) As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			If QueueNo <= 0 Then Return False
			' Queue numbers are stored as strings, so QueueNo 2 matches Number "2"; an unknown
			' number returns False without sending.
			Dim Queue = ThisChattingVisitor.Site.TransferQueues.FirstOrDefault(Function(x) x.Number = QueueNo.ToString)
			If Queue Is Nothing Then Return False
			Dim TransferLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
			TransferLine.IsTransferLine = True
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe And Not ThisChattingVisitor.IsOtherOperator Then
				' Queue transfers carry no transfer message, unlike user and department transfers.
				SendMessage("@TRANSFERQUEUE:" & ThisChattingVisitor.Connection.ToString & ":" & QueueNo)
				TransferLine.Text = TextStrings.TransferredTo & " " & Queue.Name
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				ThisChattingVisitor.Chat.IsTransferredOut = True
				Return LeaveChat(ThisChattingVisitor)
			Else
				TransferLine.Text = TextStrings.TransferredUnable
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				Return False
			End If
		Catch
			SystemError("clsServer.TransferChatToQueue", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Skips the monitored and other-operator checks and adds no transfer line; it only sends the
	''' connection and then leaves the chat.
	''' </summary>
	Public Function TransferChatFromBot(ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			SendMessage($"@TRANSFERFROMBOT:{ThisChattingVisitor.Connection}")
			ThisChattingVisitor.Chat.IsTransferredOut = True
			Return LeaveChat(ThisChattingVisitor)
		Catch
			SystemError("clsServer.TransferChatFromBot", "")
			Return False
		End Try
	End Function

	Public Function TransferChatToSkill(ByRef ThisChattingVisitor As clsChattingVisitor, SkillID As String) As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			If SkillID.Length = 0 Then Return False
			' The skill must resolve to a known entry, whose Name goes into the history line.
			Dim Skill = UserSkills.SkillFromID(SkillID)
			If Skill Is Nothing Then Return False
			Dim TransferLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
			TransferLine.IsTransferLine = True
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe And Not ThisChattingVisitor.IsOtherOperator Then
				SendMessage("@TRANSFERSKILLS:" & ThisChattingVisitor.Connection.ToString & ":" & SkillID)
				TransferLine.Text = TextStrings.TransferredTo & " " & Skill.Name
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				ThisChattingVisitor.Chat.IsTransferredOut = True
				Return LeaveChat(ThisChattingVisitor)
			Else
				TransferLine.Text = TextStrings.TransferredUnable
				ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
				Return False
			End If
		Catch
			SystemError("clsServer.TransferChatToSkill", "")
			Return False
		End Try
	End Function

	Public Function TransferChatToAll(ByRef ThisChattingVisitor As clsChattingVisitor, Optional ByVal TransferMessage As String = "") As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If Not ThisChattingVisitor.TalkingToMe Then Return False
			If TransferMessage.Length = 0 Then TransferMessage = OperatorTransferMessage
			TransferMessage = ThisChattingVisitor.ChatTextReplacements(TransferMessage)
			Dim TransferLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
			TransferLine.IsTransferLine = True
			If Not ThisChattingVisitor.Chat.IsMonitoredByMe And Not ThisChattingVisitor.IsOtherOperator Then
				Dim Users As String = ""
				For Each Key In ConnectedUsers.Dictionary
					' With users on connections 5, 7 and 9 and own connection 7, this builds
					' "5,9,".
					If Key.Value.Connection <> MyConnectedUser.MyConnection Then Users &= Key.Value.Connection.ToString & ","
				Next
				If Users.Length > 0 Then
					' Mid is 1-based, so taking Length-1 characters drops the trailing comma,
					' giving "5,9".
					Users = Mid(Users, 1, Users.Length - 1)
					SendMessage("@TRANSFER:" & ThisChattingVisitor.Connection.ToString & ":" & Users & ":" & TransferMessage)
					TransferLine.Text = TextStrings.TransferredToAll
					ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
					ThisChattingVisitor.Chat.IsTransferredOut = True
					Return LeaveChat(ThisChattingVisitor)
				End If
			End If
			' Reached when the chat is monitored or an operator chat, or when no other user is
			' connected.
			TransferLine.Text = TextStrings.TransferredUnable
			ThisChattingVisitor.Chat.ChatLines.Add(TransferLine)
			Return False
		Catch
			SystemError("clsServer.TransferChatToAll", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' The null and not-talking checks sit outside the Try. The outcome is sent against ChatUID
	''' rather than the connection.
	''' </summary>
	Public Sub BotMarkChatSuccessOrFailure(ByRef ThisChattingVisitor As clsChattingVisitor, Success As Boolean)
		If ThisChattingVisitor Is Nothing Then Exit Sub
		If Not ThisChattingVisitor.TalkingToMe Then Exit Sub
		Try
			If Success Then
				SendMessage($"@BOTMARKCHATSUCCESS:{ThisChattingVisitor.ChatUID}")
			Else
				SendMessage($"@BOTMARKCHATFAILURE:{ThisChattingVisitor.ChatUID}")
			End If
		Catch
			SystemError("clsServer.BotMarkChatSuccessOrFailure", "")
		End Try
	End Sub

	''' <summary>
	''' Requests a location only when the visitor has none. It returns True when the request was
	''' sent, and False for a null visitor or a known location.
	''' </summary>
	Public Function RequestGEOIP(ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			If ThisChattingVisitor IsNot Nothing Then
				If ThisChattingVisitor.Location.Length = 0 Then
					SendMessage("@GETGEOIP:" & ThisChattingVisitor.IPAddress)
					Return True
				End If
			End If
			Return False
		Catch
			SystemError("clsServer.RequestGEOIP", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Local state is set whatever the capability. Only with Version18 is the server told, and then
	''' SendMessage's result is returned; otherwise False.
	''' </summary>
	Public Function MissedChatResponseStarted(ThisMissedChat As clsChatMissed) As Boolean
		Try
			If ThisMissedChat IsNot Nothing Then
				ThisMissedChat.ResponseStarted = True
				ThisMissedChat.ResponseStartedBy = MyConnectedUser.UserName
				If Capabilities.Version18 Then
					Return SendMessage("@MISSEDCHATRESPONDING:" & ThisMissedChat.ChatUID)
				End If
			End If
			Return False
		Catch
			SystemError("clsServer.MissedChatResponseStarted", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Clears the response lines and resets the previous chat's detail flags so its detail counts
	''' as not yet requested or received. The server is told only with Version18.
	''' </summary>
	Public Function MissedChatResponseCancelled(ThisMissedChat As clsChatMissed) As Boolean
		Try
			If ThisMissedChat IsNot Nothing Then
				ThisMissedChat.ResponseStarted = False
				ThisMissedChat.ResponseStartedBy = ""
				ThisMissedChat.ResponseLines.Clear()
				ThisMissedChat.PreviousChat.ChatDetailReceived = False
				ThisMissedChat.PreviousChat.ChatDetailRequested = False
				If Capabilities.Version18 Then
					Return SendMessage("@MISSEDCHATRESPONDINGCANCEL:" & ThisMissedChat.ChatUID)
				End If
			End If
			Return False
		Catch
			SystemError("clsServer.MissedChatResponseCancelled", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Resets detail flags on the site's previous chat with the same ChatUID and marks the response
	''' as this user's. It then appends translations to the lines, flags today's previous chats for
	''' reload, and sends the response lines when Version18 is supported.
	''' </summary>
	Public Function MissedChatResponseComplete(ThisMissedChat As clsChatMissed) As Boolean
		Try
			If ThisMissedChat IsNot Nothing Then
				If ThisMissedChat.Site IsNot Nothing Then
					Dim PreviousChat = ThisMissedChat.Site.PreviousChats.Item(ThisMissedChat.ChatUID)
					If PreviousChat IsNot Nothing Then
						PreviousChat.ChatDetailReceived = False
						PreviousChat.ChatDetailRequested = False
					End If
				End If
				ThisMissedChat.ResponseStarted = True
				ThisMissedChat.ResponseStartedBy = MyConnectedUser.UserName
				' Local translation runs only without the Translate capability, for a non-empty
				' language that differs from CurrentLanguage, and when site translation is active.
				If Not Capabilities.Translate Then
					If ThisMissedChat.Language <> CurrentLanguage And ThisMissedChat.Language.Length > 0 Then
						If ThisMissedChat.Site IsNot Nothing Then
							If ThisMissedChat.Site.TranslationActive Then
								For Each ChatLine In ThisMissedChat.ResponseLines
									If Not ChatLine.IsLink Then
										Dim Translated = ThisMissedChat.Site.Translate(ChatLine.Text, ThisMissedChat.Language, "")
										' Link lines are skipped, and results that are empty or
										' start with "Error:" are discarded. A good result is
										' appended to the line, so "Hello" becomes
										' "Hello<translated>…</translated>".
										If Translated.Length > 0 Then If Mid(Translated, 1, 6) <> "Error:" Then ChatLine.Text &= "<translated>" & Translated & "</translated>"
									End If
								Next
							End If
						End If
					End If
				End If
				If ThisMissedChat.Site IsNot Nothing Then ThisMissedChat.Site.PreviousChatsTodaySetForReload()
				If Capabilities.Version18 Then
					Return SendMessage("@MISSEDCHATRESPONDED:" & ThisMissedChat.ChatUID & ":" & ThisMissedChat.ResponseLinesForServer)
				End If
				Return False
			End If
			Return False
		Catch
			SystemError("clsServer.MissedChatResponseComplete", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Has no Try or null check: a null site throws here. SayText follows a line feed after the
	''' colon fields.
	''' </summary>
	Public Function CallBackStart(ThisSite As clsSite, ChatUID As String, PhoneNumber As String, SayText As String) As Boolean
		Return SendMessage("@CALLBACKSTART:" & ThisSite.SiteKey & ":" & ChatUID & ":" & PhoneNumber & vbLf & SayText)
	End Function

	''' <summary>
	''' Blocks by the visitor's IP address, and never for operator chats or chats this operator only
	''' monitors.
	''' </summary>
	Public Function BlockVisitor(ThisChattingVisitor As clsChattingVisitor) As Boolean
		Try
			If ThisChattingVisitor Is Nothing Then Return False
			If ThisChattingVisitor.IsOtherOperator Then Return False
			If ThisChattingVisitor.Chat.IsMonitoredByMe Then Return False
			Return SendMessage("@BLOCK:" & ThisChattingVisitor.IPAddress)
		Catch
			SystemError("clsServer.BlockVisitor", "")
			Return False
		End Try
	End Function

End Class
End Namespace
