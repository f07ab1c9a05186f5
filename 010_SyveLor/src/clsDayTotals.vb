' Holds one period's site activity counters and money totals, with derived counts and per-day
' averages worked out on each read. Combine sets this instance's counters to the sums of two other
' totals. NeedsUpdating tells callers when a total that was not loaded from a monthly summary has
' gone stale.
Namespace SyveLor
Public Class clsDayTotals
    Public Cost As Decimal
    ''' <summary>
    ''' ForDate and LastUpdated read the clock at construction, so a new instance starts out as
    ''' current.
    ''' </summary>
    Public ForDate As Date = Now().Date
    Public DayNumber As Integer
    Public NoAlertsToday As Integer
    Public NoAlertsTodayPaidFor As Integer
    Public NoChatInvites As Integer
    Public NoChatRequests As Integer
    Public NoChatsMissed As Integer
    Public NoCustomers As Integer
    Public NoNewVisitorsToday As Integer
    Public NoPageViews As Integer
    Public NoProspects As Integer
    Public NoVisitorsToday As Integer
    Public Revenue As Decimal
    Public TotalDays As Integer

    Public AverageRating As Integer
    Public AverageSentiment As Integer

    Public FromMonthlySummary As Boolean

    Public LastUpdated As Date = Now()

    ''' <summary>
    ''' Overwrites this instance's values instead of adding to them. Cost, DayNumber, ForDate,
    ''' AverageRating, AverageSentiment, FromMonthlySummary and LastUpdated are left untouched. If
    ''' either argument is Nothing, nothing changes. Any error, such as Integer overflow, is
    ''' swallowed silently, possibly after some fields were already set.
    ''' </summary>
    Public Sub Combine(ByVal Total1 As clsDayTotals, ByVal Total2 As clsDayTotals)
        Try
            If Not Total1 Is Nothing And Not Total2 Is Nothing Then
                NoAlertsToday = Total1.NoAlertsToday + Total2.NoAlertsToday
                NoAlertsTodayPaidFor = Total1.NoAlertsTodayPaidFor + Total2.NoAlertsTodayPaidFor
                NoChatInvites = Total1.NoChatInvites + Total2.NoChatInvites
                NoChatRequests = Total1.NoChatRequests + Total2.NoChatRequests
                NoChatsMissed = Total1.NoChatsMissed + Total2.NoChatsMissed
                NoCustomers = Total1.NoCustomers + Total2.NoCustomers
                NoNewVisitorsToday = Total1.NoNewVisitorsToday + Total2.NoNewVisitorsToday
                NoPageViews = Total1.NoPageViews + Total2.NoPageViews
                NoProspects = Total1.NoProspects + Total2.NoProspects
                NoVisitorsToday = Total1.NoVisitorsToday + Total2.NoVisitorsToday
                Revenue = Total1.Revenue + Total2.Revenue
                TotalDays = Total1.TotalDays + Total2.TotalDays
            End If
        Catch
        End Try
    End Sub

    Public ReadOnly Property NeedsUpdating As Boolean
        Get
            ' Stale only when the total is not from a monthly summary and the minute difference
            ' exceeds five: with LastUpdated at 10:00, this gives False at 10:05 and True at
            ' 10:06.
            If Not FromMonthlySummary AndAlso DateDiff(DateInterval.Minute, LastUpdated, Now) > 5 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property NoReturningVisitors As Integer
        Get
            Return NoVisitorsToday - NoNewVisitorsToday
        End Get
    End Property

    Public ReadOnly Property NoChatsTaken As Integer
        Get
            ' Can be negative if more chats are marked missed than were requested.
            Return NoChatRequests - NoChatsMissed
        End Get
    End Property

    Public ReadOnly Property AverageTotalVisitors() As Integer
        Get
            ' Each average divides a total by TotalDays, and CInt rounds halves to even: 25
            ' visitors over 2 days gives 12, and 35 over 2 gives 18. With zero days or a total
            ' that is not positive, the result is 0 and no division happens.
            If TotalDays > 0 And NoVisitorsToday > 0 Then
                Return CInt(NoVisitorsToday / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AverageNewVisitors() As Integer
        Get
            If TotalDays > 0 And NoNewVisitorsToday > 0 Then
                Return CInt(NoNewVisitorsToday / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AverageProspects() As Integer
        Get
            If TotalDays > 0 And NoProspects > 0 Then
                Return CInt(NoProspects / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AverageCustomers() As Integer
        Get
            If TotalDays > 0 And NoCustomers > 0 Then
                Return CInt(NoCustomers / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AveragePageViews() As Integer
        Get
            If TotalDays > 0 And NoPageViews > 0 Then
                Return CInt(NoPageViews / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AverageTakenChats() As Integer
        Get
            ' Through NoChatsTaken, a negative taken count also gives 0.
            If TotalDays > 0 And NoChatsTaken > 0 Then
                Return CInt(NoChatsTaken / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AverageChats() As Integer
        Get
            If TotalDays > 0 And NoChatRequests > 0 Then
                Return CInt(NoChatRequests / TotalDays)
            Else
                Return 0
            End If
        End Get
    End Property
End Class
End Namespace
