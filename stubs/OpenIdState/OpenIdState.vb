'****************************************************************
'* Stand-in for the OpenIdState enum of the chat server maker's
'* core assembly (not to be had). 010's ServerCapabilities.vb
'* imports that namespace for this enum alone. The order is what
'* clsServer.UsingOpenID relies on: the states strictly between
'* NotStarted and NotInitialised are an OpenId login in progress.
'****************************************************************

Public Enum OpenIdState
    ' Nothing known yet: a new server address, no OpenId reply seen.
    Init = 0
    ' No OpenId login runs: the server has it off, or the login ended.
    NotStarted = 1
    ' The server switched OpenId on: waiting for the sign-in page's token.
    Started = 2
    ' The token went back to the server: waiting for the login reply.
    Authenticating = 3
    ' The OpenId login failed: password login is used until Init again.
    NotInitialised = 4
End Enum
