Imports Microsoft.VisualBasic.FileIO
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Namespace SyveLor
    ''' <summary>
    ''' User Group object for Whos On Client
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clsUserGroup
        ''' <summary>
        ''' Internal storage of Initials, as they could be customized if a group falls into multiple.
        ''' </summary>
        ''' <remarks></remarks>
        Dim strInitials As String = ""
        Public AutoAccept As Boolean
        Public Department As String = ""
        Public GroupID As String = ""
        Public GroupName As String = ""
        Public Rights As New clsUserRights
        ''' <summary>
        ''' If a new group is created on the client. Not used by the administrator client.
        ''' </summary>
        ''' <remarks></remarks>
        Public IsDirty As Boolean
        Public IsNew As Boolean
        Public Language As String = ""
        Public LDAPDN As String = ""
        ''' <summary>
        ''' The MaxChats are by default the highest number for all users in a group. 
        ''' Individual users may have a higher or lower max
        ''' </summary>
        ''' <remarks></remarks>
        Public MaxChats As Integer
        Public ModeratorList As String = ""
        Public Moderators As New List(Of clsUser)
        ''' <summary>
        ''' A group can be assigned more than one site. 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sites As New List(Of clsSite)
        ''' <summary>
        ''' SiteKeys are here for legacy reasons, before each group could have multiple sites. 
        ''' The groups Sites collection now holds the list of sites.
        ''' </summary>
        ''' <remarks></remarks>
        Public SiteKeys As String = ""
        Public SkillsList As String = ""
        ''' <summary>
        ''' WorkPeriods not implemented. May be reinstated in the future. 
        ''' </summary>
        ''' <remarks></remarks>
        Public WorkPeriodID As String = ""
        Public WorkPeriod As clsWorkPeriod
        Public XMLTag As String = ""
        ''' <summary>
        ''' Builds the INI-style section sent to the chat server for this group: a header line, then
        ''' one key=value line per field, each ended by vbLf. On any exception it logs through
        ''' SystemError and returns an empty string, so callers must treat "" as failure.
        ''' </summary>
        Public ReadOnly Property INIData As String
            Get
                Try
                    Dim INI As New StringBuilder
                    ' [NEW]
                    ' GROUPID=groupe2
                    ' UserGroupName=
                    ' Admin=true / false
                    ' Lang=ENU
                    ' WorkPeriodID=
                    ' SiteKeys=
                    ' MaxChats=6
                    ' AutoAcceptChats=False
                    ' SkillIDList='1,5,12,14,17,19,20,22,34,45'
                    If IsNew Then
                        ' A group not yet on the server goes under a [NEW] header; an existing one
                        ' goes under its GroupID, e.g. [groupe2].
                        INI.Append("[NEW]" & vbLf)
                    Else
                        INI.Append("[" & GroupID & "]" & vbLf)
                    End If
                    INI.Append("GroupID=" & GroupID & vbLf)
                    INI.Append("UserGroupName=" & GroupName & vbLf)
                    INI.Append("Department=" & Department & vbLf)
                    ' Booleans are written as the literal text True or False.
                    INI.Append("Admin=" & CType(IIf(Rights.Admin, "True", "False"), String) & vbLf)
                    INI.Append("Rights=" & Rights.Flags & vbLf)
                    INI.Append("SiteKeys=" & SiteKeys & vbLf)
                    INI.Append("WorkPeriodID=" & WorkPeriodID & vbLf)
                    INI.Append("Lang=" & Language & vbLf)
                    INI.Append("MaxChats=" & MaxChats.ToString & vbLf)
                    INI.Append("AutoAcceptChats=" & CType(IIf(AutoAccept, "True", "False"), String) & vbLf)
                    INI.Append("SkillIDList=" & SkillsList & vbLf)
                    ' Only XMLTag passes through ENCODELine. Every other value is written raw, so
                    ' a value holding vbLf would split into a separate line.
                    INI.Append("XMLTag=" & Globals.ENCODELine(XMLTag) & vbLf)
                    INI.Append("ModeratorList=" & ModeratorList & vbLf)
                    INI.Append("Supervisor=" & CType(IIf(Rights.Supervisor, "True", "False"), String) & vbLf)
                    Return INI.ToString
                Catch ex As Exception
                    SystemError("clsUserGroup.INIData", "")
                    Return ""
                End Try
            End Get
        End Property
        ''' <summary>
        ''' For list searching. Returns true if Group name matches EnteredText (case insensitive)
        ''' </summary>
        ''' <param name="EnteredText">Search string</param>
        ''' <returns>True if found</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Contains(EnteredText As String) As Boolean
            Get
                Dim iLen As Integer
                ' Matches a case-insensitive prefix of GroupName, then of Department. Empty text
                ' returns False, and Nothing throws on .Length.
                iLen = EnteredText.Length
                If iLen > 0 Then
                    ' Names shorter than the search text can't match, so they are skipped before
                    ' Mid; "sup" matches "Support Team".
                    If GroupName.Length >= iLen AndAlso String.Equals(Mid(GroupName, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If Department.Length >= iLen AndAlso String.Equals(Mid(Department, 1, iLen), EnteredText, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Two letter initials for avatar 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Initials As String
            Get
                Dim C As Integer, S As String
                Dim strNames() As String
                ' Initials are worked out once and cached in strInitials. A later GroupName change
                ' leaves them as they are until the setter is given an empty string, which makes
                ' the next read rebuild them.
                If strInitials.Length = 0 Then
                    strNames = GroupName.Split(CType(" ", Char()))
                    For C = 0 To strNames.Count - 1
                        If strNames(C).Length > 0 Then
                            S = Mid(strNames(C), 1, 1).ToUpper
                            If Char.IsLetter(GetChar(S, 1)) Then
                                ' Takes the uppercased first character of each space-separated
                                ' word and keeps at most three. Empty words from double spaces are
                                ' skipped, and so are words not starting with a letter, so "Sales
                                ' & Support Team" gives "SST".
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
    End Class
End Namespace
