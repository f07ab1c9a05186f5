' Holds one server's user groups keyed by group ID and rebuilds them wholesale from a server text
' block. Update clears the set and parses each record. It resolves the record's site keys, work
' period and moderator names against MyServer, then stores the group through Add, which keeps a
' separate counter in step with the dictionary. MyServer must be set before Update runs. The
' server's users should already be loaded, because moderators are looked up by user name only at
' parse time here.
Imports System.Collections.Concurrent

Namespace SyveLor
Public Class dctUserGroups
    ''' <summary>
    ''' Public so callers can enumerate it, but adding or removing entries through it directly
    ''' bypasses intCount, and Count would then drift from the real number of entries.
    ''' </summary>
    Public Dictionary As New ConcurrentDictionary(Of String, clsUserGroup)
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

    Public Function Add(ByRef ThisItem As clsUserGroup) As clsUserGroup
        Try
            ' A group whose ID is already present is not replaced: the call returns Nothing and
            ' leaves both the existing group and the counter untouched. The counter rises only
            ' when TryAdd succeeds.
            If Dictionary.ContainsKey(ThisItem.GroupID) = False AndAlso Dictionary.TryAdd(ThisItem.GroupID, ThisItem) = True Then
                intCount += 1
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SystemError("colUserGroups.Add", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports the private counter, not Dictionary.Count, so it is accurate only while every change
    ''' goes through Add, Remove or Clear.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return intCount
        End Get
    End Property

    Public Function Remove(Index As String) As Boolean
        Try
            Dim ThisItem As clsUserGroup = Nothing
            If Dictionary.TryRemove(Index, ThisItem) = True Then
                intCount -= 1
                ' Keeps the counter from going negative if it has already fallen out of step with
                ' the dictionary.
                If intCount < 0 Then intCount = 0
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Clear()
        intCount = 0
        Dictionary.Clear()
    End Sub

    Default Public ReadOnly Property Item(Index As Integer) As clsUserGroup
        Get
            Try
                ' The position follows the dictionary's enumeration order, which
                ' ConcurrentDictionary does not tie to insertion order, so index 0 need not be the
                ' first group added.
                If Index >= 0 And Index < Dictionary.Count Then
                    Return Dictionary.ElementAt(Index).Value
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As String) As clsUserGroup
        Get
            Try
                If Dictionary.ContainsKey(Index) Then
                    Return Dictionary(Index)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public Function Update(ByRef Text As String) As Boolean
        Try
            ' Records are separated by ESC and fields by TAB. Fields 0 to 12 must be present and
            ' 13 is optional. A shorter record throws, the catch logs it and returns False, and
            ' the groups parsed before it stay in the already cleared set.
            Dim arrGroups() As String = Split(Text, vbEsc)
            Clear()
            For i = 0 To UBound(arrGroups)
                If arrGroups(i).Length > 0 Then
                    Dim NewGroup As New clsUserGroup
                    Dim arrGroupDetail() As String = Split(arrGroups(i), vbTab)
                    With NewGroup
                        .GroupID = arrGroupDetail(0)
                        .GroupName = arrGroupDetail(1)
                        .Department = arrGroupDetail(2)
                        .Rights.Admin = BoolFromString(arrGroupDetail(3))
                        .Rights.Flags = arrGroupDetail(4)
                        .SiteKeys = arrGroupDetail(5)
                        .WorkPeriodID = arrGroupDetail(6)
                        .Language = arrGroupDetail(7).Trim
                        .MaxChats = IntFromString(arrGroupDetail(8))
                        .AutoAccept = BoolFromString(arrGroupDetail(9))
                        .SkillsList = arrGroupDetail(10)
                        .XMLTag = DECODELine(arrGroupDetail(11))
                        .ModeratorList = arrGroupDetail(12)
                        If arrGroupDetail.Count > 13 Then .Rights.Supervisor = BoolFromString(arrGroupDetail(13))
                        'Set the sites in this group:
                        .Sites.Clear()
                        If .SiteKeys.Length > 0 Then
                            ' Example: site keys ",3,,7" give the keys 3 and 7. Empty pieces are
                            ' skipped, and keys with no matching site are dropped without notice.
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
                        If .WorkPeriodID.Length > 0 Then
                            ' When the server has no work periods loaded yet, WorkPeriod is not
                            ' assigned on the new group.
                            If MyServer.WorkPeriods.Count > 0 Then
                                .WorkPeriod = MyServer.WorkPeriods.WorkPeriodFromID(.WorkPeriodID)
                            End If
                        Else
                            .WorkPeriod = Nothing
                        End If
                        'Set the moderators for the group:
                        .Moderators.Clear()
                        If .ModeratorList.Length > 0 Then
                            Dim arrMods() As String = .ModeratorList.Split(",")
                            For Each Key As String In arrMods
                                If Key.Length > 0 Then
                                    Dim ThisUser = MyServer.Users.UserForUsername(Key)
                                    If ThisUser IsNot Nothing Then
                                        .Moderators.Add(ThisUser)
                                    End If
                                End If
                            Next
                        End If
                    End With
                    ' The result of Add is ignored, so a record repeating an earlier group ID is
                    ' dropped and the first one is kept.
                    Add(NewGroup)
                End If
            Next
            Return True
        Catch ex As Exception
            SystemError("colUserGroups.Update", "")
            Return False
        End Try
    End Function

End Class
End Namespace
