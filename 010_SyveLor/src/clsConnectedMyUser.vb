Namespace SyveLor
''' <summary>
''' The operator logged in through this connection (me): who I am, my status, my rights, and the
''' client settings the server sends for me. A setting the server sends also sets its *Override
''' flag, which tells the client to use the server's value instead of its own local setting.
''' </summary>
Public Class clsConnectedMyUser
    Public UserName As String = ""                  'Login name
    Public MyName As String = ""                    'Display name used in chats
    Public MyDepartment As String = ""
    Public MyEmailAddress As String = ""
    Public MyPhoneNumber As String = ""
    Public MyMobile As String = ""
    Public MyTitle As String = ""
    Public MyLanguage As String = "en"              'Language code of this operator
    Public GroupName As String = ""                 'User group this operator belongs to
    Public MyStatus As Integer                      'Status code: 0 online, 1 busy, 2 be right back, 3 away
    Public MyPrevStatus As Integer                  'Status before the last change
    Public MyStatusDescription As String = ""
    Public MaxChats As Integer                      'Chats at once before auto-busy (0 = no limit)
    Public AutoBusyActive As Boolean                'Set while the client made me busy because MaxChats was reached
    Public AutoAcceptChats As Boolean
    Public IsNamedUser As Boolean                   'Logged in as a named user (the server sent the user's details)
    Public IsSupervisor As Boolean
    Public IsTeamLeader As Boolean
    Public IsBot As Boolean
    Public RequirePasswordChange As Boolean
    Public UTCBias As Integer                       'Seconds added to UTC for my local time (0 = this machine's time)
    Public ClientOptions As String = ""             'Options the server stores for this client
    Public DefaultChatMessage As String = ""        'Opening message for new chats
    Public Rights As New clsUserRights
    Public ServerLicence As clsLicence              'The licence of the server I am connected to
    Public MyUser As clsUser                        'My entry in the server's user list, once received

    'Client settings sent by the server (see ResetClientSettings)
    Public AlwaysAskForPassword As Boolean
    Public AllowChangePassword As Boolean
    Public PreventChatTextCopy As Boolean
    Public RemoteControlOptions As String = ""
    Public RemoteControlMeetingOnly As Boolean
    Public RemoteControlServer As String = ""
    Public RemoteControlLicence As String = ""
    Public RemoteControlPassword As String = ""
    Public PopupAlerts As Boolean
    Public PopupAlertsOverride As Boolean
    Public PopupChatWarning As Boolean
    Public PopupChatWarningOverride As Boolean
    Public AutoAway As Boolean
    Public AutoAwayOverride As Boolean
    Public AutoAwayMins As Integer
    Public AutoAwayMinsOverride As Boolean
    Public AutoLogOff As Boolean
    Public AutoLogOffOverride As Boolean
    Public AutoLogOffMins As Integer
    Public AutoLogOffMinsOverride As Boolean
    Public RssFeed As String = ""
    Public RssFeedOverride As Boolean
    Public HideFeedback As Boolean
    Public VisitorEventsDisabled As Boolean
    Public ChatOnlyCanned As Boolean
    Public ShowSuggestions As Boolean

    ''' <summary>
    ''' The connection number the server gave this login, kept in the licence.
    ''' </summary>
    Public ReadOnly Property MyConnection As Integer
        Get
            If ServerLicence Is Nothing Then Return 0
            Return ServerLicence.MyConnection
        End Get
    End Property

    ''' <summary>
    ''' The address emails are sent from when no other is given: my own.
    ''' </summary>
    Public ReadOnly Property EmailAddressFrom As String
        Get
            Return MyEmailAddress
        End Get
    End Property

    ''' <summary>
    ''' My time of day: UTC plus UTCBias seconds, or this machine's time when the bias is 0 (as
    ''' clsSite.SiteCurrentTime).
    ''' </summary>
    Public ReadOnly Property LocalTime As Date
        Get
            If UTCBias = 0 Then
                Return Now
            Else
                Return DateAdd(DateInterval.Second, UTCBias, Now.ToUniversalTime)
            End If
        End Get
    End Property

    Public ReadOnly Property MyStatusText As String
        Get
            Return clsConnectedUser.StatusTextOf(MyStatus)
        End Get
    End Property

    ''' <summary>
    ''' Clears the client settings the server sent for the previous login, so that only the ones
    ''' sent for this login apply.
    ''' </summary>
    Public Sub ResetClientSettings()
        AlwaysAskForPassword = False
        AllowChangePassword = False
        PreventChatTextCopy = False
        RemoteControlOptions = ""
        RemoteControlMeetingOnly = False
        RemoteControlServer = ""
        RemoteControlLicence = ""
        RemoteControlPassword = ""
        PopupAlerts = False
        PopupAlertsOverride = False
        PopupChatWarning = False
        PopupChatWarningOverride = False
        AutoAway = False
        AutoAwayOverride = False
        AutoAwayMins = 0
        AutoAwayMinsOverride = False
        AutoLogOff = False
        AutoLogOffOverride = False
        AutoLogOffMins = 0
        AutoLogOffMinsOverride = False
        RssFeed = ""
        RssFeedOverride = False
        HideFeedback = False
        VisitorEventsDisabled = False
        ChatOnlyCanned = False
        ShowSuggestions = False
    End Sub
End Class
End Namespace
