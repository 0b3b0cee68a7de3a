' Gives derived classes synchronous and asynchronous GET, POST, PUT and DELETE calls against a
' JSON web API, plus a progress event they can raise. Every call builds a fresh TimeoutWebClient
' in PrepareWebClient and resolves the endpoint and query parameters against BaseUri in GetUri.
' The typed overloads serialize the request body with Newtonsoft.Json and deserialize the UTF-8
' response into the requested type, and they all funnel into the Raw or byte-returning overloads.
' A WebException that carries an HTTP response becomes an ApiException through HandleError, and
' any other WebException is rethrown unchanged.
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json

Public Class ApiBase
	''' <summary>
	''' Raised only through the two ReportProgress overloads, which derived classes call; nothing in
	''' this class reports progress on its own.
	''' </summary>
	Public Event OperationProgress As OperationProgressEventHandler

	''' <summary>
	''' Used as the root for relative endpoints, and GetUri adds a trailing slash when it is
	''' missing.
	''' </summary>
	Public Property BaseUri As String = "https://webshop-api.example/api/"
	''' <summary>
	''' Read on every request, so a change takes effect from the next call; while it is Nothing, no
	''' Authorization header is sent.
	''' </summary>
	Public Property SessionKey As String

	''' <summary>
	''' Keeps the default BaseUri.
	''' </summary>
	Protected Sub New()
	End Sub

	Protected Sub New(strBaseUri As String)
		Me.BaseUri = strBaseUri
	End Sub

    ''' <summary>
    ''' Passes -1 for both the progress and maximum values, for callers with no count to report.
    ''' </summary>
    Protected Sub ReportProgress(strOperation As String)
        RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, -1, -1))
    End Sub

    Protected Sub ReportProgress(strOperation As String, intProgress As Integer, intProgressMax As Integer)
        RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, intProgress, intProgressMax))
    End Sub

    Protected Function PerformGet(strEndpoint As String, ParamArray apParams As Param()) As Byte()
        ' A new client per call means headers and SessionKey are re-read each time, and Using
        ' disposes the client even when the request throws.
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return wcClient.DownloadData(GetUri(strEndpoint, apParams))
            Catch e As WebException
                ' HandleError throws its own ApiException when the failure carries an HTTP
                ' response, so this Throw is reached only for other failures such as timeouts or
                ' connection errors; it rethrows the original exception with its stack trace.
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Sends the same GET as the byte overload and converts the body into Tresponse via
    ''' DeserializeJson.
    ''' </summary>
    Protected Function PerformGet(Of Tresponse)(strEndpoint As String, ParamArray apParams As Param()) As Tresponse
        Return DeserializeJson(Of Tresponse)(PerformGet(strEndpoint, apParams))
    End Function

    Protected Function PerformPostRaw(strEndpoint As String, abytValue As Byte(), ParamArray apParams As Param()) As Byte()
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return wcClient.UploadData(GetUri(strEndpoint, apParams), "POST", abytValue)
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    Protected Function PerformPost(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Byte()
        ' A Nothing objValue is sent as an empty body, not as the JSON text null.
        Return PerformPostRaw(strEndpoint, SerializeJson(objValue), apParams)
    End Function

    Protected Function PerformPost(Of Tresponse)(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Tresponse
        Return DeserializeJson(Of Tresponse)(PerformPost(strEndpoint, objValue, apParams))
    End Function

    Protected Function PerformPutRaw(strEndpoint As String, abytValue As Byte(), ParamArray apParams As Param()) As Byte()
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return wcClient.UploadData(GetUri(strEndpoint, apParams), "PUT", abytValue)
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    Protected Function PerformPut(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Byte()
        Return PerformPutRaw(strEndpoint, SerializeJson(objValue), apParams)
    End Function

    Protected Function PerformPut(Of Tresponse)(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Tresponse
        Return DeserializeJson(Of Tresponse)(PerformPut(strEndpoint, objValue, apParams))
    End Function

    Protected Function PerformDeleteRaw(strEndpoint As String, ParamArray apParams As Param()) As Byte()
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                ' WebClient has no DELETE download method, so the verb goes through UploadData
                ' with a zero-length body.
                Return wcClient.UploadData(GetUri(strEndpoint, apParams), "DELETE", New Byte() {})
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    Protected Function PerformDelete(strEndpoint As String, ParamArray apParams As Param()) As Byte()
        Return PerformDeleteRaw(strEndpoint, apParams)
    End Function

    Protected Function PerformDelete(Of Tresponse)(strEndpoint As String, ParamArray apParams As Param()) As Tresponse
        ' Goes straight to PerformDeleteRaw, so the typed and untyped DELETE overloads send
        ' identical requests.
        Return DeserializeJson(Of Tresponse)(PerformDeleteRaw(strEndpoint, apParams))
    End Function

    Private Function SerializeJson(objValue As Object) As Byte()
        ' This keeps null from being serialized as the four-character text null.
        If objValue Is Nothing Then Return New Byte() {}
        Dim str = JsonConvert.SerializeObject(objValue)
        Return Encoding.UTF8.GetBytes(str)
    End Function

    Private Function DeserializeJson(Of T)(abytData As Byte()) As T
        ' Shared settings from JsonConfig apply only when reading responses; SerializeJson uses
        ' Newtonsoft defaults.
        Return JsonConvert.DeserializeObject(Of T)(Encoding.UTF8.GetString(abytData), JsonConfig.GetSettings())
    End Function

    Private Function PrepareWebClient(strEndpoint As String, ParamArray apParams As Param()) As TimeoutWebClient
        Dim uEndpoint = GetUri(strEndpoint, apParams)
        Dim wcRes = New TimeoutWebClient()
        ' Sent in the form "Bearer <SessionKey>".
        If Me.SessionKey IsNot Nothing Then wcRes.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & Me.SessionKey)
        wcRes.Headers.Add(HttpRequestHeader.Accept, "application/json")
        ' Content-Type is set even on GET and DELETE, which send no body.
        wcRes.Headers.Add(HttpRequestHeader.ContentType, "application/json")
        wcRes.Encoding = Encoding.UTF8
        ' Thirty minutes is handed to TimeoutWebClient for every request, whatever the verb.
        wcRes.Timeout = TimeSpan.FromMinutes(30)
        Return wcRes
    End Function

    Private Function GetUri(strEndpoint As String, ParamArray apParams As Param()) As Uri
        ' Construct uri
        Dim ubEndpoint As UriBuilder
        If Me.BaseUri.EndsWith("/") OrElse Me.BaseUri.EndsWith("\") Then
            ubEndpoint = New UriBuilder(New Uri(New Uri(Me.BaseUri), strEndpoint))
        Else
            ubEndpoint = New UriBuilder(New Uri(New Uri(Me.BaseUri & "/"), strEndpoint))
        End If
        ' Replaces any query already in strEndpoint; for example, Param("page", 2) and
        ' Param("active", True) produce "page=2&active=1", with names and values URL-encoded.
        If apParams IsNot Nothing AndAlso apParams.Length > 0 Then ubEndpoint.Query = String.Join("&", apParams.Select(Function(pParam) WebUtility.UrlEncode(pParam.Name) & "=" & WebUtility.UrlEncode(pParam.Value)).ToArray)
        Return ubEndpoint.Uri
    End Function

    Private Sub HandleError(weException As WebException)
        ' Only failures that include an HTTP response are converted, and otherwise the method
        ' returns so the caller's Throw rethrows the original WebException.
        Dim msg = TryCast(weException.Response, HttpWebResponse)
        If msg IsNot Nothing Then
            Using strmError = New StreamReader(weException.Response.GetResponseStream)
                ' The status is passed as the enum name, for example "NotFound", together with the
                ' full response body text; the Using disposes the reader as the exception leaves
                ' it.
                Throw New ApiException(msg.StatusCode.ToString(), strmError.ReadToEnd())
            End Using
        End If
    End Sub

    Public Delegate Sub OperationProgressEventHandler(sender As Object, e As OperationProgressEventArgs)

    ''' <summary>
    ''' Holds one query-string pair; the typed constructors convert their values to the string form
    ''' that GetUri encodes.
    ''' </summary>
    Public Class Param
        Public Name As String
        Public Value As String

        Sub New(strName As String, strValue As String)
            Me.Name = strName
            Me.Value = strValue
        End Sub

        Sub New(strName As String, intValue As Integer)
            Me.New(strName, intValue.ToString)
        End Sub

        Sub New(strName As String, lngValue As Long)
            Me.New(strName, lngValue.ToString)
        End Sub

        Sub New(strName As String, blnValue As Boolean)
            ' Booleans are sent as "1" or "0", not as "True" or "False".
            Me.New(strName, If(blnValue, "1", "0"))
        End Sub

        Sub New(strName As String, dValue As Date)
            ' Marking the kind as Unspecified makes the round-trip "O" format leave out any "Z" or
            ' offset suffix, and the clock value itself is not converted.
            Me.New(strName, DateTime.SpecifyKind(dValue, DateTimeKind.Unspecified).ToString("O"))
        End Sub
    End Class

    ''' <summary>
    ''' Perform async HTTP GET with binary response
    ''' </summary>
    Protected Async Function PerformGetAsync(strEndpoint As String, ParamArray apParams As Param()) As Task(Of Byte())
        ' Same pattern as PerformGet, except that the client stays open until the awaited download
        ' finishes.
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return Await wcClient.DownloadDataTaskAsync(GetUri(strEndpoint, apParams))
            Catch e As WebException
                ' The same conversion as in the synchronous calls: HTTP errors become
                ' ApiException, and any other failure is rethrown after the await.
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Perform async HTTP GET with json response
    ''' </summary>
    Protected Async Function PerformGetAsync(Of Tresponse)(strEndpoint As String, ParamArray apParams As Param()) As Task(Of Tresponse)
        ' Awaits the raw bytes first, then deserializes them on the continuation.
        Return DeserializeJson(Of Tresponse)(Await PerformGetAsync(strEndpoint, apParams))
    End Function

    ''' <summary>
    ''' Perform async HTTP POST with binary data and binary response
    ''' </summary>
    Protected Async Function PerformPostRawAsync(strEndpoint As String, abytValue As Byte(), ParamArray apParams As Param()) As Task(Of Byte())
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return Await wcClient.UploadDataTaskAsync(GetUri(strEndpoint, apParams), "POST", abytValue)
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Perform async HTTP POST with json data and binary response
    ''' </summary>
    Protected Async Function PerformPostAsync(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Task(Of Byte())
        ' Serialization happens before any request is sent, so a serializer error is raised
        ' without network traffic.
        Return Await PerformPostRawAsync(strEndpoint, SerializeJson(objValue), apParams)
    End Function

    ''' <summary>
    ''' Perform async HTTP POST with json data and json response
    ''' </summary>
    Protected Async Function PerformPostAsync(Of Tresponse)(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Task(Of Tresponse)
        Return DeserializeJson(Of Tresponse)(Await PerformPostAsync(strEndpoint, objValue, apParams))
    End Function

    ''' <summary>
    ''' Perform async HTTP PUT with binary data and binary response
    ''' </summary>
    Protected Async Function PerformPutRawAsync(strEndpoint As String, abytValue As Byte(), ParamArray apParams As Param()) As Task(Of Byte())
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                Return Await wcClient.UploadDataTaskAsync(GetUri(strEndpoint, apParams), "PUT", abytValue)
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Perform async HTTP PUT with json data and binary response
    ''' </summary>
    Protected Async Function PerformPutAsync(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Task(Of Byte())
        Return Await PerformPutRawAsync(strEndpoint, SerializeJson(objValue), apParams)
    End Function

    ''' <summary>
    ''' Perform async HTTP PUT with json data and json response
    ''' </summary>
    Protected Async Function PerformPutAsync(Of Tresponse)(strEndpoint As String, objValue As Object, ParamArray apParams As Param()) As Task(Of Tresponse)
        Return DeserializeJson(Of Tresponse)(Await PerformPutAsync(strEndpoint, objValue, apParams))
    End Function

    ''' <summary>
    ''' Perform async HTTP DELETE with binary response
    ''' </summary>
    Protected Async Function PerformDeleteRawAsync(strEndpoint As String, ParamArray apParams As Param()) As Task(Of Byte())
        Using wcClient = PrepareWebClient(strEndpoint, apParams)
            Try
                ' As in the synchronous version, DELETE goes through UploadDataTaskAsync with an
                ' empty body.
                Return Await wcClient.UploadDataTaskAsync(GetUri(strEndpoint, apParams), "DELETE", New Byte() {})
            Catch e As WebException
                HandleError(e)
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Perform async HTTP DELETE with binary response
    ''' </summary>
    Protected Async Function PerformDeleteAsync(strEndpoint As String, ParamArray apParams As Param()) As Task(Of Byte())
        Return Await PerformDeleteRawAsync(strEndpoint, apParams)
    End Function

    ''' <summary>
    ''' Perform async HTTP DELETE with json response
    ''' </summary>
    Protected Async Function PerformDeleteAsync(Of Tresponse)(strEndpoint As String, ParamArray apParams As Param()) As Task(Of Tresponse)
        ' Calls PerformDeleteRawAsync directly, so it sends the same request as
        ' PerformDeleteAsync.
        Return DeserializeJson(Of Tresponse)(Await PerformDeleteRawAsync(strEndpoint, apParams))
    End Function

End Class
