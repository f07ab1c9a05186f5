Imports Microsoft.Win32

''' <summary>
''' Writes settings values under the server's HKLM key for one test and deletes them after it.
''' </summary>
Public Class RegistryKeys
    Implements IDisposable

    ' Written as the library writes it: Mono keeps one cached key per spelling of the path
    Public Const SettingsHive As String = "SOFTWARE\\LorlaRo\\WhosOn\\7\\Settings"
    Private lstWritten As New List(Of String)

    Public Sub SetValue(Name As String, Value As Object)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SettingsHive)
            key.SetValue(Name, Value)
        End Using
        lstWritten.Add(Name)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(SettingsHive, True)
            For Each strName As String In lstWritten
                key.DeleteValue(strName, False)
            Next
        End Using
    End Sub

End Class

''' <summary>
''' Removes the server's key after the last registry test when no key was there before them. Mono
''' keeps its registry keys cached in the process, so a key is deleted only once, at the end.
''' </summary>
Public Class RegistryFixture
    Implements IDisposable

    Private ReadOnly blnCreatedRoot As Boolean = Registry.LocalMachine.OpenSubKey("SOFTWARE\LorlaRo") Is Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
        If blnCreatedRoot Then Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\LorlaRo", False)
    End Sub

End Class

<CollectionDefinition("Registry")>
Public Class RegistryCollection
    Implements ICollectionFixture(Of RegistryFixture)
End Class
