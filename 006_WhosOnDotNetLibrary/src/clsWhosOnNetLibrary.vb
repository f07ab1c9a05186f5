Imports System.Runtime.Caching
Imports System.Collections.Specialized

''' <summary>
''' Exposes the class to COM with fixed class, interface and events GUIDs. The three constants below
''' repeat the same values, so change both places together.
''' </summary>
<ComClass("48F81101-1447-40A3-BD91-03CA82DAC118", "3E7638E3-844A-47F1-801F-9347C3583089", "6DCDF8C4-DE93-4705-8519-D4447C9AF151")>
Public Class clsWhosOnNetLibrary

    Public Const ClassId As String = "48F81101-1447-40A3-BD91-03CA82DAC118"
    Public Const InterfaceId As String = "3E7638E3-844A-47F1-801F-9347C3583089"
    Public Const EventsId As String = "6DCDF8C4-DE93-4705-8519-D4447C9AF151"

    ''' <summary>
    ''' Pending reverse-DNS requests. Reset replaces this collection with a new one, so a caller
    ''' that kept the old reference will not see requests added afterwards.
    ''' </summary>
    Public Requests As New colRequests

    ''' <summary>
    ''' Raised through the captured SynchronizationContext by PostRequestComplete, not on the thread
    ''' that resolved the name.
    ''' </summary>
    Public Event RequestComplete(ID As Integer, IP As String, DNSName As String)

    Public WhosOnLocalSettings As New clsWhosOnLocalSettings

    ''' <summary>
    ''' Captured once in New. Completion events are posted to the creator's context, for example a
    ''' UI thread. With no such context, the default context posts them to the thread pool.
    ''' </summary>
    Private SyncContext As System.Threading.SynchronizationContext
    Private strSystemErrorLast As String = ""
    Private GeoIP As clsWhosOnGeoIP
    Private BrowserCaps As clsBrowserCaps
    ''' <summary>
    ''' Holds the result of the last BrowserCapsSelect. Every BrowserCapsLastResult property reads
    ''' from here. A select that returns Nothing clears it, but a select that throws leaves the
    ''' previous result in place.
    ''' </summary>
    Private BrowserCapsResult As clsBrowserCapsResult
    'DNS
    Private DNSCache As MemoryCache
    ''' <summary>
    ''' A single policy object is shared by every cache entry. Its sliding expiration is set from
    ''' intDNSCacheExpirationHours and is updated by the DNSCacheExpirationHours setter.
    ''' </summary>
    Private DNSCacheItemPolicy As CacheItemPolicy
    Private intDNSCacheExpirationHours As Integer = 48
    ''' <summary>
    ''' Only controls whether Resolved stores new results. DNSCheckCache reads the cache whatever
    ''' this value is.
    ''' </summary>
    Private blnDNSUseCache As Boolean = True
    'Chilkat 
    Private Const ChilkatLic As String = "YOUR_CHILKAT_UNLOCK_CODE"
    ''' <summary>
    ''' AES instance used by EncryptString and DecryptString. Both ends of an exchange must
    ''' configure it with the same key, IV, mode and encoding.
    ''' </summary>
    Private CKEnc As Chilkat.Crypt2
    ''' <summary>
    ''' Separate instance used only by UserAgentHash, so its charset and encoding settings do not
    ''' disturb the encryption instance.
    ''' </summary>
    Private CKHash As Chilkat.Crypt2
    'Logging
    Private DDFPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Seldelio Software"
    Private LOGFileName As String = "QUAROVIO.LOG"
    Private DBGLogFileName As String = "DEBUG.LOG"
    ''' <summary>
    ''' Full path of the buffered log file, set in New as the data path followed directly by the
    ''' file name.
    ''' </summary>
    Private QUAROVIOLog As String
    ''' <summary>
    ''' Open writer for the debug log. It is opened on the first debug line and closed again by
    ''' OnDbgFlush after a quiet spell.
    ''' </summary>
    Private srDBG As IO.TextWriter
    ''' <summary>
    ''' Time of the last debug line. OnDbgFlush compares against it to decide when to close the
    ''' debug file.
    ''' </summary>
    Private LastDbg As Date = Now
    Private LogFlushTimer As System.Timers.Timer
    Private DbgFlushTimer As System.Timers.Timer
    ''' <summary>
    ''' Number of lines buffered since the last save. AddToLog forces a save when it passes 1000.
    ''' </summary>
    Private intLogPending As Integer
    Private blnLogInited As Boolean
    ''' <summary>
    ''' Set while AddToLog is running. OnLogFlush skips its save during that time and leaves the
    ''' timer running so the next tick tries again.
    ''' </summary>
    Private blnLogAdding As Boolean
    Private blnDbgAdding As Boolean
    ''' <summary>
    ''' Buffer of timestamped log lines waiting to be appended to QUAROVIOLog. It is only touched
    ''' under LogLock because timer callbacks run on pool threads.
    ''' </summary>
    Private strLogPending As System.Text.StringBuilder
    ''' <summary>
    ''' Guards strLogPending and intLogPending between callers and the flush timer. AddToLog calls
    ''' SavePendingLog while holding it, which works because SyncLock is re-entrant on the same
    ''' thread.
    ''' </summary>
    Private LogLock As New Object
    ''' <summary>
    ''' Created lazily by AddVisitToUpdate. There is one per instance of this class, and it is
    ''' reused after CloseVisitUpdateConnection.
    ''' </summary>
    Private UpdateVisit As clsUpdateVisit

    Public Sub New()
        ' Each setup step below is attempted even if an earlier one fails. A failed unlock or key
        ' step therefore leaves the crypto objects partly configured instead of stopping
        ' construction.
        On Error Resume Next
        SyncContext = System.ComponentModel.AsyncOperationManager.SynchronizationContext
        GeoIP = New clsWhosOnGeoIP

        DNSCreateCache()
        ' Replaces the default log folder with the configured data path. QUAROVIOLog concatenates
        ' the file name straight onto it, so the path must already end with a separator.
        DDFPath = WhosOnLocalSettings.DataPath
        QUAROVIOLog = DDFPath & LOGFileName


        'Crypto 
        CKEnc = New Chilkat.Crypt2()
        CKEnc.UnlockComponent(ChilkatLic)
        CKHash = New Chilkat.Crypt2()
        CKHash.UnlockComponent(ChilkatLic)
        ' Converts the key text to hex using its ANSI bytes, for SetEncodedKey below. A 256-bit
        ' key needs 32 single-byte characters here.
        Dim enc As String = CKEnc.EncodeString("YOUR_32_CHAR_ENCRYPTION_KEY_HERE", "ansi", "hex")
        'Crypto 
        CKEnc.CryptAlgorithm = "aes"
        CKEnc.CipherMode = "cbc"
        CKEnc.KeyLength = 256
        CKEnc.Charset = "utf-8"
        ' Zero selects the library's default final-block padding, which the comment below records
        ' as PKCS#7.
        CKEnc.PaddingScheme = 0
        ' Final PKCS#7 padding is used 0 by default
        CKEnc.EncodingMode = "hex" ' Return encrypted output as hex ( 0 by default )
        ' Secret key Is 32 randomly chosen bytes, expressed As a hex encoded string.
        CKEnc.SetEncodedIV("000102030405060708090A0B0C0D0E0F", "hex")
        ' Key and IV are fixed at construction. Text encrypted here can only be decrypted by code
        ' using the same key text and IV.
        CKEnc.SetEncodedKey(enc, "hex")
        CKHash.EncodingMode = "base64" ' Note: Sometimes we must represent our string result in a way that can be used in applications that do not accept
        ' Charset controls how user-agent text is turned into bytes before hashing, so changing it
        ' would change every hash produced.
        CKHash.Charset = "us-ascii"


    End Sub

    ''' <summary>
    ''' Text of the most recent failure recorded by SystemError, GeoIPInit or GeoIPLookup. It is
    ''' never cleared on success, so it may describe an older call.
    ''' </summary>
    Public ReadOnly Property SystemErrorLast As String
        Get
            Return strSystemErrorLast
        End Get
    End Property


    '****************************************************************
    '* BrowserCaps
    '****************************************************************
    Public Function BrowserCapsSelect(UserAgent As String) As Boolean
        ' Creates the browser-capabilities engine on first use and stores the match in
        ' BrowserCapsResult for the BrowserCapsLastResult properties. Returns False when there is
        ' no match or on error, with errors recorded through SystemError.
        Try
            If BrowserCaps Is Nothing Then BrowserCaps = New clsBrowserCaps
            BrowserCapsResult = BrowserCaps.SelectBrowser(UserAgent)
            If BrowserCapsResult IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch
            SystemError("SelectBrowser")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads extra user-agent definitions into the same lazily created engine that
    ''' BrowserCapsSelect uses. A failure returns False without recording an error.
    ''' </summary>
    Public Function BrowserCapsLoadUserDefined(Data As String) As Boolean
        Try
            If BrowserCaps Is Nothing Then BrowserCaps = New clsBrowserCaps
            BrowserCaps.AddUserDefinedUserAgents(Data)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' This property and the four after it read the last selection. With no result they return an
    ''' empty string or False.
    ''' </summary>
    Public ReadOnly Property BrowserCapsLastResultBrowser() As String
        Get
            If BrowserCapsResult IsNot Nothing Then
                Return BrowserCapsResult.Browser
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property BrowserCapsLastResultOS() As String
        Get
            If BrowserCapsResult IsNot Nothing Then
                Return BrowserCapsResult.OperatingSystem
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property BrowserCapsLastResultVersion() As String
        Get
            If BrowserCapsResult IsNot Nothing Then
                Return BrowserCapsResult.Version
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property BrowserCapsLastResultSpider() As Boolean
        Get
            If BrowserCapsResult IsNot Nothing Then
                Return BrowserCapsResult.Spider
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property BrowserCapsLastResultMobile() As Boolean
        Get
            If BrowserCapsResult IsNot Nothing Then
                Return BrowserCapsResult.Mobile
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Calculates a Has for the provided UserAgent
    ''' </summary>
    ''' <param name="UserAgent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserAgentHash(UserAgent As String) As String
        Get
            ' Builds an identifier of at most 15 characters from the hash bytes. Each byte goes
            ' through TransposeAscii and becomes one digit or letter. When there are more than 15
            ' bytes, the first 14 characters are kept and a 15th is added that is derived from the
            ' user-agent length. Empty input returns an empty string, and any exception, including
            ' a null input, also returns an empty string.
            Try
                Dim ByteRes() As Byte, lngAsc As Integer
                Dim b As Integer, t As Integer, sbHash As New System.Text.StringBuilder

                'Return unique 15 char maximum hash of UserAgent or unique for first 15 chars
                If UserAgent.Length = 0 Then Return ""

                'To Avoid Failure in hash algorithm
                ByteRes = CKHash.HashString(UserAgent)
                For b = 0 To UBound(ByteRes)
                    lngAsc = ByteRes(b)

                    ' Every byte value maps to 0–9, which is appended as a digit, or to a letter
                    ' code. For example, byte 60 becomes 67, giving "C", and byte 5 is appended as
                    ' "5".
                    lngAsc = TransposeAscii(lngAsc)
                    If lngAsc < 10 Then
                        sbHash.Append(lngAsc.ToString())
                    Else
                        sbHash.Append(Chr(lngAsc))
                    End If
                Next b

                Dim strRes As String = sbHash.ToString
                If strRes.Length > 15 Then
                    ' Mid is 1-based, so this keeps characters 1 to 14 and leaves room for the
                    ' length character.
                    strRes = Mid(strRes, 1, 14)
                    ' Adds a character that depends on the input length, so long agents that share
                    ' a hash prefix still differ by length. For a 100-character agent, 149 becomes
                    ' 22 after subtracting 127, then 77, giving "M".
                    lngAsc = TransposeAscii(49 + UserAgent.Length)
                    If lngAsc < 10 Then
                        strRes = strRes & lngAsc.ToString
                    Else
                        strRes = strRes & Chr(lngAsc)
                    End If
                End If
                Return strRes
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Changes Ascii char code to handle potential bad hash handling
    ''' </summary>
    ''' <param name="B"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TransposeAscii(ByVal B As Integer) As Integer
        ' Folds any byte value into the codes for digits and letters. Values above 127 first drop
        ' by 127. The same range shifts run twice because the first shift can land in another
        ' punctuation range. For example, 40 becomes 95 and then 101 ("e"), and 255 becomes 128,
        ' then 124, then 120 ("x").
        Try
            If B > 127 Then B = B - 127
            Select Case B
                ' Because 10 To 47 is tested first, values from 32 to 47 are always taken by this
                ' case and not by the next one.
                Case 10 To 47 : B = B + 55
                Case 32 To 47 : B = B + 65
                Case 58 To 64 : B = B + 7
                Case 91 To 96 : B = B + 6
                ' Handles values 123 to 128, which includes 128, the highest value left after
                ' subtracting 127 from a byte.
                Case 123 To 128 : B = B - 4
            End Select
            Select Case B
                Case 10 To 47 : B = B + 55
                Case 32 To 47 : B = B + 65
                Case 58 To 64 : B = B + 7
                Case 91 To 96 : B = B + 6
                Case 123 To 128 : B = B - 4
            End Select
            Return B
        Catch
            Return B
        End Try
    End Function


    '****************************************************************
    '* Visit update background thread (one per system running this library)
    '****************************************************************
    Public Function AddVisitToUpdate(Data As String) As Integer
        ' Starts the background visit updater on first call, using the connection string and data
        ' path as they are at that moment; later changes to settings are not passed on. Returns
        ' whatever AddPending returns, or -2 on error.
        Try
            If UpdateVisit Is Nothing Then
                UpdateVisit = New clsUpdateVisit
                UpdateVisit.ConnectionString = WhosOnLocalSettings.ConnectionString
                UpdateVisit.DDFPath = WhosOnLocalSettings.DataPath
                UpdateVisit.StartTask()
            End If
            Return UpdateVisit.AddPending(Data)
        Catch
            SystemError("AddVisitToUpdate")
            Return -2
        End Try
    End Function

    Public Function CloseVisitUpdateConnection() As Boolean
        ' Closes the updater's database but keeps the object. The next AddVisitToUpdate reuses it
        ' without calling StartTask again.
        Try
            If UpdateVisit IsNot Nothing Then
                UpdateVisit.CloseDatabase()
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    '****************************************************************
    '* Log
    '****************************************************************
    Private Sub InitLogging()
        ' Runs once, on the first AddToLog or AddToDebugLog. The timers are created stopped and
        ' are started only when there is something to flush.
        On Error Resume Next
        blnLogInited = True

        strLogPending = New System.Text.StringBuilder
        ' Ticks every 100 ms, so buffered log lines are written to disk in batches shortly after
        ' they are added.
        LogFlushTimer = New System.Timers.Timer(100)
        LogFlushTimer.Stop()
        ' Ticks every second to check whether the debug file has gone idle long enough to close.
        DbgFlushTimer = New System.Timers.Timer(1000)
        DbgFlushTimer.Stop()
        AddHandler LogFlushTimer.Elapsed, AddressOf OnLogFlush
        AddHandler DbgFlushTimer.Elapsed, AddressOf OnDbgFlush

        'Check permissions get to DDF path (generally install and run under administrator until permissions set)
        RequestPermission()
    End Sub

    Private Sub RequestPermission()
        Try
            ' Demands full access to the data folder and write access to the log file. Any failure
            ' is swallowed, so logging continues either way.
            Dim m_FileIOPermission As System.Security.Permissions.FileIOPermission = New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.AllAccess, DDFPath) 'DDF Path
            m_FileIOPermission.AddPathList(System.Security.Permissions.FileIOPermissionAccess.Write, QUAROVIOLog)       'Request Write access for upd check log
            m_FileIOPermission.Demand()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Buffers a single-line, timestamped entry and arms the 100 ms flush timer. Line breaks are
    ''' replaced with spaces so each call produces exactly one log line. Returns False only if an
    ''' exception occurs before or during buffering.
    ''' </summary>
    Public Function AddToLog(Message As String) As Boolean
        Try
            If blnLogInited = False Then Call InitLogging()
            blnLogAdding = True
            Message = Message.Replace(vbLf, " ")
            Message = Message.Replace(vbCr, " ")
            SyncLock LogLock
                intLogPending = intLogPending + 1
                'If the number pending is larger than 1000 write the messages to the stream regardless of the thread
                If intLogPending > 1000 Then Call SavePendingLog()
                'Add to message (later when timer ends will be written to the stream
                strLogPending.AppendLine(NowString() & " " & Message)
            End SyncLock
            If LogFlushTimer.Enabled = False Then LogFlushTimer.Start()
            blnLogAdding = False
            Return True
        Catch
            blnLogAdding = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes straight to the debug file and flushes on every call, with no buffering. The file is
    ''' opened in append mode on demand, and the timer closes it after about two idle seconds.
    ''' </summary>
    Public Function AddToDebugLog(Message As String) As Boolean
        Try
            If blnLogInited = False Then Call InitLogging()
            blnDbgAdding = True
            If srDBG Is Nothing Then
                srDBG = IO.File.AppendText(DDFPath & DBGLogFileName)
            End If
            srDBG.WriteLine(NowString() & " " & Message)
            srDBG.Flush()
            If DbgFlushTimer.Enabled = False Then DbgFlushTimer.Start()
            LastDbg = Now()
            blnDbgAdding = False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases the debug file handle. The next AddToDebugLog reopens it in append mode.
    ''' </summary>
    Private Sub CloseDebugLog()
        Try
            If srDBG IsNot Nothing Then
                srDBG.Close()
                srDBG = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a pool thread. The timer is stopped first and restarted only when the save fails, so
    ''' an unwritable log file is retried every 100 ms while the buffer is kept.
    ''' </summary>
    Private Sub OnLogFlush(source As Object, e As System.Timers.ElapsedEventArgs)
        On Error Resume Next
        If blnLogAdding = False Then
            LogFlushTimer.Stop()
            If SavePendingLog() = False Then LogFlushTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Writes any buffered lines immediately and stops the timer. A failed write leaves the lines
    ''' buffered for the next AddToLog.
    ''' </summary>
    Public Sub FlushLog()
        On Error Resume Next
        SavePendingLog()
        LogFlushTimer.Stop()
    End Sub

    ''' <summary>
    ''' Appends the whole buffer to the log file under LogLock. An IOException, such as a locked
    ''' file, keeps the buffer and returns False so the caller retries. Any other exception discards
    ''' the buffered lines and reports success so the timer stops.
    ''' </summary>
    Private Function SavePendingLog() As Boolean
        SyncLock LogLock
            Try
                If strLogPending.Length > 0 Then My.Computer.FileSystem.WriteAllText(QUAROVIOLog, strLogPending.ToString, True)
                strLogPending.Clear()
                intLogPending = 0
                Return True
            Catch ex As System.IO.IOException
                'Cannot write to log file
                Return False
            Catch
                strLogPending.Clear()
                intLogPending = 0
                Return True
            End Try
        End SyncLock
    End Function


    ''' <summary>
    ''' Closes the debug file once more than two seconds have passed since the last debug line, and
    ''' never while a line is being written. The timer keeps ticking until that happens.
    ''' </summary>
    Private Sub OnDbgFlush(source As Object, e As System.Timers.ElapsedEventArgs)
        On Error Resume Next
        If blnDbgAdding = False Then
            If DateDiff(DateInterval.Second, LastDbg, Now) > 2 Then
                DbgFlushTimer.Stop()
                Call CloseDebugLog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Produces timestamps in the form yyyy-MM-dd:HH:mm:ss in local time.
    ''' </summary>
    Private Function NowString() As String
        Dim dtNow As DateTime = Now
        Return dtNow.ToString("yyyy-MM-dd") & ":" & dtNow.ToString("HH:mm:ss")
    End Function


    '****************************************************************
    '* GeoIP
    '****************************************************************
    Public Function GeoIPInit(Licence As String, Optional UseCache As Boolean = True, Optional DatabasePath As String = "") As Boolean
        ' The steps run in order: choose the database path (an explicit argument wins over the
        ' configured path), validate the licence, open the file, then check that it holds data
        ' blocks. Each failing stage sets its own message in strSystemErrorLast. An exception
        ' returns False without setting a message.
        Try
            If DatabasePath.Length > 0 Then
                GeoIP.DatabasePath = DatabasePath
            Else
                GeoIP.DatabasePath = WhosOnLocalSettings.GeoIPPath
            End If
            GeoIP.UseCache = UseCache
            If GeoIP.Init(Licence) Then
                If GeoIP.OpenDatabase() Then
                    If GeoIP.DatabaseBlocksCount = 0 Then
                        strSystemErrorLast = "GeoIP Database Contains No Data"
                    Else
                        Return True
                    End If
                Else
                    strSystemErrorLast = "GeoIP Database At " & GeoIP.DatabasePath & " Could Not Be Opened " & GeoIP.LastError
                End If
            Else
                strSystemErrorLast = "GeoIP Database Invalid Authentication"
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Public Sub GeoIPClose()
        On Error Resume Next
        GeoIP.CloseDatabase()
    End Sub

    Public ReadOnly Property GeoIPDatabaseDate As String
        Get
            Return GeoIP.DatabaseCreatedDate
        End Get
    End Property

    Public ReadOnly Property GeoIPDatabaseType As String
        Get
            Return GeoIP.DatabaseEdition
        End Get
    End Property

    Public ReadOnly Property GeoIPDatabaseRegisteredName As String
        Get
            Return GeoIP.DatabaseRegisteredTo
        End Get
    End Property

    ''' <summary>
    ''' On failure, copies the GeoIP component's own error into strSystemErrorLast. On success, the
    ''' GeoIPLastResult properties then describe this address.
    ''' </summary>
    Public Function GeoIPLookup(IPAddress As String) As Boolean
        Try
            If GeoIP.LookupIP(IPAddress) Then
                Return True
            Else
                strSystemErrorLast = GeoIP.LastError
                Return False
            End If
        Catch
            strSystemErrorLast = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the candidate file to the GeoIP component, which decides whether to use it.
    ''' </summary>
    Public Function GeoIPCheckForUpdatedGeoIP(ByVal UpdatedFilePath As String) As Boolean
        Try
            Return GeoIP.DatabaseCheckForUpdatedFile(UpdatedFilePath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Also replaces the last result, so the GeoIPLastResult properties afterwards describe this
    ''' address.
    ''' </summary>
    Public Function GeoIPLookupCountryName(IPAddress As String) As String
        Try
            If GeoIP.LookupIP(IPAddress) Then
                Return GeoIP.LastResult.CountryName
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' The GeoIPLastResult properties below each return a neutral default when no lookup has
    ''' produced a result.
    ''' </summary>
    Public ReadOnly Property GeoIPLastResult() As clsLookupResult
        Get
            Try
                Return GeoIP.LastResult
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultGeoNameID() As Integer
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.GeoNameID
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultLocationDetail() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.LocationDetail
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultLocationDetailIncCoords() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.LocationDetailWithCoords
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultCountryName() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.CountryName
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultCountryISO() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.CountryISO
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultCity() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.City
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultRegionName() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.RegionName
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultRegionISO() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                ' Reads the region code from the component's own property, not from the LastResult
                ' object used by the other properties.
                Return GeoIP.LastResultRegionISO
            Else
                Return ""
            End If
        End Get
    End Property


    Public ReadOnly Property GeoIPLastResultOrganization() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.OrganizationOrISP
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultIsISP() As Boolean
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.IsISP
            Else
                ' With no result, the address is reported as an ISP rather than as an
                ' organisation.
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultLattitude() As Single
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.Lattitude
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultLongitude() As Single
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.Longitude
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultRadius() As Integer
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.Radius
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property GeoIPLastResultPostCode() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.PostCode
            Else
                Return ""
            End If
        End Get
    End Property


    Public ReadOnly Property GeoIPLastResultMetro() As String
        Get
            If GeoIP.LastResult IsNot Nothing Then
                Return GeoIP.LastResult.MetroCode
            Else
                Return ""
            End If
        End Get
    End Property


    '****************************************************************
    '* Requests
    '*
    '* Previously this process used Dns.BeginGetHostEntry, which uses two threads when the original resolver fails to resolve.  One is used for primary resolver and the other to detect time out on the secondary. 
    '* This new process uses a single thread to re-queue the requests with timeout of 2 seconds to primary, secondary retry is disabled for performance reasons. 
    '* Tests show this completes to 99.6% resolved when diagnostic of the DNS Client analytic log indicate the missing messages are due to DNS not being available to  
    '* resolve those names that do not resolve and this missing percentage rate is similar to that with the original Dns.BeginGetHostEntry based method 
    '****************************************************************
    ''' <summary>
    ''' Enable or Disable Caching of results (Does not control whether previously cached records are used)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DNSLookupsUseCache() As Boolean
        Get
            ' Turning this off stops new results from being stored, but DNSCheckCache still
            ' returns entries that were already cached.
            Return blnDNSUseCache
        End Get
        Set(ByVal value As Boolean)
            blnDNSUseCache = value
        End Set
    End Property
    Public Property DNSCacheExpirationHours() As Integer
        Get
            Return intDNSCacheExpirationHours
        End Get
        Set(ByVal value As Integer)
            ' Updates the shared policy, so entries stored from now on use the new sliding
            ' expiration. A value equal to the current one does nothing.
            If value <> intDNSCacheExpirationHours Then
                intDNSCacheExpirationHours = value
                If DNSCacheItemPolicy IsNot Nothing Then DNSCacheItemPolicy.SlidingExpiration = New TimeSpan(value, 0, 0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns Cached result for IP or Empty string if nothing cached
    ''' </summary>
    ''' <param name="IP"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DNSCheckCache(IP As String) As String
        ' A miss returns an empty string. A cached failed lookup returns "[notfound]", so callers
        ' must treat that value separately from a real name.
        Dim strRes As String
        Try
            strRes = DNSCache.Get(IP, Nothing)
            If strRes Is Nothing Then Return ""
            Return strRes
        Catch
            Return ""
        End Try
    End Function
    Private Function DNSCreateCache() As Boolean
        ' Creates a named MemoryCache capped at 20 MB with a sliding expiration of
        ' intDNSCacheExpirationHours (48 by default). If creation fails, storing results is turned
        ' off; DNSCheckCache then returns an empty string because its call throws.
        Try
            Dim cacheSettings As NameValueCollection
            cacheSettings = New NameValueCollection
            cacheSettings.Add("CacheMemoryLimitMegabytes", "20")
            DNSCache = New MemoryCache("QUAROVIO_DNS", cacheSettings)
            DNSCacheItemPolicy = New CacheItemPolicy()
            DNSCacheItemPolicy.SlidingExpiration = New TimeSpan(intDNSCacheExpirationHours, 0, 0)
            Return True
        Catch
            blnDNSUseCache = False
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Queues a reverse lookup. The return codes are: a positive request ID, 0 when Add returns
    ''' nothing, -1 on exception, -2 when the queue was reset, -3 for an empty IP, -4 for
    ''' unparseable text, and -5 when the same IP is already pending. The capacity checks run before
    ''' validation, so even a bad IP can trigger the cleanup or the reset.
    ''' </summary>
    Public Function AddRequest(IP As String) As Integer
        Try
            Dim ThisIP As System.Net.IPAddress = Nothing

            'If over maximum, remove those complete or timed out (this also activates timeout detection and resolves from cache for those not timed out or complete)
            If Requests.Count > 150 Then RemoveOld()
            'If still over maximum, something must of gone wrong so reset
            If Requests.Count > 250 Then
                ' Still more than 250 after removing old requests: the entire queue is discarded
                ' and the caller gets -2.
                Call Reset()
                Return -2
            End If
            'If no IP provided exit
            If IP.Length = 0 Then Return -3
            'If invalid IP exit
            If System.Net.IPAddress.TryParse(IP, ThisIP) = False Then Return -4
            'If already being resolved
            Dim thisRequest As New clsRequest
            thisRequest.IP = IP
            ' Gives the request a back-reference so it can call Resolved on this instance when it
            ' finishes.
            thisRequest.MyParent = Me
            If Requests.RequestForIP(IP) Is Nothing Then
                'Test for cache on start to prevent possibility of requests not progressing due to failures on previous
                If Requests.Add(thisRequest) IsNot Nothing Then
                    Return thisRequest.ID
                Else
                    'Likely in cache
                    Return 0
                End If
            Else
                Return -5
            End If
        Catch
            SystemError("AddRequest")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Called by a finished request. Posts the completion event, removes the request from the
    ''' queue, then caches the name, or "[notfound]" when the name is empty, so repeated lookups of
    ''' a failing IP are avoided. Any exception records the error and resets the whole queue.
    ''' </summary>
    Public Sub Resolved(ThisRequest As clsRequest)
        Try
            Dim Result As New clsCompleted
            Result.ID = ThisRequest.ID
            Result.IP = ThisRequest.IP
            Result.DNSName = ThisRequest.DNSName

            ' Posted rather than raised directly. The handler runs later on the captured context,
            ' so removing the request next does not wait for the handler.
            Call PostRequestComplete(Result)
            Requests.Remove(ThisRequest.key)
            If blnDNSUseCache = True Then
                If ThisRequest.DNSName.Length = 0 Then
                    DNSCache.Set(ThisRequest.IP, "[notfound]", DNSCacheItemPolicy)
                Else
                    DNSCache.Set(ThisRequest.IP, ThisRequest.DNSName, DNSCacheItemPolicy)
                End If
            End If
            Exit Sub
        Catch
            SystemError("Resolved")
        End Try
        Reset()
    End Sub

    Private Sub PostRequestComplete(ThisRequest As clsCompleted)
        ' Wraps the completed data for SynchronizationContext.Post. FireRequestComplete receives
        ' it as the callback state.
        SyncContext.Post(New System.Threading.SendOrPostCallback(AddressOf FireRequestComplete), ThisRequest)
    End Sub
    Private Sub FireRequestComplete(ThisRequest As clsCompleted)
        RaiseEvent RequestComplete(ThisRequest.ID, ThisRequest.IP, ThisRequest.DNSName)
    End Sub


    Public ReadOnly Property PendingRequests() As Integer
        Get
            Return Requests.Count
        End Get
    End Property

    ''' <summary>
    ''' Replaces the queue with an empty collection. Requests already running still refer to this
    ''' instance and may later call Resolved.
    ''' </summary>
    Public Function Reset() As Boolean
        Try
            Requests = New colRequests
            Return True
        Catch
        End Try
        Return False
    End Function

    Public Sub RemoveOld()
        Try
            ' Delegates cleanup to the collection. AddRequest relies on this step to time out and
            ' clear entries; any error is ignored.
            Requests.RemoveOld()
        Catch
        End Try
    End Sub


    '****************************************************************
    '* Time Zones
    '****************************************************************
    Public Function GetTimeZoneList() As String
        ' Returns all system time zone IDs, with duplicates removed, sorted, and each followed by
        ' a tab, so the string ends with a tab.
        Try
            Dim tzCol As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
            Dim tz As TimeZoneInfo
            Dim lzIDList As List(Of String)
            Dim strRes As String
            tzCol = TimeZoneInfo.GetSystemTimeZones()

            lzIDList = New List(Of String)
            Dim sbRes As New System.Text.StringBuilder
            For Each tz In tzCol
                If lzIDList.Contains(tz.Id) = False Then
                    lzIDList.Add(tz.Id)
                End If
            Next
            lzIDList.Sort()
            For Each strRes In lzIDList
                sbRes.Append(strRes & vbTab)
            Next
            Return sbRes.ToString()

        Catch
            SystemError("GetTimeZoneList")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Base UTC Offset Time Without Day light Saving 
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTimeZoneBaseUtcOffsetMins(Name As String) As Integer
        ' Resolves a name in three passes. First, an exact match after RemoveTZBrackets against
        ' the standard name, display name or ID. Second, the first zone whose names contain the
        ' text, ignoring case. Third, the bundled TimeZones resource. The result is the base
        ' offset without daylight saving. For example, "(UTC-05:00) Eastern Time" is normalised to
        ' "eastern time" before matching.
        Dim tzCol As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
        Dim tz As TimeZoneInfo
        Try
            Name = RemoveTZBrackets(Name)
            If Name.Length = 0 Then Return 0
            tzCol = TimeZoneInfo.GetSystemTimeZones()
            'First try Accurate full name
            For Each tz In tzCol
                If RemoveTZBrackets(tz.StandardName) = Name Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                ElseIf RemoveTZBrackets(tz.DisplayName) = Name Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                ElseIf RemoveTZBrackets(tz.Id) = Name Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                End If
            Next
            'Try wildcard
            For Each tz In tzCol
                ' The wildcard pass returns the first zone in system order that contains the text,
                ' so a short name can match an unintended zone.
                If tz.StandardName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                ElseIf tz.DisplayName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                ElseIf tz.Id.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return CInt(tz.BaseUtcOffset.TotalMinutes)
                End If
            Next
            'No timezone exists with ID, test for it in our list of ID
            Return GetTimeZoneOffsetFromFile(Name)
        Catch
            SystemError("GetTimeZoneBaseUtcOffsetMins")
            ' Even after an exception, the bundled list is still tried, which returns 0 when the
            ' name is not found there.
            Return GetTimeZoneOffsetFromFile(Name)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same exact-then-wildcard search as GetTimeZoneBaseUtcOffsetMins, but reports
    ''' whether the matched zone is in daylight saving time now. There is no resource fallback, so
    ''' an unknown name returns False.
    ''' </summary>
    Public Function GetTimeZoneDaylightSavingActive(Name As String) As Boolean
        Try
            Dim tzCol As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
            Dim tz As TimeZoneInfo
            Name = RemoveTZBrackets(Name)
            If Name.Length = 0 Then Return False
            tzCol = TimeZoneInfo.GetSystemTimeZones()
            'First try Accurate full name
            For Each tz In tzCol
                If RemoveTZBrackets(tz.StandardName) = Name Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                ElseIf RemoveTZBrackets(tz.DisplayName) = Name Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                ElseIf RemoveTZBrackets(tz.Id) = Name Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                End If
            Next
            'Try wildcard
            For Each tz In tzCol
                If tz.StandardName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                ElseIf tz.DisplayName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                ElseIf tz.Id.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return tz.IsDaylightSavingTime(DateTime.UtcNow)
                End If
            Next
            Return False
        Catch
            SystemError("GetTimeZoneDaylightSavingActive")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Based on ISO Order of Countries
    ''' </summary>
    ''' <param name="Mins"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTimeZoneFromUtcOffsetMins(Mins As Integer) As String
        ' Fixed answers cover the four common North American offsets. An offset of 0 returns the
        ' machine's own zone ID whatever its actual offset. Otherwise the first system zone whose
        ' current offset, including daylight saving, equals Mins is returned; for example, 60 can
        ' match a base-0 zone during its summer. The bundled list is the last resort.
        Try
            'Guess some common choices
            Select Case Mins
                Case -480 : Return "Pacific Standard Time"
                Case -420 : Return "Mountain Standard Time"
                Case -360 : Return "Central Standard Time"
                Case -300 : Return "Eastern Standard Time"
                Case 0
                    Dim strLocal As String = GetTimeZoneLocal()
                    If strLocal.Length > 0 Then Return strLocal
            End Select
            Dim tzCol As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
            Dim tz As TimeZoneInfo
            tzCol = TimeZoneInfo.GetSystemTimeZones()
            'First just for ID (as when hosting on some windows servers Outlook Zones not localised, have tradition Aliases
            For Each tz In tzCol
                Try
                    If CInt(tz.GetUtcOffset(DateTime.UtcNow).TotalMinutes) = Mins Then
                        Return tz.Id
                    End If
                Catch
                End Try
            Next
            'Try for outlook id 
            Return GetTimeZoneIDFromFile(Mins)
        Catch
            SystemError("GetTimeZoneFromUtcOffsetMins")
            Return GetTimeZoneIDFromFile(Mins)
        End Try
    End Function

    ''' <summary>
    ''' Scans the TimeZones resource, split on carriage returns, for lines in the form
    ''' "name,minutes". A line such as "Zone A,-300" gives "Zone A" for -300. Mid is 1-based, so
    ''' intI+2 starts just after the comma. A line whose text after the comma is not numeric ends
    ''' the whole search with an empty string.
    ''' </summary>
    Private Function GetTimeZoneIDFromFile(Mins As Integer) As String
        Try
            Dim lzList As New List(Of String)
            lzList = My.Resources.TimeZones.Split(vbCr).ToList()
            For Each strLine As String In lzList
                If strLine.Length > 0 Then
                    Dim intI As Integer = strLine.IndexOf(",")
                    If intI > 0 Then
                        Dim strItem As String = Mid(strLine, 1, intI)
                        If CInt(Mid(strLine, intI + 2)) = Mins Then Return strItem
                    End If
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reverse of GetTimeZoneIDFromFile: finds the minutes for a name, comparing trimmed and
    ''' lower-cased text. An unknown name, or a non-numeric offset on any line reached before the
    ''' match, returns 0.
    ''' </summary>
    Private Function GetTimeZoneOffsetFromFile(ForID As String) As Integer
        Try
            Dim lzList As New List(Of String)
            ForID = ForID.ToLower.Trim
            lzList = My.Resources.TimeZones.Split(vbCr).ToList()
            For Each strLine As String In lzList
                If strLine.Length > 0 Then
                    Dim intI As Integer = strLine.IndexOf(",")
                    If intI > 0 Then
                        Dim strItem As String = Mid(strLine, 1, intI)
                        Dim intRes As Integer = CInt(Mid(strLine, intI + 2))
                        If strItem.ToLower.Trim = ForID Then Return intRes
                    End If
                End If
            Next
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTimeZoneLocal() As String
        Try
            Return TimeZoneInfo.Local.Id
        Catch
            Return ""
        End Try
    End Function

    Public Function GetLanguageCodeLocal() As String
        Try
            Return System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Strips a leading "(UTC±hh:mm)"-style prefix, then lower-cases and trims. This lets display
    ''' names and user input match by name alone. Text without a leading parenthesis is only
    ''' lower-cased and trimmed.
    ''' </summary>
    Private Function RemoveTZBrackets(DisplayName As String) As String
        Try
            If Mid(DisplayName, 1, 1) = "(" Then
                Dim intI As Integer = DisplayName.IndexOf(")")
                ' intI is the 0-based index of ")", so the 1-based Mid start intI+2 begins just
                ' after it.
                If intI > 0 Then DisplayName = Mid(DisplayName, intI + 2).Trim
            End If
            Return DisplayName.ToLower.Trim
        Catch
            Return DisplayName.ToLower.Trim
        End Try
    End Function


    '****************************************************************
    '* SQL Server (Installed on machine running this dll)
    '****************************************************************
    Public Function GetSQLServerInstances() As String
        Try
            ' Uses the network-wide SQL Server enumerator, so results depend on servers answering
            ' its broadcast. Each entry is written as "Server" or "Server\Instance" and followed
            ' by a tab.
            Dim fdt As DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources
            Dim sbList As New System.Text.StringBuilder
            Dim strInstance As String
            For Each row As DataRow In fdt.Rows
                strInstance = row("InstanceName").ToString()
                sbList.Append(row("ServerName") & IIf(strInstance.Length > 0, "\" & strInstance, "") & vbTab)
            Next
            Return sbList.ToString()
        Catch
            SystemError("GetSQLServerInstances")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Retrieves list of SQL Server instances
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>reads HKLM\SOFTWARE\\Microsoft\\Microsoft SQL Server\\Instance Names\\SQL</remarks>
    Public Function GetSQLServeInstanceLocalFromRegistry() As String
        Try
            Dim rgConfg As Microsoft.Win32.RegistryKey
            Dim rgInstalled As Microsoft.Win32.RegistryKey
            'x64 DotNet applications run in x64 not wow64
            rgConfg = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
            If rgConfg Is Nothing Then rgConfg = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
            If rgConfg IsNot Nothing Then
                rgInstalled = rgConfg.OpenSubKey("SOFTWARE\\Microsoft\\Microsoft SQL Server\\Instance Names\\SQL")
                If rgInstalled IsNot Nothing Then
                    Dim strKey As String
                    Dim strRes As String = ""
                    ' Each value name under this key is a local instance name. They are returned
                    ' tab-separated with a trailing tab, or as an empty string when the key is
                    ' absent.
                    For Each strKey In rgInstalled.GetValueNames
                        strRes = strRes & strKey & vbTab
                    Next
                    rgInstalled.Close()
                    rgConfg.Close()
                    Return strRes
                Else
                    rgConfg.Close()
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch
            SystemError("GetSQLServeInstanceLocalFromRegistry")
            Return ""
        End Try
    End Function


    '****************************************************************
    '* System Error
    '****************************************************************
    Private Sub SystemError(ProcName As String, Optional ByRef ErrDesc As String = "")
        ' Records a single-line message in strSystemErrorLast in the form "<assembly> <error>
        ' Executing <ProcName>". Without ErrDesc it takes the current Err description, which
        ' inside a Catch block reflects the caught exception. The text is cut to 250 characters
        ' before line breaks are replaced.
        Dim ThisError As String
        Dim strError As String

        If ErrDesc.Length > 0 Then
            strError = ErrDesc
        Else
            strError = Err.Description
        End If
        Try
            If strError.Length > 250 Then strError = Mid(strError, 1, 250)
            strError = Replace(strError, vbNewLine, " ")
            ThisError = My.Application.Info.AssemblyName & " " & strError.Trim & " Executing " & ProcName
            strSystemErrorLast = ThisError
        Catch
            strSystemErrorLast = Err.Description
        End Try
    End Sub


    '****************************************************************
    '* Encryption (Specifically used between Admin and Service)
    '****************************************************************
    Public Function EncryptString(Data As String) As String
        ' Returns AES-256-CBC ciphertext as hex, using the key and IV set in New. On an exception
        ' the plain input is returned unchanged, so callers cannot tell from the output alone
        ' whether encryption took place.
        Try
            Return CKEnc.EncryptStringENC(Data)
        Catch
            Return Data
        End Try
    End Function

    ''' <summary>
    ''' Reverses EncryptString with the same fixed settings. On an exception the input comes back
    ''' unchanged.
    ''' </summary>
    Public Function DecryptString(Data As String) As String
        Try
            Return CKEnc.DecryptStringENC(Data)
        Catch
            Return Data
        End Try
    End Function

    ''' <summary>
    ''' Writes the metadata export to a fixed file name in the data folder and returns the
    ''' exporter's log text, or the error description if anything throws.
    ''' </summary>
    Public Function ExportMetaData() As String
        Try
            Dim mteExport As New clsMetaDataExport
            mteExport.ApplicationRoot = WhosOnLocalSettings.ApplicationRoot
            mteExport.ExportFolder = WhosOnLocalSettings.DataPath
            mteExport.ExportFileName = "MetaDataExport.db3"
            mteExport.ConnectionString = WhosOnLocalSettings.ConnectionString
            mteExport.Export()
            Return mteExport.ExportLog
        Catch
            Return Err.Description
        End Try

    End Function


End Class
