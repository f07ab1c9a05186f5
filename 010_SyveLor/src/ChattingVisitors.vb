' Keeps the operator client's live set of chats, both visitor chats and chats with other
' operators, in a ConcurrentDictionary keyed by ChatUID, and applies each kind of server message
' to it. Update reconciles the whole list from an escape-separated snapshot through UpdateChatter,
' flags entries the snapshot no longer names, and RemoveMarkedForRemove deletes them, copying
' finished chats into an optional closed-chat collection. The single-message handlers find an
' entry by ChatUID, connection, operator connection, user name or IP, change its clsChat, and
' return the entry or Nothing. Read-only properties scan the dictionary to count or pick waiting,
' queued and assigned chats for the operator's view. Add, Remove and Clear keep intCount and
' Changed alongside the dictionary.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class ChattingVisitors
    ''' <summary>
    ''' Server handed to each entry passed through Add. New leaves it empty, so MyServer has to be
    ''' assigned before entries are added. Update also reads its TransferQueue, so an unset server
    ''' makes Update end in its Catch and return False.
    ''' </summary>
    Private ConnectedServer As clsServer
    ''' <summary>
    ''' Keyed by ChatUID. Visitor chats use the ChatUID from the server record, while chats with
    ''' another operator use a caret followed by that operator's connection number, so connection 42
    ''' gives the key "^42".
    ''' </summary>
    Public Dictionary As ConcurrentDictionary(Of String, clsChattingVisitor)
    Public InitialListReceived As Boolean
    ''' <summary>
    ''' Set to True by Add and Clear. Remove(String) overwrites it with the result of its TryRemove,
    ''' so it reflects the last removal attempt rather than accumulating changes.
    ''' </summary>
    Public Changed As Boolean
    ''' <summary>
    ''' Successful adds minus successful removals, kept apart from Dictionary.Count, floored at zero
    ''' in Remove and reset by Clear. Count exposes it, and the backward walks in
    ''' PreviousMyChattingVisitor and PreviousMyChattingOperator use it as their starting point.
    ''' </summary>
    Private intCount As Integer

    ''' <summary>
    ''' Because the sort key is a string, two visitors named Ann on connections 7 and 12 sort as
    ''' "Ann 12" before "Ann 7".
    ''' </summary>
    Public ReadOnly Property Ordered As List(Of KeyValuePair(Of String, clsChattingVisitor))
        Get
            ' Builds a new list sorted by "name connection" on each read. The entries are the
            ' same objects as in Dictionary, but adding to or removing from the result does not
            ' change Dictionary.
            Return Dictionary.OrderBy(Function(x) $"{x.Value.VisitorName} {x.Value.Connection}").ToList
        End Get
    End Property

    Public Sub New()
        Try
            Dictionary = New ConcurrentDictionary(Of String, clsChattingVisitor)()
        Catch
            SystemError("dctChattingVisitors.New")
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the collection's server to the item, then inserts it under its ChatUID. A key that
    ''' is already present leaves the stored entry in place and intCount and Changed untouched, yet
    ''' the passed item is still returned and has still had its server replaced. If TryAdd returns
    ''' False for a key added between the ContainsKey test and the insert, that is also treated as
    ''' no change. A Nothing item throws on the first line and the Catch returns Nothing.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsChattingVisitor) As clsChattingVisitor
        Try
            ThisItem.MyServer = ConnectedServer
            If Not Dictionary.ContainsKey(ThisItem.ChatUID) Then
                If Dictionary.TryAdd(ThisItem.ChatUID, ThisItem) Then
                    intCount += 1
                    Changed = True
                End If
            End If
            Return ThisItem
        Catch
            SystemError("dctChattingVisitors.Add")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the entry for a chat with another operator, creating it when missing. A found entry
    ''' is returned as it is, without refreshing its fields; UpdateChatWithOperator does that. A new
    ''' entry copies the operator's name, department, email and phone and marks its chat as already
    ''' started. DontLoadFromCache skips fetching earlier lines, which
    ''' UpdateChatLinesForOperatorChat uses because it is itself delivering those lines.
    ''' </summary>
    Public Function AddChatWithOperator(ByRef ThisOperator As clsConnectedUser, Optional ByVal DontLoadFromCache As Boolean = False) As clsChattingVisitor
        Try
            Dim NewVisitor = Me("^" & ThisOperator.Connection.ToString)
            If NewVisitor Is Nothing Then
                NewVisitor = New clsChattingVisitor(ConnectedServer)
                NewVisitor.ChatUID = "^" & ThisOperator.Connection.ToString
                NewVisitor.IsOtherOperator = True
                NewVisitor.IsOtherOperatorUsername = ThisOperator.UserName
                NewVisitor.Connection = ThisOperator.Connection
                NewVisitor.VisitorName = ThisOperator.FullName
                NewVisitor.Department = ThisOperator.DepartmentAndSkills
                NewVisitor.ContactEmail = ThisOperator.Email
                NewVisitor.ContactTelephone = ThisOperator.Phone
                ' TalkingToConnection holds this client's own connection here, whereas on visitor
                ' chats it holds the operator the chat is assigned to.
                NewVisitor.TalkingToConnection = ConnectedServer.MyConnectedUser.MyConnection
                NewVisitor.Chat.Connection = ThisOperator.Connection
                NewVisitor.Chat.IsOtherOperator = True
                NewVisitor.Chat.HasStartedChatting = True
                NewVisitor.Chat.VisitorName = NewVisitor.VisitorName
                NewVisitor.Chat.ChatUID = NewVisitor.ChatUID
                ' When the operator's rights say operator chats are not stored, there is no
                ' history to fetch, so the entry is marked as fully loaded and unavailable. The
                ' same flags are set when the operator is this client's own user.
                If ThisOperator.User IsNot Nothing AndAlso Not ThisOperator.User.Rights.CanOperatorChatStore Then
                    NewVisitor.IsOtherOperatorLoadedAllLines = True
                    NewVisitor.IsOtherOperatorLoadNotAvailable = True
                End If
                If ThisOperator.UserName = ThisServer.MyConnectedUser.UserName Then
                    ' you cant chat with yourself, GetPreviousLines does not get your lines via GetDetailedChat anyway
                    NewVisitor.IsOtherOperatorLoadedAllLines = True
                    NewVisitor.IsOtherOperatorLoadNotAvailable = True
                End If
                ' The entry is added before any history is requested, so the reply handled by
                ' UpdateChatLinesForOperatorChat can find it by user name.
                Add(NewVisitor)
                If Not DontLoadFromCache Then
                    ' History comes from the local cache when the server lacks the Version19
                    ' capability or its build is below 355. For example, build 354 reads the
                    ' cache, while build 355 with Version19 asks the server through
                    ' SendGetOperatorChatLines, unless the flags set above already mark every line
                    ' as loaded.
                    If Not ThisServer.Capabilities.Version19 Or ThisServer.ServerLicence.BuildVersion < 355 Then
                        NewVisitor.CacheLoad()
                    Else
                        If Not NewVisitor.IsOtherOperatorLoadedAllLines Then
                            ThisServer.SendGetOperatorChatLines(NewVisitor)
                        End If
                    End If

                End If
            End If
            Return NewVisitor
        Catch
            SystemError("dctChattingVisitors.AddChatWithOperator")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Refreshes the fields of an existing operator-chat entry from the current operator details;
    ''' nothing is created when the key is absent. ChatUID is rewritten to the same key it was
    ''' looked up by. TalkingToConnection, Chat.Connection and the started flag keep the values
    ''' AddChatWithOperator gave them. The two load-availability flags can only be switched on in
    ''' this method, not cleared.
    ''' </summary>
    Public Sub UpdateChatWithOperator(ByVal ThisOperator As clsConnectedUser)
        Try
            Dim NewVisitor = Me("^" & ThisOperator.Connection.ToString)
            If NewVisitor IsNot Nothing Then
                NewVisitor.ChatUID = "^" & ThisOperator.Connection.ToString
                NewVisitor.IsOtherOperator = True
                NewVisitor.IsOtherOperatorUsername = ThisOperator.UserName
                NewVisitor.Connection = ThisOperator.Connection
                NewVisitor.VisitorName = ThisOperator.FullName
                NewVisitor.Department = ThisOperator.DepartmentAndSkills
                NewVisitor.ContactEmail = ThisOperator.Email
                NewVisitor.ContactTelephone = ThisOperator.Phone
                NewVisitor.Chat.VisitorName = NewVisitor.VisitorName
                NewVisitor.Chat.ChatUID = NewVisitor.ChatUID
                If ThisOperator.User IsNot Nothing AndAlso Not ThisOperator.User.Rights.CanOperatorChatStore Then
                    NewVisitor.IsOtherOperatorLoadedAllLines = True
                    NewVisitor.IsOtherOperatorLoadNotAvailable = True
                End If
                If ThisOperator.UserName = ThisServer.MyConnectedUser.UserName Then
                    ' you cant chat with yourself, GetPreviousLines does not get your lines via GetDetailedChat anyway
                    NewVisitor.IsOtherOperatorLoadedAllLines = True
                    NewVisitor.IsOtherOperatorLoadNotAvailable = True
                End If
            End If
        Catch
            SystemError("dctChattingVisitors.UpdateChatWithOperator")
        End Try
    End Sub

    ''' <summary>
    ''' Number of Visitors currently Chatting
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get

            ' Returns intCount, except that zero is reported as -1: no chats gives -1 and three
            ' chats give 3. Callers that test Count > 0 still treat the empty case as empty, but
            ' any arithmetic on Count, or a comparison with zero, must allow for the -1.
            Count = intCount
            If Count = 0 Then Count = -1
        End Get
    End Property

    ''' <summary>
    ''' Same object as ConnectedServer. Setting it does not change entries already in the
    ''' dictionary, which keep the server Add gave them.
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
    ''' True if any visitor chat (operator chats excluded) is active and not monitored by this
    ''' client, and is either unassigned (TalkingToConnection 0) or assigned but waiting for a
    ''' response. Any exception during the scan is reported as False.
    ''' </summary>
    Public ReadOnly Property SomeWaiting As Boolean
        Get
            'ok for all coz department has been selected
            Try
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.Chat.IsActive AndAlso Not Chatter.Value.MonitoredByMe AndAlso (Chatter.Value.TalkingToConnection = 0 Or Chatter.Value.Chat.IsWaitingForResponse) Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first active visitor chat that is either unassigned, or assigned to this client
    ''' (TalkingToMe) with IsWaitingForResponse set. Unlike SomeWaiting, it does not skip chats
    ''' monitored by this client. A chat waiting on another operator does not count.
    ''' </summary>
    Public ReadOnly Property SomeWaitingForMe As Boolean
        Get
            'ok for all coz department has been selected
            Try
                Dim TalkedTo As Boolean
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.Chat.IsActive Then
                        If Chatter.Value.TalkingToConnection = 0 Then
                            TalkedTo = True
                            Exit For
                        Else
                            If Chatter.Value.TalkingToMe Then
                                If Chatter.Value.Chat.IsWaitingForResponse Then
                                    TalkedTo = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                Return TalkedTo
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True when a visitor chat is active or unassigned. The parentheses make TalkingToConnection =
    ''' 0 enough on its own, so an inactive unassigned chat also counts; operator chats do not.
    ''' </summary>
    Public ReadOnly Property SomeWaitingOrActive As Boolean
        Get
            'ok for all coz department has been selected
            Try
                For Each Chatter In Dictionary
                    If (Not Chatter.Value.IsOtherOperator AndAlso (Chatter.Value.Chat.IsActive Or (Chatter.Value.TalkingToConnection = 0))) Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Narrower than SomeWaitingOrActive: a visitor chat counts only when it is both active and
    ''' unassigned.
    ''' </summary>
    Public ReadOnly Property SomeNotTaken As Boolean
        Get
            'ok for all coz department has been selected
            Try
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.Chat.IsActive AndAlso Chatter.Value.TalkingToConnection = 0 Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Checks all entries, operator chats included, for video running on an active chat. The
    ''' non-short-circuit And reads Chat.IsActive even when VideoChatActive is False.
    ''' </summary>
    Public ReadOnly Property SomeVideoChatting As Boolean
        Get
            'ok for all coz department has been selected
            Try
                For Each Chatter In Dictionary
                    If Chatter.Value.VideoChatActive And Chatter.Value.Chat.IsActive Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts active, unassigned visitor chats, queued ones included. For the same dictionary
    ''' contents, CountQueue therefore cannot exceed this count.
    ''' </summary>
    Public ReadOnly Property CountWaiting As Integer
        Get
            'ok for all coz department has been selected
            Try
                Dim TalkedTo As Integer
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso (Chatter.Value.TalkingToConnection = 0 And Chatter.Value.Chat.IsActive) Then
                        TalkedTo += 1
                    End If
                Next
                Return TalkedTo
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts active chats that are unassigned, plus those assigned to this client that await a
    ''' response. Unlike SomeWaitingForMe, there is no IsOtherOperator test here, so operator-chat
    ''' entries are judged by the same two rules.
    ''' </summary>
    Public ReadOnly Property CountWaitingForMe As Integer
        Get
            'ok for all coz department has been selected
            Try
                Dim TalkedTo As Integer
                For Each Chatter In Dictionary
                    If Chatter.Value.Chat.IsActive Then
                        If Chatter.Value.TalkingToConnection = 0 Then
                            TalkedTo += 1
                        Else
                            If Chatter.Value.TalkingToMe Then
                                If Chatter.Value.Chat.IsWaitingForResponse Then
                                    TalkedTo += 1
                                End If
                            End If
                        End If
                    End If
                Next
                Return TalkedTo
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Counts visitor chats assigned to any operator (TalkingToConnection above zero) that are
    ''' still active. It does not single out this client's chats; CountMyActiveChats does that.
    ''' </summary>
    Public ReadOnly Property CountActive As Integer
        Get
            'ok for all coz department has been selected
            Try
                Dim Talking As Integer
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.TalkingToConnection > 0 AndAlso Chatter.Value.Chat.IsActive Then
                        Talking += 1
                    End If
                Next
                Return Talking
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Counts active, unassigned visitor chats with a positive QueuePosition. UpdateChatter sets
    ''' QueuePosition from the "Q:" prefix in the older record layout, or from its own field in the
    ''' newer one.
    ''' </summary>
    Public ReadOnly Property CountQueue As Integer
        Get
            'ok for all coz department has been selected
            Try
                Dim Queued As Integer
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso (Chatter.Value.QueuePosition > 0 And Chatter.Value.TalkingToConnection = 0 And Chatter.Value.Chat.IsActive) Then Queued += 1
                Next
                Return Queued
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts active visitor chats whose TalkingToConnection equals ServerLicence.MyConnection, the
    ''' value ChatAccepted stores when this client takes a chat. NextMyChattingVisitor and
    ''' PreviousMyChattingVisitor search only when this is above one. An unset server throws, and
    ''' the count comes back as 0.
    ''' </summary>
    Public ReadOnly Property CountMyActiveChats As Integer
        Get
            Try
                Dim Active As Integer
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso (Chatter.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection And Chatter.Value.Chat.IsActive) Then Active += 1
                Next
                Return Active
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Counts this client's visitor chats whose wrap-up is required but not done. Unlike
    ''' CountMyActiveChats, it does not require the chat to be active, so a chat that has ended but
    ''' still needs wrap-up is counted.
    ''' </summary>
    Public ReadOnly Property CountWaitingForWrapUp As Integer
        Get
            Try
                Dim Active As Integer
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection AndAlso (Chatter.Value.Chat.WrapUp.Required And Not Chatter.Value.Chat.WrapUp.Done) Then
                        Active += 1
                    End If
                Next
                Return Active
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Boolean form of CountWaitingForWrapUp with the same conditions, stopping at the first match.
    ''' </summary>
    Public ReadOnly Property SomeWaitingForWrapUp As Boolean
        Get
            Try
                For Each Chatter In Dictionary
                    If Not Chatter.Value.IsOtherOperator AndAlso Chatter.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection AndAlso (Chatter.Value.Chat.WrapUp.Required And Not Chatter.Value.Chat.WrapUp.Done) Then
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
    ''' Removes the entry at a position in the dictionary's current enumeration order, which
    ''' ConcurrentDictionary does not tie to insertion order. An index out of range throws inside
    ''' ElementAt and is silently ignored, as is any other failure.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Try
            Dim Key As String = Dictionary.ElementAt(Index).Key
            If Key.Length > 0 Then Remove(Key)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' TryRemove tests and deletes in one step, so if another caller removes the same key first,
    ''' this returns False instead of removing it twice. intCount is lowered only on success and
    ''' stays at zero or above. RemoveMarkedForRemove and RemoveOld end their loops when this
    ''' returns False.
    ''' </summary>
    Public Function Remove(ByVal Index As String) As Boolean
        Try
            Dim Ret As clsChattingVisitor = Nothing
            Changed = Dictionary.TryRemove(Index, Ret)
            If Changed Then
                intCount -= 1
                If intCount < 0 Then intCount = 0
            End If
            Return Changed
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Empties the dictionary and resets intCount. Update calls it when the server sends an empty
    ''' list, which drops operator-chat entries as well and copies nothing into closed chats.
    ''' </summary>
    Public Sub Clear()
        Dictionary.Clear()
        Changed = True
        intCount = 0
    End Sub

    ''' <summary>
    ''' Positional access in enumeration order; negative or too-large indexes give Nothing. The
    ''' backward walks skip a Nothing result, so a start index at or beyond Dictionary.Count is
    ''' passed over instead of failing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsChattingVisitor
        Get
            Try
                If Index >= 0 And Index < Dictionary.Count Then
                    Return Dictionary.ElementAt(Index).Value
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the entry for a ChatUID, or Nothing when it is absent. A Nothing key makes
    ''' ContainsKey throw, and the Catch then returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As String) As clsChattingVisitor
        Get
            Try
                If Dictionary.ContainsKey(Index) Then
                    Return Dictionary(Index)
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' First visitor entry (operator chats excluded) with the given connection, in enumeration
    ''' order, whether its chat is active or not. UpdateChatWrapUp and AttendedTransferRequest use
    ''' it; most message handlers use ActiveChatFromConnection, which also requires an active chat.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromConnection(ByVal Connection As Integer) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value.Connection = Connection And Not Kvp.Value.IsOtherOperator Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Picks the chat that has waited longest. With OnlyCurrent False, a first pass takes the
    ''' unassigned active visitor chat with the highest WaitedForSeconds; the comparison is strict
    ''' and starts at 0, so a chat that has waited 0 seconds is not picked there. If that finds
    ''' nothing, or with the default OnlyCurrent True, a second pass takes the ActiveAndWaiting
    ''' entry with the earliest LastDateNow: entries at 10:00 and 10:05 give the 10:00 one.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromOldestWaiting(Optional ByVal OnlyCurrent As Boolean = True) As clsChattingVisitor
        Get
            Try
                Dim Vis As clsChattingVisitor = Nothing
                Dim WaitingTime As Integer
                ' Starting at the current time means an entry's LastDateNow must be strictly
                ' earlier than now to be chosen.
                Dim Oldest As Date = Now
                If Not OnlyCurrent Then
                    For Each Kvp In Dictionary
                        If Not Kvp.Value.IsOtherOperator And Kvp.Value.TalkingToConnection = 0 And Kvp.Value.Chat.IsActive Then
                            If Kvp.Value.WaitedForSeconds > WaitingTime Then
                                WaitingTime = Kvp.Value.WaitedForSeconds
                                Vis = Kvp.Value
                            End If
                        End If
                    Next
                End If
                If Vis Is Nothing Then
                    For Each Kvp In Dictionary
                        ' This pass relies on ActiveAndWaiting alone and does not itself exclude
                        ' operator chats or assigned chats.
                        If Kvp.Value.ActiveAndWaiting Then
                            If Kvp.Value.LastDateNow < Oldest Then
                                Oldest = Kvp.Value.LastDateNow
                                Vis = Kvp.Value
                            End If
                        End If
                    Next
                End If
                If Vis IsNot Nothing Then
                    Return Vis
                Else
                    Return Nothing
                End If
            Catch
                SystemError("colChattingVisitors.ChattingVisitorFromOldestWaiting")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Chooses the chat to switch to after CurrentChattingVisitor, and only when this client has
    ''' more than one active chat. It first prefers the oldest waiting chat. Failing that, it takes
    ''' the first eligible chat after the current one in enumeration order, then wraps round to the
    ''' first eligible chat from the start. Eligible means an active visitor chat talking to this
    ''' client, not monitored by it, and not the current one. With order A, B, C and B current, C is
    ''' returned if eligible, otherwise A.
    ''' </summary>
    Public ReadOnly Property NextMyChattingVisitor(ByVal CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get
            Try
                Dim Vis As clsChattingVisitor = Nothing
                Dim Extracted As clsChattingVisitor
                Dim FoundCurrent As Boolean

                If CountMyActiveChats > 1 Then
                    ' find next waiting for operator
                    'ok for all coz they have been transferred

                    Vis = ChattingVisitorFromOldestWaiting

                    If Vis Is Nothing Then
                        ' Find next one after current one active with waiting
                        '              'ok for all coz department has been selected
                        For Each Kvp In Dictionary
                            Extracted = Kvp.Value
                            ' FoundCurrent is set before the checks below, so only entries after
                            ' the current one qualify in this pass. If the current chat is not in
                            ' the dictionary, this pass finds nothing and the wrap-around pass
                            ' decides.
                            If Extracted Is CurrentChattingVisitor Then FoundCurrent = True
                            If Not Extracted.IsOtherOperator AndAlso Not Extracted.MonitoredByMe AndAlso Extracted.Chat.IsActive Then
                                If Extracted.TalkingToMe AndAlso (Extracted IsNot CurrentChattingVisitor) AndAlso FoundCurrent Then
                                    Vis = Extracted
                                    Exit For
                                End If
                            End If
                        Next
                        If Vis Is Nothing Then
                            ' Find next chat active with waiting no necessarily after current
                            '                        'ok for all coz department has been selected
                            For Each Kvp In Dictionary
                                Extracted = Kvp.Value
                                If Not Extracted.IsOtherOperator AndAlso Not Extracted.MonitoredByMe AndAlso Extracted.Chat.IsActive Then
                                    If Extracted.TalkingToMe AndAlso (Extracted IsNot CurrentChattingVisitor) Then
                                        Vis = Extracted
                                        Exit For
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If
                If Vis IsNot Nothing Then
                    Return Vis
                Else
                    Return Nothing
                End If
            Catch
                SystemError("colChattingVisitors.NextMyChattingVisitor")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Mirror of NextMyChattingVisitor that walks positions from the end towards the start, without
    ''' the oldest-waiting preference. Because Count reports an empty collection as -1, the Curr
    ''' &gt; 0 guard skips both walks. With order A, B, C and B current, the first walk passes C,
    ''' reaches B and returns A if eligible. The second walk starts again at C, so C is the
    ''' wrap-around choice.
    ''' </summary>
    Public ReadOnly Property PreviousMyChattingVisitor(ByVal CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get
            Try
                Dim Vis As clsChattingVisitor = Nothing
                Dim Extracted As clsChattingVisitor
                Dim FoundCurrent As Boolean

                If CountMyActiveChats > 1 Then
                    If Vis Is Nothing Then
                        ' Find next one after current one active with waiting
                        Dim ReverseCount As Integer
                        Dim Curr As Integer = Count
                        If Curr > 0 Then
                            ReverseCount = Curr - 1
                            Do While ReverseCount >= 0
                                ' Item returns Nothing for an index outside the dictionary, so
                                ' such positions are skipped rather than dereferenced.
                                Extracted = Item(ReverseCount)
                                If Extracted IsNot Nothing Then
                                    If Extracted Is CurrentChattingVisitor Then FoundCurrent = True
                                    If Not Extracted.IsOtherOperator AndAlso Not Extracted.MonitoredByMe AndAlso Extracted.Chat.IsActive Then
                                        If Extracted.TalkingToMe AndAlso (Extracted IsNot CurrentChattingVisitor) AndAlso FoundCurrent Then
                                            Vis = Extracted
                                            Exit Do
                                        End If
                                    End If
                                End If
                                ReverseCount -= 1
                            Loop
                        End If
                        If Vis Is Nothing Then
                            ' Find next chat active with waiting no necessarily after current
                            '                        'ok for all coz department has been selected
                            If Curr > 0 Then
                                ReverseCount = Curr - 1
                                Do While ReverseCount >= 0
                                    Extracted = Item(ReverseCount)
                                    If Extracted IsNot Nothing Then
                                        If Not Extracted.IsOtherOperator AndAlso Not Extracted.MonitoredByMe AndAlso Extracted.Chat.IsActive Then
                                            If Extracted.TalkingToMe AndAlso (Extracted IsNot CurrentChattingVisitor) Then
                                                Vis = Extracted
                                                Exit Do
                                            End If
                                        End If
                                    End If
                                    ReverseCount -= 1
                                Loop
                            End If

                        End If
                    End If
                End If
                If Vis IsNot Nothing Then
                    Return Vis
                Else
                    Return Nothing
                End If
            Catch
                SystemError("colChattingVisitors.PreviousMyChattingVisitor")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same after-then-wrap search as NextMyChattingVisitor, but over operator-chat entries only,
    ''' with no activity, monitoring or chat-count conditions. When the only operator-chat entry is
    ''' the current one, both passes exclude it and the result is Nothing.
    ''' </summary>
    Public ReadOnly Property NextMyChattingOperator(ByVal CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get
            Try
                Dim Vis As clsChattingVisitor = Nothing
                Dim FoundCurrent As Boolean
                ' Find next one after current one active with waiting
                'ok for all coz department has been selected
                For Each Kvp In Dictionary
                    If Kvp.Value Is CurrentChattingVisitor Then FoundCurrent = True
                    If Kvp.Value.IsOtherOperator AndAlso (Kvp.Value IsNot CurrentChattingVisitor) AndAlso FoundCurrent Then
                        Vis = Kvp.Value
                        Exit For
                    End If
                Next
                If Vis Is Nothing Then
                    ' Find next one currently monitoring
                    'ok for all coz department has been selected
                    For Each Kvp In Dictionary
                        If Kvp.Value.IsOtherOperator AndAlso (Kvp.Value IsNot CurrentChattingVisitor) Then
                            Vis = Kvp.Value
                            Exit For
                        End If
                    Next

                End If
                If Vis IsNot Nothing Then
                    Return Vis
                Else
                    Return Nothing
                End If
            Catch
                SystemError("colChattingVisitors.NextMyChattingOperator")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Backward counterpart of NextMyChattingOperator, indexing through Item from Count minus one
    ''' down to zero. An empty collection reports Count as -1, so both walks are skipped.
    ''' </summary>
    Public ReadOnly Property PreviousMyChattingOperator(ByVal CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get
            Try
                Dim Vis As clsChattingVisitor = Nothing
                Dim Extracted As clsChattingVisitor
                Dim FoundCurrent As Boolean
                ' Find next one after current one active with waiting
                Dim ReverseCount As Integer
                Dim Curr As Integer = Count
                If Curr > 0 Then
                    ReverseCount = Curr - 1
                    Do While ReverseCount >= 0
                        Extracted = Item(ReverseCount)
                        If Extracted IsNot Nothing Then
                            If Extracted Is CurrentChattingVisitor Then FoundCurrent = True
                            If Extracted.IsOtherOperator AndAlso (Extracted IsNot CurrentChattingVisitor) AndAlso FoundCurrent Then
                                Vis = Extracted
                                Exit Do
                            End If
                        End If
                        ReverseCount -= 1
                    Loop
                End If
                If Vis Is Nothing Then
                    ' Find next one currently monitoring
                    'ok for all coz department has been selected
                    If Curr > 0 Then
                        ReverseCount = Curr - 1
                        Do While ReverseCount >= 0
                            Extracted = Item(ReverseCount)
                            If Extracted IsNot Nothing Then
                                If Extracted.IsOtherOperator AndAlso (Extracted IsNot CurrentChattingVisitor) Then
                                    Vis = Extracted
                                    Exit Do
                                End If
                            End If
                            ReverseCount -= 1
                        Loop
                    End If
                End If
                If Vis IsNot Nothing Then
                    Return Vis
                Else
                    Return Nothing
                End If
            Catch
                SystemError("colChattingVisitors.PreviousMyChattingOperator")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' First operator-chat entry for an operator connection. TypingStatus and the operator-chat
    ''' message handlers use it to route traffic from another operator.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromOperatorConnection(ByVal Connection As Integer) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value.Connection = Connection And Kvp.Value.IsOtherOperator Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Finds an operator-chat entry by the other operator's user name.
    ''' UpdateChatLinesForOperatorChat uses it because history replies carry a user name rather than
    ''' a connection.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromOperatorUserName(ByVal UserName As String) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value.IsOtherOperatorUsername = UserName And Kvp.Value.IsOtherOperator Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property ChattingVisitorMonitoredFromOperatorConnection(ByVal Connection As Integer) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value.Connection = Connection And Kvp.Value.Chat.IsMonitoredByMe Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' First visitor entry with the given connection whose chat is active. Most per-message
    ''' handlers look chats up through this, so a message for a chat that is no longer active finds
    ''' nothing and the handler returns Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveChatFromConnection(ByVal Connection As Integer) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value IsNot Nothing AndAlso (Kvp.Value.Connection = Connection And Not Kvp.Value.IsOtherOperator And Kvp.Value.Chat.IsActive) Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as the string indexer; the extra ContainsKey test does not change the
    ''' outcome.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromChatUID(ByVal ChatUID As String) As clsChattingVisitor
        Get
            Try
                If Dictionary.ContainsKey(ChatUID) Then
                    Return Item(ChatUID)
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Matches ContactEmail ignoring case and surrounding spaces, across all entries, operator
    ''' chats included. A Nothing Email argument throws on ToLower, and the Catch then returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromEmail(ByVal Email As String) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Kvp.Value.ContactEmail.ToLower.Trim = Email.ToLower.Trim Then
                        Return Kvp.Value
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Matches a visitor chat on site key, channel and visitor user name together; entries with no
    ''' Site cannot match. UpdatePreviousChatsForVisitor uses it when the header names a channel.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromChannel(ByVal SiteKey As String, ByVal Channel As String, ByVal Username As String) As clsChattingVisitor
        Get
            Try
                For Each Kvp In Dictionary
                    If Not Kvp.Value.IsOtherOperator Then
                        If Kvp.Value.Site IsNot Nothing Then
                            If Kvp.Value.Site.SiteKey = SiteKey And Kvp.Value.Channel = Channel And Kvp.Value.VisitorUsername = Username Then
                                If Kvp.Value.VisitorUsername = Username Then
                                    Return Kvp.Value
                                End If
                            End If
                        End If
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Looks for a visitor chat by IP address, preferring one whose user name also matches. An
    ''' entry with a Site must match the site key as well; one without a Site matches on IP alone.
    ''' When no user name matches, the last IP match in enumeration order is returned.
    ''' UpdatePreviousChatsForVisitor passes an empty user name, so an entry with an empty
    ''' VisitorUsername wins there, otherwise the last entry with that site and IP.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromIP(ByVal SiteKey As String, ByVal IP As String, ByVal UserName As String) As clsChattingVisitor
        Get
            Try
                Dim Possible As clsChattingVisitor = Nothing
                'ok for all coz department has been selected
                For Each Kvp In Dictionary
                    If Not Kvp.Value.IsOtherOperator Then
                        If Kvp.Value.Site IsNot Nothing Then
                            If Kvp.Value.Site.SiteKey = SiteKey And Kvp.Value.IPAddress = IP Then
                                Possible = Kvp.Value
                                If Kvp.Value.VisitorUsername = UserName Then
                                    Return Kvp.Value
                                End If
                            End If
                        Else
                            If Kvp.Value.IPAddress = IP Then
                                Possible = Kvp.Value
                                If Kvp.Value.VisitorUsername = UserName Then
                                    Return Kvp.Value
                                End If
                            End If
                        End If
                    End If
                Next
                Return Possible
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same preference as ChattingVisitorFromIP, with site key, IP and user name taken from a
    ''' clsVisitor, except that entries without a Site are skipped instead of matched on IP alone.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromVisitor(ByVal ThisVisitor As clsVisitor) As clsChattingVisitor
        Get
            Try
                Dim Possible As clsChattingVisitor = Nothing
                'ok for all coz department has been selected
                For Each Kvp In Dictionary
                    If Not Kvp.Value.IsOtherOperator Then
                        If Kvp.Value.Site IsNot Nothing Then
                            If Kvp.Value.Site.SiteKey = ThisVisitor.Site.SiteKey And Kvp.Value.IPAddress = ThisVisitor.IP Then
                                Possible = Kvp.Value
                                If Kvp.Value.VisitorUsername = ThisVisitor.UserName Then
                                    Return Kvp.Value
                                End If
                            End If
                        End If
                    End If
                Next
                Return Possible
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reconciles the dictionary with a full list from the server. Each record is parsed by
    ''' UpdateChatter, which creates or updates the entry and returns it. Visitor entries whose
    ''' ChatUID was not returned are marked IsRemoved and then removed by RemoveMarkedForRemove,
    ''' which can copy them into ClosedChats. An empty Text clears everything. The method returns
    ''' False only when an exception reaches the Catch.
    ''' </summary>
    Public Function Update(ByRef Sites As dctSites, ByRef Text As String, Optional ByRef ClosedChats As ChattingVisitors = Nothing, Optional IsNewFormat As Boolean = False) As Boolean
        ' Comprised of lline spaced name/value pairs
        Try
            If Text.Length = 0 Then
                Clear()
                Return True
            End If
            Dim Lines As New List(Of String)
            Dim ThisLine As String
            Dim ThisVis As clsChattingVisitor
            ' Holds the ChatUIDs of records that parsed. A record that UpdateChatter rejects by
            ' returning Nothing is not listed, so any existing entry for it is marked for removal
            ' below.
            Dim IdsFound As New List(Of String)
            ' vbEsc is character 27, used here to separate records. Empty pieces, such as one
            ' after a trailing separator, are skipped by the length test.
            Lines = Text.Split(vbEsc).ToList
            For Each ThisLine In Lines
                If ThisLine.Length > 0 Then
                    ThisVis = UpdateChatter(Sites, ThisLine, IsNewFormat)
                    If ThisVis IsNot Nothing Then
                        IdsFound.Add(ThisVis.ChatUID)
                    End If
                End If
            Next
            ' Set all to remove where id's not returned
            For Each Kvp In Dictionary
                ' Operator-chat entries are exempt, so this reconciliation does not remove them.
                If Not Kvp.Value.IsOtherOperator Then
                    Dim ChatUID As String = Kvp.Value.ChatUID
                    If Not IdsFound.Contains(ChatUID) Then
                        Kvp.Value.IsRemoved = True
                    End If
                End If
            Next

            ' Find any marked for removal
            RemoveMarkedForRemove(ClosedChats)
            ' ChatTransfer queues transfers that arrived before their chat was in the list. Each
            ' queued transfer younger than 1000 milliseconds is replayed with queuing turned off,
            ' and every queued transfer is then dropped whether replayed or not. For example, one
            ' registered 400 ms ago is replayed, while one registered 1500 ms ago is simply
            ' discarded. Iterating the copy made by ToList lets entries be removed from
            ' TransferQueue inside the loop.
            If MyServer.TransferQueue.Count > 0 Then
                For Each Transfer In MyServer.TransferQueue.ToList()
                    If Now.Subtract(Transfer.RegisterTime).TotalMilliseconds < 1000 Then ChatTransfer(Transfer.Text, False)
                    MyServer.TransferQueue.Remove(Transfer)
                Next
            End If

            Return True
        Catch
            SystemError("colChattingVisitors.Update")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes each entry flagged IsRemoved, one at a time: FindForRemove returns the first flagged
    ''' entry, which is processed and removed, and then the search starts again. If Remove fails,
    ''' the loop stops, since FindForRemove would otherwise return the same entry forever. Before
    ''' removal, a visitor chat that never started counts as missed on its site. When ClosedChats is
    ''' given and keeping is enabled, a chat that talked to this client is copied in as a closed
    ''' record.
    ''' </summary>
    Public Sub RemoveMarkedForRemove(Optional ByRef ClosedChats As ChattingVisitors = Nothing)
        ' Set when the id is no longer returned
        Dim ThisVis As clsChattingVisitor
        Try
            ThisVis = FindForRemove()
            If ThisVis IsNot Nothing Then
                ' Add to closed chats only if requested
                Do
                    If ThisVis.Chat IsNot Nothing And ThisVis.Site IsNot Nothing Then
                        If Not ThisVis.Chat.HasStartedChatting And Not ThisVis.IsOtherOperator And Not ThisVis.Chat.IsMonitoredByMe Then
                            ' NoChatsMissed counts visitor chats that never reached
                            ' HasStartedChatting and were not monitored by this client. ISDirty
                            ' flags the site's totals as changed.
                            ThisVis.Site.TotalsToday.NoChatsMissed += 1
                            ThisVis.Site.ISDirty = True
                        End If
                        ' A closed copy is kept only for a visitor chat that talked to this client
                        ' and was not just monitored, and only when intKeepClosedChatsForDays is
                        ' above zero.
                        If ThisVis.HasTalkedToMe And ClosedChats IsNot Nothing And Not ThisVis.Chat.IsMonitoredByMe AndAlso intKeepClosedChatsForDays > 0 And Not ThisVis.IsOtherOperator Then
                            ' When ClosedChats holds more than intKeepClosedChatsMaximum entries,
                            ' one is dropped first through Remove(0), which takes whichever entry
                            ' the dictionary enumerates first. With a maximum of 50 and 51 stored,
                            ' one is removed before the new one is added, leaving 51 again.
                            If ClosedChats.Count > intKeepClosedChatsMaximum Then ClosedChats.Remove(0)

                            ThisVis.Site.PreviousChatsTodaySetForReload()
                            ' The entry, its chat, and the chat's visitor and visit detail each go
                            ' through their own Clone call, and the cloned chat is then attached
                            ' to the cloned entry.
                            Dim NewVis = ThisVis.Clone
                            Dim NewChat = ThisVis.Chat.Clone
                            If NewChat.Visitor IsNot Nothing Then
                                NewChat.Visitor = ThisVis.Chat.Visitor.Clone
                            End If
                            If NewChat.ChatVisitDetail IsNot Nothing Then
                                NewChat.ChatVisitDetail = ThisVis.Chat.ChatVisitDetail.Clone
                            End If

                            NewVis.Chat = NewChat
                            NewVis.HasTalkedToMe = True
                            ' IsRemoved must be False on the copy, because ClosedChats is another
                            ' ChattingVisitors whose FindForRemove would otherwise pick the copy
                            ' up for deletion in its own RemoveOld.
                            NewVis.IsRemoved = False
                            NewVis.IsDirty = False
                            NewVis.VideoChatActive = False
                            NewVis.Chat.IsClosed = True
                            NewVis.Chat.IsClosing = False
                            NewVis.Chat.IsMonitoredByMe = False
                            NewVis.ClosedDate = ThisVis.CurrentTime
                            NewVis.CannedResponsesOpen = False
                            NewVis.MonitoredByName = ""
                            ' #12:00:00 AM# is the default Date value, meaning the field was never
                            ' set. An unset finish becomes the current time and an unset start
                            ' becomes the entry's StartDate. Then a finish not after the start, or
                            ' a close before the start, is replaced with the current time. For
                            ' example, StartDate 10:00 with no DateStarted and a DateFinished of
                            ' 09:58 gives DateStarted 10:00 and DateFinished now.
                            If NewVis.Chat.DateFinished = #12:00:00 AM# Then NewVis.Chat.DateFinished = ThisVis.CurrentTime
                            If NewVis.Chat.DateStarted = #12:00:00 AM# Then NewVis.Chat.DateStarted = NewVis.StartDate
                            If NewVis.Chat.DateFinished <= NewVis.Chat.DateStarted Then NewVis.Chat.DateFinished = ThisVis.CurrentTime
                            If NewVis.ClosedDate < NewVis.StartDate Then NewVis.ClosedDate = ThisVis.CurrentTime
                            ClosedChats.Add(NewVis)
                        End If
                    End If
                    If Remove(ThisVis.ChatUID) Then
                        ThisVis = FindForRemove()
                    Else
                        ThisVis = Nothing
                    End If
                Loop While ThisVis IsNot Nothing
            End If

        Catch
            SystemError("colChattingVisitors.RemoveMarkedForRemove")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first IsRemoved entry in enumeration order, or Nothing. Each call rescans from
    ''' the start, so removing k entries takes k full scans.
    ''' </summary>
    Private Function FindForRemove() As clsChattingVisitor
        Try
            For Each Kvp In Dictionary
                If Kvp.Value.IsRemoved Then Return Kvp.Value
            Next
            Return Nothing
        Catch
            SystemError("colChattingVisitors.FindForRemove")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks entries whose ClosedDate lies more than intKeepClosedChatsForDays calendar days before
    ''' today, then removes every flagged entry, including any flagged earlier. DateDiff by Day
    ''' counts date boundaries, so with a keep period of 7 an entry closed 8 days ago goes and one
    ''' closed 7 days ago stays. A ClosedDate still at the default Date counts as centuries old and
    ''' is removed. Returns True if anything was removed.
    ''' </summary>
    Public Function RemoveOld() As Boolean
        Dim ThisVis As clsChattingVisitor
        Try
            For Each Kvp In Dictionary
                If DateDiff(DateInterval.Day, Kvp.Value.ClosedDate, Now.Date) > intKeepClosedChatsForDays Then Kvp.Value.IsRemoved = True
            Next
            ThisVis = FindForRemove()
            If ThisVis IsNot Nothing Then
                Do
                    RemoveOld = True
                    If Remove(ThisVis.ChatUID) Then
                        ThisVis = FindForRemove()
                    Else
                        ThisVis = Nothing
                    End If
                Loop While ThisVis IsNot Nothing
            End If
            Return RemoveOld
        Catch
            SystemError("colChattingVisitors.RemoveOld")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a full transcript on the matching entry. A header with a colon after its first
    ''' character is split on colons, and its fourth field is the ChatUID, so "a:b:c:UID" gives UID;
    ''' a header with fewer than four fields throws, and the Catch returns Nothing. Any other header
    ''' is read as a connection and matched through ActiveChatFromConnection. The chat is then tied
    ''' to the entry's site, and contact and survey matching run.
    ''' </summary>
    Public Function UpdateCurrentChat(ByVal Header As String, ByRef Text As String) As clsChattingVisitor
        ' Comprised of lines of chat data
        'ok for all coz department has been selected
        Try
            Dim ChatUID As String
            Dim ThisVis As clsChattingVisitor
            If Header.IndexOf(":") > 0 Then
                ChatUID = Split(Header, ":")(3)
                ThisVis = ChattingVisitorFromChatUID(ChatUID)
            Else
                ThisVis = ActiveChatFromConnection(Header.IntFromString)
            End If
            If ThisVis IsNot Nothing Then
                ThisVis.Chat.ChatData = Text
                ThisVis.Chat.Site = ThisVis.Site
                MatchSurveyToContact(ThisVis)
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateCurrentChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills an empty ContactEmail from the chat, trying LeftMessageEmail first, then
    ''' LastEmailFromSurvey if that is non-empty, and otherwise LastEmailExtracted. An existing
    ''' email is kept. The pre-chat survey is matched against the entry in either case.
    ''' </summary>
    Private Sub MatchSurveyToContact(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If ThisChattingVisitor.ContactEmail.Length = 0 Then
                ThisChattingVisitor.ContactEmail = ThisChattingVisitor.Chat.LeftMessageEmail
                If ThisChattingVisitor.ContactEmail.Length = 0 Then
                    If ThisChattingVisitor.Chat.LastEmailFromSurvey.Length > 0 Then
                        ThisChattingVisitor.ContactEmail = ThisChattingVisitor.Chat.LastEmailFromSurvey
                    Else
                        ThisChattingVisitor.ContactEmail = ThisChattingVisitor.Chat.LastEmailExtracted
                    End If

                End If
            End If
            ThisChattingVisitor.Chat.PreChatSurvey.MatchSurveyToContact(ThisChattingVisitor)

        Catch
            SystemError("colChattingVisitors.MatchSurveyToContact")
        End Try
    End Sub

    ''' <summary>
    ''' Parses the wrap-up XML into the chat and copies the resulting settings onto the site's
    ''' ChatWrapUp with ReceivedFromServer set. ChatAccepted checks that flag and copies the site
    ''' settings into each chat accepted later, so one wrap-up message configures later chats on the
    ''' same site. Header is a String converted implicitly to the Integer connection; a non-numeric
    ''' header throws and gives Nothing.
    ''' </summary>
    Public Function UpdateChatWrapUp(ByVal Header As String, ByVal Text As String) As clsChattingVisitor
        ' Comprised of xml
        Try
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromConnection(Header)
            If ThisVis IsNot Nothing Then
                ThisVis.Chat.WrapUp.XML = Text
                If ThisVis.Site IsNot Nothing Then
                    With ThisVis.Site.ChatWrapUp
                        .ReceivedFromServer = True
                        .Required = ThisVis.Chat.WrapUp.Required
                        .Enabled = ThisVis.Chat.WrapUp.Enabled
                        .IsXML = ThisVis.Chat.WrapUp.IsXML
                        .Message = ThisVis.Chat.WrapUp.Message
                        .Options = ThisVis.Chat.WrapUp.Options
                        .Show = ThisVis.Chat.WrapUp.Show
                        .Type = ThisVis.Chat.WrapUp.Type
                    End With
                End If
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateChatWrapUp")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses one tab-separated chat record and creates or updates its entry; fields are counted
    ''' from zero. In the older layout, ChatUID is field 9 and field 5 holds either "Q:" plus a
    ''' queue position or the assigned operator connection. In the newer layout, ChatUID is field
    ''' 10, queue position and assigned connection are fields 5 and 6, and sentiment, location and
    ''' channel follow from field 14. A record with an empty ChatUID, or too few fields, gives
    ''' Nothing, and Update then treats that chat as gone.
    ''' </summary>
    Public Function UpdateChatter(ByRef Sites As dctSites, ByRef Text As String, Optional ByVal IsNewFormat As Boolean = False) As clsChattingVisitor
        ' Comprised of Tab Spaced values - reorder now updated
        'ok for all coz department has been selected
        Try
            Dim ChatUID As String
            Dim Elements() As String
            Dim LastReceived As Integer
            ' String.Split keeps empty fields, so field positions stay fixed even when a value is
            ' empty.
            Elements = Text.Split(vbTab)
            If Not IsNewFormat Then
                ChatUID = Elements(9)
            Else
                ChatUID = Elements(10)
            End If
            ' LastReceived stays 0 unless field 4 is shorter than eight characters: "45" gives 45,
            ' while a value eight or more characters long leaves 0. The dates below read field 4
            ' directly, so only the later assignment of SecondsSinceLast from LastReceived is
            ' affected.
            If Elements(4).Length < 8 Then LastReceived = Elements(4).IntFromString


            If ChatUID.Length = 0 Then Return Nothing
            Dim NewVisitor As Boolean
            ' An existing entry is updated in place. A new one is added to Dictionary only at the
            ' end of this method, after all its fields are filled in.
            Dim ThisVis As clsChattingVisitor = Me(ChatUID)

            If ThisVis Is Nothing Then
                ThisVis = New clsChattingVisitor(MyServer)
                ThisVis.ChatUID = ChatUID
                ThisVis.LastDateNow = Now
                ThisVis.LastCEV = Text
                NewVisitor = True
            Else
                ThisVis.LastCEV = Text
            End If


            With ThisVis
                If Not IsNewFormat Then
                    .Connection = Elements(0).IntFromString
                    .IPAddress = Elements(1)
                    .VisitorName = Elements(2)
                    ' %20 is decoded only when it first appears after the first character, so a
                    ' name that begins with %20 is left unchanged.
                    If .VisitorName.IndexOf("%20") > 0 Then .VisitorName = .VisitorName.Replace("%20", " ")
                    .Domain = Elements(3)
                    ' Site is looked up by domain on every update. An unknown domain gives
                    ' Nothing, and SiteReceived fills it in once that site arrives.
                    .Site = Sites.SiteFromDomain(.Domain)
                    ' Older layout: "Q:3" means third in the queue and unassigned; any other value
                    ' is the assigned operator connection, with queue position 0.
                    If Mid(Elements(5), 1, 2) = "Q:" Then
                        .QueuePosition = Mid(Elements(5), 3).IntFromString
                        .TalkingToConnection = 0
                    Else
                        .TalkingToConnection = Elements(5).IntFromString
                        .QueuePosition = 0
                    End If
                    ' For unassigned or new chats, LastDateNow is set back by the server's
                    ' seconds-since-last, so 45 gives a time 45 seconds ago. Assigned chats keep
                    ' the LastDateNow from earlier updates. ChattingVisitorFromOldestWaiting
                    ' orders waiting chats by this value.
                    If .TalkingToConnection = 0 Or NewVisitor Then
                        .SecondsSinceLast = Elements(4).IntFromString
                        .LastDateNow = DateAdd(DateInterval.Second, -.SecondsSinceLast, Now)
                    End If
                    If NewVisitor Then
                        ' clsServer Date Now may be different from local PC date now
                        .StartDate = DateAdd(DateInterval.Second, -.SecondsSinceLast, .CurrentTime)
                        If .Site IsNot Nothing Then
                            ' A new chat whose LastReceived is already above the site's
                            ' ChatSLAWarning, or above 30 when the site is unknown, gets
                            ' Notified30 set straight away.
                            If LastReceived > .Site.ChatSLAWarning Then .Notified30 = True
                        Else
                            If LastReceived > 30 Then .Notified30 = True
                        End If
                    End If
                    ' SecondsSinceLast is replaced by LastReceived only after the dates above were
                    ' computed from the raw field.
                    .SecondsSinceLast = LastReceived
                    .Department = Elements(6)
                    .Language = Elements(7)
                    .Translating = Elements(8).BoolFromString
                    ' Older layout: the name in field 10 is taken only for chats not in the queue.
                    If .QueuePosition = 0 Then .MonitoredByName = Elements(10)
                    .WantsSkills = Elements(11)
                    .VisitorUsername = Elements(12)
                    .IsOtherOperator = False
                    ' An assigned chat is marked as started. An unassigned one has its closed,
                    ' closing, finished and typing flags cleared, so it carries none of them after
                    ' this update.
                    If .TalkingToConnection > 0 Then
                        If .Chat IsNot Nothing Then .Chat.HasStartedChatting = True
                        'Otherwise leave the previous, as per talking to connection
                    Else
                        If .Chat IsNot Nothing Then
                            .Chat.IsOtherOperator = False
                            .Chat.IsClosed = False
                            .Chat.IsClosing = False
                            .Chat.IsFinishedByVisitor = False
                            .Chat.IsVisitorTyping = False
                        End If
                    End If

                    ' The web visitor record is looked up once, by IP and visitor user name on the
                    ' entry's site, and only while the chat has none. Country, city and
                    ' organisation are copied from it only when Location is empty; the older
                    ' layout does not set Location itself.
                    If .Chat IsNot Nothing Then
                        If .Chat.Visitor Is Nothing Then

                            If .Site IsNot Nothing Then

                                .Chat.Visitor = .Site.Visitors.VisitorFromIP(.IPAddress, .VisitorUsername)
                                If .Chat.Visitor IsNot Nothing Then
                                    If .Location.Length = 0 Then
                                        .LocationCountry = .Chat.Visitor.CountryName
                                        .LocationCity = .Chat.Visitor.City
                                        .LocationOrganization = .Chat.Visitor.OrganisationName
                                    End If
                                End If

                            End If

                        End If
                    End If
                Else
                    ' Newer layout: QueuePosition and TalkingToConnection come from separate
                    ' fields, so a record can carry both. MonitoredByName is taken whatever the
                    ' queue position.
                    .Connection = Elements(0).IntFromString
                    .IPAddress = Elements(1)
                    .VisitorName = Elements(2)
                    If .VisitorName.IndexOf("%20") > 0 Then .VisitorName = .VisitorName.Replace("%20", " ")
                    .Domain = Elements(3)
                    .Site = Sites.SiteFromDomain(.Domain)
                    .QueuePosition = Elements(5).IntFromString
                    .TalkingToConnection = Elements(6).IntFromString
                    If .TalkingToConnection = 0 Or NewVisitor Then
                        .SecondsSinceLast = Elements(4).IntFromString
                        ' DateAdd with "s" is the string form of the seconds interval used in the
                        ' older branch, so both layouts compute LastDateNow and StartDate the same
                        ' way.
                        .LastDateNow = DateAdd("s", -.SecondsSinceLast, Now)
                    End If
                    If NewVisitor Then
                        ' clsServer Date Now may be different from local PC date now
                        .StartDate = DateAdd("s", -.SecondsSinceLast, .CurrentTime)
                        If .Site IsNot Nothing Then
                            If LastReceived > .Site.ChatSLAWarning Then .Notified30 = True
                        Else
                            If LastReceived > 30 Then .Notified30 = True
                        End If
                    End If
                    .SecondsSinceLast = LastReceived
                    .Department = Elements(7)
                    .Language = Elements(8)
                    .Translating = Elements(9).BoolFromString
                    .MonitoredByName = Elements(11)
                    .WantsSkills = Elements(12)
                    .VisitorUsername = Elements(13)
                    .SentimentScoreServer = Elements(14).IntFromString
                    .Location = Elements(15)
                    .Channel = ToStringFromArray(Elements, 16)
                    .IsOtherOperator = False
                    If .TalkingToConnection > 0 Then
                        If .Chat IsNot Nothing Then .Chat.HasStartedChatting = True
                        'Otherwise leave the previous, as per talking to connection
                    Else
                        If .Chat IsNot Nothing Then
                            .Chat.IsOtherOperator = False
                            .Chat.IsClosed = False
                            .Chat.IsClosing = False
                            .Chat.IsFinishedByVisitor = False
                            .Chat.IsVisitorTyping = False
                        End If

                    End If

                    If .Chat IsNot Nothing Then
                        If .Chat.Visitor Is Nothing Then
                            If .Site IsNot Nothing Then

                                .Chat.Visitor = .Site.Visitors.VisitorFromIP(.IPAddress, .VisitorUsername)
                                If .Chat.Visitor IsNot Nothing Then
                                    If .Location.Length = 0 Then
                                        .LocationCountry = .Chat.Visitor.CountryName
                                        .LocationCity = .Chat.Visitor.City
                                        .LocationOrganization = .Chat.Visitor.OrganisationName
                                    End If
                                End If


                            End If
                        End If
                    End If

                End If
            End With
            If NewVisitor Then
                Add(ThisVis)
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateChatter")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Links a newly received site to entries whose Site is still Nothing, as UpdateChatter leaves
    ''' it when SiteFromDomain finds no site. Matching is by domain, and entries that already have a
    ''' site are left alone. Returns True when at least one entry was linked.
    ''' </summary>
    Public Function SiteReceived(ByVal ThisSite As clsSite) As Boolean
        'ok for all coz department has been selected
        Try
            Dim Ret As Boolean
            For Each Kvp In Dictionary
                If Kvp.Value.Site Is Nothing Then
                    If Kvp.Value.Domain = ThisSite.Domain Then
                        Kvp.Value.Site = ThisSite
                        Ret = True
                    End If
                End If
            Next
            Return Ret
        Catch
            SystemError("colChattingVisitors.SiteReceived")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the active chat named by the first colon field. The text is split into at most
    ''' three parts, so the third part keeps any further colons.
    ''' </summary>
    Public Function ChatTransfer(ByVal Text As String, Optional ByVal QueueIt As Boolean = True) As clsChattingVisitor
        Try
            Dim Elements() As String = Text.Split(":".ToCharArray(), 3)
            Dim [CType] As String = Elements(2)
            Dim OldVis As clsChattingVisitor = ActiveChatFromConnection(Elements(0).IntFromString)
            Dim NewUser As clsConnectedUser = MyServer.ConnectedUsers.ConnectedUserFromConnection(Elements(1).IntFromString)
            ' When the chat is not active or not yet present and QueueIt is True, the raw text is
            ' queued on the server. Update replays it once, with QueueIt False, after applying the
            ' next list, so the replay cannot queue it again.
            If OldVis Is Nothing Then
                If QueueIt Then MyServer.TransferQueue.Add(New clsTransferQueue(Text))
            End If
            Return OldVis
        Catch
            SystemError("colChattingVisitors.ChatTransferRequest")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Text is the connection, then the supervisor name, split on colons; a name containing a colon
    ''' is cut at that colon. For the active chat with that connection, a finishing line naming the
    ''' supervisor is appended. The chat is then set as finished, not waiting and acquired, with
    ''' DateFinished at the entry's CurrentTime.
    ''' </summary>
    Public Function ChatAquired(ByVal Text As String) As clsChattingVisitor
        Try
            Dim Elements() As String = Text.Split(":")
            Dim ThisVis As clsChattingVisitor
            Dim Connection As Integer = Elements(0).IntFromString
            Dim SupervisorName As String = Elements(1)
            ThisVis = ActiveChatFromConnection(Connection)
            If ThisVis IsNot Nothing Then
                With ThisVis
                    Dim NewLine As New clsChatLine(.CurrentTime)
                    NewLine.Text = "Chat has been aquired by " & SupervisorName
                    NewLine.IsFinish = True
                    .Chat.ChatLines.Add(NewLine)
                    ' This is the same finished flag UpdateMessage sets when the visitor leaves.
                    .Chat.IsFinishedByVisitor = True
                    .Chat.IsWaitingForResponse = False
                    .Chat.IsVisitorTyping = False
                    .Chat.DateFinished = .CurrentTime
                    .Chat.PreviewMessage = ""
                    .Chat.ChatWaitingForOperator = False
                    .Chat.IsChatWasAquired = True
                End With
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.ChatAquired")
            Return Nothing
        End Try
    End Function

    Public Function TypingStatus(ByVal CMD As String, ByVal Text As String) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor = Nothing
            Dim Connection As Integer
            Dim i As Integer = InStr(Text, ":")
            If i > 0 Then
                Connection = Mid(Text, 1, i - 1).IntFromString
                Text = Mid(Text, i + 1)
            Else
                Connection = Text.IntFromString
            End If
            Select Case CMD
                Case "@1", "@M1"
                    ThisVis = ActiveChatFromConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsVisitorTyping = True
                Case "@0", "@M0"
                    ThisVis = ActiveChatFromConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsVisitorTyping = False
                Case "@C1"
                    ThisVis = ChattingVisitorFromOperatorConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsOtherOperatorTyping = True
                Case "@C0"
                    ThisVis = ChattingVisitorFromOperatorConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsOtherOperatorTyping = False
                Case "@MC1"
                    ThisVis = ChattingVisitorMonitoredFromOperatorConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsOtherOperatorTyping = True
                Case "@MC0"
                    ThisVis = ChattingVisitorMonitoredFromOperatorConnection(Connection)
                    If ThisVis IsNot Nothing Then ThisVis.Chat.IsOtherOperatorTyping = False
            End Select
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.TypingStatus")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a chat from the first colon field. TryParse leaves the connection at 0 for a
    ''' non-numeric field, and StartChat then looks for an active chat with connection 0.
    ''' </summary>
    Public Function AutoAcceptChat(ByVal msg As String) As clsChattingVisitor
        Try
            Dim conn As Integer
            Dim data() As String = msg.Split(":")
            Integer.TryParse(data.First, conn)
            Return StartChat(conn)
        Catch
            SystemError("colChattingVisitors.AutoAcceptChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies this client's acceptance of a chat. Text is ChatUID, skills and chat URL separated
    ''' by colons, and only the first two colons split it: "U1:3,5:a:b" gives ChatUID "U1", skills
    ''' "3,5" and URL "a:b". Without a second colon, skills and URL stay empty. A colon in first
    ''' position, or no colon at all, leaves ChatUID empty and returns Nothing. Mid is one-based, so
    ''' Mid(Text, 1, i) with the zero-based index i yields the text before the colon, and Mid(Text,
    ''' i + 2) the text after it.
    ''' </summary>
    Public Function ChatAccepted(ByVal Text As String) As clsChattingVisitor
        Try
            ' Connection = Header
            Dim ChatUID As String = ""
            Dim SkillsRequired As String = ""
            Dim ChatURL As String = ""
            Dim i As Integer = Text.IndexOf(":")
            If i > 0 Then
                ChatUID = Mid(Text, 1, i)
                Text = Mid(Text, i + 2)
                i = Text.IndexOf(":")
                If i <> -1 Then
                    SkillsRequired = Mid(Text, 1, i)
                    Text = Mid(Text, i + 2)
                    ChatURL = Text
                End If
            End If
            If ChatUID.Length = 0 Then Return Nothing
            Dim ThisVis As clsChattingVisitor
            ThisVis = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing AndAlso ThisVis.Chat IsNot Nothing Then
                With ThisVis.Chat
                    .Connection = ThisVis.Connection
                    .ChatUID = ChatUID
                    .ChatURL = ChatURL
                    .IPAddress = ThisVis.IPAddress
                    .Language = ThisVis.Language
                    .Translation = ThisVis.Translating
                    .Username = ThisVis.VisitorUsername
                    .DateStarted = ThisVis.CurrentTime
                    .CurrentOperatorLastKeyPress = Now
                    .CurrentOperator = MyServer.ServerLicence.MyName.Trim
                    .CurrentOperatorTypedText = ""
                    .VisitorName = ThisVis.VisitorName
                    .HasStartedChatting = True
                    .IsOperatorTyping = False
                    .IsMonitoredByMe = False
                    .VisitDetailRequestedCount = 0

                    ' Translation is switched off unless the site has it active, and also when
                    ' there is no site at all. Wrap-up settings are copied only once the site has
                    ' received them through UpdateChatWrapUp.
                    If ThisVis.Site IsNot Nothing Then
                        .SiteKey = ThisVis.Site.SiteKey
                        .Site = ThisVis.Site
                        .Domain = ThisVis.Site.Domain
                        If Not ThisVis.Site.TranslationActive Then
                            If .Translation Then
                                .Translation = False
                            End If

                        End If
                        If .Site.ChatWrapUp.ReceivedFromServer Then
                            .WrapUp.Enabled = .Site.ChatWrapUp.Enabled
                            .WrapUp.Required = .Site.ChatWrapUp.Required
                            .WrapUp.IsXML = .Site.ChatWrapUp.IsXML
                            .WrapUp.Message = .Site.ChatWrapUp.Message
                            .WrapUp.Options = .Site.ChatWrapUp.Options
                            .WrapUp.Show = .Site.ChatWrapUp.Show
                            .WrapUp.Type = .Site.ChatWrapUp.Type
                            .WrapUp.ReceivedFromServer = True
                        End If
                    Else
                        .Translation = False
                    End If
                End With

                ThisVis.RequiredSkillIDs = SkillsRequired
                ' Setting TalkingToConnection to this client's connection is what brings the chat
                ' into CountMyActiveChats and the wrap-up counts.
                ThisVis.TalkingToConnection = MyServer.ServerLicence.MyConnection
                Return ThisVis
            End If
            Return Nothing
        Catch
            SystemError("colChattingVisitors.ChatAccepted")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Adds a line marked Whispered to an active visitor chat, using the operator name from the
    ''' second colon field of Text. A Text without a colon throws on Elements(1) once the chat is
    ''' found, and the call gives Nothing.
    ''' </summary>
    Public Function ChatWhisperReceived(ByVal Text As String, ByVal Message As String) As clsChattingVisitor
        ' Text is Connection : Operator
        ' Message is the Message
        Try
            Dim Elements() As String = Text.Split(":")
            Dim Connection As Integer = Elements(0).IntFromString
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection)
            If ThisVis IsNot Nothing Then
                Dim ThisLine As New clsChatLine(ThisVis.CurrentTime)
                ThisLine.Text = Message
                ThisLine.OperatorName = Elements(1)
                ThisLine.Whispered = True
                ThisVis.Chat.ChatLines.Add(ThisLine)
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.ChatWhisperReceived")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives an active, unassigned visitor chat a fresh clsChat and clears its listen lines. An
    ''' assigned chat is returned unchanged. An inactive chat, or an unassigned one with no Site,
    ''' gives Nothing. The new chat starts at the entry's CurrentTime with this client's name as
    ''' CurrentOperator; TalkingToConnection itself is not changed here.
    ''' </summary>
    Public Function StartChat(ByVal Connection As Integer) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection)
            If ThisVis IsNot Nothing Then
                If Not ThisVis.Chat.IsActive Then Return Nothing
                If ThisVis.TalkingToConnection = 0 Then
                    ThisVis.ChatListenLines.Clear()
                    Dim ThisChat As clsChat
                    With ThisVis
                        Dim ThisSite As clsSite = .Site
                        If ThisSite Is Nothing Then
                            Return Nothing
                        End If
                        ' The fresh clsChat replaces the old chat object entirely, so lines the
                        ' old object held are no longer reached through the entry.
                        ThisChat = New clsChat(ThisVis, MyServer)
                        ThisChat.Connection = Connection
                        ThisChat.Domain = ThisSite.Domain
                        ThisChat.ChatUID = ThisVis.ChatUID
                        ThisChat.IPAddress = ThisVis.IPAddress
                        ThisChat.Language = ThisVis.Language
                        ThisChat.Translation = ThisVis.Translating
                        ThisChat.Username = ThisVis.VisitorUsername
                        ThisChat.VisitorName = ThisVis.VisitorName
                        ThisChat.IsOperatorTyping = False
                        ThisChat.IsChatWasAquired = False
                        ThisChat.CurrentOperator = MyServer.MyConnectedUser.MyName.Trim()
                        ThisChat.CurrentOperatorLastKeyPress = Now
                        ThisChat.CurrentOperatorTypedText = ""
                        ThisChat.DateStarted = ThisVis.CurrentTime
                        ThisChat.VisitDetailRequestedCount = 0
                        ThisChat.ChatLines.Clear()

                        ThisVis.Chat = ThisChat
                    End With

                End If
                Return ThisVis
            Else
                Return Nothing
            End If
        Catch
            SystemError("colChattingVisitors.StartChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only flags the entry and its chat as removed; the entry stays in Dictionary until
    ''' RemoveMarkedForRemove runs, for example from the next Update. If this client was talking to
    ''' the visitor, the chat is also closed with finish times at CurrentTime and its typing,
    ''' waiting and preview state cleared. The copy RemoveMarkedForRemove makes for ClosedChats then
    ''' carries those values.
    ''' </summary>
    Public Function RemoveChat(ByVal ChatUID As String) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing Then
                ' FindForRemove checks only the entry's own IsRemoved, not the chat's.
                ThisVis.IsRemoved = True
                ThisVis.Chat.IsRemoved = True
                If ThisVis.TalkingToMe Then
                    ThisVis.ClosedDate = ThisVis.CurrentTime
                    ThisVis.Chat.DateFinished = ThisVis.CurrentTime
                    ThisVis.Chat.IsClosed = True
                    ThisVis.Chat.IsFinishedByVisitor = True
                    ThisVis.Chat.IsVisitorTyping = False
                    ThisVis.Chat.IsWaitingForResponse = False
                    ThisVis.Chat.IsOperatorTyping = False
                    ThisVis.Chat.PreviewMessage = ""
                End If
                Return ThisVis
            Else
                Return Nothing
            End If
        Catch
            SystemError("colChattingVisitors.EndChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a finish line saying the operator has left, but only when this client is monitoring the
    ''' chat and has not requested to acquire it. The text is the HasLeftTheConversation string with
    ''' the operator's name put in by ReplaceValues.
    ''' </summary>
    Public Function OperatorEndedMonitoring(ByVal Text As String) As clsChattingVisitor
        ' Connection
        Try
            Dim ThisVis As clsChattingVisitor
            Dim Elements() As String = Text.Split(":")
            Dim Connection As Integer = Elements(0).IntFromString
            ThisVis = ActiveChatFromConnection(Connection)
            If ThisVis IsNot Nothing AndAlso (ThisVis.Chat.IsMonitoredByMe And Not ThisVis.Chat.IsChatAquireRequested) Then
                Dim ThisLine As New clsChatLine(ThisVis.CurrentTime)
                Dim MonitorStopText As String = TextStrings.HasLeftTheConversation
                ThisLine.OperatorName = ThisVis.TalkingToName
                MonitorStopText = TextStrings.ReplaceValues(MonitorStopText, ThisLine.OperatorName, "", "")
                ThisLine.IsOperator = True
                ThisLine.IsFinish = True ' to detect when user has stopped montoring
                ThisLine.Text = MonitorStopText
                ThisVis.Chat.ChatLines.Add(ThisLine)
            End If

            Return ThisVis
        Catch
            SystemError("colChattingVisitors.OperatorEndedMonitoring")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The score is stored on the matching entry when it exists. A header with fewer than three
    ''' colon fields throws and gives Nothing.
    ''' </summary>
    Public Function UpdateServerScoredSentiment(ByVal Header As String) As clsChattingVisitor
        Try
            ' CMD:ChatUID:score
            Dim Parts() As String
            Parts = Header.Split(":")
            Dim ChatUID As String = Parts(1)
            Dim SentimentScoreServer As Integer = Parts(2).IntFromString
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing Then ThisVis.SentimentScoreServer = SentimentScoreServer
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateServerScoredSentiment")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The fifth colon field of the header, trimmed, is the ChatUID. The XML goes to the pre-chat
    ''' survey by default, or to the post-chat survey when PostChat is True, through the ClientXML
    ''' property, which also receives the entry.
    ''' </summary>
    Public Function UpdateSurvey(ByVal Header As String, ByRef XMLText As String, Optional ByVal PostChat As Boolean = False) As clsChattingVisitor
        Try
            Dim Elements() As String
            Dim ChatUID As String
            Dim ThisVis As clsChattingVisitor
            'CurrentChat[connection:IP:AppId:User:ChatUID]
            Dim ThisXML As New clsXML
            Elements = Header.Split(":")
            ChatUID = Elements(4).Trim()
            ThisVis = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing Then

                If Not PostChat Then
                    ' PreChat 
                    ThisVis.Chat.PreChatSurvey.ClientXML(ThisVis) = XMLText
                Else
                    ' PostChat 
                    ThisVis.Chat.PostChatSurvey.ClientXML(ThisVis) = XMLText
                End If
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateSurvey")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stores the preview message and the local time it arrived, for an active visitor chat that
    ''' has a chat object.
    ''' </summary>
    Public Function UpdatePreview(ByVal Connection As String, ByVal Message As String) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection.IntFromString)
            If ThisVis Is Nothing Then Return Nothing
            If ThisVis.Chat Is Nothing Then Return Nothing
            ThisVis.Chat.PreviewMessage = Message
            ThisVis.Chat.PreviewReceived = Now
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdatePreview")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds a link line for a file the visitor uploaded. A tab-separated Text gives the file name,
    ''' then the full path. Otherwise Text is a server path: if it starts with a slash and the
    ''' site's domain, everything up to the last slash is dropped. The path is then built under the
    ''' chat's download URL in uploads/, and the display name drops everything up to and including
    ''' the first underscore. With domain d, "/d/77_report.pdf" gives the path ChatDownloadURL plus
    ''' "uploads/77_report.pdf" and the name "report.pdf".
    ''' </summary>
    Public Function UpdateFileUpload(ByVal Connection As String, ByVal Text As String) As clsChattingVisitor
        ' Connection
        Try
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection.IntFromString)
            Dim Filename As String
            Dim FilePath As String
            If ThisVis Is Nothing Then Return Nothing
            Dim i As Integer = Text.IndexOf(vbTab)
            If i > 0 Then
                Filename = Mid(Text, 1, i)
                FilePath = Mid(Text, i + 2)

            Else
                ' Skip over the domain
                If Mid(Text, 1, ThisVis.Site.Domain.Length + 1) = "/" & ThisVis.Site.Domain Then
                    i = Text.LastIndexOf("/")
                    Text = Mid(Text, i + 2)
                End If
                FilePath = ThisVis.ChatDownloadURL & "uploads/" & Text
                Filename = Text
                i = Filename.IndexOf("_")
                If i > 0 Then
                    Filename = Mid(Filename, i + 2)
                End If
            End If


            ThisVis.Chat.AddLineLinkFromVisitor(Filename, FilePath)
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateFileUpload")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Handles a line for an active chat. A Suggest tag is stripped from the message and kept as
    ''' the latest server suggestion, with its Attachment tag split out. An OnDemandField tag names
    ''' a survey field; the rest of the message becomes that field's value, and the line added is
    ''' the value after AddOrUpdate. Server messages skip all of this and are added through
    ''' AddLineServerMessage.
    ''' </summary>
    Public Function UpdateMessage(ByVal Connection As String, ByVal Message As String, Optional ByVal ServerMessage As Boolean = False) As clsChattingVisitor
        Try
            Dim ConnectionID As Integer = Connection.IntFromString
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(ConnectionID)
            If ThisVis IsNot Nothing Then
                If Not ServerMessage Then
                    Dim SuggestedResponses As String
                    SuggestedResponses = Message.ExtractTag("Suggest")
                    If SuggestedResponses.Length > 0 Then
                        ThisVis.Chat.LastServerSuggestionAttachment = SuggestedResponses.ExtractTag("Attachment")
                        SuggestedResponses = SuggestedResponses.RemoveTag("Attachment")
                        Message = Message.RemoveTag("Suggest")
                        ThisVis.Chat.LastServerSuggestion = SuggestedResponses
                    End If

                    Dim OnDemand As String = Message.ExtractTag("OnDemandField")
                    If OnDemand.Length > 0 Then
                        ' should only be one...
                        Message = Message.RemoveTag("OnDemandField")
                        Dim srNM As New clsSurveyResult
                        srNM.FieldName = OnDemand
                        srNM.FieldValue = Message
                        ThisVis.Chat.PreChatSurvey.AddOrUpdate(srNM)
                        Message = srNM.FieldValue
                    End If

                    ' ChatWaitingForOperator is set for each visitor line, and cleared again below
                    ' only when the message ends the chat.
                    ThisVis.Chat.AddLine(Message, False)
                    ThisVis.Chat.ChatWaitingForOperator = True
                    ' Either of these two texts, compared in lower case, ends the chat from the
                    ' visitor's side. Any other line on a chat assigned to this client sets
                    ' HasTalkedToMe, which RemoveMarkedForRemove needs before it keeps a closed
                    ' copy.
                    If Message.ToLower = "visitor has left the conversation." Or Message.ToLower = "chat has been aquired by admin or supervisor." Then
                        ThisVis.Chat.IsFinishedByVisitor = True
                        ThisVis.Chat.IsVisitorTyping = False
                        ThisVis.Chat.DateFinished = ThisVis.CurrentTime
                        ThisVis.Chat.PreviewMessage = ""
                        ThisVis.Chat.ChatWaitingForOperator = False
                    Else
                        If ThisVis.TalkingToMe Then
                            ThisVis.HasTalkedToMe = True
                        End If
                    End If
                    ' so it can be set straight away
                    If ThisVis.ContactEmail.Length = 0 Then
                        ThisVis.ContactEmail = ThisVis.Chat.LastEmailExtracted
                    End If

                Else
                    ThisVis.Chat.AddLineServerMessage(Message)
                End If
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateMessage")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces an operator line with its translated form. The message without its translated tag,
    ''' trimmed and lower-cased, is compared with each operator line that has no Translated text
    ''' yet. The first match is given the message as received and flagged IsUpdated. Returns Nothing
    ''' when no line matches, even though the chat exists.
    ''' </summary>
    Public Function UpdateMessageTranslated(ByVal Connection As String, ByVal Message As String) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor
            Dim ConnectionID As Integer = Connection.IntFromString
            ThisVis = ActiveChatFromConnection(ConnectionID)
            If ThisVis IsNot Nothing Then

                Dim Translatedfrom As String = Message.ExtractTag("translated")
                If Translatedfrom.Length > 0 Then

                    Dim TranslationClear As String = Message.RemoveTag("translated").Trim()
                    TranslationClear = TranslationClear.ToLower
                    For Each line In ThisVis.Chat.ChatLines
                        If line.IsOperator AndAlso (line.Text.ToLower.Trim = TranslationClear And line.Translated.Length = 0) Then
                            line.Text = Message
                            line.IsUpdated = True
                            Return ThisVis
                        End If
                    Next

                End If
            End If

            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateMessageTranslated")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Applies a server-side filter to an operator line. The original tag holds the text to look
    ''' for, and the message without that tag is the filtered text. The first operator line that
    ''' equals the original, ignoring case and surrounding spaces, is replaced whole. A line that
    ''' instead ends with the original has it replaced inside the line. At most one line is changed,
    ''' and Nothing is returned when none matches.
    ''' </summary>
    Public Function UpdateMessageFiltered(ByVal Connection As String, ByVal Message As String) As clsChattingVisitor
        Try
            Dim ConnectionID As Integer = Connection.IntFromString
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(ConnectionID)

            If ThisVis IsNot Nothing Then

                Dim Filtered As String = Message.ExtractTag("original")
                If Filtered.Length > 0 Then

                    Dim Updated As String = Message.RemoveTag("original")
                    For Each line In ThisVis.Chat.ChatLines
                        If line.IsOperator Then
                            If line.Text.ToLower.Trim = Filtered.ToLower.Trim Then
                                line.Text = Updated
                                line.IsUpdated = True
                                Return ThisVis
                            Else
                                If line.Text.ToLower.Trim.EndsWith(Filtered.ToLower.Trim) Then
                                    line.Text = line.Text.Replace(Filtered, Updated)
                                    line.IsUpdated = True
                                    Return ThisVis
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateMessageFiltered")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Receives a page of stored history for a chat with another operator, found by user name and
    ''' created without a cache load if needed. IsOtherOperatorLowestLineID of 0 marks the first
    ''' page, so existing lines are cleared first. Each non-empty LF-separated row holds ID, date,
    ''' text and operator flag, separated by tabs. An empty Data means there is no more history, and
    ''' IsOtherOperatorLoadedAllLines is set.
    ''' </summary>
    Public Function UpdateChatLinesForOperatorChat(ByRef Operators As dctConnectedUsers, ByVal UserName As String, ByVal Data As String) As clsChattingVisitor
        Try
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromOperatorUserName(UserName)
            Dim ThisOperator As clsConnectedUser = Operators.ConnectedUserFromUserName(UserName)
            ' An entry is created only when the user name belongs to a connected user; otherwise
            ' an unknown user name returns Nothing.
            If ThisVis Is Nothing AndAlso ThisOperator IsNot Nothing Then
                ThisVis = AddChatWithOperator(ThisOperator, True)
            End If
            If ThisVis Is Nothing Then Return Nothing
            If ThisVis.IsOtherOperatorLowestLineID = 0 Then
                ' make a new list because this is the first retreival
                ThisVis.Chat.ChatLines.Clear()
            End If

            If Data.Length > 0 Then
                Dim lines() As String = Data.Split(vbLf)
                Dim aline, tabs() As String
                Dim ID As Integer
                Dim ThisLine As clsChatLine
                Dim OperatorName As String = ThisVis.TalkingToName
                'ok for all coz has been transferred
                Dim moreLines As New List(Of clsChatLine)
                ' Rows are read from last to first, and the batch is inserted ahead of the
                ' existing lines. Rows with IDs 12, 11, 10 in Data therefore end up as 10, 11, 12
                ' at the top of the chat.
                For liner As Integer = lines.Count - 1 To 0 Step -1
                    aline = lines(liner)
                    If aline.Length > 0 Then
                        tabs = aline.Split(vbTab)
                        ID = tabs(0).IntFromString
                        ' Tracks the smallest ID seen: after a page with IDs 10 to 12 it is 10,
                        ' and a later page with IDs 7 to 9 lowers it to 7.
                        If ID < ThisVis.IsOtherOperatorLowestLineID Or ThisVis.IsOtherOperatorLowestLineID = 0 Then ThisVis.IsOtherOperatorLowestLineID = ID
                        ThisLine = New clsChatLine(Now)
                        ThisLine.Dated = tabs(1).DateFromString.ToLocalTime()
                        ThisLine.Text = tabs(2).DecodeTabsAndLf
                        ThisLine.IsOperator = tabs(3).BoolFromString
                        ThisLine.IsPreviousOperatorLine = True
                        If ThisLine.IsOperator Then
                            ThisLine.OperatorName = OperatorName
                        Else
                            ThisLine.VisitorName = ThisVis.VisitorName
                        End If
                        moreLines.Add(ThisLine)

                    End If
                Next
                If moreLines.Count > 0 Then ThisVis.Chat.ChatLines.InsertRange(0, moreLines)

            Else
                ThisVis.IsOtherOperatorLoadedAllLines = True

            End If

            Return ThisVis
        Catch
            SystemError("dctChattingVisitors.UpdateChatLinesForOperatorChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a message from another operator to the chat with them, creating the entry if this is
    ''' the first message. The sender's connected-user record is marked as chatting and awaiting a
    ''' reply even when no entry could be made. Suggest tags are handled as in UpdateMessage, and
    ''' the line is saved to the cache after it is added.
    ''' </summary>
    Public Function UpdateMessageFromOperatorChat(ByRef Operators As dctConnectedUsers, ByVal Connection As Integer, ByVal Message As String) As clsChattingVisitor
        ' Connection
        Try
            Dim ThisVis As clsChattingVisitor
            ' It will now be the Number of Operator
            ThisVis = ChattingVisitorFromOperatorConnection(Connection)
            Dim ThisUser As clsConnectedUser = Operators.ConnectedUserFromConnection(Connection)
            ' AddChatWithOperator is called with cache loading enabled, so the first live message
            ' also brings in earlier lines.
            If ThisVis Is Nothing AndAlso ThisUser IsNot Nothing Then ThisVis = AddChatWithOperator(ThisUser, False)
            If ThisUser IsNot Nothing Then
                ThisUser.IsChattingToMe = True
                ThisUser.IsWaitingForResponseFromMe = True
                ThisUser.IsTyping = False
            End If
            If ThisVis IsNot Nothing Then
                Dim SuggestedResponses As String
                SuggestedResponses = Message.ExtractTag("Suggest")
                If SuggestedResponses.Length > 0 Then
                    ThisVis.Chat.LastServerSuggestionAttachment = SuggestedResponses.ExtractTag("Attachment")
                    SuggestedResponses = SuggestedResponses.RemoveTag("Attachment")
                    Message = Message.RemoveTag("Suggest")
                    ThisVis.Chat.LastServerSuggestion = SuggestedResponses
                End If
                ThisVis.Chat.IsOtherOperatorTyping = False
                ThisVis.Chat.AddLine(Message, False)
                ThisVis.Chat.ChatWaitingForOperator = True
                ThisVis.LastLineCacheSave()
            End If
            Return ThisVis

        Catch
            SystemError("colChattingVisitors.UpdateMessageFromOperatorChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same entry and user handling as UpdateMessageFromOperatorChat, but adds a link line. Message
    ''' is the file name, a tab, then the URL; without a tab, the whole message is the name and the
    ''' URL stays empty.
    ''' </summary>
    Public Function UpdateLinkFromOperatorChat(ByRef Operators As dctConnectedUsers, ByVal Connection As Integer, ByVal Message As String) As clsChattingVisitor
        ' Connection
        Try
            Dim ThisVis As clsChattingVisitor
            ThisVis = ChattingVisitorFromOperatorConnection(Connection)
            Dim ThisUser As clsConnectedUser = Operators.ConnectedUserFromConnection(Connection)
            If ThisVis Is Nothing AndAlso ThisUser IsNot Nothing Then ThisVis = AddChatWithOperator(ThisUser, False)
            If ThisUser IsNot Nothing Then
                ThisUser.IsChattingToMe = True
                ThisUser.IsWaitingForResponseFromMe = True
                ThisUser.IsTyping = False
            End If
            Dim Filename As String = ""
            Dim FileURL As String = ""
            Dim i As Integer = Message.IndexOf(vbTab)
            If i > 0 Then
                Filename = Mid(Message, 1, i)
                FileURL = Mid(Message, i + 2)
            Else
                Filename = Message
            End If
            If ThisVis IsNot Nothing Then
                ThisVis.Chat.IsOtherOperatorTyping = False
                Dim NewLine As New clsChatLine(Now)
                NewLine.IsLink = True
                NewLine.FileURL = FileURL
                NewLine.Text = Filename
                ThisVis.Chat.ChatLines.Add(NewLine)
                ThisVis.Chat.ChatWaitingForOperator = True
                ThisVis.LastLineCacheSave()
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateLinkFromOperatorChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks an active chat as monitored by this client and clears any acquire request or acquired
    ''' state. OperatorEndedMonitoring checks both of these before announcing that an operator has
    ''' left.
    ''' </summary>
    Public Function UpdateMonitoring(ByVal Text As String) As clsChattingVisitor
        ' Connection:Name
        Try
            Dim ThisVis As clsChattingVisitor
            Dim Elements() As String = Text.Split(":")
            Dim Connection As Integer = Elements(0).IntFromString
            ThisVis = ActiveChatFromConnection(Connection)
            If ThisVis IsNot Nothing Then
                ThisVis.Chat.Connection = ThisVis.Connection
                ThisVis.Chat.IsMonitoredByMe = True
                ThisVis.Chat.IsChatWasAquired = False
                ThisVis.Chat.IsChatAquireRequested = False
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateMonitoring")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a line to the listen-only view of a chat, kept apart from its main chat lines. Text is
    ''' a header, a tab, then the message, and the ChatUID is everything after the first colon of
    ''' the header: "42:U1", tab, "Hello" gives ChatUID "U1" and message "Hello". Both a ChatUID and
    ''' a non-empty message are needed; otherwise Nothing is returned.
    ''' </summary>
    Public Function UpdateListeningMessage(ByVal Text As String, Optional ByVal IsOperator As Boolean = False) As clsChattingVisitor
        ' ChatUID:Connection = Header
        Try
            Dim Message As String = ""
            Dim ChatUID As String = ""
            Dim i As Integer = Text.IndexOf(vbTab)
            If i > 0 Then
                Message = Mid(Text, i + 2)
                Text = Mid(Text, 1, i)
            End If
            i = Text.IndexOf(":")
            If i > 0 Then
                ChatUID = Mid(Text, i + 2)
            End If
            If ChatUID.Length > 0 Then
                Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)
                If ThisVis IsNot Nothing Then
                    If Message.Length > 0 Then
                        Dim ThisLine As New clsChatLine(ThisVis.CurrentTime)
                        ThisLine.IsOperator = IsOperator
                        ThisLine.OperatorName = ThisVis.TalkingToName
                        ThisLine.VisitorName = ThisVis.VisitorName
                        ThisLine.Text = Message
                        ThisVis.ChatListenLines.Add(ThisLine)
                        ThisVis.ChatListenFullTextVisitor.AppendLine(ThisLine.LocalLanguageText)
                        Return ThisVis
                    End If
                End If
            End If

            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateListeningMessage")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a transfer notice to the listen lines. The second colon field is the ChatUID, and the
    ''' third is the target, shown after the TransferredTo string.
    ''' </summary>
    Public Function UpdateListeningTransfer(ByVal Text As String) As clsChattingVisitor
        ' connection:text
        Try
            Dim ChatUID As String

            Dim Elements() As String = Split(Text, ":")
            ChatUID = Elements(1)
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing Then
                Dim Message As String = Elements(2)
                If Message.Length > 0 Then
                    Dim ThisLine As New clsChatLine(ThisVis.CurrentTime)
                    ThisLine.IsTransferLine = True
                    ThisLine.Text = TextStrings.TransferredTo & " " & Message
                    ThisVis.ChatListenLines.Add(ThisLine)
                    Return ThisVis
                End If
            End If
            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateListeningTransfer")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Text is an ID, a tab, then XML. The ID must contain a colon, and its second field is the
    ''' ChatUID. The XML goes to the entry's listen survey, separate from the pre-chat survey that
    ''' UpdateSurvey fills.
    ''' </summary>
    Public Function UpdateListeningSurvey(ByVal XMLText As String) As clsChattingVisitor
        ' connection:text
        ' Connection
        Try
            Dim ID As String = ""
            Dim i As Integer = XMLText.IndexOf(vbTab)
            If i > 0 Then
                ID = Mid(XMLText, 1, i)
                XMLText = Mid(XMLText, i + 2)
            Else
                Return Nothing
            End If
            If Not ID.Contains(":") Then Return Nothing
            Dim Parts() As String = ID.Split(":")
            Dim ChatUID As String = Parts(1)
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)
            If ThisVis IsNot Nothing Then
                ThisVis.ChatListenSurvey.ClientXML(ThisVis) = XMLText
                Return ThisVis
            End If

            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateListeningSurvey")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a line to an active chat found by the connection at the start of the header. CInt
    ''' converts the connection, so a non-numeric value throws and gives Nothing; without a colon
    ''' the connection stays 0. CurrentOperator is set to everything after the first colon, trimmed.
    ''' A line from the operator clears the waiting state, while a visitor line sets
    ''' IsWaitingForResponse and WaitingSince, which SomeWaiting and SomeWaitingForMe read.
    ''' </summary>
    Public Function ChatMonitorMessageReceived(ByVal Text As String, ByVal FromOperator As Boolean) As clsChattingVisitor
        ' connection:operator:appname:chatuid = Header
        Try
            Dim Message As String = ""
            Dim Header As String = ""
            Dim Connection As Integer
            Dim [Operator] As String = ""
            Dim NewVis As clsChattingVisitor
            Dim i As Integer = Text.IndexOf(vbTab)
            If i > 0 Then
                Header = Mid(Text, 1, i)
                Message = Mid(Text, i + 2)
            Else
                Return Nothing
            End If

            i = Header.IndexOf(":")
            If i > 0 Then
                Connection = CInt(Mid(Header, 1, i))
                [Operator] = Mid(Header, i + 2)
            End If
            NewVis = ActiveChatFromConnection(Connection)
            If NewVis IsNot Nothing Then
                If FromOperator Then
                    NewVis.Chat.CurrentOperator = [Operator].Trim()
                End If
                NewVis.Chat.AddLine(Message, FromOperator)
                If FromOperator Then
                    NewVis.Chat.IsWaitingForResponse = False
                    NewVis.Chat.IsOtherOperatorTyping = False
                Else
                    NewVis.Chat.IsWaitingForResponse = True
                    NewVis.Chat.WaitingSince = Date.Now
                    NewVis.Chat.IsVisitorTyping = False
                End If
            End If
            Return NewVis
        Catch
            SystemError("colChattingVisitors.ChatMonitorMessageReceived")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like the connection branch of UpdateCurrentChat: stores the transcript on an active
    ''' chat found by connection, ties it to the site, and matches contact and survey.
    ''' </summary>
    Public Function UpdateMonitoredChat(ByVal Header As String, ByVal Text As String) As clsChattingVisitor
        ' Comprised of lines of chat data
        Try
            Dim ThisVis As clsChattingVisitor
            ThisVis = ActiveChatFromConnection(Header.IntFromString)
            If ThisVis IsNot Nothing Then
                ThisVis.Chat.ChatData = Text
                ThisVis.Chat.Site = ThisVis.Site
                MatchSurveyToContact(ThisVis)
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdateMonitoredChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a transcript only when this client neither monitors the chat nor is talking to it, so
    ''' a live conversation the client takes part in is not overwritten; in that case the call
    ''' returns Nothing. The ChatUID is the second colon field, and the chat is flagged IsPrevious.
    ''' </summary>
    Public Function UpdatePreviousChatForListen(ByVal Header As String, ByVal Text As String) As clsChattingVisitor
        Try
            Dim Elements() As String = Header.Split(":")
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(Elements(1))
            If ThisVis Is Nothing Then Return Nothing
            If Not ThisVis.Chat.IsMonitoredByMe And Not ThisVis.TalkingToMe Then
                ThisVis.Chat.ChatData = Text
                ThisVis.Chat.IsPrevious = True
                ThisVis.Chat.Site = ThisVis.Site
                Return ThisVis
            End If
            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdatePreviousChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the visitor's PreviousChats with the list in Text. The header is site key and IP,
    ''' or site key, channel and user name when IsForChannel is set; the IP form passes an empty
    ''' user name. Rows are escape-separated, each holding start date, visitor name, ChatUID,
    ''' taken-by user, department and length in seconds, separated by tabs. A start of 10:00:00 with
    ''' 125 seconds gives an end of 10:02:05. Contact and location details come from the current
    ''' entry, not from the row.
    ''' </summary>
    Public Function UpdatePreviousChatsForVisitor(ByVal Header As String, ByVal Text As String, Optional ByVal IsForChannel As Boolean = False) As clsChattingVisitor
        Try
            Dim elements = Header.Split(":")
            Dim ThisVis As clsChattingVisitor
            If IsForChannel Then ThisVis = ChattingVisitorFromChannel(elements(0), elements(1), elements(2)) Else ThisVis = ChattingVisitorFromIP(elements(0), elements(1), "")
            Dim lines() As String = Text.Split(vbEsc)
            If ThisVis Is Nothing Then Return Nothing
            ' A fresh collection is created on every call, so rows from an earlier reply are
            ' discarded.
            ThisVis.PreviousChats = New dctPreviousChats()
            For liner As Integer = 0 To lines.Count - 1
                If lines(liner).Length > 0 Then
                    Dim elementsLine() As String = lines(liner).Split(vbTab)
                    Dim newchat As New clsPreviousChat()
                    newchat.Site = ThisVis.Site
                    ' Date.Parse uses the current culture. A date it cannot read throws, and the
                    ' call returns Nothing with PreviousChats holding only the rows added so far.
                    newchat.StartDate = Date.Parse(elementsLine(0))
                    newchat.VisitorName = elementsLine(1)
                    newchat.ChatUID = elementsLine(2)
                    newchat.TakenByUser = elementsLine(3)
                    newchat.TakenByDept = elementsLine(4)
                    newchat.ChattedForSeconds = elementsLine(5).IntFromString
                    newchat.EndDate = newchat.StartDate.AddSeconds(newchat.ChattedForSeconds)
                    newchat.City = ThisVis.LocationCity
                    newchat.ContactCompany = ThisVis.ContactCompany
                    newchat.ContactEmail = ThisVis.ContactEmail
                    newchat.ContactName = ThisVis.ContactName
                    newchat.ContactStreet = ThisVis.ContactStreet
                    newchat.ContactTelephone = ThisVis.ContactTelephone
                    newchat.ContactWeb = ThisVis.ContactWeb
                    newchat.CountryName = ThisVis.LocationCountry

                    newchat.Channel = ThisVis.Channel
                    ' A row is flagged as a possible previous chat only when it is neither this
                    ' chat nor under the same visitor name.
                    If newchat.ChatUID.Equals(ThisVis.ChatUID) Then
                        newchat.PossiblePreviousChat = False
                    ElseIf newchat.VisitorName = ThisVis.VisitorName Then


                        newchat.PossiblePreviousChat = False
                    Else
                        newchat.PossiblePreviousChat = True
                    End If
                    ThisVis.PreviousChats.Add(newchat)
                End If
            Next
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.UpdatePreviousChatsForVisitor")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delivers the detail of one previous chat. The ChatUID is the second colon field of the
    ''' header, and the first entry whose PreviousChats holds it has that chat updated and returned.
    ''' </summary>
    Public Function UpdatePreviousChatForVisitor(ByVal Header As String, ByVal Text As String) As clsPreviousChat
        Try
            Dim elements = Header.Split(":")
            Dim ChatUID As String = elements(1)
            For Each visitor In Dictionary
                If visitor.Value.PreviousChats.Count > 0 Then
                    Dim chat = visitor.Value.PreviousChats.Item(ChatUID)
                    If chat IsNot Nothing Then
                        chat.UpdateChatDetail(MyServer, Text, ChatUID)
                        Return chat
                    End If
                End If
            Next

            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdatePreviousChat")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Marks a visitor chat, found by connection whether active or not, as a transfer. If the chat
    ''' is still unassigned, it first gets a fresh clsChat set up as in StartChat, but with
    ''' CurrentOperator from the server licence and without clearing listen lines. The entry must
    ''' have a Site in that case; without one, reading its domain throws and the Catch returns
    ''' Nothing.
    ''' </summary>
    Public Function AttendedTransferRequest(ByVal Text As String) As clsChattingVisitor
        ' Connection
        Try
            Dim Elements() As String = Text.Split(":")
            Dim Connection As Integer = Elements(0).IntFromString
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromConnection(Connection)
            If ThisVis IsNot Nothing Then
                If ThisVis.TalkingToConnection = 0 Then
                    Dim ThisChat As clsChat
                    With ThisVis
                        Dim ThisSite As clsSite = .Site
                        ThisChat = New clsChat(ThisVis, MyServer)
                        ThisChat.Connection = ThisVis.Connection
                        ThisChat.Domain = ThisSite.Domain
                        ThisChat.ChatUID = ThisVis.ChatUID
                        ThisChat.IPAddress = ThisVis.IPAddress
                        ThisChat.Language = ThisVis.Language
                        ThisChat.Translation = ThisVis.Translating
                        ThisChat.Username = ThisVis.VisitorUsername
                        ThisChat.VisitorName = ThisVis.VisitorName
                        ThisChat.IsOperatorTyping = False
                        ThisChat.CurrentOperator = MyServer.ServerLicence.MyName.Trim()
                        ThisChat.CurrentOperatorLastKeyPress = Now
                        ThisChat.CurrentOperatorTypedText = ""
                        ThisChat.DateStarted = ThisVis.CurrentTime
                        ThisChat.VisitDetailRequestedCount = 0
                        ThisChat.ChatLines.Clear()
                        ThisVis.Chat = ThisChat

                    End With
                End If
                ' IsTransfer is set whether or not a new chat was created, so an already assigned
                ' chat is marked too.
                ThisVis.IsTransfer = True
            End If
            Return ThisVis
        Catch
            SystemError("colChattingVisitors.AttendedTransferRequest")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Text is an IP, a colon, then location text; without a colon, the IP stays empty and the
    ''' whole text is used as location.
    ''' </summary>
    Public Function UpdateGEOIP(ByVal Text As String) As clsChattingVisitor
        ' Connection of chat
        ' Use IP to find this
        Try
            Dim IP As String = ""
            Dim i As Integer = Text.IndexOf(":")
            If i > 0 Then
                IP = Mid(Text, 1, i)
                Text = Mid(Text, i + 2)
            End If

            'ok for all coz department has been selected
            For Each Kvp In Dictionary
                If Kvp.Value IsNot Nothing Then ' Probably unnecessay but consider a read error

                    ' Matching is on IP alone across all entries, so when several chats share an
                    ' IP only the first in enumeration order gets the location.
                    If Kvp.Value.IPAddress = IP Then

                        SplitGeoIP(Kvp.Value, Text)
                        Return Kvp.Value

                    End If
                End If
            Next
            Return Nothing
        Catch
            SystemError("colChattingVisitors.UpdateGEOIP")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Splits location text on " - ". Three or more parts give country, city and organisation, with
    ''' the city cut before any opening parenthesis: "UK - Leeds (West) - Org" gives country UK,
    ''' city Leeds and organisation Org. Two parts give country and organisation. Text with no " - "
    ''' after its first character becomes the country as a whole, and empty text changes nothing.
    ''' </summary>
    Private Sub SplitGeoIP(ByRef Vis As clsChattingVisitor, ByVal Data As String)
        ' Country - City - Org
        ' Country - Org
        Try
            With Vis
                If Data.Length > 0 Then
                    If Data.IndexOf(" - ") > 0 Then
                        Dim Parts() As String
                        Parts = Split(Data, " - ")
                        .LocationCountry = Parts(0).Trim()

                        If Parts.GetUpperBound(0) > 1 Then
                            .LocationCity = Parts(1).Trim()
                            .LocationOrganization = Parts(2).Trim()
                            Dim i As Integer = .LocationCity.IndexOf("(")
                            ' Substring stops at i - 1, so it also drops the character just before
                            ' the parenthesis, which is the separating space in the example above.
                            If i > 0 Then .LocationCity = .LocationCity.Substring(0, i - 1)
                        Else
                            .LocationOrganization = Parts(1).Trim()
                        End If
                    Else
                        .LocationCountry = Data
                    End If
                End If
            End With
        Catch
            SystemError("colChattingVisitors.SplitGeoIP")
        End Try
    End Sub
End Class
End Namespace
