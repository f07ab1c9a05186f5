' Models the JSON reply of a discovery call, mapping each snake_case key to a property through
' Newtonsoft.Json attributes. Callers read the server, socket, client and portal addresses, the
' authentication string and the single sign-on flag from it.
Imports Newtonsoft.Json

Namespace SyveLor

    Public Structure DiscoveryResponse
        <JsonProperty("authentication_string")>
        Public Property AuthenticationString() As String

        <JsonProperty("data_url")>
        Public Property DataURL() As String

        <JsonProperty("server_host")>
        Public Property ServerHost() As String

        <JsonProperty("settings_portal_url")>
        Public Property SettingsPortalURL() As String

        ''' <summary>
        ''' If the JSON omits this key, deserialization leaves the Boolean at its default of False.
        ''' </summary>
        <JsonProperty("single_sign_on")>
        Public Property SingleSignOn() As Boolean

        <JsonProperty("webclient_url")>
        Public Property WebClientURL() As String

        <JsonProperty("websocket_address")>
        Public Property WebSocketAddress() As String
    End Structure

End Namespace
