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
        Dim intPort = Servers.FreePort()
        m_pProcess = Servers.StartStandIn("SmsWebOrders.exe", intPort, $"{ApiKey} {ApiPassword} {User} {Password}")
        BaseUri = $"http://127.0.0.1:{intPort}/api/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_pProcess.HasExited Then m_pProcess.Kill()
        m_pProcess.Dispose()
    End Sub
End Class
