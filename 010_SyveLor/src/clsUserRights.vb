' Keeps the live state of connected operators: a dictionary of departments whose flags are
' recomputed from the connected-user list, the per-user record with its skill, search and
' chat-count logic, and the rights set each user carries. Update, UpdateForUsers and
' UpdateForSingleUser create a department entry whenever a user names a department not yet keyed.
' Only Remove or Clear drops an entry. Update must run after the connected-user list changes,
' because SomeOnline and SomeConnected on each department, and the collection-wide SomeOnline,
' hold whatever the last Update left. Each clsConnectedUser owns a clsUserRights and may point at
' its server, whose chatting visitors give its chat count.
Namespace SyveLor
Public Class dctConnectedUserDepartments

    ''' <summary>
    ''' Keyed by department name with the default ordinal, case-sensitive string comparer, so Sales
    ''' and sales become two separate entries.
    ''' </summary>
    Public Dictionary As New Concurrent.ConcurrentDictionary(Of String, clsConnectedUserDepartment)

    Public Sub Update(ByRef Users As dctConnectedUsers)
        Try
            Dim CurrentUser As clsConnectedUser
            Dim ThisDepartment As clsConnectedUserDepartment
            ' Clears both flags on every known department first, so a department with no connected
            ' user left ends the pass with both flags False instead of keeping values from an
            ' earlier pass.
            For Each Dept In Dictionary
                Dept.Value.SomeOnline = False
                Dept.Value.SomeConnected = False
            Next
            For Each Usr In Users.Dictionary
                CurrentUser = Usr.Value
                If CurrentUser IsNot Nothing Then
                    If CurrentUser.Department.Length > 0 Then
                        ' Goes through the default DepartmentForName property, which yields
                        ' Nothing for an unknown name, so a new department is created and keyed
                        ' under this user's own spelling.
                        ThisDepartment = Me(CurrentUser.Department)
                        If ThisDepartment Is Nothing Then
                            ThisDepartment = New clsConnectedUserDepartment
                            ThisDepartment.DepartmentName = CurrentUser.Department
                            Dictionary.TryAdd(ThisDepartment.DepartmentName, ThisDepartment)
                        End If
                        ' Asked once for each user rather than once for each department, so a
                        ' department with three users is queried three times with the same
                        ' arguments. SomeConnected needs no query, because this user's presence
                        ' proves it.
                        ThisDepartment.SomeOnline = Users.AnyUsersOnLineForDepartment(ThisDepartment.DepartmentName, False)
                        ThisDepartment.SomeConnected = True
                    End If
                End If
            Next
        Catch ex As Exception
            SystemError("colConnectedUserDepartments.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only makes sure each department named in the full user list has an entry. Unlike Update it
    ''' leaves every flag alone, so new entries keep their defaults.
    ''' </summary>
    Public Sub UpdateForUsers(ByVal Users As dctUsers)
        Try
            Dim CurrentUser As clsUser
            Dim ThisDepartment As clsConnectedUserDepartment
            For Each Usr In Users.Dictionary
                CurrentUser = Usr.Value
                If CurrentUser IsNot Nothing Then
                    If CurrentUser.Department.Length > 0 Then
                        ThisDepartment = Me(CurrentUser.Department)
                        If ThisDepartment Is Nothing Then
                            ThisDepartment = New clsConnectedUserDepartment
                            ThisDepartment.DepartmentName = CurrentUser.Department
                            Dictionary.TryAdd(ThisDepartment.DepartmentName, ThisDepartment)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            SystemError("colConnectedUserDepartments.UpdateForUsers", "")
        End Try
    End Sub

    ''' <summary>
    ''' Single-user form of UpdateForUsers. A null user or an empty department does nothing.
    ''' </summary>
    Public Sub UpdateForSingleUser(ByVal ThisUser As clsUser)
        Try
            If ThisUser IsNot Nothing Then
                If ThisUser.Department.Length > 0 Then
                    Dim ThisDepartment As clsConnectedUserDepartment
                    ThisDepartment = Me(ThisUser.Department)
                    If ThisDepartment Is Nothing Then
                        ThisDepartment = New clsConnectedUserDepartment
                        ThisDepartment.DepartmentName = ThisUser.Department
                        Dictionary.TryAdd(ThisDepartment.DepartmentName, ThisDepartment)
                    End If
                End If
            End If
        Catch ex As Exception
            SystemError("colConnectedUserDepartments.UpdateForSingleUser", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds only under a name not yet present. When the name is taken, the stored entry stays and
    ''' the argument is still returned, so a returned item does not prove it was stored. Nothing
    ''' comes back only on an exception, such as a null name.
    ''' </summary>
    Public Function Add(ByRef ThisItem As clsConnectedUserDepartment) As clsConnectedUserDepartment
        Try
            If Not Dictionary.ContainsKey(ThisItem.DepartmentName) Then
                Dictionary.TryAdd(ThisItem.DepartmentName, ThisItem)
            End If
            Return ThisItem
        Catch ex As Exception
            SystemError("colConnectedUserDepartments.Add", "")
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Count = Dictionary.Count
            ' An empty dictionary reports -1, not 0, so a test for zero never sees an empty
            ' collection.
            If Count = 0 Then Count = -1
        End Get
    End Property

    Public Function Remove(ByVal DepartmentName As String) As Boolean
        Try
            Dim Dep As clsConnectedUserDepartment = Nothing
            ' TryRemove gives False when the name is not keyed. An exception, such as a null name,
            ' also gives False.
            Remove = Dictionary.TryRemove(DepartmentName, Dep)
        Catch ex As Exception
            Remove = False
        End Try
    End Function

    Public Sub Clear()
        Dictionary.Clear()
    End Sub

    Default Public ReadOnly Property DepartmentForName(ByVal DepartmentName As String) As clsConnectedUserDepartment
        Get
            Try
                ' A missing name and a null key, which makes ContainsKey throw, both give Nothing.
                ' That Nothing is what the Update methods test before creating a department.
                If Dictionary.ContainsKey(DepartmentName) Then
                    Return Dictionary(DepartmentName)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property SomeOnline As Boolean
        Get
            Try
                ' Reads only the flags stored by the last Update, so the result is True when any
                ' department had an online user at that time. An empty collection gives False.
                For Each kvp In Dictionary
                    If kvp.Value.SomeOnline Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property Find(ByVal SearchText As String) As clsConnectedUserDepartment
        Get
            Try
                ' Returns the first department whose own Contains accepts the text. A
                ' ConcurrentDictionary has no fixed enumeration order, so when several departments
                ' match, which one comes back can vary.
                For Each kvp As KeyValuePair(Of String, clsConnectedUserDepartment) In Dictionary
                    If kvp.Value.Contains(SearchText) Then
                        Return kvp.Value
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                SystemError("colConnectedUserDepartments.Find", "")
                Return Nothing
            End Try
        End Get
    End Property

End Class
''' <summary>
''' The debugger shows user name, client platform and version, and the department-and-skills text
''' for each instance.
''' </summary>
<DebuggerDisplay("{UserName} {ClientPlatform} {ClientVersion} {DepartmentAndSkills}")>
Public Class clsConnectedUser
    Public Connection As Integer
    Public CurrentChats As Integer
    Public Department As String = ""
    Public Email As String = ""
    Public Phone As String = ""
    Public FullName As String = ""
    Public IP As String = ""
    Public IsDirty As Boolean
    Public IsNew As Boolean
    Public Language As String = ""
    Public MaxChats As Integer
    Public OperatorId As Integer
    ''' <summary>
    ''' Each connected user gets its own rights object at construction.
    ''' </summary>
    Public Rights As New clsUserRights
    Public Status As Integer
    Public StatusDescription As String = ""
    Public UserGroup As String = ""
    Public UserName As String = ""
    Public ClientPlatform As String = "Win"
    Public ClientVersion As String = ""
    Public IsRemoved As Boolean
    Public IsBot As Boolean
    Public IsChattingToMe As Boolean
    Public IsWaitingForResponseFromMe As Boolean
    Public IsTyping As Boolean
    ''' <summary>
    ''' Set to the local time when the object is constructed.
    ''' </summary>
    Public ConnectedDate As Date = Now
    Public Domains As String = ""
    Public PhotoFileName As String = ""
    Public User As clsUser

    Private strInitials As String = ""
    Private strSkills As String = ""
    ''' <summary>
    ''' Server this operator is connected to. CurrentChatsCount walks its chatting visitors and
    ''' gives 0 while it is Nothing.
    ''' </summary>
    Private ConnectedServer As clsServer

    ''' <summary>
    ''' Split of Skills built on first use and cached for HasSkill. The Skills setter discards it
    ''' whenever the text changes.
    ''' </summary>
    Private strSkillsList As List(Of String)

    Public Property MyServer As clsServer
        Get
            Return ConnectedServer
        End Get
        Set(value As clsServer)
            ConnectedServer = value
        End Set
    End Property

    Public Property Skills As String
        Get
            Return strSkills
        End Get
        Set(value As String)
            ' Only a real change drops the cached list, so assigning the same text again keeps it.
            If value <> strSkills Then
                strSkills = value
                strSkillsList = Nothing
            End If
        End Set
    End Property

    Default ReadOnly Property HasSkill(ByVal SkillName As String) As Boolean
        Get
            Try
                ' An operator with no skills at all counts as holding every skill.
                If Skills.Length = 0 Then Return True
                If strSkillsList Is Nothing Then
                    strSkillsList = New List(Of String)
                    ' Split keeps blanks and padding around commas, so Sales, Billing gives Sales
                    ' and a space-led Billing. The loop below trims and lowercases both sides, so
                    ' HasSkill(" billing ") is True.
                    strSkillsList = Skills.Split(CType(",", Char)).ToList
                End If
                SkillName = SkillName.ToLower.Trim
                For Each Skill As String In strSkillsList
                    '7.0.6 fix for blank skill
                    If Skill.Length > 0 Then
                        If Skill.ToLower.Trim = SkillName Then
                            Return True
                        End If
                    End If
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ReadOnly Property HasAnySkills(ByVal SkillNames As String) As Boolean
        Get
            Try
                If Skills.Length = 0 OrElse SkillNames.Length = 0 Then Return True
                ' With no comma on either side, one trimmed, case-blind comparison decides without
                ' splitting. For example, Skills Sales and SkillNames " sales" give True.
                If Skills.IndexOf(",") = -1 And SkillNames.IndexOf(",") = -1 Then
                    If SkillNames.Trim.ToLower = Skills.Trim.ToLower Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                ' Otherwise each non-blank name goes through HasSkill, and the first one held
                ' gives True. A list of only blanks, such as ",,", gives False.
                Dim SkillList As List(Of String) = SkillNames.Split(CType(",", Char)).ToList
                For Each Skill As String In SkillList
                    '7.0.6 fix for blank skill
                    If Skill.Length > 0 Then
                        If HasSkill(Skill) Then
                            Return True
                        End If
                    End If
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ReadOnly Property HasAllSkills(ByVal SkillNames As String) As Boolean
        Get
            Try
                If Skills.Length = 0 OrElse SkillNames.Length = 0 Then Return True
                ' Same single-name shortcut as HasAnySkills.
                If Skills.IndexOf(",") = -1 And SkillNames.IndexOf(",") = -1 Then
                    If SkillNames.Trim.ToLower = Skills.Trim.ToLower Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                ' Every non-blank name must pass HasSkill, and blank entries are skipped, so ",,"
                ' gives True. For example, Skills Sales,Billing against SkillNames Sales,Support
                ' fails on Support.
                Dim SkillList As List(Of String) = SkillNames.Split(CType(",", Char)).ToList
                For Each Skill As String In SkillList
                    '7.0.6 fix for blank skill
                    If Skill.Length > 0 Then
                        If Not HasSkill(Skill) Then
                            Return False
                        End If
                    End If
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ReadOnly Property DepartmentAndSkills() As String
        Get
            Try
                Dim Line As String = ""
                ' Department Support with Skills French,German gives Support (French,German). With
                ' no department the result is just the skills, and with neither it is an empty
                ' string.
                If Department.Length > 0 Then
                    Line = Department
                End If
                If Skills.Length > 0 Then
                    If Line.Length > 0 Then
                        Line = Line & " (" & Skills & ")"
                    Else
                        Line = Skills
                    End If
                End If
                Return Line
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ReadOnly Property Contains(ByVal EnteredText As String, Optional ByVal DontCheckUser As Boolean = False) As Boolean
        Get
            Try
                ' Empty text matches everyone.
                If EnteredText.Length = 0 Then Return True
                Dim TestLen As Integer = EnteredText.Length
                If TestLen > 0 Then
                    ' Name, department, email and user name must start with the text, ignoring
                    ' case, while Skills may contain it anywhere. For example, FullName Anna Berg
                    ' matches an but not berg, unless another field matches.
                    If FullName.Length >= TestLen AndAlso String.Equals(Mid(FullName, 1, TestLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If Department.Length >= TestLen AndAlso String.Equals(Mid(Department, 1, TestLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If Skills.Length >= TestLen AndAlso Skills.IndexOf(EnteredText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If
                    If Email.Length >= TestLen AndAlso String.Equals(Mid(Email, 1, TestLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If UserName.Length >= TestLen AndAlso String.Equals(Mid(UserName, 1, TestLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    ' When none of the user's own fields matched, the linked clsUser decides,
                    ' unless the caller passes DontCheckUser.
                    If DontCheckUser = False AndAlso User IsNot Nothing Then
                        Return User.Contains(EnteredText)
                    End If
                End If
                Return False
            Catch
                ' Any exception, for instance from null text, makes the entry count as a match.
                Return True
            End Try
        End Get
    End Property

    ReadOnly Property CurrentChatsCount As Integer
        Get
            Try
                Dim ChatCount As Integer
                ' Counts visitors on this operator's server that talk over this operator's
                ' Connection number and whose chat is active, not marked as another operator's and
                ' not monitored by me. The count comes from the server's live list, not from the
                ' stored CurrentChats field.
                If ConnectedServer IsNot Nothing Then
                    For Each kvpVisitor In ConnectedServer.ChattingVisitors.Dictionary
                        Dim NextVisitor As clsChattingVisitor = kvpVisitor.Value
                        If NextVisitor IsNot Nothing Then
                            If NextVisitor.TalkingToConnection = Connection Then 'is this visitor talking to this operator
                                If NextVisitor.Chat.IsActive = True And NextVisitor.Chat.IsOtherOperator = False And NextVisitor.Chat.IsMonitoredByMe = False Then
                                    ChatCount += 1
                                End If
                            End If
                        End If
                    Next
                End If
                Return ChatCount
            Catch ex As Exception
                SystemError("clsConnectedUser.CurrentChatsCount", "")
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return StatusTextOf(Status)
        End Get
    End Property

    ''' <summary>
    ''' Maps status codes 0 to 4 to the online, busy, BRB, away and offline texts. Any other code
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function StatusTextOf(Status As Integer) As String
        Select Case Status
            Case 0
                Return TextStrings.StatusOnline
            Case 1
                Return TextStrings.StatusBusy
            Case 2
                Return TextStrings.StatusBRB
            Case 3
                Return TextStrings.StatusAway
            Case 4
                Return TextStrings.StatusOffline
            Case Else
                Return ""
        End Select
    End Function

    ReadOnly Property Initials As String
        Get
            ' Built on the first read and then kept. It holds up to three letters, each the first
            ' character of a space-separated word, taken only when that character is a letter. For
            ' example, Anna van der Berg gives AVD, and Anna 2nd Berg gives AB.
            If strInitials.Length = 0 Then
                Dim Names As String() = FullName.Split(" "c)
                For i As Integer = 0 To Names.Count - 1
                    If Names(i).Length > 0 Then
                        Dim Initial As String = Mid(Names(i), 1, 1).ToUpper
                        If Char.IsLetter(GetChar(Initial, 1)) AndAlso strInitials.Length < 3 Then
                            strInitials &= Initial
                        End If
                    End If
                Next
            End If
            Return strInitials
        End Get
    End Property

    ReadOnly Property FirstName As String
        Get
            ' IndexOf counts from zero and Mid from one, so taking SpacePos characters yields
            ' exactly the text before the first space. For example, Anna Berg has SpacePos 4 and
            ' gives Anna. A name with no space, or one starting with a space, is returned whole.
            Dim SpacePos As Integer = FullName.IndexOf(" ")
            If SpacePos > 0 Then
                Return Mid(FullName, 1, SpacePos).Trim
            Else
                Return FullName
            End If
        End Get
    End Property

End Class

''' <summary>
''' What an operator, user or user group may do. Admin, Supervisor and TeamLeader arrive in fields
''' of their own; the other rights arrive together as Flags.
''' </summary>
Public Class clsUserRights
    Public Admin As Boolean
    Public SuperAdmin As Boolean
    Public Supervisor As Boolean
    Public TeamLeader As Boolean
    Public CanChat As Boolean
    Public CanOperatorChatStore As Boolean
    Public CanChangeName As Boolean
    Public CanEditLocalSettings As Boolean
    Public CanEditProperties As Boolean
    Public CanRespondToMissedChats As Boolean
    Public CanSaveSettings As Boolean
    Public CanTrain As Boolean
    Public CanViewReports As Boolean
    Public CanSeeOtherDepts As Boolean
    Public Invisible As Boolean

    ''' <summary>
    ''' One Y/N character a right, in this fixed order: SuperAdmin, CanChat, CanOperatorChatStore,
    ''' CanChangeName, CanEditLocalSettings, CanEditProperties, CanRespondToMissedChats,
    ''' CanSaveSettings, CanTrain, CanViewReports, CanSeeOtherDepts, Invisible. This is the text of
    ''' @RIGHTS and the rights field of the user, group and connected-user lists, and what a user's
    ''' INI writes back. A right past the end of a shorter string is not granted.
    ''' </summary>
    Property Flags() As String
        Get
            ' Joins the twelve rights, one character each, in the documented order.
            Return YorNFromBool(SuperAdmin) & YorNFromBool(CanChat) & YorNFromBool(CanOperatorChatStore) & YorNFromBool(CanChangeName) &
                YorNFromBool(CanEditLocalSettings) & YorNFromBool(CanEditProperties) & YorNFromBool(CanRespondToMissedChats) &
                YorNFromBool(CanSaveSettings) & YorNFromBool(CanTrain) & YorNFromBool(CanViewReports) & YorNFromBool(CanSeeOtherDepts) & YorNFromBool(Invisible)
        End Get
        Set(ByVal Value As String)
            ' Mid counts from one, so character 1 feeds SuperAdmin and character 12 feeds
            ' Invisible. Characters past the twelfth are ignored, and Admin, Supervisor and
            ' TeamLeader keep their values.
            SuperAdmin = BoolFromString(Mid(Value, 1, 1))
            CanChat = BoolFromString(Mid(Value, 2, 1))
            CanOperatorChatStore = BoolFromString(Mid(Value, 3, 1))
            CanChangeName = BoolFromString(Mid(Value, 4, 1))
            CanEditLocalSettings = BoolFromString(Mid(Value, 5, 1))
            CanEditProperties = BoolFromString(Mid(Value, 6, 1))
            CanRespondToMissedChats = BoolFromString(Mid(Value, 7, 1))
            CanSaveSettings = BoolFromString(Mid(Value, 8, 1))
            CanTrain = BoolFromString(Mid(Value, 9, 1))
            CanViewReports = BoolFromString(Mid(Value, 10, 1))
            CanSeeOtherDepts = BoolFromString(Mid(Value, 11, 1))
            Invisible = BoolFromString(Mid(Value, 12, 1))
        End Set
    End Property
End Class
End Namespace
