' Copies configuration tables between a SQL Server database and a standalone SQLite file, in
' either direction. Export opens the SQL Server connection and rebuilds the SQLite file from a
' script of CREATE statements. It then runs one copy method per table, each streaming rows from a
' SqlDataReader into a reused, parameterised SQLite INSERT. Import opens the existing file and,
' table by table, deletes the SQL Server rows and refills them from the SQLite copy, switching
' IDENTITY_INSERT on around the tables whose keys it writes explicitly. Both directions share the
' connection fields and collect newline-separated errors and row counts in string fields that the
' read-only properties expose.
Imports System.Data.SqlClient
Imports System.Data.SQLite

Public Class clsMetaDataExport

    ''' <summary>
    ''' DDFPath and ExportConnectionString below are built from these initializers in declaration
    ''' order, so DatabasePath and FileName must stay above them. With the defaults, the file is
    ''' MetaDataExport.db3 in the "Seldelio Software" folder under the common application data
    ''' folder.
    ''' </summary>
    Private DatabasePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Seldelio Software"
    ''' <summary>
    ''' Default export file name. ExportFileName replaces it, appending .db3 when the new name has
    ''' no dot, and rebuilds DDFPath and the connection string at the same time.
    ''' </summary>
    Private FileName As String = "MetaDataExport.db3"
    ''' <summary>
    ''' Application folder as given to ApplicationRoot; its only use here is to build
    ''' CreateStatementsFile.
    ''' </summary>
    Private AppPath As String = ""
    ''' <summary>
    ''' Path of the SQL script that ReadSQLLines parses when the embedded resource yields nothing.
    ''' It stays empty until ApplicationRoot is set.
    ''' </summary>
    Private CreateStatementsFile As String = ""
    ''' <summary>
    ''' Full path of the SQLite file, formed as DatabasePath plus a backslash plus FileName. Both
    ''' setters rebuild it, and Open checks for, deletes and opens the file at this path.
    ''' </summary>
    Private DDFPath As String = DatabasePath & "\" & FileName
    ''' <summary>
    ''' Connection string for MetaData. The initializer holds only Data Source. ExportFolder appends
    ''' ;New=True; and ExportFileName appends ;New=True. Open(True) removes the text New=True before
    ''' it opens the file for Import.
    ''' </summary>
    Private ExportConnectionString As String = "Data Source=" & DDFPath
    ''' <summary>
    ''' SQLite connection to the export file. Open assigns a new one on each run, and Export and
    ''' Import close it at the end. Every export insert, import select and ExecuteSQLite call goes
    ''' through it.
    ''' </summary>
    Private MetaData As SQLiteConnection
    ''' <summary>
    ''' CREATE statements for the export schema, one complete statement per entry.
    ''' ReadSQLLinesFromResource or ReadSQLLines fills it, and Open runs the entries in list order.
    ''' </summary>
    Private CreateStatements As New List(Of String)
    ''' <summary>
    ''' True while VAADO is open, so a repeated open request reuses the connection instead of
    ''' creating another; the close helper resets it.
    ''' </summary>
    Private VAADOOpened As Boolean
    ''' <summary>
    ''' SQL Server connection used by every SqlCommand in the class, including ExecuteSQL and the
    ''' identity-insert helpers.
    ''' </summary>
    Private VAADO As SqlConnection
    ''' <summary>
    ''' SQL Server connection string. An empty or invalid value makes the open step fail, so both
    ''' Export and Import return False.
    ''' </summary>
    Private strConnectionString As String = ""
    ''' <summary>
    ''' Export error text, one message per line. ExecuteSQL, ExecuteSQLite and the SQL Server open
    ''' step also write here, so during Import their failures appear in ExportErrors rather than
    ''' ImportErrors. Import does not clear this field.
    ''' </summary>
    Private strErrors As String = ""
    ''' <summary>
    ''' Export progress lines such as Exported 3 Sites. Only the export methods that keep a row
    ''' counter add a line.
    ''' </summary>
    Private strExportLog As String = ""
    ''' <summary>
    ''' Import error text, one message per line, cleared at the start of each Import.
    ''' </summary>
    Private strImportErrors As String = ""
    ''' <summary>
    ''' Import progress lines such as Imported 3 Sites, written only by the import methods that
    ''' count rows.
    ''' </summary>
    Private strImportLog As String = ""

    ''' <summary>
    ''' Newline-separated export errors from the last Export, plus any ExecuteSQL, ExecuteSQLite or
    ''' connection errors raised since, including those raised during an Import.
    ''' </summary>
    Public ReadOnly Property ExportErrors As String
        Get
            Return strErrors
        End Get
    End Property
    ''' <summary>
    ''' Export progress from the last Export, one line per counted table, joined with CRLF.
    ''' </summary>
    Public ReadOnly Property ExportLog As String
        Get
            Return strExportLog
        End Get
    End Property
    ''' <summary>
    ''' Import errors from the last Import; this does not include connection or ExecuteSQL failures,
    ''' which go to ExportErrors.
    ''' </summary>
    Public ReadOnly Property ImportErrors As String
        Get
            Return strImportErrors
        End Get
    End Property
    ''' <summary>
    ''' Import progress from the last Import, one line per counted table.
    ''' </summary>
    Public ReadOnly Property ImportLog As String
        Get
            Return strImportLog
        End Get
    End Property
    ''' <summary>
    ''' Folder used to locate the fallback script. The setter appends the script name directly, so
    ''' the value needs a trailing backslash.
    ''' </summary>
    Public Property ApplicationRoot As String
        Get
            Return AppPath
        End Get
        Set(value As String)
            AppPath = value
            ' For example, C:\App\ gives C:\App\EXPORTMETADATA_SQLITE.sql, while C:\App gives
            ' C:\AppEXPORTMETADATA_SQLITE.sql, because no separator is inserted.
            CreateStatementsFile = AppPath & "EXPORTMETADATA_SQLITE.sql"
        End Set
    End Property
    ''' <summary>
    ''' SQL Server connection string, read when the connection is opened at the start of Export or
    ''' Import. A change made while a connection is open takes effect only after that connection is
    ''' closed and reopened.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Folder holding the export file. After the setter has run, the getter returns the path
    ''' without a trailing backslash.
    ''' </summary>
    Public Property ExportFolder As String
        Get
            Return DatabasePath
        End Get
        Set(value As String)
            ' Assigning the current value again leaves DDFPath and the connection string
            ' untouched.
            If value <> DatabasePath Then
                ' Removes one trailing backslash so the join below does not double it. With the
                ' default name, C:\Exports\ becomes C:\Exports, and DDFPath becomes
                ' C:\Exports\MetaDataExport.db3. An empty value makes Mid throw, because its start
                ' position would be zero.
                If Mid(value, value.Length, 1) = "\" Then value = Mid(value, 1, value.Length - 1)
                DatabasePath = value
                DDFPath = DatabasePath & "\" & FileName
                ' Rebuilt with the New=True option. With the example above, the string is Data
                ' Source=C:\Exports\MetaDataExport.db3;New=True;
                ExportConnectionString = "Data Source=" & DDFPath & ";New=True;"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Name of the export file inside ExportFolder; the getter returns it with any extension the
    ''' setter added.
    ''' </summary>
    Public Property ExportFileName As String
        Get
            Return FileName
        End Get
        Set(value As String)
            If value <> FileName Then
                FileName = value
                ' A name with no dot gets the .db3 extension. Backup becomes Backup.db3, while
                ' Backup.sqlite and my.backup stay as given. An empty name becomes .db3.
                If FileName.IndexOf(".") < 0 Then FileName = FileName & ".db3"
                DDFPath = DatabasePath & "\" & FileName
                ' Whichever setter ran last decides the exact option text. Open(True) removes
                ' New=True from either form.
                ExportConnectionString = "Data Source=" & DDFPath & ";New=True"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Full path of the SQLite file that the next Export will create or the next Import will read.
    ''' </summary>
    Public ReadOnly Property ExportFilePath As String
        Get
            Return DDFPath
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the SQLite file from SQL Server and returns True only when no export error text was
    ''' recorded. Every table step runs even if an earlier one failed, so one bad table does not
    ''' stop the others.
    ''' </summary>
    Public Function Export() As Boolean
        Try
            ' Both export strings are reset for each run; the import strings keep whatever they
            ' held.
            strErrors = ""
            strExportLog = ""
            ' If SQL Server cannot be reached, the SQLite file is not touched, because Open runs
            ' only after this call succeeds.
            If OpenWhosOnDatabase() = False Then Return False
            ' Open deletes any existing file at DDFPath and creates the schema. On failure, the
            ' SQL Server connection is closed here so the next run opens a fresh one.
            If Open() = False Then
                CloseWhosOnDatabase()
                Return False
            End If
            ' A failed step records two lines. The step itself first writes the exception message
            ' followed by FROM and the method name, and then this summary line is added.
            If ExportSites() = False Then AddExportError("Could not export Sites")
            If ExportSiteProspectTypes() = False Then AddExportError("Could not export SiteProspectTypes")
            If ExportSiteAlerts() = False Then AddExportError("Could not export SiteAlerts")
            If ExportSiteImages() = False Then AddExportError("Could not export SiteImages")
            If ExportUserGroups() = False Then AddExportError("Could not export UserGroups")
            If ExportUsers() = False Then AddExportError("Could not export Users")
            If ExportUserSites() = False Then AddExportError("Could Not export UserSites")
            If ExportUserCannedResponses() = False Then AddExportError("Could not export UserCannedResponses")
            If ExportUserCannedReponseSites() = False Then AddExportError("Could not export UserCannedReponseSites")
            If ExportUserSkills() = False Then AddExportError("Could not export UserSkills")
            If ExportUserSkillSites() = False Then AddExportError("Could not export UserSkillSites")
            If ExportUserWorkPeriods() = False Then AddExportError("Could not export UserWorkPeriods")
            ' Both connections are closed before the result is chosen. The SQLite file stays on
            ' disk even when some tables failed.
            CloseWhosOnDatabase()
            MetaData.Close()
            ' Any recorded export error makes the result False, including errors that Open or
            ' ExecuteSQLite added earlier in this run.
            If strErrors.Length = 0 Then Return True
            Return False
        Catch
            CloseWhosOnDatabase()
            If MetaData IsNot Nothing Then MetaData.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the rows of the SQL Server tables with the contents of the existing SQLite file,
    ''' table by table. Returns True only when no import error was recorded.
    ''' </summary>
    Public Function Import() As Boolean
        Try
            strImportErrors = ""
            strImportLog = ""
            ' A connection failure here is written to ExportErrors, not ImportErrors. A caller
            ' that gets False with an empty ImportErrors should check both.
            If OpenWhosOnDatabase() = False Then Return False
            ' Passing True opens the existing file instead of recreating it. A missing file is
            ' reported in ImportErrors.
            If Open(True) = False Then
                CloseWhosOnDatabase()
                Return False
            End If
            ' No transaction spans these steps. Each step deletes its table first, so a step that
            ' fails partway leaves its table holding only the rows inserted before the failure,
            ' and later steps still run.
            If ImportSites() = False Then AddImportError("Could not Import Sites")
            If ImportSiteProspectTypes() = False Then AddImportError("Could not Import SiteProspectTypes")
            If ImportSiteAlerts() = False Then AddImportError("Could not Import SiteAlerts")
            If ImportSiteImages() = False Then AddImportError("Could not Import SiteImages")
            If ImportUserGroups() = False Then AddImportError("Could not Import UserGroups")
            If ImportUsers() = False Then AddImportError("Could not Import Users")
            If ImportUserSites() = False Then AddImportError("Could Not Import UserSites")
            If ImportUserCannedResponses() = False Then AddImportError("Could not Import UserCannedResponses")
            If ImportUserCannedReponseSites() = False Then AddImportError("Could not Import UserCannedReponseSites")
            If ImportUserSkills() = False Then AddImportError("Could not Import UserSkills")
            If ImportUserSkillSites() = False Then AddImportError("Could not Import UserSkillSites")
            If ImportUserWorkPeriods() = False Then AddImportError("Could not Import UserWorkPeriods")
            ' Both connections are closed so that the next run opens fresh ones and starts with no
            ' IDENTITY_INSERT setting left on the session.
            CloseWhosOnDatabase()
            MetaData.Close()
            ' Failures inside ExecuteSQL, such as a failed DELETE or IDENTITY_INSERT switch, go to
            ' ExportErrors. They change this result only if they later make an insert throw inside
            ' a step.
            If strImportErrors.Length = 0 Then Return True
            Return False
        Catch
            CloseWhosOnDatabase()
            If MetaData IsNot Nothing Then MetaData.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends one message to the export errors, separated from earlier ones by CRLF, so the first
    ''' message has no leading break. Errors inside it are ignored.
    ''' </summary>
    Private Sub AddExportError(ErrDesc As String)
        On Error Resume Next
        If strErrors.Length > 0 Then strErrors = strErrors & vbCrLf
        strErrors = strErrors & ErrDesc
    End Sub
    ''' <summary>
    ''' Appends one line to the export log, in the same CRLF-joined form.
    ''' </summary>
    Private Sub AddExportLog(Data As String)
        On Error Resume Next
        If strExportLog.Length > 0 Then strExportLog = strExportLog & vbCrLf
        strExportLog = strExportLog & Data
    End Sub
    ''' <summary>
    ''' Import counterpart of AddExportError, writing to strImportErrors.
    ''' </summary>
    Private Sub AddImportError(ErrDesc As String)
        On Error Resume Next
        If strImportErrors.Length > 0 Then strImportErrors = strImportErrors & vbCrLf
        strImportErrors = strImportErrors & ErrDesc
    End Sub
    ''' <summary>
    ''' Import counterpart of AddExportLog, writing to strImportLog.
    ''' </summary>
    Private Sub AddImportLog(Data As String)
        On Error Resume Next
        If strImportLog.Length > 0 Then strImportLog = strImportLog & vbCrLf
        strImportLog = strImportLog & Data
    End Sub
    ''' <summary>
    ''' Copies the Sites rows that are not marked ToRemove into the SQLite table and logs the count.
    ''' The other export methods follow the same steps: one SELECT on VAADO, one INSERT on MetaData
    ''' prepared with typed parameters, then a loop that refills the parameters from each row and
    ''' executes the insert.
    ''' </summary>
    Private Function ExportSites() As Boolean
        Try
            Dim Rows As Integer
            ' Rows with a nonzero ToRemove are left out of the export. Rows are read in SiteKey
            ' order.
            Dim SqlVAA As New SqlCommand("SELECT * FROM Sites WHERE ToRemove=0 ORDER BY SiteKey", VAADO)
            ' The column list and parameter names must match the Sites CREATE statement in the
            ' script. A missing column makes the first ExecuteNonQuery throw, and the step then
            ' fails.
            Dim LiteVAA As New SQLiteCommand("INSERT INTO Sites(SiteKey,SiteDescription,Domain,DateAdded,AddedBy,TranscriptTemplate,SiteXML,ModifiedDate,ModifiedBy,ProServiceLock,KeepHistoryFor,KeepHistoryDetailFor) VALUES (@SiteKey,@SiteDescription,@Domain,@DateAdded,@AddedBy,@TranscriptTemplate,@SiteXML,@ModifiedDate,@ModifiedBy,@ProServiceLock,@KeepHistoryFor,@KeepHistoryDetailFor)", MetaData)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            LiteVAA.Parameters.Add("@SiteDescription", DbType.String)
            LiteVAA.Parameters.Add("@Domain", DbType.String)
            LiteVAA.Parameters.Add("@DateAdded", DbType.DateTime)
            LiteVAA.Parameters.Add("@AddedBy", DbType.String)
            LiteVAA.Parameters.Add("@TranscriptTemplate", DbType.String)
            LiteVAA.Parameters.Add("@SiteXML", DbType.String)
            LiteVAA.Parameters.Add("@ModifiedDate", DbType.DateTime)
            LiteVAA.Parameters.Add("@ModifiedBy", DbType.String)
            LiteVAA.Parameters.Add("@ProServiceLock", DbType.Boolean)
            LiteVAA.Parameters.Add("@KeepHistoryFor", DbType.Int16)
            LiteVAA.Parameters.Add("@KeepHistoryDetailFor", DbType.Int16)
            ' The reader streams rows from SQL Server while the inserts run on the separate SQLite
            ' connection, so reading and writing do not share a connection.
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        ' Values are copied as returned, so a SQL NULL arrives as DBNull and is
                        ' written to SQLite as NULL.
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.Parameters("@SiteDescription").Value = sdr("SiteDescription")
                        LiteVAA.Parameters("@Domain").Value = sdr("Domain")
                        LiteVAA.Parameters("@DateAdded").Value = sdr("DateAdded")
                        LiteVAA.Parameters("@AddedBy").Value = sdr("AddedBy")
                        LiteVAA.Parameters("@TranscriptTemplate").Value = sdr("TranscriptTemplate")
                        LiteVAA.Parameters("@SiteXML").Value = sdr("SiteXML")
                        LiteVAA.Parameters("@ModifiedDate").Value = sdr("ModifiedDate")
                        LiteVAA.Parameters("@ModifiedBy").Value = sdr("ModifiedBy")
                        LiteVAA.Parameters("@ProServiceLock").Value = sdr("ProServiceLock")
                        LiteVAA.Parameters("@KeepHistoryFor").Value = sdr("KeepHistoryFor")
                        LiteVAA.Parameters("@KeepHistoryDetailFor").Value = sdr("KeepHistoryDetailFor")
                        ' With no transaction open, SQLite commits each insert on its own. A throw
                        ' partway through leaves the earlier rows in the file.
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            ' For example, three rows give the log line Exported 3 Sites, and an empty table gives
            ' Exported 0 Sites.
            AddExportLog("Exported " & Rows.ToString & " Sites")
            Return True
        Catch
            ' Err.Description holds the message of the exception caught here. The method name is
            ' appended so the error text shows which table failed.
            AddExportError(Err.Description & " FROM ExportSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies every SiteProspectTypes row. There is no ToRemove filter here, so rows whose sites
    ''' were left out of the Sites export are still copied. No count is logged.
    ''' </summary>
    Private Function ExportSiteProspectTypes() As Boolean
        Try
            Dim SqlVAA As New SqlCommand("SELECT * FROM SiteProspectTypes ORDER BY SiteKey", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO SiteProspectTypes(SiteKey,ProspectNo,ProspectName) VALUES (@SiteKey,@ProspectNo,@ProspectName)", MetaData)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            LiteVAA.Parameters.Add("@ProspectNo", DbType.Int16)
            LiteVAA.Parameters.Add("@ProspectName", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.Parameters("@ProspectNo").Value = sdr("ProspectNo")
                        LiteVAA.Parameters("@ProspectName").Value = sdr("ProspectName")
                        LiteVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportSiteProspectTypes")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies every SiteAlerts row, keyed by site and alert number, in SiteKey order; no count is
    ''' logged.
    ''' </summary>
    Private Function ExportSiteAlerts() As Boolean
        Try
            Dim SqlVAA As New SqlCommand("SELECT * FROM SiteAlerts ORDER BY SiteKey", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO SiteAlerts(SiteKey,AlertNo,AlertDescription) VALUES (@SiteKey,@AlertNo,@AlertDescription)", MetaData)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            LiteVAA.Parameters.Add("@AlertNo", DbType.Int16)
            LiteVAA.Parameters.Add("@AlertDescription", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.Parameters("@AlertNo").Value = sdr("AlertNo")
                        LiteVAA.Parameters("@AlertDescription").Value = sdr("AlertDescription")
                        LiteVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportSiteAlerts")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies SiteImages including the ID column, so Import can write the same IDs back under
    ''' IDENTITY_INSERT.
    ''' </summary>
    Private Function ExportSiteImages() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM SiteImages ORDER BY SiteKey", VAADO)
            ' ID is written as an ordinary column in SQLite, so the file keeps the SQL Server
            ' values exactly.
            Dim LiteVAA As New SQLiteCommand("INSERT INTO SiteImages(ID,SiteKey,Lang,ImageType,ImageExtension,Base64Image) VALUES (@ID,@SiteKey,@Lang,@ImageType,@ImageExtension,@Base64Image)", MetaData)
            LiteVAA.Parameters.Add("@ID", DbType.Int32)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            LiteVAA.Parameters.Add("@Lang", DbType.String)
            LiteVAA.Parameters.Add("@ImageType", DbType.Int16)
            LiteVAA.Parameters.Add("@ImageExtension", DbType.String)
            ' Image data travels as text in the Base64Image column, not as a binary parameter.
            LiteVAA.Parameters.Add("@Base64Image", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@ID").Value = sdr("ID")
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.Parameters("@Lang").Value = sdr("Lang")
                        LiteVAA.Parameters("@ImageType").Value = sdr("ImageType")
                        LiteVAA.Parameters("@ImageExtension").Value = sdr("ImageExtension")
                        LiteVAA.Parameters("@Base64Image").Value = sdr("Base64Image")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " Site Images")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportSiteImages")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies UserGroups together with their GroupID values, so Users rows, which carry a GroupID,
    ''' still point at the same groups after an Import.
    ''' </summary>
    Private Function ExportUserGroups() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserGroups ORDER BY GroupID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserGroups(GroupID,GroupName,Department,Admin,Supervisor,SuperAdmin,Rights,SiteKeys,WorkPeriodID,Language,MaxChats,AutoAccept,XMLTag) VALUES (@GroupID,@GroupName,@Department,@Admin,@Supervisor,@SuperAdmin,@Rights,@SiteKeys,@WorkPeriodID,@Language,@MaxChats,@AutoAccept,@XMLTag)", MetaData)
            LiteVAA.Parameters.Add("@GroupID", DbType.Int32)
            LiteVAA.Parameters.Add("@GroupName", DbType.String)
            LiteVAA.Parameters.Add("@Department", DbType.String)
            LiteVAA.Parameters.Add("@Admin", DbType.Boolean)
            LiteVAA.Parameters.Add("@Supervisor", DbType.Boolean)
            LiteVAA.Parameters.Add("@SuperAdmin", DbType.Boolean)
            LiteVAA.Parameters.Add("@Rights", DbType.String)
            LiteVAA.Parameters.Add("@SiteKeys", DbType.String)
            LiteVAA.Parameters.Add("@WorkPeriodID", DbType.Int32)
            LiteVAA.Parameters.Add("@Language", DbType.String)
            LiteVAA.Parameters.Add("@MaxChats", DbType.Int32)
            LiteVAA.Parameters.Add("@AutoAccept", DbType.Boolean)
            LiteVAA.Parameters.Add("@XMLTag", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@GroupID").Value = sdr("GroupID")
                        LiteVAA.Parameters("@GroupName").Value = sdr("GroupName")
                        LiteVAA.Parameters("@Department").Value = sdr("Department")
                        LiteVAA.Parameters("@Admin").Value = sdr("Admin")
                        LiteVAA.Parameters("@Supervisor").Value = sdr("Supervisor")
                        LiteVAA.Parameters("@SuperAdmin").Value = sdr("SuperAdmin")
                        LiteVAA.Parameters("@Rights").Value = sdr("Rights")
                        LiteVAA.Parameters("@SiteKeys").Value = sdr("SiteKeys")
                        LiteVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        LiteVAA.Parameters("@Language").Value = sdr("Language")
                        LiteVAA.Parameters("@MaxChats").Value = sdr("MaxChats")
                        LiteVAA.Parameters("@AutoAccept").Value = sdr("AutoAccept")
                        LiteVAA.Parameters("@XMLTag").Value = sdr("XMLTag")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " User Groups")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserGroups")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies all 27 Users columns unchanged, including UserPassword and Salt, so accounts keep
    ''' their stored values after an Import.
    ''' </summary>
    Private Function ExportUsers() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM Users ORDER BY UserName", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO Users(UserName,UserPassword,FullName,Department,Email,SMS,Phone,Admin,SuperAdmin,Rights,WorkPeriodID,SkillIDList,Lang,MaxChats,AutoAcceptChats,XMLTag,Photo,Salt,Flags,Checked,Supervisor,KeepLog,RequirePasswordReset,GroupId,CreatedDate,PasswordResetDate,CurrentStatus) VALUES (@UserName,@UserPassword,@FullName,@Department,@Email,@SMS,@Phone,@Admin,@SuperAdmin,@Rights,@WorkPeriodID,@SkillIDList,@Lang,@MaxChats,@AutoAcceptChats,@XMLTag,@Photo,@Salt,@Flags,@Checked,@Supervisor,@KeepLog,@RequirePasswordReset,@GroupId,@CreatedDate,@PasswordResetDate,@CurrentStatus)", MetaData)
            LiteVAA.Parameters.Add("@UserName", DbType.String)
            LiteVAA.Parameters.Add("@UserPassword", DbType.String)
            LiteVAA.Parameters.Add("@FullName", DbType.String)
            LiteVAA.Parameters.Add("@Department", DbType.String)
            LiteVAA.Parameters.Add("@Email", DbType.String)
            LiteVAA.Parameters.Add("@SMS", DbType.String)
            LiteVAA.Parameters.Add("@Phone", DbType.String)
            LiteVAA.Parameters.Add("@Admin", DbType.Boolean)
            LiteVAA.Parameters.Add("@SuperAdmin", DbType.Boolean)
            LiteVAA.Parameters.Add("@Rights", DbType.String)
            LiteVAA.Parameters.Add("@WorkPeriodID", DbType.Int32)
            LiteVAA.Parameters.Add("@SkillIDList", DbType.String)
            LiteVAA.Parameters.Add("@Lang", DbType.String)
            LiteVAA.Parameters.Add("@MaxChats", DbType.Int32)
            LiteVAA.Parameters.Add("@AutoAcceptChats", DbType.Boolean)
            LiteVAA.Parameters.Add("@XMLTag", DbType.String)
            LiteVAA.Parameters.Add("@Photo", DbType.String)
            LiteVAA.Parameters.Add("@Salt", DbType.String)
            LiteVAA.Parameters.Add("@Flags", DbType.Int32)
            LiteVAA.Parameters.Add("@Checked", DbType.Boolean)
            LiteVAA.Parameters.Add("@Supervisor", DbType.Boolean)
            LiteVAA.Parameters.Add("@KeepLog", DbType.Boolean)
            LiteVAA.Parameters.Add("@RequirePasswordReset", DbType.Boolean)
            LiteVAA.Parameters.Add("@GroupID", DbType.Int32)
            LiteVAA.Parameters.Add("@CreatedDate", DbType.DateTime)
            LiteVAA.Parameters.Add("@PasswordResetDate", DbType.DateTime)
            LiteVAA.Parameters.Add("@CurrentStatus", DbType.Int32)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@UserName").Value = sdr("UserName")
                        LiteVAA.Parameters("@UserPassword").Value = sdr("UserPassword")
                        LiteVAA.Parameters("@FullName").Value = sdr("FullName")
                        LiteVAA.Parameters("@Department").Value = sdr("Department")
                        LiteVAA.Parameters("@Email").Value = sdr("Email")
                        LiteVAA.Parameters("@SMS").Value = sdr("SMS")
                        LiteVAA.Parameters("@Phone").Value = sdr("Phone")
                        LiteVAA.Parameters("@Admin").Value = sdr("Admin")
                        LiteVAA.Parameters("@SuperAdmin").Value = sdr("SuperAdmin")
                        LiteVAA.Parameters("@Rights").Value = sdr("Rights")
                        LiteVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        LiteVAA.Parameters("@SkillIDList").Value = sdr("SkillIDList")
                        LiteVAA.Parameters("@Lang").Value = sdr("Lang")
                        LiteVAA.Parameters("@MaxChats").Value = sdr("MaxChats")
                        LiteVAA.Parameters("@AutoAcceptChats").Value = sdr("AutoAcceptChats")
                        LiteVAA.Parameters("@XMLTag").Value = sdr("XMLTag")
                        LiteVAA.Parameters("@Photo").Value = sdr("Photo")
                        LiteVAA.Parameters("@Salt").Value = sdr("Salt")
                        LiteVAA.Parameters("@Flags").Value = sdr("Flags")
                        LiteVAA.Parameters("@Checked").Value = sdr("Checked")
                        LiteVAA.Parameters("@Supervisor").Value = sdr("Supervisor")
                        LiteVAA.Parameters("@KeepLog").Value = sdr("KeepLog")
                        LiteVAA.Parameters("@RequirePasswordReset").Value = sdr("RequirePasswordReset")
                        LiteVAA.Parameters("@GroupID").Value = sdr("GroupID")
                        LiteVAA.Parameters("@CreatedDate").Value = sdr("CreatedDate")
                        LiteVAA.Parameters("@PasswordResetDate").Value = sdr("PasswordResetDate")
                        LiteVAA.Parameters("@CurrentStatus").Value = sdr("CurrentStatus")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " Users")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUsers")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the UserName to SiteKey link rows; no count is logged.
    ''' </summary>
    Private Function ExportUserSites() As Boolean
        Try
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserSites ORDER BY UserName", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserSites(UserName,SiteKey) VALUES (@UserName,@SiteKey)", MetaData)
            LiteVAA.Parameters.Add("@UserName", DbType.String)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@UserName").Value = sdr("UserName")
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies canned responses with CannedID and ParentCannedID, so the parent links and the
    ''' UserCannedResponseSites rows stay consistent after an Import.
    ''' </summary>
    Private Function ExportUserCannedResponses() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserCannedResponses ORDER BY CannedID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserCannedResponses(CannedID,ParentCannedID,SkillID,CreatedByUser,Dated,Subject,Content,Keywords,Attachments) VALUES (@CannedID,@ParentCannedID,@SkillID,@CreatedByUser,@Dated,@Subject,@Content,@Keywords,@Attachments)", MetaData)
            LiteVAA.Parameters.Add("@CannedID", DbType.Int32)
            LiteVAA.Parameters.Add("@ParentCannedID", DbType.Int32)
            LiteVAA.Parameters.Add("@SkillID", DbType.Int32)
            LiteVAA.Parameters.Add("@CreatedByUser", DbType.String)
            LiteVAA.Parameters.Add("@Dated", DbType.DateTime)
            LiteVAA.Parameters.Add("@Subject", DbType.String)
            LiteVAA.Parameters.Add("@Content", DbType.String)
            LiteVAA.Parameters.Add("@Keywords", DbType.String)
            LiteVAA.Parameters.Add("@Attachments", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@CannedID").Value = sdr("CannedID")
                        LiteVAA.Parameters("@ParentCannedID").Value = sdr("ParentCannedID")
                        LiteVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        LiteVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        LiteVAA.Parameters("@Dated").Value = sdr("Dated")
                        LiteVAA.Parameters("@Subject").Value = sdr("Subject")
                        LiteVAA.Parameters("@Content").Value = sdr("Content")
                        LiteVAA.Parameters("@Keywords").Value = sdr("Keywords")
                        LiteVAA.Parameters("@Attachments").Value = sdr("Attachments")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " Canned Responses")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserCannedResponses")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the CannedID to SiteKey link rows from UserCannedResponseSites; no count is logged.
    ''' </summary>
    Private Function ExportUserCannedReponseSites() As Boolean
        Try
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserCannedResponseSites ORDER BY CannedID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserCannedResponseSites(CannedID,SiteKey) VALUES (@CannedID,@SiteKey)", MetaData)
            LiteVAA.Parameters.Add("@CannedID", DbType.Int32)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@CannedID").Value = sdr("CannedID")
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            ' Error text from this step carries the tag FROM ExportUserCannedResponseSites; search
            ' the error text for that tag.
            AddExportError(Err.Description & " FROM ExportUserCannedResponseSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies UserSkills with SkillID and ParentSkillID, keeping the skill tree and the
    ''' UserSkillSites links aligned.
    ''' </summary>
    Private Function ExportUserSkills() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserSkills ORDER BY SkillID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserSkills(SkillID,ParentSkillID,SkillName,Description,Email,CreatedByUser,Dated,Keywords,PreChatSurveyXML) VALUES (@SkillID,@ParentSkillID,@SkillName,@Description,@Email,@CreatedByUser,@Dated,@Keywords,@PreChatSurveyXML)", MetaData)
            LiteVAA.Parameters.Add("@SkillID", DbType.Int32)
            LiteVAA.Parameters.Add("@ParentSkillID", DbType.Int32)
            LiteVAA.Parameters.Add("@SkillName", DbType.String)
            LiteVAA.Parameters.Add("@Description", DbType.String)
            LiteVAA.Parameters.Add("@Email", DbType.String)
            LiteVAA.Parameters.Add("@CreatedByUser", DbType.String)
            LiteVAA.Parameters.Add("@Dated", DbType.DateTime)
            LiteVAA.Parameters.Add("@Keywords", DbType.String)
            LiteVAA.Parameters.Add("@PreChatSurveyXML", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        LiteVAA.Parameters("@ParentSkillID").Value = sdr("ParentSkillID")
                        LiteVAA.Parameters("@SkillName").Value = sdr("SkillName")
                        LiteVAA.Parameters("@Description").Value = sdr("Description")
                        LiteVAA.Parameters("@Email").Value = sdr("Email")
                        LiteVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        LiteVAA.Parameters("@Dated").Value = sdr("Dated")
                        LiteVAA.Parameters("@Keywords").Value = sdr("Keywords")
                        LiteVAA.Parameters("@PreChatSurveyXML").Value = sdr("PreChatSurveyXML")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " Skills")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserSkills")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the SkillID to SiteKey link rows; no count is logged.
    ''' </summary>
    Private Function ExportUserSkillSites() As Boolean
        Try
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserSkillSites ORDER BY SkillID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserSkillSites(SkillID,SiteKey) VALUES (@SkillID,@SiteKey)", MetaData)
            LiteVAA.Parameters.Add("@SkillID", DbType.Int32)
            LiteVAA.Parameters.Add("@SiteKey", DbType.Int32)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        LiteVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        LiteVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserSkillSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies UserWorkPeriods with their WorkPeriodID values. The six period start and end columns
    ''' are bound as String parameters, and WorkingDays and SiteKeys are bound as text as well.
    ''' </summary>
    Private Function ExportUserWorkPeriods() As Boolean
        Try
            Dim Rows As Integer
            Dim SqlVAA As New SqlCommand("SELECT * FROM UserWorkPeriods ORDER BY WorkPeriodID", VAADO)
            Dim LiteVAA As New SQLiteCommand("INSERT INTO UserWorkPeriods(WorkPeriodID,Name,Description,CreatedByUser,SiteKeys,FirstPeriodStartTime,FirstPeriodEndTime,SecondPeriodStartTime,SecondPeriodEndTime,LunchPeriodStartTime,LunchPeriodEndTime,TimeZoneBias,WorkingDays) VALUES (@WorkPeriodID,@Name,@Description,@CreatedByUser,@SiteKeys,@FirstPeriodStartTime,@FirstPeriodEndTime,@SecondPeriodStartTime,@SecondPeriodEndTime,@LunchPeriodStartTime,@LunchPeriodEndTime,@TimeZoneBias,@WorkingDays)", MetaData)
            LiteVAA.Parameters.Add("@WorkPeriodID", DbType.Int32)
            LiteVAA.Parameters.Add("@Name", DbType.String)
            LiteVAA.Parameters.Add("@Description", DbType.String)
            LiteVAA.Parameters.Add("@CreatedByUser", DbType.String)
            LiteVAA.Parameters.Add("@SiteKeys", DbType.String)
            LiteVAA.Parameters.Add("@FirstPeriodStartTime", DbType.String)
            LiteVAA.Parameters.Add("@FirstPeriodEndTime", DbType.String)
            LiteVAA.Parameters.Add("@SecondPeriodStartTime", DbType.String)
            LiteVAA.Parameters.Add("@SecondPeriodEndTime", DbType.String)
            LiteVAA.Parameters.Add("@LunchPeriodStartTime", DbType.String)
            LiteVAA.Parameters.Add("@LunchPeriodEndTime", DbType.String)
            ' TimeZoneBias is carried across as a plain integer, with no conversion.
            LiteVAA.Parameters.Add("@TimeZoneBias", DbType.Int32)
            LiteVAA.Parameters.Add("@WorkingDays", DbType.String)
            Using sdr As SqlDataReader = SqlVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        LiteVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        LiteVAA.Parameters("@Name").Value = sdr("Name")
                        LiteVAA.Parameters("@Description").Value = sdr("Description")
                        LiteVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        LiteVAA.Parameters("@SiteKeys").Value = sdr("SiteKeys")
                        LiteVAA.Parameters("@FirstPeriodStartTime").Value = sdr("FirstPeriodStartTime")
                        LiteVAA.Parameters("@FirstPeriodEndTime").Value = sdr("FirstPeriodEndTime")
                        LiteVAA.Parameters("@SecondPeriodStartTime").Value = sdr("SecondPeriodStartTime")
                        LiteVAA.Parameters("@SecondPeriodEndTime").Value = sdr("SecondPeriodEndTime")
                        LiteVAA.Parameters("@LunchPeriodStartTime").Value = sdr("LunchPeriodStartTime")
                        LiteVAA.Parameters("@LunchPeriodEndTime").Value = sdr("LunchPeriodEndTime")
                        LiteVAA.Parameters("@TimeZoneBias").Value = sdr("TimeZoneBias")
                        LiteVAA.Parameters("@WorkingDays").Value = sdr("WorkingDays")
                        LiteVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddExportLog("Exported " & Rows.ToString & " Work Periods")
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExportUserWorkPeriods")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears Sites in SQL Server and refills it from the SQLite file, keeping each SiteKey. The
    ''' other import methods mirror their export counterparts with the roles swapped: a SELECT on
    ''' MetaData, a typed INSERT on VAADO, and one ExecuteNonQuery per row.
    ''' </summary>
    Private Function ImportSites() As Boolean
        Try
            Dim Rows As Integer
            ' The result of the DELETE is not checked. If it fails, the message goes to
            ' ExportErrors and the step carries on with the inserts.
            ExecuteSQL("DELETE FROM Sites")
            ' SiteKey is inserted explicitly. SQL Server accepts explicit values for an identity
            ' column only while IDENTITY_INSERT is ON for that table.
            IdentityInsertOn("Sites")
            ' The SQLite Sites table must have a ToRemove column for this query to run. The export
            ' INSERT does not set that column, so its value in the file comes from the script's
            ' column definition.
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM Sites WHERE ToRemove=0 ORDER BY SiteKey", MetaData)
            ' VarChar parameters are added without a size, so each one is sized from the value
            ' assigned to it on each row.
            Dim SqlVAA As New SqlCommand("INSERT INTO Sites(SiteKey,SiteDescription,Domain,DateAdded,AddedBy,TranscriptTemplate,SiteXML,ModifiedDate,ModifiedBy,ProServiceLock,KeepHistoryFor,KeepHistoryDetailFor) VALUES (@SiteKey,@SiteDescription,@Domain,@DateAdded,@AddedBy,@TranscriptTemplate,@SiteXML,@ModifiedDate,@ModifiedBy,@ProServiceLock,@KeepHistoryFor,@KeepHistoryDetailFor)", VAADO)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SiteDescription", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Domain", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@DateAdded", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@AddedBy", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@TranscriptTemplate", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SiteXML", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@ModifiedDate", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@ModifiedBy", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@ProServiceLock", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@KeepHistoryFor", SqlDbType.SmallInt)
            SqlVAA.Parameters.Add("@KeepHistoryDetailFor", SqlDbType.SmallInt)
            ' The SQLite reader and the SQL Server inserts use different connections, so rows can
            ' be inserted while the reader is still open.
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.Parameters("@SiteDescription").Value = sdr("SiteDescription")
                        SqlVAA.Parameters("@Domain").Value = sdr("Domain")
                        SqlVAA.Parameters("@DateAdded").Value = sdr("DateAdded")
                        SqlVAA.Parameters("@AddedBy").Value = sdr("AddedBy")
                        SqlVAA.Parameters("@TranscriptTemplate").Value = sdr("TranscriptTemplate")
                        SqlVAA.Parameters("@SiteXML").Value = sdr("SiteXML")
                        SqlVAA.Parameters("@ModifiedDate").Value = sdr("ModifiedDate")
                        SqlVAA.Parameters("@ModifiedBy").Value = sdr("ModifiedBy")
                        SqlVAA.Parameters("@ProServiceLock").Value = sdr("ProServiceLock")
                        SqlVAA.Parameters("@KeepHistoryFor").Value = sdr("KeepHistoryFor")
                        SqlVAA.Parameters("@KeepHistoryDetailFor").Value = sdr("KeepHistoryDetailFor")
                        SqlVAA.ExecuteNonQuery()
                        Rows = Rows + 1
                    End While
                End If
                sdr.Close()
            End Using
            ' SQL Server allows IDENTITY_INSERT ON for only one table per session at a time. It
            ' must be switched off here, before the next step turns it on for another table.
            IdentityInsertOff("Sites")
            AddImportLog("Imported " & Rows.ToString & " Sites")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportSites")
            ' Switched off on failure too, for the same reason. If it stayed on, the next identity
            ' table's ON would fail and its explicit key inserts would throw.
            IdentityInsertOff("Sites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills SiteProspectTypes from the file. This step logs no count and does not
    ''' change IDENTITY_INSERT.
    ''' </summary>
    Private Function ImportSiteProspectTypes() As Boolean
        Try
            ExecuteSQL("DELETE FROM SiteProspectTypes")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM SiteProspectTypes ORDER BY SiteKey", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO SiteProspectTypes(SiteKey,ProspectNo,ProspectName) VALUES (@SiteKey,@ProspectNo,@ProspectName)", VAADO)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            SqlVAA.Parameters.Add("@ProspectNo", SqlDbType.SmallInt)
            SqlVAA.Parameters.Add("@ProspectName", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.Parameters("@ProspectNo").Value = sdr("ProspectNo")
                        SqlVAA.Parameters("@ProspectName").Value = sdr("ProspectName")
                        SqlVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportSiteProspectTypes")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills SiteAlerts in SiteKey order; no count is logged and IDENTITY_INSERT is
    ''' not changed.
    ''' </summary>
    Private Function ImportSiteAlerts() As Boolean
        Try
            ExecuteSQL("DELETE FROM SiteAlerts")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM SiteAlerts ORDER BY SiteKey", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO SiteAlerts(SiteKey,AlertNo,AlertDescription) VALUES (@SiteKey,@AlertNo,@AlertDescription)", VAADO)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            SqlVAA.Parameters.Add("@AlertNo", SqlDbType.SmallInt)
            SqlVAA.Parameters.Add("@AlertDescription", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.Parameters("@AlertNo").Value = sdr("AlertNo")
                        SqlVAA.Parameters("@AlertDescription").Value = sdr("AlertDescription")
                        SqlVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportSiteAlerts")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills SiteImages, writing their original ID values under IDENTITY_INSERT.
    ''' </summary>
    Private Function ImportSiteImages() As Boolean
        Try
            Dim Rows As Integer
            ExecuteSQL("DELETE FROM SiteImages")
            IdentityInsertOn("SiteImages")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM SiteImages ORDER BY SiteKey", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO SiteImages(ID,SiteKey,Lang,ImageType,ImageExtension,Base64Image) VALUES (@ID,@SiteKey,@Lang,@ImageType,@ImageExtension,@Base64Image)", VAADO)
            SqlVAA.Parameters.Add("@ID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            SqlVAA.Parameters.Add("@Lang", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@ImageType", SqlDbType.SmallInt)
            SqlVAA.Parameters.Add("@ImageExtension", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Base64Image", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@ID").Value = sdr("ID")
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.Parameters("@Lang").Value = sdr("Lang")
                        SqlVAA.Parameters("@ImageType").Value = sdr("ImageType")
                        SqlVAA.Parameters("@ImageExtension").Value = sdr("ImageExtension")
                        SqlVAA.Parameters("@Base64Image").Value = sdr("Base64Image")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            IdentityInsertOff("SiteImages")
            AddImportLog("Imported " & Rows.ToString & " Site Images")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportSiteImages")
            IdentityInsertOff("SiteImages")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills UserGroups, keeping GroupID, which the Users rows refer to.
    ''' </summary>
    Private Function ImportUserGroups() As Boolean
        Try
            Dim Rows As Integer
            ExecuteSQL("DELETE FROM UserGroups")
            IdentityInsertOn("UserGroups")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserGroups ORDER BY GroupID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserGroups(GroupID,GroupName,Department,Admin,Supervisor,SuperAdmin,Rights,SiteKeys,WorkPeriodID,Language,MaxChats,AutoAccept,XMLTag) VALUES (@GroupID,@GroupName,@Department,@Admin,@Supervisor,@SuperAdmin,@Rights,@SiteKeys,@WorkPeriodID,@Language,@MaxChats,@AutoAccept,@XMLTag)", VAADO)
            SqlVAA.Parameters.Add("@GroupID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@GroupName", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Department", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Admin", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@Supervisor", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@SuperAdmin", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@Rights", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SiteKeys", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@WorkPeriodID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@Language", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@MaxChats", SqlDbType.Int)
            SqlVAA.Parameters.Add("@AutoAccept", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@XMLTag", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@GroupID").Value = sdr("GroupID")
                        SqlVAA.Parameters("@GroupName").Value = sdr("GroupName")
                        SqlVAA.Parameters("@Department").Value = sdr("Department")
                        SqlVAA.Parameters("@Admin").Value = sdr("Admin")
                        SqlVAA.Parameters("@Supervisor").Value = sdr("Supervisor")
                        SqlVAA.Parameters("@SuperAdmin").Value = sdr("SuperAdmin")
                        SqlVAA.Parameters("@Rights").Value = sdr("Rights")
                        SqlVAA.Parameters("@SiteKeys").Value = sdr("SiteKeys")
                        SqlVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        SqlVAA.Parameters("@Language").Value = sdr("Language")
                        SqlVAA.Parameters("@MaxChats").Value = sdr("MaxChats")
                        SqlVAA.Parameters("@AutoAccept").Value = sdr("AutoAccept")
                        SqlVAA.Parameters("@XMLTag").Value = sdr("XMLTag")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            IdentityInsertOff("UserGroups")
            AddImportLog("Imported " & Rows.ToString & " User Groups")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserGroups")
            IdentityInsertOff("UserGroups")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills Users without changing IDENTITY_INSERT. Rows are read in UserName order,
    ''' and all 27 columns, including password and salt, are written back unchanged.
    ''' </summary>
    Private Function ImportUsers() As Boolean
        Try
            Dim Rows As Integer
            ' Every existing SQL Server user is deleted before the file's users are inserted, so
            ' accounts that are not in the file are gone after the import.
            ExecuteSQL("DELETE FROM Users")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM Users ORDER BY UserName", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO Users(UserName,UserPassword,FullName,Department,Email,SMS,Phone,Admin,SuperAdmin,Rights,WorkPeriodID,SkillIDList,Lang,MaxChats,AutoAcceptChats,XMLTag,Photo,Salt,Flags,Checked,Supervisor,KeepLog,RequirePasswordReset,GroupId,CreatedDate,PasswordResetDate,CurrentStatus) VALUES (@UserName,@UserPassword,@FullName,@Department,@Email,@SMS,@Phone,@Admin,@SuperAdmin,@Rights,@WorkPeriodID,@SkillIDList,@Lang,@MaxChats,@AutoAcceptChats,@XMLTag,@Photo,@Salt,@Flags,@Checked,@Supervisor,@KeepLog,@RequirePasswordReset,@GroupId,@CreatedDate,@PasswordResetDate,@CurrentStatus)", VAADO)
            SqlVAA.Parameters.Add("@UserName", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@UserPassword", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@FullName", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Department", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Email", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SMS", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Phone", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Admin", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@SuperAdmin", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@Rights", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@WorkPeriodID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SkillIDList", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Lang", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@MaxChats", SqlDbType.Int)
            SqlVAA.Parameters.Add("@AutoAcceptChats", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@XMLTag", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Photo", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Salt", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Flags", SqlDbType.Int)
            SqlVAA.Parameters.Add("@Checked", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@Supervisor", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@KeepLog", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@RequirePasswordReset", SqlDbType.Bit)
            SqlVAA.Parameters.Add("@GroupID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@CreatedDate", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@PasswordResetDate", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@CurrentStatus", SqlDbType.Int)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@UserName").Value = sdr("UserName")
                        SqlVAA.Parameters("@UserPassword").Value = sdr("UserPassword")
                        SqlVAA.Parameters("@FullName").Value = sdr("FullName")
                        SqlVAA.Parameters("@Department").Value = sdr("Department")
                        SqlVAA.Parameters("@Email").Value = sdr("Email")
                        SqlVAA.Parameters("@SMS").Value = sdr("SMS")
                        SqlVAA.Parameters("@Phone").Value = sdr("Phone")
                        SqlVAA.Parameters("@Admin").Value = sdr("Admin")
                        SqlVAA.Parameters("@SuperAdmin").Value = sdr("SuperAdmin")
                        SqlVAA.Parameters("@Rights").Value = sdr("Rights")
                        SqlVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        SqlVAA.Parameters("@SkillIDList").Value = sdr("SkillIDList")
                        SqlVAA.Parameters("@Lang").Value = sdr("Lang")
                        SqlVAA.Parameters("@MaxChats").Value = sdr("MaxChats")
                        SqlVAA.Parameters("@AutoAcceptChats").Value = sdr("AutoAcceptChats")
                        SqlVAA.Parameters("@XMLTag").Value = sdr("XMLTag")
                        SqlVAA.Parameters("@Photo").Value = sdr("Photo")
                        SqlVAA.Parameters("@Salt").Value = sdr("Salt")
                        SqlVAA.Parameters("@Flags").Value = sdr("Flags")
                        SqlVAA.Parameters("@Checked").Value = sdr("Checked")
                        SqlVAA.Parameters("@Supervisor").Value = sdr("Supervisor")
                        SqlVAA.Parameters("@KeepLog").Value = sdr("KeepLog")
                        SqlVAA.Parameters("@RequirePasswordReset").Value = sdr("RequirePasswordReset")
                        SqlVAA.Parameters("@GroupID").Value = sdr("GroupID")
                        SqlVAA.Parameters("@CreatedDate").Value = sdr("CreatedDate")
                        SqlVAA.Parameters("@PasswordResetDate").Value = sdr("PasswordResetDate")
                        SqlVAA.Parameters("@CurrentStatus").Value = sdr("CurrentStatus")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            AddImportLog("Imported " & Rows.ToString & " Users")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUsers")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills the UserName to SiteKey links; no count is logged.
    ''' </summary>
    Private Function ImportUserSites() As Boolean
        Try
            ExecuteSQL("DELETE FROM UserSites")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserSites ORDER BY UserName", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserSites(UserName,SiteKey) VALUES (@UserName,@SiteKey)", VAADO)
            SqlVAA.Parameters.Add("@UserName", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@UserName").Value = sdr("UserName")
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills UserCannedResponses, keeping CannedID, so the UserCannedResponseSites
    ''' rows imported next still match.
    ''' </summary>
    Private Function ImportUserCannedResponses() As Boolean
        Try
            Dim Rows As Integer
            ExecuteSQL("DELETE FROM UserCannedResponses")
            IdentityInsertOn("UserCannedResponses")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserCannedResponses ORDER BY CannedID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserCannedResponses(CannedID,ParentCannedID,SkillID,CreatedByUser,Dated,Subject,Content,Keywords,Attachments) VALUES (@CannedID,@ParentCannedID,@SkillID,@CreatedByUser,@Dated,@Subject,@Content,@Keywords,@Attachments)", VAADO)
            SqlVAA.Parameters.Add("@CannedID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@ParentCannedID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SkillID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@CreatedByUser", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Dated", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@Subject", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Content", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Keywords", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Attachments", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@CannedID").Value = sdr("CannedID")
                        SqlVAA.Parameters("@ParentCannedID").Value = sdr("ParentCannedID")
                        SqlVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        SqlVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        SqlVAA.Parameters("@Dated").Value = sdr("Dated")
                        SqlVAA.Parameters("@Subject").Value = sdr("Subject")
                        SqlVAA.Parameters("@Content").Value = sdr("Content")
                        SqlVAA.Parameters("@Keywords").Value = sdr("Keywords")
                        SqlVAA.Parameters("@Attachments").Value = sdr("Attachments")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            IdentityInsertOff("UserCannedResponses")
            AddImportLog("Imported " & Rows.ToString & " Canned Responses")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserCannedResponses")
            IdentityInsertOff("UserCannedResponses")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills the links between canned responses and sites. Error text from this step
    ''' carries the tag ImportUserCannedResponseSites.
    ''' </summary>
    Private Function ImportUserCannedReponseSites() As Boolean
        Try
            ExecuteSQL("DELETE FROM UserCannedResponseSites")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserCannedResponseSites ORDER BY CannedID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserCannedResponseSites(CannedID,SiteKey) VALUES (@CannedID,@SiteKey)", VAADO)
            SqlVAA.Parameters.Add("@CannedID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@CannedID").Value = sdr("CannedID")
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserCannedResponseSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills UserSkills, keeping SkillID and ParentSkillID.
    ''' </summary>
    Private Function ImportUserSkills() As Boolean
        Try
            Dim Rows As Integer
            ExecuteSQL("DELETE FROM UserSkills")
            IdentityInsertOn("UserSkills")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserSkills ORDER BY SkillID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserSkills(SkillID,ParentSkillID,SkillName,Description,Email,CreatedByUser,Dated,Keywords,PreChatSurveyXML) VALUES (@SkillID,@ParentSkillID,@SkillName,@Description,@Email,@CreatedByUser,@Dated,@Keywords,@PreChatSurveyXML)", VAADO)
            SqlVAA.Parameters.Add("@SkillID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@ParentSkillID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SkillName", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Description", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Email", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@CreatedByUser", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Dated", SqlDbType.DateTime)
            SqlVAA.Parameters.Add("@Keywords", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@PreChatSurveyXML", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        SqlVAA.Parameters("@ParentSkillID").Value = sdr("ParentSkillID")
                        SqlVAA.Parameters("@SkillName").Value = sdr("SkillName")
                        SqlVAA.Parameters("@Description").Value = sdr("Description")
                        SqlVAA.Parameters("@Email").Value = sdr("Email")
                        SqlVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        SqlVAA.Parameters("@Dated").Value = sdr("Dated")
                        SqlVAA.Parameters("@Keywords").Value = sdr("Keywords")
                        SqlVAA.Parameters("@PreChatSurveyXML").Value = sdr("PreChatSurveyXML")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            ' Must run before ImportUserWorkPeriods, which turns IDENTITY_INSERT on for its own
            ' table.
            IdentityInsertOff("USerSkills")
            AddImportLog("Imported " & Rows.ToString & " Skills")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserSkills")
            IdentityInsertOff("UserSkills")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills the SkillID to SiteKey links; no count is logged.
    ''' </summary>
    Private Function ImportUserSkillSites() As Boolean
        Try
            ExecuteSQL("DELETE FROM UserSkillSites")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserSkillSites ORDER BY SkillID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserSkillSites(SkillID,SiteKey) VALUES (@SkillID,@SiteKey)", VAADO)
            SqlVAA.Parameters.Add("@SkillID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@SiteKey", SqlDbType.Int)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@SkillID").Value = sdr("SkillID")
                        SqlVAA.Parameters("@SiteKey").Value = sdr("SiteKey")
                        SqlVAA.ExecuteNonQuery()
                    End While
                End If
                sdr.Close()
            End Using
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserSkillSites")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears and refills UserWorkPeriods, keeping WorkPeriodID, which Users and UserGroups rows
    ''' carry.
    ''' </summary>
    Private Function ImportUserWorkPeriods() As Boolean
        Try
            Dim Rows As Integer
            ExecuteSQL("DELETE FROM UserWorkPeriods")
            IdentityInsertOn("UserWorkPeriods")
            Dim LiteVAA As New SQLiteCommand("SELECT * FROM UserWorkPeriods ORDER BY WorkPeriodID", MetaData)
            Dim SqlVAA As New SqlCommand("INSERT INTO UserWorkPeriods(WorkPeriodID,Name,Description,CreatedByUser,SiteKeys,FirstPeriodStartTime,FirstPeriodEndTime,SecondPeriodStartTime,SecondPeriodEndTime,LunchPeriodStartTime,LunchPeriodEndTime,TimeZoneBias,WorkingDays) VALUES (@WorkPeriodID,@Name,@Description,@CreatedByUser,@SiteKeys,@FirstPeriodStartTime,@FirstPeriodEndTime,@SecondPeriodStartTime,@SecondPeriodEndTime,@LunchPeriodStartTime,@LunchPeriodEndTime,@TimeZoneBias,@WorkingDays)", VAADO)
            SqlVAA.Parameters.Add("@WorkPeriodID", SqlDbType.Int)
            SqlVAA.Parameters.Add("@Name", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@Description", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@CreatedByUser", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SiteKeys", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@FirstPeriodStartTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@FirstPeriodEndTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SecondPeriodStartTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@SecondPeriodEndTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@LunchPeriodStartTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@LunchPeriodEndTime", SqlDbType.VarChar)
            SqlVAA.Parameters.Add("@TimeZoneBias", SqlDbType.Int)
            SqlVAA.Parameters.Add("@WorkingDays", SqlDbType.VarChar)
            Using sdr As SQLiteDataReader = LiteVAA.ExecuteReader
                If sdr.HasRows = True Then
                    While sdr.Read
                        SqlVAA.Parameters("@WorkPeriodID").Value = sdr("WorkPeriodID")
                        SqlVAA.Parameters("@Name").Value = sdr("Name")
                        SqlVAA.Parameters("@Description").Value = sdr("Description")
                        SqlVAA.Parameters("@CreatedByUser").Value = sdr("CreatedByUser")
                        SqlVAA.Parameters("@SiteKeys").Value = sdr("SiteKeys")
                        SqlVAA.Parameters("@FirstPeriodStartTime").Value = sdr("FirstPeriodStartTime")
                        SqlVAA.Parameters("@FirstPeriodEndTime").Value = sdr("FirstPeriodEndTime")
                        SqlVAA.Parameters("@SecondPeriodStartTime").Value = sdr("SecondPeriodStartTime")
                        SqlVAA.Parameters("@SecondPeriodEndTime").Value = sdr("SecondPeriodEndTime")
                        SqlVAA.Parameters("@LunchPeriodStartTime").Value = sdr("LunchPeriodStartTime")
                        SqlVAA.Parameters("@LunchPeriodEndTime").Value = sdr("LunchPeriodEndTime")
                        SqlVAA.Parameters("@TimeZoneBias").Value = sdr("TimeZoneBias")
                        SqlVAA.Parameters("@WorkingDays").Value = sdr("WorkingDays")
                        SqlVAA.ExecuteNonQuery()
                        Rows += 1
                    End While
                End If
                sdr.Close()
            End Using
            IdentityInsertOff("UserWorkPeriods")
            AddImportLog("Imported " & Rows.ToString & " Work Periods")
            Return True
        Catch
            AddImportError(Err.Description & " FROM ImportUserWorkPeriods")
            IdentityInsertOff("UserWorkPeriods")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a column's value as trimmed text. DBNull gives an empty string, and so does any
    ''' exception, such as an unknown column name. For example, a stored value of "  abc " returns
    ''' "abc".
    ''' </summary>
    Private Function ReadString(Row As SqlDataReader, fieldName As String) As String
        Try
            If IsDBNull(Row(fieldName)) = True Then Return ""
            Return Row(fieldName).ToString.Trim()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens VAADO from ConnectionString, or returns True at once if it is already open. Failures
    ''' are recorded in the export errors, whichever run made the call.
    ''' </summary>
    Private Function OpenWhosOnDatabase() As Boolean
        If VAADOOpened = True Then Return True
        Try
            ' A new SqlConnection is created on every real open; the close helper has already
            ' closed the previous one.
            VAADO = New SqlConnection(ConnectionString)
            VAADO.Open()
            ' Set only after Open succeeds, so a failed attempt is retried on the next call.
            VAADOOpened = True
            Return True
        Catch
            AddExportError(Err.Description & " FROM OpenWhosOnDatabase")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes VAADO if it exists and clears VAADOOpened, so the next open builds a new connection.
    ''' </summary>
    Private Sub CloseWhosOnDatabase()
        On Error Resume Next
        If VAADO IsNot Nothing Then VAADO.Close()
        ' Cleared even if Close threw, because On Error Resume Next continues to this line.
        VAADOOpened = False
    End Sub
    ''' <summary>
    ''' Prepares MetaData. With DontCreate True, it opens the existing file for Import. Otherwise it
    ''' deletes the file, loads the CREATE statements and builds a fresh schema for Export. It
    ''' returns False after recording the reason.
    ''' </summary>
    Private Function Open(Optional DontCreate As Boolean = False) As Boolean
        Try
            If DontCreate = True Then
                ' Import never creates a file. With nothing at DDFPath, it stops with an import
                ' error that names the path.
                If My.Computer.FileSystem.FileExists(DDFPath) = False Then
                    AddImportError("No Export Database Exists In " & DDFPath)
                    Return False
                End If
                ' New=True is removed from whichever connection string form the setters produced.
                ' The initial string contains no New=True, so nothing is removed from it.
                MetaData = New SQLiteConnection(ExportConnectionString.Replace("New=True", ""))
                MetaData.Open()
                ' SQLite waits up to 5000 ms for a lock held elsewhere before a command fails as
                ' busy.
                MetaData.BusyTimeout = 5000
                ' The Import path returns here without reading or using CreateStatements.
                Return True
            End If
            ' Any previous export at this path is removed before the new one is built, so a failed
            ' export never leaves the older file in place.
            If My.Computer.FileSystem.FileExists(DDFPath) = True Then My.Computer.FileSystem.DeleteFile(DDFPath)
            ' The embedded script is preferred. The file named by CreateStatementsFile is read
            ' only when the resource reader returns False, which happens when the resource is
            ' empty or reading it throws.
            If ReadSQLLinesFromResource() = False Then
                ' If the fallback file does not exist, no error is added here; the count check
                ' below reports the empty list.
                If My.Computer.FileSystem.FileExists(CreateStatementsFile) = True Then
                    If ReadSQLLines() = False Then
                        AddExportError("Could not read Export Database SQL Create Statements")
                        Return False
                    End If
                End If
            End If
            ' Reached with an empty list when neither source produced a statement, including a
            ' script in which no line ends with a semicolon.
            If CreateStatements.Count = 0 Then
                AddExportError("No Export Database SQL Create Statements")
                Return False
            End If
            ' The old file was deleted above, and SQLite creates a new file when this connection
            ' opens.
            MetaData = New SQLiteConnection(ExportConnectionString)
            MetaData.Open()
            MetaData.BusyTimeout = 5000
            Dim Error_ As Boolean
            ' Statements run in script order, and the loop stops at the first failure, so later
            ' statements are not attempted. ExecuteSQLite has already put the failing statement's
            ' message in ExportErrors.
            For Each Statement As String In CreateStatements
                If ExecuteSQLite(Statement) = False Then
                    Error_ = True
                    Exit For
                End If
            Next
            If Error_ = True Then
                ' The connection is closed, but the partly built file is left at DDFPath.
                MetaData.Close()
                Return False
            End If
            Return True
        Catch
            ' The message goes to both error logs because Open serves both Export and Import.
            Dim ErrDesc As String = Err.Description & " FROM Open"
            AddExportError(ErrDesc)
            AddImportError(ErrDesc)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs one non-query statement on MetaData, which must already be open. It reports failure by
    ''' returning False and writes the message to ExportErrors.
    ''' </summary>
    Public Function ExecuteSQLite(SQL As String) As Boolean
        Try
            Dim SqlVAA As SQLiteCommand = MetaData.CreateCommand
            SqlVAA.CommandText = SQL
            SqlVAA.ExecuteNonQuery()
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExecuteSQLite")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs one non-query statement on VAADO, which must be open. Failures return False and are
    ''' recorded in ExportErrors, even when Import is the caller.
    ''' </summary>
    Public Function ExecuteSQL(SQL As String) As Boolean
        Try
            Dim SqlVAA As SqlCommand = VAADO.CreateCommand
            SqlVAA.CommandText = SQL
            SqlVAA.ExecuteNonQuery()
            Return True
        Catch
            AddExportError(Err.Description & " FROM ExecuteSQL")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses CreateStatementsFile into CreateStatements, joining lines until one ends with a
    ''' semicolon. For example, the lines "CREATE TABLE T (", "A INTEGER" and ");" become one entry
    ''' with CRLF between the parts. Returns False if the file is missing or reading throws.
    ''' </summary>
    Private Function ReadSQLLines() As Boolean
        Try
            Dim InputString As String
            Dim ThisSQL As String = ""
            ' The list is replaced before the file check, so a missing file leaves
            ' CreateStatements empty.
            CreateStatements = New List(Of String)
            If Not My.Computer.FileSystem.FileExists(CreateStatementsFile) Then Return False
            Dim sReader As System.IO.StreamReader
            sReader = My.Computer.FileSystem.OpenTextFileReader(CreateStatementsFile)
            Do While Not sReader.EndOfStream
                InputString = sReader.ReadLine()
                If InputString.Length > 0 Then
                    ' Lines whose first character is a dash, such as -- comments, are skipped
                    ' entirely. Blank lines are skipped by the length check above.
                    If Mid(InputString, 1, 1) <> "-" Then
                        ' The semicolon must be the very last character. A line that ends in a
                        ' semicolon followed by spaces is treated as a continuation line.
                        If Right(InputString, 1) = ";" Then
                            ThisSQL = ThisSQL & InputString
                            CreateStatements.Add(ThisSQL)
                            ThisSQL = ""
                        Else
                            ' Continuation lines keep their line break, so the joined statement
                            ' reads as it does in the script.
                            ThisSQL = ThisSQL & InputString & vbCrLf
                        End If
                    End If
                End If
            Loop
            ' Text after the last semicolon-terminated line is never added, so a final statement
            ' without a semicolon is dropped.
            sReader.Close()
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the embedded EXPORTMETADATA_SQLITE resource with the same rules as ReadSQLLines.
    ''' Returns False for an empty resource or an exception. A non-empty resource returns True even
    ''' if it yields no statements, and then the file fallback is not tried.
    ''' </summary>
    Private Function ReadSQLLinesFromResource() As Boolean
        Try
            Dim AllText As String = My.Resources.EXPORTMETADATA_SQLITE
            ' Returning here, before the list is reset, leaves CreateStatements as it was.
            If AllText.Length = 0 Then Return False
            ' Lines are split on CRLF only, so a resource saved with bare LF line endings is
            ' treated as a single line.
            Dim Lines As List(Of String) = Split(AllText, vbCrLf).ToList
            Dim InputString As String
            Dim ThisSQL As String = ""
            CreateStatements = New List(Of String)
            ' Each line goes through the same blank, dash and semicolon checks as in ReadSQLLines.
            For Each InputString In Lines
                If InputString.Length > 0 Then
                    If Mid(InputString, 1, 1) <> "-" Then
                        If Right(InputString, 1) = ";" Then
                            ThisSQL = ThisSQL & InputString
                            CreateStatements.Add(ThisSQL)
                            ThisSQL = ""
                        Else
                            ThisSQL = ThisSQL & InputString & vbCrLf
                        End If
                    End If
                End If
            Next
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Allows explicit values in the table's identity column for the current session. Callers do
    ''' not check the result, so a failure shows up only in ExportErrors.
    ''' </summary>
    Private Function IdentityInsertOn(Table As String) As Boolean
        ' The table name is wrapped in square brackets; the callers pass fixed table names.
        Return ExecuteSQL("SET IDENTITY_INSERT [" & Table & "] ON")
    End Function
    ''' <summary>
    ''' Restores generated identity values for the table and frees the session's single
    ''' IDENTITY_INSERT slot for the next table.
    ''' </summary>
    Private Function IdentityInsertOff(Table As String) As Boolean
        Return ExecuteSQL("SET IDENTITY_INSERT [" & Table & "] OFF")
    End Function

End Class
