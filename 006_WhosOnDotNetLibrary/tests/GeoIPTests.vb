' The tests import the sample CSV files into a SQLite database through clsWhosOnGeoIP, then reopen
' that database to check lookups, licence details, progress reports and refusals. Every test first
' calls ImportSample, which writes MetaGeoIP.db3 into the folder it is given. The lookup tests
' then call Init with the access code, set DatabasePath and call OpenDatabase, or they go through
' the clsWhosOnNetLibrary wrappers instead. Init comes before Import or OpenDatabase in each test,
' and a failed Init leaves both of them failing.
Imports System.IO

Public Class GeoIPTests

    ' Copies the sample CSV files, with 2000 more blocks so that progress is reported, and imports
    ' them the way the import program does
    Private Function ImportSample(Folder As String, Progress As List(Of Integer)) As Boolean
        Dim strCSV As String = NewTempFolder()
        For Each strFile As String In Directory.GetFiles(DataFolder(), "*.csv")
            File.Copy(strFile, Path.Combine(strCSV, Path.GetFileName(strFile)))
        Next
        Using sw As StreamWriter = File.AppendText(Path.Combine(strCSV, "GeoLite2-City-Blocks-IPv4.csv"))
            For i As Integer = 0 To 1999
                sw.WriteLine("100." & (64 + i \ 256) & "." & (i Mod 256) & ".0/24,5128581,,,0,0,,,,5")
            Next
        End Using
        Dim GeoIP As New clsWhosOnGeoIP
        ' The handler is attached before Import runs, so every percentage the import raises lands
        ' in Progress.
        AddHandler GeoIP.ImportProgress, Sub(p) Progress.Add(p)
        GeoIP.Init("QUAROVIO_GEOIP2018")
        GeoIP.DatabasePath = Folder
        GeoIP.DatabaseRegisteredTo = "Test Company"
        GeoIP.DatabaseEdition = "Full"
        GeoIP.ImportPath = strCSV
        GeoIP.ImportLocationsLanguage = "en"
        ' Import reads the files from ImportPath and stamps the database with the registered name
        ' and edition set above. The database is closed before returning, so the tests can open
        ' the file again.
        Dim blnRes As Boolean = GeoIP.Import()
        GeoIP.CloseDatabase()
        Return blnRes
    End Function

    <Fact>
    Public Sub ImportBuildsLicencedDatabaseThatLooksUpAddresses()
        Dim strFolder As String = NewTempFolder()
        Dim lstProgress As New List(Of Integer)
        Assert.True(ImportSample(strFolder, lstProgress))
        Assert.True(File.Exists(Path.Combine(strFolder, "MetaGeoIP.db3")))
        Assert.NotEmpty(lstProgress)
        ' Only the last reported value is checked, and it must be a percentage in the range 1 to
        ' 100.
        Assert.InRange(lstProgress.Last, 1, 100)

        Dim GeoIP As New clsWhosOnGeoIP
        Assert.True(GeoIP.Init("QUAROVIO_GEOIP2018"))
        GeoIP.DatabasePath = strFolder
        Assert.True(GeoIP.OpenDatabase(), GeoIP.LastError)
        Assert.Equal("Test Company", GeoIP.DatabaseRegisteredTo)
        Assert.Equal("Full", GeoIP.DatabaseEdition)
        ' 2000 of these blocks are the ones ImportSample appends, so the rest come from the sample
        ' blocks file.
        Assert.Equal(2002, GeoIP.DatabaseBlocksCount)

        Assert.True(GeoIP.LookupIP("81.2.69.10"))
        Assert.Equal("London", GeoIP.LastResultCity)
        Assert.Equal("GB", GeoIP.LastResultCountryISO)
        Assert.Equal("United Kingdom", GeoIP.LastResultCountryName)
        Assert.Equal("Acme Widgets, Ltd", GeoIP.LastResultOrganization)
        Assert.False(GeoIP.LastResultIsISP)
        ' A block with no location of its own takes its registered location
        Assert.True(GeoIP.LookupIP("198.51.100.7"))
        Assert.Equal("New York", GeoIP.LastResultCity)
        ' An address below every block finds nothing
        Assert.False(GeoIP.LookupIP("1.1.1.1"))
        ' A failed lookup leaves the country name empty, so no result from the earlier lookup
        ' remains.
        Assert.Equal("", GeoIP.LastResultCountryName)
        ' So does an address above a block but outside it
        Assert.False(GeoIP.LookupIP("198.51.101.1"))
        GeoIP.CloseDatabase()
    End Sub

    <Fact>
    Public Sub LibraryWrappersLookUpAndLocalAddressesAreHome()
        Dim strFolder As String = NewTempFolder()
        Assert.True(ImportSample(strFolder, New List(Of Integer)))
        Dim Library As New clsWhosOnNetLibrary
        Assert.True(Library.GeoIPInit("QUAROVIO_GEOIP2018", True, strFolder), Library.SystemErrorLast)
        Assert.Equal("Test Company", Library.GeoIPDatabaseRegisteredName)
        Assert.Equal("United States", Library.GeoIPLookupCountryName("198.51.100.7"))
        ' A 192.168 private address is reported with country Local and city Home.
        Assert.True(Library.GeoIPLookup("192.168.1.20"))
        Assert.Equal("Local", Library.GeoIPLastResultCountryName)
        Assert.Equal("Home", Library.GeoIPLastResultCity)
        ' The private range 172.16.0.0/12 runs to 172.31
        Assert.True(Library.GeoIPLookup("172.20.1.5"))
        Assert.Equal("Local", Library.GeoIPLastResultCountryName)
        Library.GeoIPClose()
    End Sub

    <Fact>
    Public Sub WrongAccessCodeKeepsDatabaseShut()
        Dim strFolder As String = NewTempFolder()
        Assert.True(ImportSample(strFolder, New List(Of Integer)))
        Dim GeoIP As New clsWhosOnGeoIP
        ' An unknown access code makes Init return False. OpenDatabase, LookupIP and Import then
        ' all fail, even though a valid database already sits in the folder.
        Assert.False(GeoIP.Init("SOMETHING_ELSE"))
        GeoIP.DatabasePath = strFolder
        Assert.False(GeoIP.OpenDatabase())
        Assert.False(GeoIP.LookupIP("81.2.69.10"))
        Assert.False(GeoIP.Import())
    End Sub

    <Fact>
    Public Sub DatabaseWithAlteredOwnerIsNotLicenced()
        Dim strFolder As String = NewTempFolder()
        Assert.True(ImportSample(strFolder, New List(Of Integer)))
        ' The licence row is keyed on the name: changing it must fail the check
        Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(strFolder, "MetaGeoIP.db3"))
            cn.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand("UPDATE SeldelioSoftware SET Name=@Name", cn)
                cmd.Parameters.AddWithValue("@Name", "Someone Else")
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim GeoIP As New clsWhosOnGeoIP
        GeoIP.Init("QUAROVIO_GEOIP2018")
        GeoIP.DatabasePath = strFolder
        Assert.False(GeoIP.OpenDatabase())
        ' LastError carries the reason, so the test can tell a licence failure apart from a
        ' missing file.
        Assert.Contains("Not Licenced", GeoIP.LastError)
    End Sub

End Class
