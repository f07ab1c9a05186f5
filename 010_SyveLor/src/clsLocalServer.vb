' Locates a locally installed chat server through the machine registry and exposes its paths,
' ports, database connection, registration details and client limit as read-only properties. The
' constructor calls ReloadSettings, which runs InitSettings to probe four registry locations and
' read the raw values, then creates a clsGlobalINISettings and fills it from an XML or INI file in
' the data folder, falling back to defaults. Ports and the authentication string from that file
' replace the registry values, so the port properties reflect the file after a reload. Failures
' are caught rather than thrown and reported through LastError, SystemError or a False or empty
' result, so callers must check those. Other members probe the install folder for executables and
' read their file versions.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml

Namespace SyveLor
Public Class clsLocalServer
    ''' <summary>
    ''' Prefix inserted into the licence key path; stays empty unless the settings key was found
    ''' under the WOW6432Node branch.
    ''' </summary>
    Private WOW64 As String = ""
    Private AppTitle As String = "WhosOn"
    ''' <summary>
    ''' Defaults used before the registry is read, and applied again by InitSettings when the
    ''' registry holds an empty value.
    ''' </summary>
    Private DDFPath As String = "C:\ProgramData\Seldelio Software\WhosOnV7\"
    Private AppPath As String = "C:\Program Files (x86)\WhosOn Installable\"
    Private DBCreated As String = ""
    Private DBName As String = ""
    Private ConnectionString As String = ""
    Private RegisteredUser As String = ""
    Private RegisteredContact As String = ""
    Private RegisteredEmail As String = ""
    Private RegisteredSerial As String = ""
    Private EvaluationVersion As Boolean
    ''' <summary>
    ''' Starting value only; InitSettings replaces it with the registry value and then scales it.
    ''' </summary>
    Private MaxClients As Integer = 9999
    Private WOServer As String = "127.0.0.1"
    Private WOPortClients As Integer = 8011
    Private WOPortChat As Integer = 8010
    Private SettingsLoaded As Boolean
    Private AuthenticationString As String = ""
    ''' <summary>
    ''' First location probed; InitSettings overwrites it with whichever location it tries last, so
    ''' LocalRegistryKey reports that path.
    ''' </summary>
    Private RegHive As String = "SOFTWARE\\LorlaRo\\WhosOn\\7\\Settings"
    Private LicenceRegKey As Microsoft.Win32.RegistryKey = Nothing
    Private RootRegKey As Microsoft.Win32.RegistryKey = Nothing
    Private RootRegKeyWritable As Microsoft.Win32.RegistryKey = Nothing
    Private LocalServerSettingsExist As Boolean
    Private blnRootRegKeyWritable As Boolean
    ''' <summary>
    ''' Replaced with a new object on each successful reload and stays Nothing if InitSettings never
    ''' succeeds.
    ''' </summary>
    Public LocalServerSettings As clsGlobalINISettings
    Public LastError As String = ""

    Public Sub New()
        ' Settings load at construction, so a new instance may already carry a LastError.
        ReloadSettings()
    End Sub

    Public Function ReloadSettings() As Boolean
        Try
            ' Reset first so that a reload whose registry read fails returns False.
            SettingsLoaded = False
            InitSettings()
            If SettingsLoaded Then
                LocalServerSettings = New clsGlobalINISettings
                ' LocalSettingsRead writes into LocalServerSettings, so the object must be created
                ' on the line above before it is called.
                If Not LocalSettingsRead() Then
                    LocalServerSettings.SetDefaults()
                    ' With no settings file, the mail sender and recipient fall back to the
                    ' registered email from the registry.
                    If LocalServerSettings.EmailFrom.Length = 0 Then LocalServerSettings.EmailFrom = LocalRegisteredUserEmail
                    If LocalServerSettings.EmailSendTo.Length = 0 Then LocalServerSettings.EmailSendTo = LocalRegisteredUserEmail
                End If
                ' Ports from the settings file take precedence over those read from the registry.
                If LocalServerSettings.ChatClientPort <> WOPortClients Then WOPortClients = LocalServerSettings.ChatClientPort
                If LocalServerSettings.ChatPort <> WOPortChat Then WOPortChat = LocalServerSettings.ChatPort
                AuthenticationString = LocalServerSettings.ChatPassword
            End If
            Return SettingsLoaded
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    Public ReadOnly Property LocalInstanceExists() As Boolean
        Get
            Try
                ' True only after a successful registry load with a data path, and when either the
                ' older or the newer server executable exists; the Try returns False if a file
                ' check throws on a malformed AppPath.
                If SettingsLoaded AndAlso DDFPath.Length > 0 AndAlso (My.Computer.FileSystem.FileExists(AppPath + "WOServer.exe") Or WhosOnServerCorePresent) Then Return True
            Catch
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property LocalSettingsExists() As Boolean
        Get
            Return LocalServerSettingsExist
        End Get
    End Property

    Public ReadOnly Property LocalRegistry() As Microsoft.Win32.RegistryKey
        Get
            ' May be Nothing when the writable open in InitSettings returned nothing or threw.
            Return RootRegKeyWritable
        End Get
    End Property

    ''' <summary>
    ''' Write a value into the registry
    ''' </summary>
    ''' <param name="SettingKey">SETTING_NAME </param>
    ''' <param name="Value">SETTING_VALUE </param>
    Public Function LocalRegistryPut(SettingKey As String, Value As String) As Boolean
        Try
            ' If the writable key is Nothing or access is denied, the exception is caught and
            ' False is returned.
            RootRegKeyWritable.SetValue(SettingKey, Value)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function LocalRegistryGet(SettingKey As String) As String
        Try
            ' Reads through the read-only key; a missing value gives "" and a missing key gives ""
            ' through the Catch.
            Return RootRegKey.GetValue(SettingKey, "")
        Catch
            Return ""
        End Try
    End Function

    Public ReadOnly Property LocalRegistryIsWritable As Boolean
        Get
            ' Reflects only whether the writable OpenSubKey call threw, as set in InitSettings.
            Return blnRootRegKeyWritable
        End Get
    End Property

    Public ReadOnly Property LocalRegistryKey() As String
        Get
            Return RegHive
        End Get
    End Property

    Public ReadOnly Property LocalAppTitle() As String
        Get
            Return AppTitle
        End Get
    End Property

    Public ReadOnly Property LocalServerIP() As String
        Get
            Return WOServer
        End Get
    End Property

    Public ReadOnly Property LocalServerPortChat() As Integer
        Get
            Return WOPortChat
        End Get
    End Property

    Public ReadOnly Property LocalServerPortClients() As Integer
        Get
            Return WOPortClients
        End Get
    End Property

    Public ReadOnly Property LocalApplicationRoot() As String
        Get
            Return AppPath
        End Get
    End Property

    Public ReadOnly Property LocalDataPath() As String
        Get
            Return DDFPath
        End Get
    End Property

    Public ReadOnly Property LocalRegisteredUser() As String
        Get
            Return RegisteredUser
        End Get
    End Property

    Public ReadOnly Property LocalRegisteredUserContact() As String
        Get
            Return RegisteredContact
        End Get
    End Property

    Public ReadOnly Property LocalRegisteredUserEmail() As String
        Get
            Return RegisteredEmail
        End Get
    End Property

    Public ReadOnly Property LocalRegisteredSerialNumber() As String
        Get
            Return RegisteredSerial
        End Get
    End Property

    Public ReadOnly Property LocalIsEvaluation() As Boolean
        Get
            Return EvaluationVersion
        End Get
    End Property

    Public ReadOnly Property LocalMaximumClients() As Integer
        Get
            Return MaxClients
        End Get
    End Property

    Public ReadOnly Property LocalDatabaseConnectionString() As String
        Get
            Return ConnectionString
        End Get
    End Property

    Public ReadOnly Property LocalDatabaseName() As String
        Get
            Return DBName
        End Get
    End Property

    Public ReadOnly Property LocalDatabaseCreated() As Boolean
        Get
            ' Any casing of "true" counts; every other value, including empty, gives False.
            If DBCreated.ToLower = "true" Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property LocalAuthenticationString() As String
        Get
            Return AuthenticationString
        End Get
    End Property

    ''' <summary>
    ''' Probes the v7 then v6 settings key, then the same two under WOW6432Node, and stops at the
    ''' first that opens. Then it reads paths, connection string, registration and ports, and sets
    ''' SettingsLoaded only when every read succeeds.
    ''' </summary>
    Private Sub InitSettings()
        Try
            Try
                RootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegHive)
                If RootRegKey Is Nothing Then
                    RegHive = "SOFTWARE\\LorlaRo\\WhosOn\\6\\Settings"
                    RootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegHive)
                End If
                If RootRegKey Is Nothing Then
                    RegHive = "SOFTWARE\\WOW6432Node\\LorlaRo\\WhosOn\\7\\Settings" ' v7 64 bit
                    RootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegHive)
                    If RootRegKey Is Nothing Then
                        RegHive = "SOFTWARE\\WOW6432Node\\LorlaRo\\WhosOn\\6\\Settings" ' v6 64 bit
                        RootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegHive)
                    End If
                    If RootRegKey IsNot Nothing Then
                        WOW64 = "WOW6432Node\\"
                    Else
                        ' Setting LastError here makes the check below skip all value reading.
                        LastError = "could not read Wow6432Node "
                    End If
                End If

                Try
                    ' Opened separately with write access so LocalRegistryPut can write while
                    ' reads keep using RootRegKey.
                    RootRegKeyWritable = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegHive, True)
                    blnRootRegKeyWritable = True
                Catch
                    blnRootRegKeyWritable = False
                End Try


            Catch ex As Exception
                LastError = "Could not read registry " & RegHive
            End Try

            If LastError.Length = 0 Then
                ' The licence key is looked up under the same node, with or without WOW6432Node,
                ' as the settings key.
                LicenceRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\" & WOW64 & "LICENSES\\123-198920-19925")
                If LicenceRegKey IsNot Nothing Then
                    AppTitle = LicenceRegKey.GetValue("AppTitle", "WhosOn")
                    ' Sets shared state in Globals, with a built-in default when the value is
                    ' absent.
                    Globals.AppDomain = LicenceRegKey.GetValue("AppDomain", "http://www.chatvendor.example")
                End If
                Dim i As Integer

                If RootRegKey IsNot Nothing Then
                    ' WhosOn server installed
                    DBCreated = RootRegKey.GetValue("DBCreated", "")
                    DBName = RootRegKey.GetValue("DBName", "")
                    DDFPath = RootRegKey.GetValue("DDFPath", "")
                    AppPath = RootRegKey.GetValue("RootPath", "")
                    If AppPath.Length = 0 Then AppPath = "C:\Program Files (x86)\WhosOn Installable\"
                    ' Appends a trailing backslash so concatenations such as AppPath +
                    ' "WOServer.exe" form valid paths; for example "C:\App" becomes "C:\App\".
                    If Mid(AppPath, AppPath.Length, 1) <> "\" Then AppPath &= "\"
                    If DDFPath.Length = 0 Then DDFPath = "C:\ProgramData\Seldelio Software\WhosOnV7\"

                    ' The .NET form of the connection string is preferred, and the older value is
                    ' used only when it is empty.
                    ConnectionString = RootRegKey.GetValue("DBConnection.NET", "")
                    If ConnectionString Is Nothing Then ConnectionString = ""
                    If ConnectionString.Length = 0 Then ConnectionString = RootRegKey.GetValue("DBConnection", "")

                    ' Expands any encoded part before the provider tokens are stripped, since
                    ' those tokens may be inside the encoded text.
                    ConnectionString = DecodedConnectionString(ConnectionString)

                    ' SqlConnection rejects the OLE DB Provider keyword, so these exact forms,
                    ' with their trailing semicolon, are removed case-insensitively; any other
                    ' provider text stays.
                    ConnectionString = Replace(ConnectionString, "Provider=SQLNCLI;", "", , , CompareMethod.Text)
                    ConnectionString = Replace(ConnectionString, "Provider=SQLNCLI10;", "", , , CompareMethod.Text)
                    ConnectionString = Replace(ConnectionString, "Provider=SQLNCLI11;", "", , , CompareMethod.Text)
                    ConnectionString = Replace(ConnectionString, "Provider=SQLNCLI11.1;", "", , , CompareMethod.Text)
                    ConnectionString = Replace(ConnectionString, "Provider=SQLOLEDB;", "", , , CompareMethod.Text)

                    RegisteredUser = RootRegKey.GetValue("RegisteredUser", "")
                    RegisteredContact = RootRegKey.GetValue("RegisteredUserContact", "")
                    RegisteredEmail = RootRegKey.GetValue("RegisteredEmail", "")
                    RegisteredSerial = RootRegKey.GetValue("SerialNumber", "")
                    ' Keeps only the text before the first comma; for "A,B" the serial becomes
                    ' "A".
                    i = InStr(RegisteredSerial, ",", CompareMethod.Text)
                    If i > 0 Then RegisteredSerial = Mid(RegisteredSerial, 1, i - 1)
                    ' The evaluation flag is the inverse of the serial format check in
                    ' ValidSerialNumber.
                    EvaluationVersion = Not ValidSerialNumber(RegisteredSerial)
                    ' A non-numeric value throws here, the outer Catch records it in LastError,
                    ' and SettingsLoaded stays False.
                    MaxClients = CInt(CStr(RootRegKey.GetValue("RegisteredClients", "10")))
                    WOServer = RootRegKey.GetValue("ChatBind", "127.0.0.1")
                    ' CShort throws on values outside -32768 to 32767, which ends the load the
                    ' same way as a bad client count.
                    WOPortChat = CShort(RootRegKey.GetValue("ChatPort", "8010"))
                    WOPortClients = CShort(RootRegKey.GetValue("ChatClientPort", "8011"))

                    ' An empty bind address or a zero port falls back to the defaults.
                    If WOServer.Length = 0 Then WOServer = "127.0.0.1"
                    If WOPortChat = 0 Then WOPortChat = 8010
                    If WOPortClients = 0 Then WOPortClients = 8011

                    ' Set last, so any earlier exception leaves the load reported as failed.
                    SettingsLoaded = True
                Else
                    LastError = AppTitle + " is not configured."
                End If
                ' The scaling runs even when the settings key was missing. Evaluation copies start
                ' from 9999 and end at 19998; a registered count of 1 or 2 becomes 5, 3 to 5
                ' becomes 10, and 10 becomes 20.
                If EvaluationVersion Then MaxClients = 9999
                Select Case MaxClients
                    Case 1, 2
                        MaxClients = 5
                    Case 3 To 5
                        MaxClients = 10
                    Case Else
                        MaxClients *= 2
                End Select
            End If
        Catch
            LastError = Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' Loads the default transcript template, then the settings file into LocalServerSettings. It
    ''' returns whether a settings file has been loaded, so False means the caller should apply
    ''' defaults.
    ''' </summary>
    Public Function LocalSettingsRead() As Boolean
        Try
            ' With no data folder there is nothing to read, and the caller falls back to defaults.
            If DDFPath.Length = 0 Then Return False
            ReadDefaultChatTranscriptTemplate()

            ' The XML file wins when both exist; the INI file is read only when the XML file is
            ' absent.
            If My.Computer.FileSystem.FileExists(LocalSettingsFilePath) Then
                LocalServerSettings.XML = My.Computer.FileSystem.ReadAllText(LocalSettingsFilePath)
                LocalServerSettingsExist = True
            Else
                Dim INIPath As String = DDFPath & "SETTINGS.INI"
                If My.Computer.FileSystem.FileExists(INIPath) Then
                    LocalServerSettings.INIData = My.Computer.FileSystem.ReadAllText(INIPath)
                    LocalServerSettingsExist = True
                End If
            End If

            Return LocalServerSettingsExist
        Catch
            SystemError("clsLocalServer.ReadLocalSettinsINI", "")
            Return False
        End Try
    End Function

    Public ReadOnly Property LocalSettingsFilePath As String
        Get
            Return DDFPath & "SETTINGS.XML"
        End Get
    End Property

    Public Function LocalSettingsSave() As Boolean
        Try
            Dim X As String = LocalServerSettings.XML
            ' Always saves in XML form, overwriting the file. Settings loaded from SETTINGS.INI
            ' are therefore saved as SETTINGS.XML, which later reads prefer.
            My.Computer.FileSystem.WriteAllText(LocalSettingsFilePath, LocalServerSettings.XML, False)
            Return True
        Catch
            SystemError("clsLocalServer.LocalSettingsSave", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Location of WhosOn or WhosOnServer exe file
    ''' </summary>
    Public ReadOnly Property WhosOnExePath() As String
        Get
            ' The newer server executable is preferred, in the install root first and then under
            ' Core.
            If WhosOnServerCorePresent Then
                If My.Computer.FileSystem.FileExists(AppPath + "WhosOnServer.exe") Then Return AppPath + "WhosOnServer.exe"
                If My.Computer.FileSystem.FileExists(AppPath + "Core\WhosOnServer.exe") Then Return AppPath + "Core\WhosOnServer.exe"
            End If
            ' Returned without checking that the file exists; WhosOnExeVersion performs that
            ' check.
            Return AppPath + "WOServer.exe"
        End Get
    End Property

    Public ReadOnly Property WhosOnServerCorePresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists(AppPath + "WhosOnServer.exe") Then Return True
                If My.Computer.FileSystem.FileExists(AppPath + "Core\WhosOnServer.exe") Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnGlobalGatewayPresent As Boolean
        Get
            Try
                If My.Computer.FileSystem.FileExists(AppPath + "WhosOnGateway.exe") Then Return True
                If My.Computer.FileSystem.FileExists(AppPath + "Core\WhosOnGateway.exe") Then Return True
                If My.Computer.FileSystem.FileExists(AppPath + "GlobalGateway\WhosOnGateway.exe") Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnGatewayExePath() As String
        Get
            If My.Computer.FileSystem.FileExists(AppPath + "WhosOnGateway.exe") Then Return AppPath + "WhosOnGateway.exe"
            If My.Computer.FileSystem.FileExists(AppPath + "Core\WhosOnGateway.exe") Then Return AppPath + "Core\WhosOnGateway.exe"
            If My.Computer.FileSystem.FileExists(AppPath + "GlobalGateway\WhosOnGateway.exe") Then Return AppPath + "GlobalGateway\WhosOnGateway.exe"
            ' Fallback path after the three gateway locations; it is not checked for existence.
            Return AppPath + "WOGateway.exe"
        End Get
    End Property

    Public ReadOnly Property WhosOnQueryExePath() As String
        Get
            ' Fixed path with no existence check; WhosOnQueryExeVersion performs the check.
            Return AppPath + "WOQueryService.exe"
        End Get
    End Property

    Public ReadOnly Property WhosOnOffLineExePath() As String
        Get
            Try
                ' The install root is checked first; otherwise the OfflineServices subfolder path
                ' is returned unchecked.
                If My.Computer.FileSystem.FileExists(AppPath + "WhosOnOfflineServices.exe") Then Return AppPath + "WhosOnOfflineServices.exe"
                Return AppPath + "OfflineServices\WhosOnOfflineServices.exe"
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnExeVersion() As String
        Get
            Try
                ' Three outcomes: the file version, "No local instance." when the file is missing,
                ' or "" when reading throws.
                If My.Computer.FileSystem.FileExists(WhosOnExePath) Then
                    Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(WhosOnExePath)
                    Return fvi.FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnGatewayExeVersion() As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(WhosOnGatewayExePath) Then
                    Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(WhosOnGatewayExePath)
                    Return fvi.FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnQueryExeVersion() As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(WhosOnQueryExePath) Then
                    Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(WhosOnQueryExePath)
                    Return fvi.FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property WhosOnOffLineExeVersion() As String
        Get
            Try
                If My.Computer.FileSystem.FileExists(WhosOnOffLineExePath) Then
                    Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(WhosOnOffLineExePath)
                    Return fvi.FileVersion
                Else
                    Return "No local instance."
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get default chat transcript output template
    ''' </summary>
    ''' <returns>True if read, false does not matter - template reads better from the default Global Settings</returns>
    Private Function ReadDefaultChatTranscriptTemplate() As Boolean
        Try
            If DDFPath.Length = 0 Then Return False

            ' The template file sits in the data folder beside the settings files.
            Dim ChatTemplatePath As String = DDFPath & "ChatTranscriptTemplateDefault.htm"
            If My.Computer.FileSystem.FileExists(ChatTemplatePath) Then
                ' Stored before the settings file is loaded, so this call needs
                ' LocalServerSettings to exist already.
                LocalServerSettings.ChatDefaultTranscriptTemplate = My.Computer.FileSystem.ReadAllText(ChatTemplatePath)
                Return True
            Else
                Return False
            End If
        Catch
            SystemError("clsLocalServer.ReadDefaultChatTranscriptTemplate", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Will decode a string if it is flagged as encoded. If the string is clear returns is as is
    ''' </summary>
    ''' <param name="CString">Encoded or clear connection string</param>
    ''' <returns>Returns decoded connection string</returns>
    Private Function DecodedConnectionString(CString As String) As String
        Try
            ' Finds only the first "{enc:" marker. For "A;{enc:xyz};B", e is "xyz", and that
            ' marker with its closing brace is replaced by the decoded text.
            Dim p1 As Integer = InStr(1, CString, "{enc:", CompareMethod.Text)
            If p1 > 0 Then
                Dim p2 As Integer = InStr(p1, CString, "}", CompareMethod.Text)
                ' Without a closing brace after the marker, the string is returned unchanged.
                If p2 > 0 Then
                    Dim e As String = Mid(CString, p1 + 5, p2 - (p1 + 5))
                    ' Replace swaps every identical copy of the marker, not just the first one.
                    CString = Replace(CString, "{enc:" + e + "}", EncStr(e, "connectstringenc"), , , CompareMethod.Text)
                End If
            End If
            Return CString
        Catch
            Return CString
        End Try
    End Function

    ''' <summary>
    ''' Reverse encryption function for decoding connection strings
    ''' </summary>
    ''' <param name="strS">Encrypted string</param>
    ''' <param name="strP">Password used for encyption</param>
    Private Function EncStr(strS As String, strP As String) As String
        Try
            Dim p As Integer = strP.Length
            For i1 As Integer = 1 To strS.Length
                ' Picks the key character cyclically. When i1 Mod p is 0, the comparison is True,
                ' which converts to -1, giving index p. With the 16-character key, i1 = 16 uses
                ' key character 16 and i1 = 17 wraps to character 1.
                Dim i2 As Integer = Asc(Mid(strP, i1 Mod p - p * (i1 Mod p = 0 And True), 1))
                ' The Mid statement overwrites the character in place with its XOR against the key
                ' character. Applying the same key twice restores the input, so one routine both
                ' encodes and decodes.
                Mid(strS, i1, 1) = Chr(Asc(Mid(strS, i1, 1)) Xor i2)
            Next i1
            Return strS
        Catch
            Return strS
        End Try
    End Function

#Region "Read WhosOn License"

    Private Function ValidSerialNumber(SerialNo As String) As Boolean
        Dim tmp As Integer
        Try
            ' A serial equal to the fixed value built below is valid without the format checks.
            If SerialNo = QUAROVIODevSerial() Then Return True
            ' Otherwise the serial is valid only when it is exactly 30 characters, starts with "6"
            ' and contains exactly four hyphens.
            If SerialNo.Length <> 30 Then Return False
            If Mid(SerialNo, 1, 1) <> "6" Then Return False
            For i As Integer = 1 To SerialNo.Length
                If Mid(SerialNo, i, 1) = "-" Then tmp += 1
            Next
            If tmp <> 4 Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function QUAROVIODevSerial() As String
        Try
            Dim s1 As String = Chr(51)
            Dim s2 As String = Chr(45)
            ' Builds a fixed comparison string by joining character codes and repeated digits, and
            ' returns "" if that throws.
            Return StrDup(3, s1) + s2 + s1 + "0" + s1 + "5" + StrDup(3, "0") + s1 + "00" + s2 + s1 + StrDup(5, "0")
        Catch
            Return ""
        End Try
    End Function

#End Region

End Class
End Namespace
