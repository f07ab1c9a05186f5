' Part of stubs/ChatServer, the stand-in for the chat server that 010_SyveLor connects to: starts it
' on the settings file given (ChatServer.settings beside the program by default) until Ctrl+C or
' a "stop" line on its input.
Imports System.Threading

Module Program

    Sub Main(Args As String())
        Dim SettingsFile As String = If(Args.Length > 0, Args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChatServer.settings"))
        Dim Server As New clsChatServer(clsSettings.Load(SettingsFile))
        Server.Start()
        Console.WriteLine("Chat server stand-in on " & Server.Settings.Address & ": operators on TCP port " & Server.TcpPort.ToString &
                          " and WebSocket port " & Server.WebSocketPort.ToString & ", visitors (e.g. nc " & Server.Settings.Address & " " & Server.VisitorPort.ToString &
                          ") on port " & Server.VisitorPort.ToString & If(Server.WebPort > 0, ", web services on port " & Server.WebPort.ToString, "") & ". Ctrl+C or ""stop"" stops it.")
        Dim Stopping As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Stopping.Set()
                                           End Sub
        Dim Input As New Thread(Sub()
                                    Dim Line As String = Console.ReadLine
                                    ' Without an input (e.g. started in the background) only Ctrl+C stops it.
                                    Do Until Line Is Nothing
                                        If Line.Trim.ToLowerInvariant = "stop" Then Stopping.Set()
                                        Line = Console.ReadLine
                                    Loop
                                End Sub) With {.IsBackground = True}
        Input.Start()
        Stopping.WaitOne()
        Server.Stop()
        Console.WriteLine("Stopped.")
    End Sub

End Module
