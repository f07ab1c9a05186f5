' Plain record for one numbered invite with its file, name, type and enabled flag.
Namespace SyveLor
Public Class clsDynamicInvite
    Public Number As Integer
    Public FileName As String = ""
    Public InviteName As String = ""
    Public InviteType As Integer
    Public IsEnabled As Boolean
End Class
End Namespace
