' Describes one ticket assignment rule: a condition and skill list, a target department or user, a
' delete flag and a due time in minutes.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteTicketAssignRule

    Public Condition As String = ""
    Public SkillList As String = ""

    Public Dept As String = ""
    Public User As String = ""

    Public Delete As Boolean
    Public DueMins As Long

    Public Sub New()

    End Sub

End Class
End Namespace
