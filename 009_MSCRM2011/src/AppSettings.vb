' Holds per-user settings, chiefly search mappings keyed by lowercased entity type plus chat and
' contact-area flags, and persists them as XML. XmlSerializer writes only public read/write
' members, so the Hashtable of mappings travels as the flat string in SearchMappingsSerial, whose
' setter rebuilds the table when XML is read. Both LoadAppSettings overloads deserialize into a
' temporary instance and copy its values here, one from an XML string and one from a config file
' in the local user data folder. SaveAppSettings writes the current instance to that file.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

''' <summary>
''' One search setup for an entity type: the columns shown with their headers, the fields searched,
''' an optional FetchXML query and a field to save to.
''' </summary>
<Serializable()> _
Public Class SearchMapping
    Public EntityType As String

    Public ColumnFields As New List(Of String)
    Public ColumnHeaders As New List(Of String)

    Public SearchFields As New List(Of String)
    Public FetchXML As String = ""
    Public SaveToField As String = ""

End Class
<Serializable()> _
Public Class AppSettings
    Private SettingsChanged As Boolean
    Private SearchTypes As New List(Of String)
    ''' <summary>
    ''' Keys are lowercased entity types and values are SearchMapping objects; SearchTypes holds the
    ''' same lowercased names, plus any added through AddSearchType without a mapping.
    ''' </summary>
    Private SearchMappings As New Hashtable
    Private ContactAreaDisabled As Boolean
    Private ChatCreatesTicket As Boolean
    Private UseChatActivity As Boolean
    Private UseChatActivityName As String

    Private mUrlOrganizationName As String

    ''' <summary>
    ''' Empties both collections, exactly as ClearMappings does.
    ''' </summary>
    Public Sub Clear()
        SearchTypes.Clear()
        SearchMappings.Clear()
        SettingsChanged = True
    End Sub

    ''' <summary>
    ''' Both collections are keyed by the lowercased entity type, so "Account" and "account" are one
    ''' entry, and a second mapping for the same type replaces the first instead of throwing.
    ''' </summary>
    Public Sub AddMapping(S As SearchMapping)
        If SearchTypes.Contains(S.EntityType.ToLower) = False Then
            SearchTypes.Add(S.EntityType.ToLower)
        End If

        If SearchMappings.ContainsKey(S.EntityType.ToLower) Then
            SearchMappings(S.EntityType.ToLower) = S
        Else
            SearchMappings.Add(S.EntityType.ToLower, S)
        End If
        SettingsChanged = True
    End Sub
    Public Sub ClearMappings()
        SearchTypes.Clear()
        SearchMappings.Clear()
        SettingsChanged = True
    End Sub


    ''' <summary>
    ''' Registers a type with no mapping, so SearchTypeList can name types that GetSearchMappings
    ''' lacks.
    ''' </summary>
    Public Sub AddSearchType(ST As String)

        If SearchTypes.Contains(ST.ToLower) = False Then
            SearchTypes.Add(ST.ToLower)
        End If

    End Sub

    ''' <summary>
    ''' Removes the type from both collections; a name that is not present is ignored.
    ''' </summary>
    Public Sub RemoveSearchType(ST As String)
        If SearchTypes.Contains(ST.ToLower) Then
            SearchTypes.Remove(ST.ToLower)
        End If

        If SearchMappings.ContainsKey(ST.ToLower) Then
            SearchMappings.Remove(ST.ToLower)
        End If

    End Sub
    Public Property SearchTypeList() As List(Of String)
        Get
            Return SearchTypes
        End Get
        Set(ByVal value As List(Of String))
            SearchTypes = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the live table itself, so changes made by the caller change these settings.
    ''' </summary>
    Public Function GetSearchMappings() As Hashtable
        Return SearchMappings
    End Function

    ''' <summary>
    ''' Lets XmlSerializer, which cannot write a Hashtable, persist the mappings: each becomes
    ''' "EntityType|columns|headers|searchFields|FetchXML|SaveToField", with list items joined by
    ''' commas and each record ending in a tab.
    ''' </summary>
    Public Property SearchMappingsSerial() As String
        Get
            Dim SB As New StringBuilder()

            For Each SM As SearchMapping In SearchMappings.Values
                SB.Append(SM.EntityType + "|")
                SB.Append(Join(SM.ColumnFields.ToArray, ",") & "|")
                SB.Append(Join(SM.ColumnHeaders.ToArray, ",") & "|")
                SB.Append(Join(SM.SearchFields.ToArray, ",") & "|")
                SB.Append(SM.FetchXML & "|")
                SB.Append(SM.SaveToField)

                SB.Append(ControlChars.Tab)
            Next

            Return SB.ToString
        End Get
        Set(ByVal value As String)
            ' The table is replaced, not merged, so only the records in this string survive.
            SearchMappings = New Hashtable

            Dim Segments1 As String() = value.Split(vbTab)
            Dim Segments2 As String()

            Dim SM As SearchMapping

            For Each SE As String In Segments1
                ' The tab after the last record leaves an empty final segment, which this check
                ' skips.
                If SE.Length > 0 Then
                    SM = New SearchMapping
                    Segments2 = SE.Split("|")
                    SM.EntityType = Segments2(0)
                    ' An empty list was written as an empty field, so it reads back as a list
                    ' holding one empty string.
                    SM.ColumnFields.AddRange(Segments2(1).Split(","))
                    SM.ColumnHeaders.AddRange(Segments2(2).Split(","))
                    SM.SearchFields.AddRange(Segments2(3).Split(","))

                    ' A four-field record such as "account|name|Name|name" (UBound 3) keeps the
                    ' empty default FetchXML and SaveToField; a six-field record (UBound 5) fills
                    ' both.
                    If UBound(Segments2) > 4 Then
                        SM.FetchXML = Segments2(4)
                        SM.SaveToField = Segments2(5)
                    End If

                    ' A repeated entity type in the string makes Add throw, which aborts the whole
                    ' deserialization.
                    SearchMappings.Add(SM.EntityType.ToLower, SM)
                End If
            Next
        End Set
    End Property
    Public Property ContactAreaOff() As Boolean
        Get
            Return ContactAreaDisabled
        End Get
        Set(ByVal value As Boolean)
            ContactAreaDisabled = value
        End Set
    End Property
    Public Property ChatCreatesActivity() As Boolean
        Get
            Return UseChatActivity
        End Get
        Set(ByVal value As Boolean)
            UseChatActivity = value
        End Set
    End Property
    Public Property ChatActivityName() As String
        Get
            Return UseChatActivityName
        End Get
        Set(ByVal value As String)
            UseChatActivityName = value
        End Set
    End Property
    Public Property UrlOrganizationName() As String
        Get
            Return mUrlOrganizationName
        End Get
        Set(ByVal value As String)
            mUrlOrganizationName = value
        End Set
    End Property
    Public Property ChatCreatesIncident() As Boolean
        Get
            Return ChatCreatesTicket
        End Get
        Set(ByVal value As Boolean)
            ChatCreatesTicket = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the XML string into a memory stream, deserializes it into a temporary instance and
    ''' copies its values here. An empty string changes nothing; any exception, including one from a
    ''' Nothing argument, is caught before copying starts, and the result is True in every case.
    ''' </summary>
    Public Function LoadAppSettings(XmlData As String) As Boolean
        Dim Ser As XmlSerializer = Nothing
        Dim M As MemoryStream = Nothing
        Dim SR As StreamWriter = Nothing
        Dim Temp As AppSettings
        Try
            Ser = New XmlSerializer(GetType(AppSettings))
            If XmlData.Length > 0 Then
                M = New MemoryStream
                SR = New StreamWriter(M)
                SR.Write(XmlData)
                SR.Flush()
                ' Without rewinding, Deserialize would start reading at the end of the data just
                ' written.
                M.Position = 0
                If M Is Nothing = False Then
                    Temp = CType(Ser.Deserialize(M), AppSettings)
                    ' These mappings were rebuilt by the SearchMappingsSerial setter while Temp
                    ' was being deserialized.
                    SearchMappings = Temp.GetSearchMappings
                    SearchTypes = Temp.SearchTypeList
                    ContactAreaDisabled = Temp.ContactAreaOff
                    ChatCreatesTicket = Temp.ChatCreatesIncident

                    UseChatActivity = Temp.ChatCreatesActivity
                    UseChatActivityName = Temp.ChatActivityName
                    UrlOrganizationName = Temp.UrlOrganizationName
                End If

            End If

        Catch ex As Exception

        Finally
            If SR Is Nothing = False Then
                SR.Close()
                SR.Dispose()
            End If
            If M Is Nothing = False Then
                M.Close()
                M.Dispose()
            End If

        End Try
        Return True
    End Function
    Public Function LoadAppSettings() As Boolean
        Dim Ser As XmlSerializer = Nothing
        Dim F As FileStream = Nothing
        Dim Temp As AppSettings
        Dim result As Boolean = False
        Dim path As String = Application.LocalUserAppDataPath.Replace("\" & Application.ProductVersion, "")
        ' Fallback location: the same path with the version folder replaced by 1.0.0.0.
        Dim path2 As String = Application.LocalUserAppDataPath.Replace("\" & Application.ProductVersion, "\1.0.0.0")
        Try
            Ser = New XmlSerializer(GetType(AppSettings))

            Dim I As New System.IO.FileInfo(path & "\WOSCRMCRM.config")
            If I.Exists = False Then
                I = New System.IO.FileInfo(path2 & "\WOSCRMCRM.config")
            End If

            If I.Exists Then
                F = I.OpenRead
                Temp = CType(Ser.Deserialize(F), AppSettings)
                SearchMappings = Temp.GetSearchMappings
                SearchTypes = Temp.SearchTypeList
                ContactAreaDisabled = Temp.ContactAreaOff
                ChatCreatesTicket = Temp.ChatCreatesIncident
                UseChatActivity = Temp.ChatCreatesActivity
                UseChatActivityName = Temp.ChatActivityName
                UrlOrganizationName = Temp.UrlOrganizationName
            End If
        Catch ex As Exception

        Finally
            If F Is Nothing = False Then
                F.Close()
            End If
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Serializes this instance into the version-less folder, overwriting any earlier file (append
    ''' is False). The mappings go out through SearchMappingsSerial. Returns False if creating or
    ''' writing the file throws.
    ''' </summary>
    Public Function SaveAppSettings() As Boolean
        Dim SW As StreamWriter = Nothing
        Dim Ser As XmlSerializer = Nothing
        Try

            Ser = New XmlSerializer(GetType(AppSettings))
            Dim path As String = Application.LocalUserAppDataPath.Replace("\" & Application.ProductVersion, "")
            SW = New StreamWriter(path & "\WOSCRMCRM.config", False)
            Ser.Serialize(SW, Me)
        Catch ex As Exception
            Return False
        Finally
            If SW Is Nothing = False Then
                SW.Close()
            End If
        End Try

        Return True

    End Function

End Class
