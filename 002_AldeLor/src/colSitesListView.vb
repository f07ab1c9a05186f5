' Keeps an observable list of display rows in step with a site collection, so bound views see
' added, removed and changed rows. Update refreshes or creates one row per site through
' UpdateSite, which finds rows by SiteKey. It then flags rows whose key is gone and strips them in
' RemoveDeleted. Rows also carry a Checked flag, which CheckedSitesCommaSeparated reads and writes
' as a comma-joined key list. Errors are reported through SystemError or swallowed, so the list
' stays as it was at the point of failure.
Imports System.Collections.ObjectModel
Imports SyveLor

Public Class colSitesListView : Inherits ObservableCollection(Of clsSiteListView)

    Public Sub Update(ByVal pListOfSites As dctSites, Optional SearchText As String = "")
        Try
            Dim P As clsSiteListView
            For Each lSite As clsSite In pListOfSites
                P = UpdateSite(lSite, SearchText)
            Next
            ' Rows whose key is no longer in pListOfSites are only flagged here, because removing
            ' items while enumerating Me would break the loop.
            For Each P In Me
                If pListOfSites.Item(P.SiteKey) Is Nothing Then
                    P.Removed = True
                End If
            Next
            RemoveDeleted()
        Catch ex As Exception
            SystemError("colSitesListView.Update", "")
        End Try
    End Sub

    Public Function UpdateSite(ByVal P As clsSite, SearchText As String) As clsSiteListView
        Try
            Dim B As clsSiteListView
            Dim AddSiteToDisplay As Boolean

            B = FindSite(P.SiteKey)

            If B Is Nothing Then
                B = New clsSiteListView()
                B.SiteKey = P.SiteKey
                B.IsVisible = True
                AddSiteToDisplay = True
            End If
            ' For example, SiteName "Shop" with 3 current visitors gives "Shop [3]", and with 0
            ' visitors it gives just "Shop".
            B.Name = P.SiteName & IIf(P.CurrentVisitors > 0, " [" & P.CurrentVisitors.ToString & "]", "").ToString
            B.Domain = P.Domain
            B.Paused = P.Paused
            If P.Paused Then
                B.PausedText = " (Paused)"
            Else
                B.PausedText = ""
            End If
            B.CurrentVisitors = P.CurrentVisitors
            B.TotalVisitors = P.TotalsToday.NoVisitorsToday
            ' An empty search shows every site; otherwise clsSite.Contains decides whether the row
            ' is visible.
            If SearchText.Length > 0 Then
                B.IsVisible = P.Contains(SearchText)
            Else
                B.IsVisible = True
            End If
            B.Refresh()
            ' A new row is added only after all its fields are set, so the collection-changed
            ' notification carries a filled row.
            If AddSiteToDisplay Then
                Me.Add(B)
            End If
            Return B

        Catch ex As Exception
            SystemError("colSitesListView.UpdateSite", "")
            Return Nothing
        End Try
    End Function
    Private Sub RemoveDeleted()
        Try
            Dim i As Integer
            Dim Removed As Boolean
            Dim P As clsSiteListView
            ' Each pass removes at most one flagged row and then rescans from the start, because
            ' Remove shifts later indices; the loop ends after a pass that removes nothing.
            Do
                Removed = False
                For i = 0 To Me.Count - 1
                    P = Item(i)
                    If P.Removed Then
                        Removed = True
                        Remove(P)
                        Exit For
                    End If
                Next
            Loop Until Not Removed
        Catch ex As Exception
            SystemError("colSitesListView.RemoveDeleted", "")
        End Try
    End Sub

    Private Function FindSite(ByVal SiteKey As String) As clsSiteListView
        Try
            For Each P In Me
                If P.SiteKey = SiteKey Then Return P
            Next
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
    Public Property CheckedSitesCommaSeparated As String
        Get
            Try
                Dim V As String = ""

                For Each P In Me
                    If P.Checked Then
                        V = V & P.SiteKey & ","
                    End If
                Next
                ' Drops the trailing comma, so "a,b," becomes "a,b".
                If V.Length > 0 Then V = Mid(V, 1, V.Length - 1)
                Return V
            Catch
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' An empty string checks every row rather than none.
                If value.Length = 0 Then
                    For Each P In Me
                        P.Checked = True
                    Next
                    Exit Property
                End If

                Dim SitesList As List(Of String) = value.Split(",").ToList

                For Each P In Me
                    P.Checked = False
                Next

                ' Empty entries from doubled or trailing commas are skipped, and keys with no
                ' matching row are ignored; only the first row with a matching key is checked.
                For Each SiteKey In SitesList
                    If SiteKey.Length > 0 Then
                        For Each P In Me
                            If P.SiteKey = SiteKey Then
                                P.Checked = True
                                Exit For
                            End If
                        Next
                    End If
                Next
            Catch
                Exit Try
            End Try
        End Set
    End Property
End Class
