''' <summary>
''' Process-wide error reporting. SystemError takes the given description, or else the current
''' Err.Description, truncates it to 250 characters, flattens CRLF, and adds the assembly name and
''' procedure name. It stores the result in SystemErrorLast and passes it to SystemErrorLocalLog.
''' That method appends a timestamped line to a per-assembly log in the user's application data
''' folder and ignores write failures.
''' </summary>
Module GlobalMethods

    Public SystemErrorLast As String = ""
    Public SystemErrorLogFolder As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData

    Public Sub SystemError(ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim Desc As String
        If ErrDesc.Length > 0 Then
            Desc = ErrDesc
        Else
            Desc = Err.Description
        End If
        Try
            If Desc.Length > 250 Then Desc = Mid(Desc, 1, 250)
            Desc = Replace(Desc, vbCrLf, " ")
            Dim ErrMsg As String = My.Application.Info.AssemblyName & " " & Desc.Trim & " Executing " & ProcName
            SystemErrorLast = ErrMsg
            Call SystemErrorLocalLog(ErrMsg)
        Catch q As Exception
            SystemErrorLast = Err.Description
        End Try
    End Sub

    Public Sub SystemErrorLocalLog(ByRef MSG As String)
        Try
            Dim LogMsg As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & MSG & vbCrLf
            My.Computer.FileSystem.WriteAllText(SystemErrorLogFolder & "\SystemError_" & My.Application.Info.AssemblyName & ".log", LogMsg, True)
        Catch q As Exception
        End Try
    End Sub

End Module
