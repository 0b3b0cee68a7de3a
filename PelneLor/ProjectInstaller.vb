' Installs the program as a service that starts automatically and runs under LocalSystem. After
' installation it makes sure settings can be loaded, writing defaults if loading throws, and then
' tries to start the service at once. After uninstallation it stops the service and deletes it
' through service control manager handles.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents spiInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents siValtatiaOnlineOrderInstaller As System.ServiceProcess.ServiceInstaller

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.spiInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.siValtatiaOnlineOrderInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'spiInstaller
        '
        Me.spiInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.spiInstaller.Password = Nothing
        Me.spiInstaller.Username = Nothing
        '
        'siValtatiaOnlineOrderInstaller
        '
        Me.siValtatiaOnlineOrderInstaller.Description = "Periodically downloads orders and uploads invoices from the Sales Management Syste" &
            "m."
        Me.siValtatiaOnlineOrderInstaller.DisplayName = "PelneLor"
        Me.siValtatiaOnlineOrderInstaller.ServiceName = "PelneLor"
        Me.siValtatiaOnlineOrderInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.spiInstaller, Me.siValtatiaOnlineOrderInstaller})

    End Sub

    Public Sub New()
        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Loading first and saving only when loading fails leaves an existing settings file untouched
    ''' on reinstall.
    ''' </summary>
    Private Sub siValtatiaOnlineOrderInstaller_AfterInstall(sender As Object, e As InstallEventArgs) Handles siValtatiaOnlineOrderInstaller.AfterInstall
        Try
            Settings = clsSettings.LoadSettings()
        Catch ex As Exception
            Settings = New clsSettings
            Settings.SaveSettings()
        End Try

        Try
            ' The Automatic start type only takes effect at boot, so the service is started here
            ' instead. Any failure is ignored, so installation still completes.
            Dim scControl As New ServiceController(siValtatiaOnlineOrderInstaller.ServiceName)
            scControl.Start()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub siValtatiaOnlineOrderInstaller_AfterUninstall(sender As Object, e As InstallEventArgs) Handles siValtatiaOnlineOrderInstaller.AfterUninstall
        UninstallService(siValtatiaOnlineOrderInstaller.ServiceName)
    End Sub

    Private Sub UninstallService(strName As String)
        Try
            Dim scControl As New ServiceController(siValtatiaOnlineOrderInstaller.ServiceName)
            scControl.Stop()
            ' Waits for the stopped state before deletion. If the service is not running, Stop
            ' throws and the catch moves on to deletion.
            scControl.WaitForStatus(ServiceControllerStatus.Stopped)
        Catch ex As Exception

        End Try


        ' Opens the manager with connect rights, then the service with stop, query and standard
        ' rights for deletion. The handles are closed service first, then manager.
        Dim serviceManager As IntPtr = OpenSCManager(vbNullString, vbNullString, ServiceManagerRights.Connect)
        Dim service As IntPtr = OpenService(serviceManager, strName, ServiceRights.QueryStatus Or ServiceRights.Stop Or ServiceRights.StandardRightsRequired)
        DeleteService(service)
        CloseServiceHandle(service)
        CloseServiceHandle(serviceManager)
    End Sub
End Class
