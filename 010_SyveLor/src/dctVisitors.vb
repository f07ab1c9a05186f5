' Holds clsVisitor objects in a thread-safe dictionary keyed by GridKey, alongside a separately
' kept counter. Add and Remove change the counter with interlocked operations only when the
' dictionary change succeeds, so duplicate or missing keys leave it unchanged. Lookups by key,
' position or IP and user name return Nothing instead of throwing.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctVisitors

    Public Dictionary As New ConcurrentDictionary(Of String, clsVisitor)

    Private intCount As Integer

    Public Function Add(ByRef ThisItem As clsVisitor) As clsVisitor
        Try
            ' TryAdd fails for a GridKey already present, leaving the existing entry in place and
            ' returning Nothing.
            If Dictionary.TryAdd(ThisItem.GridKey, ThisItem) = True Then
                System.Threading.Interlocked.Increment(intCount)
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch
            SystemError("colVisitors.Add", "")
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Count = intCount
            ' An empty collection reports -1 rather than 0.
            If Count = 0 Then Count = -1
        End Get
    End Property

    Public Function Remove(Index As String) As Boolean
        Try
            Dim objVisitor As clsVisitor = Nothing
            If Dictionary.TryRemove(Index, objVisitor) = True Then
                System.Threading.Interlocked.Decrement(intCount)
                ' Keeps the counter from going below zero after the decrement.
                If intCount < 0 Then intCount = 0
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    Public Sub Clear()
        Dictionary.Clear()
        intCount = 0
    End Sub

    Default Public ReadOnly Property Item(Index As Integer) As clsVisitor
        Get
            Try
                ' The bound uses the counter. ElementAt walks the dictionary, whose enumeration
                ' order is unspecified, so a position need not map to the same visitor between
                ' calls.
                If Index >= 0 And Index < intCount Then
                    Return Dictionary.ElementAt(Index).Value
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As String) As clsVisitor
        Get
            Try
                Dim objVisitor As clsVisitor = Nothing
                If Dictionary.TryGetValue(Index, objVisitor) = True Then
                    Return objVisitor
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property VisitorFromIP(IP As String, UserName As String) As clsVisitor
        Get
            Try
                Dim objVisitor As clsVisitor = Nothing
                ' A visitor matching both IP and UserName wins at once. Otherwise the last IP-only
                ' match enumerated is returned, or Nothing if no IP matches.
                For Each objItem In Dictionary
                    If objItem.Value.IP = IP Then
                        objVisitor = objItem.Value
                        If objItem.Value.UserName = UserName Then
                            Return objItem.Value
                        End If
                    End If
                Next

                Return objVisitor
            Catch
                Return Nothing
            End Try
        End Get
    End Property

End Class
End Namespace
