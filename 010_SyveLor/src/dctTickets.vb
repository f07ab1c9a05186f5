' Holds one site's tickets in a thread-safe dictionary keyed by TicketUID, with lookups by UID, by
' position and by numeric ID. Four counters sit beside the dictionary and are set independently of
' its contents. Each counter setter marks the owning site dirty only when the value actually
' changes, so Site must be assigned before any counter changes.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctTickets

    Public Dictionary As New ConcurrentDictionary(Of String, clsTicket)

    Private ForSite As clsSite
    Public Property Site As clsSite
        Get
            Return ForSite
        End Get
        Set(ByVal value As clsSite)
            ForSite = value
        End Set
    End Property

    Public Function Add(ByRef ThisItem As clsTicket) As clsTicket

        Try
            ' A duplicate TicketUID makes TryAdd return False and keep the existing entry, yet
            ' ThisItem is still returned. A Nothing ticket or Nothing TicketUID throws, which the
            ' Catch turns into Nothing.
            Dictionary.TryAdd(ThisItem.TicketUID, ThisItem)
            Return ThisItem
        Catch
            SystemError("colTickets.Add", "")
            Return Nothing
        End Try

    End Function

    Private intCountTotal As Integer
    Public Property CountTotal() As Integer
        Get
            Return intCountTotal
        End Get
        Set(ByVal value As Integer)
                ' Assigning the current value again leaves ISDirty untouched. For example, setting
                ' 5 when the count is already 5 does nothing, while setting 6 flags the site.
                If value <> intCountTotal Then
                    ForSite.ISDirty = True
                    intCountTotal = value
                End If
            End Set
    End Property

    Private intCountPending As Integer
    Public Property CountPending() As Integer
        Get
            Return intCountPending
        End Get
        Set(ByVal value As Integer)
                If intCountPending <> value Then
                    ForSite.ISDirty = True
                    intCountPending = value
                End If
            End Set
    End Property

    Private intCountOverDue As Integer
    Public Property CountOverDue() As Integer
        Get
            Return intCountOverDue
        End Get
        Set(ByVal value As Integer)
                If intCountOverDue <> value Then
                    ForSite.ISDirty = True
                    intCountOverDue = value
                End If
            End Set
    End Property

    Private intCountNew As Integer
    Public Property CountNew() As Integer
        Get
            Return intCountNew
        End Get
        Set(ByVal value As Integer)
                If intCountNew <> value Then
                    ForSite.ISDirty = True
                    intCountNew = value
                End If
            End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            ' An empty dictionary reports -1 rather than 0, so no tickets gives -1 and one ticket
            ' gives 1.
            Count = Dictionary.Count()
            If Count = 0 Then Count = -1
        End Get
    End Property

    ''' <summary>
    ''' Removes an item
    ''' </summary>
    ''' <param name="Index">Index of item</param>
    ''' <remarks></remarks>
    Public Function Remove(Index As String) As Boolean

        Try
            Dim Item As clsTicket = Nothing
            ' Returns False when no ticket has this UID. The removed ticket is discarded.
            Return Dictionary.TryRemove(Index, Item)
        Catch
            Return False
        End Try

    End Function

    Public Sub Clear()

        Dictionary.Clear()

    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsTicket
        Get
            '	Return this particular ticket
            Try
                ' ElementAt walks the dictionary's enumeration, so each call is a linear scan.
                ' ConcurrentDictionary keeps no fixed order, so a position may point to a
                ' different ticket after adds or removes. An out-of-range index is caught and
                ' gives Nothing.
                Return Dictionary.ElementAt(Index).Value
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Searches for an item by it's unique ticket id
    ''' </summary>
    ''' <param name="Index">The unique ticket id to search by</param>
    ''' <returns>_</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal Index As String) As clsTicket
        Get
            Try
                ' If another thread removes the key between ContainsKey and the read, the
                ' resulting exception is caught and Nothing is returned.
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
    ''' Searches for an item by it's id.
    ''' </summary>
    Public ReadOnly Property TicketFromID(ID As Integer) As clsTicket
        Get
            ' A linear scan on the numeric ID returns the first match, or Nothing when no ticket
            ' matches.
            For Each Entry In Dictionary
                If Entry.Value.ID = ID Then
                    Return Entry.Value
                End If
            Next
            Return Nothing
        End Get
    End Property
End Class
End Namespace
