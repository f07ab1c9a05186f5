' Keeps the list of user reports and routes server replies to them. UpdateFromServer rebuilds the
' whole list from Esc-separated rows of tab-separated fields. UpdateResults reads a reply header,
' finds the report by ID through the default property, and finds or creates that report's result
' set for the site key. It then copies the header values into the set and lets
' clsUserReportResultSet.UpdateResults parse the data.
Namespace SyveLor
Public Class colUserReports
    Public List As List(Of clsUserReport)

    Public Sub New()
        List = New List(Of clsUserReport)
    End Sub

    Public Function Add(ByRef ThisItem As clsUserReport) As clsUserReport
        Try
            ' An item already held, as judged by List.Contains, is refused and Nothing is
            ' returned, so callers can tell whether it was added.
            If Not List.Contains(ThisItem) Then
                List.Add(ThisItem)
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch
            Call Globals.SystemError("colUserReports.Add", "")
            Return Nothing
        End Try
    End Function

    Public Sub UpdateFromServer(Data As String)
        Try
            Dim RowList = Data.Split(vbEsc).ToList
            Dim RowItem As clsUserReport
            Dim Items As String()

            ' The list is cleared before parsing. If a row throws, the list keeps only the rows
            ' parsed before it.
            List.Clear()

            For Each Row In RowList
                ' Empty rows, such as the one left by a trailing separator, are skipped.
                If Row.Length > 0 Then
                    ' Each row needs at least eight fields, in order: ID, name, group, chart type,
                    ' chart field, chart label, flags and site keys. A shorter row throws, and the
                    ' error is reported through the catch.
                    Items = Row.Split(vbTab)
                    RowItem = New clsUserReport
                    RowItem.ID = Items(0).IntFromString
                    RowItem.Name = Items(1)
                    RowItem.GroupName = Items(2)
                    RowItem.ChartType = Items(3).IntFromString
                    RowItem.ChartField = Items(4)
                    RowItem.ChartLabel = Items(5)
                    RowItem.Flags = Items(6)
                    RowItem.SiteKeys = Items(7)
                    List.Add(RowItem)
                End If
            Next
        Catch
            Call Globals.SystemError("colUserReports.UpdateFromServer", "")
        End Try
    End Sub

    Public Function UpdateResults(Header As String, Data As String) As clsUserReportResultSet
        Try
            Dim Xml As New clsXML
            Dim ID As Integer
            Dim SiteKey As String = ""
            Dim FromDate As Date
            Dim ToDate As Date
            Dim AlertNo As Integer
            Dim Contains As String = ""
            Dim Report As clsUserReport
            Dim ResultSet As clsUserReportResultSet
            Dim ErrorString As String = ""

            Xml.XML = Header
            Xml.Extract(ID, "ID")
            Xml.Extract(SiteKey, "SiteKey", False, False)
            Xml.Extract(FromDate, "FromDate")
            Xml.Extract(ToDate, "ToDate")
            Xml.Extract(AlertNo, "AlertNo")
            Xml.Extract(Contains, "Contains", False, False)
            Xml.Extract(ErrorString, "Error", False, False)

            'locate the relevant report
            Report = Me(ID)
            ' An unknown report ID returns Nothing, and no result set is created.
            If Report Is Nothing Then Return Nothing

            'is there a corresponding resultset already (unless refreshed, there shouldn't be)
            ResultSet = Report(SiteKey)
            ' When the report has no set for this site key, a new one is made and appended to
            ' Report.ResultsList, so later replies for the same key reuse it.
            If ResultSet Is Nothing Then
                'make a resultset for the report and add > report is unable to know this
                ResultSet = New clsUserReportResultSet(Report)
                ResultSet.SiteKey = SiteKey
                Report.ResultsList.Add(ResultSet)
            End If

            'update the header details
            ResultSet.FromDate = FromDate
            ResultSet.ToDate = ToDate
            ResultSet.AlertNo = AlertNo
            ResultSet.Contains = Contains
            ResultSet.LastError = ErrorString
            ' RequestingData is cleared before parsing, so it is cleared even when the data fails
            ' to parse.
            Report.RequestingData = False

            'update the data values
            If ResultSet.UpdateResults(Data) Then
                Return ResultSet
            Else
                Return Nothing
            End If

        Catch
            Call Globals.SystemError("colUserReports.UpdateResults", "")
            Return Nothing
        End Try
    End Function

    Default Public ReadOnly Property ReportForID(ID As Integer) As clsUserReport
        Get
            Try
                For Each Item In List
                    ' This is a linear search that returns the first report with the ID, or
                    ' Nothing when none matches.
                    If Item.ID = ID Then Return Item
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public ReadOnly Property DefaultReport As clsUserReport
        Get
            Try
                ' The default report is the first in list order, which after UpdateFromServer is
                ' the first row the server sent.
                If List.Count > 0 Then
                    Return List.Item(0)
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub Clear()
        List.Clear()
    End Sub

End Class
End Namespace
