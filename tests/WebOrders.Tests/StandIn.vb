Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the web-orders stand-in (stubs/SmsWebOrders) on a free loopback port with an empty
''' store, and stops it on Dispose.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    Public Const ApiKey As String = "demo-key", ApiPassword As String = "demo-pass", User As String = "demo", Password As String = "demo"
    Private ReadOnly m_pProcess As Process
    Public ReadOnly BaseUri As String

    Public Sub New()
        Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
        tlPort.Start()
        Dim intPort = CType(tlPort.LocalEndpoint, IPEndPoint).Port
        tlPort.Stop()
        Dim strExe = Path.Combine(Path.GetDirectoryName(New Uri(GetType(StandIn).Assembly.CodeBase).LocalPath), "SmsWebOrders.exe")
        m_pProcess = Process.Start(New ProcessStartInfo("mono", $"""{strExe}"" {intPort} {ApiKey} {ApiPassword} {User} {Password}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        If m_pProcess.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("The web-orders stand-in did not start.")
        BaseUri = $"http://127.0.0.1:{intPort}/api/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_pProcess.HasExited Then m_pProcess.Kill()
        m_pProcess.Dispose()
    End Sub
End Class
