' Manages this client's connection to the server and the operator settings that go with it, and
' parses chat search results that come back from the web services. Each Connect variant follows
' the same order: it clears data, resets the session flags, fills in or checks the stored address
' and credentials, normalises the address with ExtractServerAddress, copies everything onto IPPort
' and then calls IPPort.Connect, putting any failure text in SystemErrorLast for LastErrorText to
' return. Operator properties send @-prefixed commands through SendMessage, but only when the
' value really changes. The chat search handler reads a compressed, tab-separated reply. It loads
' it into the matching site's search results or its previous-chats list, then posts a completion
' notice. Option Compare Text makes every string = and <> in this file ignore letter case.
Option Compare Text
Option Explicit On
Imports System.Web
Imports System.Web.UI
Imports nsoftware.IPWorksWS
Imports SyveLor.Globals
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports SyveLor.CannedResponsesWebServices

Namespace SyveLor
Partial Public Class clsServer

#Region "Attributes"

    'Globals for this server connection:

    'Settings in for the Whos On Server
    Public WhosOnServerPort As Integer
    Public WhosOnServerAuthString As String
    Public WhosOnServerUserName As String
    Public WhosOnServerDisplayName As String
    Public WhosOnServerDepartment As String
    Public WhosOnServerPassword As String
    Public WhosOnServerUseWebSocket As Boolean

#End Region


    ''' <summary>
    ''' The reply is either "Error:" followed by a message, or a key line of the form site:from:to,
    ''' then a line feed, then a Base64 compressed body. The body holds one chat per line and the
    ''' fields within each line are separated by tabs. The site's ChatSearchForPrevious flag decides
    ''' where the chats go. In search mode they replace ChatSearchResults and are numbered. In
    ''' previous-chats mode they are merged by UID into PreviousChats, and the day's totals are then
    ''' checked against them.
    ''' </summary>
    Private Sub CannedWebServices_ChatSearchCompressedCompleted(sender As Object, e As ChatSearchCompressedCompletedEventArgs) Handles CannedWebServices.ChatSearchCompressedCompleted
        Try
            ' We've performed a web services query on the web server, returning chat history for this site. 
            ' We now need to parse the results and store them into an object and host with each connected site object.
            Dim blnWarningLogged As Boolean = False
            ' sResult first holds the raw reply; once the key line is split off, it is replaced by
            ' the decompressed body.
            Dim sResult As String = e.Result
            ' This flag becomes True only when the site is in previous-chats mode. It decides the
            ' chat handling inside the loop and which notice is posted at the end.
            Dim blnIsPrevChatsCmd As Boolean = False
            ' Nothing here gives DateTime.MinValue. The value is only replaced, and only read, on
            ' the previous-chats path.
            Dim dtThisDate As DateTime = Nothing
            ' Because of Option Compare Text, "error:" in any letter case also matches. Mid from
            ' position 7 drops the six-character prefix.
            If Mid(sResult, 1, 6) = "Error:" Then
                PostErrorMessage("Unable to perform chat search. Ensure web services are configured correctly. " + Mid(sResult, 7))
            Else
                ' clear the global search results collection of prev search
                Dim strPrevChatsKey = ""
                Dim curSite As clsSite = Nothing

                ' IndexOf counts from zero, while Mid counts from one. The key line is therefore
                ' the first intFirstCR characters.
                Dim intFirstCR As Integer = sResult.IndexOf(vbLf)
                ' When there is no line feed, the key stays empty, nothing is parsed, curSite
                ' stays Nothing, and the end of the handler clears the running flags on every
                ' site.
                If intFirstCR <> -1 And sResult.Length > 0 Then
                    ' Worked example: in "S1:a:b" + LF + "XYZ" the line feed is at index 6, so the
                    ' key is Mid(…,1,6) = "S1:a:b". The next line uses Mid(…,8), which skips the
                    ' line feed and gives "XYZ".
                    strPrevChatsKey = Mid(sResult, 1, intFirstCR)
                    ' The body after the line feed is Base64 text. It is decompressed before it is
                    ' split into lines.
                    sResult = ExtensionMethods.DecompressFromBase64String(Mid(sResult, intFirstCR + 2))
                End If
                ' An empty key (for example, a reply that begins with a line feed) gives no site.
                ' The reply is then treated like one without a line feed.
                If strPrevChatsKey.Length > 0 Then
                    ' there is a valid client reference to find the site from
                    ' so strip the results into the individual results and ensure 
                    ' everything is processed to conform with the site's results collections
                    Dim arrPrevChatsKey() As String = Split(strPrevChatsKey, ":")
                    ' The key must split into at least three colon-separated parts. Parts 1 and 2
                    ' are read as the date range. If they are missing, the outer Catch handles the
                    ' reply.
                    Dim strSiteKey = arrPrevChatsKey(0)
                    Dim dtFrom = arrPrevChatsKey(1).DateFromString
                    Dim dtTo = arrPrevChatsKey(2).DateFromString

                    ' Check that the client reference is valid and has not changed since the request commenced
                    If strSiteKey.Length > 0 Then
                        ' The lookup by key may return Nothing. In that case no chats are stored,
                        ' and the end of the handler clears the running flags on all sites.
                        curSite = Sites(strSiteKey)
                        If curSite IsNot Nothing Then
                            ' The site's mode flag at the moment the reply arrives chooses between
                            ' the previous-chats list and the search results.
                            If curSite.ChatSearchForPrevious Then
                                ' Only the calendar day of the from date is used. The same day is
                                ' later used to reconcile the site's daily totals.
                                dtThisDate = dtFrom.Date
                                curSite.PreviousChats.ThisSite = curSite
                                ' The Contains check keeps each day in the requested-dates list
                                ' only once, even if the same day is fetched again.
                                If Not curSite.PreviousChatsRequestedForDates.Contains(dtThisDate) Then
                                    curSite.PreviousChatsRequestedForDates.Add(dtThisDate)
                                End If
                                blnIsPrevChatsCmd = True
                            End If

                            ' clear the site's search result collection of the previous search
                            curSite.ChatSearchResults.Clear()

                            ' parse the search result data with each record on its own line
                            ' that we can turn into a chat object
                            ' first break up the data
                            Dim arrChatResults As List(Of String) = sResult.Split(vbLf).ToList

                            ' Once any "Error:" record is seen, intErrorCount stays above zero and
                            ' every later record is skipped. Records before the error are still
                            ' stored. Example: chat, error, chat stores only the first chat.
                            Dim intErrorCount As Integer = 0
                            ' intChatsToProcess counts records that passed the error check. It is
                            ' counted before parsing, so records that later fail to parse are
                            ' included.
                            Dim intChatsToProcess As Integer = 0
                            ' intChatIndex numbers only chats that parsed without error. This
                            ' keeps IndexNumber contiguous from 1 within one reply.
                            Dim intChatIndex As Integer = 0
                            For Each strRecord In arrChatResults
                                Try
                                    ' Blank lines, such as the one after a trailing line feed, are
                                    ' skipped without error.
                                    If strRecord.Length > 0 Then
                                        ' See if the return result is an error code and log it
                                        If Mid(strRecord, 1, 6) = "Error:" Then
                                            ' The text after "Error:" is kept as the site's last
                                            ' search error.
                                            If Not curSite Is Nothing Then curSite.ChatSearchLastError = Mid(strRecord, 7)
                                            intErrorCount = intErrorCount + 1
                                        Else
                                            ' Each non-error record resets ChatSearchLastError.
                                            ' The error text therefore survives only when no
                                            ' non-error record follows it.
                                            curSite.ChatSearchLastError = ""
                                        End If

                                        If intErrorCount = 0 Then
                                            intChatsToProcess = intChatsToProcess + 1

                                            ' Field 1 is the chat UID. The layout reads up to
                                            ' field 28 on one path and up to field 33 on the
                                            ' other. A short line raises an index exception, which
                                            ' the inner Catch logs.
                                            Dim arrChat As List(Of String) = strRecord.Split(vbTab).ToList
                                            Dim strChatUID As String = arrChat(1)

                                            Try
                                                Dim curChat As clsPreviousChat
                                                Dim blnRepopulate As Boolean
                                                ' In previous-chats mode, a chat already held under
                                                ' this UID is refreshed in place and is not added
                                                ' again. Only a chat not yet held is marked for
                                                ' adding.
                                                If blnIsPrevChatsCmd Then
                                                    curChat = curSite.PreviousChats.Item(strChatUID)
                                                    If curChat Is Nothing Then
                                                        curChat = New clsPreviousChat
                                                        curChat.ChatUID = strChatUID
                                                        blnRepopulate = True
                                                    Else
                                                        blnRepopulate = False
                                                    End If
                                                Else
                                                    ' In search mode every record becomes a new object,
                                                    ' because ChatSearchResults was cleared for this
                                                    ' reply.
                                                    curChat = New clsPreviousChat
                                                End If
                                                ' IsFromSearch separates search results from
                                                ' previous-chats entries. The current search term is
                                                ' stamped on the chat in both modes.
                                                curChat.IsFromSearch = Not blnIsPrevChatsCmd
                                                curChat.IsFromSearchTerm = curSite.ChatSearchLastSearchTerm
                                                ' RowKey joins fields 0, 8 (trimmed) and 9 with
                                                ' colons. For example, "R1", " 3 " and "X" become
                                                ' "R1:3:X".
                                                curChat.RowKey = arrChat(0) & ":" & arrChat(8).Trim & ":" & arrChat(9)
                                                curChat.Site = curSite
                                                curChat.ChatUID = strChatUID
                                                curChat.StartDate = arrChat(3).DateFromString
                                                curChat.EndDate = arrChat(4).DateFromString
                                                curChat.DNS = arrChat(5)
                                                curChat.VisitorName = arrChat(6)
                                                curChat.VisitorVisitNumber = arrChat(7).IntFromString
                                                curChat.TakenByUser = arrChat(12)
                                                curChat.TakenByDept = arrChat(13)
                                                curChat.WantsDept = arrChat(14)
                                                ' Field 15 holds a skills list, which is turned into
                                                ' descriptive text and not stored raw.
                                                curChat.Skills = UserSkills.SkillsDescriptionFromList(arrChat(15))
                                                curChat.WaitedForSeconds = arrChat(16).IntFromString
                                                curChat.Invited = arrChat(17).BoolFromString
                                                curChat.Missed = arrChat(18).BoolFromString
                                                curChat.MissedSeen = arrChat(19).BoolFromString
                                                curChat.MissedSeenByUserName = arrChat(20)
                                                curChat.SentimentScore = arrChat(21).IntFromString
                                                curChat.Rating = arrChat(22).IntFromString
                                                curChat.Location = arrChat(24)
                                                curChat.MessageEmail = arrChat(25)
                                                curChat.MessageText = arrChat(26)
                                                ' IIf evaluates both branches, so DateDiff always
                                                ' runs. The result is the span only for chats that
                                                ' were not missed; missed chats get 0. Example: a
                                                ' start of 10:00:00 and an end of 10:05:30 give 330
                                                ' seconds.
                                                curChat.ChattedForSeconds = IIf(curChat.Missed = False, CInt(DateDiff(DateInterval.Second, curChat.StartDate, curChat.EndDate)), 0)
                                                curChat.TranscriptURL = arrChat(27)
                                                ' Capabilities.Version19 selects the field layout.
                                                ' Without it, the summary is field 28. With it,
                                                ' fields 28 to 30 carry callback and phone data, and
                                                ' the summary moves to field 31.
                                                If Capabilities.Version19 = False Then
                                                    curChat.Summary = arrChat(28)
                                                Else
                                                    curChat.MissedWantsCallback = arrChat(28).BoolFromString
                                                    curChat.MissedWantsCallbackOn = arrChat(29).DateFromString
                                                    curChat.MessagePhone = arrChat(30)
                                                    curChat.Summary = arrChat(31)
                                                    curChat.WrapUpValue = arrChat(32)
                                                    ' Tags are split on commas. An empty field gives a
                                                    ' list holding one empty string, not an empty list.
                                                    curChat.Tags = arrChat(33).Split(",").ToList
                                                End If
                                                ' The user name of whoever saw the missed chat is
                                                ' resolved to a full name where a user is known.
                                                ' Otherwise the user name itself is shown.
                                                If curChat.MissedSeenByUserName.Length > 0 Then
                                                    Dim curUser As clsUser = Users.UserForUsername(curChat.MissedSeenByUserName)
                                                    If curUser IsNot Nothing Then
                                                        curChat.MissedSeenByName = curUser.FullName
                                                    Else
                                                        curChat.MissedSeenByName = curChat.MissedSeenByUserName
                                                    End If
                                                End If
                                                If blnIsPrevChatsCmd = False Then
                                                    ' populate the collection of prev chats to be used by the UI to populate the grid
                                                    intChatIndex = intChatIndex + 1
                                                    curChat.IndexNumber = intChatIndex
                                                    ' Search results are added in the order the reply
                                                    ' lists them, numbered 1, 2, 3 and so on.
                                                    curSite.ChatSearchResults.Add(curChat)
                                                Else
                                                    ' A refreshed chat is already in PreviousChats, so
                                                    ' only new UIDs are added.
                                                    If blnRepopulate Then curSite.PreviousChats.Add(curChat)
                                                End If

                                            Catch Ex As Exception
                                                ' blnWarningLogged is shared by both Catch blocks. A
                                                ' reply with many bad lines therefore logs only one
                                                ' warning.
                                                If Not blnWarningLogged Then SystemError("clsServer.CannedWebServices_ChatSearchCompressedCompleted", "Discrepancy detected in chat data. UID: " & strChatUID)
                                                blnWarningLogged = True
                                            End Try

                                        End If

                                    End If

                                Catch ex As Exception
                                    ' Problems outside the field parsing, such as those on the
                                    ' error-record path, end up here. They skip only the current
                                    ' line.
                                    If Not blnWarningLogged Then SystemError("clsServer.CannedWebServices_ChatSearchCompressedCompleted", "Discrepancy detected in chat data, some chats may not show")
                                    blnWarningLogged = True
                                End Try

                            Next

                        End If

                    End If

                End If

                ' Advise the calling UI object when complete
                If Not curSite Is Nothing Then
                    ' Search mode clears ChatSearchRunning and posts the search notice.
                    ' Previous-chats mode reconciles totals and posts its own notice.
                    If blnIsPrevChatsCmd = False Then
                        curSite.ChatSearchRunning = False
                        PostChatSearchReceived(curSite)
                    Else
                        ' The previous chats search has returned complete
                        Dim curDateStats = curSite.TotalsForDate(dtThisDate.Date)
                        If Not curDateStats Is Nothing Then
                            Dim intPrevChatsForDate = curSite.PreviousChats.CountForDate(dtThisDate.Date)
                            Dim intMissedChatsForDate = curSite.PreviousChats.CountMissedForDate(dtThisDate.Date)
                            If Not intPrevChatsForDate = curDateStats.NoChatRequests Or Not intMissedChatsForDate = curDateStats.NoChatsMissed Then
                                curDateStats.NoChatRequests = curSite.PreviousChats.CountForDate(dtThisDate.Date)
                                curDateStats.NoChatsMissed = curSite.PreviousChats.CountMissedForDate(dtThisDate.Date)
                                curSite.ISDirty = True
                            End If
                        End If
                        curSite.ChatSearchRunningPrevious = False
                        PostChatPreviousListReceived(curSite)
                    End If
                Else
                    ' Unable to deduce the current site so default to safety if only one search can run at a time
                    For Each pair In Sites.Dictionary
                        Dim thisSite = pair.Value
                        thisSite.ChatSearchRunning = False
                        thisSite.ChatSearchRunningPrevious = False
                    Next
                End If
            End If
        Catch
            ' This outer Catch logs with no detail text. The running flags are not cleared on this
            ' path.
            SystemError("clsServer.CannedWebServices_ChatSearchCompressedCompleted", "")
        End Try
    End Sub

#Region "General Properties and Enums"

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return IPPort.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' The value is set by the Connect methods and by ExtractServerAddress when they return False.
    ''' </summary>
    Public ReadOnly Property LastErrorText As String
        Get
            Return SystemErrorLast
        End Get
    End Property

    Public Property KeepClosedChatsForDays As Integer
        Get
            Return intKeepClosedChatsForDays
        End Get
        Set(value As Integer)
            intKeepClosedChatsForDays = value
        End Set
    End Property

    Public Property KeepClosedChatsMaximum As Integer
        Get
            Return intKeepClosedChatsMaximum
        End Get
        Set(value As Integer)
            intKeepClosedChatsMaximum = value
        End Set
    End Property

    ''' <summary>
    ''' The version is stored in BuildNo, which is read under that name elsewhere in the class.
    ''' </summary>
    Public Property ClientVersion As String
        Get
            Return BuildNo
        End Get
        Set(Value As String)
            BuildNo = Value
        End Set
    End Property

    Public Property ClientPlatform As String
        Get
            Return strClientPlatform
        End Get
        Set(value As String)
            strClientPlatform = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored translation address exactly as it was set.
    ''' </summary>
    Public Property TranslateURL As String
        Get
            Return QUAROVIOTranslateURL
        End Get
        Set(value As String)
            ' An empty value is ignored and the earlier address is kept.
            If value.Length > 0 Then
                ' This check is case-sensitive, because String.Contains is not affected by Option
                ' Compare Text. Example: "a/ws" becomes "a/ws/psltranslationservices.asmx", while
                ' an address already ending in ".asmx" is stored unchanged.
                If Not value.Contains(".asmx") Then
                    ' A slash is added only when the last character is not already one. This
                    ' avoids a doubled slash.
                    If Mid(value, value.Length, 1) <> "/" Then value = value + "/"
                    value = value + "psltranslationservices.asmx"
                End If
                QUAROVIOTranslateURL = value
            End If
        End Set
    End Property

#End Region

#Region "Connect and Disconnect"

    ''' <summary>
    ''' Normalises VelraRioServer in place and sets VelraRioServerPort and VelraRioServerUseWebSocket. An
    ''' address with no colon after its first character is left unchanged and keeps the previous
    ''' WebSocket flag.
    ''' </summary>
    Private Function ExtractServerAddress() As Boolean
        Try

            ' look for and remove 'http://, or https://' or port from whosonserver and put them into teh port fields
            If VelraRioServer.IndexOf(":") > 0 Then
                ' http and https prefixes are removed. ws and wss prefixes stay in the address and
                ' only turn on the WebSocket flag.
                If Mid(VelraRioServer, 1, 7).ToLower = "http://" Then VelraRioServer = Mid(VelraRioServer, 8)
                If Mid(VelraRioServer, 1, 8).ToLower = "https://" Then VelraRioServer = Mid(VelraRioServer, 9)
                If Mid(VelraRioServer, 1, 5).ToLower = "ws://" Or Mid(VelraRioServer, 1, 6).ToLower = "wss://" Then
                    VelraRioServerUseWebSocket = True
                Else
                    VelraRioServerUseWebSocket = False
                End If
                Dim StartOfPort As Integer = VelraRioServer.LastIndexOf(":")
                If StartOfPort > 6 Then
                    ' Mid counts from one, so StartOfPort + 2 begins just after the colon.
                    Dim Port As String = Mid(VelraRioServer, StartOfPort + 2)
                    VelraRioServer = Mid(VelraRioServer, 1, StartOfPort)
                    ' A part after the colon that is not a number is still cut from the address,
                    ' but the port keeps its earlier value.
                    If IsNumeric(Port) Then VelraRioServerPort = CInt(Port)
                ElseIf VelraRioServerUseWebSocket Then
                    VelraRioServerPort = 0    'setting port to 0 causes websocket default ports to be used
                End If
            End If
            ' A plain socket with no port falls back to 8011. WebSocket mode keeps 0, so its
            ' default ports are used.
            If VelraRioServerPort = 0 And VelraRioServerUseWebSocket = False Then VelraRioServerPort = 8011

            If VelraRioServer.Length = 0 Then
                SystemErrorLast = TextStrings.ErrorInvalidServerAddress
                Return False
            End If

            Return True
        Catch
            SystemErrorLast = TextStrings.ErrorInvalidServerAddress
            Return False
        End Try
    End Function

    ' Connects to the Server with the previously set server, authentication string, username and password
    ' This version will is passed the strings needed, if not passed or "", the stored version is used
    Public Function Connect(Optional ServerAddress As String = "", Optional AuthenticationString As String = "", Optional UserName As String = "", Optional Password As String = "", Optional DisplayName As String = "", Optional Department As String = "") As Boolean
        ' Arguments replace stored values only when they are non-empty, except the password, which
        ' is always replaced, even by an empty string. ClearData runs and the session flags are
        ' reset before validation, so a failed call still leaves the earlier session state
        ' cleared.
        Try
            ClearData()
            SystemErrorLast = ""
            blnStartupComplete = False
            blnIsServiceConnection = False
            blnIsLocalServiceConnection = False
            blnHasLoggedInSuccessfully = False
            blnIsServiceManagerConnection = False
            ' blnNoEvents is False, so this operator connection is left to receive events. The two
            ' service connections set it to True.
            blnNoEvents = False

            ' Check that can create a socket
            If ServerAddress.Length > 0 Then VelraRioServer = ServerAddress
            If AuthenticationString.Length > 0 Then VelraRioServerAuthString = AuthenticationString
            If UserName.Length > 0 Then VelraRioServerUserName = UserName
            If DisplayName.Length > 0 Then VelraRioServerDisplayName = DisplayName
            If Department.Length > 0 Then VelraRioServerDepartment = Department
            VelraRioServerPassword = Password

            ' Check the vars and if ok, connect
            If VelraRioServer.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoServer
            ' The checks do not stop at the first failure. Each later failing check overwrites the
            ' message, so only the last problem is reported. Example: with both server and user
            ' name empty, the user-name message is the one that remains.
            If VelraRioServerUserName.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoUserName
            If VelraRioServerAuthString.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoAuthString
            If VelraRioServerDisplayName.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoDisplayName
            If IPPort Is Nothing Then SystemErrorLast = "Could Not create socket Object."
            If MyConnectedUser Is Nothing Then SystemErrorLast = "Not user Object."
            ' The address and port are not normalised until every required value is present.
            If SystemErrorLast.Length > 0 Then Return False

            If ExtractServerAddress() = False Then Return False

            ' The connected-user record is filled only after validation and address parsing have
            ' both succeeded.
            MyConnectedUser.UserName = VelraRioServerUserName
            MyConnectedUser.MyName = VelraRioServerDisplayName
            MyConnectedUser.MyDepartment = VelraRioServerDepartment

            ' These IPPort settings must all be in place before IPPort.Connect. The normalised
            ' address and port come from ExtractServerAddress.
            IPPort.ClientPlatform = strClientPlatform
            IPPort.LocalServiceConnection = False
            IPPort.ServiceConnection = False
            IPPort.ServerAddress = VelraRioServer
            IPPort.ServerPort = VelraRioServerPort
            IPPort.ServerAuthenticationString = VelraRioServerAuthString
            IPPort.UserUserName = VelraRioServerUserName
            IPPort.UserPassword = VelraRioServerPassword
            IPPort.UserDisplayName = VelraRioServerDisplayName
            IPPort.UserDepartment = VelraRioServerDepartment
            IPPort.UseWebSockets = VelraRioServerUseWebSocket

            IPPort.FirewallType = FirewallType
            IPPort.FirewallHost = FirewallHost
            IPPort.FirewallPort = FirewallPort
            IPPort.FirewallUser = FirewallUser
            IPPort.FirewallPass = FirewallPass

            Dim blnOK As Boolean = IPPort.Connect
            ' On failure, IPPort's own reason replaces any earlier text, so LastErrorText reports
            ' the socket-level cause.
            If Not blnOK Then SystemErrorLast = IPPort.ConnectionFailedReason
            Return blnOK

        Catch
            SystemError("clsServer.Connect", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finishes a login on an existing IPPort without calling ClearData or resetting flags.
    ''' String.IsNullOrEmpty also accepts Nothing, and the password is kept unless a new one is
    ''' given. The server address and port are not copied again. If the socket is still connected
    ''' only the login is sent; otherwise IPPort reconnects using the address it already holds.
    ''' </summary>
    Public Function ConnectCompleteLogin(Optional ServerAddress As String = "", Optional AuthenticationString As String = "", Optional UserName As String = "", Optional Password As String = "", Optional DisplayName As String = "", Optional Department As String = "") As Boolean
        If Not String.IsNullOrEmpty(ServerAddress) Then VelraRioServer = ServerAddress
        If Not String.IsNullOrEmpty(AuthenticationString) Then VelraRioServerAuthString = AuthenticationString
        If Not String.IsNullOrEmpty(UserName) Then VelraRioServerUserName = UserName
        If Not String.IsNullOrEmpty(Password) Then VelraRioServerPassword = Password
        If Not String.IsNullOrEmpty(DisplayName) Then VelraRioServerDisplayName = DisplayName
        If Not String.IsNullOrEmpty(Department) Then VelraRioServerDepartment = Department

        IPPort.ServerAuthenticationString = VelraRioServerAuthString
        IPPort.UserUserName = VelraRioServerUserName
        IPPort.UserPassword = VelraRioServerPassword
        IPPort.UserDisplayName = VelraRioServerDisplayName
        IPPort.UserDepartment = VelraRioServerDepartment
        IPPort.UseWebSockets = VelraRioServerUseWebSocket

        If IPPort.IsConnected Then
            Return IPPort.SendLogin()
        Else
            Return IPPort.Connect()
        End If
    End Function

    ''' <summary>
    ''' The OpenID result URL is passed straight to IPPort, which holds the OpenID state that
    ''' OpenIdStatus exposes.
    ''' </summary>
    Public Function ConnectCompleteOpenId(OpenIdUrl As String) As Boolean
        Return IPPort.OpenIdComplete(OpenIdUrl)
    End Function

    Public Property OpenIdStatus As ClassEnums.OpenIdState
        Get
            Return IPPort.OpenIdState
        End Get
        Set(value As ClassEnums.OpenIdState)
            IPPort.OpenIdState = value
        End Set
    End Property

    Public ReadOnly Property UsingOpenID As Boolean
        Get
            ' This depends on the numeric order of the OpenIdState values. Only states strictly
            ' between NotStarted and NotInitialised count as an OpenID login in progress.
            Return OpenIdStatus > ClassEnums.OpenIdState.NotStarted AndAlso OpenIdStatus < ClassEnums.OpenIdState.NotInitialised
        End Get
    End Property

    ' connects as if an operator but then adds the service manager command to the login string
    Public Function ConnectAsServiceManager(Optional ServerAddress As String = "", Optional UserName As String = "", Optional Password As String = "") As Boolean
        ' This is an operator-style connection flagged as service manager. Visitor events, canned
        ' responses and user photos are turned off. The authentication string cannot be passed in
        ' and is not checked, and the password is replaced only when one is given.
        Try
            ClearData()
            SystemErrorLast = ""
            blnStartupComplete = False
            blnIsServiceConnection = False
            blnIsLocalServiceConnection = False
            blnHasLoggedInSuccessfully = False
            blnVisitorEventsEnabled = False
            blnGetCannedResponses = False
            blnGetUserPhotos = False
            blnIsServiceManagerConnection = True
            blnNoEvents = False
            FocusOnChats = True

            ' Check that can create a socket
            If ServerAddress.Length > 0 Then VelraRioServer = ServerAddress
            If UserName.Length > 0 Then VelraRioServerUserName = UserName
            If Password.Length > 0 Then VelraRioServerPassword = Password

            ' Check the vars and if ok, connect
            If VelraRioServer.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoServer
            If VelraRioServerUserName.Length = 0 Then SystemErrorLast = TextStrings.ErrorNoUserName
            If SystemErrorLast.Length > 0 Then Return False

            If ExtractServerAddress() = False Then Return False

            ' The local user record is named "Service Manager", but IPPort is still given the
            ' stored display name and department.
            MyConnectedUser.MyName = "Service Manager"
            MyConnectedUser.UserName = VelraRioServerUserName
            IPPort.ClientPlatform = strClientPlatform
            IPPort.LocalServiceConnection = False
            IPPort.ServiceConnection = False
            IPPort.ServiceManagerConnection = True
            IPPort.ServerAddress = VelraRioServer
            IPPort.ServerPort = VelraRioServerPort
            IPPort.ServerAuthenticationString = VelraRioServerAuthString
            IPPort.UserUserName = VelraRioServerUserName
            IPPort.UserPassword = VelraRioServerPassword
            IPPort.UserDisplayName = VelraRioServerDisplayName
            IPPort.UserDepartment = VelraRioServerDepartment
            IPPort.UseWebSockets = VelraRioServerUseWebSocket

            IPPort.FirewallType = FirewallType
            IPPort.FirewallHost = FirewallHost
            IPPort.FirewallPort = FirewallPort
            IPPort.FirewallUser = FirewallUser
            IPPort.FirewallPass = FirewallPass

            Dim blnOK As Boolean = IPPort.Connect

            If Not blnOK Then SystemErrorLast = IPPort.ConnectionFailedReason
            Return blnOK

        Catch
            SystemError("clsServer.ConnectAsServiceManager", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Address, port and authentication string come from the local server instance rather than
    ''' VelraRioServer, so ExtractServerAddress is not used. The call fails before connecting if there
    ''' is no local instance or local authentication string.
    ''' </summary>
    Public Function ConnectAsLocalService(Optional ServiceName As String = "") As Boolean
        Try
            ClearData()
            SystemErrorLast = ""
            ' An empty name becomes "Local Service". The same name is sent to IPPort as
            ' LocalServiceName and shown as the user's name.
            If ServiceName.Length = 0 Then ServiceName = "Local Service"
            blnStartupComplete = False
            blnIsServiceConnection = False
            blnIsLocalServiceConnection = True
            blnHasLoggedInSuccessfully = False
            blnIsServiceManagerConnection = False
            ' Both service connections set blnNoEvents to True, unlike the operator and service
            ' manager connections.
            blnNoEvents = True
            FocusOnChats = True

            ' Check that can create a socket
            If LocalServer Is Nothing Then LocalServer = New clsLocalServer
            ' In a single-line If, both statements joined by the colon run only when the condition
            ' is true. The error is therefore set and the call returns together.
            If LocalServer.LocalInstanceExists = False Then SystemErrorLast = "No local server instance" : Return False
            If LocalServer.LocalAuthenticationString.Length = 0 Then SystemErrorLast = "No local authentication string" : Return False

            MyConnectedUser.MyName = ServiceName
            ' Service connections are marked as not being named users.
            MyConnectedUser.IsNamedUser = False

            IPPort.ClientPlatform = strClientPlatform
            IPPort.LocalServiceConnection = True
            IPPort.LocalServiceName = ServiceName
            IPPort.ServiceConnection = False
            IPPort.ServerAddress = LocalServer.LocalServerIP
            IPPort.ServerPort = LocalServer.LocalServerPortClients
            IPPort.ServerAuthenticationString = LocalServer.LocalAuthenticationString

            Dim blnOK As Boolean = IPPort.Connect
            If Not blnOK Then SystemErrorLast = IPPort.ConnectionFailedReason
            Return blnOK

        Catch
            SystemError("clsServer.ConnectAsLocalService", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A connection made with only the authentication string and a service name, and without user
    ''' credentials. When WaitForLoginCompletion is True, the call blocks for up to five seconds and
    ''' returns whether a login was confirmed in that time, not just whether the socket opened.
    ''' </summary>
    Public Function ConnectAsService(ServiceName As String, Optional ByVal WaitForLoginCompletion As Boolean = False) As Boolean
        Try
            ClearData()
            SystemErrorLast = ""
            If ServiceName.Length = 0 Then ServiceName = "Service"
            blnStartupComplete = False
            blnIsServiceConnection = True
            blnIsLocalServiceConnection = False
            blnVisitorEventsEnabled = False
            blnGetCannedResponses = False
            blnGetUserPhotos = False
            blnHasLoggedInSuccessfully = False
            blnIsServiceManagerConnection = False
            blnNoEvents = True
            FocusOnChats = True

            ' Check that can create a socket
            MyConnectedUser.MyName = ServiceName
            MyConnectedUser.IsNamedUser = False

            If ExtractServerAddress() = False Then Return False

            IPPort.ClientPlatform = strClientPlatform
            IPPort.ServiceConnection = True
            IPPort.ServerAddress = VelraRioServer
            IPPort.ServerPort = VelraRioServerPort
            IPPort.ServerAuthenticationString = VelraRioServerAuthString
            Dim res As Boolean = IPPort.Connect
            ' As in a single-line If, the error and the Return happen together only when Connect
            ' fails.
            If Not res Then SystemErrorLast = IPPort.ConnectionFailedReason : Return False
            If WaitForLoginCompletion Then
                ' The five-second limit is measured from the moment Connect returns.
                Dim dtmWaitUntil As DateTime = Now.AddSeconds(5)
                Do
                    ' DoEvents runs on every pass with no sleep. The loop ends as soon as
                    ' blnHasLoggedInSuccessfully turns True or the deadline passes; a timeout
                    ' returns False but leaves the connection open.
                    IPPort.DoEvents()
                Loop Until blnHasLoggedInSuccessfully = True Or Now > dtmWaitUntil
                Return blnHasLoggedInSuccessfully
            Else
                Return res
            End If

        Catch
            SystemError("clsServer.ConnectAsService", "")
            Return False
        End Try
    End Function

    ' disconnects the server
    Public Function Disconnect(Optional ByVal IsShuttingDown As Boolean = False) As Boolean
        ' Chats are left before IPPort.Disconnect, while the connection is still open. When
        ' shutting down, ClearData is skipped and the in-memory data is kept. blnListenModeStarted
        ' is reset, so the next login can send @STARTLISTENING again.
        Try
            If MyConnectedUser IsNot Nothing Then
                MyConnectedUser.AutoBusyActive = False
            End If
            ' Remove the user from all the chats
            LeaveAllChats(IsShuttingDown)
            IPPort.IsShuttingDown = IsShuttingDown  'changes how connection failures are logged
            IPPort.Disconnect()
            If Not IsShuttingDown Then ClearData()
            blnListenModeStarted = False
            Return True

        Catch
            ' Any exception makes the call return False, and unlike the other methods it is not
            ' logged.
            Return False
        End Try
    End Function

    Public Property OperatorStatus As opStatus
        Get
            Return CType(MyConnectedUser.MyStatus, opStatus)
        End Get
        Set(value As opStatus)
            ' A message is sent only on a real change. Its form is "@STATUS:" plus the status,
            ' followed by a tab and the description only when a description exists.
            If value <> MyConnectedUser.MyStatus Then
                MyConnectedUser.MyStatus = value
                SendMessage("@STATUS:" & MyConnectedUser.MyStatus.ToString & IIf(MyConnectedUser.MyStatusDescription.Length > 0, vbTab & MyConnectedUser.MyStatusDescription, "").ToString)
            End If
        End Set
    End Property

    Public Property OperatorStatusOnLogin As opStatus
        Get
            ' This is the status IPPort applies at login. It is stored on IPPort and not on the
            ' connected user.
            Return CType(IPPort.ClientSetStatusAtLogin, opStatus)
        End Get
        Set(value As opStatus)
            IPPort.ClientSetStatusAtLogin = value
        End Set
    End Property

    Private Function HasSupervisoryRightsOver(ThisConnectedUser As clsConnectedUser) As Boolean
        Try
            If ThisConnectedUser IsNot Nothing Then
                ' Admins and supervisors have rights over anyone. A team leader has rights only
                ' when their GroupName matches the target's UserGroup, compared without regard to
                ' case. A Nothing target or an exception gives False.
                Return ((MyConnectedUser.Rights.Admin) OrElse (MyConnectedUser.Rights.Supervisor) OrElse (MyConnectedUser.Rights.TeamLeader AndAlso MyConnectedUser.GroupName = ThisConnectedUser.UserGroup))
            End If
        Catch ex As Exception
            SystemError("clsServer.HasSupervisoryRightsOver", "")
        End Try
        Return False
    End Function

    Public Function SetOtherOperatorStatus(ThisConnectedUser As clsConnectedUser, NewStatus As opStatus) As Boolean
        Try
            If (ThisConnectedUser IsNot Nothing) AndAlso (HasSupervisoryRightsOver(ThisConnectedUser)) Then
                Dim intStatus As Integer = NewStatus

                ' The status is sent as its integer value after the target's connection number.
                ' Example: connection 7 and a status with value 2 give "@SETSTATUS:7:2".
                Return SendMessage("@SETSTATUS:" & ThisConnectedUser.Connection.ToString & ":" & intStatus.ToString)
            Else
                Return False
            End If

        Catch
            ' The log uses the name "clsServer.SetOperatorStatus" rather than this method's name.
            SystemError("clsServer.SetOperatorStatus", "")
            Return False
        End Try
    End Function

    Public Function KickOtherOperator(ThisConnectedUser As clsConnectedUser) As Boolean
        Try
            If (ThisConnectedUser IsNot Nothing) AndAlso (HasSupervisoryRightsOver(ThisConnectedUser)) Then

                ' The closing message is sent with the kicking operator's display name added to
                ' the end.
                Return SendMessage("@KICKCLIENT:" & ThisConnectedUser.Connection.ToString & ":" & "Your user session has been closed by " & MyConnectedUser.MyName)
            Else
                Return False
            End If

        Catch
            SystemError("clsServer.KickOtherOperator", "")
            Return False
        End Try
    End Function

    Public Property OperatorStatusDescription As String
        Get
            Return MyConnectedUser.MyStatusDescription
        End Get
        Set(value As String)
            ' Under Option Compare Text, a change in letter case alone compares as equal, so
            ' nothing is sent. When something is sent, the tab is included even if the new
            ' description is empty.
            If value <> MyConnectedUser.MyStatusDescription Then
                MyConnectedUser.MyStatusDescription = value
                SendMessage("@STATUS:" & MyConnectedUser.MyStatus.ToString & vbTab & MyConnectedUser.MyStatusDescription)
            End If
        End Set
    End Property

    Public Property OperatorLanguage As String
        Get
            Return MyConnectedUser.MyLanguage
        End Get
        Set(value As String)
            MyConnectedUser.MyLanguage = value
            ' Setting the language also changes CurrentLanguage, so the two always match after a
            ' set.
            CurrentLanguage = MyConnectedUser.MyLanguage
        End Set
    End Property

    Public Property OperatorGreeting As String
        Get
            Return DefaultGreeting
        End Get
        Set(value As String)
            ' Nothing becomes an empty string. A non-empty DefaultChatMessage on the connected
            ' user then replaces whatever value was passed in.
            If value Is Nothing Then value = ""
            If MyConnectedUser.DefaultChatMessage.Length > 0 Then value = MyConnectedUser.DefaultChatMessage
            DefaultGreeting = value
        End Set
    End Property

    Public Property OperatorToOperatorChatCacheDays As Integer
        Get
            Return intOperatorChatCacheDays
        End Get
        Set(value As Integer)
            intOperatorChatCacheDays = value
        End Set
    End Property

    Public Property OperatorTransferMessage As String
        Get
            Return DefaultTransferMessage
        End Get
        Set(value As String)
            DefaultTransferMessage = value
        End Set
    End Property

    Public Property OperatorListenMode As Boolean
        Get
            Return blnListenMode
        End Get
        Set(value As Boolean)
            ' The wanted mode is always stored. Commands are sent only while logged in, and
            ' blnListenModeStarted makes sure each start or stop is sent only once per change.
            blnListenMode = value
            If IPPort.IsLoggedIn Then
                If blnListenMode Then
                    If Not blnListenModeStarted Then
                        blnListenModeStarted = True
                        SendMessage("@STARTLISTENING")
                    End If
                ElseIf blnListenModeStarted Then
                    blnListenModeStarted = False
                    SendMessage("@STOPLISTENING")
                End If
            End If
        End Set
    End Property

#End Region

End Class
End Namespace
