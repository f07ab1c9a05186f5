Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace SyveLor.CannedResponsesWebServices

    ''' <summary>
    ''' SOAP client of the server's canned response web service (CannedResponseService.asmx under
    ''' the licence's WebChartsURL), which can't be had here. It speaks the service's namespace,
    ''' the same one as the data types in Reference.vb. Only the call its callers use: the
    ''' compressed chat search, run in the background and answered by ChatSearchCompressedCompleted.
    ''' </summary>
    <WebServiceBinding(Name:="CannedResponseServiceSoap", [Namespace]:=CannedResponseService.ServiceNamespace),
     DesignerCategory("code")>
    Public Class CannedResponseService
        Inherits SoapHttpClientProtocol

        Friend Const ServiceNamespace As String = "http://www.livechat-vendor.example/webservices/kb/"

        Public Event ChatSearchCompressedCompleted As ChatSearchCompressedCompletedEventHandler

        Public Sub New()
            ' clsServer points Url at the connected server's web charts address after login.
            Me.Url = "http://localhost/CannedResponseService.asmx"
        End Sub

        ''' <summary>
        ''' Searches one site's chats between two dates for a text (empty: all chats). The reply is
        ''' "SiteKey:From:To", a line feed, then the tab-separated chat records compressed and
        ''' Base64-encoded; or "Error:" and the reason.
        ''' </summary>
        <SoapDocumentMethod(ServiceNamespace & "ChatSearchCompressed", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ChatSearchCompressed(UserName As String, Password As String, SiteKey As Integer, FromDate As Date, ToDate As Date, SearchText As String) As String
            Dim results() As Object = Me.Invoke("ChatSearchCompressed", New Object() {UserName, Password, SiteKey, FromDate, ToDate, SearchText})
            Return CType(results(0), String)
        End Function

        ''' <summary>ChatSearchCompressed on a background request; the reply comes as ChatSearchCompressedCompleted.</summary>
        Public Sub ChatSearchCompressedAsync(UserName As String, Password As String, SiteKey As Integer, FromDate As Date, ToDate As Date, SearchText As String, Optional UserState As Object = Nothing)
            Me.InvokeAsync("ChatSearchCompressed", New Object() {UserName, Password, SiteKey, FromDate, ToDate, SearchText}, AddressOf OnChatSearchCompressedCompleted, UserState)
        End Sub

        Private Sub OnChatSearchCompressedCompleted(ByVal arg As Object)
            Dim invokeArgs As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
            RaiseEvent ChatSearchCompressedCompleted(Me, New ChatSearchCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End Sub

    End Class

    Public Delegate Sub ChatSearchCompressedCompletedEventHandler(ByVal sender As Object, ByVal e As ChatSearchCompressedCompletedEventArgs)

    Public Class ChatSearchCompressedCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private ReadOnly results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>The service's reply; reading it rethrows the error of a failed call.</summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

End Namespace
