' Keeps the connected operators known to one server, keyed by connection number as text, and
' answers availability and lookup queries over them. Update takes a whole snapshot of lines and
' sends each one through UpdateClient, which creates or refreshes a clsConnectedUser and adds new
' ones through Add. Users missing from the snapshot are flagged IsRemoved and swept by
' RemoveMarkedForRemove, which also closes other-operator chats on that connection in the server's
' ChattingVisitors. Several queries compare against MyServer.MyConnectedUser, so MyServer must be
' set before they run or before UpdateClient runs. Most failures are caught, logged through
' SystemError and turned into Nothing, False or 0.
Option Strict On

Namespace SyveLor
Public Class dctConnectedUsers
  ''' <summary>
  ''' Key is the user's Connection converted to text, the same form Add, Remove and
  ''' ConnectedUserFromConnection use. Changes made directly to this public dictionary do not update
  ''' intCount.
  ''' </summary>
  Public Dictionary As New System.Collections.Concurrent.ConcurrentDictionary(Of String, clsConnectedUser)
  ''' <summary>
  ''' Incremented only on a successful TryAdd and decremented only on a successful TryRemove, with a
  ''' floor of zero; Clear resets it.
  ''' </summary>
  Private intCount As Integer
  Private ConnectedServer As clsServer

  ''' <summary>
  ''' Sets MyServer on the item before inserting it. If the connection is already present, the
  ''' existing entry is kept and Nothing is returned, but the passed item still has its MyServer
  ''' assigned.
  ''' </summary>
  Public Function Add(ByRef ThisItem As clsConnectedUser) As clsConnectedUser
    Try
      ThisItem.MyServer = MyServer
      If Dictionary.TryAdd(ThisItem.Connection.ToString, ThisItem) Then
        intCount += 1
        Return ThisItem
      Else
        Return Nothing
      End If
    Catch ex As Exception
      SystemError("colConnectedUsers.Add", "")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reports -1 instead of 0 when the counter is zero, so after one Add and one Remove this returns
  ''' -1, not 0.
  ''' </summary>
  Public ReadOnly Property Count As Integer
    Get
      Dim intReturn As Integer = intCount
      If intReturn = 0 Then intReturn = -1
      Return intReturn
    End Get
  End Property

  Public Property MyServer As clsServer
    Get
      Return ConnectedServer
    End Get
    Set(ByVal value As clsServer)
      ConnectedServer = value
    End Set
  End Property

  ''' <summary>
  ''' Default property, so the collection indexed by a department name returns this count. Only the
  ''' argument is trimmed; each user's Department is lowered but not trimmed before the comparison.
  ''' </summary>
  Default Public ReadOnly Property CountByDepartment(ByVal Department As String) As Integer
    Get
      Try
        Dim intCount As Integer
        Department = Department.ToLower.Trim
        For Each ThisUser In Dictionary
          If ThisUser.Value.Department.ToLower = Department Then
            intCount += 1
          End If
        Next
        Return intCount
      Catch ex As Exception
        SystemError("colConnectedUsers.CountByDepartment", "")
        Return 0
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Counts every user whose Status is 0, without checking chat rights as the AnyUsersOnLine family
  ''' does.
  ''' </summary>
  Public ReadOnly Property CountOnLine As Integer
    Get
      Try
        Dim intCount As Integer
        For Each ThisUser In Dictionary
          If ThisUser.Value.Status = 0 Then
            intCount += 1
          End If
        Next
        Return intCount
      Catch ex As Exception
        SystemError("colConnectedUsers.CountOnLine", "")
        Return 0
      End Try
    End Get
  End Property

  ''' <summary>
  ''' True on the first user with Status 0 who also has CanChat; And evaluates both conditions even
  ''' when Status is not 0.
  ''' </summary>
  Public ReadOnly Property AnyUsersOnLine As Boolean
    Get
      Try
        For Each ThisUser In Dictionary
          With ThisUser.Value
            If .Status = 0 And .Rights.CanChat Then
              Return True
            End If
          End With
        Next
        Return False
      Catch ex As Exception
        SystemError("colConnectedUsers.AnyUsersOnLine", "")
        Return False
      End Try
    End Get
  End Property

  ''' <summary>
  ''' The comparison with the current user's UserName is case-sensitive, so a user whose name
  ''' differs only in case is not excluded.
  ''' </summary>
  Public ReadOnly Property AnyUsersOnLineApartFromMe() As Boolean
    Get
      Try
        For Each ThisUser In Dictionary
          With ThisUser.Value
            If .UserName <> MyServer.MyConnectedUser.UserName Then
              If .Status = 0 And .Rights.CanChat Then
                Return True
              End If
            End If
          End With
        Next
        Return False
      Catch ex As Exception
        SystemError("colConnectedUsers.AnyUsersOnLine", "")
        Return False
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Because Or evaluates both sides, the current user's name is read even when ApartFromMe is
  ''' False, so a missing MyServer or MyConnectedUser ends in the catch and returns False.
  ''' </summary>
  Public ReadOnly Property AnyUsersOnLineForDepartment(ByVal Department As String,
                                                       Optional ByVal ApartFromMe As Boolean = False) As Boolean
    Get
      Try
        Department = Department.ToLower.Trim
        For Each ThisUser In Dictionary
          With ThisUser.Value
            If Not ApartFromMe Or .UserName <> MyServer.MyConnectedUser.UserName Then
              If .Department.ToLower = Department Then
                If .Status = 0 And .Rights.CanChat Then
                  Return True
                End If
              End If
            End If
          End With
        Next
        Return False
      Catch ex As Exception
        SystemError("colConnectedUsers.AnyUsersOnLineForDepartment", "")
        Return False
      End Try
    End Get
  End Property

  ''' <summary>
  ''' A blank skill name means "any skill" and delegates to the plain on-line checks. Otherwise a
  ''' user matches when one of the comma-separated entries in Skills equals the skill name, and a
  ''' user with no skills at all matches every skill. For example, Skills "Sales,Billing" with
  ''' SkillName " billing " matches, while "Sales, Billing" does not, because entries are not
  ''' trimmed.
  ''' </summary>
  Public ReadOnly Property AnyUsersOnLineForSkillName(ByVal SkillName As String,
                                                      Optional ByVal ApartFromMe As Boolean = False) As Boolean
    Get
      Try
        SkillName = SkillName.ToLower.Trim
        If SkillName.Length = 0 Then
          If Not ApartFromMe Then Return AnyUsersOnLine
          Return AnyUsersOnLineApartFromMe
        Else
          Dim lstSkillNames As New List(Of String)
          For Each ThisConnectedUser In Dictionary
            With ThisConnectedUser.Value
              If .Status = 0 And .Rights.CanChat Then
                If Not ApartFromMe Or .UserName <> MyServer.MyConnectedUser.UserName Then
                  If .Skills.Length > 0 Then
                    lstSkillNames = .Skills.Split(","c).ToList
                    For Each Skill In lstSkillNames
                      If Skill.Length > 0 Then
                        If Skill.ToLower = SkillName Then
                          Return True
                        End If
                      End If
                    Next
                  Else
                    Return True
                  End If
                End If
              End If
            End With
          Next
          Return False
        End If
      Catch ex As Exception
        SystemError("colConnectedUsers.AnyUsersOnLineForSkillName", "")
        Return False
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Index is the connection key in text form. Failures return False without logging.
  ''' </summary>
  Public Function Remove(ByVal Index As String) As Boolean
    Try
      Dim ThisUser As clsConnectedUser = Nothing
      If Dictionary.TryRemove(Index, ThisUser) Then
        intCount -= 1
        If intCount < 0 Then intCount = 0
        Return True
      Else
        Return False
      End If
    Catch
      Return False
    End Try
  End Function

  Public Sub Clear()
    Dictionary.Clear()
    intCount = 0
  End Sub

  ''' <summary>
  ''' Converts the number to text to match the key form used by Add.
  ''' </summary>
  Public ReadOnly Property ConnectedUserFromConnection(ByVal Connection As Integer) As clsConnectedUser
    Get
      Try
        Dim tmpClsConnectedUser As clsConnectedUser = Nothing
        If Dictionary.TryGetValue(Connection.ToString, tmpClsConnectedUser) Then
          Return tmpClsConnectedUser
        Else
          Return Nothing
        End If
      Catch ex As Exception
        SystemError("colConnectedUsers.ConnectedUserFromConnection", "")
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Exact, case-sensitive match on FullName. When several users share a name, the first one the
  ''' dictionary enumerates is returned, and that order is not defined.
  ''' </summary>
  Public ReadOnly Property ConnectedUserFromName(ByVal FullName As String) As clsConnectedUser
    Get
      Try
        For Each ThisUser In Dictionary
          If ThisUser.Value.FullName = FullName Then
            Return ThisUser.Value
          End If
        Next
        Return Nothing
      Catch ex As Exception
        SystemError("colConnectedUsers.ConnectedUserFromName", "")
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Unlike the FullName lookup, this ignores case using the current culture.
  ''' </summary>
  Public ReadOnly Property ConnectedUserFromUserName(ByVal UserName As String) As clsConnectedUser
    Get
      Try
        For Each ThisUser In Dictionary
          If ThisUser.Value.UserName.Equals(UserName, StringComparison.CurrentCultureIgnoreCase) Then
            Return ThisUser.Value
          End If
        Next
        Return Nothing
      Catch ex As Exception
        SystemError("colConnectedUsers.ConnectedUserFromUserName", "")
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns the first user for which clsConnectedUser.Contains reports a match, or Nothing.
  ''' </summary>
  Public ReadOnly Property Find(ByVal SearchText As String) As clsConnectedUser
    Get
      Try
        For Each ThisUser In Dictionary
          If ThisUser.Value.Contains(SearchText) Then
            Return ThisUser.Value
          End If
        Next
        Return Nothing
      Catch ex As Exception
        SystemError("colConnectedUsers.Find", "")
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Text is a full snapshot: lines are separated by Esc and fields by tab, and the first field is
  ''' the connection. Each non-empty line is applied through UpdateClient. Afterwards any user whose
  ''' connection text is absent from the snapshot is removed, so an empty Text removes every user.
  ''' </summary>
  Public Function Update(ByRef Text As String) As Boolean
    Try
      Dim _ConnectionsStillConnected As New List(Of String)

      ' Remove those not on the list
      Dim ArrayOfLines() As String = Text.Split(vbEsc)
      For intCount As Integer = 0 To ArrayOfLines.GetUpperBound(0)
        If ArrayOfLines(intCount).Length > 0 Then
          Dim ConnectionString = ArrayOfLines(intCount).Split(CChar(vbTab))(0)
          _ConnectionsStillConnected.Add(ConnectionString)
          UpdateClient(ArrayOfLines(intCount))
        End If
      Next

      For Each ThisUser In Dictionary
        ' The check compares text: the raw first field is matched against Connection.ToString,
        ' while UpdateClient parses that field into a number.
        If Not _ConnectionsStillConnected.Contains(ThisUser.Value.Connection.ToString) Then
          ThisUser.Value.IsRemoved = True
        End If
      Next

      RemoveMarkedForRemove()

      Return True
    Catch ex As Exception
      SystemError("colConnectedUsers.Update", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Marks the user and runs the shared sweep, so other-operator chats on that connection are
  ''' closed too. The returned object is no longer in the dictionary.
  ''' </summary>
  Public Function RemoveClient(ByVal Connection As String) As clsConnectedUser
    Try
      Dim ThisClient = ConnectedUserFromConnection(Connection.IntFromString)
      If Not ThisClient Is Nothing Then
        ThisClient.IsRemoved = True
        RemoveMarkedForRemove()
        Return ThisClient
      Else
        Return Nothing
      End If
    Catch ex As Exception
      SystemError("colConnectedUser.RemoveClient", "")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Expects at least 15 tab-separated fields. A shorter line throws at the first missing index and
  ''' is caught by the outer handler, so a new client is not added, but an existing client keeps the
  ''' fields already copied.
  ''' </summary>
  Public Function UpdateClient(ByVal Line As String) As clsConnectedUser
    Try
      Dim ValuesArray() As String = Line.Split(CChar(vbTab))

      Dim ThisConnection = ValuesArray(0).IntFromString
      ' Check if there is a connection for this, 
      Dim ThisClient = ConnectedUserFromConnection(ThisConnection)
      ' If not create one

      Dim blnAddClientFlag As Boolean

      If ThisClient Is Nothing Then
        ThisClient = New clsConnectedUser
        ThisClient.Connection = ThisConnection
        blnAddClientFlag = True
      Else
        blnAddClientFlag = False
      End If

      ' The first field fills both Connection, for new clients, and OperatorId.
      ThisClient.OperatorId = ValuesArray(0).IntFromString
      ThisClient.IP = ValuesArray(1)
      ThisClient.FullName = ValuesArray(2)
      ThisClient.Department = ValuesArray(3)
      ThisClient.Status = ValuesArray(4).IntFromString
      ThisClient.Language = ValuesArray(5)
      ThisClient.UserName = ValuesArray(6)
      ThisClient.CurrentChats = ValuesArray(7).IntFromString
      ThisClient.MaxChats = ValuesArray(8).IntFromString
      ThisClient.Rights.Flags = ValuesArray(9)
      ThisClient.Skills = ValuesArray(10)
      ThisClient.UserGroup = ValuesArray(11)
      ThisClient.StatusDescription = ValuesArray(12)
      ThisClient.ClientPlatform = ValuesArray(13)
      ThisClient.ClientVersion = ValuesArray(14)
      ' The optional trailing fields are guarded separately so that a bad value there does not
      ' discard the fields already read.
      Try
        ' Items added from version 17
        If ValuesArray.Count > 15 Then ThisClient.Rights.Supervisor = ValuesArray(15).BoolFromString
        If ValuesArray.Count > 16 Then ThisClient.Rights.Admin = ValuesArray(16).BoolFromString
        If ValuesArray.Count > 17 Then ThisClient.Email = ValuesArray(17)  ' Starting 8.7.101
        If ValuesArray.Count > 18 Then ThisClient.Rights.TeamLeader = ValuesArray(18).BoolFromString  ' Starting 8.7.402
      Catch
      End Try

      ' Clearing the flag means a client that appears in a new snapshot survives the sweep in
      ' Update.
      ThisClient.IsRemoved = False

      ' Because this is now sent from the server, older servers might still send the original ClientType
      If ThisClient.ClientPlatform.Length = 0 Then ThisClient.ClientPlatform = "Win"

      ' Has the app controlling person changed his status?
      If ThisClient.Connection = MyServer.MyConnectedUser.MyConnection Then
        If MyServer.MyConnectedUser.MyStatus <> ThisClient.Status Or
         MyServer.MyConnectedUser.MyStatusDescription <> ThisClient.StatusDescription Then
          MyServer.MyConnectedUser.MyStatus = ThisClient.Status
          MyServer.MyConnectedUser.MyStatusDescription = ThisClient.StatusDescription
        End If
      End If

      ' Check whether we can find the user for this
      ThisClient.User = MyServer.Users.UserForUsername(ThisClient.UserName)
      ' Email and Phone from the user record only fill values that are blank, and the link is made
      ' both ways through User.ConnectedUser.
      If Not ThisClient.User Is Nothing Then
        If ThisClient.Email.Length = 0 Then ThisClient.Email = ThisClient.User.Email
        If ThisClient.Phone.Length = 0 Then ThisClient.Phone = ThisClient.User.Phone
        ThisClient.User.ConnectedUser = ThisClient
        ThisClient.IsBot = ThisClient.User.IsBot
      End If

      If ThisClient.Email.Length = 0 AndAlso (ThisClient.UserName.IndexOf("@") <> -1 And ThisClient.UserName.IndexOf(".") <> -1) Then
        ThisClient.Email = ThisClient.UserName
      End If

      ' Adding happens last so the entry joins the dictionary fully populated; Add then sets its
      ' MyServer.
      If blnAddClientFlag Then
        Add(ThisClient)
      End If

      Return ThisClient
    Catch ex As Exception
      SystemError("clsConnectedUsers.UpdateClient", "")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Spaces become commas before lowercasing, and each name is followed by a comma, so "Front Desk"
  ''' adds "front,desk,". The result always ends with a comma unless the collection is empty.
  ''' </summary>
  Public ReadOnly Property AllNamesCommaSeparated As String
    Get
      Dim tmpString As New System.Text.StringBuilder
      Dim tmpFullName As String

      For Each ThisUser In Dictionary
        tmpFullName = ThisUser.Value.FullName.Replace(" ", ",")
        tmpFullName = tmpFullName.ToLower.Trim
        tmpString.Append(tmpFullName & ",")
      Next
      Return tmpString.ToString
    End Get
  End Property

  ''' <summary>
  ''' Handles one flagged user at a time: it closes that user's chats, removes it and rescans from
  ''' the start. It stops if Remove fails, because otherwise FindForRemove would keep returning the
  ''' same user.
  ''' </summary>
  Private Sub RemoveMarkedForRemove()
    Try
      Dim RemoveUser = FindForRemove()
      If Not RemoveUser Is Nothing Then
        Do
          CloseChatsForRemovedUser(RemoveUser)
          If Remove(RemoveUser.Connection.ToString) Then
            RemoveUser = FindForRemove()
          Else
            RemoveUser = Nothing
          End If
        Loop Until RemoveUser Is Nothing
      End If
    Catch
      SystemError("colConnectedUsers.RemoveMarkedForRemove", "")
    End Try
  End Sub

  ''' <summary>
  ''' Only entries flagged IsOtherOperator on the same connection are marked, and the visitor sweep
  ''' runs once, only if at least one entry was marked.
  ''' </summary>
  Private Sub CloseChatsForRemovedUser(ByVal ThisUser As clsConnectedUser)
    Try
      Dim blnFound As Boolean
      For Each kvp In MyServer.ChattingVisitors.Dictionary
        Dim ThisChat = kvp.Value
        If Not ThisChat Is Nothing Then
          If ThisChat.IsOtherOperator Then
            If ThisChat.Connection = ThisUser.Connection Then
              ThisChat.IsRemoved = True
              blnFound = True
            End If
          End If
        End If
      Next
      If blnFound Then
        MyServer.ChattingVisitors.RemoveMarkedForRemove(Nothing)
      End If
    Catch
      SystemError("colConnectedUsers.CloseChatsForRemovedUser", "")
    End Try
  End Sub

  ''' <summary>
  ''' Returns the first flagged user in enumeration order, or Nothing when none are flagged.
  ''' </summary>
  Private Function FindForRemove() As clsConnectedUser
    Try
      For Each ThisUser In Dictionary
        If ThisUser.Value.IsRemoved Then
          Return ThisUser.Value
        End If
      Next
      Return Nothing
    Catch ex As Exception
      SystemError("colConnectedUsers.FindForRemove", "")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Requires both flags on the same user, and any exception returns False without logging.
  ''' </summary>
  Public ReadOnly Property SomeWaitingForMe() As Boolean
    Get
      Try
        For Each ThisUser In Dictionary
          With ThisUser.Value
            If .IsWaitingForResponseFromMe And .IsChattingToMe Then
              Return True
            End If
          End With
        Next
        Return False
      Catch
        Return False
      End Try
    End Get
  End Property

End Class
End Namespace
