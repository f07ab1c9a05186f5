' Reads and writes string and integer settings under two local-machine registry keys: a settings
' key and a licence key. The constructor opens each key once for reading and once for writing. If
' the plain path is missing, it falls back to the Wow6432Node path. The properties then work
' through those stored handles. Reads swallow errors and return an empty string or zero. Writes
' store the error text in LastError instead of throwing.
Imports Microsoft.Win32

Public Class clsWhosOnRegistry


    Dim rootRegKey As RegistryKey
    Dim rootRegKeyWrite As RegistryKey
    Dim rootRegKeyLicence As RegistryKey
    Dim rootRegKeyLicenceWrite As RegistryKey
    Dim Hive As String = "SOFTWARE\\LorlaRo\\WhosOn\\7\\Settings"
    Dim HiveLicence As String = "SOFTWARE\\LICENSES\\123-198920-19925"

    ''' <summary>
    ''' True only when the settings key opened for writing. A failed attempt to open the licence key
    ''' for writing also sets it back to False.
    ''' </summary>
    Dim blnWriteable As Boolean
    Dim strLastError As String = ""


    Public Sub New()
        Try

            rootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Hive)

            ' Hive is reassigned here so that the write handle opened below uses the same path
            ' that was found for reading.
            If rootRegKey Is Nothing Then
                'Try 32-bit
                Hive = "SOFTWARE\\Wow6432Node\\LorlaRo\\WhosOn\\7\\Settings"
                rootRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Hive)
            End If

            Try
                rootRegKeyWrite = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Hive, True)
                ' OpenSubKey returns Nothing rather than throwing when the key is absent, so that
                ' case is checked as well as the exception.
                blnWriteable = Not rootRegKeyWrite Is Nothing
            Catch
                blnWriteable = False
            End Try

            rootRegKeyLicence = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HiveLicence)

            If rootRegKeyLicence Is Nothing Then
                'Try 32-bit
                HiveLicence = "SOFTWARE\\Wow6432Node\\LICENSES\\123-198920-19925"
                rootRegKeyLicence = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HiveLicence)
            End If

            Try
                rootRegKeyLicenceWrite = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HiveLicence, True)
            Catch
                blnWriteable = False
            End Try

        Catch

        End Try
    End Sub


    ReadOnly Property IsWriteable() As Boolean
        Get
            Return blnWriteable
        End Get
    End Property

    ReadOnly Property LastError() As String
        Get
            Return strLastError
        End Get
    End Property

    ''' <summary>
    ''' As the default property, instance("Name") reads a setting. A missing or empty value yields
    ''' DefaultValue, so an absent "Port" with default "80" returns "80". If the settings key never
    ''' opened, the result is "" regardless of DefaultValue.
    ''' </summary>
    Default Property Value(ByVal Setting As String, Optional ByVal DefaultValue As String = "") As String
        Get
            Try
                If Not rootRegKey Is Nothing Then
                    Dim strTemp As String = CStr(rootRegKey.GetValue(Setting))
                    If strTemp Is Nothing Then strTemp = ""
                    If strTemp.Length = 0 Then strTemp = DefaultValue
                    Return strTemp
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' An empty value is swapped for DefaultValue before writing. Any failure, such as
                ' a missing write handle, leaves its message in LastError.
                If value.Length = 0 Then value = DefaultValue
                rootRegKeyWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Follows the same read and write rules as Value, but uses the licence key handles.
    ''' </summary>
    Property LicenceStringValue(ByVal Setting As String, Optional ByVal DefaultValue As String = "") As String
        Get
            Try
                If Not rootRegKeyLicence Is Nothing Then
                    Dim strTemp As String = CStr(rootRegKeyLicence.GetValue(Setting))
                    If strTemp Is Nothing Then strTemp = ""
                    If strTemp.Length = 0 Then strTemp = DefaultValue
                    Return strTemp
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                If value.Length = 0 Then value = DefaultValue
                rootRegKeyLicenceWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

    Property IntegerValue(ByVal Setting As String) As Integer
        Get
            Try
                If Not rootRegKey Is Nothing Then
                    ' CInt turns a missing value (Nothing) into 0. A non-numeric string throws,
                    ' and the Catch then returns 0.
                    Return CInt(rootRegKey.GetValue(Setting))
                End If
                Return 0
            Catch
                Return 0
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                rootRegKeyWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

End Class
