Imports System.ServiceModel
Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Messages
Imports Microsoft.Xrm.Sdk.Query

''' <summary>
''' An organization service in memory for the tests: records by entity and id, created, updated,
''' fetched and queried (Equal and Like conditions, And or Or) as the server would.
''' </summary>
Public Class CrmDouble
    Implements IOrganizationService

    ' The plug-ins call in on their worker threads while a test reads: the store is used under
    ' its lock, and Records hands out a copy.
    Private ReadOnly Store As New List(Of Entity)

    ''' <summary>
    ''' The list is a new one made under the lock, but its entities are the stored ones, so an
    ''' entity a test holds shows later updates made through Execute.
    ''' </summary>
    Public ReadOnly Property Records As List(Of Entity)
        Get
            SyncLock Store
                Return Store.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Pairs alternate attribute name and value: Add("incident", "title", "x") gives an incident
    ''' whose title is "x" and whose incidentid equals its Id. An odd count fails on Pairs(i + 1).
    ''' </summary>
    Public Function Add(ByVal Name As String, ByVal ParamArray Pairs() As String) As Entity
        Dim E As New Entity(Name, Guid.NewGuid)
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            E(Pairs(i)) = Pairs(i + 1)
        Next
        E(Name & "id") = E.Id
        SyncLock Store
            Store.Add(E)
        End SyncLock
        Return E
    End Function

    ''' <summary>
    ''' Reads through Records and so takes the lock; Execute already holds it on the same thread,
    ''' which SyncLock allows. Gives Nothing when nothing matches.
    ''' </summary>
    Public Function Find(ByVal Name As String, ByVal Id As Guid) As Entity
        Return Records.FirstOrDefault(Function(E) E.LogicalName = Name AndAlso E.Id = Id)
    End Function

    Public Function Execute(ByVal Request As OrganizationRequest) As OrganizationResponse Implements IOrganizationService.Execute
        SyncLock Store
            ' Each request is answered whole under the lock, so worker threads and test reads
            ' never meet a half-written record.
            Return Answer(Request)
        End SyncLock
    End Function

    Private Function Answer(ByVal Request As OrganizationRequest) As OrganizationResponse
        Dim Resp As OrganizationResponse
        If TypeOf Request Is CreateRequest Then
            Dim E As Entity = CType(Request, CreateRequest).Target
            ' The record takes the id the client chose, in its Id or its key attribute, else a new one.
            If E.Id = Guid.Empty Then E.Id = If(E.Contains(E.LogicalName & "id"), CType(E(E.LogicalName & "id"), Guid), Guid.NewGuid)
            E(E.LogicalName & "id") = E.Id
            ' The request's target object itself goes into the store, and its Id goes back as the
            ' response's id.
            Store.Add(E)
            Resp = New CreateResponse
            Resp("id") = E.Id
        ElseIf TypeOf Request Is UpdateRequest Then
            Dim E As Entity = CType(Request, UpdateRequest).Target
            For Each A In E.Attributes
                ' Each sent attribute overwrites or adds to the stored record; a record that is
                ' not there raises Stored's fault before anything is written.
                Stored(E.LogicalName, E.Id)(A.Key) = A.Value
            Next
            Resp = New UpdateResponse
        ElseIf TypeOf Request Is RetrieveRequest Then
            Dim Target As EntityReference = CType(Request, RetrieveRequest).Target
            Resp = New RetrieveResponse
            ' The whole stored entity comes back, whatever columns the request names.
            Resp("Entity") = Stored(Target.LogicalName, Target.Id)
        ElseIf TypeOf Request Is RetrieveMultipleRequest Then
            Dim Query As QueryExpression = CType(Request, RetrieveMultipleRequest).Query
            ' Records of the query's entity are kept when Criteria holds; only Criteria's own
            ' Conditions are read.
            Dim Found = Store.Where(Function(E) E.LogicalName = Query.EntityName AndAlso Matches(E, Query.Criteria)).ToList
            Resp = New RetrieveMultipleResponse
            Resp("EntityCollection") = New EntityCollection(Found) With {.EntityName = Query.EntityName}
        Else
            Throw New FaultException(Of OrganizationServiceFault)(New OrganizationServiceFault With {.Message = "Unknown request " & Request.RequestName})
        End If
        Resp.ResponseName = Request.RequestName
        Return Resp
    End Function

    ''' <summary>A missing record is the server's "does not exist" fault.</summary>
    Private Function Stored(ByVal Name As String, ByVal Id As Guid) As Entity
        Dim E As Entity = Find(Name, Id)
        If E Is Nothing Then Throw New FaultException(Of OrganizationServiceFault)(New OrganizationServiceFault With {.ErrorCode = -2147220969, .Message = Name & " With Id = " & Id.ToString & " Does Not Exist"})
        Return E
    End Function

    Private Function Matches(ByVal E As Entity, ByVal Filter As FilterExpression) As Boolean
        ' A filter with no conditions lets every record of the entity through.
        If Filter.Conditions.Count = 0 Then Return True
        Dim Results = Filter.Conditions.Select(Function(C) Holds(E, C))
        ' Or needs one condition to hold; any other operator needs all of them.
        If Filter.FilterOperator = LogicalOperator.Or Then Return Results.Any(Function(R) R)
        Return Results.All(Function(R) R)
    End Function

    Private Function Holds(ByVal E As Entity, ByVal C As ConditionExpression) As Boolean
        ' A missing attribute counts as an empty string, so it equals an empty wanted value.
        Dim Value As String = If(E.Contains(C.AttributeName), E(C.AttributeName).ToString, "")
        Dim Wanted As String = C.Values(0).ToString
        ' SQL's % becomes VB's * and both sides are lower-cased, so "%lee%" becomes "*lee*" and
        ' matches "Lee"; characters such as ?, # and [ keep their Like meaning.
        If C.Operator = ConditionOperator.Like Then Return LCase(Value) Like LCase(Wanted).Replace("%", "*")
        ' Every operator but Like is taken as equality ignoring case, with only the first value
        ' weighed.
        Return String.Equals(Value, Wanted, StringComparison.OrdinalIgnoreCase)
    End Function

#Region "Members the plug-ins do not call"
    ''' <summary>
    ''' These throw, so a plug-in that called them would get a NotSupportedException instead of an
    ''' answer.
    ''' </summary>
    Public Function Create(ByVal entity As Entity) As Guid Implements IOrganizationService.Create
        Throw New NotSupportedException
    End Function
    Public Function Retrieve(ByVal entityName As String, ByVal id As Guid, ByVal columnSet As ColumnSet) As Entity Implements IOrganizationService.Retrieve
        Throw New NotSupportedException
    End Function
    Public Sub Update(ByVal entity As Entity) Implements IOrganizationService.Update
        Throw New NotSupportedException
    End Sub
    Public Sub Delete(ByVal entityName As String, ByVal id As Guid) Implements IOrganizationService.Delete
        Throw New NotSupportedException
    End Sub
    Public Sub Associate(ByVal entityName As String, ByVal entityId As Guid, ByVal relationship As Relationship, ByVal relatedEntities As EntityReferenceCollection) Implements IOrganizationService.Associate
        Throw New NotSupportedException
    End Sub
    Public Sub Disassociate(ByVal entityName As String, ByVal entityId As Guid, ByVal relationship As Relationship, ByVal relatedEntities As EntityReferenceCollection) Implements IOrganizationService.Disassociate
        Throw New NotSupportedException
    End Sub
    Public Function RetrieveMultiple(ByVal query As QueryBase) As EntityCollection Implements IOrganizationService.RetrieveMultiple
        Throw New NotSupportedException
    End Function
#End Region
End Class
