Imports System.IO

<Collection("Registry")>
Public Class SettingsTests

    <Fact>
    Public Sub LocalSettingsAreReadFromTheRegistry()
        Using reg As New RegistryKeys
            reg.SetValue("RootPath", "/opt/whoson")
            reg.SetValue("DDFPath", "/var/whoson\")
            reg.SetValue("DBConnection", "Provider=SQLOLEDB;Data Source=db1;Initial Catalog=WhosOn;")
            reg.SetValue("GWPort", 9090)
            reg.SetValue("DBCreated", "Yes")
            Dim Settings As New clsWhosOnLocalSettings
            Assert.Equal("/opt/whoson\", Settings.ApplicationRoot)
            Assert.Equal("/opt/whoson\GeoIP\", Settings.GeoIPPath)
            Assert.Equal("/var/whoson\", Settings.DataPath)
            Assert.Equal("Data Source=db1;Initial Catalog=WhosOn;", Settings.ConnectionString)
            Assert.Equal(9090, Settings.GatewayPort)
            Assert.True(Settings.DatabaseCreated)
            ' Values that are not set give their defaults
            Assert.Equal(8443, Settings.GatewayPortSSL)
            Assert.Equal("localhost", Settings.GatewayExternalAddress)
        End Using
    End Sub

    <Fact>
    Public Sub NetConnectionStringComesBeforeTheOldOne()
        Using reg As New RegistryKeys
            reg.SetValue("DBConnection", "Data Source=old")
            reg.SetValue("DBConnection.NET", "Data Source=new")
            Assert.Equal("Data Source=new", New clsWhosOnLocalSettings().ConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceDetailsAreReadAndAMalformedSerialIsNotRegistered()
        Using reg As New RegistryKeys
            reg.SetValue("SerialNumber", "123-4567-89,25")
            reg.SetValue("RegisteredUser", "Test Company")
            reg.SetValue("RegisteredUserContact", "Pat Smith")
            reg.SetValue("RegisteredEmail", "pat@example.com")
            Dim Settings As New clsWhosOnLocalSettings
            Assert.Equal("123-4567-89", Settings.SerialNumber)
            Assert.Equal("Test Company", Settings.RegisteredUser)
            Assert.Equal("Pat Smith", Settings.RegisteredUserName)
            Assert.Equal("pat@example.com", Settings.RegisteredUserEmail)
            Assert.False(Settings.Registered)
        End Using
        Assert.False(New clsWhosOnLocalSettings().Registered)
    End Sub

    <Fact>
    Public Sub SettingsXMLRoundTripsAndProtectsPasswords()
        Dim Source As New clsSettingsXML
        Source.InactivityMins = 25
        Source.NoSpiders = True
        Source.WebPassword = "s3cret-pass"
        Source.WebChartsURL = "http://charts.example/"
        Source.ChatClientSendLocalSettings = False
        Source.UTDefaultLang = "de"
        Dim strXML As String = Source.XML
        Assert.DoesNotContain("s3cret-pass", strXML)

        Dim Target As New clsSettingsXML
        Target.XML = strXML
        Assert.Equal(25, Target.InactivityMins)
        Assert.True(Target.NoSpiders)
        Assert.Equal("s3cret-pass", Target.WebPassword)
        Assert.Equal("http://charts.example/", Target.WebChartsURL)
        Assert.False(Target.ChatClientSendLocalSettings)
        Assert.Equal("de", Target.UTDefaultLang)

        Target.SetDefaults()
        Assert.Equal(10, Target.InactivityMins)
    End Sub

    <Fact>
    Public Sub ReadSettingsXMLLoadsTheDataFolderFileAndFillsBlankEmails()
        Dim strFolder As String = NewTempFolder()
        Dim Source As New clsSettingsXML
        Source.InactivityMins = 40
        File.WriteAllText(Path.Combine(strFolder, "SETTINGS.XML"), Source.XML)
        Using reg As New RegistryKeys
            reg.SetValue("DDFPath", strFolder)
            reg.SetValue("RegisteredEmail", "pat@example.com")
            Dim Settings As New clsWhosOnLocalSettings
            Assert.True(Settings.ReadSettingsXML())
            Assert.Equal(40, Settings.SettingsXML.InactivityMins)
            Assert.Equal("pat@example.com", Settings.SettingsXML.EmailFrom)
            Assert.Equal("pat@example.com", Settings.SettingsXML.EmailSendTo)
        End Using
        ' With no data folder there is no file to read
        Assert.False(New clsWhosOnLocalSettings().ReadSettingsXML())
    End Sub

End Class
