' Manages a session with a supplier web API and uses it to load and save units of measure.
' ProcessAsync posts each request as UTF-8 JSON to the base URI plus a path, and turns any reply
' whose Success flag is false into an ApiException. OpenAsync trades the stored key and password
' for a session key, and CloseAsync releases it. CheckSessionAsync runs before data operations: it
' pings a session that has been idle more than 300 seconds and reopens one that is lost. All of
' these share the session key, the open flag and the last-request time.
Option Strict On
Option Explicit On

Imports System
Imports System.Text
Imports System.Net
Imports System.Threading.Tasks
Imports Newtonsoft.Json


Partial Public Class SupplierApi
    Implements IDisposable


    Private Shared Async Function ProcessAsync(Of T As ApiResponse)(strBaseUri As String, strPath As String, objRequest As Object) As Task(Of T)
        If Not strBaseUri.EndsWith("/") AndAlso Not strBaseUri.EndsWith("\") Then
            strBaseUri += "/"
        End If
        Dim strRequest = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings)
        Dim bytRequest = Encoding.UTF8.GetBytes(strRequest)
        Dim bytResponse As Byte()
        Using wc As New TimeoutWebClient
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            wc.Encoding = Encoding.UTF8
            wc.Timeout = TimeSpan.FromMinutes(30)
            bytResponse = Await wc.UploadDataTaskAsync(New Uri(New Uri(strBaseUri), strPath), bytRequest)
        End Using
        Dim strResponse = Encoding.UTF8.GetString(bytResponse)
        Dim objResponse = JsonConvert.DeserializeObject(Of T)(strResponse, JsonConfig.GetSettings)
        ' Only the Success flag marks failure, so a reply that deserializes with Success false
        ' becomes an ApiException carrying its error type and message.
        If Not objResponse.Success Then
            Throw New ApiException(objResponse.ErrorType, objResponse.ErrorMessage)
        End If
        Return objResponse
    End Function

    Public Async Function OpenAsync() As Task
        Dim request As New SupplierSessionOpenRequest
        ' Close runs before the credential checks, so an existing session ends even when this call
        ' then throws for a missing key or password.
        Close()
        If String.IsNullOrEmpty(Me.m_strApiKey) Then
            Throw New Exception("ApiKey not set.")
        End If
        If String.IsNullOrEmpty(Me.m_strApiPassword) Then
            Throw New Exception("ApiPassword not set.")
        End If
        ReportProgress("Opening API")
        request.ApiKey = Me.m_strApiKey
        request.ApiPassword = Me.m_strApiPassword
        Dim response = Await ProcessAsync(Of SupplierSessionOpenResponse)(Me.m_strBaseUri, "supplier/session/open", request)
        Me.m_strSessionKey = response.SessionKey
        Me.m_blnOpen = True
        ' Stamping the time here lets CheckSessionAsync skip the server ping for the next 300
        ' seconds.
        Me.m_dtLastRequestUtc = DateTime.UtcNow
    End Function
    Public Async Function OpenAsync(strApiKey As String, strApiPassword As String) As Task
        Close()
        Me.m_strApiKey = strApiKey
        Me.m_strApiPassword = strApiPassword
        Await OpenAsync()
    End Function
    Public Async Function CloseAsync() As Task
        ' An ApiException from the server is swallowed, so the local session state is cleared
        ' anyway. Other exceptions propagate and leave the session marked open.
        If Me.m_blnOpen And Not String.IsNullOrEmpty(Me.m_strSessionKey) Then
            ReportProgress("Closing API")
            Dim request As New SupplierSessionCloseRequest
            request.SessionKey = Me.m_strSessionKey
            Try
                Dim response = Await ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/session/close", request)
            Catch ex As ApiException
            End Try
            Me.m_strSessionKey = Nothing
            Me.m_blnOpen = False
            Me.m_dtLastRequestUtc = Nothing
        End If
    End Function
    Private Async Function CheckSessionAsync() As Task
        Dim request As New SupplierSessionCheckRequest
        ' Math.Abs makes a clock that moved backward count as stale too. For example, a last
        ' request 301 seconds ago triggers a check, while one 200 seconds ago does not.
        If Math.Abs(Date.UtcNow.Subtract(Me.m_dtLastRequestUtc).TotalSeconds) > 300 OrElse Not Me.m_blnOpen Then
            If Me.m_blnOpen Then
                request.SessionKey = Me.m_strSessionKey
                Try
                    Dim response = Await ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/session/check", request)
                    Me.m_dtLastRequestUtc = DateTime.UtcNow
                Catch ex As ApiException
                    ' A rejected check marks the session closed, so the block below opens a new
                    ' one.
                    Me.m_blnOpen = False
                End Try
            End If
            If Not Me.m_blnOpen Then
                Open()
            End If
        End If
    End Function


    'Measures
    Public Async Function LoadUnitsOfMeasureAsync() As Task(Of SMSDataSource(Of Supplier_UnitOfMeasure))
        Dim sdsMeasures As New SMSDataSource(Of Supplier_UnitOfMeasure)
        Await CheckSessionAsync()

        ReportProgress("Downloading UOMs")
        For Each item In Await GetAllUnitsOfMeasureAsync()
            sdsMeasures.Add(item)
        Next
        Return sdsMeasures
    End Function
    Public Async Function SaveUnitsOfMeasureAsync(ByVal sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure)) As Task
        Await CheckSessionAsync()
        ' Deletions are sent before changes.
        Await SaveDeletedUnitsOfMeasureAsync(sdsMeasures)
        Await SaveChangedUnitsOfMeasureAsync(sdsMeasures)
    End Function

End Class
