' Entry point that loads settings, attaches file, console and optional Application Insights log
' listeners, then picks a run mode from the command line: the configuration form, a manual debug
' form, or the Windows service. It also installs a process-wide certificate check that accepts TLS
' certificates with no policy errors or whose hash matches a configured override thumbprint.
' Logging is set up before the mode is chosen, so a settings-load failure and the chosen mode are
' both recorded.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports Valtatia.Logging

Module modMain
    Private ms_fllFileLog As FileLogListener

    <STAThread>
    Sub Main()
        Dim blnEditConfig As Boolean
        Dim blnManual As Boolean

        Dim exSettingsLoad As Exception = Nothing

        ' A missing or unreadable settings file falls back to defaults. The settings are saved on
        ' start when they loaded or the file was missing, so an unreadable file is left as it is.
        Try
            Settings = clsSettings.LoadSettings
        Catch ex As IO.FileNotFoundException
            Settings = New clsSettings
        Catch ex As Exception
            exSettingsLoad = ex
            Settings = New clsSettings
        End Try
        If exSettingsLoad Is Nothing Then
            Settings.SaveSettings()
        End If

        ms_fllFileLog = New FileLogListener(Settings.LogLevel, clsSettings.LoggingPath, "Log")
        Log.AddListener(ms_fllFileLog)

        ' The console listener always logs at DEBUG, whatever level is configured for the file
        ' log.
        Log.AddListener(New ConsoleLogListener(LogLevel.DEBUG))

        If Settings.EnableAppInsightsLogging Then
            Log.AddListener(New AppInsightsLogListener(Settings.LogLevel, Settings))
        End If

        Log.LogInfo("PelneLor")
        Log.LogInfo("Version " & My.Application.Info.Version.ToString)

        If exSettingsLoad IsNot Nothing Then
            Log.LogInfo("Settings could not be loaded, using defaults without saving: " & exSettingsLoad.ToString)
        End If

        ' The first element is the executable path; the first recognised switch wins, so /config
        ' placed before /manual opens the configuration screen.
        For Each strParam In Environment.GetCommandLineArgs
            Select Case strParam.ToLower
                Case "/config"
                    blnEditConfig = True
                    Exit For
                Case "/manual"
                    blnManual = True
                    Exit For
            End Select
        Next

        ' Set before any mode runs, so every HTTPS request in the process goes through
        ' CertValidationCallback.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf CertValidationCallback)

        If blnEditConfig Then
            Log.LogInfo("Showing configuration screen")

            Using frmEditConfig As New frmEditConfig
                Application.Run(frmEditConfig)
            End Using
        ElseIf blnManual Then
            Application.EnableVisualStyles()
            Log.LogInfo("Running in manual mode")

            Using frmDebug As New frmDebug
                Application.Run(frmDebug)
            End Using
        Else
            Log.LogInfo("Running as a service")

            ' Blocks until the service stops, after which the exit is logged.
            ServiceBase.Run(New ServiceBase() {New PelneLor()})
        End If

        Log.LogInfo("Application exited")
    End Sub

    Private Function CertValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Dim blnValid As Boolean
        Dim strHash As String


        If sslPolicyErrors = SslPolicyErrors.None Then
            blnValid = True
        Else
            ' The hash is compared by plain string equality, so a configured thumbprint must match
            ' its case and contain no spaces to be accepted.
            strHash = certificate.GetCertHashString

            For Each ctThumb In Settings.SSLCertificateAcceptOverrides
                If strHash = ctThumb.Thumbprint Then
                    blnValid = True
                    Exit For
                End If
            Next
        End If

        Return blnValid
    End Function
End Module
