' Stand-in chat server (see clsChatServer.vb): the jobs that reach outside services — user photos,
' bot feedback, video chat and co-browse, the web page behind clsServer.GetHTTP/DownloadFile, and the
' CRM post. It stands in for the chat server's side of each only: photos come from the image files
' the settings name per user (photo=), and are served as @USERPHOTO and on the web port as
' operatorimage.aspx; bot feedback, a bot's success or failure mark and the CRM post are kept with
' the chat (nothing is posted: no CRM can be had); video requests are told to the visitor (no video
' service here); the user's co-browse server is sent in @CLIENTSETTINGS from their record
' (RemoteControlServer, RemoteControlLicence), and a site's co-browse and CRM settings in its
' @SDXML from sitexml= lines.
Imports System.Text.RegularExpressions

Partial Public Class clsChatServer

    ''' <summary>Start-up data for a new login of these jobs: the user's co-browse server and licence.</summary>
    Private Sub OutsideServicesLoginData(Op As clsOperatorConnection)
        ' @CLIENTSETTINGS LF "name=value" lines, values URL-encoded (clsServer.UpdateClientSettings)
        Dim Lines As IEnumerable(Of String) = {"RemoteControlServer", "RemoteControlLicence"}.Where(Function(n) Op.User.Values.ContainsKey(n)).
            Select(Function(n) n.ToLowerInvariant & "=" & Uri.EscapeDataString(Op.User.Values(n)))
        If Lines.Any Then Op.Send("@CLIENTSETTINGS" & vbLf & String.Join(vbLf, Lines))
    End Sub

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function OutsideServicesMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Select Case CMD
            Case "@GETUSERPHOTOS"
                ' user names, tab separated: @USERPHOTO:user name LF the image in Base64 for each with a photo
                For Each Name As String In Args.Split(ChrW(9))
                    Dim Photo As String = PhotoBase64(Name)
                    If Photo Is Nothing Then Continue For
                    Op.Send("@USERPHOTO:" & Name & vbLf & Photo)
                    WriteLog("Photo of " & Name & " sent to " & Op.User.DisplayName)
                Next
            Case "@BOTFEEDBACK"
                ' site, chat, source, status, the bot's message, a better one (tab separated): kept with
                ' the chat and sent on to the operators who took part in it, and back to the sender
                Dim Fields() As String = Args.Split(ChrW(9))
                Dim Chat As clsServerChat = KeptChat(If(Fields.Length > 5, Fields(1), ""))
                If Chat Is Nothing Then
                    WriteLog("Bot feedback for no chat of this run: " & Args)
                    Return True
                End If
                Chat.BotFeedback.Add(Args)
                For Each Other As clsOperatorConnection In Operators.Where(Function(o) o Is Op OrElse Chat.Operators.Contains(o.User))
                    Other.Send("@BOTFEEDBACK:" & Args)
                Next
                WriteLog(Op.User.DisplayName & " gave bot feedback on the chat with " & Chat.VisitorName)
            Case "@BOTMARKCHATSUCCESS", "@BOTMARKCHATFAILURE"
                Dim Chat As clsServerChat = KeptChat(Args)
                If Chat IsNot Nothing Then Chat.BotOutcome = If(CMD = "@BOTMARKCHATSUCCESS", "success", "failure")
                WriteLog(Op.User.DisplayName & " marked chat " & Args & " a " & If(CMD = "@BOTMARKCHATSUCCESS", "success", "failure") & If(Chat Is Nothing, " (no chat of this run)", " (kept)"))
            Case "@VIDEOREQUEST", "@VIDEOEND"
                ' The client reads no answer; the visitor is told (no video service here).
                If Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op Then
                    Visitor.Tell(If(CMD = "@VIDEOREQUEST", Op.User.DisplayName & " invites you to a video chat.", "The video chat has ended."))
                    WriteLog(Op.User.DisplayName & If(CMD = "@VIDEOREQUEST", " asks for", " ends") & " a video chat with " & Visitor.Name)
                End If
            Case "@CRMPOST"
                ' site:chat, or site:chat:disable: kept with the chat; no CRM can be had, so nothing is posted
                Dim Fields() As String = (Args & "::").Split(":"c)
                Dim Chat As clsServerChat = KeptChat(Fields(1))
                If Chat IsNot Nothing Then Chat.CRMPost = If(Fields(2) = "disable", "disable", "post")
                WriteLog(Op.User.DisplayName & ": CRM " & If(Fields(2) = "disable", "posting off", "post") & " for chat " & Fields(1) & If(Chat Is Nothing, " (no chat of this run, not posted)", " (kept, not posted)"))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>The chat of this run with that ChatUID (going on or over), or Nothing.</summary>
    Public Function KeptChat(ChatUID As String) As clsServerChat
        SyncLock Lock
            Return Chats.LastOrDefault(Function(c) c.ChatUID = ChatUID)
        End SyncLock
    End Function

    ' The photo of the user in Base64, from the image file their photo= setting names (beside the
    ' program unless a full path); Nothing when they have none or it can't be read.
    Private Function PhotoBase64(UserName As String) As String
        Dim U As clsServerUser = Settings.Users.FirstOrDefault(Function(x) x.UserName.Equals(UserName, StringComparison.OrdinalIgnoreCase))
        If U Is Nothing OrElse U.PhotoFile.Length = 0 Then Return Nothing
        Try
            Return Convert.ToBase64String(IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, U.PhotoFile)))
        Catch ex As Exception
            WriteLog("The photo of " & UserName & " can't be read: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' A GET of the web port: operatorimage.aspx?username=…&format=base64 (clsUser.GetPhotoViaWebService)
    ' gives the user's photo in Base64. False (not found) for anything else.
    Private Function WebPage(Path As String, ByRef Answer As String) As Boolean
        Dim Found As Match = Regex.Match(Path, "^/operatorimage\.aspx\?(.*&)?username=([^&]*)", RegexOptions.IgnoreCase)
        If Not Found.Success OrElse Not Regex.IsMatch(Path, "[?&]format=base64(&|$)", RegexOptions.IgnoreCase) Then Return False
        Dim Photo As String
        SyncLock Lock
            Photo = PhotoBase64(Uri.UnescapeDataString(Found.Groups(2).Value.Replace("+", " ")))
        End SyncLock
        If Photo Is Nothing Then Return False
        Answer = Photo
        Return True
    End Function

End Class

' What these jobs keep with a chat (the rest of the class is in clsChatServer.AdminJobs.vb).
Partial Class clsServerChat
    Public ReadOnly BotFeedback As New List(Of String)       'The @BOTFEEDBACK records about it, as sent
    Public BotOutcome As String = ""                         'success or failure, as a bot marked it
    Public CRMPost As String = ""                            'post, or disable, as @CRMPOST asked; nothing is posted
End Class
