' Extends WebClient so that each request it creates gets a configurable timeout.
Imports System.Net

Public Class TimeoutWebClient
    Inherits WebClient

    Public Property Timeout As TimeSpan

    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        Dim webRequest = MyBase.GetWebRequest(address)
        ' The timeout is applied as whole milliseconds, so 30 seconds becomes 30000.
        webRequest.Timeout = CInt(Timeout.TotalMilliseconds)
        Return webRequest
    End Function
End Class
