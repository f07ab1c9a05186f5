' Models one skill as a node in a tree, linked through Parent and Children, together with counts
' of the connected users who hold it. RefreshUserCounts fills the four counters from the
' connected-user dictionary. The NameAndCounts, NameAndCountsDetailed and CountsDetailed
' properties only read those counters, so refresh must come first or they show stale numbers.
' Contains and ContainsChildrenContains filter skills by typed text, and CompareTo lets lists of
' skills sort by numeric ID.
Namespace SyveLor
    Public Class clsSkill
        Implements IComparable(Of clsSkill)
        Public ID As String = ""
        Public ParentID As String = ""
        Public Name As String = ""
        Public SiteKeys As String = ""
        Public Description As String = ""
        Public Keywords As String = ""
        Public CreatedByUser As String = ""
        Public HasChildren As Boolean
        Public Children As New List(Of clsSkill)
        Public Parent As clsSkill
        Public NodeAdded As Boolean
        Public IsRoot As Boolean
        Public IsNew As Boolean
        Public IsEdited As Boolean
        Public IsBeingEdited As Boolean
        Public IsExpanded As Boolean = True
        ''' <summary>
        ''' When everyone connected is busy, the name shows the busy label instead of a count. For
        ''' example, 3 connected with 3 busy gives "Name (busy)", while 3 connected with 1 busy
        ''' gives "Name (2)".
        ''' </summary>
        Public ReadOnly Property NameAndCounts As String
            Get
                Try
                    If UsersConnected > 0 Then
                        If UsersBusy = UsersConnected Then Return Name & " (" & TextStrings.StatusBusy & ")"
                        Return Name & " (" & UsersOnLine.ToString & ")"
                    Else
                        Return Name
                    End If
                Catch ex As Exception
                    Return Name
                End Try
            End Get
        End Property
        Public ReadOnly Property NameAndCountsDetailed As String
            Get
                If UsersConnected > 0 Then
                    Return Name & " (" & UsersOnLine.ToString & " " & TextStrings.StatusOnline & ", " & UsersBusy.ToString & " " & TextStrings.StatusBusy & ")"
                Else
                    Return Name & " (" & TextStrings.StatusOffline & ")"
                End If
            End Get
        End Property
        Public ReadOnly Property CountsDetailed As String
            Get
                If UsersConnected > 0 Then
                    Return UsersOnLine.ToString & " " & TextStrings.StatusOnline & ", " & UsersBusy.ToString & " " & TextStrings.StatusBusy
                Else
                    Return TextStrings.StatusOffline
                End If
            End Get
        End Property
        Public UsersConnected As Integer
        Public UsersOnLine As Integer
        Public UsersBusy As Integer
        Public UsersMaxChatsTotal As Integer
        ''' <summary>
        ''' All four counters are zeroed first, so repeated calls recount from scratch instead of
        ''' accumulating. If an exception occurs partway through, it is swallowed and the counts
        ''' stay partial.
        ''' </summary>
        Public Sub RefreshUserCounts(U As dctConnectedUsers)
            Dim UO As clsConnectedUser
            Try
                UsersConnected = 0
                UsersOnLine = 0
                UsersBusy = 0
                UsersMaxChatsTotal = 0
                For Each kvp As KeyValuePair(Of String, clsConnectedUser) In U.Dictionary
                    UO = kvp.Value
                    ' A user is counted only if they have chat rights and a User object, and are
                    ' not the server's own account. The account name check ignores case.
                    If UO.Rights.CanChat AndAlso UO.User IsNot Nothing And UO.UserName.ToLower <> ThisServer.VelraRioServerUserName.ToLower Then
                        If UO.User.HasSkill(Me) Then
                            UsersConnected += 1
                            ' MaxChats is summed for every matching user, whether online or busy.
                            UsersMaxChatsTotal += UO.MaxChats
                            ' Any status other than OnLine counts as busy, so UsersOnLine plus
                            ' UsersBusy always equals UsersConnected.
                            If UO.Status = clsServer.opStatus.OnLine Then
                                UsersOnLine += 1
                            Else
                                UsersBusy += 1
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub
        Public ReadOnly Property Contains(EnteredText As String) As Boolean
            Get
                Dim iLen As Integer
                ' Empty text matches every skill.
                If EnteredText.Length = 0 Then Return True
                iLen = EnteredText.Length
                ' This is a case-insensitive prefix test, so "sal" matches "Sales" but not
                ' "Presales".
                If iLen > 0 AndAlso Name.Length >= iLen AndAlso String.Equals(Mid(Name, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Checks if skill name or children contain / start with EnteredText
        ''' </summary>
        ''' <param name="SearchTerm"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ContainsChildrenContains(SearchTerm As String) As Boolean
            Get
                ' An empty search term matches every skill.
                If SearchTerm.Length = 0 Then Return True
                ' allow comma separated search terms
                Dim SearchList As List(Of String) = SearchTerm.Split(CType(",", Char())).ToList
                For Each One As String In SearchList
                    If One.Length > 0 Then
                        If Name.IndexOf(One, StringComparison.OrdinalIgnoreCase) <> -1 Then
                            Return True
                        End If
                        ' Only direct children are checked, not grandchildren, and matching is
                        ' substring anywhere in the name, not prefix.
                        If HasChildren Then
                            For Each skl As clsSkill In Children
                                If skl.Name.IndexOf(One, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                    Return True
                                End If
                            Next
                        End If
                    End If
                Next
                Return False
            End Get
        End Property
        ''' <summary>
        ''' So lists of skills can be sorted by ID
        ''' </summary>
        ''' <param name="other">Other skill to compare</param>
        ''' <returns>int</returns>
        ''' <remarks></remarks>
        Public Function CompareTo(ByVal other As clsSkill) As Integer Implements IComparable(Of clsSkill).CompareTo
            Try
                ' Identical ID strings return 0 without any numeric conversion.
                If Me.ID = other.ID Then Return 0
                ' convert to ints for greater/lesser so they sort the same for IDs > 9, but thats just to be safe. 
                ' 10000000 referenced as 2000000 would be "greater" if using alpha order. 
                If CInt(Me.ID) > CInt(other.ID) Then Return 1
                ' The comparison is numeric, so "10" against "9" gives 1, where alphabetic order
                ' would put "10" first.
                Return -1
            Catch ex As Exception
                ' A non-numeric ID makes CInt throw, and the pair is then reported and treated as
                ' equal.
                SystemError("clsSkill.CompareTo", "")
                Return 0
            End Try
        End Function
    End Class
End Namespace
