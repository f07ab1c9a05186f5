''' <summary>
''' Holds the program's configuration as public fields and converts the whole set to and from one
''' XML string. The constructor calls SetDefaults, so every instance starts with defaults before any
''' stored XML is applied. The XML getter uses clsXML to write a "Settings" section, one tag per
''' field, and sends secret fields through AppendPassword. The setter reads the same tags back with
''' Extract, passing True as the fourth argument for those same secret fields. It then derives empty
''' URLs from GWExternal and restores a few fallbacks. Fields the getter never writes, such as
''' ProxyServer, Theme or NETVersion, are not carried by the XML string.
''' </summary>
Public Class clsSettingsXML

  ' General Settings
  Public InactivityMins As Integer = 10
  ''' <summary>
  ''' The initializer and SetDefaults both set True. VB runs field initializers before the
  ''' constructor body, so the SetDefaults value is the one that counts; keep the two in step.
  ''' </summary>
  Public ReverseDNS As Boolean = True
  Public DNSUseExternal As Boolean
  Public DNSServer As String = ""
  Public NoSpiders As Boolean

  ' Email Settings
  Public EmailMailServer As String = ""
  Public EmailUserName As String = ""
  ''' <summary>
  ''' Written with AppendPassword and read back with the True flag on Extract. Any new secret field
  ''' needs the same pairing in both the getter and the setter.
  ''' </summary>
  Public EmailPassword As String = ""
  ''' <summary>
  ''' SetDefaults copies RegisteredEmail here, but at construction RegisteredEmail is still "", so
  ''' this stays empty. It is filled only when the XML setter finds it empty after loading.
  ''' </summary>
  Public EmailSendTo As String = ""
  Public EmailFrom As String = ""
  ''' <summary>
  ''' EmailEvery and EmailDailyReport are not written or read by the XML property.
  ''' </summary>
  Public EmailEvery As Integer
  Public EmailSubject As String = ""
  Public EmailDailyReport As Boolean
  Public EmailUseSecure As Boolean
  ''' <summary>
  ''' No default is assigned, so this stays 0 until stored XML supplies a port.
  ''' </summary>
  Public EmailServerPort As Integer
  Public EmailOverrideFrom As Boolean
  Public EmailAllowUserReplyTo As Boolean
  ' Office 365 Settings
  Public EmailOffice365 As Boolean
  Public EmailOffice365UserName As String = ""
  Public EmailOffice365Password As String = ""
  Public EmailOffice365URL As String = ""

  ' Web Service Settings
  Public WebChartsURL As String = ""
  Public WebUserName As String = "Admin"
  ''' <summary>
  ''' Written with plain Append right after WebPassword, so unlike the password it does not go
  ''' through AppendPassword.
  ''' </summary>
  Public WebUserSalt As String = ""
  Public WebPassword As String = ""
  Public WebSetupEmail As String = ""
  Public WebSetupEmailFile As String = ""

  ' Proxy Settings
  Public ProxyServer As String = ""
  ''' <summary>
  ''' The proxy server and port are not part of the XML property, so they keep whatever other code
  ''' assigns.
  ''' </summary>
  Public ProxyPort As Integer

  ' SQL Server Settings
  Public SQLServerName As String = ""
  ''' <summary>
  ''' SetDefaults turns this on and sets SQLServerName to "(local)", overriding the field defaults
  ''' of False and "".
  ''' </summary>
  Public SQLNTAuth As Boolean
  Public SQLDisableMaint As Boolean

  ' SMS Settings
  Public SMSUserName As String = ""
  Public SMSPassword As String = ""
  ' Twilio SMS Settings
  Public TwilioEnabled As Boolean
  Public TwilioSID As String = ""
  Public TwilioToken As String = ""
  Public TwilioDefaultPhone As String = ""
  Public TwilioDefaultRecipients As String = ""

  ' Time Zone
  Public UTCBias As Integer
  Public UTCBiasUseSystem As Boolean = True

  ' Messaging Settings
  Public ChatExternalIP As String = ""
  Public ChatServer As Boolean = True
  ''' <summary>
  ''' Chat port 8010, client port 8011, GWServerPort 8012 and TLSProxyClientPort 9011 are all
  ''' assigned again in SetDefaults.
  ''' </summary>
  Public ChatPort As Integer = 8010
  Public ChatBindTo As String = ""
  Public ChatClientConnect As Boolean = True
  Public ChatClientCompress As Boolean = True
  Public ChatClientPort As Integer = 8011
  Public ChatClientBindTo As String = ""
  ''' <summary>
  ''' SetDefaults fills this with Environment.MachineName, so a fresh instance's value depends on
  ''' the host it runs on.
  ''' </summary>
  Public ChatPassword As String = ""
  Public ChatFirstMessage As String = ""
  Public ChatBusyMessage As String = ""
  Public ChatClientSendLocalSettings As Boolean
  ''' <summary>
  ''' Has no initializer, but SetDefaults gives 15. The XML setter also replaces any loaded value of
  ''' zero or below with 15, so 0 or -5 both become 15.
  ''' </summary>
  Public ChatTimeOutMins As Integer
  Public ChatBlockForMins As Integer
  ''' <summary>
  ''' SetDefaults builds this from GWExternal. The XML setter rebuilds it only when it loads empty
  ''' and GWExternal is not empty.
  ''' </summary>
  Public ChatURL As String = ""
  Public ChatDOSBlock As Integer
  Public ChatSentimentEnabled As Boolean

  ''' <summary>
  ''' Not saved or loaded through the XML property.
  ''' </summary>
  Public ClientVisitorSendCap As Integer

  Public NewChatURL As String = ""

  Public ChatLog As Boolean

  Public ChatPublicKey As String = ""
  Public ChatDontQueue As Boolean

  ' Sleep mode
  Public SleepMode As Boolean
  ''' <summary>
  ''' SleepStart and SleepEnd are Date values, passed straight to Append and Extract together with
  ''' SleepMode.
  ''' </summary>
  Public SleepStart As Date
  Public SleepEnd As Date

  ' Subscription reminder message
  Public ExpiredSubscriptionMessage As String = ""

  Public NETVersion As Integer

  ' Translation 
  Public UTranslation As Boolean
  Public UTAccount As String = ""
  Public UTPassword As String = ""
  Public UTDefaultLang As String = ""

  Public RightToLeft As Boolean
  Public ThemeFontSize As Integer
  ''' <summary>
  ''' SetDefaults sets 2. The XML property never saves or loads it, so only the default or another
  ''' caller's assignment applies.
  ''' </summary>
  Public Theme As Integer

  Public AskExit As Boolean

  ' Web Gateway settings
  Public GWLog As Boolean
  Public GWBind As String = ""
  Public GWPort As Integer
  Public GWPortSSL As Integer
  Public GWExternal As String = ""
  Public GWMaxGif As Integer
  Public GWSSLStore As String = ""
  Public GWSSLSubject As String = ""
  Public GWSSLPFXFile As String = ""
  Public GWSSLStorePW As String
  Public GWServerPort As Integer
  Public GWServerBind As String = ""
  Public GWMaxAge As Integer

  Public GWDisablePages As Boolean

  ''' <summary>
  ''' SetDefaults gives 500, but it is not saved to XML. MaxClientVisitors, defaulting to 250, is
  ''' saved.
  ''' </summary>
  Public MaxPageViewsSingleVisit As Integer
  Public MaxClientVisitors As Integer
  Public NoAutoBlackList As Boolean
  Public Ticketing As Boolean
  Public RecentChatsMax As Integer
  Public TicketingEmail2DB As Boolean
  Public TicketingWebServicesURL As String = ""

  ' Urls
  Public SettingsPortalURL As String = ""
  Public ApiURL As String = ""

  ' Privacy Settings
  Public AnonIPAddress As Boolean

  Public ClientChatListCustom As Boolean
  Public ClientChatListColumns As String = ""

  ''' <summary>
  ''' Both names are Boolean. Only AllowChangePassword is defaulted (True) and saved to XML.
  ''' </summary>
  Public AllowChangePassword, AllowChangePasswordSet As Boolean

  ' LDAP Settings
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
  ''' SetDefaults sets 5000. It is not carried by the XML property.
  ''' </summary>
  Public DefaultArraySize As Integer
  Public ChatDefaultTranscriptTemplate As String = ""

  Public TimeZone As String = ""

  Public SerialNumber As String = ""
  Public RegisteredEmail As String = ""
  Public RegisteredUser As String = ""
  Public UnlockCode As String = ""

  Public IgnoreGifs As Boolean

  Public AutoDiscoverServer As String = ""
  Public AutoDiscoverAdminUserName As String = ""
  Public AutoDiscoverAdminPassword As String = ""

  Public TLSProxyServerStart As Boolean
  Public TLSProxyClientPort As Integer

  Private strINIData As String = ""
  ''' <summary>
  ''' Receives the string produced by the XML getter. The setter does not update it.
  ''' </summary>
  Private strXMLData As String = ""

  ''' <summary>
  ''' Running SetDefaults here means every field it names has its default before any caller loads
  ''' XML.
  ''' </summary>
  Public Sub New()
    SetDefaults()
  End Sub

  ''' <summary>
  ''' Assigns only the fields listed here. Calling it again resets those fields and leaves every
  ''' other field as it is.
  ''' </summary>
  Public Sub SetDefaults()
    ' Any assignment that raises an error is skipped and execution moves on to the next line, so a
    ' failure leaves that one field at its earlier value.
    On Error Resume Next

    ReverseDNS = True
    InactivityMins = 10
    WebUserName = "Admin" ' default username
    UTDefaultLang = "en" ' set default lang as English
    Theme = 2
    ChatTimeOutMins = 15
    MaxPageViewsSingleVisit = 500
    MaxClientVisitors = 250
    ChatDOSBlock = 50
    EmailSubject = "Message From WhosOn"
    ' Reads RegisteredEmail at call time. This yields "" from the constructor, but after XML has
    ' been loaded a second call copies the registered address.
    EmailSendTo = RegisteredEmail
    EmailOverrideFrom = True
    EmailAllowUserReplyTo = True
    ChatSentimentEnabled = True

    SQLNTAuth = True
    SQLServerName = "(local)"
    UTCBiasUseSystem = True

    ChatClientConnect = True
    ChatServer = True
    ChatPort = 8010
    ChatClientPort = 8011
    GWServerPort = 8012
    TLSProxyClientPort = 9011
    TLSProxyServerStart = False

    ' The busy message keeps %TIME% as literal placeholder text; nothing in this class substitutes
    ' it.
    ChatFirstMessage = "Please wait. An operator will be with you shortly."
    ChatBusyMessage = "No operators are available at this time. Operators may only be available during office hours. The time is currently %TIME%."
    ChatPassword = Environment.MachineName
    ChatBlockForMins = 1440
    ChatClientSendLocalSettings = True
    ChatClientCompress = True
    ChatSentimentEnabled = True

    AllowChangePassword = True

    AlwaysAskForPassword = False
    PreventChatTextCopy = False

    ExpiredSubscriptionMessage = "Dear %CONTACT%," & vbNewLine & vbNewLine & "Your WhosOn subscription for domain %DOMAIN% has expired. If you would like to continue using the service, please visit our web site to order." & vbNewLine

    HideVisitors = False
    DisableChatEvents = False

    DefaultArraySize = 5000

    GWExternal = "localhost"
    GWPort = 8080
    GWPortSSL = 8443
    GWMaxGif = 35000
    GWLog = False
    GWMaxAge = 3600
    GWServerPort = 8012
    ChatURL = "http://" & GWExternal & "/chat/chatstart.htm"
    NewChatURL = Replace(ChatURL, "/chat/chatstart.htm", "/newchat/")
    SettingsPortalURL = "http://" & GWExternal & "/settings/"
    WebChartsURL = "http://" & GWExternal & "/whosoncharts/"
    ApiURL = "http://" & GWExternal & "/api/"
    TicketingWebServicesURL = WebChartsURL


    ' The text keeps placeholders such as %DOMAIN%, %USERNAME% and %PASSWORD% as literal text.
    WebSetupEmail = "WhosOn live chat is now active for the site %DOMAIN%." & vbNewLine & vbNewLine & "Please download and install the WhosOn Client from:" & vbNewLine & "http://www.chatvendor.example/download" & vbNewLine & vbNewLine & "Your Client connection details are:" & vbNewLine & vbNewLine & "WhosOn DNS:            %EXTERNALIP%" & vbNewLine & "Authentication String: %AUTHENTICATIONSTRING%" & vbNewLine & "User Name:             %USERNAME%" & vbNewLine & "Temporary Password:    %PASSWORD%" & vbNewLine

    ' At construction both flags are False, so this changes nothing then. It only matters when
    ' SetDefaults runs after LDAPEnabled has been set, and the XML setter does not repeat this
    ' check.
    If LDAPAllowed = False And LDAPEnabled = True Then LDAPEnabled = False

  End Sub

  ''' <summary>
  ''' The getter serializes the current field values, and the setter applies a serialized string to
  ''' the fields. The tag names are the contract between them and with any stored string.
  ''' </summary>
  Property XML() As String
    Get
      ' A new clsXML is created on each read, so the string always reflects the fields at that
      ' moment.
      Dim dm As New clsXML

      ' The header and the start of the "Settings" section must come before any Append.
      ' XMLSectionEnd at the end closes the same section name.
      dm.XMLAddHeader()

      dm.XMLSectionStart("Settings")

      ' Some tags differ from their field names, such as "SerialNo", "UnLockCode" and later
      ' "EmailOffice365Username". Renaming a tag on one side only would make the setter read a
      ' different tag than the getter wrote.
      dm.Append(SerialNumber, "SerialNo")
      dm.Append(RegisteredUser, "RegisteredUser")
      dm.Append(RegisteredEmail, "RegisteredEmail")
      dm.Append(UnlockCode, "UnLockCode")

      dm.Append(InactivityMins, "InactivityMins")
      dm.Append(ReverseDNS, "ReverseDNS")
      dm.Append(DNSUseExternal, "DNSUseExternal")
      dm.Append(DNSServer, "DNSServer")

      dm.Append(NoAutoBlackList, "NoAutoBlackList")

      dm.Append(AnonIPAddress, "AnonIPAddress")

      dm.Append(WebChartsURL, "WebChartsURL")

      dm.Append(WebSetupEmail, "WebSetupEmail")
      dm.Append(WebSetupEmailFile, "WebSetupEmailFile")

      dm.Append(WebUserName, "WebUserName")
      ' Secret values go through AppendPassword rather than Append. The setter reads each one back
      ' with Extract's fourth argument set to True.
      dm.AppendPassword(WebPassword, "WebPassword")
      dm.Append(WebUserSalt, "WebUserSalt")

      dm.Append(NoSpiders, "NoSpiders")

      dm.Append(EmailMailServer, "EmailMailServer")
      dm.Append(EmailUserName, "EmailUserName")
      dm.AppendPassword(EmailPassword, "EmailPassword")
      dm.Append(EmailSendTo, "EmailSendTo")
      dm.Append(EmailFrom, "EmailFrom")
      dm.Append(EmailSubject, "EmailSubject")
      dm.Append(EmailServerPort, "EmailServerPort")
      dm.Append(EmailUseSecure, "EmailUseSecure")
      dm.Append(EmailOverrideFrom, "EmailOverrideFrom")


      dm.Append(EmailOffice365, "EmailOffice365")
      dm.Append(EmailOffice365UserName, "EmailOffice365Username")
      dm.AppendPassword(EmailOffice365Password, "EmailOffice365Password")
      dm.Append(EmailOffice365URL, "EmailOffice365URL")

      dm.Append(SQLServerName, "SQLServerName")
      dm.Append(SQLNTAuth, "SQLNTAuth")

      dm.Append(SMSUserName, "SMSUserName")
      dm.AppendPassword(SMSPassword, "SMSPassword")

      dm.Append(TwilioEnabled, "TwilioEnabled")
      dm.Append(TwilioSID, "TwilioSID")
      dm.AppendPassword(TwilioToken, "TwilioToken")
      dm.Append(TwilioDefaultPhone, "TwilioDefaultPhone")
      dm.Append(TwilioDefaultRecipients, "TwilioDefaultRecipients")

      dm.Append(UTCBias, "UTCBias")
      dm.Append(UTCBiasUseSystem, "UTCBiasUseSystem")
      dm.Append(TimeZone, "TimeZone")

      dm.Append(ChatServer, "ChatServer")
      dm.Append(ChatClientConnect, "ChatClientConnect")
      dm.Append(ChatPort, "ChatPort")
      dm.Append(ChatBindTo, "ChatBindTo")
      dm.Append(ChatClientBindTo, "ChatClientBindTo")
      dm.Append(ChatClientCompress, "ChatClientCompress")
      dm.Append(ChatClientSendLocalSettings, "ChatClientSendLocalSettings")
      dm.Append(ChatClientPort, "ChatClientPort")
      dm.Append(ChatFirstMessage, "ChatFirstMessage")
      dm.Append(ChatBusyMessage, "ChatBusyMessage")
      dm.Append(ChatPassword, "ChatPassword")

      dm.Append(AllowChangePassword, "AllowChangePassword")

      dm.Append(AlwaysAskForPassword, "AlwaysAskForPassword")
      dm.Append(PreventChatTextCopy, "PreventChatTextCopy")

      dm.Append(HideVisitors, "HideVisitors")
      dm.Append(DisableChatEvents, "DisableChatEvents")

      dm.Append(LDAPEnabled, "LDAPEnabled")
      dm.Append(LDAPServer, "LDAPServer")
      dm.Append(LDAPUsername, "LDAPUsername")
      dm.AppendPassword(LDAPPassword, "LDAPPassword")
      dm.Append(LDAPBaseDN, "LDAPBaseDN")
      dm.Append(LDAPNestedGroups, "LDAPNestedGroups")
      dm.Append(LDAPAuthOnlyGroupDN, "LDAPAuthOnlyGroupDN")

      dm.Append(ChatURL, "ChatURL")
      dm.Append(NewChatURL, "NewChatURL")
      dm.Append(ChatLog, "ChatLog")
      dm.Append(ChatExternalIP, "ChatExternalIP")
      dm.Append(ChatTimeOutMins, "ChatTimeOutMins")
      dm.Append(ChatDOSBlock, "ChatDOSBlock")
      dm.Append(ChatBlockForMins, "ChatBlockForMins")
      dm.Append(ChatPublicKey, "ChatPublicKey")

      dm.Append(ClientChatListCustom, "ClientChatListCustom")
      dm.Append(ClientChatListColumns, "ClientChatListColumns")

      dm.Append(MaxClientVisitors, "MaxClientVisitors")

      dm.Append(SleepMode, "SleepMode")
      ' Dates are passed to Append as Date values, so how they are formatted is left to clsXML.
      dm.Append(SleepStart, "SleepStart")
      dm.Append(SleepEnd, "SleepEnd")

      dm.Append(ExpiredSubscriptionMessage, "ExpiredSubscriptionMessage")


      dm.Append(UTranslation, "UTranslation")
      dm.Append(UTAccount, "UTAccount")
      dm.AppendPassword(UTPassword, "UTPassword")
      dm.Append(UTDefaultLang, "UTDefaultLang")

      dm.Append(Ticketing, "Ticketing")
      dm.Append(TicketingEmail2DB, "TicketingEmail2DB")
      dm.Append(TicketingWebServicesURL, "TicketingWebServicesURL")

      dm.Append(SettingsPortalURL, "SettingsPortalURL")
      dm.Append(ApiURL, "ApiURL")

      dm.Append(GWLog, "GWLog")
      dm.Append(GWBind, "GWBind")
      dm.Append(GWPort, "GWPort")
      dm.Append(GWPortSSL, "GWPortSSL")
      dm.Append(GWExternal, "GWExternal")
      dm.Append(GWMaxGif, "GWMaxGif")
      dm.Append(GWSSLStore, "GWSSLStore")
      dm.Append(GWSSLSubject, "GWSSLSubject")
      dm.Append(GWSSLPFXFile, "GWSSLPFXFile")
      dm.AppendPassword(GWSSLStorePW, "GWSSLStorePW")
      dm.Append(GWServerPort, "GWServerPort")
      dm.Append(GWServerBind, "GWServerBind")
      dm.Append(GWDisablePages, "GWDisablePages")
      dm.Append(GWMaxAge, "GWMaxAge")
      dm.Append(AnonIPAddress, "AnonIPAddress")
      dm.Append(AutoDiscoverServer, "AutoDiscoverServer")
      dm.Append(AutoDiscoverAdminUserName, "AutoDiscoverAdminUserName")
      dm.AppendPassword(AutoDiscoverAdminPassword, "AutoDiscoverAdminPassword")

      dm.Append(TLSProxyServerStart, "TLSProxyServerStart")
      dm.Append(TLSProxyClientPort, "TLSProxyClientPort")

      dm.Append(EmailAllowUserReplyTo, "EmailAllowUserReplyTo")

      dm.Append(ChatSentimentEnabled, "ChatSentimentEnabled")

      dm.Append(SQLDisableMaint, "SQLDisableMaint")

      dm.XMLSectionEnd("Settings")

      ' The built string is kept in strXMLData and also returned to the caller.
      strXMLData = dm.GetXML
      Return strXMLData

    End Get

    Set(ByVal Value As String)
      ' A separate clsXML instance parses the incoming string. Fields whose tags are read are
      ' overwritten, and fields this setter never extracts keep their current values.
      Dim x As New clsXML
      x.XML = Value

      ' Each call passes the field and the tag name the getter used. RegisteredEmail is read here,
      ' before the email fallbacks at the end rely on it.
      x.Extract(SerialNumber, "SerialNo")
      x.Extract(RegisteredUser, "RegisteredUser")
      x.Extract(RegisteredEmail, "RegisteredEmail")
      x.Extract(UnlockCode, "UnLockCode")

      x.Extract(InactivityMins, "InactivityMins")
      x.Extract(ReverseDNS, "ReverseDNS")
      x.Extract(DNSUseExternal, "DNSUseExternal")
      x.Extract(DNSServer, "DNSServer")

      x.Extract(NoAutoBlackList, "NoAutoBlackList")

      x.Extract(AnonIPAddress, "AnonIPAddress")

      x.Extract(WebChartsURL, "WebChartsURL")

      x.Extract(WebSetupEmail, "WebSetupEmail")
      x.Extract(WebSetupEmailFile, "WebSetupEmailFile")

      x.Extract(WebUserName, "WebUserName")
      ' The third optional argument is skipped and True is passed fourth. This mirrors
      ' AppendPassword in the getter, and the same pattern repeats for every secret field.
      x.Extract(WebPassword, "WebPassword", , True)
      x.Extract(WebUserSalt, "WebUserSalt")

      x.Extract(NoSpiders, "NoSpiders")

      x.Extract(EmailMailServer, "EmailMailServer")
      x.Extract(EmailUserName, "EmailUserName")
      x.Extract(EmailPassword, "EmailPassword", , True)
      x.Extract(EmailSendTo, "EmailSendTo")
      x.Extract(EmailFrom, "EmailFrom")
      x.Extract(EmailSubject, "EmailSubject")
      x.Extract(EmailServerPort, "EmailServerPort")
      x.Extract(EmailUseSecure, "EmailUseSecure")
      x.Extract(EmailOverrideFrom, "EmailOverrideFrom")

      x.Extract(EmailOffice365, "EmailOffice365")
      x.Extract(EmailOffice365UserName, "EmailOffice365Username")
      x.Extract(EmailOffice365Password, "EmailOffice365Password", , True)
      x.Extract(EmailOffice365URL, "EmailOffice365URL")

      x.Extract(SQLServerName, "SQLServerName")
      x.Extract(SQLNTAuth, "SQLNTAuth")

      x.Extract(SMSUserName, "SMSUserName")
      x.Extract(SMSPassword, "SMSPassword", , True)

      x.Extract(TwilioEnabled, "TwilioEnabled")
      x.Extract(TwilioSID, "TwilioSID")
      x.Extract(TwilioToken, "TwilioToken", , True)
      x.Extract(TwilioDefaultPhone, "TwilioDefaultPhone")
      x.Extract(TwilioDefaultRecipients, "TwilioDefaultRecipients")

      x.Extract(UTCBias, "UTCBias")
      x.Extract(UTCBiasUseSystem, "UTCBiasUseSystem")
      x.Extract(TimeZone, "TimeZone")

      x.Extract(ChatServer, "ChatServer")
      x.Extract(ChatClientConnect, "ChatClientConnect")
      x.Extract(ChatPort, "ChatPort")
      x.Extract(ChatBindTo, "ChatBindTo")
      x.Extract(ChatClientBindTo, "ChatClientBindTo")
      x.Extract(ChatClientCompress, "ChatClientCompress")
      x.Extract(ChatClientSendLocalSettings, "ChatClientSendLocalSettings")
      x.Extract(ChatClientPort, "ChatClientPort")
      x.Extract(ChatFirstMessage, "ChatFirstMessage")
      x.Extract(ChatBusyMessage, "ChatBusyMessage")
      x.Extract(ChatPassword, "ChatPassword")
      x.Extract(AllowChangePassword, "AllowChangePassword")
      x.Extract(AlwaysAskForPassword, "AlwaysAskForPassword")
      x.Extract(PreventChatTextCopy, "PreventChatTextCopy")

      x.Extract(HideVisitors, "HideVisitors")
      x.Extract(DisableChatEvents, "DisableChatEvents")

      x.Extract(LDAPEnabled, "LDAPEnabled")
      x.Extract(LDAPServer, "LDAPServer")
      x.Extract(LDAPUsername, "LDAPUsername")
      x.Extract(LDAPPassword, "LDAPPassword", , True)
      x.Extract(LDAPBaseDN, "LDAPBaseDN")
      x.Extract(LDAPNestedGroups, "LDAPNestedGroups")
      x.Extract(LDAPAuthOnlyGroupDN, "LDAPAuthOnlyGroupDN")

      x.Extract(ChatURL, "ChatURL")
      x.Extract(NewChatURL, "NewChatURL")
      x.Extract(ChatLog, "ChatLog")
      x.Extract(ChatExternalIP, "ChatExternalIP")
      x.Extract(ChatTimeOutMins, "ChatTimeOutMins")
      x.Extract(ChatDOSBlock, "ChatDOSBlock")
      x.Extract(ChatBlockForMins, "ChatBlockForMins")
      x.Extract(ChatPublicKey, "ChatPublicKey")

      x.Extract(ClientChatListCustom, "ClientChatListCustom")
      x.Extract(ClientChatListColumns, "ClientChatListColumns")

      x.Extract(MaxClientVisitors, "MaxClientVisitors")

      x.Extract(SleepMode, "SleepMode")
      x.Extract(SleepStart, "SleepStart")
      x.Extract(SleepEnd, "SleepEnd")

      x.Extract(ExpiredSubscriptionMessage, "ExpiredSubscriptionMessage")

      x.Extract(UTranslation, "UTranslation")
      x.Extract(UTAccount, "UTAccount")
      x.Extract(UTPassword, "UTPassword", , True)
      x.Extract(UTDefaultLang, "UTDefaultLang")

      x.Extract(Ticketing, "Ticketing")
      x.Extract(TicketingEmail2DB, "TicketingEmail2DB")
      x.Extract(TicketingWebServicesURL, "TicketingWebServicesURL")

      x.Extract(SettingsPortalURL, "SettingsPortalURL")
      x.Extract(ApiURL, "ApiURL")

      x.Extract(GWLog, "GWLog")
      x.Extract(GWBind, "GWBind")
      x.Extract(GWPort, "GWPort")
      x.Extract(GWPortSSL, "GWPortSSL")
      x.Extract(GWExternal, "GWExternal")
      x.Extract(GWMaxGif, "GWMaxGif")
      x.Extract(GWSSLStore, "GWSSLStore")
      x.Extract(GWSSLSubject, "GWSSLSubject")
      x.Extract(GWSSLPFXFile, "GWSSLPFXFile")
      x.Extract(GWSSLStorePW, "GWSSLStorePW", , True)

      x.Extract(GWServerPort, "GWServerPort")
      x.Extract(GWServerBind, "GWServerBind")
      x.Extract(GWDisablePages, "GWDisablePages")
      x.Extract(GWMaxAge, "GWMaxAge")
      x.Extract(AnonIPAddress, "AnonIPAddress")
      x.Extract(AutoDiscoverServer, "AutoDiscoverServer")
      x.Extract(AutoDiscoverAdminUserName, "AutoDiscoverAdminUserName")
      x.Extract(AutoDiscoverAdminPassword, "AutoDiscoverAdminPassword", , True)

      x.Extract(TLSProxyServerStart, "TLSProxyServerStart")
      x.Extract(TLSProxyClientPort, "TLSProxyClientPort")

      x.Extract(EmailAllowUserReplyTo, "EmailAllowUserReplyTo")

      x.Extract(ChatSentimentEnabled, "ChatSentimentEnabled")
      x.Extract(SQLDisableMaint, "SQLDisableMaint")

      ' Empty URLs are filled only when a gateway host is known. The order matters: ChatURL before
      ' NewChatURL, which derives from it, and WebChartsURL before TicketingWebServicesURL, which
      ' copies it.
      If GWExternal.Length > 0 Then
        If ChatURL.Length = 0 Then ChatURL = "http://" & GWExternal & "/chat/chatstart.htm"
        If NewChatURL.Length = 0 Then NewChatURL = Replace(ChatURL, "/chat/chatstart.htm", "/newchat/")
        If WebChartsURL.Length = 0 Then WebChartsURL = "http://" & GWExternal & "/whosoncharts/"
        If TicketingWebServicesURL.Length = 0 Then TicketingWebServicesURL = WebChartsURL
      End If

      ' A loaded timeout of zero or below is treated as missing and reset to 15 minutes.
      If ChatTimeOutMins <= 0 Then ChatTimeOutMins = 15
      ' An empty language code falls back to "en", matching SetDefaults.
      If UTDefaultLang.Length = 0 Then UTDefaultLang = "en"

      ' Both addresses fall back to RegisteredEmail as loaded earlier in this same setter. If that
      ' tag was also empty, they stay "".
      If EmailFrom.Length = 0 Then EmailFrom = RegisteredEmail
      If EmailSendTo.Length = 0 Then EmailSendTo = RegisteredEmail

    End Set
  End Property

End Class
