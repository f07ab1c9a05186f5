' Shows a setup window that installs a deployed application through a clsSetup object and binds
' its own properties as the window's data context. The constructor checks the command line to
' choose one of two manifest locations, and the Loaded handler passes that location to
' Setup.InstallApplication. The Setup events for progress, ready, complete and error change the
' shared percent, flag and text fields. Each handler then calls FirePropertyChanged("") so that
' every binding is read again. Because Download and the progress callbacks run on the UI thread,
' DoEvents pumps the dispatcher so the window can repaint between steps.
Imports System.Deployment.Application
Imports System.Windows
Imports System.Windows.Input
Class MainWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    WithEvents Setup As clsSetup

    ''' <summary>
    ''' Progress value from Setup. ProgressWidth doubles it, so a value of 50 gives a bar 100 units
    ''' wide.
    ''' </summary>
    Dim intPercent As Integer
    ''' <summary>
    ''' These three flags together decide which buttons and captions show. Each Setup event handler
    ''' sets them.
    ''' </summary>
    Dim blnIsInstalling As Boolean
    Dim blnInstallComplete As Boolean
    Dim blnReadyToInstall As Boolean

    Dim strProgressText As String = "Welcome to the WhosOn Modern Client Setup. Click Install to start the installation."

    Dim ManifestURL As String = "http://updates.example/wpfclient/WhosOnClient2018.application"
    Dim ManifestURLLocal As String = "\\buildserver.example\Distribution\WhosOnModernClient2018PreRelease\WhosOnClient2018.application"

    Dim strCommandLine As String
    Dim blnPreRelease As Boolean

    Public Sub New()
        On Error Resume Next
        ' This call is required by the designer.
        InitializeComponent()
        Setup = New clsSetup
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
        strCommandLine = Environment.CommandLine
        ' The whole command line, including the executable path, is lowercased before the search.
        ' So "/PreRelease" or "-PRERELEASE" anywhere in it switches to the pre-release manifest.
        strCommandLine = strCommandLine.ToLower.Trim
        If strCommandLine.Contains("prerelease") Then
            blnPreRelease = True
        End If


    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If blnPreRelease = False Then
                Setup.InstallApplication(ManifestURL)
            Else
                Setup.InstallApplication(ManifestURLLocal)
            End If

        Catch
            ' A failure here is shown in the status text instead of ending the window.
            strProgressText = Err.Description
            FirePropertyChanged("")
        End Try
    End Sub

    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property MainTitle As String
        Get
            Return "WhosOn Modern Client 2018 Setup" & IIf(blnPreRelease, " (Pre-Release)", "")
        End Get
    End Property

    Public ReadOnly Property ProgressVisibility As Object
        Get
            ' The bar shows only while a download is running. For example, it shows at 40 percent
            ' during download, but hides again once ReadyToInstall or InstallComplete fires.
            If intPercent > 0 And blnInstallComplete = False And blnReadyToInstall = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property ProgressText As String
        Get
            Return strProgressText
        End Get
    End Property

    Public ReadOnly Property ProgressWidth As Integer
        Get
            Return intPercent * 2
        End Get
    End Property

    Public ReadOnly Property InstallEnabled As Boolean
        Get
            ' Install stays disabled while installing and after completion. After an error it also
            ' stays disabled, because ShowError sets the complete flag.
            If blnIsInstalling = True Or blnInstallComplete = True Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property InstallButtonVisibility As Visibility
        Get
            If blnInstallComplete = True Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible

            End If
        End Get
    End Property

    Public ReadOnly Property CancelButtonCaption As String
        Get
            ' After success or an error the caption changes to "Close". The button still calls the
            ' same ShutDown.
            If blnInstallComplete = False Then
                Return "Cancel"
            Else
                Return "Close"

            End If
        End Get
    End Property


    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            ' An empty property name tells WPF that all properties changed, so one call refreshes
            ' every binding. Any exception from a handler is swallowed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch

        End Try
    End Sub

    Private Sub TitleBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            ' A double-click toggles maximized and normal. A single left press starts a window
            ' drag.
            If e.ClickCount = 2 Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                Else
                    Me.WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
            Exit Sub
        End If
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs) Handles btnWindowClose.Click
        Try
            ShutDown()
        Catch
            ShutDown()
        End Try
    End Sub

    Private Sub ShutDown()
        On Error Resume Next

        ' Explicit shutdown mode is set before Shutdown is called, so the application exits even
        ' if other windows are still open.
        Application.Current.ShutdownMode = ShutdownMode.OnExplicitShutdown
        Application.Current.Shutdown()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ShutDown()

    End Sub

    Private Sub btnInstall_Click(sender As Object, e As RoutedEventArgs)
        blnIsInstalling = True
        blnReadyToInstall = False
        strProgressText = "Installing..."
        FirePropertyChanged("")
        ' Pumps the dispatcher so "Installing..." is drawn before Download blocks the UI thread.
        DoEvents()
        Setup.Download()
        ' Reads the flags again after Download returns, because handlers that ran during it may
        ' have changed them.
        FirePropertyChanged("")

    End Sub

    Private Sub Setup_ShowError(Text As String) Handles Setup.ShowError
        strProgressText = Text
        blnIsInstalling = False
        blnInstallComplete = True
        intPercent = 0
        FirePropertyChanged("")
    End Sub

    Private Sub Setup_PercentageComplete(Percent As Integer, State As Integer) Handles Setup.PercentageComplete
        ' The percentage is stored for every state. The text changes only for the three listed
        ' states.
        intPercent = Percent

        ' Any other state keeps the previous text but still updates the percentage.
        Select Case State
            Case DeploymentProgressState.DownloadingDeploymentInformation
                strProgressText = "Downloading Deployment Manifest"
            Case DeploymentProgressState.DownloadingApplicationInformation
                strProgressText = "Downloading Application Manifest"
            Case DeploymentProgressState.DownloadingApplicationFiles

                ' While the files download, a value above 70 (71 or more) shows "Almost Ready".
                If intPercent > 70 Then
                    strProgressText = "Almost Ready"
                Else
                    strProgressText = "Downloading Application"
                End If
        End Select

        FirePropertyChanged("")

        ' Lets the new percentage repaint while the download continues on this thread.
        DoEvents()
    End Sub

    Private Sub Setup_ReadyToInstall(ProductName As String, Version As String) Handles Setup.ReadyToInstall
        strProgressText = "Ready To Install " & ProductName & " " & Version & IIf(blnPreRelease, " (Pre-Release)", "")
        ' Setting this flag hides the progress bar but leaves Install enabled, so the user can
        ' confirm.
        blnReadyToInstall = True
        FirePropertyChanged("")
    End Sub

    Private Sub Setup_InstallComplete() Handles Setup.InstallComplete
        strProgressText = "Install Complete!"
        blnIsInstalling = False
        blnInstallComplete = True
        intPercent = 0
        FirePropertyChanged("")
    End Sub

    ''' <summary>
    ''' Queues ExitFrame at Background priority and then pushes a nested frame. The frame handles
    ''' pending higher-priority work, such as rendering and input, until ExitFrame runs and ends it.
    ''' </summary>
    Public Sub DoEvents()
        Try
            Dim f As New System.Windows.Threading.DispatcherFrame()
            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), f)
            System.Windows.Threading.Dispatcher.PushFrame(f)
        Catch

        End Try
    End Sub

    Public Function ExitFrame(ByVal f As Object) As Object
        Try
            ' Clearing Continue makes the PushFrame call in DoEvents return.
            CType(f, System.Windows.Threading.DispatcherFrame).Continue = False
            Return Nothing

        Catch

            Return Nothing

        End Try

    End Function

End Class
