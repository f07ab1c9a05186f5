Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the plug-in as stubs/PluginHost does: the host's plug-in object is what the plug-in's
''' GetObject finds, the plug-in's own Main runs on an STA thread, events are host lines raised
''' from the test's thread, and the calls back are the lines the host prints.
''' </summary>
Public Class PluginRun
    Implements IDisposable

    Public ReadOnly Host As New PluginHost.clsHostPlugin
    Private ReadOnly Output As New StringWriter
    ''' <summary>The plug-in's console: its writes hold this writer's lock, and Lines reads under it.</summary>
    Private ReadOnly Printed As TextWriter = TextWriter.Synchronized(Output)
    Private ReadOnly SavedOut As TextWriter = Console.Out
    Private ReadOnly UI As Thread
    ''' <summary>The plug-in's startup form.</summary>
    Public ReadOnly Plugin As Form
    ''' <summary>Forms of earlier runs, which Mono may still list as open.</summary>
    Private ReadOnly Earlier As List(Of Form) = OpenForms()
    ''' <summary>The user's application-data folder of this run (Mono takes it from XDG_DATA_HOME).</summary>
    Public ReadOnly AppData As String = Path.Combine(Path.GetTempPath, "PluginRun-" & Guid.NewGuid.ToString("N"))

    Public Sub New(ByVal EntryAssembly As Assembly)
        Directory.CreateDirectory(AppData)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", AppData)
        Console.SetOut(Printed)
        AppDomain.CurrentDomain.SetData("WOClientPlugin.clsPluginFactory", Host)
        UI = New Thread(Sub() EntryAssembly.EntryPoint.Invoke(Nothing, Nothing))
        UI.SetApartmentState(ApartmentState.STA)
        UI.IsBackground = True
        UI.Start()
        Assert.True(Host.Ready.WaitOne(30000), "no NotifyPluginReady")
        SpinWait.SpinUntil(Function() Form(Of Form)() IsNot Nothing, 30000)
        Plugin = Form(Of Form)()
        ' The plug-in has attached once its Load has ended and its timer has hidden its form.
        SpinWait.SpinUntil(Function() Not Visible(Plugin), 30000)
    End Sub

    Public ReadOnly Property Running As Boolean
        Get
            Return UI.IsAlive
        End Get
    End Property

    ''' <summary>One host line: the event's name, then its arguments.</summary>
    Public Sub Send(ByVal ParamArray Fields() As String)
        Host.Raise(Fields)
    End Sub

    Public Function Lines() As String()
        SyncLock Printed
            Return Output.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End SyncLock
    End Function

    ''' <summary>The first printed line that starts with Start, waiting for it; Nothing after the wait.</summary>
    Public Function WaitFor(ByVal Start As String, Optional ByVal Seconds As Integer = 30) As String
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do
            Dim Line As String = Lines.FirstOrDefault(Function(L) L.StartsWith(Start))
            If Line IsNot Nothing OrElse Now > Until Then Return Line
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>The open form of this run of the given type.</summary>
    Public Function Form(Of T As Form)() As T
        Return OpenForms.OfType(Of T).LastOrDefault(Function(F) Not Earlier.Contains(F) AndAlso F.IsHandleCreated)
    End Function

    ''' <summary>A copy of Application.OpenForms, which the plug-ins' threads change while it is read.</summary>
    Private Shared Function OpenForms() As List(Of Form)
        Do
            Try
                Return Application.OpenForms.Cast(Of Form).ToList
            Catch ex As InvalidOperationException
                ' A plug-in's thread changed the list while it was read: read it again.
            End Try
        Loop
    End Function

    ''' <summary>Whether the form is shown, asked on its own thread (Mono re-creates a window whose ShowInTaskbar changes).</summary>
    Private Shared Function Visible(ByVal F As Form) As Boolean
        Try
            Return CBool(F.Invoke(New Func(Of Boolean)(Function() F.Visible)))
        Catch ex As InvalidOperationException
            Return True
        End Try
    End Function

    ''' <summary>A port on this machine where nothing listens.</summary>
    Public Shared Function ClosedPort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        ClosedPort = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    ''' <summary>A private field of the plug-in, for wiring the CRM double in behind the log-in.</summary>
    Public Shared Function Field(ByVal Owner As Object, ByVal Name As String) As FieldInfo
        Return Owner.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If UI.IsAlive Then Send("Disconnected")
        ' Mono's Application.Exit ends only the calling thread's message loop, so the plug-in's
        ' thread is asked to end itself; a thread that has stopped pumping is left, in the background.
        Try
            If UI.IsAlive Then Plugin.BeginInvoke(New MethodInvoker(AddressOf Application.ExitThread))
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is NullReferenceException
            ' The plug-in closed its form on Disconnected: Mono's BeginInvoke meets a window that was
            ' destroyed after its check with a NullReferenceException.
        End Try
        UI.Join(5000)
        Console.SetOut(SavedOut)
    End Sub
End Class
