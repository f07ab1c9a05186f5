' Stand-in chat server (see clsChatServer.vb): the operator's actions on a visitor of invitations,
' links and files, field requests, surveys and the preview of what the visitor types. The visitor
' sees each on their plain-text connection and answers with /file, /field, /survey and
' /typing <text>. The files sent in chats are kept in memory and served on the web port, where the
' client looks for them: an operator's upload at "/<domain>/<name>", a visitor's file at
' "/<domain>/uploads/<hash>_<name>".
Imports System.Security
Imports System.Text.RegularExpressions

Partial Public Class clsChatServer

    ' The ended chats whose post-chat survey is answered (one answer each).
    Private ReadOnly PostChatSurveyed As New HashSet(Of String)
    ' The files sent in chats, by their path on the web port.
    Private ReadOnly KeptFiles As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Serves a command of these jobs; False when it is not one of them.</summary>
    Private Function VisitorActionsMessage(Op As clsOperatorConnection, CMD As String, Args As String, Visitor As clsVisitorConnection) As Boolean
        Dim Fields() As String = (Args & vbTab & vbTab & vbTab).Split(CChar(vbTab))
        Dim Mine As Boolean = Visitor IsNot Nothing AndAlso Visitor.ChatOperator Is Op
        Select Case CMD
            Case "@INVITE", "@DYNAMIC"
                ' IP TAB user name TAB domain, then TAB the invitation's number for @DYNAMIC
                Dim Invited As clsVisitorConnection = Visitors.FirstOrDefault(Function(v) v.IP = Fields(0) AndAlso v.UserName = Fields(1) AndAlso v.Site.Domain.Equals(Fields(2), StringComparison.OrdinalIgnoreCase))
                If Invited Is Nothing OrElse Invited.ChatUID.Length > 0 Then
                    WriteLog("No invitation: no such visitor, or one in a chat")
                    Return True
                End If
                Invited.Invited = True
                SendVisitorEvent(Invited)
                Invited.Tell(Op.User.DisplayName & " invites you to chat" & If(CMD = "@DYNAMIC", " (invitation " & Fields(3) & ")", "") & ". Type /chat to accept.")
                WriteLog(Op.User.DisplayName & " invited " & Invited.Name)
            Case "@LINKTO", "@DOWNLOAD", "@DOWNLOAD2"
                ' connection, a tab (servers from 1.8) or a colon, the link; connection:file name;
                ' connection TAB file name TAB address
                If Not Mine Then Return True
                Dim Rest() As String = Args.Substring(Visitor.Connection.ToString.Length + 1).Split(CChar(vbTab))
                ' A file without an address is one the operator uploaded: the visitor is told where it is.
                If CMD = "@DOWNLOAD" AndAlso WebPort > 0 Then Rest = {Rest(0), FileAddress(Visitor.Site, Rest(0))}
                Visitor.Tell(Op.User.DisplayName & If(CMD = "@LINKTO", " sent a link: ", " sent you the file ") & String.Join(" at ", Rest))
                ChatLine(Visitor, Op, Rest(0))
                ChatLineSaid(Visitor, Op, Rest(0))
            Case "@LINKTOCLIENT2"
                ' operator connection TAB file name TAB address: the other operator gets @LINKFROMCLIENT
                Dim Other As clsOperatorConnection = Operators.FirstOrDefault(Function(o) o.Connection = LeadingNumber(Args))
                If Other Is Nothing Then
                    Op.Send("@MESSAGEBOX:That operator is no longer connected.")
                Else
                    Other.Send("@LINKFROMCLIENT:" & Op.Connection.ToString & vbLf & Fields(1) & vbTab & Fields(2))
                End If
            Case "@FILEREQUEST"
                If Mine Then Visitor.Tell(Op.User.DisplayName & " asks you for a file. Type /file <file name> <its text> to send one.")
            Case "@FIELDREQUEST", "@FIELDREQUESTCUSTOM"
                ' connection TAB field name (or the field's XML, clsChatSurveyField.XML) TAB prompt
                If Not Mine Then Return True
                Dim Name As String = Fields(1), Choices As String = ""
                If CMD = "@FIELDREQUESTCUSTOM" Then
                    Dim Tag = Function(T As String) Net.WebUtility.HtmlDecode(Regex.Match(Fields(1), "<" & T & ">(.*?)</" & T & ">", RegexOptions.Singleline).Groups(1).Value)
                    Name = Tag("Name")
                    Choices = Tag("List")
                    If Fields(2).Length = 0 Then Fields(2) = Tag("Prompt")
                End If
                If Name.Trim.Length = 0 Then
                    Op.Send("@MESSAGEBOX:A field request needs the field's name.")
                    Return True
                End If
                Visitor.AskedField = Name
                Visitor.Tell(Op.User.DisplayName & " asks: " & If(Fields(2).Length > 0, Fields(2), Name) & If(Choices.Length > 0, " (" & Choices.Replace("|", ", ") & ")", "") & " Type /field <your answer>.")
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>The visitor's commands of these jobs: /file, /field, /survey, and the text of /typing.</summary>
    Public Sub VisitorActionsCommand(Visitor As clsVisitorConnection, Command As String, Argument As String)
        SyncLock Lock
            Dim Op As clsOperatorConnection = Visitor.ChatOperator
            Select Case Command
                Case "/typing"
                    ' The text typed so far: @PREVIEW:connection LF text (ChattingVisitors.UpdatePreview)
                    If Op IsNot Nothing AndAlso Argument.Length > 0 Then Op.Send("@PREVIEW:" & Visitor.Connection.ToString & vbLf & Argument)
                Case "/file"
                    ' @FILEUPLOAD:connection LF the file's path, or with a web port its name TAB its
                    ' address (ChattingVisitors.UpdateFileUpload and Globals.DocumentGetInfoAfterVisitorUpload
                    ' read the name after the hash and "_" from a path)
                    Dim Name As String = Clean(Argument.Split(" "c)(0))
                    If Op Is Nothing OrElse Name.Length = 0 Then
                        Visitor.Tell("(Type /file <file name> <its text> in a chat with an operator.)")
                        Exit Sub
                    End If
                    Dim Contents() As Byte = Text.Encoding.UTF8.GetBytes(Argument.Substring(Name.Length).Trim)
                    Dim Path As String = "uploads/" & HashedName(Contents, Name)
                    KeepFile(Visitor.Site, Path, Contents)
                    Dim Address As String = If(WebPort > 0, FileAddress(Visitor.Site, Path), "")
                    Op.Send("@FILEUPLOAD:" & Visitor.Connection.ToString & vbLf & If(WebPort > 0, Name & vbTab & Address, "/" & Visitor.Site.Domain & "/" & Path))
                    ChatLine(Visitor, Nothing, Name)
                    Visitor.Tell("You sent the file " & Name & "." & If(WebPort > 0, " It is at " & Address, ""))
                    WriteLog(Visitor.Name & " sent the file " & Name)
                Case "/field"
                    ' The answer is a line of the chat that names the field it answers (ChattingVisitors.UpdateMessage).
                    If Op Is Nothing OrElse Visitor.AskedField.Length = 0 Then
                        Visitor.Tell("(No operator has asked you for anything.)")
                        Exit Sub
                    End If
                    Op.Send("@MESSAGE:" & Visitor.Connection.ToString & vbLf & "<OnDemandField>" & SecurityElement.Escape(Visitor.AskedField) & "</OnDemandField>" & Argument)
                    ChatLine(Visitor, Nothing, Argument)
                    WriteLog(Visitor.Name & " answered " & Visitor.AskedField & ": " & Argument)
                    Visitor.AskedField = ""
                Case "/survey"
                    ' name=value; name=value: after a chat, the answers to its post-chat survey, once;
                    ' otherwise they go with the next chat request as its pre-chat survey.
                    Dim Ended As clsServerChat = Chats.LastOrDefault(Function(c) c.IP = Visitor.IP AndAlso c.UserName = Visitor.UserName AndAlso c.Site Is Visitor.Site AndAlso c.Ended <> Date.MinValue)
                    Dim Answers As String = ""
                    For Each Answer As String In Argument.Split(";"c).Where(Function(a) a.Contains("="))
                        Answers &= "<field><name>" & SecurityElement.Escape(Answer.Substring(0, Answer.IndexOf("="c)).Trim) & "</name><value>" & SecurityElement.Escape(Answer.Substring(Answer.IndexOf("="c) + 1).Trim) & "</value></field>"
                    Next
                    If Answers.Length = 0 OrElse Visitor.ChatUID.Length > 0 Then
                        Visitor.Tell("(Type /survey name=value; name=value before or after a chat.)")
                    ElseIf Ended IsNot Nothing AndAlso PostChatSurveyed.Add(Ended.ChatUID) Then
                        ' Every operator who took part in the chat gets it.
                        For Each Taker As clsOperatorConnection In Operators.Where(Function(o) Ended.Operators.Contains(o.User))
                            Taker.Send("@POSTCHATSURVEY:" & SurveyHeader(Visitor, Ended.ChatUID) & vbLf & Answers)
                        Next
                        Visitor.Tell("Thank you for your answers.")
                        WriteLog(Visitor.Name & " answered the post-chat survey")
                    Else
                        Visitor.SurveyAnswers = Answers
                        Visitor.Tell("Your answers go with your next /chat.")
                    End If
            End Select
        End SyncLock
    End Sub

    ''' <summary>A new chat request carries the visitor's pre-chat survey answers to the chat operators.</summary>
    Private Sub SendPreChatSurvey(Visitor As clsVisitorConnection)
        If Visitor.SurveyAnswers.Length = 0 Then Exit Sub
        SendToChatOperators("@PRECHATSURVEY:" & SurveyHeader(Visitor, Visitor.ChatUID) & vbLf & Visitor.SurveyAnswers, False)
        Visitor.SurveyAnswers = ""
        WriteLog(Visitor.Name & "'s chat request carries pre-chat survey answers")
    End Sub

    ' @CHATACCEPTED:ChatUID:skills:the address of the chat's page (ChattingVisitors.ChatAccepted):
    ' the client looks for the chat's files in the site's folder beside the page
    ' (clsChattingVisitor.ChatDownloadURL), so with a web port that page is named on it.
    Private Function ChatAcceptedMessage(Visitor As clsVisitorConnection) As String
        Return "@CHATACCEPTED:" & Visitor.ChatUID & "::" & If(WebPort > 0, WebAddress() & "chat.aspx", "")
    End Function

    ' The address on the web port of a file of the site's chats.
    Private Function FileAddress(Site As clsServerSite, Path As String) As String
        Return WebAddress() & Site.Domain & "/" & Path
    End Function

    ''' <summary>Keeps a file of the site's chats (none for no site) where FileAddress finds it.</summary>
    Private Sub KeepFile(Site As clsServerSite, Path As String, Contents() As Byte)
        If Site IsNot Nothing Then KeptFiles("/" & Site.Domain & "/" & Path) = Contents
    End Sub

    ' A file's name as the server keeps it: the SHA-1 of its contents (hex), "_" and its name.
    Private Shared Function HashedName(Contents() As Byte, Name As String) As String
        Using Sha As Cryptography.SHA1 = Cryptography.SHA1.Create
            Return BitConverter.ToString(Sha.ComputeHash(Contents)).Replace("-", "").ToLowerInvariant & "_" & Name
        End Using
    End Function

    ' A GET of the web port for a file sent in a chat: its contents (False: no such file).
    Private Function KeptFile(Path As String, ByRef Contents() As Byte) As Boolean
        SyncLock Lock
            Return KeptFiles.TryGetValue(Uri.UnescapeDataString(Path.Split("?"c)(0)), Contents)
        End SyncLock
    End Function

    ' connection:IP:site:user name:chat (ChattingVisitors.UpdateSurvey reads the chat from the fifth)
    Private Shared Function SurveyHeader(Visitor As clsVisitorConnection, ChatUID As String) As String
        Return Visitor.Connection.ToString & ":" & Visitor.IP & ":" & Visitor.Site.SiteKey & ":" & Visitor.UserName & ":" & ChatUID
    End Function

End Class
