' Stores and queries an IP geolocation database held in one SQLite file. Import code fills the
' Blocks, Locations and Organizations tables through prepared insert commands, and LookupIP finds
' the block and organization ranges that cover one address. Open creates or opens the file, builds
' every prepared command with parameter objects that are reused, and checks the stored key against
' a SHA-256 hash of the registration name and edition. The Add methods and lookups need those
' commands, so Open must succeed first, and most public methods call Open themselves when the
' connection is closed. Address ranges come from CIDR text converted by the shared Globals object,
' and errors are reported through Globals and returned as False or Nothing.
Imports System.Data
Imports System.Data.SQLite
Imports Chilkat.Crypt2
Imports Microsoft.VisualBasic.DateAndTime

Public Class clsGeoIPDatabase
    ''' <summary>
    ''' Kept without a trailing backslash, because DDFPath is always built as DatabasePath &amp; "\"
    ''' &amp; FileName and the property setters rebuild it whenever either part changes.
    ''' </summary>
    Private DatabasePath As String
    Private FileName As String
    Private DDFPath As String
    Private LastError As String
    Private ConnectionString As String
    ''' <summary>
    ''' The one connection that every command in the class is created on. It is Nothing after Close.
    ''' </summary>
    Private MetaData As SQLiteConnection
    ''' <summary>
    ''' Set by BeginTransaction, then committed by EndTransaction or rolled back by
    ''' AbortTransaction. Close only drops the reference.
    ''' </summary>
    Private InsertTransaction As SQLiteTransaction
    Private InsertCommand As SQLiteCommand
    Private InsertLocation As SQLiteCommand
    Private InsertOrganization As SQLiteCommand
    Private LookupCommand As SQLiteCommand
    Private LookupOrganizationCommand As SQLiteCommand
    ''' <summary>
    ''' Both readers are fields so that LookupIPGetFields can read the current row and CloseReaders
    ''' can close them after an error.
    ''' </summary>
    Private LookupReader As SQLiteDataReader
    Private LookupOrganizationReader As SQLiteDataReader
    Private LookupResult As clsLookupResult
    ''' <summary>
    ''' These parameter objects are created once per Open and bound to their commands. The Add
    ''' methods only change their Value and execute, so a parameter keeps its last value until it is
    ''' set again.
    ''' </summary>
    Private paramRowID As SQLiteParameter
    Private paramStartIP As SQLiteParameter
    Private paramEndIP As SQLiteParameter
    Private paramLocationID As SQLiteParameter
    Private paramRegisteredCountryID As SQLiteParameter
    Private paramRepresentedCountryID As SQLiteParameter
    Private paramIsProxy As SQLiteParameter
    Private paramIsSatellite As SQLiteParameter
    Private paramPostCode As SQLiteParameter
    Private paramLattitude As SQLiteParameter
    Private paramLongitude As SQLiteParameter
    Private paramRadius As SQLiteParameter
    Private paramLocRowID As SQLiteParameter
    Private paramLocID As SQLiteParameter
    Private paramLocCountryISO As SQLiteParameter
    Private paramLocCountryName As SQLiteParameter
    Private paramLocSubDivision1ISO As SQLiteParameter
    Private paramLocSubDivision1Name As SQLiteParameter
    Private paramLocSubDivision2ISO As SQLiteParameter
    Private paramLocSubDivision2Name As SQLiteParameter
    Private paramLocCity As SQLiteParameter
    Private paramLocMetroCode As SQLiteParameter
    Private paramOrgRowID As SQLiteParameter
    Private paramOrgStartIP As SQLiteParameter
    Private paramOrgEndIP As SQLiteParameter
    Private paramOrgName As SQLiteParameter
    Private paramOrgISP As SQLiteParameter
    Private paramLookupIP As SQLiteParameter
    Private paramOrgLookupIP As SQLiteParameter
    ''' <summary>
    ''' Must be assigned before Open or the Add methods run: Open, AddBlock, AddOrganization and
    ''' LookupIP use it without checking for Nothing.
    ''' </summary>
    Public Globals As clsGlobals
    ''' <summary>
    ''' OpenTried is set as soon as Open starts, and Close clears both flags. While OpenTried is
    ''' True and Opened is False, Open returns False at once, so a failed open is not retried until
    ''' Close runs.
    ''' </summary>
    Public Opened As Boolean
    Public OpenTried As Boolean
    Private strEdition As String
    Private strRegisteredTo As String
    Private strLicenceKey As String
    ''' <summary>
    ''' Set when the licence check in Open fails. Close does not clear it, so every later Open on
    ''' this object returns False.
    ''' </summary>
    Private blnNotLicenced As Boolean
    ''' <summary>
    ''' Sets only the default folder, file name, registration values and connection string under the
    ''' common application data folder. No file is touched until Open.
    ''' </summary>
    Public Sub New()
        DatabasePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Seldelio Software"
        FileName = "MetaGeoIP.db3"
        DDFPath = DatabasePath & "\" & FileName
        LastError = ""
        ConnectionString = "Data Source=" & DDFPath
        strEdition = "Standard"
        strRegisteredTo = "Seldelio Software"
        strLicenceKey = "YOUR_LICENCE_KEY"
    End Sub
    Public Property DatabaseFolder As String
        Get
            Return DatabasePath
        End Get
        Set(value As String)
            Dim TempStr As String
            If Not value = DatabasePath Then
                TempStr = value
                If Mid(TempStr, TempStr.Length, 1) = "\" Then
                    TempStr = Mid(TempStr, 1, TempStr.Length - 1)
                End If
                DatabasePath = TempStr
                DDFPath = DatabasePath & "\" & FileName
                If Opened Then
                    Close()
                End If
            End If
        End Set
    End Property
    Public Property DatabaseFileName As String
        Get
            Return FileName
        End Get
        Set(value As String)
            If Not value = FileName Then
                FileName = value
                If FileName.IndexOf(".") < 0 Then
                    FileName = FileName & ".db3"
                End If
                DDFPath = DatabasePath & "\" & FileName
                If Opened Then
                    Close()
                End If
            End If
        End Set
    End Property
    Public Property DatabaseEdition As String
        Get
            Return strEdition
        End Get
        Set(value As String)
            strEdition = value
        End Set
    End Property
    Public ReadOnly Property DatabaseBlocksCount As Integer
        Get
            Try
                ' The column name "0" is numeric, so GetRowColumnValue reads the first column by
                ' position. The returned text is converted to Integer implicitly, and text that
                ' cannot be converted, such as the empty string returned when the database cannot
                ' be opened, makes the getter return -1.
                Return GetRowColumnValue("SELECT Count(*) FROM Blocks", "0")
            Catch
                Return -1
            End Try
        End Get
    End Property
    Public Property DatabaseRegisteredTo As String
        Get
            Return strRegisteredTo
        End Get
        Set(value As String)
            strRegisteredTo = value
        End Set
    End Property
    Public Property DatabaseLicenceKey As String
        Get
            Dim Result As String
            Result = GetRowColumnValue("SELECT LicenceKey FROM SeldelioSoftware", "LicenceKey")
            If Result.Length = 0 Then
                Result = "Invalid Licence"
            End If
            Return Result
        End Get
        Set(value As String)
            strLicenceKey = value
        End Set
    End Property
    Public ReadOnly Property DatabaseIsLicenced As Boolean
        Get
            Dim CheckKey As String
            Dim Result As SQLiteDataReader

            Try
                CheckKey = ""
                Result = GetDatabaseReader("SELECT * FROM SeldelioSoftware")
                If Result IsNot Nothing Then
                    Result.Read()
                    strRegisteredTo = Result("Name")
                    strEdition = Result("Edition")
                    CheckKey = Result("LicenceKey")
                End If
                Result.Close()
                Result = Nothing
                If CheckKey = HashedLicenceKey() Then
                    Return True
                Else
                    Return False
                End If
            Catch
                If Result IsNot Nothing AndAlso Not Result.IsClosed Then
                    Result.Close()
                End If
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property DatabaseCreatedOn As String
        Get
            ' The text CreateDatabase wrote in yyyy-MM-dd HH:mm:ss form when the file was built.
            Return GetRowColumnValue("SELECT CreatedOn FROM SeldelioSoftware", "CreatedOn")
        End Get
    End Property
    ''' <summary>
    ''' CreateNew is also forced when the folder or the file does not exist. It returns True only
    ''' when the connection is open, the tables are created or found, and an existing file passes
    ''' the licence check.
    ''' </summary>
    Public Function Open(Optional CreateNew As Boolean = False) As Boolean
        Dim OpenParams As String
        Try
            If blnNotLicenced Then
                Return False
            End If
            ' Stops repeated attempts after a failure. Only Close resets OpenTried and allows
            ' another try.
            If OpenTried And Not Opened Then
                Return False
            End If
            If Opened Then
                Close()
            End If
            OpenTried = True
            If Not My.Computer.FileSystem.DirectoryExists(DatabasePath) Then
                My.Computer.FileSystem.CreateDirectory(DatabasePath)
                CreateNew = True
            End If
            If Not My.Computer.FileSystem.FileExists(DDFPath) Then
                CreateNew = True
            End If
            ' When a new database is wanted, an existing file is deleted so CreateDatabase starts
            ' from an empty file. Close runs first so no handle is kept on it.
            If CreateNew Then
                If My.Computer.FileSystem.FileExists(DDFPath) Then
                    Close()
                    My.Computer.FileSystem.DeleteFile(DDFPath)
                End If
            End If
            OpenParams = ""
            ConnectionString = "Data Source=" & DDFPath
            ' A missing file is opened with New=True and then created. An existing file is opened
            ' read only, so inserts through the prepared commands can only write to a file this
            ' call created.
            If Not My.Computer.FileSystem.FileExists(DDFPath) Then
                OpenParams = ";New=True;"
            Else
                OpenParams = ";Read Only=True;"
            End If
            MetaData = New SQLiteConnection(ConnectionString & OpenParams)
            MetaData.Open()
            MetaData.BusyTimeout = 5000
            ' Opened must be True before CreateDatabase or MetaTablesExist runs. Both go through
            ' ExecuteSQL or GetRowColumnValue, which would otherwise call Open again, and that
            ' call returns False because OpenTried is already set.
            Opened = True
            If CreateNew Then
                If Not CreateDatabase() Then
                    Opened = False
                    Return False
                End If
            Else
                If Not MetaTablesExist() Then
                    Opened = False
                    Return False
                End If
            End If
            ' A negative cache_size is a limit in kibibytes, here about 4000 KiB. busy_timeout
            ' repeats the 5000 ms wait that was set on the connection.
            ExecuteSQL("PRAGMA cache_size = -4000;")
            ExecuteSQL("PRAGMA busy_timeout = 5000;")
            InsertCommand = MetaData.CreateCommand
            InsertCommand.CommandText = _
                "INSERT INTO Blocks (rowid,StartIP,EndIP,LocationID,RegisteredCountryID,RepresentedCountryID,IsProxy,IsSatellite,PostCode,Lattitude,Longitude,Radius) VALUES " & _
                "(@rowid,@startip,@endip,@locid,@regid,@repid,@proxy,@satel,@postcode,@latt,@long,@rad)"
            ' The rowid and StartIP parameters both receive the range start in AddBlock. StartIP
            ' is the integer primary key, so the two name the same column.
            paramRowID = New SQLiteParameter("@rowid", DbType.Int64)
            paramStartIP = New SQLiteParameter("@startip", DbType.Int64)
            paramEndIP = New SQLiteParameter("@endip", DbType.Int64)
            paramLocationID = New SQLiteParameter("@locid", DbType.Int32)
            paramRegisteredCountryID = New SQLiteParameter("@regid", DbType.Int32)
            paramRepresentedCountryID = New SQLiteParameter("@repid", DbType.Int32)
            paramIsProxy = New SQLiteParameter("@proxy", DbType.Boolean)
            paramIsSatellite = New SQLiteParameter("@satel", DbType.Boolean)
            paramPostCode = New SQLiteParameter("@postcode", DbType.String)
            paramLattitude = New SQLiteParameter("@latt", DbType.String)
            paramLongitude = New SQLiteParameter("@long", DbType.String)
            paramRadius = New SQLiteParameter("@rad", DbType.Int16)
            InsertCommand.Parameters.Clear()
            InsertCommand.Parameters.Add(paramRowID)
            InsertCommand.Parameters.Add(paramStartIP)
            InsertCommand.Parameters.Add(paramEndIP)
            InsertCommand.Parameters.Add(paramLocationID)
            InsertCommand.Parameters.Add(paramRegisteredCountryID)
            InsertCommand.Parameters.Add(paramRepresentedCountryID)
            InsertCommand.Parameters.Add(paramIsProxy)
            InsertCommand.Parameters.Add(paramIsSatellite)
            InsertCommand.Parameters.Add(paramPostCode)
            InsertCommand.Parameters.Add(paramLattitude)
            InsertCommand.Parameters.Add(paramLongitude)
            InsertCommand.Parameters.Add(paramRadius)
            InsertOrganization = MetaData.CreateCommand
            InsertOrganization.CommandText = _
                "INSERT INTO Organizations(rowid,StartIP,EndIP,Organization,ISP) VALUES " & _
                "(@rowid,@startip,@endip,@name,@isp)"
            paramOrgRowID = New SQLiteParameter("@rowid", DbType.Int64)
            paramOrgStartIP = New SQLiteParameter("@startip", DbType.Int64)
            paramOrgEndIP = New SQLiteParameter("@endip", DbType.Int64)
            paramOrgName = New SQLiteParameter("@name", DbType.String)
            paramOrgISP = New SQLiteParameter("@isp", DbType.String)
            InsertOrganization.Parameters.Clear()
            InsertOrganization.Parameters.Add(paramOrgRowID)
            InsertOrganization.Parameters.Add(paramOrgStartIP)
            InsertOrganization.Parameters.Add(paramOrgEndIP)
            InsertOrganization.Parameters.Add(paramOrgName)
            InsertOrganization.Parameters.Add(paramOrgISP)
            InsertLocation = MetaData.CreateCommand
            InsertLocation.CommandText = _
                 "INSERT INTO Locations (rowid,ID,CountryISO,CountryName,SubDivision1ISO,SubDivision1Name,SubDivision2ISO,SubDivision2Name,City,MetroCode) VALUES " & _
                "(@rowid,@locid,@countryiso,@countryname,@sub1iso,@sub1name,@sub2iso,@sub2name,@city,@metro)"
            paramLocRowID = New SQLiteParameter("@rowid", DbType.Int64)
            paramLocID = New SQLiteParameter("@locid", DbType.Int32)
            paramLocCountryISO = New SQLiteParameter("@countryiso", DbType.String)
            paramLocCountryName = New SQLiteParameter("@countryname", DbType.String)
            paramLocSubDivision1ISO = New SQLiteParameter("@sub1iso", DbType.String)
            paramLocSubDivision1Name = New SQLiteParameter("@sub1name", DbType.String)
            paramLocSubDivision2ISO = New SQLiteParameter("@sub2iso", DbType.String)
            paramLocSubDivision2Name = New SQLiteParameter("@sub2name", DbType.String)
            paramLocCity = New SQLiteParameter("@city", DbType.String)
            paramLocMetroCode = New SQLiteParameter("@metro", DbType.String)
            InsertLocation.Parameters.Clear()
            InsertLocation.Parameters.Add(paramLocRowID)
            InsertLocation.Parameters.Add(paramLocID)
            InsertLocation.Parameters.Add(paramLocCountryISO)
            InsertLocation.Parameters.Add(paramLocCountryName)
            InsertLocation.Parameters.Add(paramLocSubDivision1ISO)
            InsertLocation.Parameters.Add(paramLocSubDivision1Name)
            InsertLocation.Parameters.Add(paramLocSubDivision2ISO)
            InsertLocation.Parameters.Add(paramLocSubDivision2Name)
            InsertLocation.Parameters.Add(paramLocCity)
            InsertLocation.Parameters.Add(paramLocMetroCode)
            LookupCommand = MetaData.CreateCommand
            ' Returns at most the two blocks with the highest StartIP not above the address. The
            ' LEFT OUTER JOIN keeps a block that has no Locations row, with null location columns.
            LookupCommand.CommandText = _
                "SELECT * FROM Blocks " & _
                "LEFT OUTER JOIN Locations ON LocationID = ID " & _
                "WHERE StartIP <= @startip " & _
                "ORDER BY StartIP DESC " & _
                "LIMIT 2"
            paramLookupIP = New SQLiteParameter("@startip", DbType.Int64)
            LookupCommand.Parameters.Clear()
            LookupCommand.Parameters.Add(paramLookupIP)
            LookupOrganizationCommand = MetaData.CreateCommand
            LookupOrganizationCommand.CommandText = _
                "SELECT * FROM Organizations " & _
                "WHERE StartIP <=@startip " & _
                "ORDER BY StartIP DESC " & _
                "LIMIT 2"
            paramOrgLookupIP = New SQLiteParameter("@startip", DbType.Int64)
            LookupOrganizationCommand.Parameters.Clear()
            LookupOrganizationCommand.Parameters.Add(paramOrgLookupIP)
            ' A file created by this call is not checked, because CreateDatabase has just stored
            ' the hash of the current name and edition.
            If Not CreateNew Then
                If Not DatabaseIsLicenced Then
                    Opened = False
                    blnNotLicenced = True
                    Globals.LastError = "Database Not Licenced"
                    Return False
                End If
            End If
            Opened = True
            Return True
        Catch
            ' Any exception leaves OpenTried set and Opened as it was, so later Open calls return
            ' False until Close runs.
            Globals.SystemError("Open")
            Return False
        End Try
    End Function
    Public Sub Close()
        ' On Error Resume Next lets every release step run even if one fails. Uncommitted inserts
        ' are not committed here.
        On Error Resume Next
        If InsertTransaction IsNot Nothing Then
            InsertTransaction = Nothing
        End If
        If InsertCommand IsNot Nothing Then
            InsertCommand.Dispose()
            InsertCommand = Nothing
        End If
        If InsertOrganization IsNot Nothing Then
            InsertOrganization.Dispose()
            InsertOrganization = Nothing
        End If
        If InsertLocation IsNot Nothing Then
            InsertLocation.Dispose()
            InsertLocation = Nothing
        End If
        If LookupCommand IsNot Nothing Then
            LookupCommand.Dispose()
            LookupCommand = Nothing
        End If
        If LookupOrganizationCommand IsNot Nothing Then
            LookupOrganizationCommand.Dispose()
            LookupOrganizationCommand = Nothing
        End If
        ' Readers are closed before the connection they belong to.
        CloseReaders()
        If MetaData IsNot Nothing Then
            MetaData.Close()
        End If
        LookupResult = Nothing
        MetaData = Nothing
        Opened = False
        OpenTried = False
    End Sub
    ''' <summary>
    ''' An empty path means MetaGeoIP.new in the database folder. When that file exists, the current
    ''' database is closed, deleted and replaced by a copy, the source is deleted, and the result of
    ''' reopening is returned. Without the file it returns False and the current database stays as
    ''' it was.
    ''' </summary>
    Public Function CheckForUpdatedFile(UpdatedFilePath As String) As Boolean
        Try
            Dim SourcePath As String
            SourcePath = UpdatedFilePath
            If SourcePath.Length = 0 Then
                SourcePath = DatabaseFolder & "\MetaGeoIP.new"
            End If
            If My.Computer.FileSystem.FileExists(SourcePath) Then
                Me.Close()
                My.Computer.FileSystem.DeleteFile(DDFPath)
                My.Computer.FileSystem.CopyFile(SourcePath, DDFPath)
                My.Computer.FileSystem.DeleteFile(SourcePath)
                Return Open()
            Else
                Return False
            End If
        Catch
            Globals.SystemError("CheckForUpdatedFile")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the database cannot be opened, the address converts to 0, or no block
    ''' covers it. For example, with blocks 100-199 and 300-399, address 150 gets the first row
    ''' 100-199, which covers it, so the location fields are filled. Address 250 gets 100-199 first,
    ''' which fails the range test, so the result is cleared and the second row is tried.
    ''' </summary>
    Public Function LookupIP(IPAddress As String) As clsLookupResult
        Try
            Dim IPNumber As Int64
            Dim OrgStartIP As Int64
            Dim OrgEndIP As Int64
            ' Cleared first, so that a failed or uncovered lookup never returns the previous
            ' call's result.
            LookupResult = Nothing
            If Not Opened Then
                Open()
            End If
            If Not Opened Then
                Globals.LastError = "Database not opened"
                Return Nothing
            End If
            IPNumber = Globals.IPAddressNumber(IPAddress)
            ' The number 0 from Globals.IPAddressNumber is treated as an address that cannot be
            ' looked up.
            If IPNumber = 0 Then
                Return Nothing
            End If
            paramLookupIP.Value = IPNumber
            LookupReader = LookupCommand.ExecuteReader
            Do While LookupReader.Read
                LookupResult = New clsLookupResult
                LookupResult.StartIPNumber = LookupReader("StartIP")
                LookupResult.EndIPNumber = LookupReader("EndIP")
                ' Both bounds are inclusive. Only a covering block is a result: an address above
                ' the nearest block but outside it is not found.
                If IPNumber >= LookupResult.StartIPNumber And IPNumber <= LookupResult.EndIPNumber Then
                    LookupResult.IPAddress = IPAddress
                    LookupIPGetFields()
                    ' An error while reading organizations is caught here. The result then still
                    ' holds the location fields, but ISP and Organization are left unset.
                    Try
                        paramOrgLookupIP.Value = IPNumber
                        LookupOrganizationReader = LookupOrganizationCommand.ExecuteReader
                        Do While LookupOrganizationReader.Read
                            OrgStartIP = LookupOrganizationReader("StartIP")
                            OrgEndIP = LookupOrganizationReader("EndIP")
                            ' The organization ranges follow the same inclusive, covering-range
                            ' rule as the blocks.
                            If IPNumber >= OrgStartIP And IPNumber <= OrgEndIP Then
                                LookupResult.ISP = LookupOrganizationReader("ISP")
                                LookupResult.Organization = LookupOrganizationReader("Organization")
                                Exit Do
                            End If
                        Loop
                        LookupOrganizationReader.Close()
                        ' The loop stops at the first covering block, so a second row is read only
                        ' when the first does not cover the address.
                        Exit Do
                    Catch
                        LookupOrganizationReader.Close()
                        Exit Do
                    End Try
                Else
                    LookupResult = Nothing
                End If
            Loop
            LookupReader.Close()
            Return LookupResult
        Catch
            ' Any other error closes the whole connection. Because Close resets OpenTried, the
            ' next lookup opens the database again.
            MetaError("LookupIP")
            CloseReaders()
            Close()
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' On Error Resume Next makes each assignment independent. A column whose value cannot be
    ''' assigned, such as a null from a block with no Locations row, leaves that property unset and
    ''' the remaining fields are still copied.
    ''' </summary>
    Private Sub LookupIPGetFields()
        On Error Resume Next
        LookupResult.GeoNameID = LookupReader("LocationID")
        LookupResult.City = LookupReader("City")
        LookupResult.CountryISO = LookupReader("CountryISO")
        LookupResult.CountryName = LookupReader("CountryName")
        LookupResult.SubDivision1ISO = LookupReader("SubDivision1ISO")
        LookupResult.SubDivision1Name = LookupReader("SubDivision1Name")
        LookupResult.SubDivision2ISO = LookupReader("SubDivision2ISO")
        LookupResult.SubDivision2Name = LookupReader("SubDivision2Name")
        LookupResult.Radius = LookupReader("Radius")
        LookupResult.PostCode = LookupReader("PostCode")
        LookupResult.Longitude = LookupReader("Longitude")
        LookupResult.Lattitude = LookupReader("Lattitude")
        LookupResult.IsProxy = LookupReader("IsProxy")
        LookupResult.IsSatellite = LookupReader("IsSatellite")
        LookupResult.MetroCode = LookupReader("MetroCode")
    End Sub
    ''' <summary>
    ''' Either reader may be Nothing or already closed. On Error Resume Next lets both be released
    ''' regardless.
    ''' </summary>
    Private Sub CloseReaders()
        On Error Resume Next
        LookupReader.Close()
        LookupOrganizationReader.Close()
        LookupReader = Nothing
        LookupOrganizationReader = Nothing
    End Sub
    ''' <summary>
    ''' Needs a successful Open, because the command and parameters exist only after it. The CIDR is
    ''' handed to Globals, which provides the first and last numbers of the range. A second block
    ''' with the same start number breaks the primary key, and that SQLite error code is reported
    ''' and False is returned.
    ''' </summary>
    Public Function AddBlock(Record As clsImportRecord) As Boolean
        Try
            Globals.IPAddressCIDR = Record.CIDR
            paramRowID.Value = Globals.IPAddressRangeStartNumber
            ' The start number is stored as both rowid and StartIP. LookupIP sorts on this column
            ' and compares the address against it.
            paramStartIP.Value = paramRowID.Value
            paramEndIP.Value = Globals.IPAddressRangeEndNumber
            paramLocationID.Value = Record.LocationID
            paramRegisteredCountryID.Value = Record.RegisteredLocationID
            paramRepresentedCountryID.Value = Record.RepresentedLocationID
            paramIsProxy.Value = Record.IsProxy
            paramIsSatellite.Value = Record.IsSatellite
            paramLongitude.Value = Record.Longitude
            paramLattitude.Value = Record.Lattitude
            paramRadius.Value = Record.Radius
            paramPostCode.Value = Record.PostCode
            InsertCommand.ExecuteNonQuery()
            Return True
        Catch sqlerror As SQLiteException
            MetaError("AddRecord " & sqlerror.ErrorCode)
            Return False
        Catch
            MetaError("AddRecord")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The location ID becomes both rowid and ID, which is the key that a block's LocationID joins
    ''' on in LookupIP. A repeated ID fails as a SQLite error and returns False.
    ''' </summary>
    Public Function AddLocation(Record As clsImportLocationRecord) As Boolean
        Try
            paramLocRowID.Value = Record.LocationID
            paramLocID.Value = Record.LocationID
            paramLocCountryISO.Value = Record.CountryISO
            paramLocCountryName.Value = Record.CountryName
            paramLocSubDivision1ISO.Value = Record.SubDivision1ISO
            paramLocSubDivision1Name.Value = Record.SubDivision1Name
            paramLocSubDivision2ISO.Value = Record.SubDivision2ISO
            paramLocSubDivision2Name.Value = Record.SubDivision2Name
            paramLocCity.Value = Record.City
            paramLocMetroCode.Value = Record.MetroCode
            InsertLocation.ExecuteNonQuery()
            Return True
        Catch sqlerror As SQLiteException
            MetaError("AddLocation " & sqlerror.ErrorCode)
            Return False
        Catch
            MetaError("AddLocation")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Organization is cleared when it equals the ISP or overlaps it according to OrgContainsISP.
    ''' If it is then empty and an autonomous system ID is present, the autonomous name is used
    ''' instead unless it equals the ISP, and it is cleared again if it overlaps. For example, an
    ''' ISP "Acme Broadband" with organization "Acme Broadband Ltd" shares the token "acme", so only
    ''' the ISP is stored.
    ''' </summary>
    Public Function AddOrganization(Record As clsImportOrganizationRecord) As Boolean
        Try
            If Record.Organization = Record.ISP Then
                Record.Organization = ""
            End If
            If Record.Organization.Length > 0 AndAlso OrgContainsISP(Record) Then
                Record.Organization = ""
            End If
            If Record.AutonomousID.Length > 0 And Record.Organization.Length = 0 Then
                If Not Record.ISP = Record.AutonomousName Then
                    Record.Organization = Record.AutonomousName
                    If Record.Organization.Length > 0 AndAlso OrgContainsISP(Record) Then
                        Record.Organization = ""
                    End If
                End If
            End If
            ' Changes made to Record above are kept on the caller's object. The range is taken
            ' from Globals the same way as in AddBlock.
            Globals.IPAddressCIDR = Record.CIDR
            paramOrgRowID.Value = Globals.IPAddressRangeStartNumber
            paramOrgStartIP.Value = paramOrgRowID.Value
            paramOrgEndIP.Value = Globals.IPAddressRangeEndNumber
            paramOrgName.Value = Record.Organization
            paramOrgISP.Value = Record.ISP
            InsertOrganization.ExecuteNonQuery()
            Return True
        Catch sqlerror As SQLiteException
            MetaError("AddOrganization " & sqlerror.ErrorCode)
            Return False
        Catch
            MetaError("AddOrganization")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Three tests, in order: an ISP token that IgnoreWord does not skip also appears among the
    ''' organization's tokens; an organization token is in the ISPWord list; or the whole
    ''' organization name is in the ISPName list. Any exception counts as no overlap.
    ''' </summary>
    Private Function OrgContainsISP(Record As clsImportOrganizationRecord) As Boolean
        Try
            Dim Word As String
            Dim ISPList As List(Of String)
            Dim OrgList As List(Of String)

            Record.ISP.Replace(",", " ").Replace(".", " ")
            ISPList = New List(Of String)
            OrgList = New List(Of String)
            ISPList = Tokenise(Record.ISP)
            OrgList = Tokenise(Record.Organization)
            ' Tokenise returns Nothing when its input is Nothing, and no comparison is possible
            ' then.
            If ISPList Is Nothing Or OrgList Is Nothing Then
                Return False
            End If
            For Each Word In ISPList
                If IgnoreWord(Word) Then
                    Continue For
                End If
                If OrgList.Contains(Word) Then
                    Return True
                End If
            Next Word
            For Each Word In OrgList
                If ISPWord(Word) Then
                    Return True
                End If
            Next Word
            Return ISPName(Record)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only skips ISP tokens before they are matched against the organization. Tokens shorter than
    ''' four characters are skipped, including the empty tokens that Tokenise makes from repeated
    ''' separators, and so are the generic business words listed. For example, "corp" never causes a
    ''' match, but "acme" does.
    ''' </summary>
    Private Function IgnoreWord(Word As String) As Boolean
        Try
            If Word.Length < 4 Then
                Return True
            End If
            Select Case Word
                Case "limited", _
                     "corp", _
                     "corporation", _
                     "bvba", _
                     "gmbh", _
                     "company", _
                     "internet", _
                     "consultancy", _
                     "network", _
                     "networks", _
                     "service", _
                     "services", _
                     "systems"
                    Return True
                Case Else
                    Return False
            End Select
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Lowercases and trims the organization, turns dots and commas into spaces, and compares the
    ''' result with a fixed list of full names. "Example B.V." becomes "example b v". Spaces inside
    ''' the name are not collapsed, so "a, b" becomes "a  b" with two spaces and must be listed that
    ''' way to match.
    ''' </summary>
    Private Function ISPName(Record As clsImportOrganizationRecord) As Boolean
        Try
            Dim Name As String

            Name = Record.Organization.ToLower.Trim
            Name = Name.Replace(".", " ")
            Name = Name.Replace(",", " ")
            Name = Name.Trim
            If Name = "charter communications" Then
                Return True
            End If
            If Name = "charter spectrum" Then
                Return True
            End If
            If Name = "cox communications" Then
                Return True
            End If
            If Name = "cable one" Then
                Return True
            End If
            If Name = "british telecommunications plc" Then
                Return True
            End If
            If Name = "kpn b v" Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches only a whole lowercase token against the listed words. Any organization token in
    ''' this list marks the organization as the ISP.
    ''' </summary>
    Private Function ISPWord(Word As String) As Boolean
        Try
            Select Case Word
                Case "internet", _
                     "hosting", _
                     "telecom", _
                     "at&t", _
                     "fibre", _
                     "telecomms", _
                     "broadband", _
                     "networks", _
                     "cable", _
                     "tot", _
                     "cablevision", _
                     "earthlink", _
                     "ovh", _
                     "xfinity", _
                     "verizon", _
                     "hughesnet", _
                     "centurylink", _
                     "exede", _
                     "mediacom", _
                     "t-mobile", _
                     "windstream", _
                     "suddenlink", _
                     "kpn", _
                     "claranet", _
                     "telefonica", _
                     "qwest"
                    Return True
                Case Else
                    Return False
            End Select
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Commas, dots and hyphens become spaces, then the text is lowercased, trimmed and split on
    ''' single spaces. "Acme, Inc." therefore gives "acme", "" and "inc", because the comma and the
    ''' following space leave two separators in a row. Nothing as input throws, and the method
    ''' returns Nothing.
    ''' </summary>
    Private Function Tokenise(Words As String) As List(Of String)
        Try
            Dim TokenList As List(Of String)

            Words = Words.Replace(",", " ")
            Words = Words.Replace(".", " ")
            Words = Words.Replace("-", " ")
            TokenList = Words.ToLower.Trim.Split(" "c).ToList
            Return TokenList
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each StartIP and ID is an integer primary key and so stands for the rowid. That keeps the
    ''' descending StartIP search in LookupIP on the table's own ordering. The registration table
    ''' receives one row, with the creation time and the hashed key.
    ''' </summary>
    Public Function CreateDatabase() As Boolean
        Try
            ExecuteSQL("CREATE TABLE Blocks (" &
                       "StartIP               integer PRIMARY KEY," &
                       "EndIP                 integer," &
                       "LocationID            integer," &
                       "RegisteredCountryID   integer," &
                       "RepresentedCountryID  integer," &
                       "IsProxy               boolean," &
                       "IsSatellite           boolean," &
                       "PostCode              varchar(10)," &
                       "Lattitude             varchar(10)," &
                       "Longitude             varchar(10)," &
                       "Radius                integer);")
            ExecuteSQL("CREATE TABLE Organizations (" &
                       "StartIP               integer PRIMARY KEY," &
                       "EndIP                 integer," &
                       "Organization          varchar(250)," &
                       "ISP                   varchar(250));")
            ExecuteSQL("CREATE TABLE Locations (" &
                       "ID                integer PRIMARY KEY," &
                       "CountryISO        char(2)," &
                       "CountryName       varchar(250)," &
                       "SubDivision1ISO   char(3)," &
                       "SubDivision1Name  varchar(250)," &
                       "SubDivision2ISO   char(3)," &
                       "SubDivision2Name  varchar(250)," &
                       "City              varchar(250)," &
                       "MetroCode         varchar(10));")
            ExecuteSQL("CREATE TABLE SeldelioSoftware (" &
                       "Name              varchar(250)," &
                       "CreatedOn         varchar(20)," &
                       "Edition           varchar(20)," &
                       "LicenceKey        varchar(1000));")
            ' Single quotes in the name and edition are doubled so the literal stays valid SQL,
            ' and & "" turns Nothing into an empty string. The stored key is the hash of these
            ' same two values, which DatabaseIsLicenced recomputes later.
            ExecuteSQL("INSERT INTO SeldelioSoftware VALUES('" & Replace(strRegisteredTo & "", "'", "''") & "','" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "','" & Replace(strEdition & "", "'", "''") & "','" & HashedLicenceKey() & "');")
            Return True
        Catch
            MetaError("CreateDatabase")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passed to UnlockComponent before each hash is computed.
    ''' </summary>
    Private Const ChilkatLic As String =
    "YOUR_CHILKAT_UNLOCK_CODE"
    ''' <summary>
    ''' Returns the hex SHA-256 hash of the registration name, a fixed infix and the edition. A hex
    ''' SHA-256 digest is 64 characters, inside the 1000-character key column. Any exception returns
    ''' an empty string.
    ''' </summary>
    Private Function HashedLicenceKey() As String
        Try
            Dim crypt As New Chilkat.Crypt2
            Dim r As String
            crypt.UnlockComponent(ChilkatLic)
            crypt.EncodingMode = "hex"
            crypt.HashAlgorithm = "sha256"
            r = crypt.HashStringENC(strRegisteredTo & "_psl_geoip2018_whoson_" & strEdition)
            If r.Length > 1000 Then
                r = Mid(r, 1, 1000)
            End If
            Return r
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens the connection when needed and returns False if it still cannot be opened. Failures
    ''' are reported through MetaError, not thrown.
    ''' </summary>
    Public Function ExecuteSQL(SQL As String) As Boolean
        Try
            Dim Command As SQLiteCommand
            If Not Opened Then
                Open()
            End If
            If Not Opened Then
                Return False
            End If
            Command = MetaData.CreateCommand
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            ' Disposing finalizes the statement, so Close really closes the file and frees its lock
            Command.Dispose()
            Return True
        Catch
            MetaError("ExecuteSQL")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The connection holds one transaction for the Add calls that follow. It is finished by
    ''' EndTransaction or AbortTransaction.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        Try
            If Not Opened Then
                Open()
            End If
            If Not Opened Then
                Return False
            End If
            InsertTransaction = MetaData.BeginTransaction
            Return True
        Catch sqlerror As SQLiteException
            MetaError("BeginTransaction " & sqlerror.Message)
            Return False
        Catch
            MetaError("BeginTransaction")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True without doing anything when no transaction was begun. A commit failure is
    ''' reported with the SQLite message and returns False.
    ''' </summary>
    Public Function EndTransaction() As Boolean
        Try
            If Not Opened Then
                Return False
            End If
            If InsertTransaction IsNot Nothing Then
                InsertTransaction.Commit()
            End If
            Return True
        Catch sqlerror As SQLiteException
            MetaError("EndTransaction " & sqlerror.Message)
            Return False
        Catch
            MetaError("EndTransaction")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Without an earlier BeginTransaction, Rollback is called on Nothing, and the general Catch
    ''' reports the error and returns False.
    ''' </summary>
    Public Function AbortTransaction() As Boolean
        Try
            If Not Opened Then
                Return False
            End If
            InsertTransaction.Rollback()
            Return True
        Catch sqlerror As SQLiteException
            MetaError("AbortTransaction " & sqlerror.Message)
            Return False
        Catch
            MetaError("AbortTransaction")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row. A numeric ColumnName is used as a position, so "0" means the first
    ''' column. It returns "" when the database cannot be opened or no row exists, and a null value
    ''' also becomes "" through ToString. Nothing is returned only after an exception, so callers
    ''' that read .Length on the result can throw.
    ''' </summary>
    Private Function GetRowColumnValue(SQL As String, ColumnName As String) As String
        Try
            Dim Command As SQLiteCommand
            Dim Reader As SQLiteDataReader
            Dim Result As String
            If Not Opened Then
                Open()
            End If
            If Not Opened Then
                Return ""
            End If
            Result = ""
            Command = MetaData.CreateCommand
            Command.CommandText = SQL
            Reader = Command.ExecuteReader
            If Reader.Read Then
                If IsNumeric(ColumnName) Then
                    Result = Reader.Item(CInt(ColumnName)).ToString
                Else
                    Result = Reader.Item(ColumnName).ToString
                End If
            End If
            Reader.Close()
            Command.Dispose()
            Return Result
        Catch
            MetaError("GetRowColumnValue")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the returned reader and must close it. The command is not disposed here
    ''' because the open reader still uses it.
    ''' </summary>
    Private Function GetDatabaseReader(SQL As String) As SQLiteDataReader
        Try
            Dim Command As SQLiteCommand
            If Not Opened Then
                Open()
            End If
            If Not Opened Then
                Return Nothing
            End If
            Command = MetaData.CreateCommand
            Command.CommandText = SQL
            Return Command.ExecuteReader
        Catch
            MetaError("GetDatabaseReader")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the registration table is looked for in sqlite_master. If GetRowColumnValue returns
    ''' Nothing after an error, .Length throws and the Catch returns False.
    ''' </summary>
    Private Function MetaTablesExist() As Boolean
        Try
            If Not GetRowColumnValue("SELECT Name FROM sqlite_master WHERE type='table' AND name='SeldelioSoftware'", "Name").Length > 0 Then
                Return False
            End If
            Return True
        Catch
            MetaError("MetaTablesExist")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Err.Description holds the exception just caught by the calling Catch block. When Globals is
    ''' Nothing, the message is kept only in LastError.
    ''' </summary>
    Private Sub MetaError(FromProc As String)
        LastError = Err.Description & " From " & FromProc
        If Globals IsNot Nothing Then
            Globals.SystemError(LastError)
        End If
    End Sub
End Class
