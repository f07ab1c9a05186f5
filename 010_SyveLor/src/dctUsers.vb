' Keeps the server's user accounts keyed by user name and merges server text into them rather than
' rebuilding them. Update parses ESC-separated records of TAB-separated fields in either a full
' layout or a shorter list layout, and creates users it has not seen. It resolves sites, work
' period and group through MyServer, links each user to its live connection, and finally rebuilds
' skills through UpdateSkills. UpdateSingleUser applies one list-layout record in much the same
' way. AssignGroups and AssignWorkPeriods re-link users when groups or work periods arrive after
' them, because Update only resolves those that are already loaded.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctUsers
    Public Dictionary As New ConcurrentDictionary(Of String, clsUser)
    Public IsGettingImages As Boolean = True
    ''' <summary>
    ''' Set True at the start of each Update call, before any parsing, so it stays True even when
    ''' that call fails.
    ''' </summary>
    Public Received As Boolean
    Private ConnectedServer As clsServer
    Private intCount As Integer

    Public Property MyServer As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property

    Public Function Add(ByRef ThisItem As clsUser) As clsUser
        Try
            ' Duplicates by user name are refused: Nothing is returned, and the existing user and
            ' the counter stay as they were.
            If Dictionary.ContainsKey(ThisItem.UserName) = False AndAlso Dictionary.TryAdd(ThisItem.UserName, ThisItem) = True Then
                intCount += 1
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SystemError("colUsers.Add", "")
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Dim intReturn As Integer = intCount
            ' Reports -1 rather than 0 whenever the counter is zero, so a caller comparing Count
            ' with 0 never matches. As with the group list, the counter tracks only changes made
            ' through Add, Remove and Clear.
            If intReturn = 0 Then intReturn = -1
            Return intReturn
        End Get
    End Property

    Public Function Remove(UserName As String) As Boolean
        Try
            Dim ThisUser As clsUser = Nothing
            If Dictionary.TryRemove(UserName, ThisUser) = True Then
                intCount -= 1
                If intCount < 0 Then intCount = 0
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub RemoveAllInGroup(ThisGroup As clsUserGroup)
        'This sub takes a user group and removes all users in that group from the list. Used when one group is being changed,
        'immediately before updating that group with a new UPDGROUPLST command
        Try
            ' Each pass rescans the dictionary from its start for the first remaining member and
            ' removes it, so n members cost n scans. The loop ends when no member is left or when
            ' a removal fails, so a user that cannot be removed stops the loop instead of being
            ' found again endlessly.
            Dim ThisUser = FindInGroup(ThisGroup)
            If ThisUser IsNot Nothing Then
                Do
                    If Remove(ThisUser.UserName) = True Then
                        ThisUser = FindInGroup(ThisGroup)
                    Else
                        ThisUser = Nothing
                    End If
                Loop Until ThisUser Is Nothing
            End If
        Catch ex As Exception
            SystemError("colUsers.RemoveAllInGroup", "")
        End Try
    End Sub

    Private Function FindInGroup(ThisGroup As clsUserGroup) As clsUser
        Try
            For Each TestUser As KeyValuePair(Of String, clsUser) In Dictionary
                ' Returns the first match in enumeration order; for RemoveAllInGroup any member of
                ' the group will do.
                If TestUser.Value.UserGroupID = ThisGroup.GroupID Then
                    Return TestUser.Value
                End If
            Next
            Return Nothing
        Catch ex As Exception
            SystemError("colUsers.FindInGroup", "")
            Return Nothing
        End Try
    End Function

    Default Public ReadOnly Property Find(SearchText As String) As clsUser
        Get
            Try
                For Each TestUser As KeyValuePair(Of String, clsUser) In Dictionary
                    ' Calls the user's default indexed property with the search text. What counts
                    ' as a match is decided by clsUser, and the first user in enumeration order
                    ' that reports True is returned.
                    If TestUser.Value(SearchText) = True Then
                        Return TestUser.Value
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                SystemError("colUsers.Find", "")
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub Clear()
        Dictionary.Clear()
        intCount = 0
    End Sub

    Public ReadOnly Property UserForUsername(UserName As String) As clsUser
        Get
            Try
                Dim ThisUser As clsUser = Nothing
                ' Checked and fetched in two steps, so a user removed between them gives Nothing
                ' rather than an exception. Lookups use the dictionary's default string comparer,
                ' so user names match case-sensitively.
                If Dictionary.ContainsKey(UserName) Then
                    If Dictionary.TryGetValue(UserName, ThisUser) = True Then
                        Return ThisUser
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function UpdateSkills() As Boolean
        'Reset the skills for each user so we can get it from the newly linked server.
        Try
            ' Until a server is attached and its skill list has arrived, this returns False and
            ' leaves every user's Skills as it was.
            If MyServer Is Nothing OrElse MyServer.UserSkills.Received = False Then Return False
            For Each kvp In Dictionary
                Dim MyUser = kvp.Value
                ' Each user's skill list is replaced, not merged. Example: a SkillsList of "A,,B"
                ' where B is unknown to the server yields a list holding only skill A. Skill user
                ' counts are refreshed from the connected users once all users are rebuilt.
                MyUser.Skills = New List(Of clsSkill)
                If MyUser.SkillsList.Length > 0 Then
                    Dim arrSkillCodes As List(Of String) = MyUser.SkillsList.Split(",").ToList
                    For Each skillCode As String In arrSkillCodes
                        If skillCode.Length > 0 Then
                            Dim ThisSkill = MyServer.UserSkills.SkillFromID(skillCode)
                            If ThisSkill IsNot Nothing Then MyUser.Skills.Add(ThisSkill)
                        End If
                    Next
                End If
            Next
            'Update the user counts for each skill:
            MyServer.UserSkills.RefreshUserCounts(MyServer.ConnectedUsers)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Update(ByRef Text As String, ByRef ConnectedUsers As dctConnectedUsers, Optional JustList As Boolean = False) As Boolean
        Try
            Received = True
            ' Existing users are updated in place and users absent from the text are kept; the
            ' list is never cleared here.
            Dim arrLines() As String = Split(Text, vbEsc)
            For i = 0 To UBound(arrLines)
                If arrLines(i).Length > 0 Then
                    Dim arrDetail() As String = Split(arrLines(i), vbTab)
                    Dim UserName = arrDetail(0)
                    ' A new user is added to the dictionary before its fields are filled, so if
                    ' the record then throws, that user stays in the list with only the fields set
                    ' before the failure.
                    Dim NewUser As clsUser = UserForUsername(UserName)
                    If NewUser Is Nothing Then
                        NewUser = New clsUser
                        NewUser.UserName = UserName
                        Add(NewUser)
                    End If
                    With NewUser
                        If JustList = False Then
                            ' Full layout: fields 0 to 21 are read, except field 19, and all of
                            ' them are required; fields 22 and 23 are optional. A missing field
                            ' throws and the catch returns False. UpdateSkills is then skipped for
                            ' the whole call, while earlier records stay merged.
                            .Password = arrDetail(1)
                            .KeepLog = BoolFromString(arrDetail(3))
                            .FullName = arrDetail(4)
                            .Department = arrDetail(5)
                            .Email = arrDetail(6)
                            .Phone = arrDetail(7)
                            .Title = arrDetail(8)
                            .SMS = arrDetail(9)
                            .Rights.Flags = arrDetail(10)
                            .Rights.Admin = BoolFromString(arrDetail(2))
                            .SiteKeys = arrDetail(11)
                            .AutoAccept = BoolFromString(arrDetail(12))
                            .MaxChats = IntFromString(arrDetail(13))
                            .Language = arrDetail(14)
                            .SkillsList = arrDetail(15)
                            .WorkPeriodID = arrDetail(16)
                            .PhotoBase64 = arrDetail(17)
                            .UserGroupID = arrDetail(18)
                            .ExternalID = arrDetail(20)
                            .SetBioData(arrDetail(21))
                            If arrDetail.Count > 22 Then .Rights.Supervisor = BoolFromString(arrDetail(22))
                            If arrDetail.Count > 23 Then .IsBot = BoolFromString(arrDetail(23))
                            'Fix for a bug in one 5.1s version:
                            If .PhotoBase64.Length = 1 Then
                                .PhotoAssigned = BoolFromString(.PhotoBase64)
                                .PhotoBase64 = ""
                            End If
                            'Set basic user group properties:
                            If .UserGroupID.Length > 0 AndAlso MyServer.UserGroups.Count > 0 Then
                                .UserGroup = MyServer.UserGroups.Item(.UserGroupID)
                            End If
                        Else
                            ' List layout: fields 0 to 6 are always read and field 7 is optional.
                            ' Fields 8 to 11 need Version19 or ExtendedUserListInfo, and fields 12
                            ' and 13 need Version19. Fields this layout does not carry keep their
                            ' previous values on existing users.
                            .Rights.Admin = BoolFromString(arrDetail(1))
                            .Rights.Supervisor = BoolFromString(arrDetail(2))
                            .FullName = arrDetail(3)
                            .Department = arrDetail(4)
                            .Email = arrDetail(5)
                            .PhotoAssigned = BoolFromString(arrDetail(6))
                            ' IsBot is read from field 7 only when that field is present.
                            If arrDetail.Count > 7 Then .IsBot = BoolFromString(arrDetail(7))
                            If MyServer.Capabilities.Version19 = True Or MyServer.Capabilities.ExtendedUserListInfo = True Then
                                .SiteKeys = arrDetail(8)
                                .SkillsList = arrDetail(9)
                                .WorkPeriodID = arrDetail(10)
                                .MaxChats = IntFromString(arrDetail(11))
                            End If
                            If MyServer.Capabilities.Version19 = True Then
                                .Phone = arrDetail(12)
                                .Rights.CanOperatorChatStore = BoolFromString(arrDetail(13))
                            End If
                        End If

                        'If the user is the user represented by the current connection, the we'll keep a handy reference to it:
                        If .UserName = MyServer.MyConnectedUser.UserName Then MyServer.MyConnectedUser.MyUser = NewUser

                        'Set the sites for the user:
                        .Sites.Clear()
                        ' Sites are rebuilt from the keys on every update; the list was cleared
                        ' just above, so an empty key list leaves the user with no sites.
                        If .SiteKeys.Length > 0 Then
                            Dim arrSiteKeys() As String = .SiteKeys.Split(",")
                            For Each Key As String In arrSiteKeys
                                If Key.Length > 0 Then
                                    Dim ThisSite = MyServer.Sites.Item(Key)
                                    If ThisSite IsNot Nothing Then
                                        .Sites.Add(ThisSite)
                                    End If
                                End If
                            Next
                        End If
                        'Set basic workperiod properties:
                        If .WorkPeriodID = "0" Then .WorkPeriodID = ""
                        ' A "0" was turned into empty just above, so it means no work period. With
                        ' an ID set but no work periods loaded, WorkPeriod keeps its previous
                        ' value until AssignWorkPeriods runs.
                        If .WorkPeriodID.Length > 0 Then
                            If MyServer.WorkPeriods.Count > 0 Then
                                .WorkPeriod = MyServer.WorkPeriods.WorkPeriodFromID(.WorkPeriodID)
                            End If
                        ElseIf .WorkPeriod IsNot Nothing Then
                            .WorkPeriod = Nothing
                        End If

                        'Connect this user to the connected user for that user - by user name, or else by full name.
                        If ConnectedUsers IsNot Nothing AndAlso ConnectedUsers.Count > 0 Then
                            ' Matched by user name first and by full name as a fallback. The link
                            ' is two-way and copies contact, photo and bot details onto the
                            ' connection.
                            Dim ThisConnectedUser = ConnectedUsers.ConnectedUserFromUserName(NewUser.UserName)
                            If ThisConnectedUser Is Nothing Then
                                ThisConnectedUser = ConnectedUsers.ConnectedUserFromName(NewUser.FullName)
                            End If
                            If ThisConnectedUser IsNot Nothing Then
                                ThisConnectedUser.Email = NewUser.Email
                                ThisConnectedUser.Phone = NewUser.Phone
                                ThisConnectedUser.PhotoFileName = NewUser.PhotoFilePath
                                ThisConnectedUser.IsBot = NewUser.IsBot
                                ThisConnectedUser.User = NewUser
                                NewUser.ConnectedUser = ThisConnectedUser
                            End If
                        End If
                    End With
                End If
            Next
            'Get the skills for the user list:
            UpdateSkills()
            Return True
        Catch ex As Exception
            SystemError("colUsers.Update", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects one list-layout record with all fields 0 to 12, whatever the server's capabilities;
    ''' a shorter record throws and the call returns Nothing. Unlike Update, it does not link the
    ''' user group and rebuilds only this user's skills without refreshing skill counts. It matches
    ''' the connection by user name only, and also copies the name, department and a skill
    ''' description onto it.
    ''' </summary>
    Public Function UpdateSingleUser(Data As String, ByRef ConnectedUsers As dctConnectedUsers) As clsUser
        'Used to update a user in the list when an external report is accessed
        Try
            Dim arrDetail() As String = Split(Data, vbTab)
            Dim UserName = arrDetail(0)
            Dim NewUser As clsUser = UserForUsername(UserName)
            If NewUser Is Nothing Then
                NewUser = New clsUser
                NewUser.UserName = UserName
                Add(NewUser)
            End If
            With NewUser
                .Rights.Admin = BoolFromString(arrDetail(1))
                .Rights.Supervisor = BoolFromString(arrDetail(2))
                .FullName = arrDetail(3)
                .Department = arrDetail(4)
                .Email = arrDetail(5)
                .PhotoAssigned = BoolFromString(arrDetail(6))
                .IsBot = BoolFromString(arrDetail(7))
                .SiteKeys = arrDetail(8)
                .SkillsList = arrDetail(9)
                .WorkPeriodID = arrDetail(10)
                .MaxChats = IntFromString(arrDetail(11))
                .Phone = arrDetail(12)
                'If the user is the user represented by the current connection, the we'll keep a handy reference to it:
                If .UserName = MyServer.MyConnectedUser.UserName Then MyServer.MyConnectedUser.MyUser = NewUser
                'Set the sites for the user:
                .Sites.Clear()
                If .SiteKeys.Length > 0 Then
                    Dim arrSiteKeys() As String = .SiteKeys.Split(",")
                    For Each Key As String In arrSiteKeys
                        If Key.Length > 0 Then
                            Dim ThisSite = MyServer.Sites.Item(Key)
                            If ThisSite IsNot Nothing Then
                                .Sites.Add(ThisSite)
                            End If
                        End If
                    Next
                End If
                'Set basic workperiod properties:
                If .WorkPeriodID = "0" Then .WorkPeriodID = ""
                If .WorkPeriodID.Length > 0 Then
                    If MyServer.WorkPeriods.Count > 0 Then
                        .WorkPeriod = MyServer.WorkPeriods.WorkPeriodFromID(.WorkPeriodID)
                    End If
                ElseIf .WorkPeriod IsNot Nothing Then
                    .WorkPeriod = Nothing
                End If
            End With
            'Set the user's skill based on the skill list:
            NewUser.Skills = New List(Of clsSkill)
            If NewUser.SkillsList.Length > 0 Then
                Dim arrSkillCodes As List(Of String) = NewUser.SkillsList.Split(",").ToList
                For Each skillCode As String In arrSkillCodes
                    If skillCode.Length > 0 Then
                        Dim ThisSkill = MyServer.UserSkills.SkillFromID(skillCode)
                        If ThisSkill IsNot Nothing Then NewUser.Skills.Add(ThisSkill)
                    End If
                Next
            End If
            'Connect this user to the connected user with the same user name.
            If ConnectedUsers IsNot Nothing AndAlso ConnectedUsers.Count > 0 Then
                Dim ThisConnectedUser = ConnectedUsers.ConnectedUserFromUserName(NewUser.UserName)
                If ThisConnectedUser IsNot Nothing Then
                    ThisConnectedUser.Email = NewUser.Email
                    ThisConnectedUser.Phone = NewUser.Phone
                    ThisConnectedUser.PhotoFileName = NewUser.PhotoFilePath
                    ThisConnectedUser.IsBot = NewUser.IsBot
                    ThisConnectedUser.FullName = NewUser.FullName
                    ThisConnectedUser.Department = NewUser.Department
                    ThisConnectedUser.User = NewUser
                    ThisConnectedUser.Skills = MyServer.UserSkills.SkillsDescriptionFromList(NewUser.SkillsList)
                    NewUser.ConnectedUser = ThisConnectedUser
                End If
            End If
            Return NewUser
        Catch ex As Exception
            SystemError("colUsers.UpdateSingleUser", "")
            Return Nothing
        End Try
    End Function

    Public Sub AssignGroups()
        Try
            ' Every group is compared with every user. Users whose group ID matches no group keep
            ' their previous UserGroup.
            For Each kvp As KeyValuePair(Of String, clsUserGroup) In MyServer.UserGroups.Dictionary
                Dim ThisGroup = kvp.Value
                If ThisGroup IsNot Nothing Then
                    For Each User As KeyValuePair(Of String, clsUser) In Dictionary
                        If User.Value.UserGroupID = ThisGroup.GroupID Then User.Value.UserGroup = ThisGroup
                    Next
                End If
            Next
        Catch ex As Exception
            SystemError("colUsers.AssignGroups", "")
        End Try
    End Sub

    Public Sub AssignWorkPeriods()
        Try
            ' The same pairing for work periods; the loop variable holds a work period. A user
            ' with an empty ID matches no period and keeps its previous WorkPeriod.
            For Each kvp As clsWorkPeriod In MyServer.WorkPeriods.List
                For Each User As KeyValuePair(Of String, clsUser) In Dictionary
                    If User.Value.WorkPeriodID = kvp.ID Then User.Value.WorkPeriod = kvp
                Next
            Next
        Catch ex As Exception
            SystemError("colUsers.AssignWorkPeriods", "")
        End Try
    End Sub
End Class
End Namespace
