'****************************************************************
'* Part of the IPWorks stand-in: the request setup that Http and
'* Rss share.
'****************************************************************
Imports System.Net

Friend Module HttpTransfer

    ''' <summary>A GET request with the redirect, proxy and timeout (seconds, 0 = none) settings applied.</summary>
    Friend Function CreateRequest(URL As String, FollowRedirects As Boolean, AutoDetectProxy As Boolean, TimeoutSeconds As Integer) As HttpWebRequest
        Dim Request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
        Request.Method = "GET"
        Request.AllowAutoRedirect = FollowRedirects
        ' Without auto-detection the request goes straight to the server.
        Request.Proxy = If(AutoDetectProxy, WebRequest.DefaultWebProxy, Nothing)
        Request.Timeout = If(TimeoutSeconds > 0, TimeoutSeconds * 1000, Threading.Timeout.Infinite)
        Request.ReadWriteTimeout = Request.Timeout
        Return Request
    End Function

End Module
