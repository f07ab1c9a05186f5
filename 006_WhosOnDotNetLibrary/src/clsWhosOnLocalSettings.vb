''' <summary>
''' Gathers the local installation's configuration: folder paths, the database connection string,
''' network ports, URLs and licence details. Values come from a lazily created registry object and
''' from files under the data folder. Most getters cache the first non-empty or nonzero value in a
''' private field and fall back to a built-in default otherwise. Every getter except Registered
''' catches exceptions and returns an empty string, zero or False. DataPath feeds ReadSettingsXML
''' and the transcript template, and the connection string passes through a private XOR decoder for
''' an embedded password token. A second class at the end only holds serial-number fields.
''' </summary>
Public Class clsWhosOnLocalSettings

    '------------------------------------------------------------------------------------------------------
    'clsWhosOnLocalSettings Properties and methods to  access local settings XML and registry entries
    '
    'Example Usage: 
    '
    '   Dim objLocalSettings As New clsWhosOnLocalSettings
    '   Dim strPathToDDF = objLocalSettings.DataPath
    '
    '------------------------------------------------------------------------------------------------------

#Region " Private Variables. "

    Private strConnectionString As String = ""
    Private strDataPath As String = ""
    Private strRootPath As String = ""
    Private strGatewayExternal As String = ""
    ''' <summary>
    ''' Zero in this and the other port fields means the value has not been loaded yet, so the
    ''' getter reads the registry again.
    ''' </summary>
    Private intGatewayPort As Integer
    Private intGatewayPortSSL As Integer
    Private intChatPort As Integer
    Private intClientPort As Integer
    Private strAuthString As String = ""
    Private strChatURL As String = ""
    Private strWebChartsURL As String = ""
    Private strChatTranscriptTemplate As String = ""

    ''' <summary>
    ''' These three objects start as Nothing and are created on first access by the properties
    ''' below, except that ReadSettingsXML creates the settings object itself.
    ''' </summary>
    Private objSettingsXML As clsSettingsXML
    Private objSettingsRegistry As clsWhosOnRegistry
    Private objLicence As clsLicence

#End Region

#Region " Public Objects. "

    Public ReadOnly Property SettingsXML() As clsSettingsXML
        Get
            'Lazy Load 
            If objSettingsXML Is Nothing Then objSettingsXML = New clsSettingsXML
            Return objSettingsXML
        End Get
    End Property

    Public ReadOnly Property SettingsRegistry() As clsWhosOnRegistry
        Get
            Try
                'Lazy Load
                If objSettingsRegistry Is Nothing Then objSettingsRegistry = New clsWhosOnRegistry
                Return objSettingsRegistry
            Catch
                ' When the registry object cannot be constructed, callers get Nothing. Their own
                ' Try blocks then turn the resulting exception into their fallback value.
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Licence As clsLicence
        Get
            'Lazy Load 
            If objLicence Is Nothing Then objLicence = New clsLicence
            Return objLicence
        End Get
    End Property


#End Region

#Region " Public Properties. "

    Public ReadOnly Property ApplicationRoot As String
        Get
            Try
                'Get path to root of application.
                If strRootPath.Length = 0 Then
                    ' The value is cached only when non-empty, so an empty registry value is read
                    ' again on the next call.
                    strRootPath = SettingsRegistry.Value("RootPath")
                    ' Ensures a trailing backslash so that callers can append file or folder names
                    ' directly, e.g. "C:\App" becomes "C:\App\".
                    If strRootPath.Length > 0 Then If Mid$(strRootPath, strRootPath.Length, 1) <> "\" Then strRootPath = strRootPath & "\"
                End If
                Return strRootPath
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property GeoIPPath As String
        Get
            Try
                ' If ApplicationRoot is empty, this yields the relative path "GeoIP\".
                Return ApplicationRoot & "GeoIP\"
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property DataPath As String
        Get
            Try
                'Get path to root of chat data.
                If strDataPath.Length = 0 Then
                    strDataPath = SettingsRegistry.Value("DDFPath")
                    If strDataPath.Length > 0 Then If Mid$(strDataPath, strDataPath.Length, 1) <> "\" Then strDataPath = strDataPath & "\"
                End If
                Return strDataPath
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the data-folder file exists, is non-empty, and is loaded and patched
    ''' without an exception. A missing or empty file leaves any earlier settings object untouched
    ''' and returns False.
    ''' </summary>
    Public Function ReadSettingsXML() As Boolean
        Try
            Dim strFilename = DataPath & "SETTINGS.XML"
            If My.Computer.FileSystem.FileExists(strFilename) Then
                'Read setting in from file. 
                Dim strXML As String = My.Computer.FileSystem.ReadAllText(strFilename)
                'If we got a string back
                If strXML.Length > 0 Then
                    'Deserialize
                    If objSettingsXML Is Nothing Then objSettingsXML = New clsSettingsXML
                    objSettingsXML.XML = strXML
                    ' Blank sender and recipient addresses default to the licence's registered
                    ' email. If EmailFrom is Nothing, the exception makes the function return
                    ' False, although the XML has already been assigned.
                    If objSettingsXML.EmailFrom.Length = 0 Then objSettingsXML.EmailFrom = RegisteredUserEmail
                    If objSettingsXML.EmailSendTo.Length = 0 Then objSettingsXML.EmailSendTo = RegisteredUserEmail
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The value is cached after the first non-empty result. When both registry keys are empty, the
    ''' lookup repeats on every call.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Try
                'Get Connection string for database.
                If strConnectionString.Length = 0 Then
                    'Check for .NET Connection String
                    strConnectionString = SettingsRegistry.Value("DBConnection.NET")
                    'If not available then get the old connection string
                    If strConnectionString.Length = 0 Then strConnectionString = SettingsRegistry.Value("DBConnection")
                    'Decode the string if necessary
                    strConnectionString = DecodedConnectionString(strConnectionString)



                    'Variations on Provider=***; only valid for Data Sources. This if accessed from MS Message Queue in VB code it causes problems
                    strConnectionString = strConnectionString.Replace("Provider=SQLNCLI;", "")
                    ' These replacements are exact and case-sensitive and need the trailing
                    ' semicolon, so a provider clause written differently is left in place.
                    ' Decoding happens first so that an encoded token cannot hide a provider
                    ' clause from these lines.
                    strConnectionString = strConnectionString.Replace("Provider=SQLNCLI10;", "")
                    strConnectionString = strConnectionString.Replace("Provider=SQLNCLI11;", "")
                    strConnectionString = strConnectionString.Replace("Provider=SQLNCLI11.1;", "")
                    strConnectionString = strConnectionString.Replace("Provider=SQLOLEDB;", "")
                End If
                Return strConnectionString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Try
                Return Licence.SerialNumber
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Registered As Boolean
        Get
            ' Unlike the other licence pass-throughs, this one has no Try, so an exception from
            ' the licence object reaches the caller.
            Return Licence.Registered
        End Get
    End Property

    Public ReadOnly Property RegisteredUser As String
        Get
            Try
                Return Licence.RegisteredUser
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property RegisteredUserName As String
        Get
            Try
                Return Licence.ContactName
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property RegisteredUserEmail As String
        Get
            Try
                Return Licence.RegisteredEmail
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property GatewayExternalAddress As String
        Get
            Try
                ' Only a non-empty registry value is cached. Otherwise "localhost" is returned and
                ' the registry is read again next time.
                If strGatewayExternal.Length = 0 Then strGatewayExternal = SettingsRegistry.Value("GWExternal")
                If strGatewayExternal.Length > 0 Then
                    Return strGatewayExternal
                Else
                    Return "localhost"
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property GatewayPort As Integer
        Get
            Try
                ' A registry value of 0 keeps the field at zero, so 8080 is returned and the read
                ' is repeated on each call. A negative value is cached, so later calls skip the
                ' registry but still return 8080. On an exception the result is 0, not the
                ' default.
                If intGatewayPort = 0 Then intGatewayPort = SettingsRegistry.IntegerValue("GWPort")
                If intGatewayPort > 0 Then
                    Return intGatewayPort
                Else
                    Return 8080
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property GatewayPortSSL As Integer
        Get
            Try
                ' Follows the same caching rules as GatewayPort, with 8443 as the default.
                If intGatewayPortSSL = 0 Then intGatewayPortSSL = SettingsRegistry.IntegerValue("GWPortSSL")
                If intGatewayPortSSL > 0 Then
                    Return intGatewayPortSSL
                Else
                    Return 8443
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property ChatInterfacePort As Integer
        Get
            Try
                ' Follows the same caching rules as GatewayPort, with 8010 as the default.
                If intChatPort = 0 Then intChatPort = SettingsRegistry.IntegerValue("ChatPort")
                If intChatPort > 0 Then
                    Return intChatPort
                Else
                    Return 8010
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property ChatURL As String
        Get
            Try
                ' An empty registry value is not cached, so the default URL is returned and the
                ' registry is consulted again on later calls.
                If strChatURL.Length = 0 Then strChatURL = SettingsRegistry.Value("ChatURL")
                If strChatURL.Length > 0 Then
                    Return strChatURL
                Else
                    Return "http://localhost/newchat/"
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property WebChartsURL As String
        Get
            Try
                If strWebChartsURL.Length = 0 Then strWebChartsURL = SettingsRegistry.Value("WebChartsURL")
                If strWebChartsURL.Length > 0 Then
                    Return strWebChartsURL
                Else
                    Return "http://localhost/whosoncharts/"
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property DefaultChatTranscriptTemplate As String
        Get
            Try
                If strChatTranscriptTemplate.Length = 0 Then
                    ' A missing or empty template file leaves the cache empty, so the file check
                    ' repeats on each call and an empty string is returned.
                    Dim strFilename As String = DataPath & "ChatTranscriptTemplateDefault.htm"
                    If My.Computer.FileSystem.FileExists(strFilename) Then
                        strChatTranscriptTemplate = My.Computer.FileSystem.ReadAllText(strFilename)
                    End If
                End If
                Return strChatTranscriptTemplate
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property OperatorInterfacePort As Integer
        Get
            Try
                ' Follows the same caching rules as GatewayPort, with 8011 as the default.
                If intClientPort = 0 Then intClientPort = SettingsRegistry.IntegerValue("ChatClientPort")
                If intClientPort > 0 Then
                    Return intClientPort
                Else
                    Return 8011
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property OperatorAuthenticationString As String
        Get
            Try
                ' There is no default here. An empty registry value is returned as an empty string
                ' and re-read next time.
                If strAuthString.Length = 0 Then strAuthString = SettingsRegistry.Value("Authentication")
                Return strAuthString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property DatabaseCreated As Boolean
        Get
            Try
                ' This value is not cached, so every access reads the registry afresh.
                Dim strCreated = SettingsRegistry.Value("DBCreated")
                If strCreated.Length > 0 Then Return strCreated.BoolFromString Else Return False
            Catch
                Return False
            End Try
        End Get
    End Property

#End Region

#Region " Private Functions. "

    ''' <summary>
    ''' Only the first "{enc:...}" token is decoded. A string without one, or without a closing
    ''' brace after it, is returned unchanged.
    ''' </summary>
    Private Function DecodedConnectionString(ByVal CString As String) As String
        'Look for encoded password and if found, decode.
        Try
            Dim EncPoint As Integer
            EncPoint = InStr(1, CString, "{enc:")
            If EncPoint > 0 Then
                Dim EncPointEnd As Integer
                EncPointEnd = InStr(EncPoint, CString, "}")
                If EncPointEnd > 0 Then
                    Dim EncString As String
                    ' InStr is 1-based and the prefix "{enc:" is five characters long. For
                    ' "Password={enc:ABC};" the token starts at 10, the text starts at 15 and the
                    ' brace is at 18, giving "ABC" with length 3.
                    EncString = Mid$(CString, EncPoint + 5, EncPointEnd - (EncPoint + 5))
                    Dim DecString As String
                    DecString = EncStr(EncString, "connectstringenc")
                    ' Quoting a decoded value that contains a semicolon keeps it from being split
                    ' as a key/value separator in the connection string.
                    If InStr(1, DecString, ";") > 0 Then DecString = """" & DecString & """"
                    ' Replace swaps every occurrence of that exact token, braces included, for the
                    ' decoded text.
                    CString = Replace(CString, "{enc:" & EncString & "}", DecString)
                End If
            End If
            Return CString
        Catch
            'if we get an error return the plain text value back
            Return CString
        End Try
    End Function

    Private Function EncStr(ByVal strS As String, ByVal strP As String) As String
        Try
            'This symmetric encoding routine will encode/decode a string of any length using the passphrase -
            'All symbols and punctuation may be used either in the string or the passphrase.
            'The number format in this version provides consistent cross-platform results.
            'Notes: AscW replaced with Asc to provide consistent encoding for higher ASCII characters
            'The same function is used both to encode and decode a string value
            'To encode a string of text with a password:
            '
            'Dim EncryptedString As String
            'EncryptedString = EncStr("Hello World", "Password")
            '
            'To decode that string of text with a password:
            '
            'Dim DecryptedString As String
            'DecryptedString = EncStr(EncryptedString, "Password")
            '
            Dim lngPLen As Integer
            Dim lngP As Integer
            Dim i As Integer
            Dim t As Integer

            lngPLen = strP.Length
            t = strS.Length

            For i = 1 To t
                ' Picks passphrase characters cyclically from 1 to lngPLen. When i Mod lngPLen is
                ' 0, the Boolean True counts as -1, so the index becomes lngPLen. With a length of
                ' 4, i = 4 gives index 4 and i = 5 gives index 1. An empty passphrase makes Mod
                ' divide by zero, which the Catch handles whenever strS is non-empty.
                lngP = Asc(Mid$(strP, i Mod lngPLen - lngPLen * ((i Mod lngPLen = 0)), 1))
                ' The Mid$ statement overwrites character i of the local copy in place with its
                ' code XORed against the passphrase character.
                Mid$(strS, i, 1) = Chr(Asc(Mid$(strS, i, 1)) Xor lngP)
            Next

            Return strS
        Catch
            'if we get an error (ascii chars > 255 ?) return the plain text value back
            Return strS
        End Try
    End Function

#End Region

End Class

''' <summary>
''' Holds serial-number details as public fields with no behaviour. Unset values stay at their
''' defaults of "" for SerialNo, False, 0 and the default Date.
''' </summary>
Public Class clsSerial

    Public SerialNo As String = ""
    Public Valid As Boolean
    Public ResellerID As Integer
    Public ProgID As Integer
    Public EditionID As Integer
    Public Sites As Integer
    Public Clients As Integer
    Public CreatedOn As Date
    Public ValidFor As Integer
    Public Subscription As Boolean
    Public Additional As Boolean

End Class
