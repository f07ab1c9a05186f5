' Keeps past chat records in a thread-safe dictionary keyed by chat UID, filled from server text
' whose rows are separated by Escape characters and whose fields are separated by tabs. Update or
' UpdateSingle store the site and pass each row to UpdatePreviousChat, which either overwrites an
' existing record in place or builds a new one and adds it. Read-only properties then scan every
' record for one calendar date to produce counts, averages and grouped lists. Grouping is shared:
' InList finds an existing clsPreviousChatNameAndCount by trimmed, case-insensitive text, and that
' entry accumulates the count, wait seconds and duration seconds. PickedUpOnTime reads ThisSite,
' so it returns 0 until an update has set it.
Namespace SyveLor
Public Class dctPreviousChats

    ''' <summary>
    ''' Key is the ChatUID string taken from field 4 of each server row; values are changed in place
    ''' by later updates rather than replaced.
    ''' </summary>
    Public Dictionary As New Concurrent.ConcurrentDictionary(Of String, clsPreviousChat)
    ''' <summary>
    ''' Set by Update and UpdateSingle. It is Nothing until one of them runs with non-empty text,
    ''' and PickedUpOnTime returns 0 while it is Nothing.
    ''' </summary>
    Public ThisSite As clsSite 'Used to join previous chats and thisuser (helpful for classes to refer to overall things e.g. sitename

#Region "Item at index"
    ''' <summary>
    ''' Returns Nothing when the UID is already present, leaving the stored record untouched. A
    ''' Nothing ChatUID makes the dictionary throw, which is caught and also gives Nothing.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsPreviousChat) As clsPreviousChat
        'Adds a new item to the collection
        'Returns the item added, or given back
        Try
            If Not Dictionary.ContainsKey(ThisItem.ChatUID) Then
                Dictionary.TryAdd(ThisItem.ChatUID, ThisItem)
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch
            SystemError("dctPreviousChats.Add", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports -1 rather than 0 for an empty collection, so callers must treat any value below 1 as
    ''' empty.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Count = Dictionary.Count
            If Count = 0 Then Count = -1
        End Get
    End Property

    ''' <summary>
    ''' Compares dates only, with times ignored, so a chat started at 23:59 belongs to that day and
    ''' not the next. The result is sorted with clsPreviousChat's own default comparison.
    ''' </summary>
    Public ReadOnly Property ToListForDay(ForDate As Date) As List(Of clsPreviousChat)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChat)
                For Each ThisChat In Dictionary
                    Select Case DateTime.Compare(ThisChat.Value.StartDate.Date, ForDate.Date)
                        Case 0
                            ReturnList.Add(ThisChat.Value)
                    End Select
                Next
                ReturnList.Sort() 'Re-order them
                Return ReturnList
            Catch
                SystemError("dctPreviousChats.ToListForDay", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Missed chats are left out. TakenByUser can hold several comma-separated operators: "Ann,
    ''' Bob" adds one to both Ann and Bob, and each of them receives that chat's full wait and
    ''' duration seconds, not a share.
    ''' </summary>
    Public ReadOnly Property OperatorNames(ForDate As Date) As List(Of clsPreviousChatNameAndCount)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChatNameAndCount)
                Dim ThisOne As clsPreviousChatNameAndCount
                For Each ThisChat In Dictionary
                    With ThisChat.Value
                        If .StartDate.Date = ForDate.Date AndAlso Not .MissedChat Then
                            'This chat is from the correct day
                            Dim ChatOperatorNames As String() = .TakenByUser.Split(",")
                            For n As Integer = 0 To ChatOperatorNames.Count - 1
                                ' Blank pieces, such as the empty piece left by a trailing comma,
                                ' are skipped so they do not form an empty-named group.
                                If ChatOperatorNames(n).Trim.Length > 0 Then
                                    'Find it in the return list
                                    ThisOne = InList(ReturnList, ChatOperatorNames(n))
                                    If ThisOne Is Nothing Then
                                        'Create a new list item
                                        ThisOne = New clsPreviousChatNameAndCount
                                        ThisOne.Text = ChatOperatorNames(n).Trim
                                        ThisOne.Count = 1
                                        ThisOne.TotalWaitSeconds = .WaitedForSeconds
                                        ThisOne.TotalDurationSeconds = .ChattedForSeconds
                                        ReturnList.Add(ThisOne)
                                    Else
                                        'Add plus 1 to the count
                                        ThisOne.Count += 1
                                        ThisOne.TotalWaitSeconds += .WaitedForSeconds
                                        ThisOne.TotalDurationSeconds += .ChattedForSeconds
                                    End If
                                End If
                            Next
                        End If
                    End With
                Next
                ReturnList.Sort() 'Re-order them
                Return ReturnList
            Catch
                SystemError("colPreviousChat.OperatorNames", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Groups chats by visitor name for one day and includes missed chats. Passing an operator name
    ''' keeps only chats where ContainsTakenByName is true for that name.
    ''' </summary>
    Public ReadOnly Property VisitorNames(ForDate As Date, Optional JustForOperatorName As String = "") As List(Of clsPreviousChatNameAndCount)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChatNameAndCount)
                Dim ThisOne As clsPreviousChatNameAndCount
                For Each ThisChat In Dictionary
                    With ThisChat.Value
                        If .StartDate.Date = ForDate.Date AndAlso .VisitorName.Length > 0 Then
                            'This chat is from the correct day and has a visitor name
                            'If this trisitor name is in the list add plus 1, else new entry
                            Dim test As Boolean
                            ' An empty JustForOperatorName means no restriction; otherwise a chat
                            ' is counted only when ContainsTakenByName(JustForOperatorName) is true.
                            If JustForOperatorName.Length > 0 AndAlso (.ContainsTakenByName(JustForOperatorName)) Then
                                'Restrict to this user
                                test = True
                            ElseIf JustForOperatorName.Length = 0 Then
                                'No restriction
                                test = True
                            Else
                                test = False
                            End If
                            If test Then
                                'Find it in the return list
                                ThisOne = InList(ReturnList, .VisitorName)
                                If ThisOne Is Nothing Then
                                    'Create a new list item
                                    ThisOne = New clsPreviousChatNameAndCount
                                    ThisOne.Text = .VisitorName.Trim
                                    ThisOne.Count = 1
                                    ThisOne.TotalWaitSeconds = .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds = .ChattedForSeconds
                                    ReturnList.Add(ThisOne)
                                Else
                                    'Add plus 1 to the count
                                    ThisOne.Count += 1
                                    ThisOne.TotalWaitSeconds += .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds += .ChattedForSeconds
                                End If
                            End If
                        End If
                    End With
                Next
                ReturnList.Sort() 'Re-order them
                Return ReturnList
            Catch
                SystemError("colPreviousChat.VisitorNames", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Groups by DepartmentAndSkills text for the day. Missed chats are included, and chats whose
    ''' department text is empty are skipped.
    ''' </summary>
    Public ReadOnly Property DepartmentNames(ForDate As Date) As List(Of clsPreviousChatNameAndCount)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChatNameAndCount)
                Dim ThisOne As clsPreviousChatNameAndCount
                For Each ThisChat In Dictionary
                    With ThisChat.Value
                        If .StartDate.Date = ForDate.Date AndAlso .DepartmentAndSkills.Length > 0 Then
                            'This chat is from the correct day and has a visitor name
                            'If this trisitor name is in the list add plus 1, else new entry
                            'Find it in the return list
                            ThisOne = InList(ReturnList, .DepartmentAndSkills)
                            If ThisOne Is Nothing Then
                                'Create a new list item
                                ThisOne = New clsPreviousChatNameAndCount
                                ThisOne.Text = .DepartmentAndSkills.Trim
                                ThisOne.Count = 1
                                ThisOne.TotalWaitSeconds = .WaitedForSeconds
                                ThisOne.TotalDurationSeconds = .ChattedForSeconds
                                ReturnList.Add(ThisOne)
                            Else
                                'Add plus 1 to the count
                                ThisOne.Count += 1
                                ThisOne.TotalWaitSeconds += .WaitedForSeconds
                                ThisOne.TotalDurationSeconds += .ChattedForSeconds
                            End If
                        End If
                    End With
                Next
                ReturnList.Sort() 'Re-order them
                Return ReturnList
            Catch
                SystemError("colPreviousChat.DepartmentNames", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each distinct rating becomes a group whose Text is the number as a string. The list is
    ''' sorted as text, not numerically, so "10" comes before "2". UpdatePreviousChat has already
    ''' raised negative ratings to 0.
    ''' </summary>
    Public ReadOnly Property Ratings(ForDate As Date, Optional JustForOperatorName As String = "") As List(Of clsPreviousChatNameAndCount)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChatNameAndCount)
                Dim ThisOne As clsPreviousChatNameAndCount
                For Each ThisChat In Dictionary
                    With ThisChat.Value
                        If .StartDate.Date = ForDate.Date Then
                            'This chat is from the correct day
                            'If this trisitor name is in the list add plus 1, else new entry
                            Dim test As Boolean
                            If JustForOperatorName.Length > 0 AndAlso (.ContainsTakenByName(JustForOperatorName)) Then
                                'Restrict to this user
                                test = True
                            ElseIf JustForOperatorName.Length = 0 Then
                                'No restriction
                                test = True
                            Else
                                test = False
                            End If
                            If test Then
                                'Find it in the return list
                                ThisOne = InList(ReturnList, .Rating.ToString)
                                If ThisOne Is Nothing Then
                                    'Create a new list item
                                    ThisOne = New clsPreviousChatNameAndCount
                                    ThisOne.Text = .Rating.ToString
                                    ThisOne.Count = 1
                                    ThisOne.TotalWaitSeconds = .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds = .ChattedForSeconds
                                    ReturnList.Add(ThisOne)
                                Else
                                    'Add plus 1 to the count
                                    ThisOne.Count += 1
                                    ThisOne.TotalWaitSeconds += .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds += .ChattedForSeconds
                                End If
                            End If
                        End If
                    End With
                Next
                ReturnList.Sort() 'Re-order them
                Return ReturnList
            Catch
                SystemError("colPreviousChat.Ratings", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Works like Ratings but groups by a band of SentimentScore. Unlike the other grouped lists,
    ''' this one is returned in first-seen order without sorting.
    ''' </summary>
    Public ReadOnly Property Sentiments(ForDate As Date, Optional JustForOperatorName As String = "") As List(Of clsPreviousChatNameAndCount)
        Get
            Try
                Dim ReturnList As New List(Of clsPreviousChatNameAndCount)
                Dim ThisOne As clsPreviousChatNameAndCount
                Dim ThisSentiment As String
                For Each ThisChat In Dictionary
                    With ThisChat.Value
                        If .StartDate.Date = ForDate.Date Then
                            'This chat is from the correct day
                            'If this trisitor name is in the list add plus 1, else new entry
                            Dim test As Boolean
                            If JustForOperatorName.Length > 0 AndAlso (.ContainsTakenByName(JustForOperatorName)) Then
                                'Restrict to this user
                                test = True
                            ElseIf JustForOperatorName.Length = 0 Then
                                'No restriction
                                test = True
                            Else
                                test = False
                            End If
                            If test Then
                                ' Bands: exactly 0 gives "None", 50 to 59 gives "Neutral", 60 to
                                ' 100 gives "Positive", and any other value gives "Negative". That
                                ' covers 1 to 49 and anything outside 0 to 100, so 49 is Negative
                                ' and 50 is Neutral.
                                Select Case .SentimentScore
                                    Case 0
                                        ThisSentiment = "None"
                                    Case 50 To 59
                                        ThisSentiment = "Neutral"
                                    Case 60 To 100
                                        ThisSentiment = "Positive"
                                    Case Else
                                        ThisSentiment = "Negative"
                                End Select
                                'Find it in the return list
                                ThisOne = InList(ReturnList, ThisSentiment)
                                If ThisOne Is Nothing Then
                                    'Create a new list item
                                    ThisOne = New clsPreviousChatNameAndCount
                                    ThisOne.Text = ThisSentiment
                                    ThisOne.Count = 1
                                    ThisOne.TotalWaitSeconds = .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds = .ChattedForSeconds
                                    ReturnList.Add(ThisOne)
                                Else
                                    'Add plus 1 to the count
                                    ThisOne.Count += 1
                                    ThisOne.TotalWaitSeconds += .WaitedForSeconds
                                    ThisOne.TotalDurationSeconds += .ChattedForSeconds
                                End If
                            End If
                        End If
                    End With
                Next
                Return ReturnList
            Catch
                SystemError("colPreviousChat.Sentiments", "")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Linear search that compares trimmed, lower-cased text. Every grouping property relies on it
    ''' to merge entries, so changing the comparison changes how groups combine.
    ''' </summary>
    Private Function InList(ThisList As List(Of clsPreviousChatNameAndCount), Value As String) As clsPreviousChatNameAndCount
        'Returns the item in the list with the given value
        Try
            For n As Integer = 0 To ThisList.Count - 1
                If ThisList(n).Text.Trim.ToLower = Value.Trim.ToLower Then
                    Return ThisList(n)
                End If
            Next
            'If we get here it's not found
            Return Nothing
        Catch
            SystemError("colPreviousChat.InList", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The property name acts as the running total, starting from 0. If an exception occurs, 0 is
    ''' returned and any partial count is lost.
    ''' </summary>
    Public ReadOnly Property CountForDate(ForDate As Date) As Integer
        Get
            Try
                For Each ThisChat In Me.Dictionary
                    With ThisChat
                        If .Value.StartDate.Date = ForDate.Date Then CountForDate += 1
                    End With
                Next
            Catch
                SystemError("colPreviousChats.CountForDate", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads MissedChat on each record. Both conditions are evaluated, because And does not
    ''' short-circuit.
    ''' </summary>
    Public ReadOnly Property CountMissedForDate(ForDate As Date) As Integer
        Get
            Try
                For Each ThisChat In Me.Dictionary
                    With ThisChat
                        If .Value.StartDate.Date = ForDate.Date And .Value.MissedChat Then CountMissedForDate += 1
                    End With
                Next
            Catch
                SystemError("colPreviousChats.CountMissedForDate", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Narrows CountMissedForDate to missed chats whose MissedChatHandled flag is still false.
    ''' </summary>
    Public ReadOnly Property CountMissedNotHandledForDate(ForDate As Date) As Integer
        Get
            Try
                For Each ThisChat In Me.Dictionary
                    With ThisChat
                        If .Value.StartDate.Date = ForDate.Date And .Value.MissedChat AndAlso Not .Value.MissedChatHandled Then CountMissedNotHandledForDate += 1
                    End With
                Next
            Catch
                SystemError("colPreviousChats.CountMissedNotHandledForDate", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Missed chats are included, so their waits count in the average. The Double result of the
    ''' division is converted to Integer by rounding to the nearest value, with ties going to even:
    ''' waits of 10 and 15 give 12.5, which becomes 12. A day with no chats returns 0.
    ''' </summary>
    Public ReadOnly Property AverageWaitSecondsForDate(ForDate As Date) As Integer
        Get
            Dim ThisTotal, ThisCount As Integer
            For Each ThisChat In Me.Dictionary
                With ThisChat
                    If .Value.StartDate.Date = ForDate.Date Then
                        ThisCount += 1
                        ThisTotal += .Value.WaitedForSeconds
                    End If
                End With
            Next
            If ThisCount > 0 Then
                Return ThisTotal / ThisCount
            Else
                Return ThisCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only chats that were not missed are counted, so a day of 3 answered chats lasting 60, 90 and
    ''' 120 seconds averages 90. Without the exclusion, the zeroed durations of missed chats would
    ''' pull the average down.
    ''' </summary>
    Public ReadOnly Property AverageDurationSecondsForDate(ForDate As Date) As Integer
        Get
            Dim ThisTotal, ThisCount As Integer
            For Each ThisChat In Me.Dictionary
                With ThisChat
                    If .Value.StartDate.Date = ForDate.Date And Not .Value.MissedChat Then
                        ThisCount += 1
                        ThisTotal += .Value.ChattedForSeconds
                    End If
                End With
            Next
            If ThisCount > 0 Then
                Return ThisTotal / ThisCount
            Else
                Return ThisCount
            End If
        End Get
    End Property


    ''' <summary>
    ''' Counts answered chats whose wait is within the site's ChatSLAError limit, inclusive. With a
    ''' limit of 30 and waits of 10, 30 and 45, the result is 2.
    ''' </summary>
    Public ReadOnly Property PickedUpOnTime(ForDate As Date) As Integer
        Get
            Try
                If ThisSite Is Nothing Then Return 0
                For Each ThisChat In Me.Dictionary
                    With ThisChat
                        If .Value.StartDate.Date = ForDate.Date AndAlso Not .Value.MissedChat AndAlso .Value.WaitedForSeconds <= ThisSite.ChatSLAError Then PickedUpOnTime += 1
                    End With
                Next
            Catch
                SystemError("colPreviousChats.PickedUpOnTime", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' TryRemove returns False when the key is absent. A Nothing key throws, which is caught and
    ''' also gives False.
    ''' </summary>
    Public Function Remove(ByVal Index As String) As Boolean
        'Removes the item at the index, returns true if successful
        Try
            Dim STempRow As clsPreviousChat = Nothing
            Return Dictionary.TryRemove(Index, STempRow)
        Catch
            Return False
        End Try
    End Function

    Public Sub Clear()
        Dictionary.Clear()
    End Sub
#End Region

#Region "Item at index"
    ''' <summary>
    ''' Default property, so collection("uid") works. A missing key returns Nothing instead of
    ''' throwing, and UpdatePreviousChat depends on that to decide whether a chat is new.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As String) As clsPreviousChat
        Get
            Try
                Dim ThisRow As clsPreviousChat = Nothing
                If Me.Dictionary.TryGetValue(Index, ThisRow) Then
                    Return ThisRow
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Empty text returns before ThisSite is changed. Otherwise each non-empty row goes to
    ''' UpdatePreviousChat, which catches its own errors, so one malformed row does not stop the
    ''' rows after it.
    ''' </summary>
    Public Sub Update(ByRef ForSite As clsSite, ByRef Text As String)
        'Updates from the server
        'Accepts a delimited list of values to create or update the current list
        Try
            If Text.Length = 0 Then Exit Sub
            ThisSite = ForSite
            Dim Rows() As String = Text.Split(vbEsc)
            For n As Integer = 0 To UBound(Rows)
                If Rows(n).Length > 0 Then
                    Me.UpdatePreviousChat(ThisSite, Rows(n))
                End If
            Next
        Catch
            SystemError("colPreviousChats.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Passes the whole text to UpdatePreviousChat as a single row and returns the record it
    ''' created or updated, or Nothing when the text is empty or the row could not be parsed.
    ''' </summary>
    Public Function UpdateSingle(ByRef ForSite As clsSite, ByRef Text As String) As clsPreviousChat
        'Only process the first row of update data
        'Return a reference to the row changed or added
        Try
            If Text.Length = 0 Then Return Nothing
            ThisSite = ForSite
            Return Me.UpdatePreviousChat(ThisSite, Text)
        Catch
            SystemError("colPreviousChats.UpdateSingle", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows need at least 17 tab-separated fields, and fields 0 to 16 are always read. A shorter
    ''' row throws partway through and returns Nothing. An existing record may already have some
    ''' fields overwritten by then, while a new record is never added.
    ''' </summary>
    Private Function UpdatePreviousChat(ByRef ThisSite As clsSite, ByRef Text As String) As clsPreviousChat
        'Takes a single row from previous chat updates and converts it into the object
        Try
            Dim Parts() As String = Text.Split(Chr(9))
            Dim ChatUID As String = Parts(4)
            If ChatUID.Length > 0 Then
                Dim ThisChat As clsPreviousChat = Me.Item(ChatUID)
                Dim NewChat As Boolean
                ' Data, the raw row text, is stored only when the record is first created. Later
                ' updates change the parsed fields but leave Data as it was.
                If ThisChat Is Nothing Then
                    'This is a new one - could be offline
                    ThisChat = New clsPreviousChat
                    ThisChat.ChatUID = ChatUID
                    ThisChat.Data = Text
                    NewChat = True
                Else
                    NewChat = False
                End If
                ThisChat.Site = ThisSite
                'Standard elements transmitted for every item
                ThisChat.RowKey = Parts(0)
                ThisChat.DNS = Parts(1)
                ThisChat.Location = Parts(2)
                ThisChat.VisitorVisitNumber = Parts(3).IntFromString
                ThisChat.TakenByUser = Parts(5)
                ThisChat.TakenByDept = Parts(6)
                ThisChat.StartDate = Parts(7).DateFromString
                ThisChat.EndDate = Parts(8).DateFromString
                ThisChat.VisitorName = Parts(9)
                ThisChat.WaitedForSeconds = Parts(10).IntFromString
                ThisChat.ChattedForSeconds = Parts(11).IntFromString
                ThisChat.Invited = Parts(12).BoolFromString
                ThisChat.Rating = Parts(13).IntFromString
                ThisChat.MessageEmail = Parts(14)
                ThisChat.MessageText = Parts(15)
                ThisChat.Skills = Parts(16)
                ' Negative ratings are stored as 0, so Ratings never shows a negative group.
                If ThisChat.Rating < 0 Then ThisChat.Rating = 0
                ' This block is entered with 19 or more fields and reads indices 17 to 22.
                ' Language at index 23 is read only when there are 24 or more fields.
                If Parts.Count > 18 Then
                    'Extended properties
                    ThisChat.Missed = Parts(17).BoolFromString
                    ThisChat.MissedSeen = Parts(18).BoolFromString
                    ThisChat.MissedSeenByUserName = Parts(19)
                    ThisChat.WantsDept = Parts(20)
                    ThisChat.SentimentScore = Parts(21).IntFromString
                    ThisChat.WrapUpValue = Parts(22)
                    If Parts.Count > 23 Then ThisChat.Language = Parts(23)
                    ' In this branch fields 24 to 28 are indexed directly and need at least 29
                    ' fields. Channel and State are read through ToStringFromArray.
                    If ThisServer.Capabilities.Version19 Then
                        ThisChat.MissedWantsCallback = Parts(24).BoolFromString
                        ThisChat.MissedWantsCallbackOn = Parts(25).DateFromString
                        ThisChat.MessagePhone = Parts(26)
                        ThisChat.Summary = Parts(27)
                        ThisChat.TagsValue = Parts(28)
                        ' Splitting an empty TagsValue gives a one-item list holding an empty
                        ' string, not an empty list.
                        ThisChat.Tags = ThisChat.TagsValue.Split(",").ToList
                        ThisChat.Channel = Parts.ToStringFromArray(29) 'Pick up channel text
                        ThisChat.State = Parts.ToStringFromArray(30).IntFromString 'That state of the chat
                    End If
                    ' A missed chat has its duration forced to 0 whatever the server sent, which
                    ' keeps it out of the duration totals in the grouped lists.
                    If ThisChat.Missed Then ThisChat.ChattedForSeconds = 0
                    If ThisChat.MissedSeenByUserName.Length > 0 Then
                        ' Shows the user's full name when the username is known, and otherwise
                        ' shows the raw username.
                        Dim ThisUser As clsUser = ThisServer.Users.UserForUsername(ThisChat.MissedSeenByUserName)
                        If ThisUser IsNot Nothing Then
                            ThisChat.MissedSeenByName = ThisUser.FullName
                        Else
                            ThisChat.MissedSeenByName = ThisChat.MissedSeenByUserName
                        End If
                    End If
                Else
                    ' Short rows have no Missed field, so a chat with no TakenByUser is treated as
                    ' missed and its duration is set to 0.
                    If ThisChat.TakenByUser.Length = 0 Then
                        'pre v13 missed chat
                        ThisChat.Missed = True
                        ThisChat.ChattedForSeconds = 0
                    End If
                End If
                ' Only new records are added. Existing ones were changed in place through the
                ' reference returned by Item.
                If NewChat Then Me.Add(ThisChat)
                Return ThisChat
            Else
                Return Nothing
            End If
        Catch
            SystemError("colPreviousChats.UpdatePreviousChat", "")
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Holds one group produced by the dctPreviousChats grouping properties: its label plus the running
''' totals that InList merges into.
''' </summary>
Public Class clsPreviousChatNameAndCount
    Implements IComparable(Of clsPreviousChatNameAndCount)
    Public Text As String = ""
    Public Count As Integer
    Public TotalWaitSeconds As Integer
    Public TotalDurationSeconds As Integer

    ''' <summary>
    ''' Example: Text "Ann", Count 3 and TotalWaitSeconds 100 give "Ann (3)" followed by an
    ''' average-wait part for 33 seconds. The wait part is left out when the total wait is 0.
    ''' </summary>
    Public ReadOnly Property TextWithStats As String
        Get
            TextWithStats = Text
            If Count > 0 Then
                TextWithStats &= " (" & Count.ToString & ")"
                If TotalWaitSeconds > 0 Then TextWithStats &= " (" & TextStrings.AvgWait & " " & DurationFromSeconds(AverageWaitSeconds) & ")"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Produces the same suffix as TextWithStats without the label, and an empty string when Count
    ''' is 0.
    ''' </summary>
    Public ReadOnly Property JustStats As String
        Get
            JustStats = ""
            If Count > 0 Then
                JustStats = "(" & Count.ToString & ")"
                If TotalWaitSeconds > 0 Then JustStats &= " (" & TextStrings.AvgWait & " " & DurationFromSeconds(AverageWaitSeconds) & ")"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Converts the Double quotient to Integer with round-half-to-even, so 100 over 3 gives 33 and
    ''' 5 over 2 gives 2. A Count of 0 returns 0 instead of dividing.
    ''' </summary>
    Public ReadOnly Property AverageWaitSeconds As Integer
        Get
            If Count > 0 Then
                Return TotalWaitSeconds / Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Orders groups by Text using Visual Basic's string operators, so the order follows the file's
    ''' Option Compare setting. This can separate case variants that InList would have merged. If an
    ''' exception occurs, Nothing becomes 0, meaning equal.
    ''' </summary>
    Public Function CompareTo(ByVal other As clsPreviousChatNameAndCount) As Integer Implements IComparable(Of clsPreviousChatNameAndCount).CompareTo
        Try
            'Return 0 if they are equal
            '1 if this is greater
            '-1 if this is less than
            If Text = other.Text Then
                Return 0
            ElseIf Text > other.Text Then
                Return 1
            Else
                Return -1
            End If
        Catch
            SystemError("clsPreviousChatNameAndCount.CompareTo", "")
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Plain counters with no behaviour of their own; all values start at 0 and are filled in by the
''' caller.
''' </summary>
Public Class clsChatMetrics
    'Designed to transfer values from a completed voice chat, back to the server
    Public TotalChats As Integer
    Public TotalSentLines As Integer
    Public TotalReceivedLines As Integer
    Public TotalSecondsBetweenSentLines As Integer
    Public TotalSecondsBetweenReceivedLines As Integer
    Public TotalSecondsBeforeChatPickup As Integer

    Public Sub New()

    End Sub

End Class

''' <summary>
''' One department entry with flags saying whether any of its users are online or connected, plus a
''' prefix filter for matching typed text.
''' </summary>
Public Class clsConnectedUserDepartment
    Public DepartmentName As String = ""
    Public SomeOnline As Boolean
    Public SomeConnected As Boolean

    ''' <summary>
    ''' Case-insensitive prefix match: "sal" matches "Sales", but "Supports" does not match
    ''' "Support" because the entered text is longer. Empty text matches everything, and any
    ''' exception, such as Nothing entered text, also returns True so that the item stays visible.
    ''' </summary>
    Public ReadOnly Property Contains(EnteredText As String) As Boolean
        Get
            'Returns true if the name starts with the entered text, case insensitive
            Try
                If EnteredText.Length = 0 Then Return True 'Completely empty
                Dim ItemLength As Integer = EnteredText.Length
                ' Mid is 1-based, so this takes the first ItemLength characters. The length check
                ' runs first so Mid is never asked for more characters than the name has.
                If ItemLength > 0 AndAlso DepartmentName.Length >= ItemLength AndAlso String.Equals(Mid(DepartmentName, 1, ItemLength), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                Return False
            Catch
                Return True
            End Try
        End Get
    End Property
End Class

End Namespace
