' Adds super-admin commands, web lookups and event raising to the client-side server connection.
' Each super-admin method checks CanSendSuperAdminCommands, builds a text command that starts with
' @ and returns whether SendMessage succeeded; on any exception it logs and returns False. GetHTTP
' and DownloadFile share one lazily created IPWorks Http component and the IPHttpResponse buffer
' that its OnTransfer handler fills, so their calls must not overlap. The video and remote session
' lookups parse the text that GetHTTP returns. Each Post method either queues an event onto
' SyncContext or raises it at once, depending on blnSyncEvents, and the Fire methods raise events
' while swallowing handler exceptions.
Option Compare Text
Option Strict On
Imports System.Threading
Imports ServerShared.WebServices
Imports ServerShared.ServerEngine
Imports nsoftware.IPWorks

Namespace SyveLor
Partial Public Class clsServer


#Region "Super admin"

    ''' <summary>
    ''' Sends one of two fixed toggle commands; when the connection lacks super-admin standing,
    ''' nothing is sent and False comes back.
    ''' </summary>
    Public Function SuperAdminEnableDebugLogging(Enable As Boolean) As Boolean
        Try
            If Me.CanSendSuperAdminCommands Then
                If Enable Then
                    Return Me.SendMessage("@DEBUGON")
                Else
                    Return Me.SendMessage("@DEBUGOFF")
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminRequestClearLog", "")
            Return False
        End Try
    End Function


    Public Function SuperAdminSetPublicDNS(DNS As String) As Boolean
        Try
            ' An empty DNS string is refused without sending; a Nothing argument throws on Length
            ' and ends in the Catch, which also returns False.
            If (Me.CanSendSuperAdminCommands) AndAlso DNS.Length > 0 Then
                Return Me.SendMessage("@SETPUBLICDNS:" & DNS)
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminSetPublicDNS", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestPublicIPOfServer() As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' The stored public IP is cleared before the request goes out, so an empty value
                ' means no answer has been handled yet, rather than showing the previous address.
                ServerStatus.PublicIP = ""
                Return Me.SendMessage("@GETPUBLICIP")
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminSetPublicDNS", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminRequestReloadSettings() As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                Return Me.SendMessage("@LOADSETTINGS")
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminRequestReloadSettings", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminSendCustomCommand(Command As String) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' The command text is passed through as given, with no prefix or cleanup, so the
                ' caller must supply the full wire format.
                Return Me.SendMessage(Command)
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminSendCustomCommand", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminSendCustomCommandAndWait(Command As String, Optional WaitForCmds As String = "") As String
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' Unlike the other commands, this goes straight to IPPort.SendAndWait and returns
                ' its reply text, which may depend on WaitForCmds. An empty string comes back both
                ' when sending is not allowed and on an exception, so callers cannot tell those
                ' cases from an empty reply.
                Return Me.IPPort.SendAndWait(Command, WaitForCmds)
            Else
                Return ""
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminSendCustomCommand", "")
            Return ""
        End Try
    End Function

    Public Function SuperAdminSentimentScoreChat(SiteKey As Integer, ChatUID As String, Score As Integer) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' Fields are joined with colons in the order site key, chat UID, score; for
                ' example, site 5, chat "abc" and score 3 give "@CHATSENTIMENTSCORED:5:abc:3".
                Return Me.SendMessage("@CHATSENTIMENTSCORED:" & SiteKey.ToString() & ":" & ChatUID & ":" & Score.ToString())
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("SuperAdminSentimentScoreChat", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminSiteDatabaseMaintenancePerformed(SiteKey As Integer) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                Return Me.SendMessage("@DBMAINTCOMPLETED:" & SiteKey.ToString())
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("SuperAdminSentimentScoreChat", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminChangeSiteDatabase(SiteKey As Integer, DatabaseOwn As Boolean, DatabaseName As String, ConnectionString As String) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' The four settings are sent as one XML fragment after the colon, rather than as
                ' colon-separated fields, so values containing colons do not break the command.
                Dim objXML As New clsXML

                objXML.EmitSmall = True
                objXML.Append(SiteKey, "SiteKey")
                objXML.Append(DatabaseOwn, "DatabaseOwn")
                objXML.Append(DatabaseName, "DatabaseName")
                objXML.Append(ConnectionString, "ConnectionString")

                Return Me.SendMessage("@SITEDATABASECHANGED:" & objXML.GetXML())
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("SuperAdminChangeSiteDatabase", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminChangeSiteArchiving(SiteKey As Integer, Azure As Boolean, AzureEndPoint As String, AzureKey As String, External As Boolean, ExternalURL As String, ExternalPath As String) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' Builds the same XML form as SuperAdminChangeSiteDatabase, holding both the Azure
                ' and the external archive settings together with their on/off flags.
                Dim objXML As New clsXML
                objXML.EmitSmall = True
                objXML.Append(SiteKey, "SiteKey")
                objXML.Append(Azure, "Azure")
                objXML.Append(AzureEndPoint, "AzureEndPoint")
                objXML.Append(AzureKey, "AzureKey")
                objXML.Append(External, "External")
                objXML.Append(ExternalURL, "ExternalURL")
                objXML.Append(ExternalPath, "ExternalPath")
                Return Me.SendMessage("@SITEARCHIVINGCHANGED:" & objXML.GetXML())
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("SuperAdminChangeSiteArchiving", "")
            Return False
        End Try
    End Function

    Public Function SuperAdminAddToLog(Message As String) As Boolean
        Try
            If (Me.CanSendSuperAdminCommands) Then
                ' Empty messages are rejected before any work; a Nothing message throws here and
                ' returns False through the Catch.
                If Message.Length = 0 Then Return False
                ' The message is cut to 1000 characters before line breaks are removed, so the
                ' sent text can be shorter than 1000. For example, 1005 characters with two CR/LF
                ' pairs in the first 1000 become 996 characters.
                If Message.Length > 1000 Then
                    Message = Mid(Message, 1, 1000)
                End If
                ' CR and LF are dropped and tabs become spaces, so the whole message stays on one
                ' line after the command prefix.
                Message = Message.Replace(vbLf, "")
                Message = Message.Replace(vbCr, "")
                Message = Message.Replace(vbTab, " ")
                Return Me.SendMessage("@ADDTOLOG:" & Message)
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.SuperAdminAddToLog", "")
            Return False
        End Try
    End Function

    Public ReadOnly Property CanSendSuperAdminCommands As Boolean
        Get
            ' Or does not short-circuit, so all four conditions are evaluated. Super-admin rights
            ' or any of the three service-style connection flags is enough to allow commands.
            If Me.MyConnectedUser.Rights.SuperAdmin Or Me.blnIsServiceConnection Or Me.blnIsLocalServiceConnection Or Me.blnIsServiceManagerConnection Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ServerBuild As String
        Get
            ' Returns an empty string until the IPPort connection object exists.
            If Me.IPPort Is Nothing Then
                Return ""
            Else
                Return Me.IPPort.ConnectedServerBuildNumber
            End If
        End Get
    End Property

    ''' <summary>
    ''' Asks the remote ordering service whether the site may start a video session. On an [OK]
    ''' reply it stores the session server and serial on the site and returns True; any other reply
    ''' text is stored as the site's error. A failed or empty HTTP reply changes nothing and returns
    ''' False.
    ''' </summary>
    Public Function GetVideoChatServer(ThisSite As clsSite) As Boolean
        Try
            If ThisSite.VideoChatActive Then
                Dim strSoapURL As String = "https://orders.vendor.example/Orders/VideoChat.asmx/VideoChatCanStartSession?username=" & ThisSite.VideoChatUserName.URLEncode & "&password=" & ThisSite.VideoChatPassword.URLEncode
                Dim strReply As String = Me.GetHTTP(strSoapURL)
                ' GetHTTP returns an empty string on any failure, and a page containing the server
                ' error heading is treated the same way.
                If strReply.Length > 0 AndAlso Not strReply.Contains("<H1>Server Error in") Then
                    Dim strVideoChat As String = ""
                    ' Takes the text between the first <string element's closing > and the next <.
                    ' IndexOf is zero-based and Mid is one-based, so Mid(strReply, intPos + 2)
                    ' begins just after the >. A tag found at position 0 is treated as not found.
                    Dim intPos As Integer = strReply.IndexOf("<string")
                    If intPos > 0 Then intPos = strReply.IndexOf(">", intPos)
                    If intPos > 0 Then strVideoChat = Mid(strReply, intPos + 2)
                    intPos = strVideoChat.IndexOf("<")
                    ' IndexOf gives the count of characters before the first <, so Mid(…, 1,
                    ' intPos) keeps exactly the element's text.
                    If intPos > 0 Then strVideoChat = Mid(strVideoChat, 1, intPos).Trim
                    If strVideoChat.Length > 0 Then
                        ' Option Compare Text makes this = comparison case-insensitive, so "[ok]"
                        ' also matches.
                        If Mid(strVideoChat, 1, 4) = "[OK]" Then
                            ' Removing the four-character prefix leaves server|serial. For
                            ' example, "[OK]srv1|77" becomes "srv1|77"; the bar is at index 4, so
                            ' the server is Mid(1,4) = "srv1" and the serial is Mid(6) = "77".
                            strVideoChat = Mid(strVideoChat, 5)
                            intPos = strVideoChat.IndexOf("|")
                            If intPos > 0 Then
                                ThisSite.VideoChatSessionServer = Mid(strVideoChat, 1, intPos)
                                ThisSite.VideoChatSessionSerial = Mid(strVideoChat, intPos + 2)
                                If ThisSite.VideoChatSessionSerial.Length = 0 Then
                                    ' A reply with nothing after the bar still succeeds, with a
                                    ' fixed serial put in its place.
                                    ThisSite.VideoChatSessionSerial = "YOUR_SESSION_SERIAL"
                                End If
                                Return True
                            End If
                        Else
                            ThisSite.VideoChatSessionError = strVideoChat
                            ThisSite.VideoChatSessionServer = ""
                        End If
                    End If
                End If
                ' Reached when the reply had no usable text, or when an [OK] reply had no bar or
                ' had the bar first; in those cases the site's server, serial and error are left
                ' unchanged.
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.GetVideoChatServer", "")
            Return False
        End Try
    End Function

    Public Function GetRemoteSessionServer(ThisSite As clsSite) As Boolean
        Try
            If ThisSite.RemoteControlActive Then
                ' When the connected user's remote control server is anything other than the named
                ' host, that server and licence are used directly and no HTTP request is made.
                ' Contains is case-sensitive; Option Compare Text does not affect it.
                If Not Me.MyConnectedUser.RemoteControlServer.Contains("cobrowse1.vendor.example") Then
                    ThisSite.RemoteControlSessionServer = Me.MyConnectedUser.RemoteControlServer
                    ThisSite.RemoteControlSessionSerial = Me.MyConnectedUser.RemoteControlLicence
                    Return True
                End If

                ' The parsing follows GetVideoChatServer step for step, with one extra step that
                ' trims the server at its first semicolon.
                Dim strSoapURL As String = "https://orders.vendor.example/Orders/OrderServices.asmx/RemoteCanStartSession?username=" & ThisSite.RemoteControlUsername.URLEncode & "&password=" & ThisSite.RemoteControlPassword.URLEncode
                Dim strReply As String = Me.GetHTTP(strSoapURL)
                If strReply.Length > 0 AndAlso Not strReply.Contains("<H1>Server Error in") Then
                    Dim strServer As String = ""
                    Dim intPos As Integer = strReply.IndexOf("<string")
                    If intPos > 0 Then intPos = strReply.IndexOf(">", intPos)
                    If intPos > 0 Then strServer = Mid(strReply, intPos + 2)
                    intPos = strServer.IndexOf("<")
                    If intPos > 0 Then strServer = Mid(strServer, 1, intPos).Trim
                    If strServer.Length > 0 Then
                        If Mid(strServer, 1, 4) = "[OK]" Then
                            strServer = Mid(strServer, 5)
                            intPos = strServer.IndexOf("|")
                            If intPos > 0 Then
                                ThisSite.RemoteControlSessionServer = Mid(strServer, 1, intPos)
                                ThisSite.RemoteControlSessionSerial = Mid(strServer, intPos + 2)
                                ' Only the part before the first semicolon is kept as the server;
                                ' for example, "srvA;srvB" becomes "srvA".
                                intPos = ThisSite.RemoteControlSessionServer.IndexOf(";")
                                If intPos > 0 Then
                                    ThisSite.RemoteControlSessionServer = Mid(ThisSite.RemoteControlSessionServer, 1, intPos)
                                End If
                                If ThisSite.RemoteControlSessionSerial.Length = 0 Then
                                    ThisSite.RemoteControlSessionSerial = "YOUR_SESSION_SERIAL"
                                End If
                                Return True
                            End If
                        Else
                            ThisSite.RemoteControlSessionError = strServer
                            ThisSite.RemoteControlSessionServer = ""
                        End If
                    End If
                End If
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.GetRemoteSessionServer", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Downloads a URL as text and returns it, or an empty string on any exception. The body is
    ''' collected by IPHttp_OnTransfer into IPHttpResponse rather than read from the component.
    ''' </summary>
    Public Function GetHTTP(URL As String) As String
        Try

            ' The single Http instance is created on first use and reused by both GetHTTP and
            ' DownloadFile.
            If Me.IPHttp Is Nothing Then
                Me.IPHttp = New Http()
                Me.IPHttp.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            End If

            ' Reset clears the settings left by the previous request before this call's own
            ' settings are applied.
            Me.IPHttp.Reset()
            Me.IPHttp.FollowRedirects = HttpFollowRedirects.frAlways
            Me.IPHttp.Firewall.AutoDetect = True
            Me.IPHttp.Proxy.AutoDetect = True
            Me.IPHttp.TransferredDataLimit = 0
            Me.IPHttp.Timeout = 30
            ' Clearing the download stream stops a MemoryStream set by an earlier DownloadFile
            ' from receiving this request's data.
            Me.IPHttp.SetDownloadStream(Nothing)

            ' The shared buffer is cleared before Get, so it holds only this request's response
            ' when it is returned.
            Me.IPHttpResponse = ""

            Me.IPHttp.Get(URL)

            Return IPHttpResponse
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Downloads a URL into the caller's MemoryStream and rewinds the stream for reading. It
    ''' returns True once Get completes without throwing, and False on any exception, in which case
    ''' the stream may hold partial data.
    ''' </summary>
    Public Function DownloadFile(URL As String, MS As IO.MemoryStream) As Boolean
        Try

            If Me.IPHttp Is Nothing Then
                Me.IPHttp = New Http()
                Me.IPHttp.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            End If

            Me.IPHttp.Reset()
            Me.IPHttp.FollowRedirects = HttpFollowRedirects.frAlways
            Me.IPHttp.Firewall.AutoDetect = True
            Me.IPHttp.Proxy.AutoDetect = True
            Me.IPHttp.TransferredDataLimit = 0
            Me.IPHttp.Timeout = 60
            ' Keeps the component from closing MS after the transfer, which is what allows the
            ' Position reset below and lets the caller read the stream.
            Me.IPHttp.Config("CloseStreamAfterTransfer=False")
            Me.IPHttp.SetDownloadStream(MS)
            Me.IPHttp.Get(URL)
            MS.Position = 0

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends each chunk whose Direction is 1 to the buffer that GetHTTP clears and returns; On
    ''' Error Resume Next keeps errors inside the component callback.
    ''' </summary>
    Private Sub IPHttp_OnTransfer(ByVal sender As Object, ByVal e As HttpTransferEventArgs) Handles IPHttp.OnTransfer
        On Error Resume Next

        If e.Direction = 1 Then
            Me.IPHttpResponse &= e.Text
        End If
    End Sub

    Private Sub IPHttp_OnSSLServerAuthentication(ByVal sender As Object, ByVal e As HttpSSLServerAuthenticationEventArgs) Handles IPHttp.OnSSLServerAuthentication
        ' The certificate check's own result is kept, so untrusted certificates are refused.
    End Sub

    ''' <summary>
    ''' Starts a video chat for one visitor. This happens only when the visitor's site has a session
    ''' server from GetVideoChatServer and no other chatting visitor is already in a video chat.
    ''' </summary>
    Public Function StartVideoChat(ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            If Not (ThisChattingVisitor Is Nothing) Then
                If Not (ThisChattingVisitor.Site Is Nothing) Then
                    If ThisChattingVisitor.Site.VideoChatSessionServer.Length > 0 Then
                        If Not Me.ChattingVisitors.SomeVideoChatting Then
                            ' The request identifies the chat by its connection value, and the
                            ' visitor's flag records whether the send succeeded.
                            If Me.SendMessage("@VIDEOREQUEST:" & ThisChattingVisitor.Chat.Connection.ToString) Then
                                ThisChattingVisitor.VideoChatActive = True
                            Else
                                ThisChattingVisitor.VideoChatActive = False
                            End If
                        End If
                    End If
                End If
                ' Returns the visitor's current flag even when no request was attempted, so a
                ' visitor already in a video chat still gets True.
                Return ThisChattingVisitor.VideoChatActive
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    Public Function EndVideoChat(ThisChattingVisitor As clsChattingVisitor) As Boolean
        Try
            If Not (ThisChattingVisitor Is Nothing) Then
                If ThisChattingVisitor.VideoChatActive Then
                    ' The local flag is cleared whether or not the end message was sent, and True
                    ' means only that a video chat had been active.
                    Me.SendMessage("@VIDEOEND:" & ThisChattingVisitor.Chat.Connection.ToString)
                    ThisChattingVisitor.VideoChatActive = False
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Globals.SystemError("clsServer.EndVideoChat", "")
            Return False
        End Try
    End Function

    Public Function GetTicketCounts() As Boolean
        ' The query type and filter are joined by a tab, with the filter last.
        Return Me.SendMessage("@GETTICKETCOUNTS:" & Me.Sites.TicketsQueryType.ToString() & vbTab & Me.Sites.TicketsFilter)
    End Function


    Public Function GetTickets() As Boolean
        ' Tab-separated as query type, current page, filter; all three values are read from Sites
        ' at the time of the call.
        Return Me.SendMessage("@GETTICKETS:" & Me.Sites.TicketsQueryType.ToString() & vbTab & Me.Sites.TicketsCurrentPage.ToString() & vbTab & Me.Sites.TicketsFilter)
    End Function

#End Region
#Region "Post Events to Sync Context"

    ''' <summary>
    ''' Each Post method has the same shape. When blnSyncEvents is set, the matching Fire method is
    ''' queued onto SyncContext and runs later on that context's thread. Otherwise it runs at once
    ''' on the calling thread.
    ''' </summary>
    Public Sub PostAllSitesUpdated()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireAllSitesUpdated(), Nothing)
            Else
                FireAllSitesUpdated()
            End If
        Catch
        End Try
    End Sub

    Public Sub PostRunTimeError(Text As String)
        Try
            If Me.blnSyncEvents Then
                ' The argument travels as Post's state object and is cast back to String inside
                ' the callback.
                SyncContext.Post(Sub(a) FireRunTimeError(CType(a, String)), Text)
            Else
                FireRunTimeError(Text)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so an exception thrown by SyncContext.Post reaches the caller, while
    ''' handler exceptions are still caught in FireConnected.
    ''' </summary>
    Private Sub PostConnected()
        If Me.blnSyncEvents Then
            SyncContext.Post(Sub() FireConnected(), Nothing)

            Return
        End If

        FireConnected()
    End Sub

    Private Sub PostNewsUpdated()
        If Me.blnSyncEvents Then
            SyncContext.Post(Sub() FireNewsUpdated(), Nothing)
            Return
        End If

        FireNewsUpdated()
    End Sub

    Private Sub PostServerSettingsReceived(SettingsXML As String)
        Try
            If Me.blnSyncEvents Then
                ' Handlers receive the raw settings XML string without any parsing.
                SyncContext.Post(Sub(a) FireServerServerSettingsReceived(CType(a, String)), SettingsXML)
                Return
            End If

            FireServerServerSettingsReceived(SettingsXML)
        Catch
        End Try
    End Sub

    Private Sub PostServerStatusReceived()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireServerStatusReceived(), Nothing)

                Return
            End If

            FireServerStatusReceived()
        Catch
        End Try
    End Sub

    Private Sub PostServerLogReceived(logtext As String, FirstLog As Boolean)
        Try
            ' FirstLog selects which of two events is raised: the initial-log event for the first
            ' delivery, or the ongoing log event for later text.
            If FirstLog = False Then
                If Me.blnSyncEvents Then
                    SyncContext.Post(Sub(a) FireServerLogRecevied(CType(a, String)), logtext)
                Else
                    FireServerLogRecevied(logtext)
                End If
            Else
                If Me.blnSyncEvents Then
                    SyncContext.Post(Sub(a) FireServerInitialLogReceived(CType(a, String)), logtext)
                Else
                    FireServerInitialLogReceived(logtext)
                End If
            End If
        Catch
        End Try
    End Sub


    Private Sub PostDisconnected()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireDisconnected(), Nothing)
            Else
                FireDisconnected()
            End If
        Catch
        End Try
    End Sub

    Private Sub PostErrorMessage(ErrorMessage As String)
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub(a) FireErrorMessage(CType(a, String)), ErrorMessage)
            Else
                FireErrorMessage(ErrorMessage)
            End If
        Catch
        End Try
    End Sub

    Private Sub PostUsersUpdated()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireUsersUpdated(), Nothing)
                Return
            End If

            FireUsersUpdated()
        Catch
        End Try
    End Sub

    Private Sub PostUserUpdated(ThisUser As clsUser)
        Try
            If Me.blnSyncEvents Then
                ' The handler receives the same clsUser reference, so with SyncContext any change
                ' to the object made after posting is visible when the handler runs.
                SyncContext.Post(Sub(a) FireUserUpdated(CType(a, clsUser)), ThisUser)
                Return
            End If

            FireUserUpdated(ThisUser)
        Catch
        End Try
    End Sub

    Private Sub PostMyUserUpdated()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireMyUserUpdated(), Nothing)

                Return
            End If

            FireMyUserUpdated()
        Catch
        End Try
    End Sub

    Private Sub PostConnectedUserUpdated(ThisConnectedUser As clsConnectedUser)
        Try
            If Me.blnSyncEvents Then
                ' Like PostUserUpdated, this passes the object reference through Post's state and
                ' casts it back in the callback.
                SyncContext.Post(Sub(a) FireConnectedUserUpdated(CType(a, clsConnectedUser)), ThisConnectedUser)
                Return
            End If

            FireConnectedUserUpdated(ThisConnectedUser)
        Catch
        End Try
    End Sub

    Private Sub PostConnectedUserRemoved(UserName As String)
        Try
            If Me.blnSyncEvents Then
                ' Only the user name is posted, since the connected user has already been removed.
                SyncContext.Post(Sub(a) FireConnectedUserRemoved(CType(a, String)), UserName)
                Return
            End If

            FireConnectedUserRemoved(UserName)
        Catch
        End Try
    End Sub

    Private Sub PostConnectedUsersUpdated()
        Try
            If Me.blnSyncEvents Then
                SyncContext.Post(Sub() FireConnectedUsersUpdated(), Nothing)
                Return
            End If

            FireConnectedUsersUpdated()
        Catch
        End Try
    End Sub


#End Region

#Region "Event Sinks"

    ''' <summary>
    ''' This method is public, so outside code can raise AllSitesUpdated directly without going
    ''' through SyncContext.
    ''' </summary>
    Public Sub FireAllSitesUpdated()
        Try
            RaiseEvent AllSitesUpdated(Me, EventArgs.Empty)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every Fire method swallows exceptions thrown by event handlers, whether through Try with an
    ''' empty Catch or through On Error Resume Next, so one failing handler cannot break the
    ''' server's processing.
    ''' </summary>
    Private Sub FireRunTimeError(text As String)
        Try
            RaiseEvent RunTimeError(Me, text)
        Catch
        End Try
    End Sub

    Private Sub FireConnected()
        Try
            RaiseEvent Connected(Me, EventArgs.Empty)
        Catch
        End Try
    End Sub

    Private Sub FireNewsUpdated()
        Try
            RaiseEvent NewsUpdated(Me, EventArgs.Empty)
        Catch
        End Try
    End Sub

    Private Sub FireServerServerSettingsReceived(Data As String)
        On Error Resume Next

        RaiseEvent ServerSettingsReceived(Me, Data)
    End Sub

    Private Sub FireServerStatusReceived()
        On Error Resume Next

        RaiseEvent ServerStatusReceived(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Raises ServerLogReceived for log text that arrives after the initial log.
    ''' </summary>
    Private Sub FireServerLogRecevied(logtext As String)
        On Error Resume Next

        RaiseEvent ServerLogReceived(Me, logtext)
    End Sub

    Private Sub FireServerInitialLogReceived(logtext As String)
        On Error Resume Next

        RaiseEvent ServerLogInitialReceived(Me, logtext)
    End Sub

    Private Sub FireDisconnected()
        On Error Resume Next

        RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    Private Sub FireErrorMessage(ErrorMessage As String)
        On Error Resume Next

        RaiseEvent UserErrorMessageReceived(Me, ErrorMessage)
    End Sub

    Private Sub FireUsersUpdated()
        On Error Resume Next

        RaiseEvent UsersUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub FireUserUpdated(ThisUser As clsUser)
        On Error Resume Next

        RaiseEvent UserUpdated(Me, ThisUser)
    End Sub

    Private Sub FireMyUserUpdated()
        On Error Resume Next

        RaiseEvent MyUserUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub FireConnectedUserUpdated(ThisConnectedUser As clsConnectedUser)
        On Error Resume Next

        RaiseEvent ConnectedUserUpdated(Me, ThisConnectedUser)
    End Sub

    Private Sub FireConnectedUserRemoved(UserName As String)
        On Error Resume Next

        RaiseEvent ConnectedUserRemoved(Me, UserName)
    End Sub

#End Region


End Class
End Namespace
