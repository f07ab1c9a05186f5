Imports System.ComponentModel

''' <summary>
''' One row of the site list pane. colSitesListView fills its fields from a clsSite and then calls
''' Refresh, which tells the bound view that every field may have changed.
''' </summary>
Public Class clsSiteListView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property SiteKey As String = ""
    Public Property IsVisible As Boolean
    Public Property Name As String = ""
    Public Property Domain As String = ""
    Public Property Paused As Boolean
    Public Property PausedText As String = ""
    Public Property CurrentVisitors As Integer
    Public Property TotalVisitors As Integer
    Public Property Removed As Boolean

    Private blnChecked As Boolean
    ''' <summary>
    ''' Checks are set without a Refresh, so the row tells its view of this one itself.
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return blnChecked
        End Get
        Set(value As Boolean)
            blnChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Checked"))
        End Set
    End Property

    Public Sub Refresh()
        ' An empty property name tells the bindings that every property changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub
End Class
