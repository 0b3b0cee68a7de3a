' Wraps a JSON-over-HTTP ordering service in a stateful client object that offers a synchronous
' and a Task-based version of each call. Every request goes through Process or ProcessAsync. These
' serialise a private request class, POST it to the base URI joined with a fixed path, deserialise
' the matching response class and raise ApiException when Success is false. Callers first use Open
' to fetch the supplier list with their credentials, then LogIn to a supplier, which stores the
' session key, supplier details, companies and selected company that later calls send back. Each
' data call first runs CheckSession, then clears IsNew and IsDirty on what it downloads so
' SaveOrder can tell edited objects from untouched ones.
Imports System.Net
Imports System.Text
Imports System.Drawing
Imports Newtonsoft.Json


''' <summary>
''' Holds one session's state in fields shared by every method: base URI and credentials, the open
''' flag, the session key, the time of the last successful request, supplier details, the company
''' list and the selected company. Disposing an instance closes its session.
''' </summary>
Public Class ClientApi
  Implements IDisposable


  ' Private types.
  ' Base response.
  Private Class ApiResponse
    ''' <summary>
    ''' Every response class inherits these three members. Process and ProcessAsync read Success to
    ''' decide whether to throw, and pass ErrorType and ErrorMessage to ApiException. Because a
    ''' Boolean defaults to False, a reply body that omits Success is treated as a failure.
    ''' </summary>
    Public Property Success As Boolean
    Public Property ErrorType As String
    Public Property ErrorMessage As String
  End Class

  ' Open & Close requests.
  Private Class ClientSessionOpenRequest
    ''' <summary>
    ''' One request class serves both steps of the session: Open leaves SupplierID as Nothing, while
    ''' LogIn fills it from the chosen supplier, and both post to the same client/session/open path.
    ''' </summary>
    Public Property Username As String
    Public Property Password As String
    Public Property SupplierID As Integer?
  End Class

  ''' <summary>
  ''' Open reads only AvailableSuppliers from this response, while LogIn reads Supplier,
  ''' AvailableCompanies, Company and SessionKey, so which members matter depends on whether a
  ''' SupplierID was sent.
  ''' </summary>
  Private Class ClientSessionOpenResponse
    Inherits ApiResponse

    Public Property AvailableSuppliers As SMSDataSource(Of Client_Supplier)
    Public Property Supplier As SupplierDetails
    Public Property AvailableCompanies As SMSDataSource(Of Client_Company)
    Public Property Company As Client_Company
    Public Property SessionKey As String
  End Class

  Private Class ClientSessionCloseRequest
    ''' <summary>
    ''' Close sends the key that LogIn stored. No credentials are needed to end a session.
    ''' </summary>
    Public Property SessionKey As String
  End Class

  ' Check requests.
  Private Class ClientSessionCheckRequest
    ''' <summary>
    ''' Only the key is sent. The service's answer is judged purely by the inherited Success flag.
    ''' </summary>
    Public Property SessionKey As String
  End Class

  ' Unit of measure requests.
  Private Class ClientUnitOfMeasureGetRequest
    ''' <summary>
    ''' Unit-of-measure requests carry no CompanyID, unlike the product, order and template requests
    ''' below, so their results do not depend on the selected company.
    ''' </summary>
    Public Property SessionKey As String
    Public Property UnitOfMeasureID As Integer
  End Class

  Private Class ClientUnitOfMeasureGetResponse
    Inherits ApiResponse

    Public Property UnitOfMeasure As Client_UnitOfMeasure
  End Class

  Private Class ClientUnitOfMeasureGetAllRequest
    Public Property SessionKey As String
  End Class

  Private Class ClientUnitOfMeasureGetAllResponse
    Inherits ApiResponse

    ''' <summary>
    ''' The collection is read-only and created empty up front, so the marking loop in
    ''' GetAllUnitsOfMeasure always has a collection to iterate. The Products, Orders and
    ''' OrderTemplates collections below follow the same pattern.
    ''' </summary>
    Public ReadOnly Property UnitsOfMeasure As SMSDataSource(Of Client_UnitOfMeasure) = New SMSDataSource(Of Client_UnitOfMeasure)()
  End Class

  ' Product requests.
  Private Class ClientProductGetRequest
    Public Property SessionKey As String
    ''' <summary>
    ''' CompanyID is Nothing when no company is selected. The public getters build it from
    ''' m_cCompany just before sending.
    ''' </summary>
    Public Property CompanyID As Integer?
    Public Property ProductID As Integer
  End Class

  Private Class ClientProductGetResponse
    Inherits ApiResponse

    Public Property Product As Client_Product
  End Class

  Private Class ClientProductGetAllRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
  End Class

  Private Class ClientProductGetAllResponse
    Inherits ApiResponse

    Public ReadOnly Property Products As New SMSDataSource(Of Client_Product)()
  End Class

  ' Order requests.
  Private Class ClientOrderGetRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
    Public Property OrderID As Integer
  End Class

  Private Class ClientOrderGetResponse
    Inherits ApiResponse

    Public Property Order As Client_Order
  End Class

  Private Class ClientOrderGetAllRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
    ''' <summary>
    ''' The public order-list methods default this to OrderState.Any when the caller passes no
    ''' state.
    ''' </summary>
    Public Property OrderState As OrderState
  End Class

  Private Class ClientOrderGetAllResponse
    Inherits ApiResponse

    Public ReadOnly Property Orders As New SMSDataSource(Of Client_Order)()
  End Class

  Private Class ClientOrderGetHeadersRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
    Public Property OrderState As OrderState
  End Class

  Private Class ClientOrderGetHeadersResponse
    Inherits ApiResponse

    Public ReadOnly Property Orders As New SMSDataSource(Of Client_Order)()
  End Class

  Private Class ClientOrderRemoveRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
    Public Property OrderID As Integer
  End Class

  Private Class ClientOrderAddRequest
    Public Property SessionKey As String
    ''' <summary>
    ''' The whole order object, items included, is serialised as the request body. The figures the
    ''' service works out come back in ClientOrderAddResponse.
    ''' </summary>
    Public Property Order As Client_Order
  End Class

  Private Class ClientOrderAddResponse
    Inherits ApiResponse

    ''' <summary>
    ''' This is the identifier the service assigns. AddOrder writes it into the order, which is what
    ''' lets SubmitOrder, RemoveOrder and UpdateOrder accept the order, since each of them requires
    ''' an OrderID above 0.
    ''' </summary>
    Public Property OrderID As Integer
    ' Values upadted by this operation.
    Public Property TotalExTax As Decimal
    Public Property TotalTax As Decimal
    Public Property TotalIncTax As Decimal
    Public Property FreightExTax As Decimal
    Public Property FreightTax As Decimal
    Public Property FreightIncTax As Decimal
    ''' <summary>
    ''' Line totals are matched to the order's items by position, not by any identifier: entry 0
    ''' updates OrderItems(0), entry 1 updates OrderItems(1), and so on.
    ''' </summary>
    Public ReadOnly Property LineTotals As New List(Of ClientOrderAddResponse_Item)()
  End Class

  Private Class ClientOrderAddResponse_Item
    ''' <summary>
    ''' These are per-line unit prices and line totals, copied field by field onto the matching
    ''' Client_OrderItem after an add.
    ''' </summary>
    Public Property PriceItemExTax As Decimal
    Public Property PriceItemTax As Decimal
    Public Property PriceItemIncTax As Decimal
    Public Property LineTotalExTax As Decimal
    Public Property LineTotalTax As Decimal
    Public Property LineTotalIncTax As Decimal
  End Class

  Private Class ClientOrderUpdateRequest
    Public Property SessionKey As String
    Public Property Order As Client_Order
  End Class

  Private Class ClientOrderUpdateResponse
    Inherits ApiResponse

    ' Values upadted by this operation.
    Public Property TotalExTax As Decimal
    Public Property TotalTax As Decimal
    Public Property TotalIncTax As Decimal
    Public Property FreightExTax As Decimal
    Public Property FreightTax As Decimal
    Public Property FreightIncTax As Decimal
    ''' <summary>
    ''' As with the add response, this list is applied to the order's items in index order.
    ''' </summary>
    Public ReadOnly Property LineTotals As New List(Of ClientOrderUpdateResponse_Item)()
  End Class

  Private Class ClientOrderUpdateResponse_Item
    Public Property PriceItemExTax As Decimal
    Public Property PriceItemTax As Decimal
    Public Property PriceItemIncTax As Decimal
    Public Property LineTotalExTax As Decimal
    Public Property LineTotalTax As Decimal
    Public Property LineTotalIncTax As Decimal
  End Class

  Private Class ClientOrderSubmitRequest
    Public Property SessionKey As String
    ''' <summary>
    ''' Submit and remove requests take CompanyID from the order object itself rather than from the
    ''' selected company.
    ''' </summary>
    Public Property CompanyID As Integer?
    Public Property OrderID As Integer
  End Class

  ' Order template requests.
  Private Class ClientOrderTemplateGetRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
    Public Property OrderTemplateID As Integer
  End Class

  Private Class ClientOrderTemplateGetResponse
    Inherits ApiResponse

    Public Property OrderTemplate As Client_OrderTemplate
  End Class

  Private Class ClientOrderTemplateGetAllRequest
    Public Property SessionKey As String
    ''' <summary>
    ''' Template lists are scoped by the selected company in the same way as product and order
    ''' lists.
    ''' </summary>
    Public Property CompanyID As Integer?
  End Class

  Private Class ClientOrderTemplateGetAllResponse
    Inherits ApiResponse

    Public ReadOnly Property OrderTemplates As SMSDataSource(Of Client_OrderTemplate) = New SMSDataSource(Of Client_OrderTemplate)()
  End Class

  Private Class ClientOrderTemplateGetHeadersRequest
    Public Property SessionKey As String
    Public Property CompanyID As Integer?
  End Class

  Private Class ClientOrderTemplateGetHeadersResponse
    Inherits ApiResponse

    Public ReadOnly Property OrderTemplates As SMSDataSource(Of Client_OrderTemplate) = New SMSDataSource(Of Client_OrderTemplate)()
  End Class

  ' JSON conversion doesn't work well with Color objects, so roll our own.
  Private Class JsonColorConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Only System.Drawing.Color is matched, compared by exact type, so the converter is consulted
    ''' for no other property type.
    ''' </summary>
    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
      Return objectType.Equals(GetType(Drawing.Color))
    End Function

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object,
     ByVal serializer As JsonSerializer) As Object
      ' The text is parsed as a hexadecimal RRGGBB integer, and the alpha byte is forced to FF, so
      ' a colour read here is always fully opaque. For example, "0000FF" gives ARGB FF0000FF. A
      ' value that is not a string fails the DirectCast, and one that is not a hexadecimal number
      ' fails Integer.Parse.
      Return Drawing.Color.FromArgb(Integer.Parse(DirectCast(reader.Value, String), Globalization.NumberStyles.HexNumber) Or &HFF000000)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
      ' Writes six uppercase hex digits in R, G, B order and drops the alpha byte. For example,
      ' Color.FromArgb(128, 255, 0, 16) is written as "FF0010" and reads back with alpha FF, so a
      ' round trip keeps the colour but not its transparency.
      Dim cLoadedValue As Color = CType(value, Color)
      writer.WriteValue(cLoadedValue.R.ToString("X2") & cLoadedValue.G.ToString("X2") & cLoadedValue.B.ToString("X2"))
    End Sub

  End Class

  ''' <summary>
  ''' The number of idle seconds (60 * 5 = 300) after which CheckSession asks the service to confirm
  ''' the session before the next call. Within that window the stored key is used without a check.
  ''' </summary>
  Private Const SESSION_CHECK_TIMEOUT As Integer = 60 * 5

  ' Process request and return response.
  Private Shared Function Process(Of T As ApiResponse)(ByVal strBaseUri As String, ByVal strPath As String, ByVal objRequest As Object) As T
    ' Synchronous core of every call: the request object becomes UTF-8 JSON, is uploaded, and the
    ' reply is parsed as T. Transport failures surface as the web client's own exceptions, while a
    ' parsed reply with Success = False becomes ApiException. Code that catches only ApiException
    ' therefore still lets network errors through.
    Dim resResponse As T
    Dim strRequest As String
    Dim abRequest() As Byte, abResponse() As Byte

    If Not strBaseUri.EndsWith("/"c) AndAlso Not strBaseUri.EndsWith("\"c) Then
      strBaseUri &= "/"c
    End If

    ' Serialise request message.
    strRequest = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings())
    abRequest = Encoding.UTF8.GetBytes(strRequest)

    ' A new web client is created and disposed for each request, so the Content-Type header and
    ' the 30-minute timeout must be applied every time.
    Using wcWebClient As New TimeoutWebClient()
      ' Setup web client.
      wcWebClient.Headers.Add(HttpRequestHeader.ContentType, "application/json")
      ' The client's Encoding governs its string-based methods. The request body here is already
      ' bytes, encoded with UTF-8 above.
      wcWebClient.Encoding = Encoding.UTF8
      wcWebClient.Timeout = TimeSpan.FromMinutes(30)

      ' Make request.
      abResponse = wcWebClient.UploadData(New Uri(New Uri(strBaseUri), strPath), abRequest)

    End Using

    ' Parse response message.
    resResponse = JsonConvert.DeserializeObject(Of T)(Encoding.UTF8.GetString(abResponse), JsonConfig.GetSettings())

    ' Throw client exception if service returned error.
    If resResponse.Success = False Then
      ' ErrorType and ErrorMessage are passed on as the service sent them, and both may be Nothing
      ' when the body omits them.
      Throw New ApiException(resResponse.ErrorType, resResponse.ErrorMessage)
    End If

    ' Return success.
    Return resResponse

  End Function

  ' Process request and return response (Async).
  Private Shared Async Function ProcessAsync(Of T As ApiResponse)(ByVal strBaseUri As String, ByVal strPath As String, ByVal objRequest As Object) As Threading.Tasks.Task(Of T)
    ' Follows the same steps as Process, but the upload is awaited with UploadDataTaskAsync so the
    ' caller is not blocked while the request runs. Any change to URI joining, headers or error
    ' handling has to be made in both functions.
    Dim resResponse As T
    Dim strRequest As String
    Dim abRequest() As Byte, abResponse() As Byte

    If Not strBaseUri.EndsWith("/"c) AndAlso Not strBaseUri.EndsWith("\"c) Then
      strBaseUri &= "/"c
    End If

    ' Serialise request message.
    strRequest = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings())
    abRequest = Encoding.UTF8.GetBytes(strRequest)

    Using wcWebClient As New TimeoutWebClient()
      ' Setup web client.
      wcWebClient.Headers.Add(HttpRequestHeader.ContentType, "application/json")
      wcWebClient.Encoding = Encoding.UTF8
      wcWebClient.Timeout = TimeSpan.FromMinutes(30)

      ' Make request.
      abResponse = Await wcWebClient.UploadDataTaskAsync(New Uri(New Uri(strBaseUri), strPath), abRequest)

    End Using

    ' Parse response message.
    resResponse = JsonConvert.DeserializeObject(Of T)(Encoding.UTF8.GetString(abResponse), JsonConfig.GetSettings())

    ' Throw client exception if service returned error.
    If resResponse.Success = False Then
      Throw New ApiException(resResponse.ErrorType, resResponse.ErrorMessage)
    End If

    ' Return success.
    Return resResponse

  End Function

  ''' <summary>
  ''' Leaves the base URI and credentials unset. They must be assigned through the properties before
  ''' Open or LogIn, which throw when Username or Password is empty.
  ''' </summary>
  Public Sub New()

  End Sub

  Public Sub New(ByVal strBaseUri As String)
    m_strBaseUri = strBaseUri
  End Sub

  ''' <summary>
  ''' With this constructor the base URI is still unset, so BaseUri must be assigned before any
  ''' request is made.
  ''' </summary>
  Public Sub New(ByVal strUsername As String, ByVal strPassword As String)
    m_strUsername = strUsername
    m_strPassword = strPassword
  End Sub

  Public Sub New(ByVal strBaseUri As String, ByVal strUsername As String, ByVal strPassword As String)
    m_strBaseUri = strBaseUri
    m_strUsername = strUsername
    m_strPassword = strPassword
  End Sub

  ''' <summary>
  ''' Second step of the session: sends the credentials together with the chosen supplier's ID and,
  ''' on success, stores everything later calls depend on. Only LogIn and LogInAsync set m_blnOpen
  ''' to True, so both the Company setter and CheckSession's quick path need a completed login.
  ''' </summary>
  Public Sub LogIn(ByVal sSupplier As Client_Supplier)
    Dim reqRequest As New ClientSessionOpenRequest()
    Dim resResponse As ClientSessionOpenResponse

    ' Check prerequisites.
    If String.IsNullOrEmpty(m_strUsername) Then
      Throw New InvalidOperationException("Username not set.")
    ElseIf String.IsNullOrEmpty(m_strPassword) Then
      Throw New InvalidOperationException("Password not set.")
    End If

    ' Fire progress event.
    ReportProgress("Logging in")

    ' Set request parameters.
    reqRequest.Username = m_strUsername
    reqRequest.Password = m_strPassword
    ' sSupplier must not be Nothing, because its SupplierID is read directly.
    reqRequest.SupplierID = New Integer?(sSupplier.SupplierID)

    ' Make request.
    resResponse = Process(Of ClientSessionOpenResponse)(m_strBaseUri, "client/session/open", reqRequest)

    ' Copy response values.
    m_strSessionKey = resResponse.SessionKey
    m_sdSupplierDetails = resResponse.Supplier
    ' The bar's text colour is chosen from the sum of the bar colour's RGB bytes. For example,
    ' (200, 200, 0) sums to 400, which is above 381, so the text is black, while (0, 0, 255) sums
    ' to 255, so it is white. CInt on the first byte makes the addition Integer, so a sum of up to
    ' 765 does not overflow a Byte.
    m_sdSupplierDetails.BarTextColor = If(CInt(m_sdSupplierDetails.BarColor.R) + m_sdSupplierDetails.BarColor.G + m_sdSupplierDetails.BarColor.B > 381,
                                          Color.Black, Color.White)
    m_sdsCompanies = resResponse.AvailableCompanies
    m_cCompany = resResponse.Company
    m_blnOpen = True
    ' Stamping the time here means any call within the next 300 seconds skips the service-side
    ' session check.
    m_dtLastRequestUtc = DateTime.UtcNow

  End Sub

  ''' <summary>
  ''' Awaitable twin of LogIn with the same checks and state updates. The block that copies response
  ''' values must stay in step with LogIn's.
  ''' </summary>
  Public Async Function LogInAsync(ByVal sSupplier As Client_Supplier) As Threading.Tasks.Task
    Dim reqRequest As New ClientSessionOpenRequest()
    Dim resResponse As ClientSessionOpenResponse

    ' Check prerequisites.
    If String.IsNullOrEmpty(m_strUsername) Then
      Throw New InvalidOperationException("Username not set.")
    ElseIf String.IsNullOrEmpty(m_strPassword) Then
      Throw New InvalidOperationException("Password not set.")
    End If

    ' Fire progress event.
    ReportProgress("Logging in")

    ' Set request parameters.
    reqRequest.Username = m_strUsername
    reqRequest.Password = m_strPassword
    reqRequest.SupplierID = New Integer?(sSupplier.SupplierID)

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientSessionOpenResponse)(m_strBaseUri, "client/session/open", reqRequest)

    ' Copy response values.
    m_strSessionKey = resResponse.SessionKey
    m_sdSupplierDetails = resResponse.Supplier
    m_sdSupplierDetails.BarTextColor = If(CInt(m_sdSupplierDetails.BarColor.R) + m_sdSupplierDetails.BarColor.G + m_sdSupplierDetails.BarColor.B > 381,
                                          Color.Black, Color.White)
    m_sdsCompanies = resResponse.AvailableCompanies
    m_cCompany = resResponse.Company
    m_blnOpen = True
    m_dtLastRequestUtc = DateTime.UtcNow

  End Function

  ''' <summary>
  ''' First step of the session: authenticates without a supplier and records only the list of
  ''' suppliers the user may log in to. It sets neither m_blnOpen nor the session key, so callers
  ''' pick an entry from Suppliers and pass it to LogIn before making data calls.
  ''' </summary>
  Public Sub Open()
    Dim reqRequest As New ClientSessionOpenRequest()
    Dim resResponse As ClientSessionOpenResponse

    ' Check prerequisites.
    If String.IsNullOrEmpty(m_strUsername) Then
      ' Unlike LogIn, missing credentials raise a plain Exception here rather than
      ' InvalidOperationException.
      Throw New Exception("Username not set.")
    ElseIf String.IsNullOrEmpty(m_strPassword) Then
      Throw New Exception("Password not set.")
    End If

    ' Fire progress event.
    ReportProgress("Opening API")

    ' Set request parameters.
    reqRequest.Username = m_strUsername
    reqRequest.Password = m_strPassword

    ' Make request.
    resResponse = Process(Of ClientSessionOpenResponse)(m_strBaseUri, "client/session/open", reqRequest)

    ' Copy response values.
    m_sdsSuppliers = resResponse.AvailableSuppliers
    ' Updating the timestamp without setting m_blnOpen still leaves CheckSession treating the
    ' session as not open.
    m_dtLastRequestUtc = DateTime.UtcNow

  End Sub

  ''' <summary>
  ''' Stores the credentials directly in the fields, which skips the property setters'
  ''' open-connection check, then calls Open.
  ''' </summary>
  Public Sub Open(ByVal strUsername As String, ByVal strPassword As String)
    m_strUsername = strUsername
    m_strPassword = strPassword
    Open()
  End Sub

  ''' <summary>
  ''' Awaitable twin of Open. It records only the supplier list and the request time.
  ''' </summary>
  Public Async Function OpenAsync() As Threading.Tasks.Task
    Dim reqRequest As New ClientSessionOpenRequest()
    Dim resResponse As ClientSessionOpenResponse

    ' Check prerequisites.
    If String.IsNullOrEmpty(m_strUsername) Then
      Throw New Exception("Username not set.")
    ElseIf String.IsNullOrEmpty(m_strPassword) Then
      Throw New Exception("Password not set.")
    End If

    ' Fire progress event.
    ReportProgress("Opening API")

    ' Set request parameters.
    reqRequest.Username = m_strUsername
    reqRequest.Password = m_strPassword

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientSessionOpenResponse)(m_strBaseUri, "client/session/open", reqRequest)

    ' Copy response values.
    m_sdsSuppliers = resResponse.AvailableSuppliers
    m_dtLastRequestUtc = DateTime.UtcNow

  End Function

  ''' <summary>
  ''' Like the synchronous overload, this writes the fields directly rather than going through the
  ''' Username and Password properties.
  ''' </summary>
  Public Async Function OpenAsync(ByVal strUsername As String, ByVal strPassword As String) As Threading.Tasks.Task
    m_strUsername = strUsername
    m_strPassword = strPassword
    Await OpenAsync()
  End Function

  ''' <summary>
  ''' Ends the session on the service and clears all session state. Only an ApiException from the
  ''' service is swallowed, so a rejected or already expired key still clears local state. Any other
  ''' exception leaves the fields and the open flag as they were. The credentials and base URI are
  ''' kept, so Open and LogIn can be called again.
  ''' </summary>
  Public Sub Close()
    Dim reqRequest As ClientSessionCloseRequest

    ' Make request.
    If m_blnOpen And Not String.IsNullOrEmpty(m_strSessionKey) Then

      ' Let user know what's going on.
      ReportProgress("Closing API")

      ' Setup request.
      reqRequest = New ClientSessionCloseRequest()
      reqRequest.SessionKey = m_strSessionKey

      Try
        ' The close reply carries only the base members, so ApiResponse is enough as the result
        ' type.
        Process(Of ApiResponse)(m_strBaseUri, "client/session/close", reqRequest)
      Catch eApi As ApiException
      End Try

      m_strSessionKey = Nothing
      m_cCompany = Nothing
      m_sdsCompanies = Nothing
      m_sdsSuppliers = Nothing
      ' Clearing the supplier details also stops CheckSession from logging back in on its own:
      ' after Close it only reruns Open.
      m_sdSupplierDetails = Nothing
      ' MinValue makes the elapsed time in CheckSession far exceed 300 seconds, so the next data
      ' call goes through the check path.
      m_dtLastRequestUtc = DateTime.MinValue

    End If

    ' Tidy up.
    m_blnOpen = False

  End Sub

  ''' <summary>
  ''' Awaitable twin of Close, with the same swallowing of ApiException and the same reset of
  ''' session fields.
  ''' </summary>
  Public Async Function CloseASync() As Threading.Tasks.Task
    Dim reqRequest As ClientSessionCloseRequest
    Dim resResponse As ApiResponse

    ' Make request.
    If m_blnOpen And Not String.IsNullOrEmpty(m_strSessionKey) Then

      ' Let user know what's going on.
      ReportProgress("Closing API")

      ' Setup request.
      reqRequest = New ClientSessionCloseRequest()
      reqRequest.SessionKey = m_strSessionKey

      Try
        resResponse = Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/session/close", reqRequest)
      Catch eApi As ApiException
      End Try

      m_strSessionKey = Nothing
      m_cCompany = Nothing
      m_sdsCompanies = Nothing
      m_sdsSuppliers = Nothing
      m_sdSupplierDetails = Nothing
      m_dtLastRequestUtc = DateTime.MinValue

    End If

    ' Tidy up.
    m_blnOpen = False

  End Function

  ''' <summary>
  ''' Called at the start of every data call. It does nothing while the session is open and the last
  ''' successful request is at most 300 seconds old. Otherwise an open session is confirmed through
  ''' client/session/check; if the service rejects it, or no session was open, the method reruns
  ''' Open and, when supplier details are held, LogIn. For example, if the last request was 400
  ''' seconds ago and the check raises ApiException, the flag drops, Open fetches the suppliers and
  ''' LogIn obtains a new key before the caller builds its request.
  ''' </summary>
  Private Sub CheckSession()
    Dim reqRequest As ClientSessionCheckRequest

    ' Setup request.
    reqRequest = New ClientSessionCheckRequest()

    ' Are we (potentially) OK?
    If Math.Abs((DateTime.UtcNow - m_dtLastRequestUtc).TotalSeconds) > SESSION_CHECK_TIMEOUT OrElse Not m_blnOpen Then

      ' Check request.
      If m_blnOpen Then
        reqRequest.SessionKey = m_strSessionKey

        Try
          ' The check reply needs only Success, so ApiResponse is used as T. Only ApiException
          ' marks the session as lapsed, so a network failure propagates out of the data call.
          Process(Of ApiResponse)(m_strBaseUri, "client/session/check", reqRequest)
          m_dtLastRequestUtc = DateTime.UtcNow
        Catch eApi As ApiException
          m_blnOpen = False
        End Try

      End If

      ' Reopen if required.
      If Not m_blnOpen Then
        ' Open refreshes only the supplier list. A supplier that was logged in to is logged in to
        ' again, which restores the session key and the open flag.
        Open()
        ' If LogIn was never completed, the supplier details are Nothing, so only Open runs and
        ' m_blnOpen stays False. Each later data call then repeats Open and sends the session key
        ' as Nothing.
        If m_sdSupplierDetails IsNot Nothing Then
          LogIn(m_sdSupplierDetails)
        End If
      End If

    End If

  End Sub

  ''' <summary>
  ''' Makes the same decision as CheckSession. The check request and the login that follows a reopen
  ''' are awaited.
  ''' </summary>
  Private Async Function CheckSessionAsync() As Threading.Tasks.Task
    Dim reqRequest As ClientSessionCheckRequest
    Dim resResponse As ApiResponse

    ' Setup request.
    reqRequest = New ClientSessionCheckRequest()

    ' Are we (potentially) OK?
    If Math.Abs((DateTime.UtcNow - m_dtLastRequestUtc).TotalSeconds) > SESSION_CHECK_TIMEOUT OrElse Not m_blnOpen Then

      ' Check request.
      If m_blnOpen Then
        reqRequest.SessionKey = m_strSessionKey

        Try
          resResponse = Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/session/check", reqRequest)
          m_dtLastRequestUtc = DateTime.UtcNow
        Catch eApi As ApiException
          m_blnOpen = False
        End Try

      End If

      ' Reopen if required.
      If Not m_blnOpen Then
        Open()
        If m_sdSupplierDetails IsNot Nothing Then
          Await LogInAsync(m_sdSupplierDetails)
        End If
      End If

    End If

  End Function

  ''' <summary>
  ''' This is the pattern shared by the single-item getters: report progress, make sure the session
  ''' is valid, send the stored key, stamp the request time, then mark the result as unchanged.
  ''' Reading IsNew and IsDirty as False afterwards is what lets editing code detect later changes.
  ''' </summary>
  Public Function GetUnitOfMeasure(ByVal intUnitOfMeasureID As Integer) As Client_UnitOfMeasure
    Dim reqRequest As New ClientUnitOfMeasureGetRequest()
    Dim resResponse As ClientUnitOfMeasureGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading unit of measure")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.UnitOfMeasureID = intUnitOfMeasureID

    ' Make request.
    resResponse = Process(Of ClientUnitOfMeasureGetResponse)(m_strBaseUri, "client/uom/get", reqRequest)
    ' The idle timer is refreshed only after success, because a failed reply throws in Process
    ' before this line and leaves the previous time in place.
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.UnitOfMeasure.IsNew = False
    resResponse.UnitOfMeasure.IsDirty = False

    ' Return result.
    Return resResponse.UnitOfMeasure

  End Function

  ''' <summary>
  ''' Awaitable twin of GetUnitOfMeasure, with the session check and request both awaited.
  ''' </summary>
  Public Async Function GetUnitOfMeasureAsync(ByVal intUnitOfMeasureID As Integer) As Task(Of Client_UnitOfMeasure)
    Dim reqRequest As New ClientUnitOfMeasureGetRequest()
    Dim resResponse As ClientUnitOfMeasureGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading unit of measure")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.UnitOfMeasureID = intUnitOfMeasureID

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientUnitOfMeasureGetResponse)(m_strBaseUri, "client/uom/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.UnitOfMeasure.IsNew = False
    resResponse.UnitOfMeasure.IsDirty = False

    ' Return result.
    Return resResponse.UnitOfMeasure

  End Function

  ''' <summary>
  ''' Returns the response's own collection after clearing each element's flags. An empty reply
  ''' gives an empty collection and the loop does not run.
  ''' </summary>
  Public Function GetAllUnitsOfMeasure() As SMSDataSource(Of Client_UnitOfMeasure)
    Dim reqRequest As New ClientUnitOfMeasureGetAllRequest()
    Dim resResponse As ClientUnitOfMeasureGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading units of measure")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey

    ' Make request.
    resResponse = Process(Of ClientUnitOfMeasureGetAllResponse)(m_strBaseUri, "client/uom/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each uomCurrent As Client_UnitOfMeasure In resResponse.UnitsOfMeasure
      uomCurrent.IsNew = False
      uomCurrent.IsDirty = False
    Next uomCurrent

    ' Return result.
    Return resResponse.UnitsOfMeasure

  End Function

  ''' <summary>
  ''' Awaitable twin of GetAllUnitsOfMeasure.
  ''' </summary>
  Public Async Function GetAllUnitsOfMeasureAsync() As Task(Of SMSDataSource(Of Client_UnitOfMeasure))
    Dim reqRequest As New ClientUnitOfMeasureGetAllRequest()
    Dim resResponse As ClientUnitOfMeasureGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading units of measure")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientUnitOfMeasureGetAllResponse)(m_strBaseUri, "client/uom/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each uomCurrent As Client_UnitOfMeasure In resResponse.UnitsOfMeasure
      uomCurrent.IsNew = False
      uomCurrent.IsDirty = False
    Next uomCurrent

    ' Return result.
    Return resResponse.UnitsOfMeasure

  End Function

  ''' <summary>
  ''' Product lookups are scoped to the selected company: CompanyID is sent as Nothing when no
  ''' company is chosen, and otherwise as that company's ID, for example 12 when Company.CompanyID
  ''' is 12.
  ''' </summary>
  Public Function GetProduct(ByVal intProductID As Integer) As Client_Product
    Dim reqRequest As New ClientProductGetRequest()
    Dim resResponse As ClientProductGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading product")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    ' New Integer? is needed so the If operator yields Integer?. With a bare CompanyID in the last
    ' branch, the Nothing branch would become 0 instead of a null.
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.ProductID = intProductID

    ' Make request.
    resResponse = Process(Of ClientProductGetResponse)(m_strBaseUri, "client/product/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.Product.IsNew = False
    resResponse.Product.IsDirty = False

    ' Return result.
    Return resResponse.Product

  End Function

  ''' <summary>
  ''' Awaitable twin of GetProduct, with the same company scoping.
  ''' </summary>
  Public Async Function GetProductAsync(ByVal intProductID As Integer) As Task(Of Client_Product)
    Dim reqRequest As New ClientProductGetRequest()
    Dim resResponse As ClientProductGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading product")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.ProductID = intProductID

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientProductGetResponse)(m_strBaseUri, "client/product/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.Product.IsNew = False
    resResponse.Product.IsDirty = False

    ' Return result.
    Return resResponse.Product

  End Function

  ''' <summary>
  ''' Sends the selected company's ID, or Nothing, and marks every returned product as unchanged.
  ''' </summary>
  Public Function GetAllProducts() As SMSDataSource(Of Client_Product)
    Dim reqRequest As New ClientProductGetAllRequest()
    Dim resResponse As ClientProductGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading products")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Process(Of ClientProductGetAllResponse)(m_strBaseUri, "client/product/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each prodCurrent As Client_Product In resResponse.Products
      prodCurrent.IsNew = False
      prodCurrent.IsDirty = False
    Next prodCurrent

    ' Return result.
    Return resResponse.Products

  End Function

  ''' <summary>
  ''' Awaitable twin of GetAllProducts.
  ''' </summary>
  Public Async Function GetAllProductsAsync() As Task(Of SMSDataSource(Of Client_Product))
    Dim reqRequest As New ClientProductGetAllRequest()
    Dim resResponse As ClientProductGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading products")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientProductGetAllResponse)(m_strBaseUri, "client/product/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each prodCurrent As Client_Product In resResponse.Products
      prodCurrent.IsNew = False
      prodCurrent.IsDirty = False
    Next prodCurrent

    ' Return result.
    Return resResponse.Products

  End Function

  ''' <summary>
  ''' Chooses add, update or nothing from the change flags. A new order is added and a changed
  ''' header is updated; otherwise an update is sent only if some item was deleted, added or edited.
  ''' For example, with IsNew False, IsDirty False, no deleted items and one item with IsDirty True,
  ''' an update is sent; with no such item no request is made and the existing OrderID is returned.
  ''' </summary>
  Public Function SaveOrder(ByVal oOrder As Client_Order) As Integer

    ' Let user know what's going on.
    ReportProgress("Uploading order")

    ' Check order and save accordingly.
    If oOrder.IsNew Then
      ' AddOrder writes the service-assigned OrderID into the order, and that is the value
      ' returned below.
      AddOrder(oOrder)
    ElseIf oOrder.IsDirty Then
      ' UpdateOrder sends nothing when OrderID is 0 or less, so an order that is dirty but was
      ' never added returns without a request.
      UpdateOrder(oOrder)
    Else
      ' Deleted items are kept apart from OrderItems, so they are counted here as a change even
      ' though the item loop below cannot see them.
      Dim blnUpdate As Boolean = (oOrder.OrderItems.DeletedItems.Count > 0)

      If Not blnUpdate Then
        For Each oiCurrent As Client_OrderItem In oOrder.OrderItems
          If oiCurrent.IsNew OrElse oiCurrent.IsDirty Then
            blnUpdate = True
            Exit For
          End If
        Next oiCurrent
      End If

      If blnUpdate Then
        UpdateOrder(oOrder)
      End If
    End If

    ' Return order ID.
    Return oOrder.OrderID

  End Function

  ''' <summary>
  ''' Awaitable twin of SaveOrder with the same order of checks: new order, dirty header, deleted
  ''' items, then new or dirty items.
  ''' </summary>
  Public Async Function SaveOrderAsync(ByVal oOrder As Client_Order) As Task(Of Integer)

    ' Let user know what's going on.
    ReportProgress("Uploading order")

    ' Check order and save accordingly.
    If oOrder.IsNew Then
      Await AddOrderAsync(oOrder)
    ElseIf oOrder.IsDirty Then
      Await UpdateOrderAsync(oOrder)
    Else
      Dim blnUpdate As Boolean = (oOrder.OrderItems.DeletedItems.Count > 0)

      If Not blnUpdate Then
        For Each oiCurrent As Client_OrderItem In oOrder.OrderItems
          If oiCurrent.IsNew OrElse oiCurrent.IsDirty Then
            blnUpdate = True
            Exit For
          End If
        Next oiCurrent
      End If

      If blnUpdate Then
        Await UpdateOrderAsync(oOrder)
      End If
    End If

    ' Return order ID.
    Return oOrder.OrderID

  End Function

  ''' <summary>
  ''' Item flags are cleared as well as the order's, because SaveOrder inspects each item; leaving
  ''' them set would make an untouched downloaded order look changed.
  ''' </summary>
  Public Function GetOrder(ByVal intOrderID As Integer) As Client_Order
    Dim reqRequest As New ClientOrderGetRequest()
    Dim resResponse As ClientOrderGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderID = intOrderID

    ' Make request.
    resResponse = Process(Of ClientOrderGetResponse)(m_strBaseUri, "client/order/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.Order.IsNew = False
    resResponse.Order.IsDirty = False

    ' The items are the objects inside the returned order, so clearing their flags here changes
    ' what the caller receives.
    For Each oiCurrent As Client_OrderItem In resResponse.Order.OrderItems
      oiCurrent.IsNew = False
      oiCurrent.IsDirty = False
    Next oiCurrent

    ' Return result.
    Return resResponse.Order

  End Function

  ''' <summary>
  ''' Awaitable twin of GetOrder, clearing the flags of both the order and its items.
  ''' </summary>
  Public Async Function GetOrderAsync(ByVal intOrderID As Integer) As Task(Of Client_Order)
    Dim reqRequest As New ClientOrderGetRequest()
    Dim resResponse As ClientOrderGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderID = intOrderID

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderGetResponse)(m_strBaseUri, "client/order/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.Order.IsNew = False
    resResponse.Order.IsDirty = False

    For Each oiCurrent As Client_OrderItem In resResponse.Order.OrderItems
      oiCurrent.IsNew = False
      oiCurrent.IsDirty = False
    Next oiCurrent

    ' Return result.
    Return resResponse.Order

  End Function

  ''' <summary>
  ''' Lists orders in the given state for the selected company, defaulting to Any, and marks each
  ''' order and all of its items as unchanged, as GetOrder does.
  ''' </summary>
  Public Function GetAllOrders(Optional ByVal osOrderState As OrderState = OrderState.Any) As SMSDataSource(Of Client_Order)
    Dim reqRequest As New ClientOrderGetAllRequest()
    Dim resResponse As ClientOrderGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading orders")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderState = osOrderState

    ' Make request.
    resResponse = Process(Of ClientOrderGetAllResponse)(m_strBaseUri, "client/order/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each oCurrent As Client_Order In resResponse.Orders
      oCurrent.IsNew = False
      oCurrent.IsDirty = False
      ' Mark all of it's items as downloaded.
      For Each oiCurrent As Client_OrderItem In oCurrent.OrderItems
        oiCurrent.IsNew = False
        oiCurrent.IsDirty = False
      Next oiCurrent
    Next oCurrent

    ' Return result.
    Return resResponse.Orders

  End Function

  ''' <summary>
  ''' Awaitable twin of GetAllOrders.
  ''' </summary>
  Public Async Function GetAllOrdersAsync(Optional ByVal osOrderState As OrderState = OrderState.Any) As Task(Of SMSDataSource(Of Client_Order))
    Dim reqRequest As New ClientOrderGetAllRequest()
    Dim resResponse As ClientOrderGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading orders")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderState = osOrderState

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderGetAllResponse)(m_strBaseUri, "client/order/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each oCurrent As Client_Order In resResponse.Orders
      oCurrent.IsNew = False
      oCurrent.IsDirty = False
      ' Mark all of it's items as downloaded.
      For Each oiCurrent As Client_OrderItem In oCurrent.OrderItems
        oiCurrent.IsNew = False
        oiCurrent.IsDirty = False
      Next oiCurrent
    Next oCurrent

    ' Return result.
    Return resResponse.Orders

  End Function

  ''' <summary>
  ''' Unlike GetAllOrders, only each order's own flags are cleared here; any item flags are left as
  ''' they were deserialised.
  ''' </summary>
  Public Function GetOrderHeaders(Optional ByVal osOrderState As OrderState = OrderState.Any) As SMSDataSource(Of Client_Order)
    Dim reqRequest As New ClientOrderGetHeadersRequest()
    Dim resResponse As ClientOrderGetHeadersResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order headers")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderState = osOrderState

    ' Make request.
    resResponse = Process(Of ClientOrderGetHeadersResponse)(m_strBaseUri, "client/order/getheaders", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each oCurrent As Client_Order In resResponse.Orders
      oCurrent.IsNew = False
      oCurrent.IsDirty = False
    Next oCurrent

    ' Return result.
    Return resResponse.Orders

  End Function

  ''' <summary>
  ''' Awaitable twin of GetOrderHeaders, clearing only the order-level flags.
  ''' </summary>
  Public Async Function GetOrderHeadersAsync(Optional ByVal osOrderState As OrderState = OrderState.Any) As Task(Of SMSDataSource(Of Client_Order))
    Dim reqRequest As New ClientOrderGetHeadersRequest()
    Dim resResponse As ClientOrderGetHeadersResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order headers")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))
    reqRequest.OrderState = osOrderState

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderGetHeadersResponse)(m_strBaseUri, "client/order/getheaders", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each oCurrent As Client_Order In resResponse.Orders
      oCurrent.IsNew = False
      oCurrent.IsDirty = False
    Next oCurrent

    ' Return result.
    Return resResponse.Orders

  End Function

  ''' <summary>
  ''' Requires a saved order, meaning an OrderID above 0, and throws otherwise. It does not save
  ''' pending changes first, so callers run SaveOrder beforehand when the order has edits.
  ''' </summary>
  Public Sub SubmitOrder(ByVal oOrder As Client_Order)
    Dim reqRequest As New ClientOrderSubmitRequest()

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Let user know what's going on.
      ReportProgress("Submitting order")

      ' Check session.
      CheckSession()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      ' CompanyID comes from the order, so the order is submitted under its own company even when
      ' a different company is currently selected.
      reqRequest.CompanyID = oOrder.CompanyID
      reqRequest.OrderID = oOrder.OrderID

      ' Make request.
      Process(Of ApiResponse)(m_strBaseUri, "client/order/submit", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

    Else
      Throw New Exception("Cannot submit order to supplier until it has been saved.")
    End If

  End Sub

  ''' <summary>
  ''' Awaitable twin of SubmitOrder, with the same exception for an unsaved order.
  ''' </summary>
  Public Async Function SubmitOrderAsync(ByVal oOrder As Client_Order) As Task
    Dim reqRequest As New ClientOrderSubmitRequest()

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Let user know what's going on.
      ReportProgress("Submitting order")

      ' Check session.
      Await CheckSessionAsync()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      reqRequest.CompanyID = oOrder.CompanyID
      reqRequest.OrderID = oOrder.OrderID

      ' Make request.
      Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/order/submit", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

    Else
      Throw New Exception("Cannot submit order to supplier until it has been saved.")
    End If

  End Function

  ''' <summary>
  ''' Unlike SubmitOrder, an unsaved order (OrderID 0 or less) is ignored without an exception. The
  ''' local object's ID and flags are not changed after a removal.
  ''' </summary>
  Public Sub RemoveOrder(ByVal oOrder As Client_Order)
    Dim reqRequest As New ClientOrderRemoveRequest()

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Let user know what's going on.
      ReportProgress("Deleting order")

      ' Check session.
      CheckSession()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      reqRequest.CompanyID = oOrder.CompanyID
      reqRequest.OrderID = oOrder.OrderID

      ' Make request.
      Process(Of ApiResponse)(m_strBaseUri, "client/order/remove", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

    End If

  End Sub

  ''' <summary>
  ''' Awaitable twin of RemoveOrder.
  ''' </summary>
  Public Async Function RemoveOrderAsync(ByVal oOrder As Client_Order) As Task
    Dim reqRequest As New ClientOrderRemoveRequest()

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Let user know what's going on.
      ReportProgress("Deleting order")

      ' Check session.
      Await CheckSessionAsync()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      reqRequest.CompanyID = oOrder.CompanyID
      reqRequest.OrderID = oOrder.OrderID

      ' Make request.
      Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/order/remove", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

    End If

  End Function

  ''' <summary>
  ''' Called only from SaveOrder. Sends the full order, then copies the header totals and per-line
  ''' prices the service computed back into the same object, so the caller's order shows the
  ''' service's figures without another download.
  ''' </summary>
  Private Sub AddOrder(ByVal oOrder As Client_Order)
    Dim reqRequest As New ClientOrderAddRequest()
    Dim resResponse As ClientOrderAddResponse

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.Order = oOrder

    ' Make request.
    resResponse = Process(Of ClientOrderAddResponse)(m_strBaseUri, "client/order/add", reqRequest)

    ' Get new details.
    oOrder.OrderID = resResponse.OrderID

    ' Merge details into order object.
    oOrder.TotalExTax = resResponse.TotalExTax
    oOrder.TotalTax = resResponse.TotalTax
    oOrder.TotalIncTax = resResponse.TotalIncTax
    oOrder.FreightExTax = resResponse.FreightExTax
    oOrder.FreightTax = resResponse.FreightTax
    oOrder.FreightIncTax = resResponse.FreightIncTax

    ' Merge item details.
    For intItemCount As Integer = 0 To Math.Min(oOrder.OrderItems.Count, resResponse.LineTotals.Count) - 1
      Dim orderItem As Client_OrderItem = oOrder.OrderItems(intItemCount)
      Dim liCurrent As ClientOrderAddResponse_Item = resResponse.LineTotals(intItemCount)

      orderItem.PriceItemExTax = liCurrent.PriceItemExTax
      orderItem.PriceItemTax = liCurrent.PriceItemTax
      orderItem.PriceItemIncTax = liCurrent.PriceItemIncTax
      orderItem.LineTotalExTax = liCurrent.LineTotalExTax
      orderItem.LineTotalTax = liCurrent.LineTotalTax
      orderItem.LineTotalIncTax = liCurrent.LineTotalIncTax
      orderItem.IsNew = False
      orderItem.IsDirty = False
    Next intItemCount

    ' Mark order as downloaded.
    m_dtLastRequestUtc = DateTime.UtcNow
    oOrder.IsNew = False
    oOrder.IsDirty = False

  End Sub

  ''' <summary>
  ''' Awaitable twin of AddOrder, with the same positional merge of line totals.
  ''' </summary>
  Private Async Function AddOrderAsync(ByVal oOrder As Client_Order) As Task
    Dim reqRequest As New ClientOrderAddRequest()
    Dim resResponse As ClientOrderAddResponse

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.Order = oOrder

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderAddResponse)(m_strBaseUri, "client/order/add", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Get new details.
    oOrder.OrderID = resResponse.OrderID

    ' Merge details into order object.
    oOrder.TotalExTax = resResponse.TotalExTax
    oOrder.TotalTax = resResponse.TotalTax
    oOrder.TotalIncTax = resResponse.TotalIncTax
    oOrder.FreightExTax = resResponse.FreightExTax
    oOrder.FreightTax = resResponse.FreightTax
    oOrder.FreightIncTax = resResponse.FreightIncTax

    ' Merge item details.
    For intItemCount As Integer = 0 To Math.Min(oOrder.OrderItems.Count, resResponse.LineTotals.Count) - 1
      Dim orderItem As Client_OrderItem = oOrder.OrderItems(intItemCount)
      Dim liCurrent As ClientOrderAddResponse_Item = resResponse.LineTotals(intItemCount)

      orderItem.PriceItemExTax = liCurrent.PriceItemExTax
      orderItem.PriceItemTax = liCurrent.PriceItemTax
      orderItem.PriceItemIncTax = liCurrent.PriceItemIncTax
      orderItem.LineTotalExTax = liCurrent.LineTotalExTax
      orderItem.LineTotalTax = liCurrent.LineTotalTax
      orderItem.LineTotalIncTax = liCurrent.LineTotalIncTax
      orderItem.IsNew = False
      orderItem.IsDirty = False
    Next intItemCount

    ' Mark order as downloaded.
    oOrder.IsNew = False
    oOrder.IsDirty = False

  End Function

  ''' <summary>
  ''' Applies the same merge as AddOrder but leaves OrderID unchanged. An order without a positive
  ''' OrderID is skipped, with no request and no exception.
  ''' </summary>
  Private Sub UpdateOrder(ByVal oOrder As Client_Order)
    Dim reqRequest As New ClientOrderUpdateRequest()
    Dim resResponse As ClientOrderUpdateResponse

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Check session.
      CheckSession()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      reqRequest.Order = oOrder

      ' Make request.
      resResponse = Process(Of ClientOrderUpdateResponse)(m_strBaseUri, "client/order/update", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

      ' Merge details into order object.
      oOrder.TotalExTax = resResponse.TotalExTax
      oOrder.TotalTax = resResponse.TotalTax
      oOrder.TotalIncTax = resResponse.TotalIncTax
      oOrder.FreightExTax = resResponse.FreightExTax
      oOrder.FreightTax = resResponse.FreightTax
      oOrder.FreightIncTax = resResponse.FreightIncTax

      ' Merge item details.
      For intItemCount As Integer = 0 To Math.Min(oOrder.OrderItems.Count, resResponse.LineTotals.Count) - 1
        Dim orderItem As Client_OrderItem = oOrder.OrderItems(intItemCount)
        Dim liCurrent As ClientOrderUpdateResponse_Item = resResponse.LineTotals(intItemCount)

        orderItem.PriceItemExTax = liCurrent.PriceItemExTax
        orderItem.PriceItemTax = liCurrent.PriceItemTax
        orderItem.PriceItemIncTax = liCurrent.PriceItemIncTax
        orderItem.LineTotalExTax = liCurrent.LineTotalExTax
        orderItem.LineTotalTax = liCurrent.LineTotalTax
        orderItem.LineTotalIncTax = liCurrent.LineTotalIncTax
        orderItem.IsNew = False
        orderItem.IsDirty = False
      Next intItemCount

      ' Mark order as downloaded.
      oOrder.IsNew = False
      oOrder.IsDirty = False

    End If
  End Sub

  ''' <summary>
  ''' Awaitable twin of UpdateOrder, with the same skip for orders lacking a positive OrderID.
  ''' </summary>
  Private Async Function UpdateOrderAsync(ByVal oOrder As Client_Order) As Task
    Dim reqRequest As New ClientOrderUpdateRequest()
    Dim resResponse As ClientOrderUpdateResponse

    ' First of all, check that the order exists.
    If oOrder.OrderID > 0 Then

      ' Check session.
      Await CheckSessionAsync()

      ' Setup request.
      reqRequest.SessionKey = m_strSessionKey
      reqRequest.Order = oOrder

      ' Make request.
      resResponse = Await ProcessAsync(Of ClientOrderUpdateResponse)(m_strBaseUri, "client/order/update", reqRequest)
      m_dtLastRequestUtc = DateTime.UtcNow

      ' Merge details into order object.
      oOrder.TotalExTax = resResponse.TotalExTax
      oOrder.TotalTax = resResponse.TotalTax
      oOrder.TotalIncTax = resResponse.TotalIncTax
      oOrder.FreightExTax = resResponse.FreightExTax
      oOrder.FreightTax = resResponse.FreightTax
      oOrder.FreightIncTax = resResponse.FreightIncTax

      ' Merge item details.
      For intItemCount As Integer = 0 To Math.Min(oOrder.OrderItems.Count, resResponse.LineTotals.Count) - 1
        Dim orderItem As Client_OrderItem = oOrder.OrderItems(intItemCount)
        Dim liCurrent As ClientOrderUpdateResponse_Item = resResponse.LineTotals(intItemCount)

        orderItem.PriceItemExTax = liCurrent.PriceItemExTax
        orderItem.PriceItemTax = liCurrent.PriceItemTax
        orderItem.PriceItemIncTax = liCurrent.PriceItemIncTax
        orderItem.LineTotalExTax = liCurrent.LineTotalExTax
        orderItem.LineTotalTax = liCurrent.LineTotalTax
        orderItem.LineTotalIncTax = liCurrent.LineTotalIncTax
        orderItem.IsNew = False
        orderItem.IsDirty = False
      Next intItemCount

      ' Mark order as downloaded.
      oOrder.IsNew = False
      oOrder.IsDirty = False

    End If
  End Function

  ''' <summary>
  ''' Templates are company-scoped like products and orders. The template and each of its items are
  ''' marked unchanged after download.
  ''' </summary>
  Public Function GetOrderTemplate(ByVal intOrderTemplateID As Integer) As Client_OrderTemplate
    Dim reqRequest As New ClientOrderTemplateGetRequest()
    Dim resResponse As ClientOrderTemplateGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order template")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.OrderTemplateID = intOrderTemplateID
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Process(Of ClientOrderTemplateGetResponse)(m_strBaseUri, "client/ordertemplate/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.OrderTemplate.IsNew = False
    resResponse.OrderTemplate.IsDirty = False

    For Each otCurrent As Client_OrderTemplateItem In resResponse.OrderTemplate.OrderTemplateItems
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplate

  End Function

  ''' <summary>
  ''' Awaitable twin of GetOrderTemplate.
  ''' </summary>
  Public Async Function GetOrderTemplateAsync(ByVal intOrderTemplateID As Integer) As Task(Of Client_OrderTemplate)
    Dim reqRequest As New ClientOrderTemplateGetRequest()
    Dim resResponse As ClientOrderTemplateGetResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order template")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.OrderTemplateID = intOrderTemplateID
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderTemplateGetResponse)(m_strBaseUri, "client/ordertemplate/get", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark it as downloaded.
    resResponse.OrderTemplate.IsNew = False
    resResponse.OrderTemplate.IsDirty = False

    For Each otCurrent As Client_OrderTemplateItem In resResponse.OrderTemplate.OrderTemplateItems
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplate

  End Function

  ''' <summary>
  ''' Marks every returned template and all of its items as unchanged before returning the
  ''' response's collection.
  ''' </summary>
  Public Function GetAllOrderTemplates() As SMSDataSource(Of Client_OrderTemplate)
    Dim reqRequest As New ClientOrderTemplateGetAllRequest()
    Dim resResponse As ClientOrderTemplateGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order templates")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Process(Of ClientOrderTemplateGetAllResponse)(m_strBaseUri, "client/ordertemplate/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each otCurrent As Client_OrderTemplate In resResponse.OrderTemplates
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
      ' Mark all of it's items as downloaded.
      For Each otiCurrent As Client_OrderTemplateItem In otCurrent.OrderTemplateItems
        otiCurrent.IsNew = False
        otiCurrent.IsDirty = False
      Next otiCurrent
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplates

  End Function

  ''' <summary>
  ''' Awaitable twin of GetAllOrderTemplates.
  ''' </summary>
  Public Async Function GetAllOrderTemplatesAsync() As Task(Of SMSDataSource(Of Client_OrderTemplate))
    Dim reqRequest As New ClientOrderTemplateGetAllRequest()
    Dim resResponse As ClientOrderTemplateGetAllResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order templates")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderTemplateGetAllResponse)(m_strBaseUri, "client/ordertemplate/getall", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each otCurrent As Client_OrderTemplate In resResponse.OrderTemplates
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
      ' Mark all of it's items as downloaded.
      For Each otiCurrent As Client_OrderTemplateItem In otCurrent.OrderTemplateItems
        otiCurrent.IsNew = False
        otiCurrent.IsDirty = False
      Next otiCurrent
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplates

  End Function

  ''' <summary>
  ''' Unlike GetAllOrderTemplates, only each template's own flags are cleared here; the item flags
  ''' are left untouched.
  ''' </summary>
  Public Function GetOrderTemplateHeaders() As SMSDataSource(Of Client_OrderTemplate)
    Dim reqRequest As New ClientOrderTemplateGetHeadersRequest()
    Dim resResponse As ClientOrderTemplateGetHeadersResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order template headers")

    ' Check session.
    CheckSession()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Process(Of ClientOrderTemplateGetHeadersResponse)(m_strBaseUri, "client/ordertemplate/getheaders", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each otCurrent As Client_OrderTemplate In resResponse.OrderTemplates
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplates

  End Function

  ''' <summary>
  ''' Awaitable twin of GetOrderTemplateHeaders.
  ''' </summary>
  Public Async Function GetOrderTemplateHeadersAsync() As Task(Of SMSDataSource(Of Client_OrderTemplate))
    Dim reqRequest As New ClientOrderTemplateGetHeadersRequest()
    Dim resResponse As ClientOrderTemplateGetHeadersResponse

    ' Let user know what's going on.
    ReportProgress("Downloading order template headers")

    ' Check session.
    Await CheckSessionAsync()

    ' Setup request.
    reqRequest.SessionKey = m_strSessionKey
    reqRequest.CompanyID = If(m_cCompany Is Nothing, Nothing, New Integer?(m_cCompany.CompanyID))

    ' Make request.
    resResponse = Await ProcessAsync(Of ClientOrderTemplateGetHeadersResponse)(m_strBaseUri, "client/ordertemplate/getheaders", reqRequest)
    m_dtLastRequestUtc = DateTime.UtcNow

    ' Mark all as downloaded.
    For Each otCurrent As Client_OrderTemplate In resResponse.OrderTemplates
      otCurrent.IsNew = False
      otCurrent.IsDirty = False
    Next otCurrent

    ' Return result.
    Return resResponse.OrderTemplates

  End Function

  ' JSON serialiser settings.
  Private ReadOnly Property JsonSettings As JsonSerializerSettings
    Get
      ' The settings are built once on first read and cached in m_jssSettings. Properties holding
      ' default or null values are left out of the JSON, and Color values go through
      ' JsonColorConverter.
      If m_jssSettings Is Nothing Then
        m_jssSettings = New JsonSerializerSettings()
        m_jssSettings.DefaultValueHandling = DefaultValueHandling.Ignore
        m_jssSettings.NullValueHandling = NullValueHandling.Ignore
        m_jssSettings.Converters.Add(New JsonColorConverter())
      End If

      Return m_jssSettings

    End Get
  End Property

  ' Fire progress event.
  Private Sub ReportProgress(ByVal strOperation As String)
    ' This overload passes -1 for both progress and maximum. RaiseEvent runs the handlers
    ' synchronously on the calling thread before the method that reported continues.
    RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, -1, -1))
  End Sub

  Private Sub ReportProgress(ByVal strOperation As String, ByVal intProgress As Integer, ByVal intProgressMax As Integer)
    RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, intProgress, intProgressMax))
  End Sub

  ' Disposal.
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Close runs only on the first Dispose with disposing set; a second call finds m_blnDisposed
    ' set and does nothing. If Close throws, the flag is not set, so a later Dispose tries again.
    If Not m_blnDisposed Then
      If disposing Then
        Close()
      End If
    End If
    m_blnDisposed = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

  ' Progress event.
  Public Event OperationProgress(ByVal sender As Object, ByVal e As OperationProgressEventArgs)
  ' Public protperties.
  ' The client adaptor's base URI (protocol, server and port).
  Public Property BaseUri As String
    Get
      ' Changes are rejected only while m_blnOpen is True, that is, after LogIn and before Close.
      ' Between Open and LogIn the value may still be changed.
      Return m_strBaseUri
    End Get
    Set(ByVal Value As String)
      ' Check state before setting.
      If m_blnOpen Then
        Throw New Exception("Cannot change BaseUri while connection is open.")
      End If

      ' Set new value.
      m_strBaseUri = Value
    End Set
  End Property
  Private m_strBaseUri As String
  ' Username for ordering.
  Public Property Username As String
    Get
      ' Locked under the same rule as BaseUri: the value can be replaced only while no logged-in
      ' session is open.
      Return m_strUsername
    End Get
    Set(ByVal Value As String)
      ' Check state before setting.
      If m_blnOpen Then
        Throw New Exception("Cannot change Username while connection is open.")
      End If

      ' Set new value.
      m_strUsername = Value
    End Set
  End Property
  Private m_strUsername As String

  ' Password for ordering.
  Public Property Password As String
    Get
      ' Locked like Username. Open and LogIn both refuse to run while this is empty.
      Return m_strPassword
    End Get
    Set(ByVal Value As String)
      ' Check state before setting.
      If m_blnOpen Then
        Throw New Exception("Cannot change Password while connection is open.")
      End If

      ' Set new value.
      m_strPassword = Value
    End Set
  End Property
  Private m_strPassword As String

  ' Suppliers for adaptor.
  Public ReadOnly Property Suppliers As SMSDataSource(Of Client_Supplier)
    Get
      ' Filled by Open, set to Nothing by Close, and Nothing before the first Open.
      Return m_sdsSuppliers
    End Get
  End Property
  Private m_sdsSuppliers As SMSDataSource(Of Client_Supplier)

  ' Companies for supplier.
  Public ReadOnly Property Companies As SMSDataSource(Of Client_Company)
    Get
      ' Filled by LogIn from the companies the service offers for the supplier, and cleared by
      ' Close.
      Return m_sdsCompanies
    End Get
  End Property
  Private m_sdsCompanies As SMSDataSource(Of Client_Company)

  ' Selected company for ordering.
  Public Property Company As Client_Company
    Get
      ' The selected company supplies the CompanyID sent by the product, order-read and template
      ' calls. It can be replaced only while the session is open, and Close resets it to Nothing.
      Return m_cCompany
    End Get
    Set(ByVal Value As Client_Company)
      ' Check state before setting.
      If Not m_blnOpen Then
        Throw New InvalidOperationException("Cannot change Company until connection is open.")
      End If

      ' Set new value.
      m_cCompany = Value
    End Set
  End Property
  Private m_cCompany As Client_Company

  ' Details of the supplier logged in to.
  Public ReadOnly Property SupplierDetails As SupplierDetails
    Get
      ' Set by LogIn and cleared by Close. CheckSession uses its presence to decide whether to log
      ' in again after reopening.
      Return m_sdSupplierDetails
    End Get
  End Property

  ' Private properties.
  Private m_blnOpen As Boolean, m_strSessionKey As String, m_dtLastRequestUtc As DateTime
  Private m_sdSupplierDetails As SupplierDetails
  Private m_jssSettings As JsonSerializerSettings
  ''' <summary>
  ''' Guards Dispose so that Close is attempted from disposal only until one disposal has completed.
  ''' </summary>
  Private m_blnDisposed As Boolean

End Class
