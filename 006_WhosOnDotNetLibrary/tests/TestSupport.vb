Imports System.IO

' Registry and file tests share machine state, so the tests of this assembly run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

    ' A new empty folder under the temp folder
    Function NewTempFolder() As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "wo006_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    Function DataFolder() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
    End Function

End Module
