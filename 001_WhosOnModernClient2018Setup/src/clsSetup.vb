Imports System.Deployment.Application

''' <summary>
''' Installs the client from its ClickOnce deployment manifest through InPlaceHostingManager:
''' InstallApplication reads the manifest and checks its requirements, Download fetches and
''' installs the application. Progress, readiness, completion and failures come back as events
''' on the thread that called InstallApplication.
''' </summary>
Public Class clsSetup

    Public Event ShowError(Text As String)
    ''' <summary>
    ''' State is the DeploymentProgressState: 0 deployment manifest, 1 application manifest, 2
    ''' application files.
    ''' </summary>
    Public Event PercentageComplete(Percent As Integer, State As Integer)
    Public Event ReadyToInstall(ProductName As String, Version As String)
    Public Event InstallComplete()

    Private WithEvents HostingManager As InPlaceHostingManager

    ''' <summary>
    ''' A manifest address that is not a valid URI, or a platform without ClickOnce, throws here to
    ''' the caller; download failures arrive later through ShowError.
    ''' </summary>
    Public Sub InstallApplication(url As String)
        HostingManager = New InPlaceHostingManager(New Uri(url), False)
        HostingManager.GetManifestAsync()
    End Sub

    Public Sub Download()
        Try
            ' Throws until the manifest has been read and its requirements asserted.
            HostingManager.DownloadApplicationAsync()
        Catch ex As Exception
            RaiseEvent ShowError(ex.Message)
        End Try
    End Sub

    Private Sub HostingManager_GetManifestCompleted(sender As Object, e As GetManifestCompletedEventArgs) Handles HostingManager.GetManifestCompleted
        Try
            If e.Error IsNot Nothing Then
                RaiseEvent ShowError(e.Error.Message)
                Exit Sub
            End If
            ' Throws when the application is already installed, or its permissions or platform
            ' requirements are not met on this machine.
            HostingManager.AssertApplicationRequirements(True)
            RaiseEvent ReadyToInstall(e.ProductName, e.Version.ToString)
        Catch ex As Exception
            RaiseEvent ShowError(ex.Message)
        End Try
    End Sub

    Private Sub HostingManager_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles HostingManager.DownloadProgressChanged
        RaiseEvent PercentageComplete(e.ProgressPercentage, e.State)
    End Sub

    Private Sub HostingManager_DownloadApplicationCompleted(sender As Object, e As DownloadApplicationCompletedEventArgs) Handles HostingManager.DownloadApplicationCompleted
        If e.Error IsNot Nothing Then
            RaiseEvent ShowError(e.Error.Message)
        Else
            RaiseEvent InstallComplete()
        End If
    End Sub

End Class
