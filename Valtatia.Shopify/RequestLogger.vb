Imports System.Net

''' <summary>
''' Hands each API call made in this process to every open logger (e.g. the API log window). A
''' logger receives calls from its creation until it is disposed.
''' </summary>
Public Class RequestLogger
    Implements IDisposable

    Private Shared ReadOnly s_lstLoggers As New List(Of RequestLogger)

    Public Event RequestProcessed(sender As Object, e As RequestProcessedEventArgs)

    Public Sub New()
        SyncLock s_lstLoggers
            s_lstLoggers.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raises RequestProcessed on every live logger, on the calling thread. A failing handler is
    ''' ignored, so logging never breaks the request.
    ''' </summary>
    Friend Shared Sub SubmitLog(strMethod As String, uriRequest As Uri, strBody As String, hscCode As HttpStatusCode, strResponse As String)
        Dim arrLoggers As RequestLogger()

        SyncLock s_lstLoggers
            If s_lstLoggers.Count = 0 Then Return
            arrLoggers = s_lstLoggers.ToArray
        End SyncLock

        Dim prRequest As New ProcessedRequest(strMethod, uriRequest, strBody, hscCode, strResponse)

        For Each rlLogger In arrLoggers
            Try
                rlLogger.OnRequestProcessed(prRequest)
            Catch
            End Try
        Next
    End Sub

    Private Sub OnRequestProcessed(prRequest As ProcessedRequest)
        RaiseEvent RequestProcessed(Me, New RequestProcessedEventArgs(prRequest))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock s_lstLoggers
            s_lstLoggers.Remove(Me)
        End SyncLock
    End Sub

End Class

Public Class RequestProcessedEventArgs
    Inherits EventArgs

    Public ReadOnly Property Data As ProcessedRequest

    Friend Sub New(prData As ProcessedRequest)
        Data = prData
    End Sub

End Class

Public Class ProcessedRequest

    Private ReadOnly m_dtProcessed As DateTime = DateTime.Now

    Public ReadOnly Property RequestMethod As String
    Public ReadOnly Property RequestUri As Uri
    Public ReadOnly Property RequestBody As String
    Public ReadOnly Property ResponseCode As HttpStatusCode
    Public ReadOnly Property ResponseBody As String

    Friend Sub New(strMethod As String, uriRequest As Uri, strBody As String, hscCode As HttpStatusCode, strResponse As String)
        RequestMethod = strMethod
        RequestUri = uriRequest
        RequestBody = strBody
        ResponseCode = hscCode
        ResponseBody = strResponse
    End Sub

    ''' <summary>
    ''' One line for the log list, e.g. "14:02:31 GET /admin/api/2023-10/orders.json?since_id=0 200".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_dtProcessed.ToString("HH:mm:ss") & " " & RequestMethod & " " & RequestUri?.PathAndQuery & " " & CInt(ResponseCode)
    End Function

End Class
