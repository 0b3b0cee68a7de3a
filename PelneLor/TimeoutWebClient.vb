Imports System.Net

Public Class TimeoutWebClient
    Inherits WebClient
    ''' <summary>
    ''' If never set, this stays TimeSpan.Zero and is written as a 0 ms request timeout.
    ''' </summary>
    Public Property Timeout As TimeSpan

    ''' <summary>
    ''' Each request the base client creates passes through here, so Timeout is applied to every
    ''' request.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As WebRequest
        Dim result As WebRequest = MyBase.GetWebRequest(address)
        ' 30 seconds becomes 30000 ms; CInt throws beyond Int32.MaxValue milliseconds.
        result.Timeout = CInt(Timeout.TotalMilliseconds)
        Return result
    End Function
End Class
