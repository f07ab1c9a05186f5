'****************************************************************
'* Stand-in for nsoftware.IPWorks.Http (outside component, not
'* served here), over System.Net.HttpWebRequest. Only the members
'* 010_SyveLor calls: a blocking GET whose body goes to a download
'* stream or, chunk by chunk, to OnTransfer; redirects, proxy
'* detection, timeout, a size limit and the certificate check.
'****************************************************************
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Enum HttpFollowRedirects
    frNever = 0
    frAlways = 1
End Enum

''' <summary>Firewall settings: AutoDetect takes the system's proxy settings.</summary>
Public Class Firewall
    Public Property AutoDetect As Boolean
End Class

''' <summary>Proxy settings: AutoDetect takes the system's proxy settings.</summary>
Public Class Proxy
    Public Property AutoDetect As Boolean
End Class

Public Class HttpTransferEventArgs
    Inherits EventArgs
    ' 0 = data sent to the server, 1 = data received from the server.
    Public Property Direction As Integer
    Public Property BytesTransferred As Long
    Public Property Text As String = ""
    Public Property TextB As Byte()
End Class

Public Class HttpSSLServerAuthenticationEventArgs
    Inherits EventArgs
    Public Property CertEncoded As String = ""
    Public Property CertSubject As String = ""
    Public Property CertIssuer As String = ""
    Public Property Status As String = ""
    ' Starts as the result of the system's own check; a handler may change it.
    Public Property Accept As Boolean
End Class

Public Class Http

    Public Event OnTransfer(sender As Object, e As HttpTransferEventArgs)
    Public Event OnSSLServerAuthentication(sender As Object, e As HttpSSLServerAuthenticationEventArgs)

    Public Property RuntimeLicense As String = ""
    Public Property FollowRedirects As HttpFollowRedirects
    Public ReadOnly Property Firewall As New Firewall
    Public ReadOnly Property Proxy As New Proxy
    ' Zero places no limit on the bytes received.
    Public Property TransferredDataLimit As Long
    ' Seconds; zero waits without limit.
    Public Property Timeout As Integer = 60

    Private DownloadStream As Stream
    Private CloseStreamAfterTransfer As Boolean = True

    ''' <summary>Back to the defaults: no redirects, no proxy detection, 60 s, no limit, no download stream.</summary>
    Public Sub Reset()
        FollowRedirects = HttpFollowRedirects.frNever
        Firewall.AutoDetect = False
        Proxy.AutoDetect = False
        TransferredDataLimit = 0
        Timeout = 60
        DownloadStream = Nothing
        CloseStreamAfterTransfer = True
    End Sub

    ''' <summary>Sets "Name=Value" or, given "Name", returns the setting. Only CloseStreamAfterTransfer is known.</summary>
    Public Function Config(ConfigurationString As String) As String
        Dim Parts() As String = ConfigurationString.Split("="c)
        If Not Parts(0).Trim.Equals("CloseStreamAfterTransfer", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Unknown configuration setting: " & Parts(0))
        If Parts.Length > 1 Then CloseStreamAfterTransfer = Parts(1).Trim.Equals("True", StringComparison.OrdinalIgnoreCase)
        Return CloseStreamAfterTransfer.ToString
    End Function

    ''' <summary>The body of the next Get goes to this stream; Nothing sends it to OnTransfer only.</summary>
    Public Sub SetDownloadStream(DownloadStream As Stream)
        Me.DownloadStream = DownloadStream
    End Sub

    ''' <summary>Fetches URL and returns once the whole body has arrived. An HTTP error status throws.</summary>
    Public Sub [Get](URL As String)
        Dim Request As HttpWebRequest = HttpTransfer.CreateRequest(URL, FollowRedirects = HttpFollowRedirects.frAlways, Proxy.AutoDetect OrElse Firewall.AutoDetect, Timeout)
        Request.ServerCertificateValidationCallback = AddressOf CheckServerCertificate
        Try
            Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                ReadBody(Response)
            End Using
        Finally
            If CloseStreamAfterTransfer AndAlso DownloadStream IsNot Nothing Then DownloadStream.Close()
        End Try
    End Sub

    Private Sub ReadBody(Response As HttpWebResponse)
        ' The charset the Content-Type names, else UTF-8.
        Dim Enc As Text.Encoding = Text.Encoding.UTF8
        Dim At As Integer = If(Response.ContentType, "").IndexOf("charset=", StringComparison.OrdinalIgnoreCase)
        If At >= 0 Then
            Try
                Enc = Text.Encoding.GetEncoding(Response.ContentType.Substring(At + 8).Split(";"c)(0).Trim(" "c, """"c))
            Catch
                ' A charset unknown here keeps UTF-8.
            End Try
        End If
        ' A decoder keeps a character split between two chunks whole.
        Dim Decoder As Text.Decoder = Enc.GetDecoder()
        Dim Buffer(8191) As Byte
        Dim Total As Long
        Using Body As Stream = Response.GetResponseStream()
            Do
                Dim Count As Integer = Body.Read(Buffer, 0, Buffer.Length)
                If Count <= 0 Then Exit Do
                If TransferredDataLimit > 0 AndAlso Total + Count > TransferredDataLimit Then Count = CInt(TransferredDataLimit - Total)
                Total += Count
                If DownloadStream IsNot Nothing Then DownloadStream.Write(Buffer, 0, Count)
                Dim Chunk(Count - 1) As Byte
                Array.Copy(Buffer, Chunk, Count)
                Dim Chars(Decoder.GetCharCount(Chunk, 0, Count) - 1) As Char
                Decoder.GetChars(Chunk, 0, Count, Chars, 0)
                RaiseEvent OnTransfer(Me, New HttpTransferEventArgs With {.Direction = 1, .BytesTransferred = Total, .Text = New String(Chars), .TextB = Chunk})
                If TransferredDataLimit > 0 AndAlso Total >= TransferredDataLimit Then Exit Do
            Loop
        End Using
    End Sub

    Private Function CheckServerCertificate(sender As Object, Certificate As X509Certificate, Chain As X509Chain, Errors As SslPolicyErrors) As Boolean
        Dim e As New HttpSSLServerAuthenticationEventArgs With {.Accept = (Errors = SslPolicyErrors.None), .Status = Errors.ToString}
        If Certificate IsNot Nothing Then
            e.CertEncoded = Convert.ToBase64String(Certificate.GetRawCertData())
            e.CertSubject = Certificate.Subject
            e.CertIssuer = Certificate.Issuer
        End If
        RaiseEvent OnSSLServerAuthentication(Me, e)
        Return e.Accept
    End Function

End Class
