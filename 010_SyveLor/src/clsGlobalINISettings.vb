Option Compare Text

Imports System.Web
Imports Newtonsoft.Json
Imports SyveLor

Namespace SyveLor
''' <summary>
''' Global server settings. Holds defaults, an XML form for storage and an import from key=value INI
''' text. The XML and INI paths use different key names and cover different sets of fields.
''' </summary>
Public Class clsGlobalINISettings

    ''' <summary>
    ''' The initializers give the values an object holds before the constructor runs. Where
    ''' SetDefaults assigns the same field, as it does here with 10, that assignment is the value in
    ''' force after construction.
    ''' </summary>
    Public InactivityMins As Integer = 10
    Public ReverseDNS As Boolean = True
    Public DNSUseExternal As Boolean
    Public DNSServer As String = ""
    Public NoSpiders As Boolean
    Public EmailMailServer As String = ""
    Public EmailUserName As String = ""
    Public EmailPassword As String = ""
    Public EmailSendTo As String = ""
    Public EmailFrom As String = ""
    ''' <summary>
    ''' EmailEvery and EmailDailyReport are filled only from the INI keys EMAILEVERY and
    ''' EMAILDAILYREPORT. After construction they are 0 and False unless INI text sets them.
    ''' </summary>
    Public EmailEvery As Integer
    Public EmailSubject As String = ""
    Public EmailDailyReport As Boolean
    Public EmailUseSecure As Boolean
    Public EmailServerPort As Integer
    Public EmailOverrideFrom As Boolean
    ''' <summary>
    ''' EmailAllowUserReplyTo is carried only by the XML property. SetINIValue has no case for it,
    ''' so INI text cannot change it.
    ''' </summary>
    Public EmailAllowUserReplyTo As Boolean
    ''' <summary>
    ''' This field and the three Office365 fields below it are read and written only through XML. No
    ''' INI key fills any of the four.
    ''' </summary>
    Public EmailOffice365 As Boolean
    Public EmailOffice365UserName As String = ""
    Public EmailOffice365Password As String = ""
    Public EmailOffice365URL As String = ""
    Public WebChartsURL As String = ""
    Public WebUserName As String = "Admin"
    ''' <summary>
    ''' WebUserSalt is written to XML with plain Append and read back with False as Extract's last
    ''' argument. WebPassword, next to it, uses the password pair.
    ''' </summary>
    Public WebUserSalt As String = ""
    Public WebPassword As String = ""
    Public WebSetupEmail As String = ""
    Public WebSetupEmailFile As String = ""
    ''' <summary>
    ''' Neither the XML property nor SetINIValue names ProxyServer or ProxyPort. These two fields
    ''' change only by direct assignment from outside this class.
    ''' </summary>
    Public ProxyServer As String = ""
    Public ProxyPort As Integer
    Public SQLServerName As String = ""
    Public SQLNTAuth As Boolean
    ''' <summary>
    ''' SQLDisableMaint is carried only by XML and has no INI key. SetDefaults does not touch it, so
    ''' it starts False.
    ''' </summary>
    Public SQLDisableMaint As Boolean
    Public SMSUserName As String = ""
    Public SMSPassword As String = ""
    Public UTCBias As Integer
    Public UTCBiasUseSystem As Boolean = True
    Public ChatExternalIP As String = ""
    Public ChatServer As Boolean = True
    ''' <summary>
    ''' SetDefaults assigns 8010 again from the constructor. Changing only this initializer has no
    ''' effect on a newly constructed object, because the value in SetDefaults is what stays.
    ''' </summary>
    Public ChatPort As Integer = 8010
    Public ChatBindTo As String = ""
    Public ChatClientConnect As Boolean = True
    ''' <summary>
    ''' As with ChatPort, SetDefaults reassigns 8011, so the default lives there and not in this
    ''' initializer.
    ''' </summary>
    Public ChatClientPort As Integer = 8011
    Public ChatClientBindTo As String = ""
    Public ChatPassword As String = ""
    Public ChatFirstMessage As String = ""
    Public ChatBusyMessage As String = ""
    ''' <summary>
    ''' The initializer leaves this False, but the constructor's SetDefaults call sets it to True.
    ''' </summary>
    Public ChatClientSendLocalSettings As Boolean
    ''' <summary>
    ''' The field starts at 0 here and holds 15 after construction, because SetDefaults sets it.
    ''' </summary>
    Public ChatTimeOutMins As Integer
    Public ChatBlockForMins As Integer
    ''' <summary>
    ''' ChatSentimentEnabled has no INI key. Only the XML property and SetDefaults change it.
    ''' </summary>
    Public ChatSentimentEnabled As Boolean = True
    ''' <summary>
    ''' SetDefaults builds ChatURL from GWExternal. Afterwards it is stored and loaded as plain text
    ''' and is not rebuilt when GWExternal changes.
    ''' </summary>
    Public ChatURL As String = ""
    Public ChatDOSBlock As Integer
    Public ClientVisitorSendCap As Integer
    Public NewChatURL As String = ""
    Public ChatLog As Boolean
    Public ChatPublicKey As String = ""
    Public ChatDontQueue As Boolean
    Public SleepMode As Boolean
    ''' <summary>
    ''' From INI, SleepStart and SleepEnd pass through VTimeValue before being stored. From XML, the
    ''' Date fields are handed straight to Extract.
    ''' </summary>
    Public SleepStart As Date
    Public SleepEnd As Date
    Public ExpiredSubscriptionMessage As String = ""
    Public NETVersion As Integer
    Public UTranslation As Boolean
    Public UTAccount As String = ""
    Public UTPassword As String = ""
    Public UTDefaultLang As String = ""
    Public RightToLeft As Boolean
    Public ThemeFontSize As Integer
    Public Theme As Integer
    Public AskExit As Boolean
    Public GWLog As Boolean
    Public GWBind As String = ""
    ''' <summary>
    ''' After construction GWPort is 8080 and GWPortSSL is 8443. Both come from SetDefaults, since
    ''' these fields have no initializer.
    ''' </summary>
    Public GWPort As Integer
    Public GWPortSSL As Integer
    Public GWExternal As String = ""
    Public GWMaxGif As Integer
    Public GWSSLStore As String = ""
    Public GWSSLSubject As String = ""
    Public GWSSLPFXFile As String = ""
    ''' <summary>
    ''' Starts as Nothing rather than "", and SetDefaults does not change it.
    ''' </summary>
    Public GWSSLStorePW As String
    Public GWServerPort As Integer
    Public GWServerBind As String = ""
    ''' <summary>
    ''' GWMaxAge becomes 3600 in SetDefaults. XML carries it as GWMaxAge and INI carries it as
    ''' GWMAXAGE.
    ''' </summary>
    Public GWMaxAge As Integer
    Public GWDisablePages As Boolean
    ''' <summary>
    ''' MaxPageViewsSingleVisit is set to 500 only by SetDefaults. Neither XML nor INI text carries
    ''' it, so that default is the only value this class gives it.
    ''' </summary>
    Public MaxPageViewsSingleVisit As Integer
    ''' <summary>
    ''' MaxClientVisitors becomes 250 in SetDefaults and can then be replaced from XML or from the
    ''' INI key MAXCLIENTVISITORS.
    ''' </summary>
    Public MaxClientVisitors As Integer
    Public NoAutoBlackList As Boolean
    Public Ticketing As Boolean
    Public RecentChatsMax As Integer
    Public TicketingEmail2DB As Boolean
    Public TicketingWebServicesURL As String = ""
    Public SettingsPortalURL As String = ""
    Public ApiURL As String = ""
    Public AnonIPAddress As Boolean
    Public ClientChatListCustom As Boolean
    Public ClientChatListColumns As String = ""
    Public AllowChangePassword As Boolean
    ''' <summary>
    ''' Only the ALLOWCHANGEPASSWORD case in SetINIValue sets this flag. Neither SetDefaults nor the
    ''' XML setter resets it, so once True it stays True for the life of the object.
    ''' </summary>
    Public AllowChangePasswordSet As Boolean
    ''' <summary>
    ''' Nothing in this class assigns LDAPAllowed. Its only use here is the check at the end of
    ''' SetDefaults, so it has to be set before SetDefaults runs for that check to see it.
    ''' </summary>
    Public LDAPAllowed As Boolean
    Public LDAPEnabled As Boolean
    Public LDAPServer As String = ""
    Public LDAPBaseDN As String = ""
    Public LDAPUsername As String = ""
    Public LDAPPassword As String = ""
    Public LDAPNestedGroups As Boolean
    Public LDAPAuthOnlyGroupDN As String = ""
    Public AlwaysAskForPassword As Boolean
    Public PreventChatTextCopy As Boolean
    Public NoEncryptionAllowed As Boolean
    Public HideVisitors As Boolean
    Public DisableChatEvents As Boolean
    ''' <summary>
    ''' DefaultArraySize becomes 5000 in SetDefaults. INI text can replace it through
    ''' DEFAULTARRAYSIZE.
    ''' </summary>
    Public DefaultArraySize As Integer
    Public ChatDefaultTranscriptTemplate As String = ""
    ''' <summary>
    ''' TimeZone is carried only by XML. No INI key fills it.
    ''' </summary>
    Public TimeZone As String = ""
    Public SerialNumber As String = ""
    Public RegisteredEmail As String = ""
    Public RegisteredUser As String = ""
    Public UnlockCode As String = ""
    Public IgnoreGifs As Boolean
    Public TwilioEnabled As Boolean
    Public TwilioSID As String = ""
    Public TwilioToken As String = ""
    Public TwilioDefaultPhone As String = ""
    ''' <summary>
    ''' The three AutoDiscover fields are XML-only. The password among them uses the AppendPassword
    ''' and Extract True pair.
    ''' </summary>
    Public AutoDiscoverServer As String = ""
    Public AutoDiscoverAdminUserName As String = ""
    Public AutoDiscoverAdminPassword As String = ""
    ''' <summary>
    ''' TLSProxyServerStart and TLSProxyClientPort have no INI keys. SetDefaults gives them True and
    ''' 9011, and XML can replace both.
    ''' </summary>
    Public TLSProxyServerStart As Boolean
    Public TLSProxyClientPort As Integer
    ''' <summary>
    ''' Holds the text last given to INIData. It is assigned before parsing begins, so text whose
    ''' parse stops on an exception still counts as seen, and passing the same text again returns at
    ''' once without another attempt.
    ''' </summary>
    Private strINIData As String = ""

    ''' <summary>
    ''' Holds the last text produced by the XML getter. Nothing else in this class writes to it.
    ''' </summary>
    Private strXMLData As String = ""

    ''' <summary>
    ''' Field initializers run before this call, so SetDefaults overrides them. WebPassword stays
    ''' "", so no admin web password is built in.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Resets only the fields assigned here. Fields not named, such as EmailServerPort, ProxyPort
    ''' and SleepStart, keep their current values when this is called on an object already in use.
    ''' </summary>
    Public Sub SetDefaults()
        ' Any assignment below that raises an error is skipped and the rest still run, so the
        ' defaults may end up only partly applied.
        On Error Resume Next

        ReverseDNS = True
        InactivityMins = 10
        WebUserName = "Admin"
        WebPassword = ""
        UTDefaultLang = "en"
        Theme = 2
        ' ChatTimeOutMins becomes 15 here, while its field initializer gives no value. The same
        ' holds for MaxPageViewsSingleVisit, MaxClientVisitors and ChatDOSBlock below.
        ChatTimeOutMins = 15
        MaxPageViewsSingleVisit = 500
        MaxClientVisitors = 250
        ChatDOSBlock = 50
        ' AppTitle is read at the time of this call. The subject is fixed text from then on, and a
        ' later change to AppTitle does not reach it until SetDefaults runs again.
        EmailSubject = "Message From " & AppTitle
        ' Copies RegisteredEmail as it is at this moment. From the constructor that is still "",
        ' and later changes to RegisteredEmail are not carried over.
        EmailSendTo = RegisteredEmail
        SQLNTAuth = True
        ' Together with SQLNTAuth set to True just above, "(local)" is the database setting a
        ' fresh object carries until XML or INI text replaces it.
        SQLServerName = "(local)"
        UTCBiasUseSystem = True
        ChatClientConnect = True
        ChatServer = True
        ChatPort = 8010

        ' The defaults for ChatPort, ChatClientPort and GWServerPort run one after another: 8010,
        ' 8011 and 8012.
        ChatClientPort = 8011
        GWServerPort = 8012

        ' TLSProxyClientPort has no field initializer, so 9011 comes only from here.
        TLSProxyClientPort = 9011
        TLSProxyServerStart = True

        ' This message is stored as-is. Of the text fields, the INI path runs only the two chat
        ' messages, the public key and the expired-subscription text through DECODELine; XML
        ' loading passes this text straight to Extract.
        ChatFirstMessage = "Please wait. An operator will be with you shortly."
        ' %TIME% is stored as literal text. This class never replaces it.
        ChatBusyMessage = "No operators are available at this time. Operators may only be available during office hours. The time is currently %TIME%."
        ' The default chat password is this machine's name, so it differs from host to host.
        ChatPassword = System.Environment.MachineName
        ' The value is in minutes, and 1440 is 24 × 60.
        ChatBlockForMins = 1440 '1 day
        ChatClientSendLocalSettings = True
        ChatSentimentEnabled = True
        ' Setting AllowChangePassword here does not touch AllowChangePasswordSet, which records
        ' only an explicit INI value.
        AllowChangePassword = True
        AlwaysAskForPassword = False
        PreventChatTextCopy = False
        ' %CONTACT% and %DOMAIN% stay as literal placeholders. AppTitle is joined in when this
        ' line runs. The text holds the greeting, a blank line, the body and a closing CRLF.
        ExpiredSubscriptionMessage = "Dear %CONTACT%," & vbCrLf & vbCrLf & "Your " & AppTitle & " subscription for domain %DOMAIN% has expired. If you would like to continue using the service, please visit our web site to order." & vbCrLf
        HideVisitors = False
        DisableChatEvents = False
        DefaultArraySize = 5000

        ' GWExternal must be assigned before the URL lines below, because they join its current
        ' value into their text. Moving this line after them would build the URLs from whatever
        ' GWExternal held before.
        GWExternal = "localhost"
        GWPort = 8080
        GWPortSSL = 8443
        GWMaxGif = 35000
        GWLog = False
        GWMaxAge = 3600
        ' GWServerPort is also set to 8012 above. Both lines must change together, or the later
        ' one wins.
        GWServerPort = 8012

        ChatURL = "http://" & GWExternal & "/chat/chatstart.htm"
        NewChatURL = Replace(ChatURL, "/chat/chatstart.htm", "/newchat/", 1, -1, vbTextCompare)

        ' These URLs are built only here. Loading a different GWExternal from XML or INI
        ' afterwards leaves them unchanged.
        SettingsPortalURL = "http://" & GWExternal & "/settings/"
        WebChartsURL = "http://" & GWExternal & "/whosoncharts/"
        ApiURL = "http://" & GWExternal & "/api/"
        ' This copies the value WebChartsURL has just received, so by default both fields hold the
        ' same address. Later changes to either are independent.
        TicketingWebServicesURL = WebChartsURL

        ' %DOMAIN%, %EXTERNALIP%, %AUTHENTICATIONSTRING%, %USERNAME% and %PASSWORD% are kept as
        ' literal text. This class never replaces them.
        WebSetupEmail = AppTitle & " live chat is now active for the site %DOMAIN%." & vbCrLf & vbCrLf &
            "Please download and install the WhosOn Client from:" & vbCrLf &
            "http://www.livechatvendor.example/download" & vbCrLf & vbCrLf &
            "Your Client connection details are:" & vbCrLf & vbCrLf &
            "WhosOn Server:         %EXTERNALIP%" & vbCrLf &
            "Authentication String: %AUTHENTICATIONSTRING%" & vbCrLf &
            "User Name:             %USERNAME%" & vbCrLf &
            "Temporary Password:    %PASSWORD%" & vbCrLf

        ' Keeps LDAP off unless it is allowed. This check runs only in SetDefaults. Values later
        ' read from XML or INI are not checked against LDAPAllowed.
        If LDAPAllowed = False And LDAPEnabled = True Then
            LDAPEnabled = False
        End If
    End Sub

#Region "XML Settings"
    ''' <summary>
    ''' Builds a new document on every read. Element names here must match those in the setter, and
    ''' several differ from the field names (SerialNo, UnLockCode, EmailOffice365Username). Fields
    ''' not written here, such as Theme, UTDefaultLang, DefaultArraySize, ChatDontQueue and
    ''' EmailEvery, do not survive a round trip through XML. A new setting needs a line in both the
    ''' getter and the setter.
    ''' </summary>
    Public Property XML As String
        Get
            ' Each read creates a new clsXML, so the text reflects the field values at the moment
            ' of the read.
            Dim XMLData As New clsXML
            ' The header and the Settings section opened below come before all Append calls, and
            ' XMLSectionEnd closes the section after the last one.
            XMLData.XMLAddHeader()

            XMLData.XMLSectionStart("Settings")

            ' The setter's Extract list follows this same order, which makes a missing pair easy
            ' to spot when a setting is added.
            XMLData.Append(SerialNumber, "SerialNo")
            XMLData.Append(RegisteredUser, "RegisteredUser")
            XMLData.Append(RegisteredEmail, "RegisteredEmail")
            XMLData.Append(UnlockCode, "UnLockCode")

            ' Integer and Boolean fields go to Append without extra arguments, just as the setter
            ' passes them to Extract with no flags.
            XMLData.Append(InactivityMins, "InactivityMins")
            XMLData.Append(ReverseDNS, "ReverseDNS")
            XMLData.Append(DNSUseExternal, "DNSUseExternal")
            XMLData.Append(DNSServer, "DNSServer")
            XMLData.Append(NoAutoBlackList, "NoAutoBlackList")
            XMLData.Append(AnonIPAddress, "AnonIPAddress")

            XMLData.Append(WebChartsURL, "WebChartsURL")
            XMLData.Append(WebSetupEmail, "WebSetupEmail")
            XMLData.Append(WebSetupEmailFile, "WebSetupEmailFile")

            XMLData.Append(WebUserName, "WebUserName")
            ' Secrets are written with AppendPassword and read back with Extract's last argument
            ' set to True. For each such element the writer and reader must be changed together.
            XMLData.AppendPassword(WebPassword, "WebPassword")
            XMLData.Append(WebUserSalt, "WebUserSalt")

            XMLData.Append(NoSpiders, "NoSpiders")

            XMLData.Append(EmailMailServer, "EmailMailServer")
            XMLData.Append(EmailUserName, "EmailUserName")
            XMLData.AppendPassword(EmailPassword, "EmailPassword")
            XMLData.Append(EmailSendTo, "EmailSendTo")
            XMLData.Append(EmailFrom, "EmailFrom")
            XMLData.Append(EmailSubject, "EmailSubject")
            ' EmailServerPort has no default. It is written as 0 unless XML or INI text has set
            ' it.
            XMLData.Append(EmailServerPort, "EmailServerPort")
            XMLData.Append(EmailUseSecure, "EmailUseSecure")
            XMLData.Append(EmailOverrideFrom, "EmailOverrideFrom")
            XMLData.Append(EmailOffice365, "EmailOffice365")
            XMLData.Append(EmailOffice365UserName, "EmailOffice365Username")
            XMLData.AppendPassword(EmailOffice365Password, "EmailOffice365Password")
            XMLData.Append(EmailOffice365URL, "EmailOffice365URL")

            XMLData.Append(SQLServerName, "SQLServerName")
            XMLData.Append(SQLNTAuth, "SQLNTAuth")

            XMLData.Append(SMSUserName, "SMSUserName")
            XMLData.AppendPassword(SMSPassword, "SMSPassword")

            XMLData.Append(TwilioEnabled, "TwilioEnabled")
            XMLData.Append(TwilioSID, "TwilioSID")
            XMLData.AppendPassword(TwilioToken, "TwilioToken")
            XMLData.Append(TwilioDefaultPhone, "TwilioDefaultPhone")

            XMLData.Append(UTCBias, "UTCBias")
            XMLData.Append(UTCBiasUseSystem, "UTCBiasUseSystem")
            XMLData.Append(TimeZone, "TimeZone")

            XMLData.Append(ChatServer, "ChatServer")
            XMLData.Append(ChatClientConnect, "ChatClientConnect")
            XMLData.Append(ChatPort, "ChatPort")
            XMLData.Append(ChatBindTo, "ChatBindTo")
            XMLData.Append(ChatClientBindTo, "ChatClientBindTo")

            XMLData.Append(ChatClientSendLocalSettings, "ChatClientSendLocalSettings")
            XMLData.Append(ChatClientPort, "ChatClientPort")
            XMLData.Append(ChatFirstMessage, "ChatFirstMessage")
            XMLData.Append(ChatBusyMessage, "ChatBusyMessage")
            ' ChatPassword is written with Append and read back with False as Extract's last
            ' argument. Unlike the secrets above, it is not on the AppendPassword path, and the
            ' pair must stay matched.
            XMLData.Append(ChatPassword, "ChatPassword")
            XMLData.Append(AllowChangePassword, "AllowChangePassword")
            XMLData.Append(AlwaysAskForPassword, "AlwaysAskForPassword")
            XMLData.Append(PreventChatTextCopy, "PreventChatTextCopy")
            XMLData.Append(HideVisitors, "HideVisitors")
            XMLData.Append(DisableChatEvents, "DisableChatEvents")

            XMLData.Append(LDAPEnabled, "LDAPEnabled")
            XMLData.Append(LDAPServer, "LDAPServer")
            XMLData.Append(LDAPUsername, "LDAPUsername")
            XMLData.AppendPassword(LDAPPassword, "LDAPPassword")
            XMLData.Append(LDAPBaseDN, "LDAPBaseDN")
            XMLData.Append(LDAPNestedGroups, "LDAPNestedGroups")
            XMLData.Append(LDAPAuthOnlyGroupDN, "LDAPAuthOnlyGroupDN")

            ' ChatURL and NewChatURL are saved as stored text. Loading them back restores these
            ' exact strings rather than building new ones from GWExternal.
            XMLData.Append(ChatURL, "ChatURL")
            XMLData.Append(NewChatURL, "NewChatURL")
            XMLData.Append(ChatLog, "ChatLog")
            XMLData.Append(ChatExternalIP, "ChatExternalIP")
            XMLData.Append(ChatTimeOutMins, "ChatTimeOutMins")
            XMLData.Append(ChatDOSBlock, "ChatDOSBlock")
            XMLData.Append(ChatBlockForMins, "ChatBlockForMins")

            XMLData.Append(ChatPublicKey, "ChatPublicKey")

            XMLData.Append(ClientChatListCustom, "ClientChatListCustom")
            XMLData.Append(ClientChatListColumns, "ClientChatListColumns")

            XMLData.Append(MaxClientVisitors, "MaxClientVisitors")

            XMLData.Append(SleepMode, "SleepMode")
            ' SleepStart and SleepEnd are Date fields and are written with Append like the other
            ' non-string values.
            XMLData.Append(SleepStart, "SleepStart")
            XMLData.Append(SleepEnd, "SleepEnd")

            XMLData.Append(ExpiredSubscriptionMessage, "ExpiredSubscriptionMessage")

            XMLData.Append(UTranslation, "UTranslation")
            XMLData.Append(UTAccount, "UTAccount")
            XMLData.AppendPassword(UTPassword, "UTPassword")

            XMLData.Append(Ticketing, "Ticketing")
            XMLData.Append(TicketingEmail2DB, "TicketingEmail2DB")
            XMLData.Append(TicketingWebServicesURL, "TicketingWebServicesURL")
            XMLData.Append(SettingsPortalURL, "SettingsPortalURL")
            XMLData.Append(ApiURL, "ApiURL")

            XMLData.Append(GWLog, "GWLog")
            XMLData.Append(GWBind, "GWBind")
            XMLData.Append(GWPort, "GWPort")
            XMLData.Append(GWPortSSL, "GWPortSSL")
            XMLData.Append(GWExternal, "GWExternal")
            XMLData.Append(GWMaxGif, "GWMaxGif")
            XMLData.Append(GWSSLStore, "GWSSLStore")
            XMLData.Append(GWSSLSubject, "GWSSLSubject")
            XMLData.Append(GWSSLPFXFile, "GWSSLPFXFile")
            ' GWSSLStorePW is the only string field that may still be Nothing when it reaches
            ' AppendPassword.
            XMLData.AppendPassword(GWSSLStorePW, "GWSSLStorePW")
            XMLData.Append(GWServerPort, "GWServerPort")
            XMLData.Append(GWServerBind, "GWServerBind")
            XMLData.Append(GWDisablePages, "GWDisablePages")
            XMLData.Append(GWMaxAge, "GWMaxAge")

            XMLData.Append(AnonIPAddress, "AnonIPAddress")

            XMLData.Append(AutoDiscoverServer, "AutoDiscoverServer")
            XMLData.Append(AutoDiscoverAdminUserName, "AutoDiscoverAdminUserName")
            XMLData.AppendPassword(AutoDiscoverAdminPassword, "AutoDiscoverAdminPassword")

            XMLData.Append(TLSProxyServerStart, "TLSProxyServerStart")
            XMLData.Append(TLSProxyClientPort, "TLSProxyClientPort")
            ' EmailAllowUserReplyTo, ChatSentimentEnabled and SQLDisableMaint come at the end of
            ' the list. For all three, XML is the only way in or out.
            XMLData.Append(EmailAllowUserReplyTo, "EmailAllowUserReplyTo")

            XMLData.Append(ChatSentimentEnabled, "ChatSentimentEnabled")

            XMLData.Append(SQLDisableMaint, "SQLDisableMaint")

            XMLData.XMLSectionEnd("Settings")

            ' Reading this property also stores the result in strXMLData.
            strXMLData = XMLData.GetXML

            Return strXMLData
        End Get
        Set(ByVal value As String)
            ' The setter does not call SetDefaults. Fields not extracted below keep whatever
            ' values they had before.
            Dim XMLData As New clsXML With {
                .XML = value
            }
            ' String fields pass two flags to Extract. In every call here the third argument is
            ' False, and the fourth is True only for the nine elements the getter writes with
            ' AppendPassword.
            XMLData.Extract(SerialNumber, "SerialNo", False, False)
            XMLData.Extract(RegisteredUser, "RegisteredUser", False, False)
            XMLData.Extract(RegisteredEmail, "RegisteredEmail", False, False)
            XMLData.Extract(UnlockCode, "UnLockCode", False, False)

            ' Non-string fields are extracted with only a target and an element name, matching the
            ' plain Append calls in the getter.
            XMLData.Extract(InactivityMins, "InactivityMins")
            XMLData.Extract(ReverseDNS, "ReverseDNS")
            XMLData.Extract(DNSUseExternal, "DNSUseExternal")
            XMLData.Extract(DNSServer, "DNSServer", False, False)
            XMLData.Extract(NoAutoBlackList, "NoAutoBlackList")
            XMLData.Extract(AnonIPAddress, "AnonIPAddress")
            XMLData.Extract(WebChartsURL, "WebChartsURL", False, False)
            XMLData.Extract(WebSetupEmail, "WebSetupEmail", False, False)
            XMLData.Extract(WebSetupEmailFile, "WebSetupEmailFile", False, False)

            XMLData.Extract(WebUserName, "WebUserName", False, False)
            ' WebPassword is read with the password flag set, to match AppendPassword in the
            ' getter.
            XMLData.Extract(WebPassword, "WebPassword", False, True)
            XMLData.Extract(WebUserSalt, "WebUserSalt", False, False)

            XMLData.Extract(NoSpiders, "NoSpiders")

            XMLData.Extract(EmailMailServer, "EmailMailServer", False, False)
            XMLData.Extract(EmailUserName, "EmailUserName", False, False)
            XMLData.Extract(EmailPassword, "EmailPassword", False, True)
            XMLData.Extract(EmailSendTo, "EmailSendTo", False, False)
            XMLData.Extract(EmailFrom, "EmailFrom", False, False)
            XMLData.Extract(EmailSubject, "EmailSubject", False, False)
            XMLData.Extract(EmailServerPort, "EmailServerPort")
            XMLData.Extract(EmailUseSecure, "EmailUseSecure")
            XMLData.Extract(EmailOverrideFrom, "EmailOverrideFrom")
            XMLData.Extract(EmailOffice365, "EmailOffice365")
            XMLData.Extract(EmailOffice365UserName, "EmailOffice365Username", False, False)
            XMLData.Extract(EmailOffice365Password, "EmailOffice365Password", False, True)
            XMLData.Extract(EmailOffice365URL, "EmailOffice365URL", False, False)

            XMLData.Extract(SQLServerName, "SQLServerName", False, False)
            XMLData.Extract(SQLNTAuth, "SQLNTAuth")

            XMLData.Extract(SMSUserName, "SMSUserName", False, False)
            XMLData.Extract(SMSPassword, "SMSPassword", False, True)

            XMLData.Extract(TwilioEnabled, "TwilioEnabled")
            XMLData.Extract(TwilioSID, "TwilioSID", False, False)
            XMLData.Extract(TwilioToken, "TwilioToken", False, True)
            XMLData.Extract(TwilioDefaultPhone, "TwilioDefaultPhone", False, False)

            XMLData.Extract(UTCBias, "UTCBias")
            XMLData.Extract(UTCBiasUseSystem, "UTCBiasUseSystem")
            XMLData.Extract(TimeZone, "TimeZone", False, False)

            ' ChatServer and ChatClientConnect are loaded like any other Boolean. Whatever XML
            ' gives replaces the True that SetDefaults set.
            XMLData.Extract(ChatServer, "ChatServer")
            XMLData.Extract(ChatClientConnect, "ChatClientConnect")
            XMLData.Extract(ChatPort, "ChatPort")
            XMLData.Extract(ChatBindTo, "ChatBindTo", False, False)
            XMLData.Extract(ChatClientBindTo, "ChatClientBindTo", False, False)
            XMLData.Extract(ChatClientSendLocalSettings, "ChatClientSendLocalSettings")
            XMLData.Extract(ChatClientPort, "ChatClientPort")
            XMLData.Extract(ChatFirstMessage, "ChatFirstMessage", False, False)
            XMLData.Extract(ChatBusyMessage, "ChatBusyMessage", False, False)
            XMLData.Extract(ChatPassword, "ChatPassword", False, False)
            XMLData.Extract(AllowChangePassword, "AllowChangePassword")
            XMLData.Extract(AlwaysAskForPassword, "AlwaysAskForPassword")
            XMLData.Extract(PreventChatTextCopy, "PreventChatTextCopy")
            XMLData.Extract(HideVisitors, "HideVisitors")
            XMLData.Extract(DisableChatEvents, "DisableChatEvents")

            XMLData.Extract(LDAPEnabled, "LDAPEnabled")
            XMLData.Extract(LDAPServer, "LDAPServer", False, False)
            XMLData.Extract(LDAPUsername, "LDAPUsername", False, False)
            XMLData.Extract(LDAPPassword, "LDAPPassword", False, True)
            XMLData.Extract(LDAPBaseDN, "LDAPBaseDN", False, False)
            XMLData.Extract(LDAPNestedGroups, "LDAPNestedGroups")
            XMLData.Extract(LDAPAuthOnlyGroupDN, "LDAPAuthOnlyGroupDN", False, False)

            ' These URLs replace the ones SetDefaults built from GWExternal, so after loading they
            ' may point somewhere other than the GWExternal that is extracted later.
            XMLData.Extract(ChatURL, "ChatURL", False, False)
            XMLData.Extract(NewChatURL, "NewChatURL", False, False)
            XMLData.Extract(ChatLog, "ChatLog")
            XMLData.Extract(ChatExternalIP, "ChatExternalIP", False, False)
            XMLData.Extract(ChatTimeOutMins, "ChatTimeOutMins")
            XMLData.Extract(ChatDOSBlock, "ChatDOSBlock")
            XMLData.Extract(ChatBlockForMins, "ChatBlockForMins")
            XMLData.Extract(ChatPublicKey, "ChatPublicKey", False, False)

            XMLData.Extract(ClientChatListCustom, "ClientChatListCustom")
            XMLData.Extract(ClientChatListColumns, "ClientChatListColumns", False, False)

            XMLData.Extract(MaxClientVisitors, "MaxClientVisitors")

            XMLData.Extract(SleepMode, "SleepMode")
            ' SleepStart and SleepEnd are read into Date fields. SetDefaults never sets them, so
            ' without these elements they keep their earlier values.
            XMLData.Extract(SleepStart, "SleepStart")
            XMLData.Extract(SleepEnd, "SleepEnd")

            XMLData.Extract(ExpiredSubscriptionMessage, "ExpiredSubscriptionMessage", False, False)

            XMLData.Extract(UTranslation, "UTranslation")
            XMLData.Extract(UTAccount, "UTAccount", False, False)
            XMLData.Extract(UTPassword, "UTPassword", False, True)

            XMLData.Extract(Ticketing, "Ticketing")
            XMLData.Extract(TicketingEmail2DB, "TicketingEmail2DB")
            XMLData.Extract(TicketingWebServicesURL, "TicketingWebServicesURL", False, False)
            XMLData.Extract(SettingsPortalURL, "SettingsPortalURL", False, False)
            XMLData.Extract(ApiURL, "ApiURL", False, False)

            XMLData.Extract(GWLog, "GWLog")
            XMLData.Extract(GWBind, "GWBind", False, False)
            XMLData.Extract(GWPort, "GWPort")
            XMLData.Extract(GWPortSSL, "GWPortSSL")
            XMLData.Extract(GWExternal, "GWExternal", False, False)
            XMLData.Extract(GWMaxGif, "GWMaxGif")
            XMLData.Extract(GWSSLStore, "GWSSLStore", False, False)
            XMLData.Extract(GWSSLSubject, "GWSSLSubject", False, False)
            XMLData.Extract(GWSSLPFXFile, "GWSSLPFXFile", False, False)
            ' GWSSLStorePW uses the password flag, to match its AppendPassword line in the getter.
            XMLData.Extract(GWSSLStorePW, "GWSSLStorePW", False, True)
            XMLData.Extract(GWServerPort, "GWServerPort")
            XMLData.Extract(GWServerBind, "GWServerBind", False, False)
            XMLData.Extract(GWDisablePages, "GWDisablePages")
            XMLData.Extract(GWMaxAge, "GWMaxAge")

            XMLData.Extract(AnonIPAddress, "AnonIPAddress")

            XMLData.Extract(AutoDiscoverServer, "AutoDiscoverServer", False, False)
            XMLData.Extract(AutoDiscoverAdminUserName, "AutoDiscoverAdminUserName", False, False)
            XMLData.Extract(AutoDiscoverAdminPassword, "AutoDiscoverAdminPassword", False, True)

            XMLData.Extract(TLSProxyServerStart, "TLSProxyServerStart")
            XMLData.Extract(TLSProxyClientPort, "TLSProxyClientPort")
            XMLData.Extract(EmailAllowUserReplyTo, "EmailAllowUserReplyTo")

            XMLData.Extract(ChatSentimentEnabled, "ChatSentimentEnabled")
            ' This is the last extraction. Nothing after it runs SetDefaults or checks LDAPEnabled
            ' against LDAPAllowed.
            XMLData.Extract(SQLDisableMaint, "SQLDisableMaint")
        End Set
    End Property
#End Region

#Region "INI Settings"

    ''' <summary>
    ''' The getter returns the stored raw text, not text rebuilt from the fields. After the XML
    ''' setter or direct assignments change fields, INIData still returns the last INI text it was
    ''' given.
    ''' </summary>
    Public Property INIData As String
        Get
            Return strINIData
        End Get
        Set(value As String)
            ' Any exception from splitting or parsing leads to the Catch below. Exceptions inside
            ' SetINIValue are already handled there and do not reach this block.
            Try
                ' Under Option Compare Text this comparison ignores case. Input equal to
                ' strINIData is not parsed again.
                If value = strINIData Then Exit Property
                ' The text is stored before the loop runs, so INIData returns it even if parsing
                ' stops partway.
                strINIData = value

                Dim Lines As List(Of String)
                Dim strLine As String
                Dim strCMD As String
                Dim strData As String
                Dim ICmdPos As Integer

                ' CR and LF are split on separately, so every CRLF becomes two breaks. "A=1" CRLF
                ' "B=2" gives "A=1", "" and "B=2". The empty entries have no "=" and are dropped
                ' below.
                Lines = value.Split(vbCrLf.ToCharArray).ToList

                For Each strLine In Lines
                    ' Section headers are skipped and sections are not tracked, so a key is
                    ' applied whichever section it sits in.
                    If Mid(strLine, 1, 1) = "[" Then Continue For

                    ' IndexOf is 0-based and returns -1 when there is no "=". It marks where the
                    ' key ends.
                    ICmdPos = strLine.IndexOf("=")
                    ' A key needs at least one character before "=". Lines without "=", or
                    ' starting with "=", are ignored. If a key appears again later in the text,
                    ' the later value overwrites the earlier one.
                    If ICmdPos > 0 Then
                        ' The key is uppercased and trimmed to match the all-caps Case labels. "
                        ' chatPort " becomes "CHATPORT". Spaces inside the key are kept, so "CHAT
                        ' PORT" matches no case.
                        strCMD = Mid(strLine, 1, ICmdPos).ToUpper.Trim
                        ' Mid is 1-based. For "ChatPort=8010", IndexOf gives 8, so the key is the
                        ' first 8 characters and the value starts at character 10, giving "8010".
                        ' Only the first "=" splits the line, so a value may itself contain "=".
                        ' The key is trimmed but the value is not, so "ChatPort = 8010" yields "
                        ' 8010".
                        strData = Mid(strLine, ICmdPos + 2)
                        SetINIValue(strCMD, strData)
                    End If
                Next
            Catch
                ' An exception stops the loop. Lines already applied keep their new values, and
                ' the remaining lines are not read.
                SystemError("clsLocalServer.INIData", "")
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Unknown keys fall through the Select Case and are ignored. Any exception is swallowed, so a
    ''' value that fails to convert leaves its field unchanged and the caller moves on to the next
    ''' line.
    ''' </summary>
    Private Sub SetINIValue(CMD As String, INILine As String)

        ' Each call handles one key and value. A failure is contained here, so the calling loop
        ' goes on with the next line.
        Try
            ' INI key names are not always the field or XML names. EMAILSERVER fills
            ' EmailMailServer, SQLSERVERAUTH fills SQLNTAuth, and GMTBAIS and GMTBAISUSESYSTEM
            ' fill the UTCBias pair. Existing INI files depend on these exact spellings.
            Select Case CMD
                ' Text values are stored exactly as given, including any leading spaces left after
                ' "=".
                Case "SERIALNO"
                    SerialNumber = INILine
                Case "REGISTEREDUSER"
                    RegisteredUser = INILine
                Case "REGISTEREDEMAIL"
                    RegisteredEmail = INILine
                Case "UNLOCKCODE"
                    UnlockCode = INILine
                Case "INACTIVITYMINS"
                    ' Integer fields are converted with IntFromString and Boolean fields with
                    ' BoolFromString. If a conversion throws, the Catch skips the assignment and
                    ' the field keeps its old value.
                    InactivityMins = INILine.IntFromString
                Case "REVERSEDNS"
                    ReverseDNS = INILine.BoolFromString
                Case "DNSUSEEXTERNAL"
                    DNSUseExternal = INILine.BoolFromString
                Case "DNSSERVER"
                    DNSServer = INILine
                Case "NOSPIDERS"
                    NoSpiders = INILine.BoolFromString
                Case "EMAILSERVER"
                    EmailMailServer = INILine
                Case "EMAILUSERNAME"
                    EmailUserName = INILine
                Case "EMAILPASSWORD"
                    EmailPassword = INILine
                Case "EMAILSENDTO"
                    EmailSendTo = INILine
                Case "EMAILFROM"
                    EmailFrom = INILine
                Case "EMAILSUBJECT"
                    EmailSubject = INILine
                Case "EMAILEVERY"
                    EmailEvery = INILine.IntFromString
                Case "EMAILDAILYREPORT"
                    EmailDailyReport = INILine.BoolFromString
                Case "EMAILSERVERPORT"
                    EmailServerPort = INILine.IntFromString
                Case "EMAILUSESECURE"
                    EmailUseSecure = INILine.BoolFromString
                Case "EMAILOVERRIDEFROM"
                    EmailOverrideFrom = INILine.BoolFromString
                Case "WEBCHARTSURL"
                    WebChartsURL = INILine
                Case "WEBUSERNAME"
                    WebUserName = INILine
                Case "WEBPASSWORD"
                    WebPassword = INILine
                Case "WEBUSERSALT"
                    WebUserSalt = INILine
                Case "SQLSERVERNAME"
                    SQLServerName = INILine
                Case "SQLSERVERAUTH"
                    SQLNTAuth = INILine.BoolFromString
                Case "SMSUSERNAME"
                    SMSUserName = INILine
                Case "SMSPASSWORD"
                    SMSPassword = INILine

                Case "TWILIOENABLED"
                    TwilioEnabled = INILine.BoolFromString
                Case "TWILIOSID"
                    TwilioSID = INILine
                Case "TWILIOTOKEN"
                    TwilioToken = INILine
                Case "TWILIODEFAULTPHONE"
                    TwilioDefaultPhone = INILine

                Case "GMTBAIS"
                    UTCBias = INILine.IntFromString
                Case "GMTBAISUSESYSTEM"
                    UTCBiasUseSystem = INILine.BoolFromString
                Case "CHATSERVER"
                    ChatServer = INILine.BoolFromString
                Case "CHATPORT"
                    ChatPort = INILine.IntFromString
                Case "CHATBINDTO"
                    ChatBindTo = INILine
                Case "CHATCLIENTBINDTO"
                    ChatClientBindTo = INILine
                Case "CHATCLIENTCONNECT"
                    ChatClientConnect = INILine.BoolFromString
                Case "CHATCLIENTPORT"
                    ChatClientPort = INILine.IntFromString

                ' The message text passes through DECODELine before it is stored, unlike plain
                ' text keys such as EMAILSUBJECT.
                Case "CHATFIRSTMESSAGE"
                    ' Only the two chat messages, the public key and the expired-subscription text
                    ' go through DECODELine. All other text values are stored exactly as read.
                    ChatFirstMessage = DECODELine(INILine)
                Case "CHATBUSYMESSAGE"
                    ChatBusyMessage = DECODELine(INILine)
                Case "CHATPASSWORD"
                    ' An empty value keeps the current password. After SetDefaults that is the
                    ' machine name.
                    If Len(INILine) > 0 Then
                        ChatPassword = INILine
                    End If

                Case "ALLOWCHANGEPASSWORD"
                    AllowChangePassword = INILine.BoolFromString
                    ' Records that the INI text gave this value, because AllowChangePassword alone
                    ' cannot tell an explicit True from the default True.
                    AllowChangePasswordSet = True
                Case "ALWAYSASKFORPASSWORD"
                    AlwaysAskForPassword = INILine.BoolFromString
                Case "PREVENTCHATTEXTCOPY"
                    PreventChatTextCopy = INILine.BoolFromString
                Case "HIDEVISITORS"
                    HideVisitors = INILine.BoolFromString
                Case "DISABLECHATEVENTS"
                    DisableChatEvents = INILine.BoolFromString
                Case "DEFAULTARRAYSIZE"
                    ' DEFAULTARRAYSIZE is INI-only. A value set here is not written by the XML
                    ' getter.
                    DefaultArraySize = INILine.IntFromString

                Case "LDAPENABLED"
                    LDAPEnabled = INILine.BoolFromString
                Case "LDAPSERVER"
                    LDAPServer = INILine
                Case "LDAPBASEDN"
                    LDAPBaseDN = INILine
                Case "LDAPUSERNAME"
                    LDAPUsername = INILine
                Case "LDAPPASSWORD"
                    LDAPPassword = INILine
                Case "LDAPNESTEDGROUPS"
                    LDAPNestedGroups = INILine.BoolFromString
                Case "LDAPAUTHONLYGROUPDN"
                    LDAPAuthOnlyGroupDN = INILine

                Case "CHATCLIENTSENDLOCALSETTINGS"
                    ChatClientSendLocalSettings = INILine.BoolFromString
                Case "CHATTIMEOUTMINS"
                    ChatTimeOutMins = INILine.IntFromString
                Case "CHATDOSBLOCK"
                    ChatDOSBlock = INILine.IntFromString
                Case "CHATURL"
                    ChatURL = INILine
                Case "NEWCHATURL"
                    NewChatURL = INILine
                Case "CHATLOG"
                    ChatLog = INILine.BoolFromString
                Case "CHATDONTQUEUE"
                    ' CHATDONTQUEUE is the only way this class sets ChatDontQueue.
                    ChatDontQueue = INILine.BoolFromString
                Case "CHATEXTERNALIP"
                    ChatExternalIP = INILine
                Case "CHATPUBLICKEY"
                    ChatPublicKey = DECODELine(INILine)
                Case "MAXCLIENTVISITORS"
                    MaxClientVisitors = INILine.IntFromString
                Case "SLEEPMODE"
                    SleepMode = INILine.BoolFromString
                Case "SLEEPSTART"
                    ' VTimeValue converts the text before it is stored. If it throws, SleepStart
                    ' keeps its previous value.
                    SleepStart = VTimeValue(INILine)
                Case "SLEEPEND"
                    SleepEnd = VTimeValue(INILine)
                Case "EXPIREDSUBSCRIPTIONMESSAGE"
                    ExpiredSubscriptionMessage = DECODELine(INILine)
                Case "UTRANSLATION"
                    UTranslation = INILine.BoolFromString
                Case "UTACCOUNT"
                    UTAccount = INILine
                Case "UTPASSWORD"
                    UTPassword = INILine
                Case "UTDEFAULTLANG"
                    ' UTDefaultLang can be changed only here after SetDefaults has set it to "en".
                    UTDefaultLang = INILine
                Case "TICKETING"
                    Ticketing = INILine.BoolFromString
                Case "TICKETINGEMAIL2DB"
                    TicketingEmail2DB = INILine.BoolFromString
                Case "TICKETINGWEBSERVICESURL"
                    TicketingWebServicesURL = INILine
                Case "SETTINGSPORTALURL"
                    SettingsPortalURL = INILine
                Case "APIURL"
                    ApiURL = INILine

                Case "GWLOG"
                    GWLog = INILine.BoolFromString
                Case "GWBIND"
                    GWBind = INILine
                Case "GWPORT"
                    GWPort = INILine.IntFromString
                Case "GWPORTSSL"
                    GWPortSSL = INILine.IntFromString
                Case "GWEXTERNAL"
                    ' Setting GWExternal does not rebuild ChatURL, NewChatURL, SettingsPortalURL,
                    ' WebChartsURL or ApiURL. They keep their SetDefaults values unless INI text
                    ' also gives their own keys.
                    GWExternal = INILine
                Case "GWMAXGIF"
                    GWMaxGif = INILine.IntFromString
                Case "GWSSLSTORE"
                    GWSSLStore = INILine
                Case "GWSSLSUBJECT"
                    GWSSLSubject = INILine
                Case "GWSSLPFXFILE"
                    GWSSLPFXFile = INILine
                Case "GWSSLSTOREPW"
                    ' An INI value replaces the Nothing this field starts with. An empty value
                    ' stores "".
                    GWSSLStorePW = INILine
                Case "GWSERVERPORT"
                    GWServerPort = INILine.IntFromString
                Case "GWSERVERBIND"
                    GWServerBind = INILine
                Case "GWMAXAGE"
                    GWMaxAge = INILine.IntFromString
                Case "GWDISABLEPAGES"
                    GWDisablePages = INILine.BoolFromString

                Case "WEBSETUPEMAILFILE"
                    ' WEBSETUPEMAILFILE fills only the file field. WebSetupEmail itself has no INI
                    ' key and keeps its SetDefaults text.
                    WebSetupEmailFile = INILine

                Case "NOAUTOBLACKLIST"
                    NoAutoBlackList = INILine.BoolFromString
                Case "ANONIPADDRESS"
                    AnonIPAddress = INILine.BoolFromString

                Case "CLIENTCHATLISTCUSTOM"
                    ClientChatListCustom = INILine.BoolFromString
                Case "CLIENTCHATLISTCOLUMNS"
                    ' This is the last case. Any key not listed here, such as THEME or TIMEZONE,
                    ' is silently ignored.
                    ClientChatListColumns = INILine
            End Select

        Catch

        End Try

    End Sub

#End Region ' INI Settings

End Class
End Namespace
