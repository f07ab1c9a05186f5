' Holds shared error state, file paths and a CIDR helper. Assigning IPAddressCIDR parses the block
' into an IPNetwork, and the four range properties read that stored network to give the first and
' last usable addresses, either as text or as 32-bit numbers. Failures go through SystemError,
' which sets LastError and appends it as one timestamped line to the log under the common
' application data folder.
Imports System.Net

Public Class clsGlobals

    Public Const ChilkatLic = "YOUR-CHILKAT-UNLOCK-CODE"

    Public LastError As String = ""
    Public LastErrorFromProc As String = ""

    Public DatabasePath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Seldelio Software"
    Public LogPath As String = DatabasePath & "\QUAROVIOGeoIP.Log"

    Private strIPStart As String = ""
    Private strIPEnd As String = ""
    Private strIPCIDR As String = ""

    Private IPNetwork As IPNetwork

    Public Sub SystemError(FromProc As String)
        ' Err.Description is read before On Error Resume Next, because that statement resets Err
        ' and would blank the message.
        LastError = Err.Description & " From " & FromProc
        On Error Resume Next
        WriteErrorLog()
    End Sub

    Private Sub WriteErrorLog()
        On Error Resume Next
        LastError = LastError.Replace(vbCrLf, " ")
        LastError = LastError.Replace(vbLf, " ")
        My.Computer.FileSystem.WriteAllText(LogPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & LastError & vbCrLf, True)
    End Sub

    Public Property IPAddressCIDR As String
        Get
            Return strIPCIDR
        End Get
        Set(value As String)
            Try
                ' The text is stored before parsing. If parsing fails, this property returns the
                ' new string while the range properties still use the previously parsed network.
                strIPCIDR = value
                IPNetwork = IPNetwork.Parse(value)
            Catch
                Call SystemError("IPAddressCIDR")
            End Try
        End Set
    End Property

    Public ReadOnly Property IPAddressRangeStart As String
        Get
            Return IPNetwork.FirstUsable.ToString
        End Get
    End Property

    Public ReadOnly Property IPAddressRangeEnd As String
        Get
            Return IPNetwork.LastUsable.ToString
        End Get
    End Property

    Public ReadOnly Property IPAddressRangeStartNumber As Long
        Get
            Return IPAddressNumber(IPNetwork.FirstUsable.ToString)
        End Get
    End Property

    Public ReadOnly Property IPAddressRangeEndNumber As Long
        Get
            Return IPAddressNumber(IPNetwork.LastUsable.ToString)
        End Get
    End Property

    Public Function IPAddressNumber(IP As String) As Long
        Try
            Dim Dots() As String
            Dots = IP.Split("."c)
            IPAddressNumber = 16777216 * Val(Dots(0)) + 65536 * Val(Dots(1)) + 256 * Val(Dots(2)) + Val(Dots(3))
        Catch
            IPAddressNumber = 0
        End Try
    End Function

End Class
