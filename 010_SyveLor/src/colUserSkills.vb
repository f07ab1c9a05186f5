' Holds a tree of skills keyed by ID and rebuilds it wholesale from one of two inputs:
' Chr(27)-separated, tab-delimited text (Update) or repeated XML elements (UpdateFromXML). Both
' loaders clear the collection and stage parsed skills in tList, then call FinaliseSkills.
' FinaliseSkills ensures a root with ID "0" exists, links parents and children, sorts the list,
' copies it into the dictionary and empties the staging list. Lookups by ID, by name, by a
' comma-separated ID list, and as a breadcrumb path all read only the dictionary, so they reflect
' the most recent finalise. Received becomes True after a load completes without an exception.
Namespace SyveLor
Public Class colUserSkills
    Public Root As clsSkill
    ''' <summary>
    ''' Filled only by FinaliseSkills through Add, keyed by skill ID; a later skill whose ID is
    ''' already present is ignored.
    ''' </summary>
    Public Dictionary As Concurrent.ConcurrentDictionary(Of String, clsSkill)
    Public IDsToDelete As New List(Of String)
    Public Received As Boolean
    ''' <summary>
    ''' Staging list that holds parsed skills between a loader and FinaliseSkills, which empties it
    ''' after copying to Dictionary.
    ''' </summary>
    Private ReadOnly tList As List(Of clsSkill)

    Public Sub New()
        Try
            Dictionary = New Concurrent.ConcurrentDictionary(Of String, clsSkill)
            tList = New List(Of clsSkill)
            Exit Sub
        Catch
            SystemError("colUserSkills.New", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for an ID that is already stored, so after sorting, the first skill with a
    ''' given ID wins.
    ''' </summary>
    Private Function Add(ByRef ThisSkill As clsSkill) As clsSkill
        Try
            If Me.Dictionary.ContainsKey(ThisSkill.ID) Then Return Nothing
            If Dictionary.TryAdd(ThisSkill.ID, ThisSkill) Then
                Return ThisSkill
            Else
                Return Nothing
            End If
        Catch
            SystemError("colUserSkills.Add", "")
            Return Nothing
        End Try
    End Function

    Public Sub Clear()
        ' Resume Next lets tList still be cleared if the dictionary clear fails. Root is left as
        ' it was until a loader replaces it.
        On Error Resume Next
        Me.Dictionary.Clear()
        tList.Clear()
    End Sub

    Public Sub Update(ByRef Text As String)
        'Skills are sent in tab coded text lines, Chr(27) between them.
        'ID,ParentID,Name,Description,CreatedByUserID,ModifiedLUN,Keywords,SiteKeys
        'Rebuild dictionary
        Try
            ' Clearing first makes each load replace the collection rather than merge into it.
            Me.Clear()

            'First skill in list should be root - but may have been deleted by curr user (admin) so disregard
            If Text.Length = 0 Then
                Dim S As New clsSkill
                S.ID = "0"
                S.Name = "Skills"
                S.IsRoot = True
                tList.Add(S)
                Root = S
                FinaliseSkills()
                Received = True
                Exit Sub
            End If

            ' Each non-empty record needs at least eight tab fields because a(7) is read. A
            ' shorter record throws, which is caught below and leaves the collection cleared and
            ' Received unchanged. Field a(5) is not used.
            Dim lines As List(Of String) = Text.Split(vbEsc).ToList
            Dim a() As String
            For Each e As String In lines

                If e.Length > 0 Then
                    a = e.Split(vbTab)
                    Dim S As New clsSkill
                    S.ID = a(0)
                    S.ParentID = a(1)
                    S.Name = a(2).DecodeTabsAndLF
                    S.Description = a(3).DecodeTabsAndLF
                    S.CreatedByUser = a(4)
                    S.Keywords = a(6)
                    S.SiteKeys = a(7)
                    ' Records with ID "-1" are dropped before staging.
                    If S.ID <> "-1" Then
                        tList.Add(S)
                        If S.ID = "0" Then
                            Root = S
                            ' The root record is renamed "Skills" when it is named "Root" or has
                            ' no name.
                            If S.Name = "Root" Or S.Name.Length = 0 Then S.Name = "Skills"
                            S.IsRoot = True
                        End If
                    End If
                End If
            Next
            FinaliseSkills()
            Received = True
        Catch
            SystemError("colUserSkills.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of stored skills after finalising, or 0 on error. The
    ''' "&lt;clsSkillInfo&gt;" marker selects the element tag and the tag that carries the site
    ''' keys.
    ''' </summary>
    Public Function UpdateFromXML(ByRef Data As String) As Integer
        Try
            Dim dctx As New clsXML
            Dim ltx As New clsXML
            dctx.LineTerminator = vbCrLf
            dctx.XML = Data
            ltx.LineTerminator = vbCrLf
            Dim XML, Description, Keywords, SiteIDs, SkillID As String
            Dim SkillName, ParentSkillID, CreatedByUser As String
            Dim Dated As Date
            XML = "" : Description = "" : SkillName = "" : Keywords = "" : SiteIDs = "" : SkillID = ""
            ParentSkillID = "" : CreatedByUser = ""

            Dim InfoOnly As Boolean
            Dim Tag As String = "Skill"
            Dim KeysTag As String = "SiteIDs"
            Me.Clear()
            InfoOnly = Data.IndexOf("<clsSkillInfo>") <> -1
            If InfoOnly Then
                Tag = "clsSkillInfo"
                KeysTag = "SiteKeys"
            End If
            ' The loop relies on each Extract call on dctx returning the next element and an empty
            ' string once none remain.
            dctx.Extract(XML, Tag, True, False)

            If XML.Length > 0 Then
                Do
                    ltx.XML = XML
                    ltx.Extract(SkillID, "SkillID", False, False)
                    ltx.Extract(Dated, "Dated")
                    ltx.Extract(SiteIDs, KeysTag, False, False)
                    ltx.Extract(ParentSkillID, "ParentSkillID", False, False)
                    ltx.Extract(SkillName, "SkillName", False, False)
                    ltx.Extract(Description, "Description", False, False)
                    ltx.Extract(CreatedByUser, "CreatedByUser", False, False)
                    ltx.Extract(Keywords, "Keywords", False, False)

                    If SkillID <> "-1" Then
                        ' Line feeds are widened to CRLF in Description and Keywords only. Unlike
                        ' Update, the root is renamed here only when its name is "Root".
                        Description = Description.Replace(vbLf, vbCrLf)
                        Keywords = Keywords.Replace(vbLf, vbCrLf)
                        Description = Description.TrimBlanks

                        Dim S As New clsSkill
                        S.Name = SkillName.Trim
                        S.Keywords = Keywords.Trim
                        S.Description = Description.Trim
                        S.ParentID = ParentSkillID
                        S.CreatedByUser = CreatedByUser
                        S.ID = SkillID
                        S.SiteKeys = SiteIDs
                        tList.Add(S)

                        If SkillID = "0" Then
                            Root = S
                            If S.Name = "Root" Then S.Name = "Skills"
                            S.IsRoot = True
                        End If
                    End If
                    dctx.Extract(XML, Tag, True, False)

                Loop Until XML.Length = 0
            End If

            FinaliseSkills()


            Received = True
            Return Dictionary.Count
        Catch
            SystemError("colUserSkills.UpdateFromXML", "")
            Return 0
        End Try
    End Function

    Private Sub FinaliseSkills()
        Try
            ' Guarantees a root. If no staged skill has ID "0", a synthetic root pointing at
            ' itself as parent is added.
            If tList.Count = 0 OrElse Not tList.Exists(Function(x) x.ID = "0") Then
                Dim S As New clsSkill
                S.Name = "Skills"
                S.ID = "0"
                S.ParentID = "0"
                S.IsRoot = True
                tList.Add(S)
                Root = S
            End If

            'Try to build children and parents
            For Each sk As clsSkill In tList
                ' HasChildren fills sk.Children as a side effect, so each skill must be visited
                ' only once per load.
                sk.HasChildren = HasChildren(sk)
                sk.Parent = Parent(sk)
                ' Orphans whose parent ID is not staged are attached to Root. For example, skill 7
                ' with ParentID "99" becomes ParentID "0". Children lists were gathered before
                ' this step, so Root.Children does not list these re-parented skills.
                If sk.Parent Is Nothing AndAlso Root IsNot Nothing Then
                    sk.Parent = Root
                    sk.ParentID = Root.ID
                End If
            Next
            ' Ordering comes from clsSkill's own comparison and decides which duplicate ID Add
            ' keeps.
            tList.Sort()

            'Add to dictionary
            For Each sk As clsSkill In tList
                Me.Add(sk)
            Next
            tList.Clear()
        Catch
            SystemError("colUserSkills.FinaliseSkills", "")
        End Try
    End Sub

    ''' <summary>
    ''' Scans the whole staging list once per skill, so finalising takes time proportional to the
    ''' square of the skill count.
    ''' </summary>
    Private ReadOnly Property HasChildren(ByVal ThisSkill As clsSkill) As Boolean
        Get
            Try
                For Each s As clsSkill In tList
                    If s.ParentID = ThisSkill.ID Then
                        ThisSkill.Children.Add(s)
                    End If
                Next
                If ThisSkill.Children.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the first staged skill whose ID matches, or Nothing so that the caller falls back to
    ''' Root.
    ''' </summary>
    Private ReadOnly Property Parent(ThisSkill As clsSkill) As clsSkill
        Get
            Try
                For Each s As clsSkill In tList
                    If s.ID = ThisSkill.ParentID Then
                        Return s
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a comma-separated name list from comma-separated IDs, skipping empty and unknown IDs.
    ''' For example, "3,,9" with 9 unknown gives just the name of skill 3.
    ''' </summary>
    Public ReadOnly Property SkillsDescriptionFromList(IDs As String) As String
        Get
            Try
                If IDs.Length = 0 Then Return ""
                Dim aNames() As String = IDs.Split(",")
                Dim sk As clsSkill
                Dim Desc As String = ""
                For Each id As String In aNames
                    If id.Length > 0 Then
                        sk = SkillFromID(id)
                        If sk IsNot Nothing Then
                            If Desc.Length > 0 Then Desc = Desc & ", "
                            Desc = Desc & sk.Name
                        End If
                    End If
                Next
                Return Desc
            Catch
                SystemError("colUserSkills.SkillsDescription", "")
                Return ""
            End Try
        End Get
    End Property


    Public ReadOnly Property SkillFromID(ID As String) As clsSkill
        Get
            Try
                Dim ThisUser As clsSkill = Nothing
                ' A Nothing ID makes TryGetValue throw, which the Catch turns into Nothing.
                If Me.Dictionary.TryGetValue(ID, ThisUser) Then Return ThisUser
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property SkillFromName(Name As String) As clsSkill
        Get
            Try
                ' Linear scan. If names repeat, which match is returned depends on the
                ' dictionary's enumeration order.
                For Each k As KeyValuePair(Of String, clsSkill) In Me.Dictionary
                    If k.Value.Name = Name Then Return k.Value
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub ClearTree()
        Try
            For Each SK As KeyValuePair(Of String, clsSkill) In Dictionary
                ' Resets NodeAdded on every stored skill.
                SK.Value.NodeAdded = False
            Next
        Catch
            SystemError("colUserSkills.ClearTree", "")
        End Try
    End Sub


    'World > main roots > sub nodes > this key
    Public ReadOnly Property PathForID(ID As String) As String
        Get
            Try
                Dim LoopCount As Integer
                ' This local shadows the Root field and only records that the upward walk reached
                ' a skill with IsRoot set.
                Dim Root As Boolean
                If Me.Dictionary Is Nothing Then Return ""
                Dim lstPath As New List(Of String)
                Dim Skill As clsSkill = SkillFromID(ID)
                If Skill Is Nothing Then Return ""
                lstPath.Add(Skill.Name)

                ' Walks up through parents, collecting names from child to ancestor. The walk
                ' stops at a missing parent, an empty ParentID, a root, or after 21 steps, which
                ' guards against parent cycles. A skill that is its own parent yields just its
                ' name.
                If Skill.ParentID.Length > 0 And Skill.ID <> Skill.ParentID Then
                    Do
                        Skill = SkillFromID(Skill.ParentID)
                        If Skill IsNot Nothing Then
                            lstPath.Add(Skill.Name)
                            If Skill.ParentID.Length = 0 Then Skill = Nothing
                            If Skill IsNot Nothing AndAlso Skill.IsRoot Then Root = True
                        End If
                        LoopCount += 1
                    Loop Until Skill Is Nothing Or Root Or LoopCount > 20
                End If
                Dim i As Integer
                Dim strPath As String = ""
                ' Reverses the collected names. For example, Arc(12) has parent Welding(4), whose
                ' parent is root Skills(0). That collects [Arc, Welding, Skills], which is built
                ' as "Skills > Welding > Arc > ".
                For i = lstPath.Count - 1 To 0 Step -1
                    strPath &= lstPath(i)
                    strPath &= " > "
                Next
                ' Drops the trailing " > " separator.
                If strPath.Length > 0 Then strPath = Mid(strPath, 1, strPath.Length - 3).Trim
                Return strPath
            Catch
                SystemError("colSkills.PathForID", "")
                Return ""
            End Try
        End Get
    End Property

    Public Sub RefreshUserCounts(U As dctConnectedUsers)
        Try
            ' Each skill recounts itself from the connected users. Any exception ends the pass
            ' silently without a SystemError report.
            For Each k As KeyValuePair(Of String, clsSkill) In Dictionary
                k.Value.RefreshUserCounts(U)
            Next
        Catch
        End Try
    End Sub

End Class
End Namespace
