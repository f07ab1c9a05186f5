' Stand-in for the chat client as the host of its plug-ins; the client itself can't be had here.
' It registers its running clsPluginFactory, starts the plug-in exe named on its command line in
' this process (in an application domain with the plug-in's folder and .config), raises the client's events from the lines it reads on standard input and prints
' every call the plug-in makes back. One line a call or event: its name, then its arguments,
' separated by tabs; a structure is written as Field=Value;Field=Value.
Module PluginHost
    Sub Main(ByVal Args() As String)
        If Args.Length <> 1 Then
            Console.Error.WriteLine("Usage: PluginHost.exe <plug-in exe>")
            Environment.Exit(2)
        End If
        Dim PluginPath As String = IO.Path.GetFullPath(Args(0))
        If AppDomain.CurrentDomain.IsDefaultAppDomain Then
            ' The plug-in gets its own folder and .config (binding redirects included), as in a
            ' process of its own: the host runs again in an application domain set up so.
            Dim Setup As New AppDomainSetup With {.ApplicationBase = IO.Path.GetDirectoryName(PluginPath), .ConfigurationFile = PluginPath & ".config"}
            Environment.Exit(AppDomain.CreateDomain("Plug-in", Nothing, Setup).ExecuteAssembly(Assembly.GetEntryAssembly.Location, {PluginPath}))
        End If
        Dim Host As New clsHostPlugin
        ' What the plug-in's GetObject(, "WOClientPlugin.clsPluginFactory") finds (GetObjectStandIn.vb).
        AppDomain.CurrentDomain.SetData("WOClientPlugin.clsPluginFactory", Host)
        Dim Start As MethodInfo = Assembly.LoadFrom(PluginPath).EntryPoint
        ' The plug-in's own Main creates its startup form and runs Application.Run on this STA thread.
        Dim UI As New Thread(Sub() Start.Invoke(Nothing, If(Start.GetParameters.Length = 0, Nothing, {New String() {}})))
        UI.SetApartmentState(ApartmentState.STA)
        UI.Start()
        ' Events wait until the plug-in has wired its handlers and says so with NotifyPluginReady.
        Do Until Host.Ready.WaitOne(100) OrElse Not UI.IsAlive
        Loop
        If Host.Ready.WaitOne(0) Then
            Dim Line As String = Console.ReadLine()
            Do While Line IsNot Nothing
                Host.Raise(Line.Split(ControlChars.Tab))
                Line = Console.ReadLine()
            Loop
            ' The end of the input closes the client, which disconnects its plug-ins.
            If UI.IsAlive Then Host.Raise({"Disconnected"})
        Else
            Console.WriteLine("! the plug-in ended before NotifyPluginReady")
        End If
        UI.Join(5000)
        Environment.Exit(If(Host.Ready.WaitOne(0), 0, 1))
    End Sub
End Module
