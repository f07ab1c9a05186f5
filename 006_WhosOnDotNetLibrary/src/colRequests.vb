''' <summary>
''' Keeps pending DNS requests in a VB Collection, keyed by each request's ID as text, and hands out
''' a rising ID to each request as it is added. Add keeps a request only if its lookup started.
''' RemoveOld drops requests added more than three minutes ago. Requests can be looked up by
''' position, key or IP address. Removals and lookups swallow errors, so a missing entry yields
''' Nothing or no change.
''' </summary>
Public Class colRequests
    Implements IEnumerable

    Private Requests As New Collection
    Private intLastID As Integer

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator

        Return Requests.GetEnumerator

    End Function

    Public Function Add(ByRef ThisRequest As clsRequest) As clsRequest

        Try

            ' The counter advances even when the add then fails, so IDs can skip numbers.
            intLastID += 1
            ThisRequest.ID = intLastID

            If Requests.Contains(ThisRequest.key) = False Then

                ' Only requests whose lookup started are kept; Nothing signals rejection. The request
                ' is stored before the lookup starts, because the lookup can finish and remove it at once.
                Requests.Add(ThisRequest, ThisRequest.key)
                If ThisRequest.Resolve = True Then
                    Add = ThisRequest
                Else
                    Requests.Remove(ThisRequest.key)
                    Add = Nothing
                End If
            Else
                Add = Nothing
            End If

        Catch
            Add = Nothing
        End Try
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = Requests.Count
        End Get
    End Property

    Public Sub Remove(ByVal Index As Integer)
        Try
            ' Collection positions are one-based; an index of zero or below isn't checked here and
            ' throws, which the empty Catch ignores.
            If Index <= Requests.Count Then
                Requests.Remove(Index)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Remove(ByVal Index As String)
        Try
            If Requests.Contains(Index) Then
                Requests.Remove(Index)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Sub Clear()
        Requests.Clear()
    End Sub

    Public Sub RemoveOld()

        Try

            ' Walks backwards so a removal doesn't shift the positions still to be checked: with 5
            ' items, removing item 3 leaves items 1 and 2 where they were.
            For ThisRequest As Integer = Requests.Count To 1 Step -1
                If DirectCast(Requests.Item(ThisRequest), clsRequest).DateAdded < Now.AddMinutes(-3) Then
                    Requests.Remove(ThisRequest)
                End If
            Next

        Catch

        End Try

    End Sub

    Public ReadOnly Property RequestForIP(ByVal IP As String) As clsRequest
        Get
            ' Returns the first request with that IP in insertion order, or Nothing when none
            ' matches.
            For Each Req As clsRequest In Requests
                If Req.IP = IP Then
                    RequestForIP = Req
                    Exit Property
                End If
            Next

            RequestForIP = Nothing
        End Get
    End Property

    Default ReadOnly Property Item(ByVal Index As Integer) As clsRequest
        Get
            Try
                Item = DirectCast(Requests.Item(Index), clsRequest)
            Catch
                Item = Nothing
            End Try
        End Get
    End Property

    Default ReadOnly Property Item(ByVal Index As String) As clsRequest
        Get
            Try
                If Requests.Contains(Index) Then
                    Item = DirectCast(Requests.Item(Index), clsRequest)
                Else
                    Item = Nothing
                End If
            Catch
                Item = Nothing
            End Try
        End Get
    End Property
End Class
