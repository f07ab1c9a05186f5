Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Namespace SyveLor
    Public Class clsUser
        ''' <summary>
        ''' Auto accept is overrideable by the two fields below, that 
        ''' can restrict their operator to a maximum below their usual limit, 
        ''' and will not be able to raise it past the database level. 
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public AutoAccept As Boolean
        Public Bio As String = ""
        Public Department As String = ""
        Public ExternalID As String = ""
        Public FullName As String = ""
        ''' <summary>
        ''' If a user is created or edited locally on the client. Not used by the administrator client. 
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public IsDirty As Boolean
        ''' <summary>
        ''' If a user is created or edited locally on the client. Not used by the administrator client. 
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public IsNew As Boolean
        ''' <summary>
        ''' KeepLog is true if they want to keep a local chat log. 
        ''' </summary>
        ''' <remarks></remarks>
        Public KeepLog As Boolean
        Public Language As String = ""
        ''' <summary>
        ''' Each user has a maximum number of chats that they can have before they are considered busy and 
        ''' AutoAccept is switched off so they have to manually accept more incoming calls. 
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public MaxChats As Integer
        Public NewCreateAttempt As Boolean
        Public Password As String = ""
        Public Phone As String = ""
        Public PhotoAssigned As Boolean
        Public PhotoReceived As Boolean
        Public PhotoBase64 As String = ""
        ''' <summary>
        ''' SiteKeys is an internal field used by the administrator.
        ''' Do not use. Use List Of Site instead to find sites that a user is assigned to.
        ''' </summary>
        ''' <remarks></remarks>
        Public SiteKeys As String = ""
        ''' <summary>
        ''' A Skill module may be used by some licenses to limit chats to specific ops matching that skill
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public SkillsList As String = ""
        Public SMS As String = ""
        Public Title As String = ""
        Public UserGroup As clsUserGroup
        Public UserGroupID As String = ""
        Public UserName As String = ""
        ''' <summary>
        ''' WorkPeriods not implemented. May be reinstated in the future. 
        ''' </summary>
        ''' <remarks></remarks>
        Public WorkPeriodID As String = ""
        Public WorkPeriod As clsWorkPeriod
        ''' <summary>
        ''' Used when we log into a server to hold info for this user in the ConnectedUsers list
        ''' </summary>
        ''' <remarks></remarks>
        Public ConnectedUser As clsConnectedUser
        Public Sites As New List(Of clsSite)
        Public Skills As New List(Of clsSkill)
        ''' <summary>
        ''' Access to operator control of chat queues by site for this monitor. 
        ''' </summary>
        ''' <remarks></remarks>
        Public Rights As New clsUserRights
        ''' <summary>
        ''' Setup so it is possible to flag a user as a bot for all of the system management purposes that we do..
        ''' </summary>
        ''' <remarks>Amended 19 July 2018 to match WoW clients</remarks>
        Public IsBot As Boolean
        Dim strInitials As String = ""
        Dim strEmail As String = ""
        Dim strEmailInternal As String = ""
        Public Sub New()
            On Error Resume Next
        End Sub
        ''' <summary>
        ''' Builds the INI-style section sent to the server for this user, headed [NEW] for a new
        ''' user or [UserName] otherwise. Any exception is logged and "" is returned.
        ''' </summary>
        Public ReadOnly Property INIData As String
            Get
                Try
                    Dim INI As New StringBuilder
                    If IsNew Then
                        INI.Append("[NEW]" & vbLf)
                    Else
                        INI.Append("[" & UserName & "]" & vbLf)
                    End If
                    INI.Append("UserName=" & UserName & vbLf)
                    INI.Append("Password=" & Password & vbLf)
                    INI.Append("FullName=" & FullName & vbLf)
                    INI.Append("Department=" & Department & vbLf)
                    INI.Append("Email=" & Email & vbLf)
                    INI.Append("SMS=" & SMS & vbLf)
                    INI.Append("Phone=" & Phone & vbLf)
                    INI.Append("Title=" & Title & vbLf)
                    ' SuperAdmin makes both Admin and Supervisor True in the output, whatever
                    ' those flags hold.
                    INI.Append("Admin=" & CType(IIf(Rights.Admin Or Rights.SuperAdmin, "True", "False"), String) & vbLf)
                    INI.Append("Supervisor=" & CType(IIf(Rights.Supervisor Or Rights.SuperAdmin, "True", "False"), String) & vbLf)
                    INI.Append("KeepLog=" & CType(IIf(KeepLog, "True", "False"), String) & vbLf)
                    INI.Append("Rights=" & Rights.Flags & vbLf)
                    ' A SuperAdmin's SiteKeys are always sent blank.
                    INI.Append("SiteKeys=" & CType(IIf(Rights.SuperAdmin = False, SiteKeys, ""), String).ToString & vbLf)
                    INI.Append("MaxChats=" & MaxChats.ToString & vbLf)
                    INI.Append("AutoAcceptChats=" & CType(IIf(AutoAccept, "True", "False"), String) & vbLf)
                    INI.Append("Lang=" & Language & vbLf)
                    INI.Append("SkillsList=" & SkillsList & vbLf)
                    INI.Append("WorkPeriodID=" & WorkPeriodID & vbLf)
                    INI.Append("Photo=" & PhotoBase64 & vbLf)
                    INI.Append("GroupID=" & UserGroupID & vbLf)
                    ' Bio is encoded with ENCODELine here and decoded with DECODELine in
                    ' SetBioData, so the two must stay paired. Other values are written raw, so
                    ' none may contain vbLf.
                    INI.Append("Bio=" & Globals.ENCODELine(Bio) & vbLf)
                    Return INI.ToString
                Catch ex As Exception
                    SystemError("clsUser.INIData", "")
                    Return ""
                End Try
            End Get
        End Property
        ''' <summary>
        ''' For list searching. Returns true if user name, full name, department, email or a site matches EnteredText (case insensitive)
        ''' </summary>
        ''' <param name="EnteredText">Search string</param>
        ''' <returns>True if found</returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Contains(EnteredText As String) As Boolean
            Get
                Dim iLen As Integer
                ' Matches a case-insensitive prefix of UserName, FullName, Department and Email,
                ' then tries each assigned site, and the first hit wins. Empty text returns False.
                iLen = EnteredText.Length
                If iLen > 0 Then
                    If UserName.Length >= iLen AndAlso String.Equals(Mid(UserName, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If FullName.Length >= iLen AndAlso String.Equals(Mid(FullName, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If Department.Length >= iLen AndAlso String.Equals(Mid(Department, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If Email.Length >= iLen AndAlso String.Equals(Mid(Email, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    ' 19 July 2016
                    '  Get match on sites 
                    If Sites.Count > 0 Then
                        For Each S As clsSite In Sites
                            If S.Contains(EnteredText) Then Return True
                        Next
                    End If
                End If
                Return False
            End Get
        End Property
        Public Property Email As String
            Get
                Return strEmail
            End Get
            Set(value As String)
                strEmail = value
            End Set
        End Property
        Public ReadOnly Property EmailInternal As String
            Get
                ' Falls back in order: Email if set, then UserName if it holds "@" after its first
                ' character, else UserName plus "@" plus ThisServer.VelraRioServer. That last value
                ' is also kept in strEmailInternal.
                If strEmail.Length > 0 Then Return strEmail
                If UserName.IndexOf("@") > 0 Then Return UserName
                strEmailInternal = UserName & "@" & ThisServer.VelraRioServer
                Return strEmailInternal
            End Get
        End Property
        Public Property Initials As String
            Get
                ' Two letter initials for avatar 
                Dim C As Integer, S As String
                Dim strNames() As String
                ' Same rule as group initials, using FullName and cached after the first read:
                ' "Mary Ann Smith" gives "MAS".
                If strInitials.Length = 0 Then
                    strNames = FullName.Split(CType(" ", Char()))
                    For C = 0 To strNames.Count - 1
                        If strNames(C).Length > 0 Then
                            S = Mid(strNames(C), 1, 1).ToUpper
                            If Char.IsLetter(GetChar(S, 1)) Then
                                If strInitials.Length < 3 Then strInitials += S
                            End If
                        End If
                    Next
                End If
                Return strInitials
            End Get
            Set(value As String)
                strInitials = value
            End Set
        End Property
        Public ReadOnly Property FirstName As String
            Get
                ' Returns the text before the first space, trimmed. For "Ann Lee", I = 3 and Mid
                ' returns "Ann". With no space, or a leading space (I = 0), the whole FullName is
                ' returned.
                Dim I As Integer = FullName.IndexOf(" ")
                If I > 0 Then
                    Return Mid(FullName, 1, I).Trim
                Else
                    Return FullName
                End If
            End Get
        End Property
        ''' <summary>
        ''' A Gravitar exists when the photo file at PhotoFilePath is found
        ''' </summary>
        ''' <value>True if email is not blank and file exists.</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property GravitarExists As Boolean
            Get
                ' Only a True result is cached. While it is False, each read checks the disk
                ' again, so a photo saved later is picked up.
                If Not blnGravitarExists Then If EmailInternal.Length > 0 Then blnGravitarExists = My.Computer.FileSystem.FileExists(PhotoFilePath)
                Return blnGravitarExists
            End Get
            Set(value As Boolean)
                blnGravitarExists = value
            End Set
        End Property

        Dim blnGravitarExists As Boolean
        ''' <summary>
        ''' GravitarURL is the URL where a Gravitar for this email address may be found
        ''' </summary>
        ''' <value> String. The URL that they may be downloaded from.</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GravitarURL As String
            Get
                ' Uses Email, not EmailInternal, so users without an email get no URL. The address
                ' is stripped of file-name-invalid characters, lowercased and trimmed before MD5
                ' hashing. s=50 asks for a 50-pixel image.
                If Email.Length > 0 Then
                    ' ?d=404 at the end returns 404 if not found so we can skip the download
                    ' Gravatar users are migrating from www.gravatar.com/avatar/ for the email hashes to s.gravatar.com/ (or secure.gravatar.com/).
                    ' It is currently recommended to use the https://s.gravatar.com/avatar/xxx version for both http and https sites.
                    Return "https://s.gravatar.com/avatar/" & MD5Hash(RemoveInvalidFileNameChars(Email).ToLower.Trim).ToLower & ".jpg?s=50&d=404"
                Else
                    Return ""
                End If
            End Get
        End Property
        ''' <summary>
        ''' Gets photo from the webservice used by the WoW web application for faster loading 
        ''' of larger images instead of base64 strings. 
        ''' Used by Whos On Client, Whos On Touch, iPhone and android.
        ''' </summary>
        ''' <param name="WebChartsURL"></param>
        ''' <returns>True if successful</returns>
        ''' <remarks></remarks>
        Public Function GetPhotoViaWebService(WebChartsURL As String) As Boolean
            Try
                ' With no photo assigned this returns True and leaves PhotoReceived False, since
                ' there is nothing to fetch. A cached file under 48 hours old is used as it is.
                If PhotoAssigned Then
                    If PhotoNeedsDownloading Then
                        ' GetWebPage returns "" on any failure, so the length test below also
                        ' covers network errors. Any failed or invalid download clears
                        ' PhotoAssigned, so later calls won't try again until it is set.
                        Dim URL As String = WebChartsURL & "operatorimage.aspx?username=" & URLEncode(UserName) & "&format=base64"
                        PhotoBase64 = GetWebPage(URL)
                        If PhotoBase64.Length > 1 Then
                            ' A server error page can come back instead of base64; it is detected
                            ' by this marker text.
                            If Not PhotoBase64.Contains("<H1>Server Error in '/whosoncharts'") Then
                                If PhotoWrite() Then Return True
                                ' invalid, remove
                                PhotoBase64 = ""
                                PhotoAssigned = False
                                PhotoReceived = False
                                Return False
                            Else
                                PhotoBase64 = ""
                                PhotoAssigned = False
                                PhotoReceived = False
                            End If
                        Else
                            PhotoAssigned = False
                            PhotoReceived = False
                        End If
                    Else
                        PhotoReceived = True
                        ' Returns whether the cached file still exists; PhotoReceived is set True
                        ' either way.
                        Return My.Computer.FileSystem.FileExists(PhotoFilePath)
                    End If
                Else
                    PhotoReceived = False
                    Return True
                End If
            Catch ex As Exception
                PhotoReceived = False
                PhotoAssigned = False
                Return False
            End Try
            ' Reached only when the download was too short or was the error page.
            Return False
        End Function

        Private Function GetWebPage(URL As String) As String
            Try
                Using Client As New System.Net.WebClient
                    ' Sends the current Windows user's credentials with the request. The reply is
                    ' decoded as UTF-8 under the default cache policy.
                    Client.UseDefaultCredentials = True
                    Client.Encoding = Encoding.UTF8
                    Dim policy As New System.Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.Default)
                    Client.CachePolicy = policy
                    Return Client.DownloadString(URL)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Is the current user allowed to see chats in this skill
        ''' </summary>
        ''' <value>Skill object</value>
        ''' <returns>boolean</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasSkill(ThisSkill As clsSkill) As Boolean
            Get
                Try
                    ' An empty SkillsList means the user has every skill. Otherwise
                    ' Skills.Contains matches by Equals, not by ID, and CompareTo plays no part.
                    If SkillsList.Length = 0 Then Return True
                    Return Skills.Contains(ThisSkill)
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        Public ReadOnly Property PhotoFileName As String
            Get
                ' Takes Email when set, else UserName, with invalid file-name characters removed
                ' and lowercased, so users sharing an email share one photo file.
                If Email.Length > 0 Then
                    Return RemoveInvalidFileNameChars(Email).ToLower.Trim
                Else
                    Return RemoveInvalidFileNameChars(UserName).ToLower
                End If
            End Get
        End Property
        Public ReadOnly Property PhotoFilePath As String
            Get
                Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & PhotoFileName & ".jpg"
            End Get
        End Property
        Public ReadOnly Property PhotoLastDownloaded As Date
            Get
                Try
                    If My.Computer.FileSystem.FileExists(PhotoFilePath) Then
                        Return File.GetLastWriteTime(PhotoFilePath)
                    Else
                        ' With no file, the date returned is 30 days back, well past the 48-hour
                        ' limit, so a missing photo always counts as needing download.
                        Return Now.AddDays(-30)
                    End If
                Catch ex As Exception
                    Return Now.AddDays(-30)
                End Try
            End Get
        End Property
        Public ReadOnly Property PhotoNeedsDownloading As Boolean
            Get
                ' 48 * 60 = 2880 minutes. A file written 47 hours ago is kept; one 49 hours old is
                ' fetched again.
                If DateDiff(DateInterval.Minute, PhotoLastDownloaded, Now) > 48 * 60 Then Return True
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Writes the PhotoBase64 data to the jpg file at PhotoFilePath
        ''' </summary>
        ''' <remarks></remarks>
        Public Function PhotoWrite() As Boolean
            Dim FileSize As Integer
            Try
                If PhotoBase64.Length > 0 Then
                    ' PhotoReceived is set before decoding, so invalid base64 leaves it True while
                    ' the method returns False.
                    PhotoReceived = True
                    Dim PhotoBits() As Byte = Convert.FromBase64String(PhotoBase64)
                    ' By comparing file size and photo size, we can avoid thousands of duplicate writes of the same photo
                    Dim FI As New FileInfo(PhotoFilePath)
                    If FI.Exists Then FileSize = CInt(FI.Length)
                    ' Only byte counts are compared. An existing file of equal size is kept and
                    ' just re-timestamped, which restarts the 48-hour download timer. FileSize
                    ' stays 0 when no file exists, which forces a write.
                    If PhotoBits.Length <> FileSize Or FileSize = 0 Then
                        ' Write the bytes to the file
                        My.Computer.FileSystem.WriteAllBytes(PhotoFilePath, PhotoBits, False)
                        Return True
                    Else
                        ' if same size then update the timestamp so 
                        ' we don't download it again for another two days. 
                        File.SetLastWriteTime(PhotoFilePath, Now)
                        Return True
                    End If
                Else
                    ' An empty PhotoBase64 deletes the cached file. This returns True only if
                    ' there was a file to delete.
                    If My.Computer.FileSystem.FileExists(PhotoFilePath) Then
                        My.Computer.FileSystem.DeleteFile(PhotoFilePath)
                        Return True
                    End If
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Sub SetBioData(Text As String)
            Bio = Globals.DECODELine(Text)
        End Sub
    End Class
End Namespace
