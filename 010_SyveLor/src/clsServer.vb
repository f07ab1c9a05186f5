Option Compare Text
Option Strict On
Option Explicit On

Imports System.Net
Imports rd.Rsa
Imports System.Threading
Imports System.ComponentModel
Imports <xmlns:ns="http://schemas.datacontract.org/2004/07/VelraRioClasses">
Imports VelraRioClasses
Imports Newtonsoft.Json
Imports System.Net.WebRequestMethods

Namespace SyveLor
Partial Public Class clsServer
	Public Sites As dctSites								'Collection of Websites being monitored
	Public ChattingVisitors As ChattingVisitors 			'Collection of Chatting Visitors
	Public ClosedChats As ChattingVisitors					'Collection of ChattingVisitors objects for closed chats
	Public MissedChats As dctMissedChats					'Collection of missed chats
	Public ConnectedUsers As dctConnectedUsers				'Collection of connected users
	Public ConnectedUserDepartments As dctConnectedUserDepartments				'Collection of connected user departments
	Public ServerLicence As clsLicence						'The licence for the connected server
	Public MyConnectedUser As clsConnectedMyUser				'The connected user (me!)
	Public TransferQueue As List(Of clsTransferQueue)
	Public Users As dctUsers								'Collection of Users
	Public UserGroups As dctUserGroups						'Collection of UserGroups
	Public UserSkills As colUserSkills                      'Collection of Users skills
	Public UserUploadedFiles As colUserUploadedFiles        'Collection of user uploaded files
	Public UserReports As colUserReports        			'Collection of pre-configured reports
	Public WorkPeriods As colWorkPeriods		            'Collection of Work Periods
	Public CannedResponses As clsCannedResponses            'Structure containign Words, Categories and Folders
	Public ChatSuggestions As clsChatLineSuggestions		'List of suggested popular words
	Public ServerStatus As clsServerStatus                  'The status of the server
	Public LocalServer As clsLocalServer					'Information about the VelraRio locally installed server
	Public NewsFeed As clsNewsFeed							'Information about news events
	Public TextStrings As New clsGlobalTextStrings			'All the language text strings
	Public WithEvents CannedWebServices As CannedResponsesWebServices.CannedResponseService
	Public LinksFromServer As String = ""					'Links to homepage, software and more info, returned from the server
	Public ThemeColors As clsTheme							'Theme colours sent from server

	Private _VelraRioServer As String = "localhost"
	Public Property VelraRioServer As String                 'Server Address
		Get
			Return _VelraRioServer
		End Get
		Set(value As String)
			' Option Compare Text makes this comparison case-insensitive, so a change of letter
			' case alone keeps the current OpenIdStatus.
			If _VelraRioServer <> value Then
				' A different server means any Open Id login in progress no longer applies, so it
				' restarts from Init. Setting the same address leaves it alone.
				OpenIdStatus = ClassEnums.OpenIdState.Init
			End If
			_VelraRioServer = value
		End Set
	End Property
	Public VelraRioServerPort As Integer = 8011 	    		'Port
	Public VelraRioServerAuthString As String = ""				'Authentication String
	Public VelraRioServerUserName As String = "" 				'Connected User
	Public VelraRioServerDisplayName As String = "" 				'Connected User
	Public VelraRioServerDepartment As String = "" 				'Connected User
	Public VelraRioServerStatus As Integer					'My status (online/busy etc)
	Public VelraRioServerPassword As String = ""                  'Connected User Password
	Public VelraRioServerUseWebSocket As  Boolean = False		'Set when reconnecting automatically, to say whether to use websocket or regular port

	Public CRMEndpoint As String = "https://crm.example/api/"		'The CRM Endpoint for Open Id/SSO logins

	Public FirewallType As Integer                          'Type of firewall 
	Public FirewallHost As String = ""                          'Usually IP address or LAN Addres
	Public FirewallPort As Integer                          'Firewall Port
	Public FirewallUser As String = ""                          'For HTTP Authenitaction
	Public FirewallPass As String = ""                          'For HTTP Authenitaction

	Public FocusOnChats As Boolean = False

	Private blnStartupComplete As Boolean					'true when we have got the basic information from the server (text strings, licence, configuration and users)
	Private blnListenMode As Boolean						'True if in 'listen' mode - receiving updates from the server about changes
	Private blnNoEvents As Boolean                          'True if events are disabled - when connected to a service
	Private blnListenModeStarted As Boolean                 'True if the LISTEN command has been sent to the server yet
	Private blnFirstLogRequested As Boolean					'Have we requested the first part of the log yet?
	Private blnIsDownloading As Boolean						'Downloading commands - don't synchronize data structures from users changes
	Private blnIsServiceConnection As Boolean				'Used for login times - set when we have connected to the 'Server services'
	Private blnIsServiceManagerConnection As Boolean		'Used for login times - set when we have connected to the 'Server Manager'
	Private blnIsLocalServiceConnection As Boolean			'Set if connecting to local Service Manager (no authentication required)
	Private blnVisitorEventsEnabled As Boolean = True		'True if visitor insertion/removal events should be processed
	Private strCurrentlyDownloading As String				' Which Data Structure is being downloaded?
	Private blnHasLoggedInSuccessfully As Boolean			'Set when we have successfully logged in for the first time
	Private blnGetCannedResponses As Boolean = True 		'Do we want to get Canned responses when connecting to server
	Private blnGetUserPhotos As Boolean = True			'Do we want to get user photos
	Private strClientPlatform As String = ".NET Client"
	Private blnSyncEvents As Boolean = True                 'Synchronise members? (used for syncing with isolated user object)

	Private WithEvents IPPort As clsSocket
	Private WithEvents IPHttp As nsoftware.IPWorks.Http
	Private IPHttpResponse As String = ""
	Private ReadOnly SyncContext As SynchronizationContext 'Used to invoke events when being run as a windows service
	Private ReadOnly GetUserImagesTimer As Timers.Timer

	Public Sub New()
		'VARIOUS INITIALISATION CODE
		Try
			ThisServer = Me
			Globals.TextStrings = TextStrings
			LoadLanguages()
			LoadEmoticons()
			LoadCommonWords()

			'Default Canned response structure - used for the listen mode (new users)
			CannedResponses = New clsCannedResponses

			ChattingVisitors = New ChattingVisitors
			ClosedChats = New ChattingVisitors
			MissedChats = New dctMissedChats
			Sites = New dctSites
			ConnectedUsers = New dctConnectedUsers
			ConnectedUserDepartments = New dctConnectedUserDepartments
			ServerLicence = New clsLicence
			MyConnectedUser = New clsConnectedMyUser
			TransferQueue = New List(Of clsTransferQueue)
			Users = New dctUsers
			UserGroups = New dctUserGroups
			UserUploadedFiles = New colUserUploadedFiles
			UserReports = New colUserReports
			UserSkills = New colUserSkills
			WorkPeriods = New colWorkPeriods
			' This second instance replaces the one created above, and it is the one later handed
			' to Tokenizer.
			CannedResponses = New clsCannedResponses
            ChatSuggestions = New clsChatLineSuggestions

			' These back-links let the collections reach this server. Only the collections set
			' here have one.
			Sites.MyServer = Me

			ChattingVisitors.MyServer = Me
			ClosedChats.MyServer = Me
			MissedChats.MyServer = Me

			ConnectedUsers.MyServer = Me

			Users.MyServer = Me
			UserGroups.MyServer = Me

			'the first licencing - link the client to myself
			MyConnectedUser.ServerLicence = ServerLicence

			' This is captured on the constructing thread. With no current context, as when
			' running as a service, AsyncOperationManager supplies a default one that posts to the
			' thread pool.
			SyncContext = AsyncOperationManager.SynchronizationContext

            'Defalt theme
            ThemeColors = New clsTheme

			'Get Canned Responses
			Tokenizer.CannedResponses = CannedResponses
			Tokenizer.ConnectedUsers = ConnectedUsers

            ServerStatus = New clsServerStatus

            ' This reads the language from MyConnectedUser, so it must run after MyConnectedUser
            ' is created.
            CurrentLanguage = MyConnectedUser.MyLanguage

            'The IP Port is used to communicate with the server
            NewsFeed = New clsNewsFeed
            ' The socket is linked to ServerStatus, so ServerStatus must be created first.
            IPPort = New clsSocket
			IPPort.MyServer = Me
			IPPort.MyServerStatus = ServerStatus

			' The timer fires every 200 ms, and its Elapsed handler runs on a thread-pool thread
			' rather than the caller's thread.
			GetUserImagesTimer = New Timers.Timer(200)
			AddHandler GetUserImagesTimer.Elapsed, AddressOf GetuserImagesThreadStart
			' The timer stays idle until it is explicitly started.
			GetUserImagesTimer.Stop()

            ' This setting is process-wide and affects every ServicePointManager connection in the
            ' application. It replaces the allowed protocols with TLS 1.1 and 1.2 only. The
            ' leading 0 Or adds nothing.
            ServicePointManager.SecurityProtocol = CType((0 Or System.Net.SecurityProtocolType.Tls11) Or System.Net.SecurityProtocolType.Tls12, System.Net.SecurityProtocolType)

            'Attach to the ReadRecieved Event
            AddHandler ReadRecieved, AddressOf OnReadRecieved

        Catch ex As Exception
            ' Any exception is reported and swallowed, so the object can still be returned with
            ' the members after the failing step left as Nothing.
            SystemError("clsServer.New", "")
        End Try
    End Sub

    ''' <summary>
    ''' Chat IDs with no known chatting visitor, or a visitor without a Chat, are ignored rather
    ''' than raising an error.
    ''' </summary>
    Private Sub OnReadRecieved(sender As Object, chatId As String)
        Dim chattingVisitor As clsChattingVisitor = ChattingVisitors.ChattingVisitorFromChatUID(chatId)
        If chattingVisitor IsNot Nothing AndAlso chattingVisitor.Chat IsNot Nothing Then
            chattingVisitor.Chat.HasBeenRead = True
        End If
    End Sub

    Public Event Connected As EventHandler
	Public Event Disconnected As EventHandler
    Public Event OpenIdState As EventHandler(Of clsOpenIdStatus)
    Public Event ServerClosedSession As EventHandler 'The server has closed the session, user should reconnect
    Public Event UserMessageReceived As EventHandler(Of String) 'Generic messages for clients
    Public Event UserErrorMessageReceived As EventHandler(Of String) 'Generic error messages for clients (only used only during startup)
	Public Event RunTimeError As EventHandler(Of String)
	Public Event ServerStatusReceived As EventHandler
	Public Event ServerLogReceived As EventHandler(Of String) 'The server log
	Public Event ServerSettingsReceived As EventHandler(Of String) 'The server Settings

End Class
End Namespace
