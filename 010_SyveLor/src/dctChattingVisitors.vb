' Keeps this client's chat sessions in a thread-safe dictionary keyed by ChatUID, and turns text
' messages from the chat server into changes on those entries. Update splits a full chat list into
' records and hands each to UpdateChatter, which creates or refreshes one entry. Entries missing
' from the list are flagged IsRemoved and purged by RemoveMarkedForRemove, which can archive chats
' into a second instance of this class. Entries keyed with a leading "^" are chats with other
' operators, and most counts and lookups skip them through IsOtherOperator. The constructor leaves
' the server unset, so MyServer has to be assigned before Add, UpdateChatter or anything that
' reads the licence or transfer queue.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctChattingVisitors
    ''' <summary>
    ''' Keyed by ChatUID for visitor chats, or by "^" plus the connection number for operator chats.
    ''' Add and UpdateChatter insert entries; Remove(String), Clear and the purge loops take them
    ''' out.
    ''' </summary>
    Public Dictionary As ConcurrentDictionary(Of String, clsChattingVisitor)
    Public InitialListReceived As Boolean
    ''' <summary>
    ''' Add and Clear set this to True, but Remove(String) overwrites it with its own success flag,
    ''' so a failed removal resets it to False.
    ''' </summary>
    Public Changed As Boolean
    ''' <summary>
    ''' Running total kept by Add, Remove and Clear alongside the dictionary. Count exposes it, and
    ''' Add only increments it when TryAdd actually inserts.
    ''' </summary>
    Private intCount As Integer
    ''' <summary>
    ''' Server this collection belongs to. Add stamps it onto every added entry, and many members
    ''' read its licence, connected user or transfer queue, so it must be assigned through MyServer
    ''' before those run.
    ''' </summary>
    Private ConnectedServer As clsServer

#Region "Constructor"

    ''' <summary>
    ''' Builds only the empty dictionary; ConnectedServer stays Nothing until MyServer is set.
    ''' </summary>
    Public Sub New()

        Try
            Dictionary = New ConcurrentDictionary(Of String, clsChattingVisitor)

        Catch ex As Exception
            SystemError("dctChattingVisitors.New", "")
        End Try

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Stamps the collection's server on the item, then inserts it under its ChatUID unless that
    ''' key already exists. With a duplicate key the stored entry stays in place, yet the passed
    ''' item is still returned and Changed is still set. Callers therefore get back their own
    ''' object, not necessarily the one held in the dictionary.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsChattingVisitor) As clsChattingVisitor

        Try

            ThisItem.MyServer = ConnectedServer

            'Only add the visitor if it is not already in the list

            If Dictionary.ContainsKey(ThisItem.ChatUID) = False Then
                ' The ContainsKey test and TryAdd are separate steps. If another thread inserts
                ' the same key in between, TryAdd returns False and the counter is not
                ' incremented, which keeps intCount in step with real inserts.
                If Dictionary.TryAdd(ThisItem.ChatUID, ThisItem) Then
                    intCount += 1
                End If
            End If

            Changed = True
            Return ThisItem

        Catch ex As Exception
            SystemError("dctChattingVisitors.Add", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the operator chat for ThisOperator, creating it on first use. Its key is "^" plus
    ''' the operator's connection, so connection 42 gives "^42". That key cannot clash with a
    ''' visitor ChatUID, and the indexer finds the same entry again on the next call.
    ''' </summary>
    Public Function AddChatWithOperator(ByRef ThisOperator As clsConnectedUser, Optional ByVal DontLoadFromCache As Boolean = False) As clsChattingVisitor

        Try

            Dim V As clsChattingVisitor = Me("^" & ThisOperator.Connection.ToString)

            If V Is Nothing Then

                ' The new entry copies the operator's identity and contact fields and points
                ' TalkingToConnection at this client's own connection. Both the entry and its chat
                ' are marked as an operator chat that has already started, so the visitor counts
                ' and the missed-chat tally in RemoveMarkedForRemove pass over it.
                V = New clsChattingVisitor(ConnectedServer)

                V.ChatUID = "^" & ThisOperator.Connection.ToString
                V.IsOtherOperator = True
                V.IsOtherOperatorUsername = ThisOperator.UserName
                V.Connection = ThisOperator.Connection
                V.VisitorName = ThisOperator.FullName
                V.Department = ThisOperator.DepartmentAndSkills
                V.ContactEmail = ThisOperator.Email
                V.ContactTelephone = ThisOperator.Phone
                V.TalkingToConnection = ConnectedServer.MyConnectedUser.MyConnection

                V.Chat.Connection = ThisOperator.Connection
                V.Chat.IsOtherOperator = True
                V.Chat.HasStartedChatting = True
                V.Chat.VisitorName = V.VisitorName
                V.Chat.ChatUID = V.ChatUID

                ' The entry is added before CacheLoad runs, so it is already in the dictionary
                ' when cached history is loaded into it. Passing DontLoadFromCache skips that
                ' load.
                Add(V)

                If DontLoadFromCache = False Then
                    V.CacheLoad()
                End If

            End If

            Return V

        Catch ex As Exception
            SystemError("dctChattingVisitors.AddChatWithOperator", "")
            Return Nothing
        End Try

    End Function

#End Region

#Region "PropertiesFunctions"

    ''' <summary>
    ''' Reports the tracked counter rather than Dictionary.Count, and gives -1 instead of 0 when the
    ''' counter is zero. The reverse walks in PreviousMyChattingVisitor and
    ''' PreviousMyChattingOperator start at Count - 1 and test intMax &gt; 0, so an empty collection
    ''' skips their loops.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Dim intC = intCount
            If intC = 0 Then intC = -1
            Return intC
        End Get
    End Property

    ''' <summary>
    ''' Plain accessor over ConnectedServer. Assigning it does not touch entries already added; they
    ''' keep the server Add gave them.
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
    ''' True as soon as one visitor chat is active, is not monitored by this client, and is either
    ''' untaken (TalkingToConnection 0) or waiting for a response. That holds whichever operator
    ''' holds the chat. Any exception during enumeration yields False.
    ''' </summary>
    Public ReadOnly Property SomeWaiting As Boolean
        Get

            Try

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Chat.IsActive Then
                            If Not Vis.Value.MonitoredByMe Then
                                If Vis.Value.TalkingToConnection = 0 Or Vis.Value.Chat.IsWaitingForResponse Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next
                Return False

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Narrower than SomeWaiting. An untaken active chat counts, but a taken one counts only when
    ''' TalkingToMe is set and it waits for a response, so chats held by other operators are ignored
    ''' even when waiting. Monitored chats are not excluded here. CountWaitingForMe applies the same
    ''' test and counts instead of stopping.
    ''' </summary>
    Public ReadOnly Property SomeWaitingForMe As Boolean
        Get


            Try

                Dim blnAns As Boolean

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Chat.IsActive Then
                            If Vis.Value.TalkingToConnection = 0 Then
                                blnAns = True
                                Exit For
                            ElseIf Vis.Value.TalkingToMe Then
                                If Vis.Value.Chat.IsWaitingForResponse Then
                                    blnAns = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

                Return blnAns

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Uses Or, so a visitor entry with TalkingToConnection 0 makes this True even when its chat is
    ''' not active. An active chat also counts, whoever holds it.
    ''' </summary>
    Public ReadOnly Property SomeWaitingOrActive As Boolean
        Get

            Try

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Chat.IsActive Or
                           Vis.Value.TalkingToConnection = 0 Then
                            Return True
                        End If
                    End If
                Next
                Return False

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' True when some visitor chat is active and has TalkingToConnection 0, the same test that
    ''' CountWaiting counts.
    ''' </summary>
    Public ReadOnly Property SomeNotTaken As Boolean
        Get

            Try

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then

                        If Vis.Value.Chat.IsActive Then
                            If Vis.Value.TalkingToConnection = 0 Then
                                Return True
                            End If
                        End If

                    End If
                Next
                Return False

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Checks every entry, including operator chats, for an active chat with VideoChatActive set.
    ''' </summary>
    Public ReadOnly Property SomeVideoChatting As Boolean
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value.VideoChatActive And Vis.Value.Chat.IsActive Then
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
    ''' Number of active visitor chats that no operator has taken yet, queued ones included.
    ''' </summary>
    Public ReadOnly Property CountWaiting As Integer
        Get

            Try
                Dim intWaiting As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.TalkingToConnection = 0 And Vis.Value.Chat.IsActive Then
                            intWaiting += 1
                        End If
                    End If
                Next

                Return intWaiting

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Example: three active visitor chats, where one is untaken, one is mine and waiting for a
    ''' reply, and one is mine and already answered, give 2.
    ''' </summary>
    Public ReadOnly Property CountWaitingForMe As Integer
        Get

            Try
                Dim intWaiting As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Chat.IsActive Then
                            If Vis.Value.TalkingToConnection = 0 Then
                                intWaiting += 1
                            ElseIf Vis.Value.TalkingToMe Then
                                If Vis.Value.Chat.IsWaitingForResponse Then
                                    intWaiting += 1
                                End If
                            End If
                        End If
                    End If
                Next

                Return intWaiting

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Counts active visitor chats held by any operator (TalkingToConnection above 0). Together
    ''' with CountWaiting it covers every active visitor chat whose TalkingToConnection is zero or
    ''' positive.
    ''' </summary>
    Public ReadOnly Property CountActive As Integer
        Get

            Try
                Dim intActive As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.TalkingToConnection > 0 Then
                            If Vis.Value.Chat.IsActive Then
                                intActive += 1
                            End If
                        End If
                    End If
                Next

                Return intActive

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' A subset of CountWaiting: only entries with QueuePosition above 0. UpdateChatter sets that
    ''' from a "Q:" prefix in the old format or from the queue field in the new format.
    ''' </summary>
    Public ReadOnly Property CountQueue As Integer
        Get

            Try
                Dim intQueue As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.QueuePosition > 0 And Vis.Value.TalkingToConnection = 0 And Vis.Value.Chat.IsActive Then
                            intQueue += 1
                        End If
                    End If
                Next

                Return intQueue

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Ownership here means TalkingToConnection equals the licence's MyConnection, the value
    ''' ChatAccepted writes when this client accepts a chat. NextMyChattingVisitor and
    ''' PreviousMyChattingVisitor only navigate when this is above 1.
    ''' </summary>
    Public ReadOnly Property CountMyActiveChats As Integer
        Get

            Try
                Dim intActive As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection And Vis.Value.Chat.IsActive Then
                            intActive += 1
                        End If
                    End If
                Next

                Return intActive

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Counts this client's visitor chats whose wrap-up is required and not yet done, whether or
    ''' not the chat is still active.
    ''' </summary>
    Public ReadOnly Property CountWaitingForWrapUp As Integer
        Get

            Try
                ' This local intCount hides the field of the same name, so counting here leaves
                ' the collection's tracked total alone.
                Dim intCount As Integer

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection AndAlso
                           (Vis.Value.Chat.WrapUp.Required And Not Vis.Value.Chat.WrapUp.Done) Then
                            intCount += 1
                        End If
                    End If
                Next

                Return intCount

            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same test as CountWaitingForWrapUp, returning at the first match.
    ''' </summary>
    Public ReadOnly Property SomeWaitingForWrapUp As Boolean
        Get

            Try

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.TalkingToConnection = MyServer.ServerLicence.MyConnection AndAlso
                           (Vis.Value.Chat.WrapUp.Required And Not Vis.Value.Chat.WrapUp.Done) Then
                            Return True
                        End If
                    End If
                Next

                Return False

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Resolves the position to a key through ElementAt, then removes by that key.
    ''' ConcurrentDictionary gives no defined enumeration order, so a position only has meaning
    ''' within one snapshot. An out-of-range index throws inside ElementAt and is swallowed without
    ''' logging.
    ''' </summary>
    Public Sub Remove(Index As Integer)

        Dim StrKey As String

        Try

            StrKey = Dictionary.ElementAt(Index).Key
            ' An empty key is not passed on for removal.
            If StrKey.Length > 0 Then
                Remove(StrKey)
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns whether TryRemove took the key out. Only then is the counter decremented, and it is
    ''' floored at 0 so it stays non-negative even if it has drifted from the dictionary.
    ''' </summary>
    Public Function Remove(Index As String) As Boolean

        Try

            Dim V As clsChattingVisitor = Nothing

            Dim blnSuccess = Dictionary.TryRemove(Index, V)

            Changed = blnSuccess

            If blnSuccess Then
                intCount -= 1
                If intCount < 0 Then intCount = 0
            End If

            Return blnSuccess

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Empties the dictionary, zeroes the counter and sets Changed. Update calls this when the
    ''' server sends an empty list.
    ''' </summary>
    Public Sub Clear()

        Dictionary.Clear()
        Changed = True
        intCount = 0

    End Sub

    ''' <summary>
    ''' Position lookup over the dictionary's enumeration; indexes outside 0 to Dictionary.Count - 1
    ''' return Nothing. The reverse walks bound their positions by Count instead, so any position
    ''' past the real size returns Nothing here and is skipped by their null checks.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As clsChattingVisitor
        Get

            Try
                If Index >= 0 And Index < Dictionary.Count Then
                    Return Dictionary.ElementAt(Index).Value
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Key lookup returning Nothing for unknown keys. If another thread removes the key between
    ''' ContainsKey and the read, the KeyNotFoundException is caught and Nothing is returned as
    ''' well.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As String) As clsChattingVisitor
        Get

            Try

                If Dictionary.ContainsKey(Index) Then
                    Return Dictionary.Item(Index)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns the first visitor entry (not an operator chat) on that connection, active or not;
    ''' ActiveChatFromConnection adds the IsActive test. If several entries share a connection,
    ''' whichever enumerates first wins.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromConnection(Connection As Integer) As clsChattingVisitor
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value.Connection = Connection And Vis.Value.IsOtherOperator = False Then
                        Return Vis.Value
                    End If
                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Picks which waiting chat comes next. With OnlyCurrent False, it first looks for the untaken
    ''' active visitor chat with the largest WaitedForSeconds. The test is strictly greater than a
    ''' start of 0, so entries that waited 0 seconds are never picked and ties keep the first one
    ''' seen. If that finds nothing, or OnlyCurrent is True, it falls back to the ActiveAndWaiting
    ''' entry with the earliest LastDate.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromOldestWaiting(Optional OnlyCurrent As Boolean = True) As clsChattingVisitor
        Get

            Try

                Dim OldestVis As clsChattingVisitor = Nothing
                Dim intLongest As Integer
                ' Starting at Now means only a LastDate before this moment can win. For example,
                ' entries with LastDate 10:00 and 10:02 yield the 10:00 one.
                Dim OldestDate As Date = Now

                If OnlyCurrent = False Then

                    For Each Vis In Dictionary
                        If Not Vis.Value.IsOtherOperator And Vis.Value.TalkingToConnection = 0 And Vis.Value.Chat.IsActive Then
                            If Vis.Value.WaitedForSeconds > intLongest Then
                                intLongest = Vis.Value.WaitedForSeconds
                                OldestVis = Vis.Value
                            End If
                        End If
                    Next
                End If

                If OldestVis Is Nothing Then

                    For Each Vis In Dictionary
                        If Vis.Value.ActiveAndWaiting Then
                            If Vis.Value.LastDate < OldestDate Then
                                OldestDate = Vis.Value.LastDate
                                OldestVis = Vis.Value
                            End If
                        End If
                    Next

                End If

                If OldestVis Is Nothing = False Then
                    Return OldestVis
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                SystemError("colChattingVisitors.ChattingVisitorFromOldestWaiting", "")
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Chooses the chat to switch to after CurrentChattingVisitor, and only when this client holds
    ''' more than one active chat. An oldest waiting chat takes priority. Next comes the first
    ''' eligible chat enumerated after the current one, and finally, wrapping round, the first
    ''' eligible chat other than the current one. Eligible means an active visitor chat where
    ''' TalkingToMe is set and this client is not just monitoring. With one active chat or none, it
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property NextMyChattingVisitor(CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get

            Try

                Dim NextVis As clsChattingVisitor = Nothing
                Dim blnFoundCurrent As Boolean

                Dim datDate As Date = Now

                If CountMyActiveChats > 1 Then

                    NextVis = ChattingVisitorFromOldestWaiting(True)

                    If NextVis Is Nothing Then

                        ' blnFoundCurrent is set before the eligibility test, so the current entry
                        ' itself is passed over and only later entries qualify. If
                        ' CurrentChattingVisitor is not in the dictionary, this loop finds nothing
                        ' and the wrap-round loop below decides.
                        For Each Pair In Dictionary
                            Dim Vis As clsChattingVisitor = Pair.Value
                            If Vis Is CurrentChattingVisitor Then
                                blnFoundCurrent = True
                            End If
                            If Not Vis.IsOtherOperator And Not Vis.MonitoredByMe And Vis.Chat.IsActive And Vis.TalkingToMe Then
                                If Not Vis Is CurrentChattingVisitor And blnFoundCurrent = True Then
                                    NextVis = Vis
                                    Exit For
                                End If
                            End If
                        Next

                        ' Wrap-round example: with eligible chats A, B and C in enumeration order
                        ' and C current, nothing follows C, so this loop picks A.
                        If NextVis Is Nothing Then

                            For Each Pair In Dictionary
                                Dim Vis As clsChattingVisitor = Pair.Value
                                If Not Vis.IsOtherOperator And Not Vis.MonitoredByMe And Vis.Chat.IsActive And Vis.TalkingToMe Then
                                    If Not Vis Is CurrentChattingVisitor Then
                                        NextVis = Vis
                                        Exit For
                                    End If
                                End If
                            Next

                        End If

                    End If

                End If

                Return NextVis

            Catch ex As Exception
                SystemError("colChattingVisitors.NextMyChattingVisitor", "")
                Return Nothing
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Mirror of NextMyChattingVisitor that walks positions backwards through Item(I), without the
    ''' oldest-waiting preference. It needs more than one active chat of mine. It first looks for an
    ''' eligible chat positioned before the current one, then wraps round to the last eligible chat
    ''' other than the current one.
    ''' </summary>
    Public ReadOnly Property PreviousMyChattingVisitor(CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get

            Try
                Dim PreviousVis As clsChattingVisitor = Nothing
                Dim blnFoundCurrent As Boolean

                Dim datDate As Date = Now

                ' Exit Try jumps past the search straight to Return, with PreviousVis still
                ' Nothing.
                If CountMyActiveChats <= 1 Then Exit Try

                If PreviousVis Is Nothing Then

                    Dim I As Integer
                    ' Count is the tracked counter and is -1 when empty, so intMax > 0 guards the
                    ' loops. Item returns Nothing for positions past the real size, and the null
                    ' checks skip those.
                    Dim intMax As Integer = Count


                    If intMax > 0 Then

                        For I = intMax - 1 To 0 Step -1

                            Dim Vis As clsChattingVisitor

                            Vis = Item(I)

                            If Not Vis Is Nothing Then
                                If Vis Is CurrentChattingVisitor Then
                                    blnFoundCurrent = True
                                End If
                                If Not Vis.IsOtherOperator And Not Vis.MonitoredByMe And Vis.Chat.IsActive And Vis.TalkingToMe Then
                                    If Not Vis Is CurrentChattingVisitor And blnFoundCurrent = True Then
                                        PreviousVis = Vis
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                    End If

                    ' Wrap-round example: with eligible chats A, B and C and A current, nothing
                    ' lies before A, so the backward walk from the end picks C.
                    If PreviousVis Is Nothing Then

                        If intMax > 0 Then

                            For I = intMax - 1 To 0 Step -1

                                Dim Vis As clsChattingVisitor

                                Vis = Item(I)

                                If Not Vis Is Nothing Then
                                    If Not Vis.IsOtherOperator And Not Vis.MonitoredByMe And Vis.Chat.IsActive And Vis.TalkingToMe Then
                                        If Not Vis Is CurrentChattingVisitor Then
                                            PreviousVis = Vis
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    End If

                End If

                Return PreviousVis


            Catch ex As Exception
                SystemError("colChattingVisitors.PreviousMyChattingVisitor", "")
                Return Nothing
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Same next-then-wrap search as NextMyChattingVisitor, but over operator chats only and with
    ''' no minimum count. Returns Nothing when there is no operator chat other than the current one.
    ''' </summary>
    Public ReadOnly Property NextMyChattingOperator(CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get

            Try

                Dim NextVis As clsChattingVisitor = Nothing
                Dim blnFoundCurrent As Boolean

                For Each Vis In Dictionary
                    If Vis.Value Is CurrentChattingVisitor Then
                        blnFoundCurrent = True
                    End If
                    If Vis.Value.IsOtherOperator Then
                        If Not Vis.Value Is CurrentChattingVisitor And blnFoundCurrent = True Then
                            NextVis = Vis.Value
                            Exit For
                        End If
                    End If
                Next

                If NextVis Is Nothing Then

                    For Each Vis In Dictionary
                        If Vis.Value.IsOtherOperator Then
                            If Not Vis.Value Is CurrentChattingVisitor Then
                                NextVis = Vis.Value
                                Exit For
                            End If
                        End If
                    Next

                End If

                Return NextVis

            Catch ex As Exception
                SystemError("colChattingVisitors.NextMyChattingOperator", "")
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Backward counterpart over operator chats. Like PreviousMyChattingVisitor, it uses the
    ''' tracked Count for the start position and Item(I) for each step.
    ''' </summary>
    Public ReadOnly Property PreviousMyChattingOperator(CurrentChattingVisitor As clsChattingVisitor) As clsChattingVisitor
        Get

            Try
                Dim PreviousVis As clsChattingVisitor = Nothing
                Dim blnFoundCurrent As Boolean

                If PreviousVis Is Nothing Then

                    Dim I As Integer
                    Dim intMax As Integer = Count

                    If intMax > 0 Then

                        For I = intMax - 1 To 0 Step -1

                            Dim Vis As clsChattingVisitor

                            Vis = Item(I)

                            If Not Vis Is Nothing Then
                                If Vis Is CurrentChattingVisitor Then
                                    blnFoundCurrent = True
                                End If
                                If Vis.IsOtherOperator Then
                                    If Not Vis Is CurrentChattingVisitor And blnFoundCurrent = True Then
                                        PreviousVis = Vis
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                    End If

                    If PreviousVis Is Nothing Then

                        If intMax > 0 Then

                            For I = intMax - 1 To 0 Step -1

                                Dim Vis As clsChattingVisitor

                                Vis = Item(I)

                                If Not Vis Is Nothing Then
                                    If Vis.IsOtherOperator Then
                                        If Not Vis Is CurrentChattingVisitor Then
                                            PreviousVis = Vis
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    End If

                End If

                Return PreviousVis

            Catch ex As Exception
                SystemError("colChattingVisitors.PreviousMyChattingOperator", "")
                Return Nothing
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Finds the operator chat for another operator's connection. TypingStatus and the
    ''' operator-chat message handlers use it.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromOperatorConnection(Connection As Integer) As clsChattingVisitor
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value.Connection = Connection And Vis.Value.IsOtherOperator = True Then
                        Return Vis.Value
                    End If
                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    Public ReadOnly Property ChattingVisitorMonitoredFromOperatorConnection(Connection As Integer) As clsChattingVisitor
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value.Connection = Connection And Vis.Value.Chat.IsMonitoredByMe Then
                        Return Vis.Value
                    End If
                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The lookup most message handlers use: the first visitor entry on that connection whose chat
    ''' is active. Null values are skipped here.
    ''' </summary>
    Public ReadOnly Property ActiveChatFromConnection(Connection As Integer) As clsChattingVisitor
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value IsNot Nothing Then
                        If Vis.Value.Connection = Connection And Vis.Value.IsOtherOperator = False And Vis.Value.Chat.IsActive Then
                            Return Vis.Value
                        End If
                    End If
                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Key lookup through the string indexer. Either way, an unknown ChatUID gives Nothing.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromChatUID(ChatUID As String) As clsChattingVisitor
        Get

            Try

                If Dictionary.ContainsKey(ChatUID) Then
                    Return Item(ChatUID)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Case- and whitespace-insensitive match on ContactEmail across all entries, operator chats
    ''' included. If ContactEmail or the Email argument is Nothing, ToLower throws and Nothing is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromEmail(Email As String) As clsChattingVisitor
        Get

            Try

                For Each Vis In Dictionary
                    If Vis.Value.ContactEmail.ToLower.Trim = Email.ToLower.Trim Then
                        Return Vis.Value
                    End If
                Next

                Return Nothing

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Prefers an exact match: a visitor entry on the same IP (and the same SiteKey when the entry
    ''' has a Site) whose VisitorUsername also matches is returned at once. Otherwise the last IP
    ''' match seen in enumeration is returned, which may be a different user behind the same
    ''' address. Entries without a Site are matched on IP alone.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromIP(SiteKey As String, IP As String, UserName As String) As clsChattingVisitor
        Get

            Try

                Dim VisFromIP As clsChattingVisitor = Nothing

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Site IsNot Nothing Then
                            If Vis.Value.Site.SiteKey = SiteKey And
                               Vis.Value.IPAddress = IP Then
                                VisFromIP = Vis.Value
                                If Vis.Value.VisitorUsername = UserName Then
                                    Return Vis.Value
                                End If
                            End If
                        Else
                            If Vis.Value.IPAddress = IP Then
                                VisFromIP = Vis.Value
                                If Vis.Value.VisitorUsername = UserName Then
                                    Return Vis.Value
                                End If
                            End If
                        End If
                    End If
                Next

                Return VisFromIP

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same preference as ChattingVisitorFromIP, taking its values from a clsVisitor, but entries
    ''' without a Site are never matched. ThisVisitor must have a Site, or the SiteKey read throws
    ''' and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property ChattingVisitorFromVisitor(ThisVisitor As clsVisitor) As clsChattingVisitor
        Get

            Try

                Dim VisFromIP As clsChattingVisitor = Nothing

                For Each Vis In Dictionary
                    If Not Vis.Value.IsOtherOperator Then
                        If Vis.Value.Site IsNot Nothing Then
                            If Vis.Value.Site.SiteKey = ThisVisitor.Site.SiteKey And
                               Vis.Value.IPAddress = ThisVisitor.IP Then
                                VisFromIP = Vis.Value
                                If Vis.Value.VisitorUsername = ThisVisitor.UserName Then
                                    Return Vis.Value
                                End If
                            End If

                        End If
                    End If
                Next

                Return VisFromIP

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Applies a full list of current chats from the server. Records are separated by vbEsc and
    ''' each one is handed to UpdateChatter. Afterwards, every visitor entry whose ChatUID was not
    ''' in the list is flagged IsRemoved and purged, and optionally archived into ClosedChats.
    ''' Operator chats are exempt from this pruning. Returns False only when an exception escapes.
    ''' </summary>
    Public Function Update(ByRef Sites As dctSites, ByRef Text As String, Optional ByRef ClosedChats As dctChattingVisitors = Nothing, Optional IsNewFormat As Boolean = False) As Boolean

        Try

            Dim colLines As New List(Of String)

            ' An empty text means no chats at all, so everything is cleared instead of pruned,
            ' operator chats included.
            If Text.Length = 0 Then
                Clear()
                Return True
            End If

            colLines = Text.Split(vbEsc).ToList
            Dim colVisitorKeys As New List(Of String)
            Dim ThisLine As String
            Dim Visitor As clsChattingVisitor

            For Each ThisLine In colLines
                ' Empty segments, such as one after a trailing separator, are skipped. When
                ' UpdateChatter cannot use a record it returns Nothing and no key is kept for it,
                ' so an existing entry with that ChatUID is pruned below.
                If ThisLine.Length > 0 Then
                    Visitor = UpdateChatter(Sites, ThisLine, IsNewFormat)
                    If Visitor IsNot Nothing Then
                        colVisitorKeys.Add(Visitor.ChatUID)
                    End If
                End If
            Next

            'Mark all we dont have anymore for removal - so if we had some waiting and
            ' they are not in the queue then they must have been taken.

            For Each Vis In Dictionary
                If Vis.Value.IsOtherOperator = False Then
                    Dim StrKey = Vis.Value.ChatUID
                    If Not colVisitorKeys.Contains(StrKey) Then
                        Vis.Value.IsRemoved = True
                    End If
                End If
            Next

            ' Runs before the transfer queue is drained, so queued transfers are matched against
            ' the pruned list.
            RemoveMarkedForRemove(ClosedChats)

            'Are there any transfer request queued to process?

            If MyServer.TransferQueue.Count > 0 Then

                ' Iterates over a ToList copy because entries are removed from the queue inside
                ' the loop. A transfer is retried only if it was registered less than 1000 ms ago,
                ' and with QueueIt False so a failed retry is not queued again. Every entry,
                ' retried or stale, is then dropped.
                For Each Tr As clsTransferQueue In MyServer.TransferQueue.ToList
                    If Now.Subtract(Tr.RegisterTime).TotalMilliseconds < 1000 Then
                        ChatTransfer(Tr.Text, False)
                    End If
                    MyServer.TransferQueue.Remove(Tr)
                Next

            End If

            Return True

        Catch ex As Exception
            SystemError("colChattingVisitors.Update", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Purges every entry flagged IsRemoved, one at a time through FindForRemove, counting missed
    ''' chats and archiving chats this client took part in. Each pass removes the entry by ChatUID
    ''' and searches again from the start, so no removal happens inside a For Each over the
    ''' dictionary.
    ''' </summary>
    Public Sub RemoveMarkedForRemove(Optional ByRef ClosedChats As dctChattingVisitors = Nothing)

        Try

            Dim VisToRemove = FindForRemove()
            If VisToRemove IsNot Nothing Then

                Do

                    'Keep a copy for previous chat details for this Visitor if they have talked to me

                    If VisToRemove.Chat IsNot Nothing And VisToRemove.Site IsNot Nothing Then

                        'If they didnt start chat-ing then increment the missed count

                        If Not VisToRemove.Chat.HasStartedChatting And Not VisToRemove.IsOtherOperator And Not VisToRemove.Chat.IsMonitoredByMe Then
                            ' Adds one to the site's missed chats for today, and marks the site
                            ' ISDirty, when a chat disappears without ever starting and is neither
                            ' an operator chat nor one this client monitors.
                            VisToRemove.Site.TotalsToday.NoChatsMissed += 1
                            VisToRemove.Site.ISDirty = True
                        End If

                        If VisToRemove.HasTalkedToMe Then

                            ' Archiving needs all of the following: a ClosedChats collection, a
                            ' positive intKeepClosedChatsForDays setting, a chat this client did
                            ' more than monitor, and a visitor chat rather than an operator chat.
                            If ClosedChats IsNot Nothing And Not VisToRemove.Chat.IsMonitoredByMe Then
                                If Not intKeepClosedChatsForDays <= 0 Then
                                    If VisToRemove.IsOtherOperator = False Then

                                        ' Trims the archive by dropping the entry at enumeration
                                        ' position 0 when it holds more than
                                        ' intKeepClosedChatsMaximum, one entry per archived chat.
                                        ' Count reports -1 for an empty archive, so this test
                                        ' cannot trigger then.
                                        If ClosedChats.Count > intKeepClosedChatsMaximum Then
                                            ClosedChats.Remove(0)
                                        End If
                                        VisToRemove.Site.PreviousChatsTodaySetForReload()

                                        ' The archived copy gets its own cloned chat, whose
                                        ' Visitor and ChatVisitDetail are replaced by clones of
                                        ' the originals. The copy is then reset to a closed,
                                        ' unmonitored, non-removed state. IsRemoved must be False
                                        ' on the copy, or a later RemoveMarkedForRemove or
                                        ' RemoveOld pass over the archive would purge it at once.
                                        Dim c As clsChattingVisitor = VisToRemove.Clone()

                                        Dim ClonedChat As clsChat = VisToRemove.Chat.Clone()
                                        If ClonedChat.Visitor IsNot Nothing Then
                                            ClonedChat.Visitor = VisToRemove.Chat.Visitor.Clone
                                        End If
                                        If ClonedChat.ChatVisitDetail IsNot Nothing Then
                                            ClonedChat.ChatVisitDetail = VisToRemove.Chat.ChatVisitDetail.Clone
                                        End If

                                        c.Chat = ClonedChat
                                        c.HasTalkedToMe = True
                                        c.IsRemoved = False
                                        c.IsDirty = False
                                        c.VideoChatActive = False
                                        c.Chat.IsClosed = True
                                        c.Chat.IsClosing = False
                                        c.Chat.IsMonitoredByMe = False
                                        c.ClosedDate = Now
                                        c.CannedResponsesOpen = False
                                        c.MonitoredByName = ""
                                        ' #12:00:00 AM# is the default Date value, meaning never
                                        ' set. For example, a chat with neither date set gets
                                        ' DateStarted = StartDate and DateFinished = Now. A
                                        ' DateFinished not after DateStarted is also moved to Now,
                                        ' so the recorded span is never negative.
                                        If c.Chat.DateFinished = #12:00:00 AM# Then c.Chat.DateFinished = Now
                                        If c.Chat.DateStarted = #12:00:00 AM# Then c.Chat.DateStarted = c.StartDate
                                        If c.Chat.DateFinished <= c.Chat.DateStarted Then
                                            c.Chat.DateFinished = Now
                                        End If
                                        If c.ClosedDate < c.StartDate Then
                                            c.ClosedDate = Now
                                        End If

                                        ClosedChats.Add(c)

                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' The entry leaves the live collection whether or not it was archived or
                    ' counted as missed.
                    Remove(VisToRemove.ChatUID)
                    VisToRemove = FindForRemove()
                Loop While VisToRemove IsNot Nothing

            End If

        Catch ex As Exception
            SystemError("colChattingVisitors.RemoveMarkedForRemove", "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first flagged entry in enumeration order, or Nothing when none is flagged, which
    ''' ends the purge loops.
    ''' </summary>
    Private Function FindForRemove() As clsChattingVisitor

        Try

            For Each Vis In Dictionary
                If Vis.Value.IsRemoved = True Then
                    Return Vis.Value
                End If
            Next

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.FindForRemove", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ages entries by ClosedDate against the start of today, so the time of day of Now does not
    ''' matter. Entries more than intKeepClosedChatsForDays days old are flagged and purged without
    ''' archiving. For example, with a 7-day setting, a chat closed at midnight eight days ago goes
    ''' and one closed at midnight seven days ago stays. Returns True if anything was removed.
    ''' </summary>
    Public Function RemoveOld() As Boolean

        Dim blnRemoved As Boolean

        Try

            For Each Vis In Dictionary
                If DateDiff(DateInterval.Day, Vis.Value.ClosedDate, Now.Date) > intKeepClosedChatsForDays Then
                    Vis.Value.IsRemoved = True
                End If
            Next

            Dim VisToRemove = FindForRemove()
            If VisToRemove IsNot Nothing Then

                Do
                    blnRemoved = True
                    Remove(VisToRemove.ChatUID)
                    VisToRemove = FindForRemove()
                Loop While VisToRemove IsNot Nothing

            End If

            Return blnRemoved

        Catch ex As Exception
            SystemError("colChattingVisitors.RemoveOld", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores a full chat transcript. If the header has a colon after position 0, it is split and
    ''' its fourth field (index 3) is the ChatUID. Otherwise the header's number is taken as a
    ''' connection and the active visitor chat on it is used. A header with too few fields throws
    ''' and yields Nothing.
    ''' </summary>
    Public Function UpdateCurrentChat(Header As String, ByRef Text As String) As clsChattingVisitor

        Try

            Dim ThisVis As clsChattingVisitor

            'Get path identifier

            If Header.IndexOf(":") > 0 Then
                Dim arr = Split(Header, ":")
                Dim chatUID = arr(3)
                ThisVis = ChattingVisitorFromChatUID(chatUID)
            Else
                ThisVis = ActiveChatFromConnection(Header.IntFromString)
            End If

            If ThisVis IsNot Nothing Then

                ' The transcript replaces the chat data and the chat's Site is refreshed from the
                ' entry. Contact email and pre-chat survey are then reconciled from the new data.
                ThisVis.Chat.ChatData = Text
                ThisVis.Chat.Site = ThisVis.Site
                MatchSurveyToContact(ThisVis)

            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateCurrentChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills an empty ContactEmail from the chat, preferring LeftMessageEmail, then
    ''' LastEmailFromSurvey, then LastEmailExtracted; a known email is never overwritten. The
    ''' pre-chat survey is then given the entry to match its answers against.
    ''' </summary>
    Private Sub MatchSurveyToContact(ThisChattingVisitor As clsChattingVisitor)

        Try

            'If we dont already know the visitors email then pass on the details from the PreChatSurvey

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

        Catch ex As Exception
            SystemError("colChattingVisitors.MatchSurveyToContact", "")
        End Try

    End Sub

    ''' <summary>
    ''' Header is passed where an integer connection is expected, so it must hold a number;
    ''' otherwise the conversion throws and Nothing is returned. After the chat's WrapUp.XML is set,
    ''' its wrap-up values are copied to the site's ChatWrapUp with ReceivedFromServer set.
    ''' ChatAccepted copies those site values into newly accepted chats of that site.
    ''' </summary>
    Public Function UpdateChatWrapUp(Header As String, Text As String) As clsChattingVisitor

        Try

            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromConnection(Header)

            If ThisVis Is Nothing Then Return Nothing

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

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateChatWrapUp", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates or refreshes one entry from a tab-separated record. The old format has the ChatUID
    ''' in field 9; the new format has it in field 10, with one extra field shifting the later ones.
    ''' A record without a ChatUID returns Nothing. Field 4 holds the waited seconds, which drive
    ''' LastDate, StartDate and Notified30. New entries are added only after all fields are loaded,
    ''' and a GEOIP lookup may then be requested.
    ''' </summary>
    Public Function UpdateChatter(ByRef Sites As dctSites, ByRef Text As String, Optional IsNewFormat As Boolean = False) As clsChattingVisitor

        Try

            Dim ThisVis As clsChattingVisitor
            Dim blnNewVis As Boolean
            Dim intSeconds As Integer
            Dim Header As String

            Dim Field() As String = Text.Split(ControlChars.Tab)

            If IsNewFormat = False Then
                Header = Field(9)
            Else
                Header = Field(10)
            End If

            ' A field of 8 or more characters is not parsed and leaves intSeconds at 0; "45", for
            ' example, gives 45 seconds.
            If Field(4).Length < 8 Then
                intSeconds = Field(4).IntFromString
            End If

            If Header.Length = 0 Then Return Nothing

            'Try to Find the matching record

            ThisVis = Me(Header)


            'If we didnt find it then create new record
            If ThisVis Is Nothing Then

                ThisVis = New clsChattingVisitor(MyServer)
                ThisVis.ChatUID = Header
                ' LastDate is cleared for a new record. The parsing below sets it again from field
                ' 4, since a new record always passes the TalkingToConnection = 0 Or blnNewVis
                ' test.
                ThisVis.LastDate = Nothing
                ThisVis.LastCEV = Text
                blnNewVis = True

            Else
                ThisVis.LastCEV = Text

            End If

            'Load or Update this record

            With ThisVis

                If IsNewFormat = False Then

                    .Connection = Field(0).IntFromString
                    .IPAddress = Field(1)
                    .VisitorName = Field(2)

                    If .VisitorName.IndexOf("%20") > 0 Then
                        .VisitorName = .VisitorName.Replace("%20", Space(1))
                    End If

                    .Domain = Field(3)
                    .Site = Sites.SiteFromDomain(.Domain)

                    ' In the old format, field 5 is either "Q:n" for a queued visitor or the
                    ' connection of the operator holding the chat. "Q:3" gives QueuePosition 3 and
                    ' no operator; "17" gives TalkingToConnection 17 and QueuePosition 0.
                    If Mid(Field(5), 1, 2) = "Q:" Then
                        .QueuePosition = Mid(Field(5), 3).IntFromString
                        .TalkingToConnection = 0
                    Else
                        .TalkingToConnection = Field(5).IntFromString
                        .QueuePosition = 0
                    End If

                    ' LastDate is recomputed from the waited seconds only for untaken or new
                    ' chats, so a taken chat keeps the LastDate it had. For example, field 4 = 45
                    ' sets LastDate 45 seconds before now.
                    If .TalkingToConnection = 0 Or blnNewVis = True Then
                        .SecondsSinceLast = Field(4).IntFromString
                        .LastDate = DateAdd("s", -.SecondsSinceLast, Now)
                    End If

                    ' A new entry's StartDate gets the same back-dated time. If the visitor has
                    ' already waited longer than the site's ChatSLAWarning, or longer than 30
                    ' seconds when there is no site, Notified30 is set straight away. For example,
                    ' 45 s against a warning of 30 sets it.
                    If blnNewVis = True Then
                        .StartDate = DateAdd("s", -.SecondsSinceLast, Now)
                        If .Site IsNot Nothing Then
                            If intSeconds > .Site.ChatSLAWarning Then
                                .Notified30 = True
                            End If
                        Else
                            If intSeconds > 30 Then
                                .Notified30 = True
                            End If
                        End If
                    End If

                    ' SecondsSinceLast ends up as intSeconds either way, which is 0 when field 4
                    ' was too long to parse.
                    .SecondsSinceLast = intSeconds

                    .Department = Field(6)
                    .Language = Field(7)
                    .Translating = Field(8).BoolFromString

                    ' In the old format, field 10 carries the monitoring operator's name and is
                    ' read only when the visitor is not queued.
                    If .QueuePosition = 0 Then
                        .MonitoredByName = Field(10)
                    End If

                    .WantsSkills = Field(11)

                    .VisitorUsername = Field(12)

                    .IsOtherOperator = False

                    ' A taken chat is marked as started. An untaken one has its closed, closing,
                    ' finished and typing flags reset, so an entry listed as untaken is not left
                    ' looking closed.
                    If .TalkingToConnection > 0 Then
                        If .Chat IsNot Nothing Then
                            .Chat.HasStartedChatting = True
                        End If
                    Else
                        If .Chat IsNot Nothing Then
                            .Chat.IsOtherOperator = False
                            .Chat.IsClosed = False
                            .Chat.IsClosing = False
                            .Chat.IsFinishedByVisitor = False
                            .Chat.IsVisitorTyping = False
                        End If
                    End If

                    ' The site's visitor record is linked once, by IP and username, while the chat
                    ' has none yet. Its country, city and organisation fill the location only if
                    ' Location is still empty.
                    If (.Chat IsNot Nothing) AndAlso (.Chat.Visitor Is Nothing) AndAlso (.Site IsNot Nothing) Then
                        .Chat.Visitor = .Site.Visitors.VisitorFromIP(.IPAddress, .VisitorUsername)
                        If (.Chat.Visitor IsNot Nothing) Then
                            If .Location.Length = 0 Then
                                .LocationCountry = .Chat.Visitor.CountryName
                                .LocationCity = .Chat.Visitor.City
                                .LocationOrganization = .Chat.Visitor.OrganisationName
                            End If
                        End If
                    End If

                Else

                    .Connection = Field(0).IntFromString
                    .IPAddress = Field(1)
                    .VisitorName = Field(2)

                    If .VisitorName.IndexOf("%20") > 0 Then
                        .VisitorName = .VisitorName.Replace("%20", Space(1))
                    End If

                    .Domain = Field(3)
                    .Site = Sites.SiteFromDomain(.Domain)

                    ' In the new format, queue position and operator connection arrive in separate
                    ' fields 5 and 6, so no "Q:" prefix is parsed.
                    .QueuePosition = Field(5).IntFromString
                    .TalkingToConnection = Field(6).IntFromString

                    If .TalkingToConnection = 0 Or blnNewVis = True Then
                        .SecondsSinceLast = Field(4).IntFromString
                        .LastDate = DateAdd("s", -.SecondsSinceLast, Now)
                    End If

                    If blnNewVis = True Then
                        .StartDate = DateAdd("s", -.SecondsSinceLast, Now)
                        If .Site IsNot Nothing Then
                            If intSeconds > .Site.ChatSLAWarning Then
                                .Notified30 = True
                            End If
                        Else
                            If intSeconds > 30 Then
                                .Notified30 = True
                            End If
                        End If
                    End If

                    .SecondsSinceLast = intSeconds

                    .Department = Field(7)
                    .Language = Field(8)
                    .Translating = Field(9).BoolFromString

                    ' Here MonitoredByName is always read from field 11, queued or not. Fields 14
                    ' and 15 add the server's sentiment score and a location string.
                    .MonitoredByName = Field(11)
                    .WantsSkills = Field(12)

                    .VisitorUsername = Field(13)

                    .SentimentScoreServer = Field(14).IntFromString
                    .Location = Field(15)

                    .IsOtherOperator = False

                    If .TalkingToConnection > 0 Then
                        If .Chat IsNot Nothing Then
                            .Chat.HasStartedChatting = True
                        End If
                    Else
                        If .Chat IsNot Nothing Then
                            .Chat.IsOtherOperator = False
                            .Chat.IsClosed = False
                            .Chat.IsClosing = False
                            .Chat.IsFinishedByVisitor = False
                            .Chat.IsVisitorTyping = False
                        End If
                    End If

                    If (.Chat IsNot Nothing) AndAlso (.Chat.Visitor Is Nothing) AndAlso (.Site IsNot Nothing) Then
                        .Chat.Visitor = .Site.Visitors.VisitorFromIP(.IPAddress, .VisitorUsername)
                        If (.Chat.Visitor IsNot Nothing) Then
                            If .Location.Length = 0 Then
                                .LocationCountry = .Chat.Visitor.CountryName
                                .LocationCity = .Chat.Visitor.City
                                .LocationOrganization = .Chat.Visitor.OrganisationName
                            End If
                        End If
                    End If

                End If

            End With

            ' Adding after loading means the entry is fully populated by the time it appears in
            ' the dictionary.
            If blnNewVis = True Then
                Add(ThisVis)
            End If

            If ThisVis.Site IsNot Nothing Then

                ' Translation is switched off for visitors whose site has translation disabled.
                If ThisVis.Translating = True And ThisVis.Site.TranslationActive = False Then
                    ThisVis.Translating = False
                End If

                ' A GEOIP lookup is requested while the location is still empty, and always when
                ' no site is known. UpdateGEOIP applies the answer.
                If ThisVis.Location.Length = 0 Then
                    MyServer.RequestGEOIP(ThisVis)
                End If

            Else

                'Request the GEOIP of the site for this visitor
                MyServer.RequestGEOIP(ThisVis)

            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateChatter", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Attaches a newly received site to each entry that still has no site and whose Domain
    ''' matches, such as entries whose domain had no site when UpdateChatter ran. Returns True if
    ''' any entry was attached.
    ''' </summary>
    Public Function SiteReceived(ThisSite As clsSite) As Boolean

        Try

            Dim blnMatches As Boolean

            For Each Vis In Dictionary
                If Vis.Value.Site Is Nothing Then
                    If Vis.Value.Domain = ThisSite.Domain Then
                        Vis.Value.Site = ThisSite
                        blnMatches = True
                    End If
                End If
            Next

            Return blnMatches

        Catch ex As Exception
            SystemError("colChattingVisitors.SiteReceived", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Parses "from:to:ChatUID", splitting into at most three parts so a ChatUID containing colons
    ''' stays whole. Returns the active visitor chat on the from-connection. When there is none and
    ''' QueueIt is True, the raw text is queued on the server, and Update retries it if the entry is
    ''' still under 1000 ms old.
    ''' </summary>
    Public Function ChatTransfer(Text As String, Optional QueueIt As Boolean = True) As clsChattingVisitor

        Try

            Dim field() As String = Text.Split(":".ToCharArray, 3)

            Dim FromConnection = field(0)
            Dim ToConnection = field(1)
            Dim strChatUID = field(2)

            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(FromConnection.IntFromString)
            Dim ThisOperator As clsConnectedUser = MyServer.ConnectedUsers.ConnectedUserFromConnection(ToConnection.IntFromString)

            If ThisVis Is Nothing Then
                If QueueIt = True Then
                    MyServer.TransferQueue.Add(New clsTransferQueue(Text))
                End If
            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.ChatTransferRequest", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text is "connection:operatorName". Closes the active chat on that connection locally: a
    ''' finish line naming the operator is appended, waiting, typing and preview state are cleared,
    ''' and IsChatWasAquired is set.
    ''' </summary>
    Public Function ChatAquired(Text As String) As clsChattingVisitor

        Try

            Dim Fields() As String = Text.Split(CChar(":"))
            Dim Connection As Integer = Fields(0).IntFromString
            Dim OperatorName As String = Fields(1)
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection)

            If Not ThisVis Is Nothing Then
                Dim objLine As New clsChatLine
                objLine.Text = "Chat has been aquired by " & OperatorName
                objLine.IsFinish = True
                ThisVis.Chat.ChatLines.Add(objLine)
                ThisVis.Chat.IsFinishedByVisitor = True
                ThisVis.Chat.IsWaitingForResponse = False
                ThisVis.Chat.IsVisitorTyping = False
                ThisVis.Chat.DateFinished = Now
                ThisVis.Chat.PreviewMessage = ""
                ThisVis.Chat.ChatWaitingForOperator = False
                ThisVis.Chat.IsChatWasAquired = True
            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.ChatAquired", "")
            Return Nothing
        End Try

    End Function

    Public Function TypingStatus(CMD As String, Text As String) As clsChattingVisitor

        Try

            Dim intConnection As Integer
            Dim intPos As Integer = InStr(Text, ":")

            If intPos > 0 Then
                intConnection = Mid(Text, 1, intPos - 1).IntFromString
                Text = Mid(Text, intPos + 1)
            Else
                intConnection = Text.IntFromString
            End If

            Dim ThisVis As clsChattingVisitor = Nothing

            Select Case CMD

                Case "@1", "@M1"
                    ThisVis = ActiveChatFromConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsVisitorTyping = True
                    End If

                Case "@0", "@M0"
                    ThisVis = ActiveChatFromConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsVisitorTyping = False
                    End If

                Case "@C1"
                    ThisVis = ChattingVisitorFromOperatorConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsOtherOperatorTyping = True
                    End If

                Case "@C0"
                    ThisVis = ChattingVisitorFromOperatorConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsOtherOperatorTyping = False
                    End If

                Case "@MC1"
                    ThisVis = ChattingVisitorMonitoredFromOperatorConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsOtherOperatorTyping = True
                    End If

                Case "@MC0"
                    ThisVis = ChattingVisitorMonitoredFromOperatorConnection(intConnection)
                    If ThisVis IsNot Nothing Then
                        ThisVis.Chat.IsOtherOperatorTyping = False
                    End If

            End Select

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.TypingStatus", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Starts a chat for the connection before the first colon. TryParse leaves connection at 0
    ''' when that part is not numeric, and the 0 is passed on to StartChat.
    ''' </summary>
    Public Function AutoAcceptChat(msg As String) As clsChattingVisitor
        Try
            Dim connection As Integer
            Integer.TryParse(msg.Split(CType(":", Char))(0), connection)
            Return StartChat(connection)
        Catch ex As Exception
            SystemError("colChattingVisitors.AutoAcceptChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text is "ChatUID:skillIDs:chatURL", parsed with 1-based Mid against 0-based IndexOf
    ''' positions; "AB12:3,7:path/c" gives ChatUID "AB12", skills "3,7" and URL "path/c". Everything
    ''' after the second colon is kept, so the URL may itself contain colons. With only one colon,
    ''' skills and URL stay empty. With no colon, or a leading one, ChatUID is empty and Nothing is
    ''' returned.
    ''' </summary>
    Public Function ChatAccepted(Text As String) As clsChattingVisitor

        Try

            Dim chatUID As String = ""
            Dim skills_IDs As String = ""
            Dim chatURL As String = ""

            Dim p = Text.IndexOf(":")

            If p > 0 Then
                chatUID = Mid(Text, 1, p)
                Text = Mid(Text, p + 2)

                p = Text.IndexOf(":")

                If p <> -1 Then
                    skills_IDs = Mid(Text, 1, p)
                    Text = Mid(Text, p + 2)
                    chatURL = Text
                End If

            End If

            If chatUID.Length = 0 Then
                Return Nothing
            End If

            ' Get the Chatting Visitor object
            Dim ThisChattingVisitor As clsChattingVisitor = ChattingVisitorFromChatUID(chatUID)

            ' Resets the existing chat for this client as its operator: connection, identity and
            ' language come from the entry, start times are set to now, and this client's licence
            ' name becomes CurrentOperator.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Chat IsNot Nothing Then
                With ThisChattingVisitor.Chat
                    .Connection = ThisChattingVisitor.Connection
                    .ChatUID = chatUID
                    .ChatURL = chatURL
                    .IPAddress = ThisChattingVisitor.IPAddress
                    .Language = ThisChattingVisitor.Language
                    .Translation = ThisChattingVisitor.Translating
                    .Username = ThisChattingVisitor.VisitorUsername
                    .DateStarted = Now
                    .CurrentOperatorLastKeyPress = Now
                    .CurrentOperator = MyServer.ServerLicence.MyName.Trim
                    .CurrentOperatorTypedText = ""
                    .VisitorName = ThisChattingVisitor.VisitorName
                    .HasStartedChatting = True
                    .IsOperatorTyping = False
                    .IsMonitoredByMe = False
                    .VisitDetailRequestedCount = 0

                    If ThisChattingVisitor.Site IsNot Nothing Then
                        .SiteKey = ThisChattingVisitor.Site.SiteKey
                        .Site = ThisChattingVisitor.Site
                        .Domain = ThisChattingVisitor.Site.Domain

                        ' Translation stays on only if the site allows it; with no site it is
                        ' always off.
                        If ThisChattingVisitor.Site.TranslationActive = False And .Translation = True Then .Translation = False

                        ' Wrap-up settings are copied only once UpdateChatWrapUp has stored them
                        ' on the site.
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

                ThisChattingVisitor.RequiredSkillIDs = skills_IDs
                ' Setting TalkingToConnection to the licence connection makes CountMyActiveChats
                ' and the wrap-up counters treat this chat as this client's.
                ThisChattingVisitor.TalkingToConnection = MyServer.ServerLicence.MyConnection

                Return ThisChattingVisitor
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.ChatAccepted", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Text is "connection:operatorName", and the message arrives separately. It is appended to the
    ''' active visitor chat as a whispered line tagged with that operator. A Text without a colon
    ''' throws on arr(1) and returns Nothing.
    ''' </summary>
    Public Function ChatWhisperReceived(Text As String, Message As String) As clsChattingVisitor

        Try

            Dim arr() As String = Text.Split(":"c)
            Dim intConnection As Integer = arr(0).IntFromString
            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(intConnection)

            If ThisVis IsNot Nothing Then
                Dim TheChatLine As New clsChatLine
                TheChatLine.Text = Message
                TheChatLine.OperatorName = arr(1)
                TheChatLine.Whispered = True
                ThisVis.Chat.ChatLines.Add(TheChatLine)
            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.ChatWhisperReceived", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gives an untaken active visitor chat a fresh clsChat for this client. Listen lines are
    ''' cleared, and the new chat copies the entry's identity and language with this client's name
    ''' as operator. A chat already taken is returned unchanged. Nothing is returned when there is
    ''' no active chat on the connection or the entry has no site.
    ''' </summary>
    Public Function StartChat(Connection As Integer) As clsChattingVisitor

        Try

            Dim ThisChattingVisitor As clsChattingVisitor = ActiveChatFromConnection(Connection)

            If ThisChattingVisitor IsNot Nothing Then
                If Not ThisChattingVisitor.Chat.IsActive Then Return Nothing
                If ThisChattingVisitor.TalkingToConnection = 0 Then

                    ThisChattingVisitor.ChatListenLines.Clear()

                    Dim NewChat As clsChat
                    Dim ThisSite As clsSite = ThisChattingVisitor.Site

                    If ThisSite IsNot Nothing Then

                        NewChat = New clsChat(ThisChattingVisitor, MyServer)

                        With NewChat
                            .Connection = Connection
                            .Domain = ThisSite.Domain
                            .ChatUID = ThisChattingVisitor.ChatUID
                            .IPAddress = ThisChattingVisitor.IPAddress
                            .Language = ThisChattingVisitor.Language
                            .Translation = ThisChattingVisitor.Translating
                            .Username = ThisChattingVisitor.VisitorUsername
                            .VisitorName = ThisChattingVisitor.VisitorName
                            .IsOperatorTyping = False
                            .IsChatWasAquired = False
                            .CurrentOperator = MyServer.MyConnectedUser.MyName.Trim
                            .CurrentOperatorLastKeyPress = Now
                            .CurrentOperatorTypedText = ""
                            .DateStarted = Now
                            .VisitDetailRequestedCount = 0
                            .ChatLines.Clear()

                        End With

                        ThisChattingVisitor.Chat = NewChat

                    Else
                        Return Nothing
                    End If

                End If

                Return ThisChattingVisitor

            Else

                Return Nothing

            End If


        Catch ex As Exception
            SystemError("colChattingVisitors.StartChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Only flags the entry and its chat as removed; the entry stays in the dictionary until
    ''' RemoveMarkedForRemove runs, for example from Update. If TalkingToMe is set, the chat is also
    ''' closed: finish and closed dates and flags are set, and typing, waiting and preview are
    ''' cleared.
    ''' </summary>
    Public Function RemoveChat(ChatUID As String) As clsChattingVisitor

        Try

            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)

            If ThisVis IsNot Nothing Then
                ThisVis.IsRemoved = True
                ThisVis.Chat.IsRemoved = True
                If ThisVis.TalkingToMe Then
                    ThisVis.ClosedDate = Now
                    ThisVis.Chat.DateFinished = Now
                    ThisVis.Chat.IsClosed = True
                    ThisVis.Chat.IsFinishedByVisitor = True
                    ThisVis.Chat.IsVisitorTyping = False
                    ThisVis.Chat.IsWaitingForResponse = False
                    ThisVis.Chat.IsOperatorTyping = False
                    ThisVis.Chat.PreviewMessage = ""

                End If
                Return ThisVis
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.EndChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Acts when this client monitors the active chat on that connection and has not requested to
    ''' acquire it. It appends a finish line saying the current operator (TalkingToName) left, built
    ''' from TextStrings.HasLeftTheConversation.
    ''' </summary>
    Public Function OperatorEndedMonitoring(Text As String) As clsChattingVisitor

        Try

            Dim Connection = Text.Split(":"c)(0).IntFromString
            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(Connection)

            If Vis IsNot Nothing AndAlso (Vis.Chat.IsMonitoredByMe And Vis.Chat.IsChatAquireRequested = False) Then
                Dim objLine As New clsChatLine
                Dim strOperatorName As String = TextStrings.HasLeftTheConversation
                objLine.OperatorName = Vis.TalkingToName
                strOperatorName = TextStrings.ReplaceValues(strOperatorName, objLine.OperatorName, "", "")
                objLine.IsOperator = True
                objLine.IsFinish = True
                objLine.Text = strOperatorName
                Vis.Chat.ChatLines.Add(objLine)
            End If

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.OperatorEndedMonitoring", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header is "prefix:ChatUID:score". The score is stored on the entry with that ChatUID, if
    ''' there is one.
    ''' </summary>
    Public Function UpdateServerScoredSentiment(Header As String) As clsChattingVisitor

        Try

            Dim arr() As String = Header.Split(":"c)
            Dim ChatUID As String = arr(1)
            Dim SentimentScore As Integer = arr(2).IntFromString

            Dim Vis As clsChattingVisitor = ChattingVisitorFromChatUID(ChatUID)

            If Vis IsNot Nothing Then Vis.SentimentScoreServer = SentimentScore

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateServerScoredSentiment", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The ChatUID is the fifth colon-separated header field (index 4), trimmed. PostChat picks
    ''' which survey receives the XML, and the indexed ClientXML setter is given the entry as well.
    ''' </summary>
    Public Function UpdateSurvey(Header As String, ByRef XMLText As String, Optional PostChat As Boolean = False) As clsChattingVisitor

        Try

            Dim x As New clsXML
            Dim Vis As clsChattingVisitor
            Dim Arr() As String

            Arr = Header.Split(":"c)
            Dim chatUID As String = Arr(4).Trim

            'Find the record

            Vis = ChattingVisitorFromChatUID(chatUID)

            If Vis IsNot Nothing Then
                If PostChat = False Then
                    Vis.Chat.PreChatSurvey.ClientXML(Vis) = XMLText
                Else
                    Vis.Chat.PostChatSurvey.ClientXML(Vis) = XMLText
                End If
            End If

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateSurvey", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores the visitor's preview text and when it arrived. ChatAquired, RemoveChat and the
    ''' visitor-left messages in UpdateMessage clear it again.
    ''' </summary>
    Public Function UpdatePreview(Connection As String, Message As String) As clsChattingVisitor

        Try

            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(Connection.IntFromString)

            If Vis Is Nothing Then Return Nothing

            If Vis.Chat Is Nothing Then Return Nothing

            Vis.Chat.PreviewMessage = Message
            Vis.Chat.PreviewReceived = Date.Now

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdatePreview", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a link line for a visitor upload. Text is either "display&lt;tab&gt;URL" or a file
    ''' path. A path starting with "/" plus the site domain is cut to the part after the last "/",
    ''' and the URL becomes ChatDownloadURL plus "uploads/" plus that name. The display name drops
    ''' everything up to the first "_". For example, domain "siteA" and "/siteA/f/123_report.pdf"
    ''' give file "123_report.pdf" and display "report.pdf".
    ''' </summary>
    Public Function UpdateFileUpload(Connection As String, ByVal Text As String) As clsChattingVisitor

        Try

            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(Connection.IntFromString)

            If Vis Is Nothing Then Return Nothing

            Dim URL As String
            Dim strDisplay As String

            Dim p As Integer = Text.IndexOf(vbTab)
            If p > 0 Then
                strDisplay = Mid(Text, 1, p)
                URL = Mid(Text, p + 2)
            Else
                ' This branch reads Vis.Site.Domain, so an entry without a site throws and the
                ' method returns Nothing.
                If Mid(Text, 1, Vis.Site.Domain.Length + 1) = "/" & Vis.Site.Domain Then
                    Dim intPos = Text.LastIndexOf("/")
                    Text = Mid(Text, intPos + 2)
                End If
                ''Create a URL and a dispaly name
                URL = Vis.ChatDownloadURL & "uploads/" & Text

                strDisplay = Text
                Dim intpos2 = strDisplay.IndexOf("_")
                If intpos2 > 0 Then
                    strDisplay = Mid(strDisplay, intpos2 + 2)
                End If

            End If

            Vis.Chat.AddLineLinkFromVisitor(strDisplay, URL)

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateFileUpload", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Handles a visitor message on the active chat for that connection. An embedded Suggest tag is
    ''' stored as the server suggestion, with any Attachment tag split off, and removed from the
    ''' text. An OnDemandField tag turns the remaining text into an answer for that pre-chat survey
    ''' field. The line is then added and the chat flagged as waiting for the operator.
    ''' </summary>
    Public Function UpdateMessage(Connection As String, Message As String) As clsChattingVisitor

        Try

            Dim SearchConnection = Connection.IntFromString
            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(SearchConnection)

            If Vis IsNot Nothing Then

                Dim Suggestion = Message.ExtractTag("Suggest")
                If Suggestion.Length > 0 Then
                    Vis.Chat.LastServerSuggestionAttachment = Suggestion.ExtractTag("Attachment")
                    Suggestion = Suggestion.RemoveTag("Attachment")
                    Message = Message.RemoveTag("Suggest")
                    Vis.Chat.LastServerSuggestion = Suggestion
                End If

                Dim OnDemand = Message.ExtractTag("OnDemandField")
                If OnDemand.Length > 0 Then
                    Message = Message.RemoveTag("OnDemandField")
                    Dim Ans As New clsSurveyResult
                    Ans.FieldName = OnDemand
                    Ans.FieldValue = Message
                    Vis.Chat.PreChatSurvey.Add(Ans)
                    Message = Ans.FieldValue
                End If

                Vis.Chat.AddLine(Message, False, Date.MinValue)
                Vis.Chat.ChatWaitingForOperator = True

                ' These two exact messages, compared in lower case, end the chat from the visitor
                ' side. Any other message on a chat where TalkingToMe is set marks HasTalkedToMe,
                ' which later decides whether RemoveMarkedForRemove archives the chat.
                If (Message.ToLower = "visitor has left the conversation." Or
                        Message.ToLower = "chat has been aquired by admin or supervisor.") _
                        Then

                    Vis.Chat.IsFinishedByVisitor = True
                    Vis.Chat.IsVisitorTyping = False
                    Vis.Chat.DateFinished = Now
                    Vis.Chat.PreviewMessage = ""
                    Vis.Chat.ChatWaitingForOperator = False

                ElseIf Vis.TalkingToMe = True Then

                    Vis.HasTalkedToMe = True

                End If

                ' An email found in the conversation fills ContactEmail only when none is known
                ' yet.
                If Vis.ContactEmail.Length = 0 Then
                    Vis.ContactEmail = Vis.Chat.LastEmailExtracted
                End If

            End If

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateMessage", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Handles a message from another operator. If no operator chat exists yet but the operator is
    ''' connected, AddChatWithOperator creates it and loads its cache. The operator is flagged as
    ''' chatting to and waiting on this client. Unlike UpdateMessage there is no OnDemandField
    ''' handling, and the new line is saved with LastLineCacheSave.
    ''' </summary>
    Public Function UpdateMessageFromOperatorChat(ByRef Operators As dctConnectedUsers, Connection As Integer, Message As String) As clsChattingVisitor

        Try

            Dim Vis As clsChattingVisitor = ChattingVisitorFromOperatorConnection(Connection)
            Dim [Operator] As clsConnectedUser = Operators.ConnectedUserFromConnection(Connection)

            If Vis Is Nothing AndAlso [Operator] IsNot Nothing Then
                Vis = AddChatWithOperator([Operator], False)
            End If

            If [Operator] IsNot Nothing Then
                [Operator].IsChattingToMe = True
                [Operator].IsWaitingForResponseFromMe = True
                [Operator].IsTyping = False
            End If

            If Vis IsNot Nothing Then

                Dim Suggestion = Message.ExtractTag("Suggest")
                If Suggestion.Length > 0 Then
                    Vis.Chat.LastServerSuggestionAttachment = Suggestion.ExtractTag("Attachment")
                    Suggestion = Suggestion.RemoveTag("Attachment")
                    Message = Message.RemoveTag("Suggest")
                    Vis.Chat.LastServerSuggestion = Suggestion
                End If

                Vis.Chat.IsOtherOperatorTyping = False
                Vis.Chat.AddLine(Message, False, Date.MinValue)
                Vis.Chat.ChatWaitingForOperator = True
                Vis.LastLineCacheSave()

            End If

            Return Vis


        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateMessageFromOperatorChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same setup as UpdateMessageFromOperatorChat, but the message is "display&lt;tab&gt;URL" and
    ''' becomes a link line. Without a tab, the whole message is the display text and the URL stays
    ''' empty.
    ''' </summary>
    Public Function UpdateLinkFromOperatorChat(ByRef Operators As dctConnectedUsers, Connection As Integer, Message As String) As clsChattingVisitor

        Try

            Dim Vis As clsChattingVisitor = ChattingVisitorFromOperatorConnection(Connection)
            Dim [Operator] As clsConnectedUser = Operators.ConnectedUserFromConnection(Connection)

            If Vis Is Nothing AndAlso [Operator] IsNot Nothing Then
                Vis = AddChatWithOperator([Operator], False)
            End If

            If [Operator] IsNot Nothing Then
                [Operator].IsChattingToMe = True
                [Operator].IsWaitingForResponseFromMe = True
                [Operator].IsTyping = False
            End If

            Dim strDisplay As String = ""
            Dim URL As String = ""
            Dim P As Integer = Message.IndexOf(vbTab)

            If P > 0 Then
                strDisplay = Mid(Message, 1, P)
                URL = Mid(Message, P + 2)
            Else
                strDisplay = Message
            End If

            If Vis IsNot Nothing Then

                Vis.Chat.IsOtherOperatorTyping = False
                Dim objLine As New clsChatLine
                objLine.IsLink = True
                objLine.FileURL = URL
                objLine.Text = strDisplay
                Vis.Chat.ChatLines.Add(objLine)
                Vis.Chat.ChatWaitingForOperator = True
                Vis.LastLineCacheSave()

            End If

            Return Vis


        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateLinkFromOperatorChat", "")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Confirms that this client now monitors the active chat on the connection. It also clears any
    ''' acquire request or acquired state, which OperatorEndedMonitoring checks.
    ''' </summary>
    Public Function UpdateMonitoring(Text As String) As clsChattingVisitor

        Try

            Dim arr = Text.Split(":"c)
            Dim Connection = arr(0).IntFromString

            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(Connection)

            If Vis IsNot Nothing Then


                Vis.Chat.Connection = Vis.Connection
                Vis.Chat.IsMonitoredByMe = True
                Vis.Chat.IsChatWasAquired = False
                Vis.Chat.IsChatAquireRequested = False

            End If

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateMonitoring", "")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Text is "prefix:ChatUID&lt;tab&gt;message"; "L:AB12&lt;tab&gt;Hello" gives ChatUID "AB12"
    ''' and message "Hello". The line joins the entry's listen lines, and its local-language text is
    ''' appended to ChatListenFullTextVisitor. Returns Nothing when the ChatUID is unknown or the
    ''' message is empty, which includes a Text without a tab.
    ''' </summary>
    Public Function UpdateListeningMessage(ByVal Text As String, Optional IsOperator As Boolean = False) As clsChattingVisitor

        Try

            Dim strMessage As String = ""
            Dim strChatUID As String = ""

            Dim P As Integer = Text.IndexOf(vbTab)
            If P > 0 Then
                strMessage = Mid(Text, P + 2)
                Text = Mid(Text, 1, P)
            End If

            P = Text.IndexOf(":")
            If P > 0 Then
                strChatUID = Mid(Text, P + 2)
            End If

            If strChatUID.Length > 0 Then

                Dim ThisVis = ChattingVisitorFromChatUID(strChatUID)

                If ThisVis IsNot Nothing Then

                    If strMessage.Length > 0 Then
                        Dim ThisLine = New clsChatLine
                        ThisLine.IsOperator = IsOperator
                        ThisLine.OperatorName = ThisVis.TalkingToName
                        ThisLine.VisitorName = ThisVis.VisitorName
                        ThisLine.Text = strMessage
                        ThisVis.ChatListenLines.Add(ThisLine)
                        ThisVis.ChatListenFullTextVisitor.AppendLine(ThisLine.LocalLanguageText)
                        Return ThisVis
                    End If
                End If
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateListeningMessage", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text is "transfer:ChatUID:name:...". A non-empty name adds a transfer line, the
    ''' TransferredTo text plus the name, to the listen lines. Fewer than three fields throw and
    ''' yield Nothing.
    ''' </summary>
    Public Function UpdateListeningTransfer(ByVal Text As String) As clsChattingVisitor

        Try

            'transfer:ChatUIT:Name:id

            Dim arr = Split(Text, ":")

            Dim ThisVis = ChattingVisitorFromChatUID(arr(1))

            If ThisVis IsNot Nothing Then

                Dim Transfer = arr(2)

                If Transfer.Length > 0 Then

                    Dim ThisLine = New clsChatLine
                    ThisLine.IsTransferLine = True
                    ThisLine.Text = TextStrings.TransferredTo & Space(1) & Transfer
                    ThisVis.ChatListenLines.Add(ThisLine)
                    Return ThisVis
                End If
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateListeningTransfer", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text is "SurveyID:ChatUID:...&lt;tab&gt;XML", and the XML goes to the entry's
    ''' ChatListenSurvey. Nothing is returned when there is no tab, or no colon before it.
    ''' </summary>
    Public Function UpdateListeningSurvey(ByVal XMLText As String) As clsChattingVisitor

        Try
            Dim strSurvey As String = ""

            Dim P As Integer = XMLText.IndexOf(vbTab)
            If P > 0 Then
                strSurvey = Mid(XMLText, 1, P)
                XMLText = Mid(XMLText, P + 2)
            Else
                Return Nothing
            End If

            'SurveyID:UID:Admin
            If strSurvey.Contains(":") = False Then Return Nothing

            Dim strChatUID As String = strSurvey.Split(":"c)(1)

            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromChatUID(strChatUID)
            If ThisVis IsNot Nothing Then
                ThisVis.ChatListenSurvey.ClientXML(ThisVis) = XMLText
                Return ThisVis
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateListeningSurvey", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text is "connection:operatorName&lt;tab&gt;message" for a chat this client monitors. An
    ''' operator line updates CurrentOperator and clears the waiting and operator-typing flags; a
    ''' visitor line sets waiting and clears visitor typing. Without a colon the connection stays 0,
    ''' and a non-numeric connection makes CInt throw, so Nothing is returned.
    ''' </summary>
    Public Function ChatMonitorMessageReceived(Text As String, FromOperator As Boolean, Optional IsUploadedFile As Boolean = False) As clsChattingVisitor

        Try

            Dim ConnAndOperatorName As String = ""
            Dim Msg As String = ""
            Dim Connection As Integer
            Dim OperatorName As String = ""

            Dim P As Integer = Text.IndexOf(vbTab)
            If P > 0 Then
                ConnAndOperatorName = Mid(Text, 1, P)
                Msg = Mid(Text, P + 2)
            Else
                Return Nothing
            End If

            P = ConnAndOperatorName.IndexOf(":")
            If P > 0 Then
                Connection = CInt(Mid(ConnAndOperatorName, 1, P))
                OperatorName = Mid(ConnAndOperatorName, P + 2)
            End If

            Dim ThisVis As clsChattingVisitor = ActiveChatFromConnection(Connection)

            If ThisVis IsNot Nothing Then

                If FromOperator = True Then
                    ThisVis.Chat.CurrentOperator = OperatorName.Trim
                End If

                ThisVis.Chat.AddLine(Msg, FromOperator, Date.MinValue)

                If FromOperator = True Then
                    ThisVis.Chat.IsWaitingForResponse = False
                    ThisVis.Chat.IsOtherOperatorTyping = False
                Else
                    ThisVis.Chat.IsWaitingForResponse = True
                    ThisVis.Chat.IsVisitorTyping = False
                End If

            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.ChatMonitorMessageReceived", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Works like the connection branch of UpdateCurrentChat: the header is the connection, and the
    ''' full transcript replaces the chat data before contact details are reconciled.
    ''' </summary>
    Public Function UpdateMonitoredChat(Header As String, Text As String) As clsChattingVisitor

        Try

            Dim Vis As clsChattingVisitor = ActiveChatFromConnection(Header.IntFromString)

            If Vis IsNot Nothing Then
                Vis.Chat.ChatData = Text
                Vis.Chat.Site = Vis.Site
                MatchSurveyToContact(Vis)
            End If

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateMonitoredChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The header's second field is the ChatUID. The transcript is stored as a previous chat only
    ''' when this client neither monitors nor holds the chat, so live chat data is not replaced by
    ''' it; otherwise Nothing is returned.
    ''' </summary>
    Public Function UpdatePreviousChatForListen(Header As String, Text As String) As clsChattingVisitor

        Try
            Dim arr() As String = Header.Split(":"c)

            Dim Vis As clsChattingVisitor = ChattingVisitorFromChatUID(arr(1))

            If Vis Is Nothing Then Return Nothing

            'Does this visitor have only the previous chat data, ie has this client not monitored, chatted
            ' or listened to this visitor.In that case this previous chat must be a result of Previous chat request
            ' from the client GUI to show previous chat for referance and is not a tpaical background previous chat
            ' request.

            If Not Vis.Chat.IsMonitoredByMe And Not Vis.TalkingToMe Then
                Vis.Chat.ChatData = Text
                Vis.Chat.IsPrevious = True
                Vis.Chat.Site = Vis.Site
                Return Vis
            End If

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdatePreviousChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the entry's PreviousChats from vbEsc-separated records. Each record is
    ''' tab-separated as start date, visitor name, ChatUID, operator, department and chat length in
    ''' seconds. EndDate is start plus length, so 10:00:00 and 300 give 10:05:00. Contact and
    ''' location details come from the current entry. A start date Date.Parse cannot read throws,
    ''' returning Nothing and leaving the list partly filled.
    ''' </summary>
    Public Function UpdatePreviousChatsForVisitor(Header As String, Text As String) As clsChattingVisitor

        Try
            Dim arr() As String = Header.Split(":"c)
            Dim IPAddress As String = arr(0)
            Dim UserName As String = arr(1)

            Dim Vis As clsChattingVisitor = ChattingVisitorFromIP(IPAddress, UserName, "")
            Dim arrChats() As String = Text.Split(vbEsc)

            If Vis Is Nothing Then Return Nothing

            Vis.PreviousChats = New dctPreviousChats

            For i As Integer = 0 To arrChats.Count - 1
                If arrChats(i).Length > 0 Then

                    Dim ChatDetail As String() = arrChats(i).Split(ControlChars.Tab)

                    Dim PreviousChat As New clsPreviousChat

                    PreviousChat.Site = Vis.Site
                    PreviousChat.StartDate = Date.Parse(ChatDetail(0))
                    PreviousChat.VisitorName = ChatDetail(1)
                    PreviousChat.ChatUID = ChatDetail(2)
                    PreviousChat.TakenByUser = ChatDetail(3)
                    PreviousChat.TakenByDept = ChatDetail(4)
                    PreviousChat.ChattedForSeconds = ChatDetail(5).IntFromString
                    PreviousChat.EndDate = PreviousChat.StartDate.AddSeconds(PreviousChat.ChattedForSeconds)
                    PreviousChat.City = Vis.LocationCity
                    PreviousChat.ContactCompany = Vis.ContactCompany
                    PreviousChat.ContactEmail = Vis.ContactEmail
                    PreviousChat.ContactName = Vis.ContactName
                    PreviousChat.ContactStreet = Vis.ContactStreet
                    PreviousChat.ContactTelephone = Vis.ContactTelephone
                    PreviousChat.ContactWeb = Vis.ContactWeb
                    PreviousChat.CountryName = Vis.LocationCountry
                    Vis.PreviousChats.Add(PreviousChat)

                End If
            Next

            Return Vis

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdatePreviousChatsForVisitor", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Searches the PreviousChats of every entry for the ChatUID in the header's second field, and
    ''' lets that record parse the detail text. The first record found wins.
    ''' </summary>
    Public Function UpdatePreviousChatForVisitor(Header As String, Text As String) As clsPreviousChat
        Try
            Dim strChatUID As String = Header.Split(":"c)(1)
            Dim ThisPreviousChat As clsPreviousChat

            For Each Vis In Dictionary
                If Vis.Value.PreviousChats.Count > 0 Then
                    ThisPreviousChat = Vis.Value.PreviousChats.Item(strChatUID)
                    If ThisPreviousChat IsNot Nothing Then
                        ThisPreviousChat.UpdateChatDetail(MyServer, Text, strChatUID)
                        Return ThisPreviousChat
                    End If
                End If
            Next

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdatePreviousChat", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Text starts with the connection, looked up whether or not its chat is active. An untaken
    ''' visitor entry gets a fresh chat with this client's licence name as operator, much as
    ''' StartChat does. The entry is flagged IsTransfer whether or not it was already taken. It must
    ''' have a site, since its Domain is read; otherwise Nothing is returned.
    ''' </summary>
    Public Function AttendedTransferRequest(Text As String) As clsChattingVisitor

        Try

            Dim arr() As String = Text.Split(":"c)
            Dim intConnection As Integer = arr(0).IntFromString
            Dim ThisVis As clsChattingVisitor = ChattingVisitorFromConnection(intConnection)

            If ThisVis IsNot Nothing Then
                If ThisVis.TalkingToConnection = 0 Then

                    Dim NewChat As clsChat
                    Dim ThisSite As clsSite = ThisVis.Site

                    NewChat = New clsChat(ThisVis, MyServer)

                    With NewChat
                        .Connection = ThisVis.Connection
                        .Domain = ThisSite.Domain
                        .ChatUID = ThisVis.ChatUID
                        .IPAddress = ThisVis.IPAddress
                        .Language = ThisVis.Language
                        .Translation = ThisVis.Translating
                        .Username = ThisVis.VisitorUsername
                        .VisitorName = ThisVis.VisitorName
                        .IsOperatorTyping = False
                        .CurrentOperator = MyServer.ServerLicence.MyName.Trim
                        .CurrentOperatorLastKeyPress = Now
                        .CurrentOperatorTypedText = ""
                        .DateStarted = Now
                        .VisitDetailRequestedCount = 0
                        .ChatLines.Clear()
                    End With

                    ThisVis.Chat = NewChat

                End If

                ThisVis.IsTransfer = True

            End If

            Return ThisVis

        Catch ex As Exception
            SystemError("colChattingVisitors.AttendedTransferRequest", "")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Text is "IP:location". The location is parsed into the first entry with that IP, and only
    ''' that one. Without a colon the IP stays empty.
    ''' </summary>
    Public Function UpdateGEOIP(Text As String) As clsChattingVisitor

        Try

            Dim IPAddress As String = ""
            Dim P As Integer = Text.IndexOf(":")

            If P > 0 Then
                IPAddress = Mid(Text, 1, P)
                Text = Mid(Text, P + 2)
            End If

            For Each Vis In Dictionary
                If Vis.Value IsNot Nothing AndAlso Vis.Value.IPAddress = IPAddress Then
                    SplitGeoIP(Vis.Value, Text)
                    Return Vis.Value
                End If
            Next

            Return Nothing

        Catch ex As Exception
            SystemError("colChattingVisitors.UpdateGEOIP", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The location is " - "-separated. Three or more parts give country, city and organisation;
    ''' two give country and organisation; without the separator the whole text is the country. For
    ''' example, "Land - Town (approx 5) - Org" gives country "Land", city "Town" and organisation
    ''' "Org".
    ''' </summary>
    Private Sub SplitGeoIP(ByRef Vis As clsChattingVisitor, Data As String)

        Try

            With Vis

                If Data.Length > 0 Then

                    If Data.IndexOf(" - ") > 0 Then
                        Dim arr = Split(Data, " - ")
                        .LocationCountry = arr(0).Trim
                        If arr.GetUpperBound(0) > 1 Then
                            .LocationCity = arr(1).Trim
                            .LocationOrganization = arr(2).Trim
                            ' Cuts the city just before the character preceding "(", which drops
                            ' the space in front of the bracket, so "Town (approx 5)" gives
                            ' "Town".
                            Dim P As Integer = .LocationCity.IndexOf("(")
                            If P > 0 Then
                                ' Remove approximate and number if within brackets
                                .LocationCity = .LocationCity.Substring(0, P - 1)
                            End If
                        Else
                            .LocationOrganization = arr(1).Trim
                        End If

                    Else
                        .LocationCountry = Data
                    End If

                End If


            End With

        Catch ex As Exception
            SystemError("colChattingVisitors.SplitGeoIP", "")
        End Try

    End Sub


#End Region

End Class
End Namespace
