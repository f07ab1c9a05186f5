' Records one chat session waiting in a skill rule's queue, with its queue timestamps and the rule
' number.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteChatSkillQueueItem

    Public ChatSession As Integer

    Public LastQueuePoll As Date
    Public LastQueueMessage As Date
    Public StartedQueue As Date
    Public ChatSkillRuleNo As Integer
    Public ChatUID As String = ""

End Class
End Namespace
