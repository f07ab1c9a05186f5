' Describes one custom chat invite and when it is sent automatically, by seconds, pages, keywords
' or countries. Enabled is a String.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteDynamicInvite

    Public Enabled As String = ""
    Public Name As String = ""

    Public Filename As String = ""

    'auto-invite
    Public AutoSend As Boolean
    Public AutoSendSecs As Integer
    Public AutoSendPages As String = ""
    Public AutoSendKw As String = ""
    Public AutoSendCountries As String = ""

End Class
End Namespace
