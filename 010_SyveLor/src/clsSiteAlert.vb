' Holds one visitor alert: the conditions a visitor is checked against (DNS names, words, search
' engines and pages) and the actions to take on a match (sound, message, email, network message,
' running a command and an auto-invite). The constructor creates the four condition lists empty,
' so callers such as clsSiteSettings.SetDefaults can Add to them straight away.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteAlert

    Public AlertNo As Integer
    Public Name As String = ""

    'action
    Public Sound As Boolean

    Public SoundFile As String = ""
    Public Message As String = ""

    Public Email As Boolean
    Public EmailAddress As String = ""

    ''' <summary>
    ''' NetMessage starts True, while every other action flag here starts False.
    ''' </summary>
    Public NetMessage As Boolean = True
    Public NetMessageUser As String = ""

    Public RunThis As Boolean
    Public Run As String = ""

    'conditions
    Public DNS As List(Of String)
    Public Words As List(Of String)
    Public Engines As List(Of String)
    Public Pages As List(Of String)
    Public EnginesAll As Boolean
    Public NotISP As Boolean
    Public Enabled As Boolean = True
    Public Colour As Long
    Public Icon As Integer
    Public Paid As Boolean
    Public Cost As Single
    Public CostField As String = ""

    'abuse
    Public AbuseDetection As Boolean
    Public AbuseWarning As Boolean

    'auto-invite
    Public AutoInvite As Boolean
    Public AutoInviteText As String = ""
    Public AutoInviteNo As Integer

    Public Sub New()
        DNS = New List(Of String)
        Words = New List(Of String)
        Engines = New List(Of String)
        Pages = New List(Of String)
    End Sub

End Class
End Namespace
