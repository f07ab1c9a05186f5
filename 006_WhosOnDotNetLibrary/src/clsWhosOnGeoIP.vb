' Wraps a geolocation database object with an access gate, an in-memory result cache and a CSV
' importer. Init must succeed before OpenDatabase, LookupIP or Import do anything, because each
' checks the flag that only Init sets. Init also builds the cache when caching is on. LookupIP
' answers private addresses from a fixed local result; otherwise it tries the cache and then the
' database, and stores the outcome for the LastResult properties to read. Import opens the
' database, bulk-loads three CSV files in batched transactions and raises ImportProgress as a
' percentage of the precounted total rows.
Imports System.Runtime.Caching

Public Class clsWhosOnGeoIP

    ''' <summary>
    ''' Does all storage work. This class only forwards paths, metadata and records to it, and
    ''' shares the same Globals object with it, so both sides write one LastError.
    ''' </summary>
    Private DataBase As clsGeoIPDatabase
    Private Globals As clsGlobals

    ''' <summary>
    ''' Default folder under the machine-wide application data directory. strImportPath copies this
    ''' value when the object is constructed, so later changes to DatabasePath do not move the
    ''' import folder.
    ''' </summary>
    Private strDatabasePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Seldelio Software"
    Private strFileName As String = "MetaGeoIP.db3"

    Private strLastError As String = ""

    Private strImportPath As String = strDatabasePath & "\"

    ''' <summary>
    ''' These file names are joined to strImportPath by the private Import...FileName properties;
    ''' ImportLocationsLanguage swaps the locations name.
    ''' </summary>
    Private strBlocksName As String = "GeoLite2-City-Blocks-IPv4.csv"
    Private strLocationsName As String = "GeoLite2-City-Locations-en.csv"
    Private strOrganizationsName As String = "GeoIP2-ISP-Blocks-IPv4.csv"
    Private strLocationsLanguage As String = "en"
    ''' <summary>
    ''' Replaced by the part of the Init access code after the colon, and passed to the database in
    ''' Init and OpenDatabase.
    ''' </summary>
    Private strLicenceKey As String = "YOUR_LICENCE_KEY"

    Private Opened As Boolean

    ''' <summary>
    ''' Result of the latest LookupIP call. It is set to Nothing at the start of each call, so after
    ''' a failed lookup every LastResult property returns its empty default.
    ''' </summary>
    Private LookupResult As clsLookupResult
    Private intLookupsCount As Integer

    ''' <summary>
    ''' Set only by a successful Init; LookupIP, Import and OpenDatabase all check it first.
    ''' </summary>
    Private blnAccessGranted As Boolean

    ''' <summary>
    ''' Rows added across all three imports in one Import run; it is the numerator of the progress
    ''' percentage.
    ''' </summary>
    Private intImportRecordsDone As Integer
    Private intLookupCacheHits As Integer
    ''' <summary>
    ''' Sum of the three file row counts. It is computed once and kept while nonzero, so it is not
    ''' recounted when the import files or ImportPath change.
    ''' </summary>
    Private intImportTotalRecords As Integer

    ''' <summary>
    ''' Shared result returned for every private address. LookupIP overwrites its IPAddress each
    ''' time, so earlier references to this object also show the newest local address.
    ''' </summary>
    Private objLocalIPResult As clsLookupResult

    ''' <summary>
    ''' Created by CreateCache and disposed and rebuilt by ResetCache. It stays Nothing until Init
    ''' or OpenDatabase runs with caching on.
    ''' </summary>
    Private Cache As MemoryCache
    ''' <summary>
    ''' The same policy object is passed to every Cache.Set, so its sliding expiration governs each
    ''' entry as it is stored.
    ''' </summary>
    Private CacheItemPolicy As CacheItemPolicy

    Private blnUseCache As Boolean = True
    Private intCacheExpirationHours As Integer = 12

    ''' <summary>
    ''' Raised on the importing thread after each committed batch, with a value from 0 to 100.
    ''' </summary>
    Public Event ImportProgress(PercentageDone As Integer)

    ''' <summary>
    ''' Errors here are ignored. The local result is built once so that private addresses never
    ''' reach the database.
    ''' </summary>
    Public Sub New()
        On Error Resume Next

        Globals = New clsGlobals
        DataBase = New clsGeoIPDatabase
        DataBase.Globals = Globals

        objLocalIPResult = New clsLookupResult
        objLocalIPResult.City = "Home"
        objLocalIPResult.CountryName = "Local"
        objLocalIPResult.CountryISO = "--"

    End Sub
#Region "Cache Properties"


    Public Property UseCache As Boolean
        Get
            Return blnUseCache
        End Get
        Set(value As Boolean)
            blnUseCache = value
        End Set
    End Property

    Public Property CacheExpirationHours As Integer
        ' Specifies the duration of the cache 
        Get
            Return intCacheExpirationHours
        End Get

        Set(value As Integer)
            ' Sets the cache expiration hours only when the value is not equal to the current 
            If Not value = intCacheExpirationHours Then

                intCacheExpirationHours = value

                ' If the cache has not been built yet, only the field changes and CreateCache
                ' reads it later. For example, setting 6 makes a TimeSpan of 6 hours, so an entry
                ' that is not read for 6 hours is dropped.
                If CacheItemPolicy IsNot Nothing Then
                    CacheItemPolicy.SlidingExpiration = New TimeSpan(value, 0, 0)
                End If

            End If
        End Set
    End Property

#End Region

#Region "LastLookup Properties"

    Public ReadOnly Property LastResult As clsLookupResult
        Get
            Return LookupResult
        End Get
    End Property

    Public ReadOnly Property LastResultLocationDetail As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.LocationDetail
        End Get
    End Property

    Public ReadOnly Property LastResultGeoNameID As Integer
        Get
            If LookupResult Is Nothing Then Return 0
            Return LookupResult.GeoNameID
        End Get
    End Property

    Public ReadOnly Property LastResultLocationDetailWithCoords As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.LocationDetailWithCoords
        End Get
    End Property

    Public ReadOnly Property LastResultCountryName As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.CountryName
        End Get
    End Property

    Public ReadOnly Property LastResultCountryISO As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.CountryISO
        End Get
    End Property

    Public ReadOnly Property LastResultCity As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.City
        End Get
    End Property

    Public ReadOnly Property LastResultRegionISO As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.RegionISO
        End Get
    End Property

    Public ReadOnly Property LastResultRegionName As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.RegionName
        End Get
    End Property

    Public ReadOnly Property LastResultOrganization As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.OrganizationOrISP
        End Get
    End Property

    Public ReadOnly Property LastResultIsISP As Boolean
        Get
            ' Returns True, not False, when no lookup result is held.
            If LookupResult Is Nothing Then Return True
            Return LookupResult.IsISP
        End Get
    End Property

    Public ReadOnly Property LastResultLattitude As Single
        Get
            If LookupResult Is Nothing Then Return 0
            Return LookupResult.Lattitude
        End Get
    End Property

    Public ReadOnly Property LastResultLongitude As Single
        Get
            If LookupResult Is Nothing Then Return 0
            Return LookupResult.Longitude
        End Get
    End Property

    Public ReadOnly Property LastResultRadius As Integer
        Get
            If LookupResult Is Nothing Then Return 0
            Return LookupResult.Radius
        End Get
    End Property

    Public ReadOnly Property LastResultPostCode As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.PostCode
        End Get
    End Property

    Public ReadOnly Property LastResultMetro As String
        Get
            If LookupResult Is Nothing Then Return ""
            Return LookupResult.MetroCode
        End Get
    End Property

    ''' <summary>
    ''' Counts only lookups that get past the local address check, whether or not they find a
    ''' result. Init, OpenDatabase and CloseDatabase clear it.
    ''' </summary>
    Public Property LookupsCount As Integer
        Get
            Return intLookupsCount
        End Get
        Set(value As Integer)
            intLookupsCount = value
        End Set
    End Property

    ''' <summary>
    ''' Incremented only when the cache returns a stored result. Cleared along with the lookups
    ''' count, and also by ResetCache.
    ''' </summary>
    Public Property LookupsCacheHitsCount As Integer
        Get
            Return intLookupCacheHits
        End Get
        Set(value As Integer)
            intLookupCacheHits = value
        End Set
    End Property

    ''' <summary>
    ''' Steps run in order: access check, local range check, cache, then database. Local addresses
    ''' return before the lookups count is incremented. With caching on, a miss queries the database
    ''' and stores only non-Nothing results, so an address with no match queries the database every
    ''' time. Any exception, including one from a cache that is still Nothing, is reported through
    ''' SystemError and gives False.
    ''' </summary>
    Public Function LookupIP(IPAddress As String) As Boolean
        ' Attempts To lookup the specified IP in the Database,
        ' Returns True If the lookup was successful, false otherwise
        Try
            If Not blnAccessGranted Then
                Globals.LastError = "Not Inited"
                Return False
            End If

            LookupResult = Nothing

            'Check for local addresses
            If Me.IsLocalIPAddress(IPAddress) Then
                LookupResult = objLocalIPResult
                LookupResult.IPAddress = IPAddress
                Return True
            End If

            If blnUseCache Then

                'Query the cache first.
                LookupResult = Cache.Get(IPAddress)

                If LookupResult Is Nothing Then
                    'Not in the cache, perform db lookup
                    LookupResult = DataBase.LookupIP(IPAddress)
                    If LookupResult IsNot Nothing Then
                        'Cache the result
                        Cache.Set(IPAddress, LookupResult, CacheItemPolicy)
                    End If
                Else
                    ' A hit skips the database and is counted here as well as in intLookupsCount
                    ' below.
                    intLookupCacheHits += 1
                End If

            Else
                LookupResult = DataBase.LookupIP(IPAddress)
            End If

            intLookupsCount += 1

            If LookupResult IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch
            Globals.SystemError("LookupIP")
            Return False
        End Try
    End Function

#End Region

    Public ReadOnly Property IsLocalIPAddress(IPAddress As String) As Boolean
        Get
            If IPAddress Like "127.0.*" Then Return True
            If IPAddress Like "192.168.*" Then Return True
            If IPAddress Like "10.*" Then Return True
            If IPAddress Like "172.1[6-9].*" Then Return True
            If IPAddress Like "172.2#.*" Then Return True
            If IPAddress Like "172.3[01].*" Then Return True

            Return False
        End Get
    End Property

#Region "Database Properties"

    ''' <summary>
    ''' Passes the folder to the database only when it differs from the current value. The import
    ''' folder is separate and is set through ImportPath.
    ''' </summary>
    Public Property DatabasePath As String
        Get
            Return strDatabasePath
        End Get
        Set(value As String)
            If strDatabasePath = value Then Exit Property
            strDatabasePath = value
            DataBase.DatabaseFolder = strDatabasePath
        End Set
    End Property

    Public Property DatabaseFileName As String
        Get
            Return strFileName
        End Get

        Set(value As String)
            If strFileName = value Then Exit Property
            strFileName = value
            DataBase.DatabaseFileName = strFileName
        End Set
    End Property

#Region "DatabaseMetadata"
    Public Property DatabaseEdition As String
        Get
            Return DataBase.DatabaseEdition
        End Get
        Set(value As String)
            DataBase.DatabaseEdition = value
        End Set
    End Property

    Public Property DatabaseRegisteredTo As String
        Get
            Return DataBase.DatabaseRegisteredTo
        End Get
        Set(value As String)
            DataBase.DatabaseRegisteredTo = value
        End Set
    End Property

    Public Property DatabaseLicenceKey As String
        Get
            Return DataBase.DatabaseLicenceKey
        End Get
        Set(value As String)
            DataBase.DatabaseLicenceKey = value
        End Set
    End Property

    Public ReadOnly Property DatabaseIsLicenced As Boolean
        Get
            Return DataBase.DatabaseIsLicenced
        End Get
    End Property

    Public ReadOnly Property DatabaseCreatedDate As String
        Get
            Return DataBase.DatabaseCreatedOn
        End Get
    End Property

    ''' <summary>
    ''' Has no declared return type, so it returns Object; an exception becomes False.
    ''' </summary>
    Public Function DatabaseCheckForUpdatedFile(UpdatedFilePath As String)
        Try
            Return DataBase.CheckForUpdatedFile(UpdatedFilePath)
        Catch
            Return False
        End Try
    End Function

#End Region

    Public ReadOnly Property DatabaseBlocksCount As Integer
        Get
            Return DataBase.DatabaseBlocksCount
        End Get
    End Property

#End Region

#Region "Import Properties"

    ''' <summary>
    ''' A nonempty path gets a trailing backslash so file names can be appended directly; for
    ''' example, "C:\Data" becomes "C:\Data\". An empty path stays empty, leaving bare file names
    ''' that resolve against the current directory.
    ''' </summary>
    Public Property ImportPath As String
        Get
            Return strImportPath
        End Get
        Set(value As String)

            If value.Length > 0 Then
                If Not Mid(value, value.Length, 1) = "\" Then
                    value = value & "\"
                End If
            End If

            strImportPath = value
        End Set
    End Property

    Private ReadOnly Property ImportBlocksFileName As String
        Get
            Return strImportPath & strBlocksName
        End Get
    End Property

    Private ReadOnly Property ImportLocationsFileName As String
        Get
            Return strImportPath & strLocationsName
        End Get
    End Property

    Public Property ImportLocationsLanguage As String
        Get
            Return strLocationsLanguage
        End Get
        Set(value As String)
            ' Codes are compared in lower case. "pt" and "pt-br" share one file, as do "zh" and
            ' "zh-cn". An unknown code selects the English file but leaves the stored language as
            ' it was.
            Select Case value.ToLower
                Case "en"
                    strLocationsName = "GeoLite2-City-Locations-en.csv"
                    strLocationsLanguage = value
                Case "fr"
                    strLocationsName = "GeoLite2-City-Locations-fr.csv"
                    strLocationsLanguage = value
                Case "de"
                    strLocationsName = "GeoLite2-City-Locations-de.csv"
                    strLocationsLanguage = value
                Case "es"
                    strLocationsName = "GeoLite2-City-Locations-es.csv"
                    strLocationsLanguage = value
                Case "ja"
                    strLocationsName = "GeoLite2-City-Locations-ja.csv"
                    strLocationsLanguage = value
                Case "pt", "pt-br"
                    strLocationsName = "GeoLite2-City-Locations-pt-BR.csv"
                    strLocationsLanguage = value
                Case "ru"
                    strLocationsName = "GeoLite2-City-Locations-ru.csv"
                    strLocationsLanguage = value
                Case "zh", "zh-cn"
                    strLocationsName = "GeoLite2-City-Locations-zh-CN.csv"
                    strLocationsLanguage = value
                Case Else
                    strLocationsName = "GeoLite2-City-Locations-en.csv"
            End Select
        End Set
    End Property

    Private ReadOnly Property ImportOrganizationsFileName As String
        Get
            Return strImportPath & strOrganizationsName
        End Get
    End Property

    ''' <summary>
    ''' Each count reads the whole file through CountLines, giving -1 when the file is missing and
    ''' -2 on an error.
    ''' </summary>
    Public ReadOnly Property ImportBlocksCount As Integer
        Get
            Return Me.CountLines(ImportBlocksFileName)
        End Get
    End Property

    Public ReadOnly Property ImportLocationsCount As Integer
        Get
            Return Me.CountLines(ImportLocationsFileName)
        End Get
    End Property

    Public ReadOnly Property ImportOrganizationsCount As Integer
        Get
            Return Me.CountLines(ImportOrganizationsFileName)
        End Get
    End Property

#End Region

    Private Sub SetWritePragmas()
        On Error Resume Next
        DataBase.ExecuteSQL("PRAGMA JOURNAL_MODE = OFF;")
        DataBase.ExecuteSQL("PRAGMA SYNCHRONOUS = NORMAL;")
        DataBase.ExecuteSQL("PRAGMA LOCKING_MODE = EXCLUSIVE;")
    End Sub

    ''' <summary>
    ''' Skips the header and counts the lines after it, so a header plus 5000 rows returns 5000.
    ''' Returns -1 for an empty name or a missing file, and -2 on any exception.
    ''' </summary>
    Private Function CountLines(ByVal FileName As String) As Integer
        Try
            If FileName.Length = 0 Then Return -1
            If Not My.Computer.FileSystem.FileExists(FileName) Then
                Return -1
            End If

            Dim MyReader As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(FileName)
            Dim LineCount As Integer
            MyReader.ReadLine() 'Skip Title Record
            Do
                MyReader.ReadLine()
                LineCount += 1
            Loop Until MyReader.EndOfStream
            MyReader.Close()
            Return LineCount
        Catch
            Globals.SystemError("CountLines")
            Return -2
        End Try
    End Function

#Region "Import Operations"

    ''' <summary>
    ''' Sums the three file counts on the first read and keeps the value. Import fills the same
    ''' field, so reading this before or after Import gives the same stored number.
    ''' </summary>
    Public ReadOnly Property ImportTotalRecords As Integer
        Get
            If intImportTotalRecords = 0 Then
                intImportTotalRecords = ImportBlocksCount + ImportLocationsCount + ImportOrganizationsCount
            End If
            Return intImportTotalRecords
        End Get
    End Property

    ''' <summary>
    ''' Requires Init and all three files to exist. Runs Locations, then Blocks, then Organizations,
    ''' stopping at the first that returns zero or a negative code; the database is closed on both
    ''' the success and failure paths. intImportRecordsDone is reset on each run, but the total is
    ''' not.
    ''' </summary>
    Public Function Import() As Boolean
        'Opens the database, and then imports Blocks, Locations & Organizations files.
        'Return True if all successful, False otherwise.
        Try
            If Not blnAccessGranted Then
                Return False
            End If

            If My.Computer.FileSystem.FileExists(ImportBlocksFileName) = False Or My.Computer.FileSystem.FileExists(ImportLocationsFileName) = False Or My.Computer.FileSystem.FileExists(ImportOrganizationsFileName) = False Then ' GEOIP Files Are Missing
                Globals.LastError = "Import Files Not Found In " & strImportPath
                Return False
            End If

            'Open the database
            If Not DataBase.Open(True) Then
                Globals.LastError = "Could not open database " & Globals.LastError
                Return False
            End If

            SetWritePragmas()

            intImportRecordsDone = 0
            'Get the total number of records
            If intImportTotalRecords = 0 Then
                intImportTotalRecords = ImportBlocksCount + ImportLocationsCount + ImportOrganizationsCount
            End If

            ' Each step runs only if the one before it added at least one row, so later files are
            ' never loaded after an earlier one fails.
            If Me.ImportLocations > 0 Then
                If Me.ImportBlocks > 0 Then
                    If Me.ImportOrganizations > 0 Then
                        DataBase.Close()
                        'Return True if all have imported records.
                        Return True
                    End If
                End If
            End If

            DataBase.Close()
            'Failed somewhere If We're Still Here
            Return False

        Catch
            Globals.SystemError("ImportAll")
            Return False
        End Try
    End Function

    Private Sub PostImportProgress()

        On Error Resume Next

        FireImportProgress()

    End Sub

    ''' <summary>
    ''' Percentage is rows done over the precomputed total. For 2000 of 300000 rows the ratio is
    ''' 0.667, which is rounded to 1 when stored in the Integer. It stays 0 when the total is 0 and
    ''' is capped at 100 when the total undercounts. The 1 ms sleep yields the thread after each
    ''' event.
    ''' </summary>
    Private Sub FireImportProgress()

        On Error Resume Next

        Dim PercentageDone As Integer
        If intImportTotalRecords > 0 Then
            PercentageDone = (intImportRecordsDone / intImportTotalRecords) * 100
        End If

        If PercentageDone > 100 Then PercentageDone = 100

        RaiseEvent ImportProgress(PercentageDone)
        System.Threading.Thread.Sleep(1)

    End Sub

    ''' <summary>
    ''' Reads the blocks file line by line after the header and parses each line with
    ''' clsImportRecord. Every 2000 added rows it reports progress, commits, and starts a new
    ''' transaction, so a failed commit or begin stops the loop. An empty line is skipped and leaves
    ''' Imported at its previous value. The final EndTransaction commits the last partial batch.
    ''' </summary>
    Private Function ImportBlocks() As Integer
        'Imports the blocks file
        'Returns -1 if the file doesn't exist, -2 if the db wasn't open otherwise the number of records
        'imported, or -3 if there is an error.
        Dim MyReader As IO.StreamReader = Nothing
        Try
            Dim NumImported As Integer
            Dim Imported As Boolean
            Dim NumProcessed As Integer

            If ImportBlocksFileName.Length = 0 Then Return -1
            If My.Computer.FileSystem.FileExists(ImportBlocksFileName) = False Then Return -1
            If DataBase.Opened = False Then Return -2
            MyReader = My.Computer.FileSystem.OpenTextFileReader(ImportBlocksFileName)
            DataBase.BeginTransaction()
            MyReader.ReadLine() ' Skip Title Record  
            Dim strLine As String
            Do
                strLine = MyReader.ReadLine
                If strLine.Length > 0 Then
                    Dim rcrData As New clsImportRecord(strLine)
                    Imported = DataBase.AddBlock(rcrData)
                    If Imported Then
                        NumImported += 1
                        intImportRecordsDone += 1
                        NumProcessed += 1
                        If NumProcessed = 2000 Then
                            PostImportProgress()
                            NumProcessed = 0
                            Imported = DataBase.EndTransaction()
                            If Imported Then Imported = DataBase.BeginTransaction
                        End If
                    End If
                End If
            Loop Until MyReader.EndOfStream Or Not Imported
            DataBase.EndTransaction()
            MyReader.Close()
            Return NumImported
        Catch
            Globals.SystemError("ImportBlocks")
            If MyReader IsNot Nothing Then MyReader.Close()
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Loads the whole locations file into a Chilkat Csv in memory as UTF-8 and walks the rows from
    ''' 1, skipping the header. Columns 1 to 3 are not read. Column 0 goes through Val, so
    ''' non-numeric text becomes 0. Commits every 1000 added rows and stops at the first row
    ''' AddLocation rejects or the first failed commit.
    ''' </summary>
    Private Function ImportLocations() As Integer
        'Imports the Locations file.
        'Returns -1 if the locations file does not exist, -2 if the database wasn't open. otherwise the
        'number of records imported or -3 if there is an error.

        Try
            Dim NumImported As Integer
            Dim Imported As Boolean
            Dim NumProcessed As Integer

            If ImportLocationsFileName.Length = 0 Then Return -1
            If My.Computer.FileSystem.FileExists(ImportLocationsFileName) = False Then Return -1
            If DataBase.Opened = False Then Return -2

            Dim MyReader As New Chilkat.Csv
            DataBase.BeginTransaction()
            MyReader.LoadFile2(ImportLocationsFileName, "utf-8")

            For RowNumber = 1 To MyReader.NumRows - 1
                Dim rcrLocation As New clsImportLocationRecord
                rcrLocation.LocationID = Val(MyReader.GetCell(RowNumber, 0))
                rcrLocation.CountryISO = MyReader.GetCell(RowNumber, 4)
                rcrLocation.CountryName = MyReader.GetCell(RowNumber, 5)
                rcrLocation.SubDivision1ISO = MyReader.GetCell(RowNumber, 6)
                rcrLocation.SubDivision1Name = MyReader.GetCell(RowNumber, 7)
                rcrLocation.SubDivision2ISO = MyReader.GetCell(RowNumber, 8)
                rcrLocation.SubDivision2Name = MyReader.GetCell(RowNumber, 9)
                rcrLocation.City = MyReader.GetCell(RowNumber, 10)
                rcrLocation.MetroCode = MyReader.GetCell(RowNumber, 11)
                Imported = DataBase.AddLocation(rcrLocation)
                If Imported Then
                    NumImported += 1
                    intImportRecordsDone += 1
                    NumProcessed += 1
                    If NumProcessed = 1000 Then
                        PostImportProgress()
                        NumProcessed = 0
                        Imported = DataBase.EndTransaction
                        If Imported Then Imported = DataBase.BeginTransaction
                    End If
                End If
                If Not Imported Then
                    Exit For
                End If
            Next

            DataBase.EndTransaction()
            MyReader = Nothing
            Return NumImported
        Catch
            Globals.SystemError("ImportLocations")
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Uses the same batch pattern as ImportLocations for the organizations file, reading columns 0
    ''' to 4 as CIDR, ISP, organization and autonomous system fields. Returns -1 for a missing file,
    ''' -2 for a closed database, -3 on an exception, and otherwise the number of rows added.
    ''' </summary>
    Private Function ImportOrganizations() As Integer

        Try
            Dim NumImported As Integer
            Dim Imported As Boolean
            Dim NumProcessed As Integer

            If ImportOrganizationsFileName.Length = 0 Then Return -1
            If My.Computer.FileSystem.FileExists(ImportOrganizationsFileName) = False Then Return -1
            If DataBase.Opened = False Then Return -2

            Dim MyReader As New Chilkat.Csv
            DataBase.BeginTransaction()
            MyReader.LoadFile2(ImportOrganizationsFileName, "utf-8")
            For RowNumber = 1 To MyReader.NumRows - 1
                Dim rcrOrg As New clsImportOrganizationRecord
                rcrOrg.CIDR = MyReader.GetCell(RowNumber, 0)
                rcrOrg.ISP = MyReader.GetCell(RowNumber, 1)
                rcrOrg.Organization = MyReader.GetCell(RowNumber, 2)
                rcrOrg.AutonomousID = MyReader.GetCell(RowNumber, 3)
                rcrOrg.AutonomousName = MyReader.GetCell(RowNumber, 4)
                Imported = DataBase.AddOrganization(rcrOrg)
                If Imported Then
                    NumImported += 1
                    intImportRecordsDone += 1
                    NumProcessed += 1
                    If NumProcessed = 1000 Then
                        PostImportProgress()
                        NumProcessed = 0
                        Imported = DataBase.EndTransaction
                        If Imported Then Imported = DataBase.BeginTransaction
                    End If
                End If
                If Not Imported Then
                    Exit For
                End If
            Next RowNumber
            DataBase.EndTransaction()
            MyReader = Nothing
            Return NumImported
        Catch
            Globals.SystemError("ImportOrganizations")
            Return -3
        End Try

    End Function

#End Region

#Region "WhosOnGeoIP Procedures"

    ''' <summary>
    ''' Reads the LastError shared with the database object, so errors from either side appear here.
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            Try
                Return Globals.LastError
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Closing also clears the lookup counters and rebuilds the cache, so results cached before
    ''' closing are not served after reopening. Returns False only if the database object is missing
    ''' or closing throws.
    ''' </summary>
    Public Function CloseDatabase() As Boolean
        Try
            If DataBase IsNot Nothing Then
                DataBase.Close()
                intLookupsCount = 0
                ResetCache()
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the hit count even when there is no cache, then disposes the old cache and builds a
    ''' new empty one. Any failure turns caching off.
    ''' </summary>
    Private Function ResetCache() As Boolean

        Try
            intLookupCacheHits = 0

            If Cache Is Nothing Then Return False

            Cache.Dispose()
            Return CreateCache()

        Catch

            blnUseCache = False
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Builds a named cache capped at 20 megabytes, plus a sliding expiration policy from
    ''' intCacheExpirationHours, which is 12 hours by default. A failure turns caching off, so
    ''' LookupIP then goes straight to the database.
    ''' </summary>
    Private Function CreateCache() As Boolean

        Try
            Dim properties As New System.Collections.Specialized.NameValueCollection
            properties.Add("CacheMemoryLimitMegabytes", "20")
            Cache = New MemoryCache("QUAROVIO_GEOIP", properties)

            CacheItemPolicy = New CacheItemPolicy
            CacheItemPolicy.SlidingExpiration = New TimeSpan(intCacheExpirationHours, 0, 0)

            Return True

        Catch

            blnUseCache = False
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Requires Init. Closes any open connection, clears the counters, creates the cache if caching
    ''' is on and none exists yet, and passes the licence key to the database before opening it.
    ''' </summary>
    Public Function OpenDatabase() As Boolean

        Try

            If Not blnAccessGranted Then
                Globals.LastError = "Not Inited"
                Return False
            End If

            If DataBase IsNot Nothing Then
                If DataBase.Opened Then
                    DataBase.Close()
                End If

                intLookupCacheHits = 0
                intLookupsCount = 0

                If blnUseCache And Cache Is Nothing Then CreateCache()

                DataBase.DatabaseLicenceKey = strLicenceKey

                Return DataBase.Open(False)
            Else
                Globals.LastError = "Database Is Nothing"
                Return False
            End If
        Catch
            Globals.LastError = Err.Description & " From OpenDatabase"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits an access code of the form "code:licence". IndexOf is zero-based and Mid is
    ''' one-based, so for "ABC:KEY" the colon index is 3: Mid from position 5 gives "KEY", and the
    ''' first 3 characters give "ABC". A colon at position 0 is not split. The code part must
    ''' exactly match the fixed string, but a licence part is stored even when that check fails.
    ''' Errors in this method are ignored.
    ''' </summary>
    Public Function Init(ByVal AccessCode As String) As Boolean

        On Error Resume Next
        If AccessCode.Length = 0 Then Return False

        Dim intColonIndex = AccessCode.IndexOf(":")

        If intColonIndex > 0 Then
            Dim strLicence As String = Mid(AccessCode, intColonIndex + 2)

            If strLicence.Length > 0 Then
                strLicenceKey = strLicence
            End If

            AccessCode = Mid(AccessCode, 1, intColonIndex)
        End If

        If AccessCode <> "QUAROVIO_GEOIP2018" Then
            Return False
        End If

        DataBase.DatabaseLicenceKey = strLicenceKey
        blnAccessGranted = True
        ' The cache is built here only when caching is on, and both counters start at zero.
        If blnUseCache Then CreateCache()
        intLookupCacheHits = 0
        intLookupsCount = 0
        Return True

    End Function
    Public ReadOnly Property IsInited As Boolean
        Get
            Return blnAccessGranted
        End Get
    End Property

#End Region

End Class
