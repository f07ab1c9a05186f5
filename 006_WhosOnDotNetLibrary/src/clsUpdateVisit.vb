' Queues tab-separated visit records and writes each one to SQL Server through the sp_UpdateVisit
' stored procedure on a single background task. StartTask opens the connection and prepares the
' command, then starts DoUpdates. DoUpdates drains the bounded queue that AddPending fills from
' the caller's thread. Browser, operating system and referrer strings are mapped to IDs through
' three concurrent caches: AddPending reads them, and DoUpdate fills them from the procedure's
' output parameters. SQL errors can flag the connection for reopening, which DoUpdates retries up
' to five times before discarding visits, and errors are appended to a log file under DDFPath.
Imports System.Collections.Concurrent

Public Class clsUpdateVisit
    Private strConnectionString As String = ""
    ''' <summary>
    ''' OpenDatabase builds one command and its parameter objects, and DoUpdate reuses them for
    ''' every visit by refilling their values instead of building a new command.
    ''' </summary>
    Private UpdateCMD As SqlClient.SqlCommand
    Private Connection As SqlClient.SqlConnection
    Private parmVisitID As SqlClient.SqlParameter
    Private parmSiteKey As SqlClient.SqlParameter
    Private parmVisitorID As SqlClient.SqlParameter
    Private parmPagesSeen As SqlClient.SqlParameter
    Private parmSecondsOnSite As SqlClient.SqlParameter
    Private parmInvited As SqlClient.SqlParameter
    Private parmChatted As SqlClient.SqlParameter
    Private parmProspect As SqlClient.SqlParameter
    Private parmCustomer As SqlClient.SqlParameter
    Private parmProspectTypes As SqlClient.SqlParameter
    Private parmCost As SqlClient.SqlParameter
    Private parmRevenue As SqlClient.SqlParameter
    Private parmFirstPageID As SqlClient.SqlParameter
    Private parmLastPageID As SqlClient.SqlParameter
    Private parmOperatingSystem As SqlClient.SqlParameter
    Private parmBrowser As SqlClient.SqlParameter
    Private parmSearchEngine As SqlClient.SqlParameter
    Private parmReferrer As SqlClient.SqlParameter
    Private parmCachedOperatingSystemID As SqlClient.SqlParameter
    Private parmCachedBrowserID As SqlClient.SqlParameter
    Private parmCachedReferrerID As SqlClient.SqlParameter
    ''' <summary>
    ''' Output parameters; DoUpdate reads these after execution and caches any IDs the visit did not
    ''' already carry.
    ''' </summary>
    Private parmOperatingSystemID As SqlClient.SqlParameter
    Private parmBrowserID As SqlClient.SqlParameter
    Private parmReferrerID As SqlClient.SqlParameter
    ''' <summary>
    ''' StartTask bounds this to 500 items; AddPending is the producer and DoUpdates is the only
    ''' consumer.
    ''' </summary>
    Private PendingQueue As BlockingCollection(Of clsVisitToUpdate)
    ''' <summary>
    ''' These map a browser, operating system or referrer string to its database ID. AddPending
    ''' reads them on the caller's thread while DoUpdate adds to them on the background task, hence
    ''' the concurrent dictionaries. Values are Integer even where the ID is a Short.
    ''' </summary>
    Private ReadOnly CacheBrowsers As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)
    Private ReadOnly CacheOperatingSystems As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)
    Private ReadOnly CacheReferrers As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)
    Private strLastError As String = ""
    ''' <summary>
    ''' Set by OpenDatabase and ReOpen; AddPending and DoUpdate refuse work while it is False.
    ''' </summary>
    Private blnDBOpened As Boolean
    Private strDDFPath As String = ""
    Private strQUAROVIOLog As String = ""
    ''' <summary>
    ''' Set by SQLError when an error number is between 17 and 24 or the connection is broken or
    ''' closed; only a successful ReOpen clears it.
    ''' </summary>
    Private blnReopenRequired As Boolean
    ''' <summary>
    ''' Counts consecutive failed ReOpen calls and is reset to 0 on success; DoUpdates stops
    ''' reopening once it reaches 5.
    ''' </summary>
    Private intReopenAttempts As Integer
    ''' <summary>
    ''' Set by StartTask and cleared if a pass of the update loop throws; AddPending returns -2
    ''' while it is False.
    ''' </summary>
    Private blnThreadRunning As Boolean
    Private UpdatesTask As System.Threading.Tasks.Task

    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property
    Public Property DDFPath() As String
        Get
            Return strDDFPath
        End Get
        Set(ByVal Value As String)
            strDDFPath = Value
            ' The file name is appended directly, so the path needs its trailing separator:
            ' "Logs\" gives "Logs\QUAROVIO.LOG". Until this is set the log path stays empty and
            ' AddToErrorLog writes nothing.
            strQUAROVIOLog = strDDFPath & "QUAROVIO.LOG"
        End Set
    End Property
    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
    ''' <summary>
    ''' Only usable after StartTask has created the queue; before that PendingQueue is Nothing.
    ''' </summary>
    Public ReadOnly Property QueueCount As Integer
        Get
            Return PendingQueue.Count
        End Get
    End Property
    ''' <summary>
    ''' Opens the database first and starts the update task only if that succeeds, returning False
    ''' otherwise. The queue holds at most 500 visits; when it is full, AddPending waits briefly and
    ''' then reports failure.
    ''' </summary>
    Public Function StartTask() As Boolean
        Try
            Dim blnOK As Boolean = OpenDatabase()
            If blnOK Then
                PendingQueue = New BlockingCollection(Of clsVisitToUpdate)(500)
                UpdatesTask = System.Threading.Tasks.Task.Run(Sub() DoUpdates())
                ' Set only after the task starts, so AddPending returns -2 until this point even
                ' though the database is already open.
                blnThreadRunning = True
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses one visit line of at least 19 tab-separated fields and queues it. Returns 1 when
    ''' queued and -2 when the database is closed, awaiting reopen or the task is not running.
    ''' Returns -1 when the queue stays full for 100 ms or parsing fails; a line with fewer fields
    ''' raises an index error, which is logged and returned as -1.
    ''' </summary>
    Public Function AddPending(Data As String) As Integer
        Try
            If blnDBOpened = False Or blnReopenRequired = True Or blnThreadRunning = False Then Return -2
            Dim items As New List(Of String)
            items = Data.Split(CChar(vbTab)).ToList
            Dim Visit As New clsVisitToUpdate
            With Visit
                ' Fields 14 to 18 are strings; the first four lengths match the VarChar sizes
                ' declared in OpenDatabase, and the cut value is used both as cache key and as
                ' parameter.
                .OperatingSystem = Truncate(items(14), 25)
                .Browser = Truncate(items(15), 50)
                .SearchEngine = Truncate(items(16), 50)
                .Referrer = Truncate(items(17), 150)
                .Keywords = Truncate(items(18), 150)

                ' Looks up IDs learned from earlier updates, and a miss yields 0. For example, the
                ' first visit with a new browser string is queued with BrowserID 0; once its
                ' update runs, the returned ID is cached, and visits queued from then on carry
                ' that ID.
                .BrowserID = GetCacheInt16(CacheBrowsers, .Browser)
                .OperatingSystemID = GetCacheInt16(CacheOperatingSystems, .OperatingSystem)
                .ReferrerID = GetCacheInteger(CacheReferrers, .Referrer)

                ' Fields 0 to 13 follow in order and are converted here on the caller's thread, so
                ' a conversion that throws is logged and returned as -1 instead of reaching the
                ' background task.
                .VisitID = items(0).IntFromString
                .SiteKey = items(1).IntFromString
                .VisitorID = items(2).IntFromString
                .PagesSeen = items(3).ShortFromString
                .SecondsOnSite = items(4).ShortFromString
                .Invited = items(5).BoolFromString
                .Chatted = items(6).BoolFromString
                .Prospect = items(7).BoolFromString
                .Customer = items(8).BoolFromString
                .ProspectTypes = items(9).IntFromString
                .Cost = items(10).DecimalFromString
                .Revenue = items(11).DecimalFromString
                .FirstPageID = items(12).IntFromString
                .LastPageID = items(13).IntFromString
            End With
            ' Waits up to 100 ms for room when the 500-item queue is full.
            If PendingQueue.TryAdd(Visit, 100) Then
                Return 1
            Else
                Return -1
            End If

        Catch
            SystemError("AddPending")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs for the life of the task: it takes one visit at a time, writes it and drives
    ''' reconnection. The loop has no exit; an exception inside a pass clears blnThreadRunning,
    ''' which stops AddPending from accepting more, but the loop keeps draining what is already
    ''' queued.
    ''' </summary>
    Private Sub DoUpdates()
        Try
            Dim Visit As clsVisitToUpdate = Nothing
            While True
                Try
                    ' TryTake waits up to 500 ms for a visit. A visit that could not be written
                    ' while a reopen is pending is kept and tried again.
                    If Visit Is Nothing Then PendingQueue.TryTake(Visit, 500)
                    If Visit IsNot Nothing Then
                        ' A visit is dropped after a successful write, and also after a failed one
                        ' unless the failure flagged a reopen; only then is it held for the next
                        ' pass. An error that leaves blnReopenRequired False discards the visit,
                        ' while a closed connection sets it True so the same visit is retried
                        ' after ReOpen.
                        If DoUpdate(Visit) = True Or blnReopenRequired = False Then Visit = Nothing
                    End If
                    ' A reopen is attempted whether or not a visit was taken. Each
                    ' attempt waits 500 ms first. After 5 failed attempts, every further
                    ' visit only logs the restart message.
                    If blnReopenRequired = True Then
                        If intReopenAttempts < 5 Then
                            System.Threading.Thread.Sleep(500)
                            ' If ReOpen fails, the held visit stays in Visit and DoUpdate rejects
                            ' it while the flag is set, so no further visit is taken until a
                            ' reopen succeeds or the attempts run out.
                            ReOpen()
                        ElseIf Visit IsNot Nothing Then
                            AddToErrorLog("Database could not be reopened for visit queue. Service should be restarted.")
                            Visit = Nothing
                        End If
                    End If
                Catch ex As Exception
                    blnThreadRunning = False
                End Try
            End While
        Catch
            SystemError("DoUpdates")
        End Try
    End Sub
    ''' <summary>
    ''' Copies one visit into the prepared parameters and executes the procedure. Returns False
    ''' without executing when the connection is closed or awaiting reopen, and False on any error;
    ''' SQL errors go through SQLError so they can flag a reopen.
    ''' </summary>
    Private Function DoUpdate(ThisVisit As clsVisitToUpdate) As Boolean
        Try
            If blnDBOpened = False Or blnReopenRequired = True Then Return False
            ThisVisit.Done = True
            With ThisVisit
                parmBrowser.Value = .Browser
                parmCachedBrowserID.Value = .BrowserID
                parmChatted.Value = .Chatted
                parmCost.Value = .Cost
                parmCustomer.Value = .Customer
                parmFirstPageID.Value = .FirstPageID
                parmInvited.Value = .Invited
                parmLastPageID.Value = .LastPageID
                parmOperatingSystem.Value = .OperatingSystem
                parmCachedOperatingSystemID.Value = .OperatingSystemID
                parmPagesSeen.Value = .PagesSeen
                parmProspect.Value = .Prospect
                parmProspectTypes.Value = .ProspectTypes
                parmReferrer.Value = .Referrer
                parmRevenue.Value = .Revenue
                parmCachedReferrerID.Value = .ReferrerID
                parmSearchEngine.Value = .SearchEngine
                parmSecondsOnSite.Value = .SecondsOnSite
                parmSiteKey.Value = .SiteKey
                parmSecondsOnSite.Value = .SecondsOnSite
                parmVisitID.Value = .VisitID
                parmVisitorID.Value = .VisitorID
            End With
            UpdateCMD.ExecuteNonQuery()
            ' IDs are cached only when the visit was sent without one and its string is non-empty,
            ' so each string is learned from the first update that carries it uncached.
            If ThisVisit.BrowserID = 0 And ThisVisit.Browser.Length > 0 Then
                ThisVisit.BrowserID = CShort(parmBrowserID.Value)
                AddCacheInt16(CacheBrowsers, ThisVisit.Browser, ThisVisit.BrowserID)
            End If
            If ThisVisit.OperatingSystemID = 0 And ThisVisit.OperatingSystem.Length > 0 Then
                ThisVisit.OperatingSystemID = CShort(parmOperatingSystemID.Value)
                AddCacheInt16(CacheOperatingSystems, ThisVisit.OperatingSystem, ThisVisit.OperatingSystemID)
            End If
            If ThisVisit.ReferrerID = 0 And ThisVisit.Referrer.Length > 0 Then
                ThisVisit.ReferrerID = CInt(parmReferrerID.Value)
                AddCacheInt(CacheReferrers, ThisVisit.Referrer, ThisVisit.ReferrerID)
            End If
            Return True
        Catch ex As SqlClient.SqlException
            SQLError("DoUpdate", ex)
            Return False
        Catch
            SystemError("DoUpdate")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins every error in the exception as "number message", separated by commas, appends the
    ''' procedure name and logs the result. Unlike SystemError, it leaves LastError unchanged.
    ''' </summary>
    Private Sub SQLError(ProcName As String, ex As SqlClient.SqlException)
        Try
            Dim strError As String = ""
            For Each sqlerr As SqlClient.SqlError In ex.Errors
                If strError.Length > 0 Then strError &= ", "
                strError &= sqlerr.Number.ToString & " " & sqlerr.Message
                ' Any error number from 17 to 24 marks the connection for reopening.
                If sqlerr.Number >= 17 And sqlerr.Number <= 24 Then
                    blnReopenRequired = True
                End If
            Next

            strError &= " FROM clsDatabaseUpdateVisitFromQueue." & ProcName
            ' A connection left broken or closed also requires a reopen, whatever the error
            ' numbers were.
            If Connection.State = ConnectionState.Broken Or Connection.State = ConnectionState.Closed Then
                blnReopenRequired = True
            End If
            AddToErrorLog(strError)
        Catch
            SystemError("clsDatabase.SQLError")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the current connection if it is still usable; otherwise it disposes the command and
    ''' connection and rebuilds both through OpenDatabase. Either way the outcome sets blnDBOpened
    ''' and blnReopenRequired together, so a connection that is still open counts as a successful
    ''' reopen.
    ''' </summary>
    Private Function ReOpen() As Boolean
        Try
            ' Counted before trying, so after five failures in a row the count is 5 and DoUpdates
            ' stops calling this.
            intReopenAttempts += 1
            Dim blnOK As Boolean = True
            If Connection IsNot Nothing Then
                If Connection.State = ConnectionState.Broken Or Connection.State = ConnectionState.Closed Then
                    blnOK = False
                End If
            Else
                blnOK = False
            End If
            If blnOK = False Then
                If UpdateCMD IsNot Nothing Then UpdateCMD.Dispose()
                If Connection IsNot Nothing Then Connection.Dispose()
                UpdateCMD = Nothing
                Connection = Nothing
                blnOK = OpenDatabase()
            End If
            If blnOK = True Then
                AddToErrorLog("Database reopened for UpdateVisit")
            Else
                AddToErrorLog("Database could not be reopened for UpdateVisit. Attempt " & intReopenAttempts.ToString)
            End If
            blnDBOpened = blnOK
            ' Assigns the result of the comparison, so the flag is True exactly when the database
            ' is not open.
            blnReopenRequired = blnDBOpened = False
            If blnDBOpened Then
                intReopenAttempts = 0
            End If
            Return blnOK
        Catch
            SystemError("ReOpen")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' TryAdd never overwrites an existing key, so the first ID stored for a string is the one
    ''' kept.
    ''' </summary>
    Private Sub AddCacheInt16(dct As ConcurrentDictionary(Of String, Integer), Key As String, ID As Short)
        Try
            If dct.ContainsKey(Key) = False Then
                dct.TryAdd(Key, ID)
            End If
        Catch
        End Try
    End Sub
    Private Sub AddCacheInt(dct As ConcurrentDictionary(Of String, Integer), Key As String, ID As Integer)
        Try
            If dct.ContainsKey(Key) = False Then
                dct.TryAdd(Key, ID)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for an empty string, for a missing key (the indexer throws and the Catch returns
    ''' 0), for a stored ID of 0 or less, and for an ID beyond the Short range, which
    ''' Convert.ToInt16 rejects. That 0 is sent as the cached ID, and DoUpdate later caches the ID
    ''' the procedure returns.
    ''' </summary>
    Private Function GetCacheInt16(dct As ConcurrentDictionary(Of String, Integer), value As String) As Short
        Try
            If value.Length = 0 Then Return 0
            Dim ID As Integer = dct(value)
            If ID > 0 Then
                Return Convert.ToInt16(ID)
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as GetCacheInt16 for Integer IDs, without the Short conversion.
    ''' </summary>
    Private Function GetCacheInteger(dct As ConcurrentDictionary(Of String, Integer), value As String) As Integer
        Try
            If value.Length = 0 Then Return 0
            Dim ID As Integer = dct(value)
            If ID > 0 Then
                Return ID
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Keeps the first MaxLength characters using Mid, which counts from 1: "abcdef" with 4 gives
    ''' "abcd". For a null string, Length throws and the Catch returns it unchanged.
    ''' </summary>
    Private Function Truncate(Data As String, MaxLength As Integer) As String
        Try
            If Data.Length > MaxLength Then Data = Mid(Data, 1, MaxLength)
            Return Data
        Catch
            Return Data
        End Try
    End Function
    ''' <summary>
    ''' Accepts y, yes, true and n, no, false in any letter case and treats empty as False. Anything
    ''' else goes to CBool, so "1" is True and "0" is False, while a non-numeric word throws to the
    ''' caller because there is no handler here.
    ''' </summary>
    Private Function BoolFromString(value As String) As Boolean
        ' On Error Resume Next
        If value.Length > 0 Then
            Select Case value.ToLower
                Case "y", "yes", "true"
                    Return True
                Case "n", "no", "false"
                    Return False
                Case Else
                    Return CBool(value)
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Creates and opens a new connection, then prepares the stored procedure command with its 24
    ''' parameters, three of them outputs. On failure it logs, leaves blnDBOpened False and returns
    ''' False; it does not touch blnReopenRequired, which ReOpen manages.
    ''' </summary>
    Public Function OpenDatabase() As Boolean
        Try
            Connection = New SqlClient.SqlConnection
            Connection.ConnectionString = strConnectionString
            Connection.Open()

            UpdateCMD = Connection.CreateCommand
            UpdateCMD.CommandType = CommandType.StoredProcedure
            UpdateCMD.CommandText = "sp_UpdateVisit"

            parmVisitID = New SqlClient.SqlParameter("@VisitID", SqlDbType.Int)
            parmSiteKey = New SqlClient.SqlParameter("@SiteKey", SqlDbType.Int)
            parmVisitorID = New SqlClient.SqlParameter("@VisitorID", SqlDbType.Int)
            parmPagesSeen = New SqlClient.SqlParameter("@PagesSeen", SqlDbType.SmallInt)
            parmSecondsOnSite = New SqlClient.SqlParameter("@SecondsOnSite", SqlDbType.SmallInt)
            parmInvited = New SqlClient.SqlParameter("@Invited", SqlDbType.Bit)
            parmChatted = New SqlClient.SqlParameter("@Chatted", SqlDbType.Bit)
            parmProspect = New SqlClient.SqlParameter("@Prospect", SqlDbType.Bit)
            parmCustomer = New SqlClient.SqlParameter("@Customer", SqlDbType.Bit)
            parmProspectTypes = New SqlClient.SqlParameter("@ProspectTypes", SqlDbType.Int)
            parmCost = New SqlClient.SqlParameter("@Cost", SqlDbType.SmallMoney)
            parmRevenue = New SqlClient.SqlParameter("@Revenue", SqlDbType.SmallMoney)
            parmFirstPageID = New SqlClient.SqlParameter("@FirstPageID", SqlDbType.Int)
            parmLastPageID = New SqlClient.SqlParameter("@LastPageID", SqlDbType.Int)
            parmOperatingSystem = New SqlClient.SqlParameter("@OperatingSystem", SqlDbType.VarChar, 25)
            parmBrowser = New SqlClient.SqlParameter("@Browser", SqlDbType.VarChar, 50)
            parmSearchEngine = New SqlClient.SqlParameter("@SearchEngine", SqlDbType.VarChar, 50)
            parmReferrer = New SqlClient.SqlParameter("@Referrer", SqlDbType.VarChar, 150)
            parmCachedOperatingSystemID = New SqlClient.SqlParameter("@CachedOperatingSystemID", SqlDbType.SmallInt)
            parmCachedBrowserID = New SqlClient.SqlParameter("@CachedBrowserID", SqlDbType.SmallInt)
            parmCachedReferrerID = New SqlClient.SqlParameter("@CachedReferrerID", SqlDbType.Int)
            parmOperatingSystemID = New SqlClient.SqlParameter("@OperatingSystemID", SqlDbType.SmallInt)
            parmBrowserID = New SqlClient.SqlParameter("@BrowserID", SqlDbType.SmallInt)
            parmReferrerID = New SqlClient.SqlParameter("@ReferrerID", SqlDbType.Int)

            ' Output direction makes the procedure's values readable after ExecuteNonQuery, where
            ' DoUpdate reads them.
            parmOperatingSystemID.Direction = ParameterDirection.Output
            parmBrowserID.Direction = ParameterDirection.Output
            parmReferrerID.Direction = ParameterDirection.Output

            UpdateCMD.Parameters.Add(parmVisitID)
            UpdateCMD.Parameters.Add(parmSiteKey)
            UpdateCMD.Parameters.Add(parmVisitorID)
            UpdateCMD.Parameters.Add(parmPagesSeen)
            UpdateCMD.Parameters.Add(parmSecondsOnSite)
            UpdateCMD.Parameters.Add(parmInvited)
            UpdateCMD.Parameters.Add(parmChatted)
            UpdateCMD.Parameters.Add(parmProspect)
            UpdateCMD.Parameters.Add(parmCustomer)
            UpdateCMD.Parameters.Add(parmProspectTypes)
            UpdateCMD.Parameters.Add(parmCost)
            UpdateCMD.Parameters.Add(parmRevenue)
            UpdateCMD.Parameters.Add(parmFirstPageID)
            UpdateCMD.Parameters.Add(parmLastPageID)
            UpdateCMD.Parameters.Add(parmOperatingSystem)
            UpdateCMD.Parameters.Add(parmBrowser)
            UpdateCMD.Parameters.Add(parmSearchEngine)
            UpdateCMD.Parameters.Add(parmReferrer)
            UpdateCMD.Parameters.Add(parmCachedOperatingSystemID)
            UpdateCMD.Parameters.Add(parmCachedBrowserID)
            UpdateCMD.Parameters.Add(parmCachedReferrerID)
            UpdateCMD.Parameters.Add(parmOperatingSystemID)
            UpdateCMD.Parameters.Add(parmBrowserID)
            UpdateCMD.Parameters.Add(parmReferrerID)
            ' Each execution may run for 15 seconds before timing out.
            UpdateCMD.CommandTimeout = 15
            UpdateCMD.Prepare()
            blnDBOpened = True
            Return True
        Catch
            SystemError("OpenDatabase")
            blnDBOpened = False
            Return False
        End Try
    End Function

    Public Sub CloseDatabase()
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Holds one parsed visit line while it waits in the queue; AddPending fills in the cached IDs,
    ''' and DoUpdate fills in the missing ones after the update. Key is the visit ID as text.
    ''' </summary>
    Friend Class clsVisitToUpdate
        Public VisitID As Integer
        Public SiteKey As Integer
        Public VisitorID As Integer
        Public PagesSeen As Int16
        Public SecondsOnSite As Int16
        Public Invited As Boolean
        Public Chatted As Boolean
        Public Prospect As Boolean
        Public Customer As Boolean
        Public ProspectTypes As Integer
        Public Cost As Decimal
        Public Revenue As Decimal
        Public FirstPageID As Integer
        Public LastPageID As Integer
        Public OperatingSystem As String
        Public Browser As String = ""
        Public SearchEngine As String = ""
        Public Referrer As String = ""
        Public Keywords As String = ""
        Public OperatingSystemID As Short
        Public BrowserID As Short
        Public ReferrerID As Integer
        Public KeywordsID As Integer
        Public Done As Boolean
        Public ReadOnly Property Key As String
            Get
                Return VisitID.ToString
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Reads the VB Err object, which holds the exception just caught by the calling Catch block,
    ''' and records it in LastError and in the log.
    ''' </summary>
    Private Sub SystemError(ByVal FromProc As String)
        strLastError = Err.Description & " FROM WhosOnDotNetLib.clsUpdateVisit." & FromProc
        AddToErrorLog(strLastError)
    End Sub

    ''' <summary>
    ''' Writes one line per message, turning line breaks into spaces so a multi-line SQL message
    ''' stays on one log line. Nothing is written while no log path is set, and write failures are
    ''' ignored.
    ''' </summary>
    Private Sub AddToErrorLog(ByVal Msg As String)
        Try
            If strQUAROVIOLog.Length > 0 Then
                Msg = Msg.Replace(vbLf, " ")
                Msg = Msg.Replace(vbCr, " ")
                My.Computer.FileSystem.WriteAllText(strQUAROVIOLog, NowString() & " " & Msg.Trim() & Environment.NewLine, True)
            End If
        Catch
            ' Nothing that we can do, really
        End Try
    End Sub

    ''' <summary>
    ''' Gives the local time as year-month-day, a colon, then hours:minutes:seconds on a 24-hour
    ''' clock.
    ''' </summary>
    Private Function NowString() As String
        Dim dtNow As DateTime = Now
        Return dtNow.ToString("yyyy-MM-dd") & ":" & dtNow.ToString("HH:mm:ss")
    End Function

End Class
