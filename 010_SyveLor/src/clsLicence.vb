Namespace SyveLor
''' <summary>
''' What the connected server tells this client about its licence and this login: the addresses
''' of its chat, data and web chart pages, its gateway, its build and capabilities, and the
''' connection number and rights given to this operator. clsSocket fills it from the login reply,
''' and the server's messages (@RIGHTS, the named-user details) fill the rest.
''' </summary>
Public Class clsLicence
    Public Capabilities As New ServerCapabilities       'What the server supports (Version18, Version19, OpenId...)
    Public BuildVersion As Integer                      'Build number of the connected server
    Public MyConnection As Integer                      'The connection number the server gave this login
    Public MyName As String = ""                        'The operator name this login chats under
    Public MyEmail As String = ""                       'The operator's email address
    Public Rights As New clsUserRights                  'Rights the server grants this login
    Public MinimumPasswordLength As Integer = 6         'Shortest password the server accepts
    Public ChatURL As String = ""                       'Base address of the visitor chat pages (ends with "/")
    Public DataPortalURL As String = ""                 'Base address of the data portal (ends with "/")
    Public WebChartsURL As String = ""                  'Base address of the web charts and web services (ends with "/")
    Public GatewayAddress As String = ""                'Host of the visitor gateway
    Public GatewayPort As Integer = 80                  'Gateway port for http
    Public GatewayPortSSL As Integer = 443              'Gateway port for https
End Class
End Namespace
