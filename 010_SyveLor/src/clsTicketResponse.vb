Namespace SyveLor
''' <summary>
''' One response on a ticket. clsTicket.AddResponse fills every field except Mime from one
''' tab-separated line, and ResponseID is the key used to merge repeated lines.
''' </summary>
Public Class clsTicketResponse
    Public ResponseID As Integer               '        Always returned
    Public Dated As Date                       '        Only returned if !ForSingleTicket
    Public FromUserName As String = ""         '        Username Requested From
    Public Source As String = ""               '        Source if Email
    Public IsPrivate As Boolean                '        If Response is private
    Public IsSent As Boolean                   '        If an email has been sent to the associated AttachmentName
    Public IsFromUser As Boolean               '        If FromUserName is the response from user (0: is from client) OTHERWISE (1: User)
    Public IsClosed As Boolean                 '        if Ticket has been closed
    Public Rating As Integer                   '        Rating
    Public HasAttachments As Boolean           '        If HasAttachemnts (Split by @@) (See AttachmentNames In Table)
    Public CC As String = ""                   '        CCs
    Public Mime As String = ""                 '        Response As Mime (Email)
End Class
End Namespace
