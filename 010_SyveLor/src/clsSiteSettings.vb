' Holds one site's settings as public fields: visitor identification and exclusions, alerts,
' archiving, chat, queuing, tickets, SMS and add-on accounts. The constructor first creates the
' collection fields as empty lists and then calls SetDefaults, which assigns starting values and
' adds entries to ExcludeReferers and Alerts. Rule sets such as chat skill rules, custom invites,
' prospect rules and ticket rules each have an XML string field and a typed list of the classes in
' this namespace. Both methods run under On Error Resume Next.
Option Strict Off
Option Explicit On

Namespace SyveLor
Public Class clsSiteSettings

    ''' <summary>
    ''' Link to the owning site object. Nothing in this class assigns it, so it stays Nothing until
    ''' a caller sets it.
    ''' </summary>
    Public Site As clsSite

    'Demo stuff
    Public DemoLicense As Boolean
    Public DemoExpires As Date

    'Live Persons 'Switched'
    Public Level As Integer

    'live persons 'switched'
    Public Paused As Boolean

    'General
    Public Name As String = ""
    Public Type As Integer
    Public GMTBiasUseDefault As Boolean

    Public GMTBias As Long

    'live persons 'switched'
    Public IncludeQuery As Boolean
    Public HideIPFromClient As Boolean

    'live persons 'identification'
    Public UseCookie As Boolean
    Public UseCookieName As String = ""
    Public LookupHeaders As Boolean
    Public ShowHeaders As Boolean
    Public Folder As String = ""

    'live person 'include / exclude'
    Public Exclude As List(Of String)
    Public ExcludePages As List(Of String)

    Public ExcludeReferers As List(Of String)
    Public ExcludeCountries As List(Of String)

    'live persons 'website'
    Public Domain As String = ""
    Public HomePage As String = ""

    'web access
    Public WebAccess As Boolean
    Public WebUserName As String = ""

    Public WebPassword As String = ""

    Public WebLogo As String = ""

    Public WebReferrers As Boolean

    'live persons 'switched'
    Public UseLocalTime As Boolean
    Public Alerts As List(Of clsSiteAlert)

    'alerts
    Public EmailAddress As String = ""
    Public EmailGlobalAlso As Boolean
    Public EmailDailyReport As Boolean
    Public EmailDailyReportDetail As Boolean
    Public EmailDailyReportHTML As Boolean
    Public EmailWeeklyReport As Boolean

    Public EmailMonthlyReport As Boolean
    Public EmailNoExceptions As Boolean

    'archive
    Public AutoArchive As Boolean
    Public AutoArchiveDB As Boolean

    Public AutoArchiveDays As Integer
    Public AutoArchiveDaysDB As Integer
    Public AutoArchiveDaysDetailDB As Integer
    Public NoHistory As Boolean


    'chat
    Public ChatJAVAFolder As String = ""

    'live person 'switeched'
    Public ChatOperatorsOnLine As Integer

    'chatpro general
    Public ChatEnabled As Boolean
    Public ChatMaxOperators As Integer
    Public ChatOpeningMessage As String = ""
    Public ChatOnLineMessage As String = ""
    Public ChatOffLineMessage As String = ""
    Public ChatOnLineGraphicPath As String = ""
    Public ChatOffLineGraphicPath As String = ""
    Public ChatInviteGraphicPath As String = ""
    Public ChatInviteCustomGraphicPath As String = ""
    Public ChatInviteJavaScriptPath As String = ""
    Public ChatFraudGraphicPath As String = ""
    Public ChatCallBackGraphicPath As String = ""
    Public ChatInviteLocY As Integer
    Public ChatCreateOpStatusFile As Boolean
    Public ChatDeleteOpStatusFile As Boolean
    ''' <summary>
    ''' Unlike most string fields here, this one has no initializer, so it is Nothing rather than an
    ''' empty string until assigned.
    ''' </summary>
    Public ChatForwardURL As String
    Public ChatNotAnsweredAfter As Integer

    'chatpro 'waiting'
    Public ChatWaitingSecs(2) As Integer
    Public ChatWaitingMsg(2) As String

    'chatpro email
    Public ChatEmailAuto As Boolean
    Public ChatEmailAutoVD As Boolean

    Public ChatEmailVisitorTemplate As String = ""
    Public ChatSaveTranscriptPath As String = ""

    Public ChatSMS As Boolean
    Public ChatLeaveMessageSMS As Boolean

    'chatpro routing
    Public ChatRotate As Boolean

    Public ChatRotateQueue As String = ""

    'chatpro s&s
    Public ChatSurveyPre As String = ""

    Public ChatSurveyPost As String = ""

    Public ChatSurveyPreEnabled As Boolean
    Public ChatSurveyPostEnabled As Boolean
    Public ChatSurveyPostURL As String = ""

    Public ChatScriptPreEnabled As Boolean
    Public ChatScriptPre As String = ""

    Public ChatScriptPostEnabled As Boolean
    Public ChatScriptPost As String = ""

    Public ChatScriptInviteEnabled As Boolean
    Public ChatScriptInvite As String = ""

    Public ChatScriptTransferEnabled As Boolean
    Public ChatScriptTransfer As String = ""

    'chatpro customizing chat
    Public ChatTheme As String = ""
    Public ChatInlineTheme As String = ""
    Public ChatLang As String = ""

    'chatpro chat window settings
    Public ChatPreSelect As String = ""
    Public ChatBackgroundURL As String = ""

    Public ChatWindowHeight As Integer
    Public ChatWindowWidth As Integer

    Public ChatSchedule As String = ""

    Public BusinessHours As String = ""

    Public SettingsPortal As Boolean


    'multiskilling
    Public ChatCustomInvitesXML As String = ""
    ''' <summary>
    ''' Each rule list has a matching XML string field. This class never converts between the two,
    ''' so changing one leaves the other as it was.
    ''' </summary>
    Public ChatCustomInvites As List(Of clsSiteDynamicInvite)
    Public ChatSkillRulesXML As String = ""
    Public ChatSkillRules As List(Of clsSiteChatSkillRule)
    Public ChatSkillRulesQueue As Boolean

    Public ChatTextRulesXML As String = ""

    Public ChatWrapUpXML As String = ""

    Public ChatWrapUpMessage As String = ""
    Public ChatSendToStatus As Integer
    Public ChatSLAWarning As Integer
    Public ChatSLAError As Integer
    Public ChatStorageOption As String = ""

    Public ChatAllowFileUpload As Integer
    Public ChatDisableFileSend As Boolean
    Public ChatRemoveUploadedFile As Integer
    Public ChatRemoveSentFile As Integer
    Public ChatFileTypesFilter As String = ""

    Public ChatNameAsked As Integer
    Public ChatOperatorPreview As Boolean
    Public ChatUseGravatar As Boolean

    Public ChatStyle As Integer
    Public ChatPosition As Integer

    Public ProspectRulesXML As String = ""

    Public ProspectDetection As Boolean

    Public ProspectDetectionRules As List(Of clsSiteProspectRule)

    'administration
    Public AdminContact As String = ""
    Public AdminEmail As String = ""
    Public AdminNotes As String = ""

    Public AdminDate As Date

    'SMS
    Public SMSNumber As String = ""
    Public SMSUser As String = ""
    Public SMSPassword As String = ""

    Public SMSDailySummary As Boolean

    Public SMSSMTP As Boolean

    'Translate
    Public UTranslation As Boolean
    Public UTAccount As String = ""
    Public UTPassword As String = ""
    Public UTDefaultLang As String = ""

    'CoBrowse
    Public CoBrowseActive As Boolean
    Public CoBrowseUser As String = ""
    Public CoBrowsePassword As String = ""

    Public VideoChatActive As Boolean

    Public VideoChatUser As String = ""
    Public VideoChatPassword As String = ""

    Public ProspectAgentActive As Boolean

    Public ProspectAgentUser As String = ""
    Public ProspectAgentUserCode As String = ""
    Public ProspectAgentSendAll As Boolean

    Public VDCustom As Boolean
    Public VDCustomURL As String = ""
    Public VDCustomTitle As String = ""

    Public UploadedFiles As String = ""

    Public TicketingActive As Boolean

    Public TicketCategories As String = ""
    Public TicketFromAddress As String = ""
    Public TicketAssignRulesXML As String = ""
    Public TicketCustomFieldsXML As String = ""

    Public TicketAssignRules As List(Of clsSiteTicketAssignRule)
    ''' <summary>
    ''' This count is kept apart from TicketAssignRules.Count, and this class does not update it
    ''' when the list changes.
    ''' </summary>
    Public TicketAssignRulesNo As Integer

    Public TicketDefaultDueMins As Long
    Public TicketReplyTemplate As String = ""

    Public TicketAllowAttachments As Boolean
    Public TicketUseCaptcha As Boolean

    Public TicketSkin As String = ""
    Public TicketPreSelect As Integer
    Public TicketOpeningMessage As String = ""
    Public TicketAutoResponseMessage As String = ""
    Public TicketResponseCC As String = ""
    Public FormFieldStore As Boolean
    Public PreventBlockChatVisitor As Boolean

    Public SettingsINI As String = ""
    Public SettingsINIVersion As String = ""
    Public SettingsINILastModified As Date
    Public SettingsINILastLoaded As Date

    Public SettingPortalEnabled As Boolean
    Public MaxVisitors As Integer
    Public MaxPageViewsDay As Integer
    Public MaxVisitorsDay As Integer

    Public Sub New()
        ' Under On Error Resume Next a failing statement is skipped and construction goes on. A
        ' field can therefore be left Nothing without the caller seeing an exception.
        On Error Resume Next

        TicketAssignRules = New List(Of clsSiteTicketAssignRule)
        ProspectDetectionRules = New List(Of clsSiteProspectRule)
        ChatSkillRules = New List(Of clsSiteChatSkillRule)
        ChatCustomInvites = New List(Of clsSiteDynamicInvite)

        Exclude = New List(Of String)

        ExcludePages = New List(Of String)
        ExcludeReferers = New List(Of String)

        ExcludeCountries = New List(Of String)

        Alerts = New List(Of clsSiteAlert)
        ' Must come after the lists are created. SetDefaults calls Add on ExcludeReferers and
        ' Alerts, and if those were Nothing the errors would be skipped silently and the defaults
        ' lost.
        SetDefaults()

    End Sub

    ''' <summary>
    ''' Assigns starting values and appends the default referrer words and three alerts. It never
    ''' clears a list, so a second call adds them again, giving eight ExcludeReferers entries and
    ''' six alerts. Fields it does not assign keep their current values.
    ''' </summary>
    Public Sub SetDefaults()
        On Error Resume Next

        EmailWeeklyReport = True

        EmailMonthlyReport = True
        IncludeQuery = True

        ' Assigning False here, and 0 to Level below, only has an effect when SetDefaults runs on
        ' an object that was already changed: it resets those fields.
        HideIPFromClient = False
        WebAccess = True
        WebReferrers = True
        ChatEnabled = True

        ChatDeleteOpStatusFile = True

        ChatInviteLocY = 200

        ChatWindowWidth = 540
        ChatWindowHeight = 430
        ChatWaitingSecs(1) = 10
        ChatWaitingSecs(2) = 30
        ChatNotAnsweredAfter = 90
        ' The HTML tags in this message are stored as literal text.
        ChatOpeningMessage = "Please enter your name and click the <b>Start Chat</b> button to begin.<br />"

        ChatWaitingMsg(1) = "One moment please..."
        ChatWaitingMsg(2) = "We apologize for the delay. A representative will be with you shortly."

        ' The %TIME% token is stored as is; this method does not replace it.
        ChatOffLineMessage = "No operators are available at this time. Operators may only be available during office hours. The time is currently %TIME%."

        ChatOnLineMessage = "Please wait. An operator will be with you shortly."

        ' Comma-separated extensions, with no dots or spaces.
        ChatFileTypesFilter = "pdf,doc,docx,rtf,txt,jpg,gif,bmp,xml"

        ChatSendToStatus = 0
        ' The warning threshold of 20 is below the error threshold of 40.
        ChatSLAWarning = 20
        ChatSLAError = 40

        ChatNameAsked = 0

        ChatStyle = 1

        ' Both values are pipe-separated: ChatTheme has two parts and ChatInlineTheme has seven.
        ChatTheme = "Office365|Office"
        ChatInlineTheme = "clean|Click to Chat Live|Contact Me|Leave A Message|WhosOn Chat|hidden|Request A Callback"

        GMTBiasUseDefault = True

        ChatAllowFileUpload = 2
        ChatRemoveUploadedFile = 30

        HomePage = "index.htm"

        ' Now.Date drops the time of day, so the expiry falls at midnight 30 days after the day
        ' the defaults are set, whatever the time of the call.
        DemoExpires = Now.Date.AddDays(30)
        SMSSMTP = True

        ExcludeReferers.Add("sex")
        ExcludeReferers.Add("porn")
        ExcludeReferers.Add("poker")
        ExcludeReferers.Add("viagra")

        ChatOnLineGraphicPath = "onlinelink.gif"
        ChatOffLineGraphicPath = "offlinelink.gif"
        ChatInviteGraphicPath = "invite.gif"
        ChatInviteCustomGraphicPath = "invitecustom.gif"
        ChatFraudGraphicPath = "warning.gif"
        ChatInviteJavaScriptPath = ""

        ' Three separate retention periods: 60 days for AutoArchive, 95 for the database and 35
        ' for database detail.
        AutoArchiveDays = 60
        AutoArchiveDaysDB = 95
        AutoArchiveDaysDetailDB = 35
        AutoArchiveDB = True

        Level = 0

        MaxVisitors = 1000

        ' 1440 minutes is 24 hours (24 × 60).
        TicketDefaultDueMins = 1440
        TicketUseCaptcha = True
        TicketSkin = "Windows7"

        ' The daily caps are set only when the server auth string equals "PSLHOSTED". Otherwise
        ' MaxPageViewsDay and MaxVisitorsDay stay 0 on a new object, or keep their earlier values
        ' on a repeated call.
        If ThisServer.VelraRioServerAuthString = "PSLHOSTED" Then
            MaxPageViewsDay = 15000
            MaxVisitorsDay = 10000
        End If

        ' Alert 1 is marked Paid, with two page patterns that contain "*". Its Cost of 0.1 is
        ' stored as the nearest Single value.
        Dim saAlert As New clsSiteAlert
        saAlert.AlertNo = 1
        saAlert.Name = "Google Adwords"
        saAlert.EnginesAll = True
        saAlert.Colour = 12648447
        saAlert.Icon = 4
        saAlert.Paid = True
        saAlert.Cost = 0.1
        saAlert.Pages.Add("*source=adwords")
        saAlert.Pages.Add("*gclid=*")
        Alerts.Add(saAlert)

        ' Alert 2 sets EnginesAll to False and lists one engine entry.
        Dim saAlert2 As New clsSiteAlert
        saAlert2.AlertNo = 2
        saAlert2.Name = "Google Free"
        saAlert2.EnginesAll = False
        saAlert2.Colour = 12648384
        saAlert2.Icon = 2
        saAlert2.Engines.Add(".google.")
        Alerts.Add(saAlert2)


        ' Alert 3 is added last and sets only EnginesAll, so its DNS, word, engine and page lists
        ' stay empty.
        Dim saAlert3 As New clsSiteAlert
        saAlert3.AlertNo = 3
        saAlert3.Name = "Default (All Other Visitors)"
        saAlert3.EnginesAll = True
        Alerts.Add(saAlert3)

    End Sub

End Class
End Namespace
