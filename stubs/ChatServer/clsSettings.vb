' Part of stubs/ChatServer, the stand-in for the chat server that 010_SyveLor connects to: the
' settings it runs on (ports, authentication string, users and sites), read from its settings file.

''' <summary>An operator account of the stand-in.</summary>
Public Class clsServerUser
    Public UserName As String = ""
    Public Password As String = ""
    Public DisplayName As String = ""
    Public Department As String = ""
    Public Rights As String = ""
    ''' <summary>The other values of the user's record, by the names of clsUser.INIData (e.g. Admin=True).</summary>
    Public ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public PhotoFile As String = ""                 'The image file of the user's photo (setting photo=); "" for none

    ''' <summary>Whether the rights flag at Position (from 1, in clsUserRights.Flags order) is on.</summary>
    Public Function HasRight(Position As Integer) As Boolean
        Return Mid(Rights, Position, 1).ToUpperInvariant = "Y"
    End Function

    ''' <summary>The second rights flag (clsUserRights.CanChat).</summary>
    Public ReadOnly Property CanChat As Boolean
        Get
            Return HasRight(2)
        End Get
    End Property
End Class

''' <summary>A monitored web site of the stand-in.</summary>
Public Class clsServerSite
    Public SiteKey As String = ""
    Public Name As String = ""
    Public Domain As String = ""
    Public MoreXML As String = ""                   'More tags of its @SDXML (setting sitexml=)
    ' Set by the settings translation, prospects and wrapup (clsChatServer.VisitData.vb).
    Public TranslationLanguage As String = ""       'The language of the site's visitors; "": no translation
    Public TranslationUser As String = ""           'The site's account with the translation service
    Public TranslationPassword As String = ""
    Public ProspectTypes As String() = {}           'The names of the prospect types, in bit order
    Public WrapUpMessage As String = ""             'Asked after each chat; "": no wrap-up
    Public WrapUpOptions As String = ""
End Class

Public Class clsSettings
    Public Address As String = "127.0.0.1"
    Public TcpPort As Integer = 8011
    Public WebSocketPort As Integer = 8013
    Public VisitorPort As Integer = 8012
    Public WebPort As Integer = -1                  'The web services (chat search); -1: none
    Public Authentication As String = ""
    Public Capabilities As String = "Version18"     'The ServerCapabilities flags the login reply names (comma list)
    Public GeoIPFolder As String = ""               'The folder of the MetaGeoIP.db3 visitors are looked up in; "": none
    Public ReadOnly Users As New List(Of clsServerUser)
    Public ReadOnly Sites As New List(Of clsServerSite)
    Public ReadOnly Skills As New List(Of String())     'ID, parent ID, name, description, keywords, site keys
    Public ReadOnly CannedResponses As New List(Of String)   'The "canned=" records as written (clsChatServer.ResponseJobs.vb reads them)

    Public Shared Function Load(FileName As String) As clsSettings
        Return Parse(IO.File.ReadAllLines(FileName))
    End Function

    ''' <summary>Reads "name=value" lines; blank lines and those starting with "#" are skipped.</summary>
    Public Shared Function Parse(Lines As IEnumerable(Of String)) As clsSettings
        Dim Settings As New clsSettings
        For Each Line As String In Lines
            Dim EqualsSign As Integer = Line.IndexOf("="c)
            If Line.TrimStart.StartsWith("#") OrElse EqualsSign < 1 Then Continue For
            Dim Value As String = Line.Substring(EqualsSign + 1).Trim
            Dim Parts() As String = (Value & "||||").Split("|"c)
            Select Case Line.Substring(0, EqualsSign).Trim.ToLowerInvariant
                Case "address" : Settings.Address = Value
                Case "tcpport" : Settings.TcpPort = CInt(Value)
                Case "websocketport" : Settings.WebSocketPort = CInt(Value)
                Case "visitorport" : Settings.VisitorPort = CInt(Value)
                Case "webport" : Settings.WebPort = CInt(Value)
                Case "authentication" : Settings.Authentication = Value
                Case "capabilities" : Settings.Capabilities = Value
                Case "user"
                    Settings.Users.Add(New clsServerUser With {.UserName = Parts(0), .Password = Parts(1), .DisplayName = Parts(2), .Department = Parts(3), .Rights = Parts(4)})
                    ' then "name=value" pairs separated by ";"
                    For Each Pair As String In Parts(5).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(p) p.Contains("="))
                        Settings.Users.Last.Values(Pair.Substring(0, Pair.IndexOf("="c)).Trim) = Pair.Substring(Pair.IndexOf("="c) + 1).Trim
                    Next
                Case "skill" : Settings.Skills.Add(Parts.Concat({""}).Take(6).ToArray)
                Case "site"
                    Settings.Sites.Add(New clsServerSite With {.SiteKey = Parts(0), .Name = Parts(1), .Domain = Parts(2)})
                Case "canned" : Settings.CannedResponses.Add(Value)
                Case "photo"
                    ' user name|image file: the photo is marked assigned ("Y") in the user lists (clsChatServer.OutsideServices.vb)
                    Dim PhotoUser As clsServerUser = Settings.Users.First(Function(u) u.UserName.Equals(Parts(0), StringComparison.OrdinalIgnoreCase))
                    PhotoUser.PhotoFile = Parts(1)
                    PhotoUser.Values("Photo") = "Y"
                Case "sitexml" : Settings.Sites.First(Function(s) s.SiteKey = Parts(0)).MoreXML = Value.Substring(Value.IndexOf("|"c) + 1)
                Case "geoipdatabase" : Settings.GeoIPFolder = Value
                Case "translation"
                    With Settings.Sites.First(Function(s) s.SiteKey = Parts(0))
                        .TranslationLanguage = Parts(1) : .TranslationUser = Parts(2) : .TranslationPassword = Parts(3)
                    End With
                Case "prospects" : Settings.Sites.First(Function(s) s.SiteKey = Parts(0)).ProspectTypes = Parts(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                Case "wrapup"
                    With Settings.Sites.First(Function(s) s.SiteKey = Parts(0))
                        .WrapUpMessage = Parts(1) : .WrapUpOptions = Parts(2)
                    End With
                Case Else
                    Throw New FormatException("Unknown setting: " & Line)
            End Select
        Next
        Return Settings
    End Function
End Class
