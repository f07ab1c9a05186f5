Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Client
Imports Microsoft.Xrm.Sdk.Messages
Imports Microsoft.Xrm.Sdk.Query
Imports System.ServiceModel.Description
Imports WOClientPlugin

''' <summary>
''' The Dynamics CRM link of frmCRM4. Calls only queue a request; one worker thread logs in, runs
''' the queue in order and answers through the events, which are raised on that thread.
''' </summary>
Public Class MSDynamicsCRM

    Private crmthread As System.Threading.Thread
    Private m_username As String
    Private m_password As String
    Private m_url As String
    Private m_organization As String
    Private m_domain As String
    Private LastSearch As String

    Private CRM As IOrganizationService
    Private Requests As New Queue(Of clsCRMRequest)

    Public Ready As Boolean

#Region "Events"
    Public Event LoggedIn()
    Public Event NewError(ByVal ErrCode As WOClientPlugin.PluginError, ByVal ErrText As String)
    Public Event ContactsReturn(ByVal SearchedText As String, ByVal ContactType As String, ByVal NewContacts() As WOClientPlugin.tpVisitorContact)
    Public Event ContactReturn(ByVal NewContact As WOClientPlugin.tpVisitorContact)
#End Region

#Region "Classes"
    ''' <summary>One queued request, what it was for and the visitor it answers for.</summary>
    Private Class clsCRMRequest
        Public Request As OrganizationRequest
        Public Kind As String
        Public Visitor As tpVisitorContact
    End Class
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Stores the credentials and starts the worker, which does the real log-in. Called again
    ''' after a failed log-in, it starts a new worker with the new credentials.
    ''' </summary>
    Public Sub Login(ByVal username As String, ByVal password As String, ByVal url As String, ByVal organization As String, ByVal domain As String)
        m_username = username
        m_password = password
        m_url = url
        m_organization = organization
        m_domain = domain
        If crmthread Is Nothing Then
            crmthread = New System.Threading.Thread(AddressOf thread_run)
            crmthread.IsBackground = True
            crmthread.Start()
        End If
    End Sub

    ''' <summary>
    ''' A CRMID fetches that record; without one the visitor's company or email is looked for
    ''' among the accounts. With neither, nothing is asked.
    ''' </summary>
    Public Sub GetContactAsync(ByVal Visitor As tpVisitorContact)
        Try
            If Len(Visitor.CRMID) > 0 Then
                Dim Req As New RetrieveRequest
                Req.Target = New EntityReference(EntityName(Visitor.CRMType), New Guid(Visitor.CRMID))
                Req.ColumnSet = New ColumnSet(True)
                Enqueue(Req, "GET", Visitor)
            ElseIf Len(Visitor.Email) > 0 Or Len(Visitor.Company) > 0 Then
                Dim Query As New QueryExpression("account")
                Query.ColumnSet = New ColumnSet(True)
                Query.Criteria.FilterOperator = LogicalOperator.Or
                If Len(Visitor.Company) > 0 Then Query.Criteria.AddCondition("name", ConditionOperator.Equal, Visitor.Company)
                If Len(Visitor.Email) > 0 Then Query.Criteria.AddCondition("emailaddress1", ConditionOperator.Equal, Visitor.Email)
                Enqueue(New RetrieveMultipleRequest With {.Query = Query}, "AUTO", Visitor)
            End If
        Catch ex As Exception
            RaiseEvent NewError(PluginError.NetworkError, ex.Message)
        End Try
    End Sub

    ''' <summary>A visitor with a CRMID updates that record; one without is created, as a lead unless typed.</summary>
    Public Sub UpdateContactAsync(ByVal Visitor As tpVisitorContact)
        Try
            If Len(Visitor.CRMType) = 0 Then Visitor.CRMType = "lead"
            Dim Ent As Entity = ContactToEntity(Visitor)
            If Len(Visitor.CRMID) > 0 Then
                Ent.Id = New Guid(Visitor.CRMID)
                Enqueue(New UpdateRequest With {.Target = Ent}, "UPDATE", Visitor)
            Else
                Enqueue(New CreateRequest With {.Target = Ent}, "CREATE", Visitor)
            End If
        Catch ex As Exception
            RaiseEvent NewError(PluginError.NetworkError, ex.Message)
        End Try
    End Sub

    ''' <summary>Records of ContactType whose name fields or email contain SearchFor.</summary>
    Public Sub SearchAsync(ByVal ContactType As String, ByVal SearchFor As String)
        LastSearch = SearchFor
        Dim Query As New QueryExpression(EntityName(ContactType))
        Query.ColumnSet = New ColumnSet(True)
        Query.Criteria.FilterOperator = LogicalOperator.Or
        For Each Field As String In SearchFields(Query.EntityName)
            Query.Criteria.AddCondition(Field, ConditionOperator.Like, "%" & SearchFor & "%")
        Next
        Enqueue(New RetrieveMultipleRequest With {.Query = Query}, "SEARCH", Nothing)
    End Sub

    ''' <summary>The chat is written as a note on the record; the note comes back as a ContactReturn.</summary>
    Public Sub UpdateChatAsync(ByVal Chat As tpChatSession, ByVal CRMType As String, ByVal CRMID As String)
        Try
            Dim Ent As New Entity("annotation")
            Ent("subject") = "Chat with " & Chat.OperatorName & " on " & Chat.Domain
            Ent("notetext") = "Visitor chatted from " & Chat.IP & " as " & Chat.VisitorName & vbCrLf & vbCrLf & Chat.Text
            If Len(CRMID) > 0 Then Ent("objectid") = New EntityReference(EntityName(CRMType), New Guid(CRMID))
            Enqueue(New CreateRequest With {.Target = Ent}, "CHAT", New tpVisitorContact With {.CRMType = "annotation", .OldCRMType = "chatsession", .OldCRMID = CRMID})
        Catch ex As Exception
            RaiseEvent NewError(PluginError.NetworkError, ex.Message)
        End Try
    End Sub

    ''' <summary>The callback request is written as a phone call regarding the record.</summary>
    Public Sub UpdateCallbackAsync(ByVal Callback As tpCallback, ByVal CRMType As String, ByVal CRMID As String)
        Try
            Dim Ent As New Entity("phonecall")
            Ent("subject") = "Callback requested"
            If Len(CRMID) > 0 Then Ent("regardingobjectid") = New EntityReference(EntityName(CRMType), New Guid(CRMID))
            Enqueue(New CreateRequest With {.Target = Ent}, "CALLBACK", New tpVisitorContact With {.CRMType = "phonecall", .OldCRMType = "callback", .OldCRMID = CRMID})
        Catch ex As Exception
            RaiseEvent NewError(PluginError.NetworkError, ex.Message)
        End Try
    End Sub
#End Region

#Region "Internal Methods"
    Private Sub Enqueue(ByVal Req As OrganizationRequest, ByVal Kind As String, ByVal Visitor As tpVisitorContact)
        SyncLock Requests
            Requests.Enqueue(New clsCRMRequest With {.Request = Req, .Kind = Kind, .Visitor = Visitor})
        End SyncLock
    End Sub

    ''' <summary>The client says "case"; CRM knows the entity as "incident".</summary>
    Private Function EntityName(ByVal CRMType As String) As String
        If LCase(CRMType) = "case" Then Return "incident"
        Return LCase(CRMType)
    End Function

    Private Function SearchFields(ByVal Name As String) As String()
        Select Case Name
            Case "lead" : Return {"firstname", "lastname", "companyname", "emailaddress1"}
            Case "account" : Return {"name", "emailaddress1"}
            Case "contact" : Return {"firstname", "lastname", "emailaddress1"}
            Case "incident" : Return {"ticketnumber", "title"}
            Case Else : Return {"name"}
        End Select
    End Function

    ''' <summary>Logs in, then runs the queue in order; a failed log-in ends the worker.</summary>
    Private Sub thread_run()
        Dim Job As clsCRMRequest
        Do
            Job = Nothing
            Try
                If Not Ready Then DoLogin()
                SyncLock Requests
                    If Requests.Count > 0 Then Job = Requests.Dequeue
                End SyncLock
                If Job Is Nothing Then
                    System.Threading.Thread.Sleep(10)
                Else
                    HandleResponse(Job, CRM.Execute(Job.Request))
                End If
            Catch ex As Exception
                RaiseEvent NewError(PluginError.NetworkError, ex.Message)
                If Not Ready Then
                    crmthread = Nothing
                    Exit Sub
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The organization's service lies under the server URL and organization, as its web pages
    ''' (URL/Org/sfa/...) do. WhoAmI proves the log-in before Ready is set.
    ''' </summary>
    Private Sub DoLogin()
        Dim Credentials As New ClientCredentials
        Credentials.Windows.ClientCredential = New System.Net.NetworkCredential(m_username, m_password, m_domain)
        CRM = New OrganizationServiceProxy(New Uri(m_url.TrimEnd("/"c) & "/" & m_organization & "/XRMServices/2011/Organization.svc"), Nothing, Credentials, Nothing)
        CRM.Execute(New OrganizationRequest("WhoAmI"))
        Ready = True
        RaiseEvent LoggedIn()
    End Sub

    Private Sub HandleResponse(ByVal Job As clsCRMRequest, ByVal Resp As OrganizationResponse)
        Dim V As tpVisitorContact = Job.Visitor
        Select Case Job.Kind
            Case "GET"
                RaiseEvent ContactReturn(EntityToContact(CType(Resp, RetrieveResponse).Entity, V))
            Case "AUTO"
                ' An unknown visitor is no error: nothing comes back.
                Dim Found As EntityCollection = CType(Resp, RetrieveMultipleResponse).EntityCollection
                If Found.Entities.Count > 0 Then RaiseEvent ContactReturn(EntityToContact(Found.Entities(0), V))
            Case "SEARCH"
                Dim Found As EntityCollection = CType(Resp, RetrieveMultipleResponse).EntityCollection
                If Found.Entities.Count = 0 Then
                    RaiseEvent NewError(PluginError.QueryFailed, "")
                Else
                    Dim Contacts(Found.Entities.Count - 1) As tpVisitorContact
                    For i As Integer = 0 To Contacts.Length - 1
                        Contacts(i) = EntityToContact(Found.Entities(i), New tpVisitorContact)
                    Next
                    RaiseEvent ContactsReturn(LastSearch, Contacts(0).CRMType, Contacts)
                End If
            Case "UPDATE"
                RaiseEvent ContactReturn(V)
            Case Else
                ' A created record: the visitor, note or phone call now has its id.
                V.CRMID = CType(Resp, CreateResponse).id.ToString
                RaiseEvent ContactReturn(V)
        End Select
    End Sub

    ''' <summary>The record's fields over the visitor's; what the record lacks keeps the visitor's value.</summary>
    Private Function EntityToContact(ByVal Ent As Entity, ByVal V As tpVisitorContact) As tpVisitorContact
        V.OldCRMID = V.CRMID
        V.OldCRMType = V.CRMType
        V.CRMID = Ent.Id.ToString
        V.CRMType = If(Ent.LogicalName = "incident", "case", Ent.LogicalName)
        Select Case Ent.LogicalName
            Case "account" : V.FriendlyName = Ent.GetAttributeValue(Of String)("name")
            Case "incident" : V.FriendlyName = Ent.GetAttributeValue(Of String)("title")
            Case Else
                V.FriendlyName = Trim(Ent.GetAttributeValue(Of String)("firstname") & " " & Ent.GetAttributeValue(Of String)("lastname"))
                V.Company = If(Ent.GetAttributeValue(Of String)("companyname"), V.Company)
        End Select
        V.Phone = If(Ent.GetAttributeValue(Of String)("telephone1"), V.Phone)
        V.Email = If(Ent.GetAttributeValue(Of String)("emailaddress1"), V.Email)
        V.Fax = If(Ent.GetAttributeValue(Of String)("fax"), V.Fax)
        V.WebAddress = If(Ent.GetAttributeValue(Of String)("websiteurl"), V.WebAddress)
        V.Street = If(Ent.GetAttributeValue(Of String)("address1_line1"), V.Street)
        V.City = If(Ent.GetAttributeValue(Of String)("address1_city"), V.City)
        V.State = If(Ent.GetAttributeValue(Of String)("address1_stateorprovince"), V.State)
        V.PostalCode = If(Ent.GetAttributeValue(Of String)("address1_postalcode"), V.PostalCode)
        V.Country = If(Ent.GetAttributeValue(Of String)("address1_country"), V.Country)
        Return V
    End Function

    ''' <summary>The visitor's filled fields as a record of its CRMType; a lead gets a subject.</summary>
    Private Function ContactToEntity(ByVal V As tpVisitorContact) As Entity
        Dim Ent As New Entity(EntityName(V.CRMType))
        Dim Names() As String = Split(Trim(V.FriendlyName), " ")
        Select Case Ent.LogicalName
            Case "account"
                Ent("name") = If(Len(V.Company) > 0, V.Company, V.FriendlyName)
            Case Else
                Ent("firstname") = Names(0)
                Ent("lastname") = Names(UBound(Names))
                If Ent.LogicalName = "lead" Then
                    Ent("companyname") = V.Company
                    Ent("subject") = "Visitor on website " & V.Domain
                End If
        End Select
        Dim Fields(,) As String = {{"telephone1", V.Phone}, {"emailaddress1", V.Email}, {"fax", V.Fax}, {"websiteurl", V.WebAddress}, {"address1_line1", V.Street},
            {"address1_city", V.City}, {"address1_stateorprovince", V.State}, {"address1_postalcode", V.PostalCode}, {"address1_country", V.Country}}
        For i As Integer = 0 To Fields.GetUpperBound(0)
            If Len(Fields(i, 1)) > 0 Then Ent(Fields(i, 0)) = Fields(i, 1)
        Next
        Return Ent
    End Function
#End Region
End Class
