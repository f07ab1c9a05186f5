' Holds one server reply for a report and site key, turns its raw text into rows and per-column
' display rules, and builds chart series from those rows. UpdateResults must run first. It splits
' the text into lines, takes the first two lines as column names and column type names, and sets
' alignment, total and average flags for every column. SplitLine then loads one data row into
' ThisLine, and the LineXxxValue properties read fields of that row, so a read is only valid after
' a successful SplitLine. CreateDateResultSet walks the rows this way using the owning report's
' label and value column numbers. It returns a clsUserReportResultItems with one item per row, or
' with sums per week or per month.
Namespace SyveLor
Public Class clsUserReportResultSet
    ''' <summary>
    ''' These header fields, except ReceivedDate, are copied in by colUserReports.UpdateResults from
    ''' the reply header before UpdateResults parses the data.
    ''' </summary>
    Public SiteKey As String = ""
    Public FromDate As Date
    Public ToDate As Date
    Public AlertNo As Integer
    Public Contains As String = ""
    Public ReceivedDate As Date
    Public LastError As String = ""

    ''' <summary>
    ''' ColumnNames, ColumnTypes, ColumnAlign, ColumnTotal and ColumnAverage run in parallel: index
    ''' n in each describes the nth column of the names row. Every branch of the per-column loop
    ''' adds exactly one entry to each of the last three lists, so they all have ColumnCount
    ''' entries.
    ''' </summary>
    Public ColumnCount As Integer
    Public ColumnNames As List(Of String)
    Public ColumnTypes As List(Of String)
    Public ColumnAlign As List(Of Integer) ' 0=Left, 1=Right, 2=Centre
    Public ColumnTotal As List(Of Boolean)
    Public ColumnAverage As List(Of Boolean)

    ''' <summary>
    ''' After parsing, Lines holds only the data rows, each still one tab-separated string. The two
    ''' header lines are removed.
    ''' </summary>
    Public Lines As List(Of String)
    Public LinesCount As Integer
    Public HasData As Boolean

    ''' <summary>
    ''' ThisLine holds the fields of the row last loaded by SplitLine. It is Nothing until the first
    ''' successful SplitLine.
    ''' </summary>
    Private ThisLine As List(Of String)
    ''' <summary>
    ''' ThisReport supplies the chart column numbers and the flag that says whether labels are
    ''' dates, which CreateDateResultSet reads.
    ''' </summary>
    Public ReadOnly ThisReport As clsUserReport

    Public Sub New(ForReport As clsUserReport)
        ThisReport = ForReport

    End Sub

    Public Function UpdateResults(Data As String) As Boolean
        Try
            ' Every value is reset before parsing, so an empty Data leaves an empty set with
            ' HasData False and still returns True.
            ReceivedDate = Now
            HasData = False
            ColumnCount = 0
            LinesCount = 0
            'reset the true data arrays
            Lines = New List(Of String)
            ColumnNames = New List(Of String)
            ColumnTypes = New List(Of String)
            ColumnAlign = New List(Of Integer)
            ColumnTotal = New List(Of Boolean)
            ColumnAverage = New List(Of Boolean)

            If Data.Length > 0 Then
                'get the raw data rows
                Lines = Data.Split(vbEsc).ToList
                'identify the column details
                ColumnNames = Lines(0).Split(vbTab).ToList
                ' Data must hold at least the two header lines. With only one line, Lines(1)
                ' throws, the catch reports the error, HasData stays False and the method returns
                ' False.
                ColumnTypes = Lines(1).Split(vbTab).ToList
                ' ColumnCount follows the names row. The types row needs at least as many fields,
                ' or ColumnTypes.Item(n) throws inside the loop below.
                ColumnCount = ColumnNames.Count
                'remove the first two lines (headers)
                Lines.RemoveAt(0)
                ' The index is 0 both times because removing the names line moves the types line
                ' to index 0.
                Lines.RemoveAt(0)
                LinesCount = Lines.Count
                'update the true data arrays
                HasData = True

                ' Column type names are matched in lower case. For example, "INT" and "int" fall
                ' into the same branch.
                For n = 0 To ColumnCount - 1
                    ' Whole-number columns are right aligned and totalled unless the name contains
                    ' "avg(" or "average" in any case, or matches one of the names below. For
                    ' example, an int column named "Avg(Duration)" gets align 1, no total and an
                    ' average, and "Rating" gets the same.
                    Select Case ColumnTypes.Item(n).ToLower
                        Case "integer", "smallint", "int", "tinyint", "bigint"
                            Dim AlignID = 1
                            Dim TotalFlag = True
                            Dim AverageFlag = False

                            If InStr(1, ColumnNames.Item(n), "avg(", CompareMethod.Text) > 0 Then
                                AlignID = 1
                                TotalFlag = False
                                AverageFlag = True
                            End If
                            If InStr(1, ColumnNames.Item(n), "average", CompareMethod.Text) > 0 Then
                                AlignID = 1
                                TotalFlag = False
                                AverageFlag = True
                            End If
                            Select Case ColumnNames.Item(n).ToLower
                                Case "visit no"
                                    TotalFlag = False
                                Case "sitekey"
                                    TotalFlag = False
                                Case "maximum chats"
                                    TotalFlag = False
                                Case "sentiment score"
                                    TotalFlag = False
                                    AverageFlag = True
                                Case "rating"
                                    TotalFlag = False
                                    AverageFlag = True
                                Case "sentiment"
                                    TotalFlag = False
                                    AverageFlag = True
                            End Select

                            ColumnTotal.Add(TotalFlag)
                            ColumnAlign.Add(AlignID)
                            ColumnAverage.Add(AverageFlag)
                        ' Fractional columns follow the whole-number rules, except that the
                        ' "average" substring test and the "sentiment" name are absent here. For
                        ' example, a money column named "Average spend" is still totalled.
                        Case "money", "smallmoney", "decimal", "real", "float", "numeric"
                            Dim AlignID = 1
                            Dim TotalFlag = True
                            Dim AverageFlag = False

                            If InStr(1, ColumnNames.Item(n), "avg(", CompareMethod.Text) > 0 Then
                                AlignID = 1
                                TotalFlag = False
                                AverageFlag = True
                            End If
                            Select Case ColumnNames.Item(n).ToLower
                                Case "visit no"
                                    TotalFlag = False
                                Case "sitekey"
                                    TotalFlag = False
                                Case "maximum chats"
                                    TotalFlag = False
                                Case "sentiment score"
                                    TotalFlag = False
                                    AverageFlag = True
                                Case "rating"
                                    TotalFlag = False
                                    AverageFlag = True
                            End Select

                            ColumnTotal.Add(TotalFlag)
                            ColumnAlign.Add(AlignID)
                            ColumnAverage.Add(AverageFlag)
                        ' Date and bit columns are centred (align 2) and never totalled or
                        ' averaged.
                        Case "datetime", "smalldatetime", "date", "bit"
                            ColumnTotal.Add(False)
                            ColumnAlign.Add(2)
                            ColumnAverage.Add(False)
                        ' Any other type, such as text, is left aligned with no total or average.
                        Case Else
                            ColumnTotal.Add(False)
                            ColumnAlign.Add(0)
                            ColumnAverage.Add(False)
                    End Select

                Next

            End If
            Return True
        Catch
            Call Globals.SystemError("clsUserReportResultSet.UpdateResults", "")
            HasData = False
            ' On failure the flags above may be only partly built, so callers must check the False
            ' return or HasData.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GroupBy 0 gives one item per row, 1 gives sums per week and 2 gives sums per month. When
    ''' labels are not dates, GroupBy is ignored and each row becomes one text-labelled item.
    ''' </summary>
    Public Function CreateDateResultSet(GroupBy As Integer, IncludeWeekends As Boolean) As clsUserReportResultItems
        Try
            Dim Result As New clsUserReportResultItems
            Dim NewItem As clsUserReportResultItem
            Dim LabelText = ""
            Dim SkipFlag As Boolean
            Dim LastWeek As Integer
            Dim ThisWeek As Integer
            Dim FirstDate As Date
            Dim ThisValue As Long
            Dim ThisDoubleValue As Double
            Dim AccLongValue As Long
            Dim AccDoubleValue As Double
            Dim Period As String = ""
            Dim NewDate As Date
            Dim RecordDate As Date
            Dim IsWeekend As Boolean
            Dim ItemIsLong As Boolean

            RecordDate = Nothing

            'identify the main field that may be date based
            Dim ChartLabelColumnNo = ThisReport.ChartLabelColumnNumber
            ' LabelColumnNo holds the column whose numbers are charted, taken from
            ' ChartFieldColumnNumber. ChartLabelColumnNo holds the label or date column.
            Dim LabelColumnNo = ThisReport.ChartFieldColumnNumber
            ' The value column's type picks the reader. Decimal-like types fill ValueDouble,
            ' "bigint" uses LineLongValue, and any other type uses LineIntegerValue.
            Select Case ColumnTypes.Item(LabelColumnNo).ToLower
                Case "money", "smallmoney", "decimal", "numeric", "float", "real"
                    Result.ValueIsDouble = True
                Case "bigint"
                    ItemIsLong = True
            End Select

            ' Rows that SplitLine refuses are skipped. SplitLine never accepts LinesCount itself,
            ' so the loop reads at most LinesCount - 1 rows.
            For n = 1 To LinesCount
                If SplitLine(n) Then

                    If ThisReport.ChartLabelIsDate Then
                        ' Me(...) is the default property LineDateValue. FirstDate is set for
                        ' every dated row, including weekend rows that are later left out.
                        FirstDate = Me(ChartLabelColumnNo)

                        If Not Result.ValueIsDouble Then
                            If Not ItemIsLong Then
                                ThisValue = LineIntegerValue(LabelColumnNo)
                            Else
                                ThisValue = LineLongValue(LabelColumnNo)
                            End If
                        Else
                            ThisDoubleValue = LineDoubleValue(LabelColumnNo)
                        End If

                        If (FirstDate.DayOfWeek = DayOfWeek.Sunday) Or (FirstDate.DayOfWeek = DayOfWeek.Saturday) Then
                            IsWeekend = True
                        Else
                            IsWeekend = False
                        End If

                        ' This test is the same as IncludeWeekends Or Not IsWeekend.
                        If IncludeWeekends Or (IncludeWeekends = False And IsWeekend = False) Then
                            'only include this in the results if:
                            '  - it is a working day
                            '  - or it is a weekend day and weekends are selected

                            'capture the first true date for the graph
                            If SkipFlag = False Then
                                ' The first included row seeds LastWeek and LabelText from its own
                                ' date, so it does not close an empty group. The week key is Year
                                ' * 100 + week number, with weeks starting on Sunday and week 1
                                ' holding 1 January. For example, a date in week 5 gives Year*100
                                ' + 5.
                                LastWeek = (FirstDate.Year * 100) +
                                    DatePart(DateInterval.WeekOfYear, FirstDate,
                                    FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                LabelText = FirstDate.ToString("MMM yyyy")
                                SkipFlag = True
                            End If

                            Select Case GroupBy

                                Case 0 'no grouping
                                    NewItem = New clsUserReportResultItem
                                    NewItem.Dated = FirstDate
                                    If Not Result.ValueIsDouble Then
                                        NewItem.Value = ThisValue
                                    Else
                                        NewItem.ValueDouble = ThisDoubleValue
                                    End If
                                    Result.List.Add(NewItem)
                                Case 1 'group by week
                                    NewDate = FirstDate
                                    ThisWeek = (NewDate.Year * 100) +
                                        DatePart(DateInterval.WeekOfYear, NewDate,
                                        FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    ' A new week closes the previous one. Its sum is added under
                                    ' the week and year of RecordDate, the previous included row,
                                    ' while Dated takes the date of the row that opens the new
                                    ' week.
                                    If ThisWeek <> LastWeek Then
                                        NewItem = New clsUserReportResultItem
                                        NewItem.Dated = NewDate
                                        NewItem.Group = DatePart(DateInterval.WeekOfYear, RecordDate,
                                        FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1).ToString & " " & RecordDate.Year.ToString
                                        If Not Result.ValueIsDouble Then
                                            NewItem.Value = AccLongValue
                                        Else
                                            NewItem.ValueDouble = AccDoubleValue
                                        End If
                                        Result.List.Add(NewItem)
                                        LastWeek = ThisWeek
                                        AccLongValue = 0
                                        AccDoubleValue = 0
                                    End If
                                    ' The row's value is added after any close, so it counts
                                    ' towards the group it opens. Only one of ThisValue and
                                    ' ThisDoubleValue is ever set, so the other accumulator just
                                    ' adds 0 each time.
                                    AccLongValue += ThisValue
                                    AccDoubleValue += ThisDoubleValue
                                Case 2 'group by month
                                    NewDate = FirstDate
                                    Period = NewDate.ToString("MMM yyyy")
                                    ' A month change is found by comparing "MMM yyyy" text. As
                                    ' with weeks, the closed item takes the previous month's text
                                    ' as Group but the new month's first date as Dated.
                                    If Period <> LabelText Then
                                        'create new item
                                        NewItem = New clsUserReportResultItem
                                        NewItem.Dated = NewDate
                                        NewItem.Group = LabelText
                                        If Not Result.ValueIsDouble Then
                                            NewItem.Value = AccLongValue
                                        Else
                                            NewItem.ValueDouble = AccDoubleValue
                                        End If
                                        Result.List.Add(NewItem)
                                        LabelText = Period
                                        AccLongValue = 0
                                        AccDoubleValue = 0
                                    End If
                                    AccLongValue += ThisValue
                                    AccDoubleValue += ThisDoubleValue
                            End Select
                        End If

                        ' RecordDate is updated only for rows that were included in the sums.
                        If IncludeWeekends Or Not IsWeekend Then RecordDate = FirstDate
                    Else
                        ' Non-date labels give one item per row. The label comes from
                        ' LineStringValue, and nothing is accumulated.
                        NewItem = New clsUserReportResultItem
                        NewItem.TextLabel = LineStringValue(ChartLabelColumnNo)
                        If Not Result.ValueIsDouble Then
                            If Not ItemIsLong Then
                                NewItem.Value = LineIntegerValue(LabelColumnNo)
                            Else
                                NewItem.Value = LineLongValue(LabelColumnNo)
                            End If
                        Else
                            NewItem.ValueDouble = LineDoubleValue(LabelColumnNo)
                        End If
                        Result.List.Add(NewItem)

                    End If

                End If
            Next

            'add the last group if there is any data
            If (AccLongValue <> 0) Or (AccDoubleValue <> 0) Then
                ' The open group is flushed only when an accumulator is nonzero, so a final group
                ' summing to exactly 0 adds no item. GroupBy 0 and text labels never accumulate,
                ' so nothing is added for them here.
                Select Case GroupBy
                    Case 1 'group by week
                        NewItem = New clsUserReportResultItem
                        ' Dated is the last dated row read, even an excluded weekend row, while
                        ' Group uses RecordDate, the last included row.
                        NewItem.Dated = FirstDate
                        NewItem.Group = DatePart(DateInterval.WeekOfYear, RecordDate, FirstDayOfWeek.Sunday,
                            FirstWeekOfYear.Jan1).ToString & " " & RecordDate.Year.ToString
                        If Not Result.ValueIsDouble Then
                            NewItem.Value = AccLongValue
                        Else
                            NewItem.ValueDouble = AccDoubleValue
                        End If
                        Result.List.Add(NewItem)
                    Case 2 'group by month
                        NewItem = New clsUserReportResultItem
                        NewItem.Dated = FirstDate
                        NewItem.Group = LabelText
                        If Not Result.ValueIsDouble Then
                            NewItem.Value = AccLongValue
                        Else
                            NewItem.ValueDouble = AccDoubleValue
                        End If
                        Result.List.Add(NewItem)
                End Select
            End If

            'by this point the result list should be complete in terms of date and main value
            Return Result

        Catch
            ' This path is reached, for example, when the chart column number is outside
            ' ColumnTypes or UpdateResults has not yet built the lists.
            Call Globals.SystemError("clsUserReportResultSet.CreateDateResultSet", "")
            Return Nothing
        End Try
    End Function

    Public Function SplitLine(LineNumber As Integer) As Boolean
        Try
            ' Row numbers are 1-based, and row n reads Lines(n - 1). With LinesCount 5, rows 1 to
            ' 4 are accepted, so the last entry of Lines is never loaded.
            If LineNumber > 0 And LineNumber < LinesCount Then
                ThisLine = Lines.Item(LineNumber - 1).Split(vbTab).ToList
                Return True
            Else
                Return False
            End If
        Catch
            ' This path is reached, for example, when Lines is still Nothing because UpdateResults
            ' has not run. ThisLine then keeps its previous row.
            Return False
        End Try
    End Function

    Default Public ReadOnly Property LineDateValue(ColumnNumber As Integer) As Date
        Get
            ' There is no catch here, so a column index beyond the current row's fields, or a
            ' ThisLine still Nothing, throws to the caller.
            Return ThisLine.Item(ColumnNumber).DateFromString
        End Get
    End Property

    ''' <summary>
    ''' Like LineDateValue, each typed reader converts one field of the current row. Failures are
    ''' left to the caller's Try block, as in CreateDateResultSet.
    ''' </summary>
    Public ReadOnly Property LineIntegerValue(ColumnNumber As Integer) As Integer
        Get
            Return ThisLine.Item(ColumnNumber).IntFromString
        End Get
    End Property

    Public ReadOnly Property LineLongValue(ColumnNumber As Integer) As Long
        Get
            Return ThisLine.Item(ColumnNumber).LngFromString
        End Get
    End Property

    Public ReadOnly Property LineBooleanValue(ColumnNumber As Integer) As Boolean
        Get
            Return ThisLine.Item(ColumnNumber).BoolFromString
        End Get
    End Property

    Public ReadOnly Property LineStringValue(ColumnNumber As Integer) As String
        Get
            Return ThisLine.Item(ColumnNumber).DecodeTabsAndLf
        End Get
    End Property

    Public ReadOnly Property LineDoubleValue(ColumnNumber As Integer) As Double
        Get
            Return ThisLine.Item(ColumnNumber).DblFromString
        End Get
    End Property

End Class

End Namespace
