Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts the Shopify store stand-in (stubs/Shopify) on a free loopback port with an empty store,
''' seeds it, and stops it on Dispose.
''' </summary>
Public NotInheritable Class ShopifyStandIn
    Implements IDisposable

    Public Const ApiKey As String = "demo-key", ApiPassword As String = "demo-pass"
    Private ReadOnly m_pProcess As Process
    Private ReadOnly m_strBase As String
    Public ReadOnly ApiUrl As String

    Public Sub New()
        Dim intPort = Servers.FreePort()
        m_pProcess = Servers.StartStandIn("Shopify.exe", intPort, $"{ApiKey} {ApiPassword}")
        m_strBase = $"http://127.0.0.1:{intPort}/"
        ApiUrl = m_strBase & "admin/api/"
    End Sub

    ''' <summary>POST /seed: adds the products and orders given and returns them with their ids.</summary>
    Public Function Seed(strJson As String) As JObject
        Using wc As New WebClient
            wc.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return JObject.Parse(wc.UploadString(m_strBase & "seed", strJson))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_pProcess.HasExited Then m_pProcess.Kill()
        m_pProcess.Dispose()
    End Sub
End Class
