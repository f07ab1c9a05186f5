' Keeps the missed chats known to this client in a concurrent dictionary keyed by ChatUID, filling
' it from tab- and Esc-delimited server text in Update and answering counts and lookups over it.
' The NotificationSent flag on each entry drives notifications. Update and SiteReceived set or
' clear it, FirstMissedChatNotNotified and FirstCallbackNotNotified pick the next entry to
' announce, and SetAllNotified marks pending entries as done. MyServer must be assigned before
' Update or UpdateMissedChatPrevious run, since they resolve users, capabilities and chat detail
' through it.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctMissedChats
    ''' <summary>
    ''' Keyed by ChatUID, the same key that Add, Remove and MissedChatFromChatUID use.
    ''' </summary>
    Public Dictionary As ConcurrentDictionary(Of String, clsChatMissed)
    Private ConnectedServer As clsServer

    Public Sub New()
        Dictionary = New ConcurrentDictionary(Of String, clsChatMissed)
    End Sub

    Public Property MyServer() As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(ByVal Value As clsServer)
            ConnectedServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the added item, or Nothing when its ChatUID is already present, in which case the
    ''' existing entry is kept; errors are logged and also give Nothing.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsChatMissed) As clsChatMissed
        Try
            If Not Dictionary.ContainsKey(ThisItem.ChatUID) Then
                Dictionary.TryAdd(ThisItem.ChatUID, ThisItem)
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch
            SystemError("colMissedChats.Add")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 instead of 0 for an empty collection, so callers must treat any value below 1 as
    ''' none.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Dim intReply As Integer = Dictionary.Count
            If intReply = 0 Then intReply = -1
            Return intReply
        End Get
    End Property

    ''' <summary>
    ''' True if any entry has no agent response yet; errors give False.
    ''' </summary>
    Public ReadOnly Property AnyWaiting As Boolean
        Get
            Try
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.ResponseStarted Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CountWaiting As Integer
        Get
            Try
                Dim intReply As Integer
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.ResponseStarted Then intReply += 1
                Next
                Return intReply
            Catch
                SystemError("colMissedChats.CountWaiting", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only unanswered entries count, and CallbackReady already requires a requested callback whose
    ''' time has come.
    ''' </summary>
    Public ReadOnly Property AnyCallBacksReady As Boolean
        Get
            Try
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.ResponseStarted Then
                        If ThisItem.Value.CallbackReady Then Return True
                    End If
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unanswered callbacks whose time has not come yet, including those whose site is still
    ''' unknown, since CallbackReady is False without a Site.
    ''' </summary>
    Public ReadOnly Property AnyCallBacksWaiting As Boolean
        Get
            Try
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.ResponseStarted AndAlso ThisItem.Value.WantsCallback And Not ThisItem.Value.CallbackReady Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts unanswered entries whose callback is due; errors are logged and give 0.
    ''' </summary>
    Public ReadOnly Property CountCallBacksReady As Integer
        Get
            Try
                Dim intReply As Integer = 0
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.ResponseStarted Then
                        If ThisItem.Value.CallbackReady Then intReply += 1
                    End If
                Next
                Return intReply
            Catch ex As Exception
                SystemError("colMissedChats.CountWaitingForCallBack", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Compares only the date parts, and counts answered entries as well as waiting ones.
    ''' </summary>
    Public ReadOnly Property CountForDate(ByVal ForDate As Date) As Integer
        Get
            Try
                Dim intReply As Integer = 0
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If ThisItem.Value.Dated.Date = ForDate.Date Then intReply += 1
                Next
                Return intReply
            Catch
                SystemError("colMissedChats.CountForDate", "")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True only when an entry with that ChatUID existed and was removed.
    ''' </summary>
    Public Function Remove(ByVal Index As String) As Boolean
        Try
            Dim Item As clsChatMissed = Nothing
            Return Dictionary.TryRemove(Index, Item)
        Catch
            Return False
        End Try
    End Function

    Public Sub Clear()
        Dictionary.Clear()
    End Sub

    Public ReadOnly Property MissedChatFromChatUID(ByVal ChatUID As String) As clsChatMissed
        Get
            Try
                Dim ThisItem As clsChatMissed = Nothing
                If Dictionary.TryGetValue(ChatUID, ThisItem) Then Return ThisItem
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Parses one or more records separated by Esc, each made of tab-separated fields. Field 0 is
    ''' the site key, 1 the ChatUID, 2 to 18 the visitor, request and response details, and 19 to 21
    ''' the callback flag, time and phone. Records with an empty ChatUID are skipped; known ChatUIDs
    ''' are updated in place, and others are created and added. Returns the last record processed. A
    ''' record with too few fields raises an error that is logged and gives Nothing, while records
    ''' before it stay applied.
    ''' </summary>
    Public Function Update(ByRef Sites As dctSites, ByRef Text As String, Optional IsUpdate As Boolean = False) As clsChatMissed
        Try
            If Text.Length = 0 Then Return Nothing
            Dim objMissedChat As clsChatMissed = Nothing
            Dim strItem() As String = Text.Split(vbEsc)
            Dim strFields() As String
            Dim X As Integer
            Dim strChatUID As String = ""
            For X = 0 To UBound(strItem)
                If strItem(X).Length > 0 Then
                    strFields = strItem(X).Split(vbTab)
                    strChatUID = strFields(1)
                    If strChatUID.Length > 0 Then
                        objMissedChat = MissedChatFromChatUID(strChatUID)
                        Dim boolNew As Boolean
                        If objMissedChat Is Nothing Then
                            objMissedChat = New clsChatMissed
                            objMissedChat.ChatUID = strChatUID
                            objMissedChat.SiteKey = IntFromString(strFields(0))
                            ' If this lookup yields no site, SiteReceived can attach one later by
                            ' matching Domain.
                            objMissedChat.Site = Sites.Item(objMissedChat.SiteKey.ToString)
                            ' Records from an initial load (IsUpdate False) start as already
                            ' notified; ones arriving in an update start pending so they can
                            ' trigger a notification.
                            objMissedChat.NotificationSent = Not IsUpdate
                            boolNew = True
                        Else
                            boolNew = False
                        End If
                        objMissedChat.VisitorIPAddress = strFields(2)
                        objMissedChat.VisitorName = strFields(3)
                        objMissedChat.Domain = strFields(4)
                        objMissedChat.Department = strFields(5)
                        objMissedChat.Language = strFields(6)
                        objMissedChat.Translation = BoolFromString(strFields(7))
                        objMissedChat.WantsSkills = strFields(8)
                        objMissedChat.Dated = DateFromString(strFields(9))
                        objMissedChat.WaitedForSeconds = IntFromString(strFields(10))
                        objMissedChat.VisitorUserName = strFields(11)
                        objMissedChat.VisitorVisitNo = IntFromString(strFields(12))
                        objMissedChat.VisitorDNS = strFields(13)
                        ' Goes through the Location setter, which splits the packed string into
                        ' country, city and organisation.
                        objMissedChat.Location = strFields(14)
                        objMissedChat.EmailAddress = strFields(15)
                        objMissedChat.MessageDigest = strFields(16)
                        objMissedChat.ResponseStarted = BoolFromString(strFields(17))
                        ' Sets the username first, and an empty value also clears any old display
                        ' name. The full name is then taken from the connected users, else from
                        ' the user list, and is left as it was if neither knows the username.
                        objMissedChat.ResponseStartedBy = strFields(18)
                        If objMissedChat.ResponseStartedBy.Length > 0 Then
                            Dim objUser As clsConnectedUser = MyServer.ConnectedUsers.ConnectedUserFromUserName(objMissedChat.ResponseStartedBy)
                            If Not objUser Is Nothing Then
                                objMissedChat.ResponseStartedByName = objUser.FullName
                            Else
                                Dim objUser2 As clsUser = MyServer.Users.UserForUsername(objMissedChat.ResponseStartedBy)
                                If Not objUser2 Is Nothing Then
                                    objMissedChat.ResponseStartedByName = objUser2.FullName
                                End If
                            End If
                        End If
                        ' Fields 19 to 21 are read only under this capability; without it the
                        ' callback fields keep their previous or default values.
                        If MyServer.Capabilities.Version19 Then
                            objMissedChat.WantsCallback = BoolFromString(strFields(19))
                            objMissedChat.WantsCallbackOn = DateFromString(strFields(20))
                            objMissedChat.PhoneNumber = strFields(21)
                        End If
                        ' Answered chats never need notifying. An unanswered callback that is not
                        ' due yet is reset to pending, so it is announced once CallbackReady turns
                        ' True; other entries keep their flag.
                        If objMissedChat.ResponseStarted Then
                            objMissedChat.NotificationSent = True
                        ElseIf objMissedChat.WantsCallback AndAlso Not objMissedChat.CallbackReady Then
                            objMissedChat.NotificationSent = False
                        End If

                        ' Marks the previous-chat detail as not yet received, so it is fetched
                        ' again.
                        If Not objMissedChat.PreviousChat Is Nothing Then objMissedChat.PreviousChat.ChatDetailReceived = False
                        ' New entries also ask their site to reload today's previous chats, and
                        ' they are added only after all their fields are set.
                        If boolNew Then
                            If Not objMissedChat.Site Is Nothing Then
                                objMissedChat.Site.PreviousChatsTodaySetForReload()
                            End If
                            Add(objMissedChat)
                        End If
                    End If
                End If
            Next
            Return objMissedChat
        Catch
            SystemError("colMissedChats.Update")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Attaches a newly received site to entries without one whose Domain matches. A callback that
    ''' is already due is made pending again, so it gets announced now that it has a site. Returns
    ''' True if any entry was attached; errors give False.
    ''' </summary>
    Public Function SiteReceived(ThisSite As clsSite) As Boolean
        Try
            Dim boolReply As Boolean = False
            Dim objItem As clsChatMissed
            For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                objItem = ThisItem.Value
                If objItem.Site Is Nothing Then
                    If objItem.Domain = ThisSite.Domain Then
                        objItem.Site = ThisSite
                        If objItem.WantsCallback And objItem.CallbackReady Then objItem.NotificationSent = False
                        boolReply = True
                    End If
                End If
            Next
            Return boolReply
        Catch
            SystemError("colMissedChats.SiteReceived")
            Return Nothing
        End Try
    End Function

    Public Function UpdateMissedChatPrevious(ByVal Header As String, ByVal Text As String) As clsChatMissed
        Try
            ' The ChatUID is the second colon-separated part of Header, so X:abc gives abc; a
            ' header without a colon raises an error that is logged and gives Nothing.
            Dim strChatUID As String = Header.Split(":")(1)
            Dim objItem As clsChatMissed = MissedChatFromChatUID(strChatUID)
            If Not objItem Is Nothing Then
                ' PreviousChat parses Text; its visitor name and this entry's location are then
                ' copied onto it, and the chat is flagged as a previous one.
                objItem.PreviousChat.UpdateChatDetail(MyServer, Text, strChatUID)
                objItem.PreviousChat.Chat.IsPrevious = True
                objItem.PreviousChat.VisitorName = objItem.PreviousChat.Chat.VisitorName
                objItem.PreviousChat.Location = objItem.Location
                Return objItem
            Else
                Return Nothing
            End If
        Catch
            SystemError("colMissedChats.UpdatePreviousChat")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Next entry to announce: pending, with a Site, with an email or phone number, and either not
    ''' a callback or a callback that is due. A ConcurrentDictionary does not define its enumeration
    ''' order, so which qualifying entry comes first is not fixed.
    ''' </summary>
    Public ReadOnly Property FirstMissedChatNotNotified As clsChatMissed
        Get
            Try
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.NotificationSent Then
                        If Not ThisItem.Value.Site Is Nothing Then
                            If ThisItem.Value.EmailAddress.Length > 0 Or ThisItem.Value.PhoneNumber.Length > 0 Then
                                If Not ThisItem.Value.WantsCallback Then
                                    Return ThisItem.Value
                                Else
                                    If ThisItem.Value.CallbackReady Then Return ThisItem.Value
                                End If
                            End If
                        End If
                    End If
                Next
                Return Nothing
            Catch
                SystemError("colMissedChats.FirstMissedChatNotNotified")
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property FirstCallbackNotNotified As clsChatMissed
        Get
            Try
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.NotificationSent Then
                        If Not ThisItem.Value.Site Is Nothing Then
                            ' Restricted to due callbacks, since CallbackReady is False for
                            ' entries that do not want one.
                            If (ThisItem.Value.EmailAddress.Length > 0 Or ThisItem.Value.PhoneNumber.Length > 0) AndAlso ThisItem.Value.CallbackReady Then
                                Return ThisItem.Value
                            End If
                        End If
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                SystemError("colMissedChats.FirstCallbackNotNotified")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts pending entries with a Site that are either not callbacks or due callbacks. Unlike
    ''' FirstMissedChatNotNotified, it does not require an email or phone number. Errors give 0.
    ''' </summary>
    Public ReadOnly Property CountNotNotified As Integer
        Get
            Try
                Dim intReply As Integer
                For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                    If Not ThisItem.Value.Site Is Nothing AndAlso Not ThisItem.Value.NotificationSent Then
                        If Not ThisItem.Value.WantsCallback Then
                            intReply += 1
                        ElseIf ThisItem.Value.CallbackReady Then
                            intReply += 1
                        End If
                    End If
                Next
                Return intReply
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Marks entries as notified. By default due callbacks stay pending so they are still
    ''' announced; IncludeCallbacksReady marks them too. Callbacks not yet due are marked here, but
    ''' Update resets them to pending whenever their record is received again.
    ''' </summary>
    Public Sub SetAllNotified(Optional IncludeCallbacksReady As Boolean = False)
        Try
            For Each ThisItem As KeyValuePair(Of String, clsChatMissed) In Dictionary
                If Not ThisItem.Value.WantsCallback Then
                    ThisItem.Value.NotificationSent = True
                Else
                    If Not IncludeCallbacksReady Then
                        If Not ThisItem.Value.CallbackReady Then ThisItem.Value.NotificationSent = True
                    Else
                        ThisItem.Value.NotificationSent = True
                    End If
                End If
            Next
        Catch
            SystemError("colMissedChats.SetAllNotified")
        End Try
    End Sub
End Class
End Namespace
