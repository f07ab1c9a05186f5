''' <summary>
''' The licence details the server install writes beside its settings in the registry. The serial
''' is cut at its first comma; Registered is True only for a serial of the licensed form.
''' </summary>
Public Class clsLicence

    Private objRegistry As New clsWhosOnRegistry

    Public ReadOnly Property SerialNumber As String
        Get
            Dim strSerial As String = objRegistry("SerialNumber")
            Dim i As Integer = InStr(strSerial, ",")
            If i > 0 Then strSerial = Mid(strSerial, 1, i - 1)
            Return strSerial
        End Get
    End Property

    Public ReadOnly Property Registered As Boolean
        Get
            Return ValidSerialNumber(SerialNumber)
        End Get
    End Property

    Public ReadOnly Property RegisteredUser As String
        Get
            Return objRegistry("RegisteredUser")
        End Get
    End Property

    Public ReadOnly Property ContactName As String
        Get
            Return objRegistry("RegisteredUserContact")
        End Get
    End Property

    Public ReadOnly Property RegisteredEmail As String
        Get
            Return objRegistry("RegisteredEmail")
        End Get
    End Property

    ' A licensed serial has 30 characters, starts with "6" and holds exactly four hyphens
    Private Function ValidSerialNumber(SerialNo As String) As Boolean
        Try
            If SerialNo.Length <> 30 Then Return False
            If Mid(SerialNo, 1, 1) <> "6" Then Return False
            Return SerialNo.Count(Function(c) c = "-"c) = 4
        Catch
            Return False
        End Try
    End Function

End Class
