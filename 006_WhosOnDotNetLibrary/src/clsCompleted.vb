''' <summary>
''' Holds an integer ID plus an IP address and a DNS name, both starting as empty strings, as plain
''' get and set properties that check nothing and store each value as given.
''' </summary>
Public Class clsCompleted
    Private intID As Integer
    Private strIP As String = ""
    Private strDNSName As String = ""

    Public Property ID() As Integer
        Get
            ID = intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    Public Property IP() As String
        Get
            IP = strIP
        End Get
        Set(ByVal Value As String)
            strIP = Value
        End Set
    End Property

    Public Property DNSName() As String
        Get
            DNSName = strDNSName
        End Get
        Set(ByVal Value As String)
            strDNSName = Value
        End Set
    End Property


End Class
