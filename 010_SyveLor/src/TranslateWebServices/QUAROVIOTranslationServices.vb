Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace SyveLor.com.whoson.translate

    ''' <summary>
    ''' SOAP client of the translation web service (psltranslationservices.asmx), which can't be
    ''' had here. Only the call its callers use: Translate, which sends a text with the site's
    ''' translation account and returns it in another language.
    ''' </summary>
    <WebServiceBinding(Name:="TranslationServicesSoap", [Namespace]:=QUAROVIOTranslationServices.ServiceNamespace),
     DesignerCategory("code")>
    Public Class QUAROVIOTranslationServices
        Inherits SoapHttpClientProtocol

        Friend Const ServiceNamespace As String = "http://www.livechat-vendor.example/webservices/translate/"

        Public Sub New()
            ' The built-in address; clsServer replaces it when Globals.QUAROVIOTranslateURL differs.
            Me.Url = "https://translate.whoson.example/psltranslationservices.asmx"
        End Sub

        ''' <summary>Returns Text translated from FromLanguage to ToLanguage (two-letter codes).</summary>
        <SoapDocumentMethod(ServiceNamespace & "Translate", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function Translate(AuthenticationString As String, UserName As String, Password As String, Text As String, ToLanguage As String, FromLanguage As String) As String
            Dim results() As Object = Me.Invoke("Translate", New Object() {AuthenticationString, UserName, Password, Text, ToLanguage, FromLanguage})
            Return CType(results(0), String)
        End Function

    End Class

End Namespace
