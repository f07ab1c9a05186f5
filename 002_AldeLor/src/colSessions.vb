Imports System.Collections.ObjectModel

Public Class colSessions
    Inherits ObservableCollection(Of clsSession)

    'This only removes one object before it looks for the next one.
    'It must be re-called until no object is found.
    Public Sub RemoveInactive()
        Try
            Dim S As clsSession
            Dim i As Integer
            Dim Removed As Boolean
            Do
                Removed = False
                For i = 0 To Count - 1
                    S = Me(i)
                    If S.Inactive Then
                        Removed = True
                        Me.Remove(S)
                        ' Removal shifts later items and the For bound is fixed, so the scan
                        ' restarts from 0 after each removal.
                        Exit For
                    End If
                Next
            Loop While Removed

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    Private Function FindSession(Number As Integer) As clsSession
        Try
            For Each Session In Me
                If Session.SN = Number Then Return Session
            Next

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Selects an active (unused or old) Session, marks it Inactive and returns it.
    ''' It returns nothing if no active Session found.
    ''' </summary>
    Public Function MarkInactive(SessionLen As Integer, SessionViews As Integer) As clsSession
        Try
            If Count = 0 Then Return Nothing
            ' The upper bound is exclusive: SessionLen 60 gives 20 to 59 seconds. A SessionLen
            ' below 20 throws, so Nothing is returned.
            Dim Sec As Integer = RandomNumber.Next(20, SessionLen)

            ' Only one random session is tried per call, so Nothing does not mean none qualify.
            Dim A As Integer = RandomNumber.Next(0, Count)
            Dim S As clsSession = Me(A)
            If S IsNot Nothing AndAlso ((S.Views > SessionViews Or DateDiff(DateInterval.Second, S.LastTime, Now()) > Sec) And S.Inactive = False) Then
                S.Inactive = True
                Return S
            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
