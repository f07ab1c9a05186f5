' Holds a named weekly schedule of up to two time periods per day and derives opening text, an
' open-now check and attended minutes from it. Each day's four time strings live in parallel
' arrays indexed 1=Monday to 7=Sunday. The arrays are filled by the defaults or by SetTimes, which
' normalises input to "HH:mm:ss". The private *Date helpers turn those strings into today's
' date-times for AttendedDay, OpenNow and the totals built on them. colWorkPeriods rebuilds its
' list from tab- and escape-delimited text and finds periods by ID.
Imports System.Text

Namespace SyveLor
Public Class clsWorkPeriod

    Public ID As String = ""
    Public Description As String = ""
    Public CreatedByUser As String = ""
    ''' <summary>
    ''' Each array has indices 0 to 7. Index 0 is never assigned, and days use 1=Monday to 7=Sunday.
    ''' </summary>
    Public FirstPeriodStart(7) As String
    Public FirstPeriodEnd(7) As String
    Public SecondPeriodStart(7) As String
    Public SecondPeriodEnd(7) As String

    Public IsNew As Boolean
    Public IsDirty As Boolean

    Public Sub New()
        SetDefaultWeek()
    End Sub

    Public Sub SetDefaultWeek()

        ' The default week is Monday to Friday, 09:00-12:00 and 13:00-17:00, with Saturday and
        ' Sunday empty. This gives 420 minutes per weekday.
        FirstPeriodStart(1) = "09:00"
        FirstPeriodEnd(1) = "12:00"
        SecondPeriodStart(1) = "13:00"
        SecondPeriodEnd(1) = "17:00"

        FirstPeriodStart(2) = "09:00"
        FirstPeriodEnd(2) = "12:00"
        SecondPeriodStart(2) = "13:00"
        SecondPeriodEnd(2) = "17:00"

        FirstPeriodStart(3) = "09:00"
        FirstPeriodEnd(3) = "12:00"
        SecondPeriodStart(3) = "13:00"
        SecondPeriodEnd(3) = "17:00"

        FirstPeriodStart(4) = "09:00"
        FirstPeriodEnd(4) = "12:00"
        SecondPeriodStart(4) = "13:00"
        SecondPeriodEnd(4) = "17:00"

        FirstPeriodStart(5) = "09:00"
        FirstPeriodEnd(5) = "12:00"
        SecondPeriodStart(5) = "13:00"
        SecondPeriodEnd(5) = "17:00"

        FirstPeriodStart(6) = ""
        FirstPeriodEnd(6) = ""
        SecondPeriodStart(6) = ""
        SecondPeriodEnd(6) = ""

        FirstPeriodStart(7) = ""
        FirstPeriodEnd(7) = ""
        SecondPeriodStart(7) = ""
        SecondPeriodEnd(7) = ""

    End Sub

    ReadOnly Property INIData As String
        Get
            Try
                Dim sb As New StringBuilder
                ' An unsaved period is written under the section name [NEW] in place of its ID.
                ' Each DayN line carries four comma-separated times in the same order that
                ' SetTimes reads them.
                If IsNew Then
                    sb.Append("[NEW]" & vbLf)
                Else
                    sb.Append("[" & ID & "]" & vbLf)
                End If
                sb.Append("Name=" & Description & vbLf)
                sb.Append("Day1=" & FirstPeriodStart(1) & "," & FirstPeriodEnd(1) & "," & SecondPeriodStart(1) & "," & SecondPeriodEnd(1) & vbLf)
                sb.Append("Day2=" & FirstPeriodStart(2) & "," & FirstPeriodEnd(2) & "," & SecondPeriodStart(2) & "," & SecondPeriodEnd(2) & vbLf)
                sb.Append("Day3=" & FirstPeriodStart(3) & "," & FirstPeriodEnd(3) & "," & SecondPeriodStart(3) & "," & SecondPeriodEnd(3) & vbLf)
                sb.Append("Day4=" & FirstPeriodStart(4) & "," & FirstPeriodEnd(4) & "," & SecondPeriodStart(4) & "," & SecondPeriodEnd(4) & vbLf)
                sb.Append("Day5=" & FirstPeriodStart(5) & "," & FirstPeriodEnd(5) & "," & SecondPeriodStart(5) & "," & SecondPeriodEnd(5) & vbLf)
                sb.Append("Day6=" & FirstPeriodStart(6) & "," & FirstPeriodEnd(6) & "," & SecondPeriodStart(6) & "," & SecondPeriodEnd(6) & vbLf)
                sb.Append("Day7=" & FirstPeriodStart(7) & "," & FirstPeriodEnd(7) & "," & SecondPeriodStart(7) & "," & SecondPeriodEnd(7) & vbLf)
                sb.Append("CreatedByUser=" & CreatedByUser & vbLf)
                Return sb.ToString
            Catch
                SystemError("clsWorkPeriod.INIData", "")
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property Detail As String
        Get
            Try
                Dim Result As String = ""
                For i = 1 To 7
                    ' With vbMonday as the first day, i=1 gives Monday's abbreviation, matching
                    ' the array indexing.
                    Result &= WeekdayName(i, True, vbMonday) & vbTab & FirstPeriodStart(i) & "-" & FirstPeriodEnd(i) & " " & SecondPeriodStart(i) & "-" & SecondPeriodEnd(i) & vbCrLf
                Next
                Return Result
            Catch
                SystemError("clsWorkPeriod.Detail", "")
                Return ""
            End Try
        End Get
    End Property

    ' ===========================================================================================================
    ' Descrption: Return the opening times for this day of the week, 1=Monday through 7=Sunday.
    '             
    '             Returns "" if the passed in parameter is invalid.
    '             
    ' ===========================================================================================================
    Default ReadOnly Property OpeningTimesDay(DayNumber As Integer) As String
        Get
            Try
                ' AttendedDay returns 0 for day numbers outside 1-7 and for days without a valid
                ' period, so both yield "".
                If AttendedDay(DayNumber) > 0 Then
                    Dim Result As String = ""
                    If FirstPeriodStart(DayNumber).Length > 0 Then
                        ' When the first end equals the second start, the end is left off so the
                        ' two periods join. For "09:00:00,12:00:00,12:00:00,17:00:00" the first
                        ' part is "09:00:00" with no dash, no comma follows, and the second start
                        ' is suppressed, giving "09:00:00 - 17:00:00".
                        Result = FirstPeriodStart(DayNumber) & IIf(FirstPeriodEnd(DayNumber).Length > 0 And FirstPeriodEnd(DayNumber) <> SecondPeriodStart(DayNumber), " - " & FirstPeriodEnd(DayNumber), "").ToString
                    End If
                    If SecondPeriodStart(DayNumber).Length > 0 Then
                        ' The comma is only added when the first part already holds a range. The
                        ' defaults give "09:00:00 - 12:00:00, 13:00:00 - 17:00:00".
                        If Result.Length > 0 And Result.Contains("-") Then
                            Result &= ", "
                        End If
                        Result &= IIf(SecondPeriodStart(DayNumber).Length > 0 And SecondPeriodStart(DayNumber) <> FirstPeriodEnd(DayNumber), SecondPeriodStart(DayNumber), "").ToString & IIf(SecondPeriodEnd(DayNumber).Length > 0, " - " & SecondPeriodEnd(DayNumber), "").ToString
                    End If
                    Return Result
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property OpenNow(ByVal ForDate As Date) As Boolean
        Get
            Try
                ' DayOfWeek gives Sunday as 0 and Monday as 1, so only Sunday needs remapping to
                ' fit the 1-7 indexing.
                Dim DayNumber As Integer = ForDate.Date.DayOfWeek
                If DayNumber = 0 Then DayNumber = 7 ' Sunday

                If AttendedDay(DayNumber) = 0 Then
                    Return False
                End If

                If FirstPeriodStart(DayNumber).Length > 0 And FirstPeriodEnd(DayNumber).Length > 0 Then
                    If TimeWithinRange(ForDate, FirstPeriodStartDate(DayNumber), FirstPeriodEndDate(DayNumber)) = True Then
                        Return True
                    End If
                End If

                If SecondPeriodStart(DayNumber).Length > 0 And SecondPeriodEnd(DayNumber).Length > 0 Then
                    If TimeWithinRange(ForDate, SecondPeriodStartDate(DayNumber), SecondPeriodEndDate(DayNumber)) = True Then
                        Return True
                    End If
                End If

                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Private Function TimeWithinRange(ByVal ForTime As Date, ByVal StartTime As Date, ByVal EndTime As Date) As Boolean
        Try
            ' Both ends are inclusive and compare hours and minutes only. With an end of 17:00, a
            ' time of 17:00:00 is inside and 17:00:30 is outside. A period whose end is earlier
            ' than its start never matches.
            Return ForTime.TimeOfDay >= New TimeSpan(StartTime.Hour, StartTime.Minute, 0) AndAlso ForTime.TimeOfDay <= New TimeSpan(EndTime.Hour, EndTime.Minute, 0)
        Catch
            Return False
        End Try
    End Function

    ReadOnly Property AttendedDay(ByVal DayNumber As Integer) As Integer
        Get
            Try
                ' The range check comes first because indexing the arrays with 0 would read an
                ' unassigned entry, and any number above 7 is outside the arrays.
                If DayNumber <= 0 Or DayNumber > 7 Then
                    Return 0
                End If
                Dim MinutesInFirstPeriod As Integer
                Dim MinutesInSecondPeriod As Integer

                If FirstPeriodStart(DayNumber).Trim.Length > 0 And FirstPeriodEnd(DayNumber).Trim.Length > 0 Then
                    Dim T1 As Date = FirstPeriodStartDate(DayNumber)
                    ' Midnight is the value the *Date helpers return for empty or unparseable
                    ' text. A period starting at 00:00 is therefore counted as no period, and an
                    ' end not later than its start also adds 0.
                    If T1 <> #12:00:00 AM# Then
                        Dim T2 As Date = FirstPeriodEndDate(DayNumber)
                        If T2 > T1 Then
                            MinutesInFirstPeriod = DateDiff(DateInterval.Minute, T1, T2)
                        End If
                    End If
                End If

                If SecondPeriodStart(DayNumber).Trim.Length > 0 And SecondPeriodEnd(DayNumber).Trim.Length > 0 Then
                    Dim T1 As Date = SecondPeriodStartDate(DayNumber)
                    If T1 <> #12:00:00 AM# Then
                        Dim T2 As Date = SecondPeriodEndDate(DayNumber)
                        If T2 > T1 Then
                            MinutesInSecondPeriod = DateDiff(DateInterval.Minute, T1, T2)
                        End If
                    End If
                End If

                ' For the default weekday this is 180 + 240 = 420 minutes.
                Return MinutesInFirstPeriod + MinutesInSecondPeriod
            Catch
                SystemError("clsWorkPeriod.AttendedDay", "")
                Return 0
            End Try
        End Get
    End Property

    Private ReadOnly Property FirstPeriodStartDate(ByVal DayNumber As Integer) As Date
        Get
            If FirstPeriodStart(DayNumber).Trim.Length > 0 Then
                Try
                    ' The time text is placed inside the format pattern after today's date, so its
                    ' digits are copied and each ':' is written as the culture's time separator
                    ' before Date.Parse reads it back.
                    Return Date.Parse(Now.ToString("yyyy-MM-dd " & FirstPeriodStart(DayNumber)))
                Catch
                    Return #12:00:00 AM#
                End Try
            Else
                Return #12:00:00 AM#
            End If
        End Get
    End Property

    Private ReadOnly Property FirstPeriodEndDate(ByVal DayNumber As Integer) As Date
        Get
            If FirstPeriodEnd(DayNumber).Trim.Length > 0 Then
                Try
                    Return Date.Parse(Now.ToString("yyyy-MM-dd " & FirstPeriodEnd(DayNumber)))
                Catch
                    Return #12:00:00 AM#
                End Try
            Else
                Return #12:00:00 AM#
            End If
        End Get
    End Property

    Private ReadOnly Property SecondPeriodStartDate(ByVal DayNumber As Integer) As Date
        Get
            If SecondPeriodStart(DayNumber).Trim.Length > 0 Then
                Try
                    Return Date.Parse(Now.ToString("yyyy-MM-dd " & SecondPeriodStart(DayNumber)))
                Catch
                    Return #12:00:00 AM#
                End Try
            Else
                Return #12:00:00 AM#
            End If
        End Get
    End Property

    Private ReadOnly Property SecondPeriodEndDate(ByVal DayNumber As Integer) As Date
        Get
            If SecondPeriodEnd(DayNumber).Trim.Length > 0 Then
                Try
                    Return Date.Parse(Now.ToString("yyyy-MM-dd " & SecondPeriodEnd(DayNumber)))
                Catch
                    Return #12:00:00 AM#
                End Try
            Else
                Return #12:00:00 AM#
            End If
        End Get
    End Property

    ReadOnly Property AttendedWeek() As Integer
        Get
            Try
                Dim Result As Integer
                For i As Integer = 1 To 7
                    ' The weekly total is the sum of the seven day totals. Monday to Friday with
                    ' the defaults gives 5 × 420 = 2100 minutes.
                    Result = Result + AttendedDay(i)
                Next
                Return Result
            Catch
                SystemError("clsWorkPeriod.AttendedWeek", "")
                Return 0
            End Try
        End Get
    End Property

    ReadOnly Property AttendedWeekDuration() As String
        Get
            ' AttendedWeek recomputes all seven days on each read, so this getter computes the
            ' total twice.
            If AttendedWeek > 0 Then
                Return DurationFromMinutes(AttendedWeek)
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property AttendedDayDuration(ByVal Day As Integer) As String
        Get
            Dim Result As Integer = AttendedDay(Day)
            If Result > 0 Then
                Return DurationFromMinutes(Result)
            Else
                Return ""
            End If
        End Get
    End Property

    Sub SetTimes(Day As Integer, Text As String)
        Try
            ' Text must hold four comma-separated fields: first start, first end, second start,
            ' second end. With fewer fields the index error is logged, and the fields before it
            ' have already been stored.
            Dim Data() As String = Text.Split(",")
            FirstPeriodStart(Day) = FormatTime(Data(0))
            FirstPeriodEnd(Day) = FormatTime(Data(1))
            SecondPeriodStart(Day) = FormatTime(Data(2))
            SecondPeriodEnd(Day) = FormatTime(Data(3))
        Catch
            SystemError("clsWorkPeriod.SetTimes", "")
        End Try

    End Sub

    Private Function FormatTime(ByVal T As String) As String
        Try
            If T.Length > 0 Then
                ' A bare hour such as "9" becomes "9:00:00", which parses and is stored as
                ' "09:00:00". Text that does not parse with today's short date is stored as "",
                ' which later checks treat as no time.
                If T.IndexOf(":") = -1 Then
                    T = T & ":00:00"
                End If
                Dim TimeResult As Date
                If Date.TryParse(Now.Date.ToShortDateString & " " & T, TimeResult) Then
                    Return TimeResult.ToString("HH:mm:ss")
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    Private strInitials As String = "" ' the letter-initials of the work period’s name

    Public Property Initials As String ' the initials of the work period’s name

        Get
            ' Initials are built once, from the first letter of each space-separated word, at most
            ' three letters, skipping words that start with a non-letter. "Work Period 2" gives
            ' "WP". Setting a value overrides this, and setting "" makes the next read rebuild it.
            If strInitials.Length = 0 Then
                Dim Items() = Description.Split(" ")
                Dim ItemCount As Integer = Items.Count - 1
                For i As Integer = 0 To ItemCount
                    If Items(i).Length > 0 Then
                        Dim Letter As String = Mid(Items(i), 1, 1).ToUpper
                        If Char.IsLetter(GetChar(Letter, 1)) Then
                            If strInitials.Length < 3 Then
                                strInitials &= Letter
                            End If
                        End If
                    End If
                Next
            End If
            Return strInitials
        End Get

        Set(value As String)
            strInitials = value
        End Set

    End Property

    ReadOnly Property Contains(ByVal EnteredText As String) As Boolean
        Get
            ' This is a case-insensitive prefix match on Description. Empty text never matches.
            Dim Length As Integer = EnteredText.Length
            If Length > 0 Then
                If Description.Length >= Length Then
                    If String.Equals(Mid(Description, 1, Length), EnteredText, StringComparison.OrdinalIgnoreCase) = True Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

End Class

Public Class colWorkPeriods

    Public List As New List(Of clsWorkPeriod)

    Public Function Add(ByRef ThisItem As clsWorkPeriod) As clsWorkPeriod
        Try
            ' Contains compares by Equals, which clsWorkPeriod does not override, so only the same
            ' instance counts as a duplicate. A duplicate returns Nothing.
            If Not List.Contains(ThisItem) Then
                List.Add(ThisItem)
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch
            SystemError("colWorkPeriods.Add", "")
            Return Nothing
        End Try
    End Function

    ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property

    Sub Clear()
        List.Clear()
    End Sub

    Sub Remove(ByVal ThisItem As clsWorkPeriod)
        Try
            If List.Contains(ThisItem) Then
                List.Remove(ThisItem)
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try
    End Sub

    Sub Update(ByRef Text As String)
        Try
            ' The list is cleared before parsing. If parsing fails, it keeps only the periods
            ' added before the failure.
            Clear()
            If Text.Length = 0 Then Exit Sub

            Dim WorkPeriod As clsWorkPeriod

            ' Records are separated by Esc and fields by Tab. Each record has ten fields: ID,
            ' description, creator, and seven SetTimes strings for Monday to Sunday. A record with
            ' fewer fields throws, the error is logged, and the later records are not loaded.
            Dim d() As String = Text.Split(vbEsc)
            Dim e() As String
            For i = 0 To UBound(d)
                If d(i).Length > 0 Then
                    e = d(i).Split(vbTab)
                    WorkPeriod = New clsWorkPeriod
                    WorkPeriod.ID = e(0)
                    WorkPeriod.Description = e(1)
                    If WorkPeriod.Description.Length = 0 Then
                        ' The fallback number is the record's 1-based position in the split text,
                        ' and empty records also count toward it.
                        WorkPeriod.Description = "Work Period " & (i + 1).ToString
                    End If
                    WorkPeriod.CreatedByUser = e(2)
                    WorkPeriod.SetTimes(1, e(3))
                    WorkPeriod.SetTimes(2, e(4))
                    WorkPeriod.SetTimes(3, e(5))
                    WorkPeriod.SetTimes(4, e(6))
                    WorkPeriod.SetTimes(5, e(7))
                    WorkPeriod.SetTimes(6, e(8))
                    WorkPeriod.SetTimes(7, e(9))

                    Add(WorkPeriod)

                End If

            Next
        Catch
            SystemError("colWorkPeriods.Update", "")
        End Try

    End Sub

    Default ReadOnly Property WorkPeriodFromID(ByVal ID As String) As clsWorkPeriod
        Get
            ' Returns the first period with a matching ID, or Nothing when none matches.
            For Each ThisItem As clsWorkPeriod In List
                If ThisItem.ID = ID Then
                    Return ThisItem
                End If
            Next
            Return Nothing
        End Get
    End Property

End Class
End Namespace
