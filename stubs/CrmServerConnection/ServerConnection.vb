' Stand-in for the CRM SDK's sample connection helper (ServerConnection), which no package
' serves. It holds only what MSD2011.DoLogin and DoLogout call: it forms the addresses of a
' CRM 2011 organization service from the server URL and organization name, and the client
' credentials from the user, password and domain. It asks no server anything.
Imports System.Net
Imports System.ServiceModel.Description

Namespace MSCRM2011.Microsoft.Crm.Sdk.Samples
    Public Class ServerConnection

        Public Class Configuration
            Public OrganizationUri As Uri
            Public HomeRealmUri As Uri
            Public Credentials As ClientCredentials
            Public DeviceCredentials As ClientCredentials
            Public WebApplication As Uri
        End Class

        ''' <summary>
        ''' An on-premises server carries the organization in the path (http://server/Org/); a
        ''' server whose host name begins with the organization (https://org.host/) does not.
        ''' </summary>
        Public Function GetServerConfiguration(ByVal url As String, ByVal user As String, ByVal password As String, ByVal domain As String, ByVal organization As String) As Configuration
            Dim Config As New Configuration
            Dim Root As String = url.TrimEnd("/"c)
            If Not New Uri(Root).Host.StartsWith(organization & ".", StringComparison.OrdinalIgnoreCase) Then Root = Root & "/" & organization
            Config.WebApplication = New Uri(Root & "/")
            Config.OrganizationUri = New Uri(Root & "/XRMServices/2011/Organization.svc")
            Config.Credentials = New ClientCredentials
            ' A domain means Windows sign-in; without one the name and password go as claims.
            If domain IsNot Nothing AndAlso domain.Length > 0 Then
                Config.Credentials.Windows.ClientCredential = New NetworkCredential(user, password, domain)
            Else
                Config.Credentials.UserName.UserName = user
                Config.Credentials.UserName.Password = password
            End If
            Return Config
        End Function
    End Class
End Namespace
