' Connects a chat plugin to a CRM organization service through a queue worked by one background
' thread. Public methods such as UpdateContactAsync, UpdateChatAsync, GetContactAsync and
' SearchAsync build an OrganizationRequest, tag it with a fresh GUID request id, record that id's
' kind in RequestTypes and, where a visitor is involved, the visitor in VisitorRequests, then
' enqueue it. The thread started by Login logs in, runs queued requests one at a time, and hands
' each response to HandleResponse, which picks a handler by response name. Each handler looks up
' the same id in those tables and raises ContactReturn, ContactsReturn or NewError. EntityMapping
' tables translate between entity attributes and tpVisitorContact fields in both directions, and
' TraceLog appends to a daily file.
Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Query
Imports Microsoft.Xrm.Sdk.Client
Imports WOClientPlugin
Imports System.ServiceModel
Imports Microsoft.Xrm.Sdk.Messages
Imports Microsoft.Xrm.Sdk.Metadata
Imports Microsoft.Xrm.Sdk.WebServiceClient
Imports System.IO
Imports MSCRM2011.Microsoft.Crm.Sdk.Samples
Imports System.Text

''' <summary>
''' Parent must be set before Login, because DoLogin writes the record URL template into
''' Parent.MainURL and HandleCreate reads it back to open records.
''' </summary>
Public Class MSD2011

    ''' <summary>
    ''' Runs thread_run. Login starts a new one whenever this is Nothing or no longer alive.
    ''' </summary>
    Private crmthread As System.Threading.Thread
    Private m_username As String
    Private m_password As String
    Private m_url As String
    Private m_organization As String
    Private m_domain As String
    ''' <summary>
    ''' Copied from Settings at each Login and read only by HandleCreate.
    ''' </summary>
    Private m_urlorg As String
    ''' <summary>
    ''' Holds the text of the most recent SearchAsync call. ContactsReturn reports this text, so
    ''' only the latest search text is known when results arrive.
    ''' </summary>
    Private LastSearch As String

    ''' <summary>
    ''' The same object as CRM. It is kept as the proxy type so that DoLogout can dispose it.
    ''' </summary>
    Private CRMProxy As OrganizationServiceProxy
    Private CRM As IOrganizationService
    ''' <summary>
    ''' Filled from the WhoAmI response in DoLogin. UpdateChatAsync uses it as the "to" party of
    ''' chat activities.
    ''' </summary>
    Private CurrentUserID As Guid
    ''' <summary>
    ''' The object type code of the chat activity entity, read in DoLogin. HandleCreate puts it into
    ''' the record URL.
    ''' </summary>
    Private WebChatTypeCode As Integer

    ''' <summary>
    ''' FIFO queue shared by the calling threads and the worker. The worker dequeues one request per
    ''' loop pass, so requests run in the order they were queued.
    ''' </summary>
    Private Requests As Queue(Of OrganizationRequest)
    ''' <summary>
    ''' Maps a request id string to the visitor that started the request. The response handler reads
    ''' the entry and removes it.
    ''' </summary>
    Private VisitorRequests As Hashtable
    ''' <summary>
    ''' Maps a request id string to its kind: UPDATE, CREATE, GET, AUTO, SEARCH, WEBCHAT, INCIDENT
    ''' or CHAT. The chat incident path also stores a note id here with its case id as the value.
    ''' </summary>
    Private RequestTypes As Hashtable
    ''' <summary>
    ''' Entity-to-visitor mappings keyed "entityname&gt;tpVisitorContact". A key is a visitor field
    ''' name and its value is an attribute name or a "~" template.
    ''' </summary>
    Private ContactMappings As Hashtable
    ''' <summary>
    ''' Visitor-to-entity mappings keyed "tpVisitorContact&gt;entityname". A key is an attribute
    ''' name and its value is a visitor field name or a "~" template.
    ''' </summary>
    Private VisitorMappings As Hashtable
    Private DefaultContactEntity As String

    ''' <summary>
    ''' Set True only after DoLogin or DoLogout succeeds. While it is False, each worker pass calls
    ''' DoLogin again.
    ''' </summary>
    Public Ready As Boolean
    ''' <summary>
    ''' Set by Login when credentials change on a logged-in worker. The worker's next pass then
    ''' rebuilds the proxy through DoLogout.
    ''' </summary>
    Private NeedReset As Boolean
    ''' <summary>
    ''' Ends the worker loop. It is set by Shutdown and by a failed login, and cleared by Login
    ''' before it starts a new thread.
    ''' </summary>
    Private ShuttingDown As Boolean
    Public Parent As frmCRM2011


    Private LastException As Exception
    Private LastError As PluginError
    Private LastErrorText As String

    ''' <summary>
    ''' Stays Nothing when the trace file cannot be opened, and TraceLog then writes nothing.
    ''' </summary>
    Private mWriter As StreamWriter = Nothing

    Public Settings As AppSettings


#Region "Events"
    Public Event LoggedIn()
    Public Event NewError(ByVal ErrCode As WOClientPlugin.PluginError, ByVal ErrText As String)
    ''' <summary>
    ''' SearchedText is LastSearch, and ContactType is the CRMType of the last result in the array.
    ''' </summary>
    Public Event ContactsReturn(ByVal SearchedText As String, ByVal ContactType As String, ByVal NewContacts() As WOClientPlugin.tpVisitorContact)
    Public Event ContactReturn(ByVal NewContact As WOClientPlugin.tpVisitorContact)
    Public Event SettingsChange(ByVal Settings As String)

#End Region

#Region "Classes"
    ''' <summary>
    ''' Holds one direction of a field mapping. A value that begins with "~" is a template: its
    ''' {name} parts are replaced through FE or VE, and the remaining text is kept literally.
    ''' </summary>
    <Serializable()>
    Public Class EntityMapping
        Private HT As Hashtable

        Sub New()
            HT = New Hashtable
        End Sub

        ''' <summary>
        ''' Renders the mapping as key:=value pairs separated by tabs. Line breaks in values become
        ''' %CRLF%, so the whole mapping fits on one line.
        ''' </summary>
        Public Property AsString() As String
            Get
                Dim Ret As New StringBuilder
                Dim TName As String
                For Each I As String In HT.Keys
                    TName = HT.Item(I)
                    Ret.Append(I)
                    Ret.Append(":=")
                    Ret.Append(TName.Replace(vbCrLf, "%CRLF%"))
                    Ret.Append(ControlChars.Tab)
                Next
                AsString = Ret.ToString
            End Get
            Set(ByVal vNewValue As String)
                Dim P() As String, Att() As String
            End Set
        End Property

        ''' <summary>
        ''' A missing key reads as an empty string instead of throwing. FE and VE treat an empty
        ''' name as "use the default", so an unmapped field keeps the value passed in as its
        ''' default.
        ''' </summary>
        Default Public Property Item(ByVal key As String) As String
            Get
                If HT.ContainsKey(key) Then
                    Item = HT.Item(key)
                Else : Item = ""
                End If
            End Get
            Set(ByVal value As String)
                HT.Item(key) = value
            End Set
        End Property

        Public Sub Remove(ByVal Key As String)
            HT.Remove(Key)
        End Sub

        ''' <summary>
        ''' Resolves Prop against an entity. A plain name returns that attribute's ToString, or
        ''' DefaultVal when the attribute is absent. A "~" template has each {ref} replaced by a
        ''' nested FE call. For example, "~{firstname} {lastname}" with firstname Ann and no
        ''' lastname gives "Ann " (with a trailing space), and "~case" returns "case".
        ''' </summary>
        Public Function FE(ByVal entity As Entity, ByVal Prop As String, Optional ByVal DefaultVal As String = "") As String
            Dim index As Integer
            Dim refer As String
            Dim r As String

            If DefaultVal Is Nothing Then DefaultVal = ""
            If Prop = "" Then
                FE = DefaultVal
                Exit Function
            End If
            If Prop.StartsWith("~") Then
                Prop = Prop.Remove(0, 1)
                index = InStr(1, Prop, "{")
                ' InStr is 1-based. The loop runs while a "{" exists and is not the last
                ' character. Each pass replaces every occurrence of that reference, then searches
                ' again from the start.
                While index > 0 And index < Prop.Length
                    ' Takes the text between this "{" and the first "}" that follows it.
                    refer = (Mid(Prop, index + 1, InStr(index, Prop, "}") - index - 1))
                    ' A nested call uses the default "" rather than DefaultVal, so a missing
                    ' attribute leaves an empty gap in the template.
                    Prop = Replace(Prop, "{" & refer & "}", FE(entity, refer))
                    index = InStr(1, Prop, "{")
                End While
                FE = Prop
            Else
                If entity.Attributes.Contains(Prop) Then
                    r = entity.Attributes.Item(Prop).ToString
                    FE = r
                Else
                    FE = DefaultVal
                End If
            End If
        End Function
        ''' <summary>
        ''' Mirrors FE for visitor fields, which are matched case-insensitively by name. Templates
        ''' are expanded the same way, and an unknown name gives DefaultVal.
        ''' </summary>
        Public Function VE(ByVal V As tpVisitorContact, ByVal Field As String, Optional ByVal DefaultVal As String = "") As String

            Dim Ret As String, StartIndex As Integer, FieldRef As String, FieldName As String

            If Field.StartsWith("~") Then
                'contains {}

                Field = Field.Remove(0, 1)
                StartIndex = InStr(1, Field, "{")
                While StartIndex > 0 And StartIndex < Field.Length
                    FieldRef = (Mid(Field, StartIndex + 1, InStr(StartIndex, Field, "}") - StartIndex - 1))
                    Field = Replace(Field, "{" & FieldRef & "}", VE(V, FieldRef))
                    StartIndex = InStr(1, Field, "{")
                End While
                VE = Field
            Else
                FieldName = Field.ToLower
                Select Case FieldName
                    Case "city" : Ret = V.City
                    Case "company" : Ret = V.Company
                    Case "country" : Ret = V.Country
                    Case "crmid" : Ret = V.CRMID
                    Case "crmtype" : Ret = V.CRMType
                    Case "domain" : Ret = V.Domain
                    Case "email" : Ret = V.Email
                    Case "fax" : Ret = V.Fax
                    Case "friendlyname" : Ret = V.FriendlyName
                    Case "ip" : Ret = V.IP
                    Case "notes" : Ret = V.Notes
                    Case "parentid" : Ret = V.ParentID
                    Case "phone" : Ret = V.Phone
                    Case "postalcode" : Ret = V.PostalCode
                    Case "sitekey" : Ret = V.SiteKey
                    Case "state" : Ret = V.State
                    Case "street" : Ret = V.Street
                    Case "username" : Ret = V.UserName
                    Case "webaddress" : Ret = V.WebAddress

                    ' Takes the first space-separated word of FriendlyName. For "Mary Ann Smith"
                    ' that is "Mary", and lastname below gives "Smith". A one-word name such as
                    ' "Cher" fills both fields.
                    Case "firstname"
                        If V.FriendlyName.Length > 0 Then

                            Ret = V.FriendlyName.Split(" ")(LBound(V.FriendlyName.Split(" ")))
                        Else
                            Ret = ""
                        End If
                    Case "lastname"
                            If V.FriendlyName.Length > 0 Then
                            Ret = V.FriendlyName.Split(" ")(UBound(V.FriendlyName.Split(" ")))
                        Else
                            Ret = ""
                        End If
                    Case Else : Ret = ""
                End Select

                ' A missing or empty field value falls back to DefaultVal, so the result is empty
                ' only when the default is empty.
                If Ret Is Nothing Then VE = DefaultVal : Exit Function
                If Ret.Length = 0 Then VE = DefaultVal : Exit Function

                VE = Ret
            End If
        End Function

        Public Function Keys() As Collections.ICollection
            Return HT.Keys
        End Function
        ''' <summary>
        ''' Swaps keys and values to make the reverse direction. Templates are skipped because they
        ''' do not name a single field. For example, phone→telephone1 becomes telephone1→phone. If
        ''' two keys share a value, the later one in hash order wins.
        ''' </summary>
        Public Function InvertMapping() As EntityMapping
            Dim Inverted As New EntityMapping
            For Each K As String In Me.HT.Keys
                If Not HT.Item(K).StartsWith("~") Then
                    Inverted.Item(HT.Item(K)) = K
                End If
            Next
            Return Inverted
        End Function

    End Class
#End Region


    ''' <summary>
    ''' Loads settings, builds the built-in mappings for account, lead, contact and incident, and
    ''' opens the trace file. Incident gets only an entity-to-visitor mapping.
    ''' </summary>
    Sub New()
        Settings = New AppSettings
        Settings.LoadAppSettings()
        Requests = New Queue(Of OrganizationRequest)
        RequestTypes = New Hashtable
        VisitorRequests = New Hashtable
        ContactMappings = New Hashtable
        VisitorMappings = New Hashtable

        Dim EMap As New EntityMapping
        EMap("phone") = "telephone1"
        EMap("email") = "emailaddress1"
        EMap("company") = "name"
        EMap("fax") = "fax"
        EMap("webaddress") = "websiteurl"
        EMap("street") = "address1_line1"
        EMap("city") = "address1_city"
        EMap("postalcode") = "address1_postalcode"
        EMap("country") = "address1_country"
        EMap("notes") = "description"
        EMap("crmid") = "accountid"
        ' The account name comes back as the visitor's Company, and CRMID comes from the accountid
        ' attribute.
        ContactMappings.Add("account>tpVisitorContact", EMap)
        Dim MIMap As EntityMapping = EMap.InvertMapping
        ' Removing the id and description keys stops create and update requests from writing the
        ' primary key or the notes.
        MIMap.Remove("accountid")
        MIMap.Remove("description")
        MIMap.Remove("friendlyname")
        VisitorMappings.Add("tpVisitorContact>account", MIMap)

        EMap = New EntityMapping
        ' This template joins the lead's first and last names. Inversion drops it, so firstname
        ' and lastname are added back below, and VE fills them by splitting FriendlyName.
        EMap("friendlyname") = "~{firstname} {lastname}"
        EMap("phone") = "telephone1"
        EMap("email") = "emailaddress1"
        EMap("company") = "companyname"
        EMap("fax") = "fax"
        EMap("webaddress") = "websiteurl"
        EMap("street") = "address1_line1"
        EMap("city") = "address1_city"
        EMap("postalcode") = "address1_postalcode"
        EMap("country") = "address1_country"
        EMap("notes") = "description"
        EMap("crmid") = "leadid"
        ContactMappings.Add("lead>tpVisitorContact", EMap)
        MIMap = EMap.InvertMapping
        MIMap.Item("firstname") = "firstname"
        MIMap.Item("lastname") = "lastname"
        ' New leads get a subject built from the visitor's domain. For domain d1 the subject is
        ' "Visitor on website d1".
        MIMap.Item("subject") = "~Visitor on website {domain}"
        MIMap.Remove("leadid")
        MIMap.Remove("description")
        VisitorMappings.Add("tpVisitorContact>lead", MIMap)

        EMap = New EntityMapping
        EMap("friendlyname") = "~{firstname} {lastname}"
        EMap("phone") = "telephone1"
        EMap("email") = "emailaddress1"
        EMap("fax") = "fax"
        EMap("webaddress") = "websiteurl"
        EMap("street") = "address1_line1"
        EMap("city") = "address1_city"
        EMap("postalcode") = "address1_postalcode"
        EMap("country") = "address1_country"
        EMap("notes") = "description"
        EMap("crmid") = "contactid"
        ContactMappings.Add("contact>tpVisitorContact", EMap)

        MIMap = EMap.InvertMapping
        MIMap.Item("firstname") = "firstname"
        MIMap.Item("lastname") = "lastname"
        MIMap.Remove("contactid")
        MIMap.Remove("description")
        VisitorMappings.Add("tpVisitorContact>contact", MIMap)

        EMap = New EntityMapping
        EMap("friendlyname") = "title"
        EMap("postalcode") = "ticketnumber"
        EMap("crmid") = "incidentid"
        ' The literal template makes incidents report CRMType "case". SearchAsync and
        ' UpdateChatAsync translate "case" back to "incident".
        EMap("crmtype") = "~case"
        ContactMappings.Add("incident>tpVisitorContact", EMap)

        ' Used by ContactToEntity when a visitor has no CRMType, so a visitor without a type is
        ' created as a lead.
        DefaultContactEntity = "lead"

        'create trace log
        Try
            Dim LocalAppDir As String
            ' Strips the version folder from the per-user data path, so every version of the
            ' application writes to the same folder.
            LocalAppDir = Application.LocalUserAppDataPath.Replace("\" & Application.ProductVersion, "")
            ' One file per day, opened in append mode. Any failure here leaves tracing off for the
            ' life of this object.
            mWriter = New StreamWriter(LocalAppDir & "\tracelog-" & Now.ToString("yyyy-MM-dd") & ".txt", True)
        Catch ex As Exception

        End Try

    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' Stores the connection fields and makes sure the worker is running. The return value only
    ''' says that this setup did not throw. Success of the login itself is reported later through
    ''' LoggedIn, and failure through NewError.
    ''' </summary>
    Public Function Login(ByVal username As String, ByVal password As String, ByVal url As String, ByVal organization As String, ByVal domain As String) As Boolean
        Try
            TraceLog("Login", "CRM Login - " & username & " to " & organization & " on " & url)
            m_username = username
            m_password = password
            m_url = url
            m_organization = organization
            m_domain = domain
            m_urlorg = Settings.UrlOrganizationName

            If crmthread Is Nothing OrElse Not crmthread.IsAlive Then
                ' A worker that ended on a failed login is started again with the new fields.
                ShuttingDown = False
                crmthread = New Threading.Thread(AddressOf thread_run)
                crmthread.Start()
            Else
                ' When the worker is alive but not Ready, no flag is needed: the loop is already
                ' retrying DoLogin, and it will read the new fields.
                If Ready Then NeedReset = True
            End If
            Login = True
        Catch ex As Exception
            RaiseError(PluginError.NetworkError, ex)
            Login = False
        End Try
    End Function

    ''' <summary>
    ''' Records the error before raising the event. Because the event runs on the calling thread,
    ''' which is often the worker, handlers must not block.
    ''' </summary>
    Private Sub RaiseError(ByVal ErrCode As PluginError, ByVal ErrText As String)
        LastError = ErrCode
        LastErrorText = ErrText
        LastException = New Exception(ErrText)
        RaiseEvent NewError(ErrCode, ErrText)
    End Sub

    Private Sub RaiseError(ByVal ErrCode As PluginError, ByVal Ex As Exception)
        LastError = ErrCode
        LastErrorText = Ex.ToString
        LastException = Ex
        RaiseEvent NewError(ErrCode, Ex.ToString)
    End Sub
    ''' <summary>
    ''' Checks that the named entity exists and is an activity. The answer is "OK", "Not an Activity
    ''' Entity" or "No Entity". EntityName is ByRef and may be rewritten: an empty name gets the
    ''' built-in default, a name without an underscore gets a "new_" prefix (for example "webchat"
    ''' becomes "new_webchat"), and a successful fallback sets it to "mas_webchat". This needs a
    ''' logged-in CRM.
    ''' </summary>
    Public Function VerifyActivityEntity(ByRef EntityName As String) As String

        'activities must be using a publisher prefix
        If EntityName.Length = 0 Then EntityName = "quarovio_webchat"
        If Not EntityName.Contains("_") Then EntityName = "new_" & EntityName

        TraceLog("VerifyActivityEntity", "Testing Activity Entity Presence")
        Try

            Dim activityOb As New RetrieveEntityRequest()
            activityOb.LogicalName = EntityName
            activityOb.EntityFilters = EntityFilters.Entity
            activityOb.RetrieveAsIfPublished = True

            'Note here that the RetrieveEntity request is being executed
            Dim resp As RetrieveEntityResponse = CRM.Execute(activityOb)
            If resp.Results.Count > 0 Then
                If resp.EntityMetadata.IsActivity Then
                    TraceLog("VerifyActivityEntity", "Activity Entity Found: " & EntityName)
                    Return "OK"
                Else
                    TraceLog("VerifyActivityEntity", "Activity Entity Not An Activity Type " & EntityName)
                    Return "Not an Activity Entity"
                End If
            End If
        Catch ex As Exception

            ' The fallback to "mas_webchat" runs only when the error message matches this exact
            ' text. Any other failure returns "No Entity".
            If ex.Message = "Could not find an entity with specified entity name: " & EntityName Then
                ' with configuration of objects from mscrm it may generate 'new_' in the logical name, so add an additional check here
                ' 2013 and subsequently is mas_webchat
                Try
                    Dim acOb2 As New RetrieveEntityRequest()
                    acOb2.LogicalName = "mas_webchat"
                    acOb2.EntityFilters = EntityFilters.Entity
                    acOb2.RetrieveAsIfPublished = True

                    'Note here that the RetrieveEntity request is being executed
                    Dim resp2 As RetrieveEntityResponse = CRM.Execute(acOb2)
                    EntityName = "mas_webchat"
                    TraceLog("VerifyActivityEntity", "Activity Entity Found: " & EntityName)
                    Return "OK"
                Catch exX As Exception
                    TraceLog("VerifyActivityEntity", "Activity Entity Not Found: " & EntityName)
                    Return "No Entity"
                End Try
            Else
                TraceLog("VerifyActivityEntity", "Activity Entity Not Found: " & EntityName)
                Return "No Entity"
            End If
        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' Queues an update when the visitor has a CRMID and a create otherwise. The request id string
    ''' links the response back to this visitor, and HandleUpdate or HandleCreate returns the
    ''' visitor through ContactReturn.
    ''' </summary>
    Public Sub UpdateContactAsync(ByVal Visitor As tpVisitorContact)
        Dim TID As String = ""
        Dim TG As New Guid
        TG = Guid.NewGuid()
        TID = TG.ToString()
        TraceLog("UpdateContactAsync", TID & " " & VisitorToString(Visitor))
        Try
            If Visitor.CRMID.Length > 0 Then
                Dim Req As New UpdateRequest
                Dim Ent As Entity
                ' ContactToEntity fills an empty CRMType with DefaultContactEntity, so the visitor
                ' stored below carries that type.
                Ent = ContactToEntity(Visitor)
                ' A CRMID that is not a GUID throws here, before the tables are touched, and is
                ' reported through NewError.
                Ent.Id = New Guid(Visitor.CRMID)
                Req.Target = Ent
                Req.RequestId = TG
                ' The tables are filled before the request is enqueued, so the worker always finds
                ' the entries when the response arrives.
                VisitorRequests.Add(TID, Visitor)
                RequestTypes.Add(TID, "UPDATE")
                TraceLog("UpdateContactAsync", TID & " ID Found so updating.")
                Requests.Enqueue(Req)
            Else
                Dim Req As New CreateRequest
                Dim Ent As Entity
                Ent = ContactToEntity(Visitor)
                ' The client picks the new record's id. HandleCreate then copies the id from the
                ' response into the visitor.
                Ent.Id = Guid.NewGuid
                Req.Target = Ent
                Req.RequestId = TG
                VisitorRequests.Add(TID, Visitor)
                RequestTypes.Add(TID, "CREATE")
                TraceLog("UpdateContactAsync", TID & " No ID Found so creating.")
                Requests.Enqueue(Req)
            End If
        Catch ex As Exception
            RaiseError(PluginError.NetworkError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a finished chat in one of three ways. With a "mas_webchat" activity name it creates
    ''' that activity. With any other activity name it creates an activity of that name using
    ''' prefixed attributes. Otherwise it creates a note, first queuing a case when incidents are
    ''' enabled and the record is not a lead. The caller visitor built below comes back through
    ''' ContactReturn with CRMID set to the new record's id.
    ''' </summary>
    Public Sub UpdateChatAsync(ByVal Chat As tpChatSession, ByVal CRMType As String, ByVal CRMID As String)
        Dim ID As Guid = Guid.NewGuid
        Dim activityID As Guid = Guid.NewGuid
        Dim crmidGuid As New Guid
        Dim TIDs As String
        Dim CreateActivity As New CreateRequest
        Dim TID As Guid = Guid.NewGuid
        TIDs = TID.ToString
        ' With no CRMID the GUID stays empty. This parse sits outside the Try, so a malformed id
        ' throws to the caller instead of raising NewError.
        If CRMID IsNot Nothing Then
            crmidGuid = New Guid(CRMID)
        End If

        TraceLog("UpdateChatAsync", TIDs & " " & ChatToString(Chat))

        Dim RT As String
        Dim Ent As Entity
        ' A placeholder visitor for the response handlers: OldCRMType "chatsession" and OldCRMID
        ' the chatting record's id.
        Dim caller As New tpVisitorContact
        caller.OldCRMType = "chatsession"
        caller.OldCRMID = CRMID
        Try

            If Settings.ChatCreatesActivity And Settings.ChatActivityName = "mas_webchat" Then
                Ent = New Entity("mas_webchat")
                Ent.Item("activityid") = activityID
                Ent.Item("mas_webchatid") = Chat.ChatUID

                'Set the From and To party for the email.
                If CRMID IsNot Nothing Then
                    ' Create the sender ActivityParty object and add it to the from field.   
                    Dim fromParty As New Entity("activityparty")
                    fromParty("partyid") = New EntityReference(CRMType, crmidGuid)
                    Ent.Item("from") = New EntityCollection(New Entity() {fromParty})
                End If
                ' Create the receiver ActivityParty object and add it to the to field  
                Dim toParty As New Entity("activityparty")
                toParty("partyid") = New EntityReference("systemuser", CurrentUserID)
                Ent.Item("to") = New EntityCollection(New Entity() {toParty})

                Ent.Item("description") = "Visitor chatted from " & Chat.IP & " as " & Chat.VisitorName & vbCrLf & vbCrLf & Chat.Text
                ' Builds a subject like "Chat with Op (u1) on d1". The user name in parentheses
                ' appears only when it is not empty.
                Ent.Item("subject") = "Chat with " & Chat.OperatorName & IIf(Chat.UserName.Length > 0, " (" & Chat.UserName & ")", "") & " on " & Chat.Domain
                ' A start or finish in the sentinel year is replaced by the fixed fallback date
                ' before being written and used for the duration.
                If Chat.ChatStarted.Year = 1899 Then
                    TraceLog("UpdateChatAsync", TIDs & " chatstarted was null 1899")
                    Chat.ChatStarted = #1/1/1900#
                End If
                If Chat.ChatFinished.Year = 1899 Then
                    TraceLog("UpdateChatAsync", TIDs & " chatfinished was null 1899")
                    Chat.ChatFinished = #1/1/1900#
                End If
                Ent.Item("actualstart") = Chat.ChatStarted
                Ent.Item("actualend") = Chat.ChatFinished
                ' DateDiff counts minute boundaries crossed. From 10:00:59 to 10:01:00 it gives 1,
                ' and from 10:00 to 10:47 it gives 47.
                Ent.Item("actualdurationminutes") = CInt(DateDiff(DateInterval.Minute, Chat.ChatStarted, Chat.ChatFinished))


                RT = "WEBCHAT"
                CreateActivity.Target = Ent
                CreateActivity.RequestId = TID
                caller.CRMType = "webchat"
                RequestTypes.Add(TIDs, RT)
                VisitorRequests(TIDs) = caller
                TraceLog("UpdateChatAsync", TIDs & " trying custom create mas_webchat.")
                Requests.Enqueue(CreateActivity)
            Else

                If Settings.ChatCreatesActivity Then


                    '-------DEPENDS ON A SPECIFIC CUSTOM ACTIVITY


                    Dim EntPrefix As String = Split(Settings.ChatActivityName, "_")(0)
                    Ent = New Entity(Settings.ChatActivityName)
                    Ent.Item("activityid") = activityID
                    Ent.Item(EntPrefix & "_chatuid") = Chat.ChatUID
                    Ent.Item(EntPrefix & "_domain") = Chat.Domain
                    Ent.Item(EntPrefix & "_ipaddress") = Chat.IP
                    Ent.Item(EntPrefix & "_operatorname") = Chat.OperatorName
                    Ent.Item(EntPrefix & "_requesteddepartment") = Chat.RequestedDepartment
                    Ent.Item(EntPrefix & "_requestedlanguage") = Chat.RequestedLanguage
                    Ent.Item(EntPrefix & "_requestedskills") = Chat.RequestedSkills
                    Ent.Item(EntPrefix & "_surveydata") = Chat.SurveyData
                    Ent.Item(EntPrefix & "_username") = Chat.UserName
                    Ent.Item(EntPrefix & "_visitorname") = Chat.VisitorName

                    Ent.Item("description") = "Visitor chatted from " & Chat.IP & " as " & Chat.VisitorName & vbCrLf & vbCrLf & Chat.Text
                    Ent.Item("subject") = "Chat with " & Chat.OperatorName & IIf(Chat.UserName.Length > 0, " (" & Chat.UserName & ")", "") & " on " & Chat.Domain
                    If Chat.ChatStarted.Year = 1899 Then
                        TraceLog("UpdateChatAsync", TIDs & " chatstarted was null 1899")
                        Chat.ChatStarted = #1/1/1900#
                    End If
                    If Chat.ChatFinished.Year = 1899 Then
                        TraceLog("UpdateChatAsync", TIDs & " chatfinished was null 1899")
                        Chat.ChatFinished = #1/1/1900#
                    End If
                    Ent.Item("actualstart") = Chat.ChatStarted
                    Ent.Item("actualend") = Chat.ChatFinished
                    Ent.Item("actualdurationminutes") = CInt(DateDiff(DateInterval.Minute, Chat.ChatStarted, Chat.ChatFinished))

                    If CRMID IsNot Nothing Then

                        ' Create the sender ActivityParty object and add it to the from field.   
                        Dim fromParty As New Entity("activityparty")
                        fromParty("partyid") = New EntityReference(CRMType, crmidGuid)
                        Ent.Item("from") = New EntityCollection(New Entity() {fromParty})
                        ' Unlike the "mas_webchat" branch, this branch also links the activity to
                        ' the chatting record as its regarding object.
                        Ent.Item("regardingobjectid") = New EntityReference(CRMType, crmidGuid)
                    End If

                    ' Create the receiver ActivityParty object and add it to the to field  
                    Dim toParty As New Entity("activityparty")
                    toParty("partyid") = New EntityReference("systemuser", CurrentUserID)
                    Ent.Item("to") = New EntityCollection(New Entity() {toParty})


                    RT = "WEBCHAT"
                    CreateActivity.Target = Ent
                    CreateActivity.RequestId = TID
                    caller.CRMType = "webchat"
                    RequestTypes.Add(TIDs, RT)
                    VisitorRequests(TIDs) = caller
                    Requests.Enqueue(CreateActivity)
                    TraceLog("UpdateChatAsync", TIDs & " creating chat activity.")
                Else
                    ' The case is built only for record types other than lead, compared
                    ' case-insensitively. Its id is activityID, which lets the note below point at
                    ' it before the case exists.
                    If Settings.ChatCreatesIncident And CRMType.ToLower <> "lead" Then
                        Ent = New Entity("incident")
                        Ent.Item("incidentid") = activityID
                        Ent.Item("title") = "Chat with " & Chat.OperatorName & IIf(Chat.UserName.Length > 0, " (" & Chat.UserName & ")", "") & " on " & Chat.Domain
                        Ent.Item("description") = "Visitor chatted from " & Chat.IP & " as " & Chat.VisitorName & vbCrLf

                        'this won't work for leads, only accounts and contacts
                        If CRMID IsNot Nothing And (CRMType.ToLower = "account" Or CRMType.ToLower = "contact") Then
                            Ent.Item("customerid") = New EntityReference(CRMType, crmidGuid)
                        End If
                        RT = "INCIDENT"
                        CreateActivity.Target = Ent
                        CreateActivity.RequestId = TID
                        caller.CRMType = "incident"
                        RequestTypes.Add(TIDs, RT)
                        ' Stores the note id with the case id as its value. When the note's create
                        ' response comes back, HandleCreate finds the case here and opens it.
                        RequestTypes.Add(ID.ToString, activityID.ToString)
                        Requests.Enqueue(CreateActivity)
                        ' Should block here until the case is created
                        ' Have to add the annotation and link to the specific case
                        CreateActivity = New CreateRequest
                        TID = Guid.NewGuid()
                        TIDs = TID.ToString
                        TraceLog("UpdateChatAsync", TIDs & " creating incident.")
                    End If
                    RT = "CHAT"
                    If CRMType.ToLower = "case" Then CRMType = "incident"
                    Ent = New Entity("annotation")
                    Ent.Item("annotationid") = ID
                    Ent.Item("subject") = "Chat with " & Chat.OperatorName & IIf(Chat.UserName.Length > 0, " (" & Chat.UserName & ")", "") & " on " & Chat.Domain
                    Ent.Item("notetext") = "Visitor chatted from " & Chat.IP & " as " & Chat.VisitorName & vbCrLf & vbCrLf & Chat.Text
                    ' The test matches the one that queued the case, because CRMType has at most
                    ' changed from "case" to "incident". When it holds, the note hangs on the new
                    ' case; otherwise it hangs on the chatting record.
                    If Settings.ChatCreatesIncident And CRMType.ToLower <> "lead" Then
                        Ent.Item("objectid") = New EntityReference("incident", activityID)
                    Else : Ent.Item("objectid") = New EntityReference(CRMType, crmidGuid)
                    End If
                    Ent.Id = ID
                    CreateActivity.Target = Ent
                    CreateActivity.RequestId = TID
                    caller.CRMType = "annotation"
                    RequestTypes.Add(TIDs, RT)
                    VisitorRequests(TIDs) = caller
                    TraceLog("UpdateChatAsync", TIDs & " adding notes.")

                    Requests.Enqueue(CreateActivity)
                End If
            End If

        Catch ex As Exception
            TraceLog("UpdateChatAsync", " Exception " & ex.Message)
            RaiseError(PluginError.NetworkError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a lookup for a visitor in one of three ways. A plain CRMID is fetched directly with
    ''' every column (kind GET). A CRMID of the form "search:attribute|value" becomes an equality
    ''' query on the visitor's CRMType. A missing or empty CRMID searches accounts by company name
    ''' or email (kind AUTO). Each way finishes in HandleRetrieve or HandleRetrieveMultiple.
    ''' </summary>
    Public Sub GetContactAsync(ByVal Visitor As tpVisitorContact)
        Dim TID As String
        Dim TG As New Guid
        TG = Guid.NewGuid()
        TID = TG.ToString()
        TraceLog("GetContactAsync", TID & " " & VisitorToString(Visitor))

        If Visitor.CRMID IsNot Nothing AndAlso Not Visitor.CRMID.StartsWith("search:") Then
            'simple get

            If Visitor.CRMID.Length > 0 Then
                Try
                    Dim VID As New Guid(Visitor.CRMID)
                    Dim GetReq As New RetrieveRequest
                    Dim TestReq As New RetrieveRequest

                    TestReq.Target = New EntityReference(Visitor.CRMType, VID)
                    TestReq.ColumnSet = New ColumnSet(True)
                    TestReq.RequestId = TG
                    VisitorRequests.Add(TID, Visitor)
                    ' Any failure in this block, including a CRMID that is not a GUID, goes to
                    ' NewError, and the search path below does not run.
                    RequestTypes.Item(TID) = "GET"
                    Requests.Enqueue(TestReq)
                    TraceLog("GetContactAsync", TID & " Simple Get of " & Visitor.CRMType & " " & Visitor.CRMID)

                Catch ex As Exception
                    TraceLog("GetContactAsync", " Exception " & ex.Message)
                    RaiseError(PluginError.NetworkError, ex)
                End Try
                Exit Sub
            End If
        End If

        Try
            Dim Query As New QueryExpression
            Dim Filter As New FilterExpression
            Dim MatchName As String
            Dim SearchName As String

            If Visitor.CRMID IsNot Nothing AndAlso Visitor.CRMID.StartsWith("search:") Then
                ' For "search:accountnumber|A100", the inner split gives "accountnumber|A100", so
                ' MatchName is "accountnumber", and the split on "|" gives SearchName "A100".
                MatchName = Split(Split(Visitor.CRMID, ":")(1), "|")(0)
                SearchName = Split(Visitor.CRMID, "|")(1)
                Filter.AddCondition(New ConditionExpression(MatchName, ConditionOperator.Equal, SearchName))
                Query.EntityName = Visitor.CRMType
                TraceLog("GetContactAsync", TID & " Custom Search " & Visitor.CRMID)
            Else
                ' With neither email nor company there is nothing to match. Nothing is queued, and
                ' no event follows.
                If Visitor.Email.Length = 0 And Visitor.Company.Length = 0 Then Exit Sub
                ' Or makes a match on either the company name or the email enough.
                ' HandleRetrieveMultiple uses only the first account returned.
                Filter.FilterOperator = LogicalOperator.Or
                If Visitor.Company.Length > 0 Then
                    Filter.AddCondition(New ConditionExpression("name", ConditionOperator.Equal, Visitor.Company))
                End If
                If Visitor.Email.Length > 0 Then
                    Filter.AddCondition(New ConditionExpression("emailaddress1", ConditionOperator.Equal, Visitor.Email))
                End If
                Query.EntityName = "account"
                TraceLog("GetContactAsync", TID & " Standard Search ")
            End If
            Query.Criteria = Filter
            Query.ColumnSet = New ColumnSet(True)
            Dim Req As New RetrieveMultipleRequest
            Req.Query = Query
            Req.RequestId = TG
            VisitorRequests.Add(TID, Visitor)
            RequestTypes.Add(TID, "AUTO")
            Requests.Enqueue(Req)
        Catch ex As Exception
            TraceLog("GetContactAsync", " Exception " & ex.Message)
            RaiseError(PluginError.NetworkError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a list search whose results come back through ContactsReturn. The contact type is
    ''' matched case-insensitively. A search mapping in Settings takes precedence: its FetchXML is
    ''' used when present, and its field list otherwise. Without a mapping, built-in fields are used
    ''' for lead, account, contact and case. Any other type gets no conditions.
    ''' </summary>
    Public Sub SearchAsync(ByVal ContactType As String, ByVal SearchFor As String)
        Dim TID As String = ""
        Dim NewQuery As New QueryExpression
        Dim Filter As New FilterExpression
        Dim sm As SearchMapping
        Dim xmls As String = ""

        TraceLog("SearchAsync", " Full Search " & ContactType & " for: " & SearchFor)
        LastSearch = SearchFor
        Dim SearchExact As String = SearchFor
        ' Wrapping the text in % turns each Like condition into a contains match, so "smi" finds
        ' "Smith".
        SearchFor = "%" & SearchFor & "%"

        If Settings.GetSearchMappings.ContainsKey(ContactType.ToLower) Then
            sm = Settings.GetSearchMappings()(ContactType.ToLower)
            If sm.FetchXML.Length > 0 Then
                ' The FetchXML may use %SearchFor% for the wrapped text and %SearchExact% for the
                ' raw text. Both are XML-escaped first, so characters such as < and & cannot break
                ' the XML.
                xmls = Replace(sm.FetchXML, "%SearchFor%", System.Security.SecurityElement.Escape(SearchFor))
                xmls = Replace(xmls, "%SearchExact%", System.Security.SecurityElement.Escape(SearchExact))
            Else
                For Each A As String In sm.SearchFields
                    Filter.AddCondition(New ConditionExpression(A.ToLower, ConditionOperator.Like, SearchFor))
                Next
            End If
        Else
            If ContactType.ToLower = "lead" Then
                Filter.AddCondition(New ConditionExpression("lastname", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("companyname", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("firstname", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("emailaddress1", ConditionOperator.Like, SearchFor))
            ElseIf ContactType.ToLower = "account" Then
                Filter.AddCondition(New ConditionExpression("name", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("emailaddress1", ConditionOperator.Like, SearchFor))
            ElseIf ContactType.ToLower = "contact" Then
                Filter.AddCondition(New ConditionExpression("firstname", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("lastname", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("emailaddress1", ConditionOperator.Like, SearchFor))
            ElseIf ContactType.ToLower = "case" Then
                ' Cases are stored as incident, so the query entity name is switched here.
                ContactType = "incident"
                Filter.AddCondition(New ConditionExpression("ticketnumber", ConditionOperator.Like, SearchFor))
                Filter.AddCondition(New ConditionExpression("title", ConditionOperator.Like, SearchFor))

            End If
        End If
        Dim Req As New RetrieveMultipleRequest
        If xmls.Length = 0 Then
            ' Conditions are joined with Or, so matching any one field is enough. An empty filter
            ' places no restriction on the entity.
            Filter.FilterOperator = LogicalOperator.Or
            NewQuery.Criteria = Filter
            NewQuery.ColumnSet = New ColumnSet(True)
            NewQuery.EntityName = ContactType.ToLower
            Req.Query = NewQuery
        Else
            Dim testFetch As New FetchExpression(xmls)
            Req.Query = testFetch
        End If

        Dim TG As New Guid
        TG = Guid.NewGuid()
        TID = TG.ToString()
        ' Only the kind is recorded, with no visitor. HandleRetrieveMultiple builds every result
        ' from the entities themselves.
        RequestTypes.Add(TID, "SEARCH")
        Req.RequestId = TG
        Requests.Enqueue(Req)

    End Sub

#End Region

#Region "Internal Methods"
    Public Function NewID() As String
        Dim G As Guid
        G = Guid.NewGuid
        NewID = G.ToString
    End Function

    ''' <summary>
    ''' Runs on the worker. It resolves the server configuration from the stored fields and limits
    ''' TLS to versions 1.2 and 1.1 for the whole process before connecting. WhoAmI confirms the
    ''' connection and supplies the user id, and Ready is set only if every required step succeeds.
    ''' </summary>
    Public Sub DoLogin()
        Try
            Dim serverConnect As New ServerConnection()
            Dim myServerConfiguration = New ServerConnection.Configuration()
            myServerConfiguration = serverConnect.GetServerConfiguration(m_url, m_username, m_password, m_domain, m_organization)
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11
            CRMProxy = New OrganizationServiceProxy(myServerConfiguration.OrganizationUri,
                                     myServerConfiguration.HomeRealmUri,
                                     myServerConfiguration.Credentials,
                                     myServerConfiguration.DeviceCredentials)

            CRM = CRMProxy


            Dim Request = New OrganizationRequest("WhoAmI")
            Dim Response = CRM.Execute(Request)
            Parent.MainURL = myServerConfiguration.WebApplication.ToString
            If Not Parent.MainURL.EndsWith("/") Then Parent.MainURL = Parent.MainURL & "/"
            ' The record URL template. HandleCreate replaces {type} with a type code and the inner
            ' {crmid} with the new id, which leaves the id wrapped in braces: an id of abc gives
            ' id={abc}.
            Parent.MainURL = Parent.MainURL & "main.aspx?etc={type}&id={{crmid}}&pagetype=entityrecord"
            CurrentUserID = Response("UserId")


            ' read the object type code if we're using this
            If Settings.ChatCreatesActivity Then
                Try

                    ' What if it's not quarovio_webchat?
                    If String.IsNullOrEmpty(Settings.ChatActivityName) Then Settings.ChatActivityName = "quarovio_webchat"

                    Dim activityOb As New RetrieveEntityRequest()
                    activityOb.LogicalName = Settings.ChatActivityName
                    activityOb.EntityFilters = EntityFilters.Entity

                    'Note here that the RetrieveEntity request is being executed
                    Dim resp2 As RetrieveEntityResponse = CRM.Execute(activityOb)
                    WebChatTypeCode = resp2.EntityMetadata.ObjectTypeCode

                Catch ex As Exception
                End Try
            End If
            TraceLog("DoLogin", "Logged in as " & CurrentUserID.ToString)
            ' LoggedIn is raised before Ready becomes True. Requests queued by its handlers still
            ' wait in the queue and run on later passes.
            RaiseEvent LoggedIn()
            Ready = True
        Catch ex As Exception
            TraceLog("DoLogin", " Exception " & ex.Message)
            If Not ShuttingDown Then
                ' A login failure sets ShuttingDown, which ends the worker loop until the next
                ' Login starts it again.
                ShuttingDown = True
                RaiseError(PluginError.NetworkError, ex)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Called by the worker when NeedReset is set. It disposes the current proxy and builds a new
    ''' one from the stored fields. WhoAmI is not repeated, so CurrentUserID and MainURL keep their
    ''' values from the last DoLogin.
    ''' </summary>
    Public Sub DoLogout()
        Try
            Dim serverConnect As New ServerConnection()
            Dim myServerConfiguration = New ServerConnection.Configuration()
            CRMProxy.Dispose()
            myServerConfiguration = serverConnect.GetServerConfiguration(m_url, m_username, m_password, m_domain, m_organization)
            CRMProxy = New OrganizationServiceProxy(myServerConfiguration.OrganizationUri,
                                                    myServerConfiguration.HomeRealmUri,
                                                    myServerConfiguration.Credentials,
                                                    myServerConfiguration.DeviceCredentials)

            CRM = CRMProxy
            NeedReset = False
            RaiseEvent LoggedIn()
            Ready = True
        Catch ex As Exception
            If Not ShuttingDown Then
                ShuttingDown = True
                RaiseError(PluginError.NetworkError, ex)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Handles every create response. It copies the new id into the stored visitor and removes the
    ''' visitor from the table. A case creation ends here with no event. A chat activity, and a note
    ''' whose case is recorded in RequestTypes, open the new record in the browser. Every other
    ''' create returns the visitor through ContactReturn.
    ''' </summary>
    Public Sub HandleCreate(ByRef Resp As CreateResponse, ByVal TID As String)
        Dim CI As String = ""
        Dim RT As String
        Dim RTC As String
        RT = Resp.id.ToString
        Dim V As tpVisitorContact
        RTC = RequestTypes.Item(TID)
        V = VisitorRequests.Item(TID)
        V.CRMID = RT
        TraceLog("HandleCreate", " Created " & RT)
        VisitorRequests.Remove(TID)
        If Len(m_urlorg) > 0 Then CI = "/" & m_urlorg
        If RTC = "INCIDENT" Then
            Exit Sub
        ElseIf RTC = "WEBCHAT" Then
            If Settings.ChatCreatesActivity Then
                ' WebChatTypeCode fills {type}, and the new activity id fills {crmid}.
                Process.Start(Parent.MainURL.Replace("{type}", WebChatTypeCode).Replace("{crmid}", RT))
            End If
        ElseIf RTC = "CHAT" Then
            ' A case was made, and its id stored under the note's, only for a chat that is not
            ' with a lead.
            If Settings.ChatCreatesIncident AndAlso RequestTypes.ContainsKey(RT) Then
                ' This is the new ticket incident, want to open that
                RTC = RequestTypes.Item(RT)
                ' RT is the note's id. The case id stored under it by UpdateChatAsync is the
                ' record that gets opened.
                Process.Start(Parent.MainURL.Replace("{type}", "112").Replace("{crmid}", RTC))
            End If
        End If
        RaiseEvent ContactReturn(V)
    End Sub

    ''' <summary>
    ''' Updates return no data, so the visitor goes back as it was queued.
    ''' </summary>
    Public Sub HandleUpdate(ByRef Resp As UpdateResponse, ByVal TID As String)
        Dim V As tpVisitorContact
        TraceLog("HandleUpdate", " Updated " & TID)
        V = VisitorRequests.Item(TID)
        VisitorRequests.Remove(TID)
        RaiseEvent ContactReturn(V)
    End Sub

    ''' <summary>
    ''' Every string field starts out empty, so later Length checks never hit Nothing. FormData is
    ''' not among the fields set.
    ''' </summary>
    Public Function BlankVisitor() As tpVisitorContact
        With BlankVisitor
            .City = ""
            .Company = ""
            .Country = ""
            .CRMID = ""
            .CRMType = ""
            .Domain = ""
            .Email = ""
            .Fax = ""
            .FriendlyName = ""
            .IP = ""
            .Notes = ""
            .OldCRMID = ""
            .OldCRMType = ""
            .ParentID = ""
            .Phone = ""
            .PostalCode = ""
            .SiteKey = ""
            .State = ""
            .Street = ""
            .UserName = ""
            .WebAddress = ""
        End With
    End Function

    ''' <summary>
    ''' Handles AUTO lookups and SEARCH lists. With no matches, a lookup stays silent while a search
    ''' raises QueryFailed with empty text. A lookup maps only the first entity onto the stored
    ''' visitor. A search builds one visitor per entity and raises a single ContactsReturn.
    ''' </summary>
    Public Sub HandleRetrieveMultiple(ByRef Resp As RetrieveMultipleResponse, ByVal TID As String)
        Dim EntityCount As Integer = 0
        Dim NewVisitor As Boolean = (RequestTypes.Item(TID) = "AUTO")
        Dim Ent As Entity
        Dim V As tpVisitorContact = BlankVisitor()
        Dim sm As SearchMapping = Nothing

        EntityCount = Resp.EntityCollection.Entities.Count
        TraceLog("HandleRetrieveMultiple", " Found " & EntityCount & " count entities u TID" & TID)
        If EntityCount = 0 Then
            If NewVisitor = True Then
                Exit Sub
            Else
                RaiseError(PluginError.QueryFailed, "")
                Exit Sub
            End If
        End If
        If NewVisitor = True Then
            Ent = Resp.EntityCollection.Entities(0)

            V = VisitorRequests.Item(TID)
            VisitorRequests.Remove(TID)
            If ContactMappings.ContainsKey(Ent.LogicalName.ToLower & ">tpVisitorContact") Then
                V = EntityToContact(Ent, V)
            Else
                ' Entities with no mapping get these placeholder values instead of real ids.
                V.CRMID = "new crmid"
                V.CRMType = "crm type request"
            End If
            RaiseEvent ContactReturn(V)
        Else
            'That's a workaround for campaign responses. Search results look the same but are different
            If Settings.GetSearchMappings.ContainsKey(Resp.EntityCollection.EntityName.ToLower) Then sm = Settings.GetSearchMappings()(Resp.EntityCollection.EntityName.ToLower)
            Dim V2(Resp.EntityCollection.Entities.Count - 1) As tpVisitorContact
            Dim C As Integer = 0
            For Each Vis As Entity In Resp.EntityCollection.Entities
                If sm IsNot Nothing Then
                    V = EntityToContactCustom(Vis, sm)
                Else
                    ' V carries over between passes. Because each entity has a different id,
                    ' EntityToContact starts a fresh visitor after the first pass, so no fields
                    ' leak from one result into the next. The first pass starts from BlankVisitor
                    ' with an empty id.
                    V = EntityToContact(Vis, V)
                End If
                V2(C) = V
                C += 1
            Next
            RaiseEvent ContactsReturn(LastSearch, V.CRMType, V2)
        End If
    End Sub

    ''' <summary>
    ''' Handles GET. A mapped entity is merged onto the stored visitor; an unmapped one returns the
    ''' visitor unchanged.
    ''' </summary>
    Public Sub HandleRetrieve(ByRef Resp As RetrieveResponse, ByVal TID As String)
        Dim Ent As Entity = Resp.Entity
        Dim V As tpVisitorContact
        V = VisitorRequests.Item(TID)
        TraceLog("HandleRetrieve", " TID" & TID)

        If ContactMappings.ContainsKey(Ent.LogicalName.ToLower & ">tpVisitorContact") Then V = EntityToContact(Ent, V)
        VisitorRequests.Remove(TID)
        RaiseEvent ContactReturn(V)
    End Sub

    ''' <summary>
    ''' Dispatches on ResponseName. "Search" and any other names are ignored. An exception in a
    ''' handler is reported unless shutdown is under way, so one bad response does not stop the
    ''' worker.
    ''' </summary>
    Public Sub HandleResponse(ByRef Resp As OrganizationResponse, ByVal TID As String)
        Try
            TraceLog("HandleResponse", Resp.ResponseName & " " & TID)
            Select Case Resp.ResponseName
                Case "Create"
                    HandleCreate(TryCast(Resp, CreateResponse), TID)
                Case "Retrieve"
                    HandleRetrieve(TryCast(Resp, RetrieveResponse), TID)
                Case "RetrieveMultiple"
                    HandleRetrieveMultiple(TryCast(Resp, RetrieveMultipleResponse), TID)
                Case "Search"
                Case "Update"
                    HandleUpdate(TryCast(Resp, UpdateResponse), TID)
            End Select
        Catch ex As Exception
            TraceLog("HandleResponse", " Exception " & ex.Message)
            If Not ShuttingDown Then RaiseError(PluginError.NetworkError, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs when the worker gets the fault code it checks for. The visitor's id and type are
    ''' cleared, so the receiver knows its stored record reference no longer applies.
    ''' </summary>
    Private Sub HandleDeleted(ByVal TID As String)
        Dim V As tpVisitorContact
        V = VisitorRequests.Item(TID)
        V.CRMID = ""
        V.CRMType = ""
        VisitorRequests.Remove(TID)

        RaiseEvent ContactReturn(V)
    End Sub

    ''' <summary>
    ''' The worker loop. Each pass rebuilds the proxy if requested, logs in if not Ready, then runs
    ''' at most one queued request and sleeps 1 ms. TID is set before Execute so the catch blocks
    ''' know which request failed. After a failed login sets ShuttingDown, the loop ends at the end
    ''' of that pass.
    ''' </summary>
    Public Sub thread_run()
        Dim Req As OrganizationRequest
        Dim Resp As OrganizationResponse
        Dim TID As String = ""
        While Not ShuttingDown
            Try
                If NeedReset Then
                    DoLogout()
                End If
                If Not Ready Then DoLogin()

                If Requests.Count > 0 Then
                    Req = Requests.Dequeue
                    TID = Req.RequestId.ToString
                    Resp = CRM.Execute(Req)
                    HandleResponse(Resp, TID)
                End If
            Catch ex As FaultException(Of OrganizationServiceFault)
                TraceLog("Thread", " Fault Exception " & ex.Message)
                ' Only this one error code is turned into a visitor reset. Other service faults
                ' are reported as "[code] message".
                If ex.Detail.ErrorCode = -2147220969 Then
                    HandleDeleted(TID)
                Else
                    If Not ShuttingDown Then RaiseError(PluginError.NetworkError, "[" & ex.Detail.ErrorCode & "] " & ex.Detail.Message)
                End If
            Catch ex As Exception
                TraceLog("Thread", " Exception " & ex.Message)
                If Not ShuttingDown Then RaiseError(PluginError.NetworkError, ex)
            End Try

            System.Threading.Thread.Sleep(1)
        End While
    End Sub

    ''' <summary>
    ''' Builds a create or update target from a visitor. For each key in the visitor-to-entity
    ''' mapping, the attribute is set to the resolved field or template. For a lead, subject becomes
    ''' "Visitor on website d1" when Domain is d1. V is ByRef so that the default type chosen here
    ''' reaches the caller.
    ''' </summary>
    Public Function ContactToEntity(ByRef V As tpVisitorContact) As Entity
        Dim EName As String
        Dim Key As String
        Dim EM As EntityMapping
        If V.CRMType.Length = 0 Then
            EName = DefaultContactEntity
            V.CRMType = DefaultContactEntity
        Else
            EName = V.CRMType
        End If
        ContactToEntity = New Entity(EName)
        ContactToEntity.Attributes = New AttributeCollection
        ' The lookup uses the entity name as given, so CRMType must match the lowercase mapping
        ' keys.
        EM = VisitorMappings.Item("tpVisitorContact>" & ContactToEntity.LogicalName)
        For Each Key In EM.Keys
            ' Each attribute is set inside its own Try, so one failing field is logged and skipped
            ' while the rest are still set.
            Try
                ContactToEntity.Item(Key) = EM.VE(V, EM.Item(Key))
            Catch ex As Exception
                TraceLog("ContactToEntity", " Exception " & ex.Message)
                Debug.Print(Key)
            End Try
        Next
    End Function

    ''' <summary>
    ''' Turns an attribute into one CSV-safe value. In strings, commas and CRLF pairs are replaced
    ''' by distinct control characters, so the later comma join keeps one value per column. Option
    ''' sets give their integer, references give "logicalname id", and aliased values give their
    ''' inner value.
    ''' </summary>
    Private Function AttributeToString(ByVal Att As Object) As String
        If TypeOf (Att) Is String Then
            Dim S As String
            S = DirectCast(Att, String)
            S = S.Replace(",", ChrW(&H1E))
            S = S.Replace(vbCrLf, ChrW(&H1B))
            AttributeToString = S
        ElseIf TypeOf (Att) Is OptionSetValue Then
            AttributeToString = DirectCast(Att, OptionSetValue).Value.ToString
        ElseIf TypeOf (Att) Is EntityReference Then
            Dim Ent As EntityReference = Att
            AttributeToString = Ent.LogicalName & " " & Ent.Id.ToString
        ElseIf TypeOf (Att) Is AliasedValue Then
            Dim Ali As AliasedValue = Att
            AttributeToString = Ali.Value.ToString
        Else
            Try
                AttributeToString = Att.ToString
            Catch ex As Exception
                TraceLog("AttributeToString", " Exception " & ex.Message)
                AttributeToString = ""
            End Try

        End If
    End Function
    ''' <summary>
    ''' Builds a search result for a custom search mapping. OldCRMType "CUSTOM" marks it, and
    ''' FormData joins the configured columns in order with commas, leaving missing attributes
    ''' empty. For columns name and city with no city, the result is "x,".
    ''' </summary>
    Public Function EntityToContactCustom(ByVal entity As Entity, ByRef CM As SearchMapping) As tpVisitorContact
        Dim data As New ArrayList
        EntityToContactCustom.OldCRMID = ""
        EntityToContactCustom.OldCRMType = "CUSTOM"
        EntityToContactCustom.CRMID = entity.Id.ToString
        EntityToContactCustom.CRMType = entity.LogicalName.ToLower
        For Each A As String In CM.ColumnFields
            If Not entity.Attributes.Contains(A) Then
                data.Add("")
            Else
                data.Add(AttributeToString(entity.Attributes(A)))
            End If
        Next
        EntityToContactCustom.FormData = Join(data.ToArray, ",")
    End Function

    ''' <summary>
    ''' Merges an entity into visitor V. The previous id and type are kept in the Old fields. When
    ''' the entity's id differs from a non-empty old id, or the old id is Nothing, a fresh visitor
    ''' with only the id and type is used instead, so another record's fields are not carried over.
    ''' The Old values are not kept in that fresh visitor. Each field takes its mapped attribute or
    ''' template and keeps its current value when that is missing.
    ''' </summary>
    Public Function EntityToContact(ByVal entity As Entity, ByVal V As tpVisitorContact) As tpVisitorContact
        Dim EM As EntityMapping
        V.OldCRMID = V.CRMID
        V.OldCRMType = V.CRMType
        V.CRMType = entity.LogicalName.ToLower
        EM = ContactMappings.Item(entity.LogicalName.ToLower & ">tpVisitorContact")

        If EM Is Nothing Then
            Dim NVis As tpVisitorContact
            ' With no mapping, the error is raised and an empty visitor is returned.
            RaiseError(PluginError.NetworkError, "No entity mapping exists from " & entity.LogicalName & " to tpVisitorContact")
            Return NVis

        End If

        With EM
            V.CRMID = .FE(entity, EM.Item("crmid"), V.CRMID)
            If V.OldCRMID Is Nothing Then
                V = New tpVisitorContact With {.CRMID = V.CRMID, .CRMType = V.CRMType}
            ElseIf V.OldCRMID.Length > 0 And V.CRMID <> V.OldCRMID Then
                V = New tpVisitorContact With {.CRMID = V.CRMID, .CRMType = V.CRMType}
            End If

            V.City = .FE(entity, EM.Item("city"), V.City)
            V.Company = .FE(entity, EM.Item("company"), V.Company)
            V.Country = .FE(entity, EM.Item("country"), V.Country)
            V.Email = .FE(entity, EM.Item("email"), V.Email)
            V.Fax = .FE(entity, EM.Item("fax"), V.Fax)
            V.FriendlyName = .FE(entity, EM.Item("friendlyname"), V.FriendlyName)
            V.Notes = .FE(entity, EM.Item("notes"), V.Notes)
            V.ParentID = .FE(entity, EM.Item("parentid"), V.ParentID)
            V.Phone = .FE(entity, EM.Item("phone"), V.Phone)
            V.PostalCode = .FE(entity, EM.Item("postalcode"), V.PostalCode)
            V.State = .FE(entity, EM.Item("state"), V.State)
            V.Street = .FE(entity, EM.Item("street"), V.Street)
            V.WebAddress = .FE(entity, EM.Item("webaddress"), V.WebAddress)
            'crmtype is special here.  Format is ~{} 
            V.CRMType = .FE(entity, EM.Item("crmtype"), entity.LogicalName.ToLower)
        End With
        Return V
    End Function

    ''' <summary>
    ''' The worker stops after finishing its current pass. TraceLog calls after the writer closes
    ''' fail silently.
    ''' </summary>
    Public Sub Shutdown()
        ShuttingDown = True
        If mWriter IsNot Nothing Then mWriter.Close()
    End Sub
    ''' <summary>
    ''' Builds a multi-line dump of every visitor field for the trace log.
    ''' </summary>
    Public Function VisitorToString(ByVal V As tpVisitorContact) As String
        Dim Buf As New StringBuilder
        Try
            Buf.AppendLine("City: " & V.City)
            Buf.AppendLine("Company: " & V.Company)
            Buf.AppendLine("Country: " & V.Country)
            Buf.AppendLine("CRMID: " & V.CRMID)
            Buf.AppendLine("CRMType: " & V.CRMType)
            Buf.AppendLine("Domain: " & V.Domain)
            Buf.AppendLine("Email: " & V.Email)
            Buf.AppendLine("Fax: " & V.Fax)
            Buf.AppendLine("FormData: " & V.FormData)
            Buf.AppendLine("FriendlyName: " & V.FriendlyName)
            Buf.AppendLine("IP: " & V.IP)
            Buf.AppendLine("Notes: " & V.Notes)
            Buf.AppendLine("OldCRMID: " & V.OldCRMID)
            Buf.AppendLine("OldCRMType: " & V.OldCRMType)
            Buf.AppendLine("ParentID: " & V.ParentID)
            Buf.AppendLine("Phone: " & V.Phone)
            Buf.AppendLine("PostalCode: " & V.PostalCode)
            Buf.AppendLine("SiteKey: " & V.SiteKey)
            Buf.AppendLine("State: " & V.State)
            Buf.AppendLine("Street: " & V.Street)
            Buf.AppendLine("UserName: " & V.UserName)
            Buf.AppendLine("WebAddress: " & V.WebAddress)
        Catch ex As Exception
            Buf.AppendLine("Serialization of V failed")
        End Try
        Return Buf.ToString
    End Function

    ''' <summary>
    ''' Builds a trace dump of a chat. The start and finish show only the time of day, and the chat
    ''' text is left out.
    ''' </summary>
    Public Function ChatToString(ByVal Chat As tpChatSession) As String
        Dim Buf As New StringBuilder
        Try
            Buf.AppendLine("ChatFinished: " & Chat.ChatFinished.ToLongTimeString)
            Buf.AppendLine("ChatStarted: " & Chat.ChatStarted.ToLongTimeString)
            Buf.AppendLine("ChatState: " & Chat.ChatState)
            Buf.AppendLine("ChatUID: " & Chat.ChatUID)
            Buf.AppendLine("Domain: " & Chat.Domain)
            Buf.AppendLine("IP: " & Chat.IP)
            Buf.AppendLine("OperatorName: " & Chat.OperatorName)
            Buf.AppendLine("RequestedDepartment: " & Chat.RequestedDepartment)
            Buf.AppendLine("RequestedLanguage: " & Chat.RequestedLanguage)
            Buf.AppendLine("RequestedSkills: " & Chat.RequestedSkills)
            Buf.AppendLine("SiteKey: " & Chat.SiteKey)
            Buf.AppendLine("SurveyData: " & Chat.SurveyData)
            Buf.AppendLine("Text: not included")
            Buf.AppendLine("UserName: " & Chat.UserName)
            Buf.AppendLine("VisitorName: " & Chat.VisitorName)
        Catch ex As Exception
            TraceLog("ChatToString", " Exception " & ex.Message)
            Buf.AppendLine("Serialization of C failed.")
        End Try
        Return Buf.ToString
    End Function

    ''' <summary>
    ''' Writes one UTC-stamped line and flushes it at once, so the file is current even if the
    ''' process dies. Every error is swallowed, so logging never interrupts the caller.
    ''' </summary>
    Public Sub TraceLog(ByVal EventType As String, ByVal Message As String)
        Try
            Dim UTCTime As Date, LocalTime As Date
            LocalTime = Now
            UTCTime = LocalTime.ToUniversalTime

            If Not mWriter Is Nothing Then
                mWriter.WriteLine(UTCTime & " - [" & EventType & "] " & Message)
                mWriter.Flush()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region
End Class
