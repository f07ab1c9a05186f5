' Describes one chat routing rule: a condition and skill list, a target department or user, and an
' action and data pair for each operator state, plus queue messages and limits. The constructor
' creates Queue as an empty list, so waiting sessions can be added to it at once.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteChatSkillRule

    Public Condition As String = ""
    Public SkillList As String = ""

    Public Dept As String = ""
    ''' <summary>
    ''' Unlike the other string fields, User has no initializer, so it is Nothing until assigned.
    ''' </summary>
    Public User As String

    Public Cancel As Boolean

    Public AlwaysAction As String = ""
    Public AlwaysData As String = ""
    Public OnlineAction As String = ""
    Public OnlineData As String = ""

    Public BusyAction As String = ""
    Public BusyData As String = ""
    Public OfflineAction As String = ""
    Public OfflineData As String = ""
    Public OutsideAction As String = ""
    Public OutsideData As String = ""

    Public QueueWaitingMsg As String = ""
    Public QueueInitialMsg As String = ""
    Public QueueFullMsg As String = ""
    Public QueueExpiryMsg As String = ""
    Public QueueMaxSessions As Integer
    Public QueueMaxExpected As Integer

    Public QueueMaxActual As Integer
    Public QueueNo As Integer
    Public Queue As List(Of clsSiteChatSkillQueueItem)
    Public QueueReady As Boolean
    Public QueueAvgWait As Long
    Public QueueTotalTaken As Long
    Public QueueLastStatus As Integer
    Public QueueLastStatusCheck As Date

    Public Sub New()

        Queue = New List(Of clsSiteChatSkillQueueItem)

    End Sub

End Class
End Namespace
