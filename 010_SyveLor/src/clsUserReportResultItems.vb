' Collects the chart points built by clsUserReportResultSet.CreateDateResultSet and answers
' totals, minimum and maximum over them. ValueIsDouble tells which of each item's two value fields
' is filled: Value for whole numbers, ValueDouble for fractional ones. Callers pick the Integer or
' Double member to match that flag.
Namespace SyveLor
Public Class clsUserReportResultItems
    Public List As List(Of clsUserReportResultItem)
    Public ValueIsDouble As Boolean

    Public Sub New()
        ' The list starts empty, so every property below answers an empty result on a new instance
        ' instead of failing.
        List = New List(Of clsUserReportResultItem)
    End Sub

    Public ReadOnly Property TotalInteger As Long
        Get
            ' An empty list gives 0. Visual Basic checks integer overflow, so a sum beyond the
            ' Long range throws, and the catch returns Nothing, which is 0 for Long.
            Try
                Dim Result As Long

                For Each Item In List
                    Result += Item.Value
                Next

                Return Result
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property TotalDouble As Double
        Get
            Try
                Dim Result As Double

                For Each Item In List
                    Result += Item.ValueDouble
                Next

                Return Result
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property MinimumItemInteger As clsUserReportResultItem
        Get
            Try
                ' Starting at Long.MaxValue lets the first item set the minimum. The strict <
                ' keeps the earliest of equal values. An empty list gives Nothing.
                Dim MinimumNumber As Long = Long.MaxValue
                Dim MinimumItem As clsUserReportResultItem = Nothing

                For Each Item In List
                    If Item.Value < MinimumNumber Then
                        MinimumNumber = Item.Value
                        MinimumItem = Item
                    End If
                Next

                Return MinimumItem
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property MinimumItemDouble As clsUserReportResultItem
        Get
            Try
                ' Starting at Double.MaxValue lets the first item set the minimum, and ties keep
                ' the earliest item.
                Dim MinimumNumber As Double = Double.MaxValue
                Dim MinimumItem As clsUserReportResultItem = Nothing

                For Each Item In List
                    If Item.ValueDouble < MinimumNumber Then
                        MinimumNumber = Item.ValueDouble
                        MinimumItem = Item
                    End If
                Next

                Return MinimumItem
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property MaximumItemInteger As clsUserReportResultItem
        Get
            Try
                ' The search starts at 0, so only items with Value >= 0 can win, and >= makes the
                ' last of equal values win. If every value is negative, the result is Nothing. A
                ' Value outside the Integer range makes the assignment throw, and the catch then
                ' returns Nothing.
                Dim MaximumNumber As Integer = 0
                Dim MaximumItem As clsUserReportResultItem = Nothing

                For Each Item In List
                    If Item.Value >= MaximumNumber Then
                        MaximumNumber = Item.Value
                        MaximumItem = Item
                    End If
                Next

                Return MaximumItem
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property MaximumItemDouble As clsUserReportResultItem
        Get
            Try
                ' The search starts at 0 with a strict >, so only positive values can win, and the
                ' first of equal values is kept. For example, values 0 and 0 give Nothing here,
                ' while MaximumItemInteger on the same values returns the second item.
                Dim MaximumNumber As Double = 0
                Dim MaximumItem As clsUserReportResultItem = Nothing

                For Each Item In List
                    If Item.ValueDouble > MaximumNumber Then
                        MaximumNumber = Item.ValueDouble
                        MaximumItem = Item
                    End If
                Next

                Return MaximumItem
            Catch
                Return Nothing
            End Try
        End Get
    End Property

End Class
End Namespace
