' Describes one prospect-detection rule: the pages, page views, minutes and visit number it
' checks, the actions it can take (email, popup, invite, SMS) and its filters. The constructor
' creates Pages as an empty list; PagesList is a separate string field.
Option Strict Off
Option Explicit On


Namespace SyveLor
Public Class clsSiteProspectRule

    Public Name As String = ""
    Public Pages As List(Of String)
    Public PagesCount As Integer
    Public PagesList As String = ""
    Public ViewInOrder As Boolean
    Public ViewInSingleVisit As Boolean
    Public PageViews As Integer
    Public ViewMinutes As Integer
    Public OnVisitNo As Integer

    Public Email As Boolean
    Public Popup As Boolean

    Public PopupText As String = ""
    Public Invite As Boolean
    Public InviteText As String = ""
    Public InviteNo As Integer
    Public SMS As Boolean

    Public NotISP As Boolean
    Public Condition As String = ""
    Public ISCustomer As Boolean
    Public RevenueField As String = ""

    Public Deleted As Boolean
    Public Empty As Boolean
    Public MultipleActivation As Integer

    Public Sub New()

        Pages = New List(Of String)

    End Sub

End Class
End Namespace
