' Wraps a JSON-over-HTTP ordering service for one client user. Authentication has two stages: Open
' posts the stored credentials to learn which suppliers are available, and LogIn posts them again
' with a chosen supplier to get a session key, that supplier's companies and an active company.
' Every data method then follows the same path: CheckSession revalidates or rebuilds the session,
' a private request object is filled with the session key and usually the active company's ID,
' Process posts it under the base URI captured at login, and IsNew and IsDirty are cleared on the
' returned entities. Saving an order picks add or update from those flags and copies
' server-calculated totals back onto the order and its items. Each operation has a blocking form
' and an Async form that read and write the same session fields without any locking.
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Net
Imports System.Threading.Tasks

Imports Newtonsoft.Json

Public Class ClientApiV2
	Inherits ApiBase
	Implements IDisposable

	' Session timeout for checking whether current session is still valid, in seconds
	Private Const SESSION_CHECK_TIMEOUT As Integer = 300		' e.g. five minutes

	''' <summary>
	''' Copy of BaseUri taken at LogIn. Process builds every data URL from this field, so it stays
	''' Nothing until LogIn has succeeded.
	''' </summary>
	Private m_strBaseUri As String
	''' <summary>
	''' The credentials survive Close, so CheckSession can call Open again without the caller
	''' supplying them.
	''' </summary>
	Private m_strUsername As String
	Private m_strPassword As String

	''' <summary>
	''' Filled by Open from the auth reply. LogIn does not touch it, and Close clears it.
	''' </summary>
	Private m_lstSuppliers As List(Of Client_Supplier)
	''' <summary>
	''' Filled by LogIn with the companies available under the chosen supplier.
	''' </summary>
	Private m_lstCompanies As List(Of Client_Company)

	''' <summary>
	''' The active company. Its CompanyID goes into most data requests, and when it is Nothing those
	''' requests carry no company ID.
	''' </summary>
	Private m_ccCompany As Client_Company
	''' <summary>
	''' Supplier returned by LogIn. CheckSession needs it to be non-Nothing in order to log back
	''' into the same supplier after re-opening.
	''' </summary>
	Private m_csSupplier As Client_Supplier

	''' <summary>
	''' True only from a successful LogIn until Close or a failed session ping. Open alone leaves it
	''' False.
	''' </summary>
	Private m_blnOpen As Boolean
	''' <summary>
	''' Mirror of the key given to the base class SessionKey. The data methods copy this field into
	''' each request body.
	''' </summary>
	Private m_strSessionKey As String
	''' <summary>
	''' Time of the last successful request. Close resets it to Date's default value, Date.MinValue.
	''' </summary>
	Private m_dtLastRequestUtc As Date

	Public Property Username() As String
		Get
			Return m_strUsername
		End Get
		Set(ByVal Value As String)
			' CheckSession re-authenticates with whatever is stored here, so changing it
			' mid-session would make an automatic re-login use different credentials from the live
			' session.
			If m_blnOpen Then
				Throw New Exception("Cannot change Username while connection is open.")
			Else
				m_strUsername = Value
			End If
		End Set
	End Property

	Public Property Password() As String
		Get
			Return m_strPassword
		End Get
		Set(ByVal Value As String)
			' Same rule as Username, for the same reason.
			If m_blnOpen Then
				Throw New Exception("Cannot change Password while connection is open.")
			Else
				m_strPassword = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Nothing before Open and after Close. The list instance itself is handed out, not a copy.
	''' </summary>
	Public ReadOnly Property Suppliers() As List(Of Client_Supplier)
		Get
			Return m_lstSuppliers
		End Get
	End Property

	''' <summary>
	''' Nothing until LogIn has run, and Nothing again after Close.
	''' </summary>
	Public ReadOnly Property Companies() As List(Of Client_Company)
		Get
			Return m_lstCompanies
		End Get
	End Property

	Public Property [Company]() As Client_Company
		Get
			Return m_ccCompany
		End Get
		Set(ByVal Value As Client_Company)
			' This is the opposite rule to Username: a company can only be picked once LogIn has
			' set m_blnOpen. The setter does not check that the value is one of Companies. It only
			' stores it for the CompanyID of later requests.
			If Not m_blnOpen Then
				Throw New InvalidOperationException("Cannot change Company until connection is open.")
			Else
				m_ccCompany = Value
			End If
		End Set
	End Property

	Public ReadOnly Property [Supplier]() As Client_Supplier
		Get
			Return m_csSupplier
		End Get
	End Property

	''' <summary>
	''' Without credentials, Username and Password must be set before Open, or the two-argument Open
	''' overload used instead.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal strBaseUri As String)
		MyBase.New(strBaseUri)
	End Sub

	Public Sub New(ByVal strUsername As String, ByVal strPassword As String)
		MyBase.New()
		m_strUsername = strUsername
		m_strPassword = strPassword
	End Sub

	Public Sub New(ByVal strBaseUri As String, ByVal strUsername As String, ByVal strPassword As String)
		MyBase.New(strBaseUri)
		m_strUsername = strUsername
		m_strPassword = strPassword
	End Sub

	''' <summary>
	''' Second authentication stage. It reads sSupplier.SupplierID, so sSupplier must not be
	''' Nothing; normally it is taken from Suppliers after Open. Calling it again while already open
	''' replaces the session fields without sending a delete for the earlier session.
	''' </summary>
	Public Async Function LogInAsync(ByVal sSupplier As Client_Supplier) As Task
		Dim res As Client_AuthResponse

		' Make sure username and password are set
		If String.IsNullOrEmpty(m_strUsername) Then
			Throw New InvalidOperationException("Username not set.")
		End If
		If String.IsNullOrEmpty(m_strPassword) Then
			Throw New InvalidOperationException("Password not set.")
		End If

		ReportProgress("Logging in")

		' Do request
		res = Await PerformPostAsync(Of Client_AuthResponse)("v2/client/auth", _
		 New Client_Auth(m_strUsername, m_strPassword, sSupplier.SupplierID))
		' The base class receives the key through SessionKey, while request bodies built in this
		' class read m_strSessionKey, so both are kept in step.
		SessionKey = res.SessionKey
		m_strSessionKey = res.SessionKey
		' Captured as a String copy, so data calls keep using the URI the login went to even if
		' BaseUri changes later.
		m_strBaseUri = BaseUri
		' Every assignment comes after the awaited post, so an exception from the post leaves all
		' session fields and m_blnOpen as they were.
		m_csSupplier = res.Supplier
		m_lstCompanies = res.AvailableCompanies
		' The server's default company replaces any company the caller picked earlier; this also
		' happens when CheckSession re-logs in.
		m_ccCompany = res.Company
		m_blnOpen = True
		m_dtLastRequestUtc = Date.UtcNow
	End Function

	''' <summary>
	''' Blocking twin of LogInAsync, with the same checks and state updates.
	''' </summary>
	Public Sub LogIn(ByVal sSupplier As Client_Supplier)
		Dim res As Client_AuthResponse

		' Make sure username and password are set
		If String.IsNullOrEmpty(m_strUsername) Then
			Throw New InvalidOperationException("Username not set.")
		End If
		If String.IsNullOrEmpty(m_strPassword) Then
			Throw New InvalidOperationException("Password not set.")
		End If

		ReportProgress("Logging in")

		' Do request
		res = PerformPost(Of Client_AuthResponse)("v2/client/auth", _
		 New Client_Auth(m_strUsername, m_strPassword, sSupplier.SupplierID))
		SessionKey = res.SessionKey
		m_strSessionKey = res.SessionKey
		m_strBaseUri = BaseUri
		m_csSupplier = res.Supplier
		m_lstCompanies = res.AvailableCompanies
		m_ccCompany = res.Company
		m_blnOpen = True
		m_dtLastRequestUtc = Date.UtcNow
	End Sub

	''' <summary>
	''' First authentication stage. It posts the stored credentials with no supplier ID and keeps
	''' only the list of suppliers, from which the argument to LogIn is chosen. It sets no session
	''' key and leaves m_blnOpen False. Missing credentials raise a plain Exception here, unlike the
	''' InvalidOperationException from LogIn, so a handler written for one type will not catch the
	''' other.
	''' </summary>
	Public Async Function OpenAsync() As Task
		Dim res As Client_AuthResponse

		' Make sure username and password are set
		If String.IsNullOrEmpty(m_strUsername) Then
			Throw New Exception("Username not set.")
		End If
		If String.IsNullOrEmpty(m_strPassword) Then
			Throw New Exception("Password not set.")
		End If

		ReportProgress("Opening API")

		' Do request
		res = Await PerformPostAsync(Of Client_AuthResponse)("v2/client/auth", _
		 New Client_Auth(m_strUsername, m_strPassword, Nothing))
		m_lstSuppliers = res.AvailableSuppliers
		m_dtLastRequestUtc = Date.UtcNow
	End Function

	''' <summary>
	''' Blocking twin of OpenAsync.
	''' </summary>
	Public Sub Open()
		Dim res As Client_AuthResponse

		' Make sure username and password are set
		If String.IsNullOrEmpty(m_strUsername) Then
			Throw New Exception("Username not set.")
		End If
		If String.IsNullOrEmpty(m_strPassword) Then
			Throw New Exception("Password not set.")
		End If

		ReportProgress("Opening API")

		' Do request
		res = PerformPost(Of Client_AuthResponse)("v2/client/auth", _
		 New Client_Auth(m_strUsername, m_strPassword, Nothing))
		m_lstSuppliers = res.AvailableSuppliers
		m_dtLastRequestUtc = Date.UtcNow
	End Sub

	''' <summary>
	''' Writes the fields directly rather than through the Username and Password setters, so it does
	''' not throw when the connection is already open.
	''' </summary>
	Public Async Function OpenAsync(ByVal strUsername As String, ByVal strPassword As String) As Task
		m_strUsername = strUsername
		m_strPassword = strPassword
		Await OpenAsync()
	End Function

	''' <summary>
	''' Blocking twin of the credential-taking OpenAsync.
	''' </summary>
	Public Sub Open(ByVal strUsername As String, ByVal strPassword As String)
		m_strUsername = strUsername
		m_strPassword = strPassword
		Open()
	End Sub

	''' <summary>
	''' Sends the delete only when logged in with a key, then drops all session-scoped state while
	''' keeping the credentials. m_blnOpen is cleared even when no delete was sent, so a second
	''' Close, or one before LogIn, sends nothing. If the delete throws, the fields are left as they
	''' were and the flag stays True.
	''' </summary>
	Public Async Function CloseAsync() As Task
		If m_blnOpen And Not String.IsNullOrEmpty(m_strSessionKey) Then
			ReportProgress("Closing API")

			Await PerformDeleteAsync("v2/client/auth")

			m_strSessionKey = Nothing
			m_ccCompany = Nothing
			m_lstCompanies = Nothing
			m_lstSuppliers = Nothing
			m_csSupplier = Nothing
			' Assigning Nothing to a Date gives Date.MinValue, not a null value.
			m_dtLastRequestUtc = Nothing
		End If
		m_blnOpen = False
	End Function

	''' <summary>
	''' Blocking twin of CloseAsync.
	''' </summary>
	Public Sub Close()
		If m_blnOpen And Not String.IsNullOrEmpty(m_strSessionKey) Then
			ReportProgress("Closing API")

			PerformDelete("v2/client/auth")

			m_strSessionKey = Nothing
			m_ccCompany = Nothing
			m_lstCompanies = Nothing
			m_lstSuppliers = Nothing
			m_csSupplier = Nothing
			m_dtLastRequestUtc = Nothing
		End If
		m_blnOpen = False
	End Sub

	''' <summary>
	''' Runs before every data request. While open and within SESSION_CHECK_TIMEOUT of the last
	''' request, it does nothing. Otherwise, when open, it pings the auth endpoint and refreshes the
	''' timestamp. An ApiException from the ping marks the session closed, while any other exception
	''' propagates to the caller. When closed, it runs Open and then LogIn with the remembered
	''' supplier.
	''' </summary>
	Private Async Function CheckSessionAsync() As Task
		' Math.Abs makes a clock that moved backwards count as elapsed time too. A last request
		' stamped 400 seconds in the future gives -400, whose absolute value exceeds 300 and
		' forces a check.
		If Math.Abs(Date.UtcNow.Subtract(m_dtLastRequestUtc).TotalSeconds) > SESSION_CHECK_TIMEOUT _
		 OrElse Not m_blnOpen Then
			If m_blnOpen Then
				Try
					Await PerformGetAsync("v2/client/auth")
					m_dtLastRequestUtc = Date.UtcNow
				Catch ex As ApiException
					m_blnOpen = False
				End Try
			End If
			' This is reached either when the flag was already false or when the ping just
			' failed. Open re-authenticates with the stored credentials, and LogIn restores
			' the session for the stored supplier.
			If Not m_blnOpen Then
				Await OpenAsync()
				If m_csSupplier IsNot Nothing Then
					Await LogInAsync(m_csSupplier)
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Blocking twin of CheckSessionAsync, with the same ping and re-login sequence.
	''' </summary>
	Private Sub CheckSession()
		If Math.Abs(Date.UtcNow.Subtract(m_dtLastRequestUtc).TotalSeconds) > SESSION_CHECK_TIMEOUT _
		 OrElse Not m_blnOpen Then
			If m_blnOpen Then
				Try
					PerformGet("v2/client/auth")
					m_dtLastRequestUtc = Date.UtcNow
				Catch ex As ApiException
					m_blnOpen = False
				End Try
			End If
			If Not m_blnOpen Then
				Open()
				If m_csSupplier IsNot Nothing Then
					LogIn(m_csSupplier)
				End If
			End If
		End If
	End Sub

	''----------------------------------------------------------------------------------------------------------''
	''- Unit of Measure                                                                                         -''
	''----------------------------------------------------------------------------------------------------------''
	Public Async Function GetUnitOfMeasureAsync(ByVal intUnitOfMeasureID As Integer) As Task(Of Client_UnitOfMeasure)
		' Fetches one unit of measure by ID. Unit requests carry no company ID, unlike the
		' product, order and template requests.
		Dim crReq As New ClientUnitOfMeasureGetRequest
		Dim crRes As ClientUnitOfMeasureGetResponse

		ReportProgress("Downloading unit of measure")
		' Must run before the session key is read, because a re-login inside CheckSession replaces
		' m_strSessionKey.
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.UnitOfMeasureID = intUnitOfMeasureID
		crRes = Await ProcessAsync(Of ClientUnitOfMeasureGetResponse)(m_strBaseUri, "client/uom/get", crReq)
		' Stamped only after the call returns, so a failed call leaves the old time in place and
		' the next CheckSession still sees the earlier stamp.
		m_dtLastRequestUtc = Date.UtcNow

		' Cleared so the returned object reads as an unchanged copy of server data.
		crRes.UnitOfMeasure.IsNew = False
		crRes.UnitOfMeasure.IsDirty = False
		Return crRes.UnitOfMeasure
	End Function

	Public Function GetUnitOfMeasure(ByVal intUnitOfMeasureID As Integer) As Client_UnitOfMeasure
		Dim crReq As New ClientUnitOfMeasureGetRequest
		Dim crRes As ClientUnitOfMeasureGetResponse

		ReportProgress("Downloading unit of measure")
		' Same ordering as the async form: the session check comes before the key is copied.
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.UnitOfMeasureID = intUnitOfMeasureID
		crRes = Process(Of ClientUnitOfMeasureGetResponse)(m_strBaseUri, "client/uom/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.UnitOfMeasure.IsNew = False
		crRes.UnitOfMeasure.IsDirty = False
		Return crRes.UnitOfMeasure
	End Function

	''' <summary>
	''' Returns the collection object that lives in the response class, after clearing the change
	''' flags of each unit.
	''' </summary>
	Public Async Function GetAllUnitsOfMeasureAsync() As Task(Of SMSDataSource(Of Client_UnitOfMeasure))
		Dim crReq As New ClientUnitOfMeasureGetAllRequest
		Dim crRes As ClientUnitOfMeasureGetAllResponse

		ReportProgress("Downloading units of measure")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crRes = Await ProcessAsync(Of ClientUnitOfMeasureGetAllResponse)(m_strBaseUri, "client/uom/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		' UnitsOfMeasure is initialised with New, so it is not Nothing when the reply lacks it,
		' and the loop then runs zero times.
		For Each uom As Client_UnitOfMeasure In crRes.UnitsOfMeasure
			uom.IsNew = False
			uom.IsDirty = False
		Next
		Return crRes.UnitsOfMeasure
	End Function

	Public Function GetAllUnitsOfMeasure() As SMSDataSource(Of Client_UnitOfMeasure)
		Dim crReq As New ClientUnitOfMeasureGetAllRequest
		Dim crRes As ClientUnitOfMeasureGetAllResponse

		ReportProgress("Downloading units of measure")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crRes = Process(Of ClientUnitOfMeasureGetAllResponse)(m_strBaseUri, "client/uom/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each uom As Client_UnitOfMeasure In crRes.UnitsOfMeasure
			uom.IsNew = False
			uom.IsDirty = False
		Next
		Return crRes.UnitsOfMeasure
	End Function

	''----------------------------------------------------------------------------------------------------------''
	''- Products                                                                                                -''
	''----------------------------------------------------------------------------------------------------------''
	Public Async Function GetProductAsync(ByVal intProductID As Integer) As Task(Of Client_Product)
		' Fetches one product, scoped to the active company when one is selected.
		Dim crReq As New ClientProductGetRequest
		Dim crRes As ClientProductGetResponse

		ReportProgress("Downloading product")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		' CType(Nothing, Integer?) gives both If branches the type Integer?. Without it, If would
		' infer Integer and turn the no-company case into 0 instead of Nothing. Because If
		' evaluates only the chosen branch, m_ccCompany.CompanyID is never read when m_ccCompany
		' is Nothing.
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.ProductID = intProductID
		crRes = Await ProcessAsync(Of ClientProductGetResponse)(m_strBaseUri, "client/product/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.Product.IsNew = False
		crRes.Product.IsDirty = False
		Return crRes.Product
	End Function

	Public Function GetProduct(ByVal intProductID As Integer) As Client_Product
		Dim crReq As New ClientProductGetRequest
		Dim crRes As ClientProductGetResponse

		ReportProgress("Downloading product")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.ProductID = intProductID
		crRes = Process(Of ClientProductGetResponse)(m_strBaseUri, "client/product/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.Product.IsNew = False
		crRes.Product.IsDirty = False
		Return crRes.Product
	End Function

	''' <summary>
	''' Fetches every product for the active company, or with no company ID when none is selected,
	''' and clears each product's change flags.
	''' </summary>
	Public Async Function GetAllProductsAsync() As Task(Of SMSDataSource(Of Client_Product))
		Dim crReq As New ClientProductGetAllRequest
		Dim crRes As ClientProductGetAllResponse

		ReportProgress("Downloading products")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Await ProcessAsync(Of ClientProductGetAllResponse)(m_strBaseUri, "client/product/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each p As Client_Product In crRes.Products
			p.IsNew = False
			p.IsDirty = False
		Next
		Return crRes.Products
	End Function

	Public Function GetAllProducts() As SMSDataSource(Of Client_Product)
		Dim crReq As New ClientProductGetAllRequest
		Dim crRes As ClientProductGetAllResponse

		ReportProgress("Downloading products")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Process(Of ClientProductGetAllResponse)(m_strBaseUri, "client/product/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each p As Client_Product In crRes.Products
			p.IsNew = False
			p.IsDirty = False
		Next
		Return crRes.Products
	End Function

	''----------------------------------------------------------------------------------------------------------''
	''- Orders                                                                                                  -''
	''----------------------------------------------------------------------------------------------------------''
	Public Async Function SaveOrderAsync(ByVal oOrder As Client_Order) As Task(Of Integer)
		' Saves an order in whatever way its flags require and returns its ID. For a new order,
		' that is the server-assigned ID written back by AddOrder.
		ReportProgress("Uploading order")
		' IsNew is tested first, so a new order is always added, even when it is also dirty.
		If oOrder.IsNew Then
			Await AddOrderAsync(oOrder)
		ElseIf oOrder.IsDirty Then
			Await UpdateOrderAsync(oOrder)
		Else
			' With the header unchanged, the order is still updated when an item was deleted,
			' added or edited. One entry in DeletedItems and no changed items gives True and sends
			' an update, while no deletions and all items clean sends nothing.
			Dim blnHasChanges As Boolean = (oOrder.OrderItems.DeletedItems.Count > 0)
			' The item scan is skipped when a deletion has already decided the result, and it
			' stops at the first new or dirty item.
			If Not blnHasChanges Then
				For Each oi As Client_OrderItem In oOrder.OrderItems
					If oi.IsNew OrElse oi.IsDirty Then
						blnHasChanges = True
						Exit For
					End If
				Next
			End If
			If blnHasChanges Then
				Await UpdateOrderAsync(oOrder)
			End If
		End If

		' With no change detected, the current OrderID comes back without any request. An update
		' for an order whose OrderID is 0 or less also sends nothing, because UpdateOrder skips
		' it.
		Return oOrder.OrderID
	End Function

	''' <summary>
	''' Blocking twin of SaveOrderAsync, with the same add, update or skip decision.
	''' </summary>
	Public Function SaveOrder(ByVal oOrder As Client_Order) As Integer
		ReportProgress("Uploading order")
		If oOrder.IsNew Then
			AddOrder(oOrder)
		ElseIf oOrder.IsDirty Then
			UpdateOrder(oOrder)
		Else
			Dim blnHasChanges As Boolean = (oOrder.OrderItems.DeletedItems.Count > 0)
			If Not blnHasChanges Then
				For Each oi As Client_OrderItem In oOrder.OrderItems
					If oi.IsNew OrElse oi.IsDirty Then
						blnHasChanges = True
						Exit For
					End If
				Next
			End If
			If blnHasChanges Then
				UpdateOrder(oOrder)
			End If
		End If

		Return oOrder.OrderID
	End Function

	''' <summary>
	''' Fetches one full order and clears the change flags on the order and on each item, so
	''' SaveOrder treats it as unchanged until it is edited.
	''' </summary>
	Public Async Function GetOrderAsync(ByVal intOrderID As Integer) As Task(Of Client_Order)
		Dim crReq As New ClientOrderGetRequest
		Dim crRes As ClientOrderGetResponse

		ReportProgress("Downloading order")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderID = intOrderID
		crRes = Await ProcessAsync(Of ClientOrderGetResponse)(m_strBaseUri, "client/order/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.Order.IsNew = False
		crRes.Order.IsDirty = False
		For Each oi As Client_OrderItem In crRes.Order.OrderItems
			oi.IsNew = False
			oi.IsDirty = False
		Next
		Return crRes.Order
	End Function

	Public Function GetOrder(ByVal intOrderID As Integer) As Client_Order
		Dim crReq As New ClientOrderGetRequest
		Dim crRes As ClientOrderGetResponse

		ReportProgress("Downloading order")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderID = intOrderID
		crRes = Process(Of ClientOrderGetResponse)(m_strBaseUri, "client/order/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.Order.IsNew = False
		crRes.Order.IsDirty = False
		For Each oi As Client_OrderItem In crRes.Order.OrderItems
			oi.IsNew = False
			oi.IsDirty = False
		Next
		Return crRes.Order
	End Function

	''' <summary>
	''' OrderState defaults to Any and is passed to the server as given. This method does no
	''' filtering of its own.
	''' </summary>
	Public Async Function GetAllOrdersAsync(Optional ByVal osOrderState As OrderState = OrderState.Any) As Task(Of SMSDataSource(Of Client_Order))
		Dim crReq As New ClientOrderGetAllRequest
		Dim crRes As ClientOrderGetAllResponse

		ReportProgress("Downloading orders")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderState = osOrderState
		crRes = Await ProcessAsync(Of ClientOrderGetAllResponse)(m_strBaseUri, "client/order/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		' Both levels are reset because SaveOrder inspects the order's flags and each item's
		' flags.
		For Each o As Client_Order In crRes.Orders
			o.IsNew = False
			o.IsDirty = False
			For Each oi As Client_OrderItem In o.OrderItems
				oi.IsNew = False
				oi.IsDirty = False
			Next
		Next
		Return crRes.Orders
	End Function

	''' <summary>
	''' Blocking twin of GetAllOrdersAsync.
	''' </summary>
	Public Function GetAllOrders(Optional ByVal osOrderState As OrderState = OrderState.Any) As SMSDataSource(Of Client_Order)
		Dim crReq As New ClientOrderGetAllRequest
		Dim crRes As ClientOrderGetAllResponse

		ReportProgress("Downloading orders")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderState = osOrderState
		crRes = Process(Of ClientOrderGetAllResponse)(m_strBaseUri, "client/order/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each o As Client_Order In crRes.Orders
			o.IsNew = False
			o.IsDirty = False
			For Each oi As Client_OrderItem In o.OrderItems
				oi.IsNew = False
				oi.IsDirty = False
			Next
		Next
		Return crRes.Orders
	End Function

	''' <summary>
	''' Reads the headers endpoint with the same state filter. Only the order-level flags are reset
	''' here, with no loop over items.
	''' </summary>
	Public Async Function GetOrderHeadersAsync(Optional ByVal osOrderState As OrderState = OrderState.Any) As Task(Of SMSDataSource(Of Client_Order))
		Dim crReq As New ClientOrderGetHeadersRequest
		Dim crRes As ClientOrderGetHeadersResponse

		ReportProgress("Downloading order headers")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderState = osOrderState
		crRes = Await ProcessAsync(Of ClientOrderGetHeadersResponse)(m_strBaseUri, "client/order/getheaders", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each o As Client_Order In crRes.Orders
			o.IsNew = False
			o.IsDirty = False
		Next
		Return crRes.Orders
	End Function

	Public Function GetOrderHeaders(Optional ByVal osOrderState As OrderState = OrderState.Any) As SMSDataSource(Of Client_Order)
		Dim crReq As New ClientOrderGetHeadersRequest
		Dim crRes As ClientOrderGetHeadersResponse

		ReportProgress("Downloading order headers")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crReq.OrderState = osOrderState
		crRes = Process(Of ClientOrderGetHeadersResponse)(m_strBaseUri, "client/order/getheaders", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each o As Client_Order In crRes.Orders
			o.IsNew = False
			o.IsDirty = False
		Next
		Return crRes.Orders
	End Function

	''' <summary>
	''' Requires a saved order, meaning OrderID above zero, and otherwise throws before any request.
	''' The company ID comes from the order itself rather than from the active company. Pending
	''' edits are not saved first. A refusal from the server arrives as an ApiException raised by
	''' ProcessAsync.
	''' </summary>
	Public Async Function SubmitOrderAsync(ByVal oOrder As Client_Order) As Task
		Dim crReq As New ClientOrderSubmitRequest

		If oOrder.OrderID > 0 Then
			ReportProgress("Submitting order")
			Await CheckSessionAsync()
			crReq.SessionKey = m_strSessionKey
			crReq.CompanyID = oOrder.CompanyID
			crReq.OrderID = oOrder.OrderID
			Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/order/submit", crReq)
			m_dtLastRequestUtc = Date.UtcNow
		Else
			Throw New Exception("Cannot submit order to supplier until it has been saved.")
		End If
	End Function

	''' <summary>
	''' Blocking twin of SubmitOrderAsync.
	''' </summary>
	Public Sub SubmitOrder(ByVal oOrder As Client_Order)
		Dim crReq As New ClientOrderSubmitRequest

		If oOrder.OrderID > 0 Then
			ReportProgress("Submitting order")
			CheckSession()
			crReq.SessionKey = m_strSessionKey
			crReq.CompanyID = oOrder.CompanyID
			crReq.OrderID = oOrder.OrderID
			Process(Of ApiResponse)(m_strBaseUri, "client/order/submit", crReq)
			m_dtLastRequestUtc = Date.UtcNow
		Else
			Throw New Exception("Cannot submit order to supplier until it has been saved.")
		End If
	End Sub

	''' <summary>
	''' Does nothing for an unsaved order (OrderID 0 or less), whereas SubmitOrder throws in that
	''' case. Like submit, it takes the company ID from the order.
	''' </summary>
	Public Async Function RemoveOrderAsync(ByVal oOrder As Client_Order) As Task
		Dim crReq As New ClientOrderRemoveRequest

		If oOrder.OrderID > 0 Then
			ReportProgress("Deleting order")
			Await CheckSessionAsync()
			crReq.SessionKey = m_strSessionKey
			crReq.CompanyID = oOrder.CompanyID
			crReq.OrderID = oOrder.OrderID
			Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "client/order/remove", crReq)
			m_dtLastRequestUtc = Date.UtcNow
		End If
	End Function

	''' <summary>
	''' Blocking twin of RemoveOrderAsync.
	''' </summary>
	Public Sub RemoveOrder(ByVal oOrder As Client_Order)
		Dim crReq As New ClientOrderRemoveRequest

		If oOrder.OrderID > 0 Then
			ReportProgress("Deleting order")
			CheckSession()
			crReq.SessionKey = m_strSessionKey
			crReq.CompanyID = oOrder.CompanyID
			crReq.OrderID = oOrder.OrderID
			Process(Of ApiResponse)(m_strBaseUri, "client/order/remove", crReq)
			m_dtLastRequestUtc = Date.UtcNow
		End If
	End Sub

	''' <summary>
	''' Posts the whole order, then copies the server's new ID, the order totals and the freight
	''' totals onto it. Item prices are copied by position, so LineTotals must follow the order of
	''' OrderItems. Only the smaller of the two counts is updated: three items with two line totals
	''' leaves the third item's prices and flags unchanged, yet the order itself is still marked
	''' clean.
	''' </summary>
	Private Async Function AddOrderAsync(ByVal oOrder As Client_Order) As Task
		Dim crReq As New ClientOrderAddRequest
		Dim crRes As ClientOrderAddResponse
		Dim liLineTotal As ClientOrderAddResponse_Item

		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.Order = oOrder
		crRes = Await ProcessAsync(Of ClientOrderAddResponse)(m_strBaseUri, "client/order/add", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		oOrder.OrderID = crRes.OrderID
		oOrder.TotalExTax = crRes.TotalExTax
		oOrder.TotalTax = crRes.TotalTax
		oOrder.TotalIncTax = crRes.TotalIncTax
		oOrder.FreightExTax = crRes.FreightExTax
		oOrder.FreightTax = crRes.FreightTax
		oOrder.FreightIncTax = crRes.FreightIncTax
		' The upper bound is that minimum minus one. With an empty OrderItems or LineTotals it is
		' -1, and the loop body never runs.
		For intIndex As Integer = 0 To Math.Min(oOrder.OrderItems.Count, crRes.LineTotals.Count) - 1
			With oOrder.OrderItems(intIndex)
				liLineTotal = crRes.LineTotals(intIndex)
				.PriceItemExTax = liLineTotal.PriceItemExTax
				.PriceItemTax = liLineTotal.PriceItemTax
				.PriceItemIncTax = liLineTotal.PriceItemIncTax
				.LineTotalExTax = liLineTotal.LineTotalExTax
				.LineTotalTax = liLineTotal.LineTotalTax
				.LineTotalIncTax = liLineTotal.LineTotalIncTax
				.IsNew = False
				.IsDirty = False
			End With
		Next
		oOrder.IsNew = False
		oOrder.IsDirty = False
	End Function

	''' <summary>
	''' Blocking twin of AddOrderAsync. Here the timestamp is set after the results are copied
	''' rather than straight after the request.
	''' </summary>
	Private Sub AddOrder(ByVal oOrder As Client_Order)
		Dim crReq As New ClientOrderAddRequest
		Dim crRes As ClientOrderAddResponse
		Dim liLineTotal As ClientOrderAddResponse_Item

		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.Order = oOrder
		crRes = Process(Of ClientOrderAddResponse)(m_strBaseUri, "client/order/add", crReq)

		oOrder.OrderID = crRes.OrderID
		oOrder.TotalExTax = crRes.TotalExTax
		oOrder.TotalTax = crRes.TotalTax
		oOrder.TotalIncTax = crRes.TotalIncTax
		oOrder.FreightExTax = crRes.FreightExTax
		oOrder.FreightTax = crRes.FreightTax
		oOrder.FreightIncTax = crRes.FreightIncTax
		For intIndex As Integer = 0 To Math.Min(oOrder.OrderItems.Count, crRes.LineTotals.Count) - 1
			With oOrder.OrderItems(intIndex)
				liLineTotal = crRes.LineTotals(intIndex)
				.PriceItemExTax = liLineTotal.PriceItemExTax
				.PriceItemTax = liLineTotal.PriceItemTax
				.PriceItemIncTax = liLineTotal.PriceItemIncTax
				.LineTotalExTax = liLineTotal.LineTotalExTax
				.LineTotalTax = liLineTotal.LineTotalTax
				.LineTotalIncTax = liLineTotal.LineTotalIncTax
				.IsNew = False
				.IsDirty = False
			End With
		Next
		m_dtLastRequestUtc = Date.UtcNow
		oOrder.IsNew = False
		oOrder.IsDirty = False
	End Sub

	''' <summary>
	''' Posts the whole order and applies the recalculated totals by position, as AddOrder does,
	''' leaving OrderID as it is. An order with OrderID 0 or less is skipped without error, so a
	''' non-new order without a server ID is never sent.
	''' </summary>
	Private Async Function UpdateOrderAsync(ByVal oOrder As Client_Order) As Task
		Dim crReq As New ClientOrderUpdateRequest
		Dim crRes As ClientOrderUpdateResponse
		Dim liLineTotal As ClientOrderUpdateResponse_Item

		If (oOrder.OrderID > 0) Then
			Await CheckSessionAsync()
			crReq.SessionKey = m_strSessionKey
			crReq.Order = oOrder
			crRes = Await ProcessAsync(Of ClientOrderUpdateResponse)(m_strBaseUri, "client/order/update", crReq)
			m_dtLastRequestUtc = Date.UtcNow

			oOrder.TotalExTax = crRes.TotalExTax
			oOrder.TotalTax = crRes.TotalTax
			oOrder.TotalIncTax = crRes.TotalIncTax
			oOrder.FreightExTax = crRes.FreightExTax
			oOrder.FreightTax = crRes.FreightTax
			oOrder.FreightIncTax = crRes.FreightIncTax
			For intIndex As Integer = 0 To Math.Min(oOrder.OrderItems.Count, crRes.LineTotals.Count) - 1
				With oOrder.OrderItems(intIndex)
					liLineTotal = crRes.LineTotals(intIndex)
					.PriceItemExTax = liLineTotal.PriceItemExTax
					.PriceItemTax = liLineTotal.PriceItemTax
					.PriceItemIncTax = liLineTotal.PriceItemIncTax
					.LineTotalExTax = liLineTotal.LineTotalExTax
					.LineTotalTax = liLineTotal.LineTotalTax
					.LineTotalIncTax = liLineTotal.LineTotalIncTax
					.IsNew = False
					.IsDirty = False
				End With
			Next
			oOrder.IsNew = False
			oOrder.IsDirty = False
		End If
	End Function

	''' <summary>
	''' Blocking twin of UpdateOrderAsync.
	''' </summary>
	Private Sub UpdateOrder(ByVal oOrder As Client_Order)
		Dim crReq As New ClientOrderUpdateRequest
		Dim crRes As ClientOrderUpdateResponse
		Dim liLineTotal As ClientOrderUpdateResponse_Item

		If (oOrder.OrderID > 0) Then
			CheckSession()
			crReq.SessionKey = m_strSessionKey
			crReq.Order = oOrder
			crRes = Process(Of ClientOrderUpdateResponse)(m_strBaseUri, "client/order/update", crReq)
			m_dtLastRequestUtc = Date.UtcNow

			oOrder.TotalExTax = crRes.TotalExTax
			oOrder.TotalTax = crRes.TotalTax
			oOrder.TotalIncTax = crRes.TotalIncTax
			oOrder.FreightExTax = crRes.FreightExTax
			oOrder.FreightTax = crRes.FreightTax
			oOrder.FreightIncTax = crRes.FreightIncTax
			For intIndex As Integer = 0 To Math.Min(oOrder.OrderItems.Count, crRes.LineTotals.Count) - 1
				With oOrder.OrderItems(intIndex)
					liLineTotal = crRes.LineTotals(intIndex)
					.PriceItemExTax = liLineTotal.PriceItemExTax
					.PriceItemTax = liLineTotal.PriceItemTax
					.PriceItemIncTax = liLineTotal.PriceItemIncTax
					.LineTotalExTax = liLineTotal.LineTotalExTax
					.LineTotalTax = liLineTotal.LineTotalTax
					.LineTotalIncTax = liLineTotal.LineTotalIncTax
					.IsNew = False
					.IsDirty = False
				End With
			Next
			oOrder.IsNew = False
			oOrder.IsDirty = False
		End If
	End Sub

	''----------------------------------------------------------------------------------------------------------''
	''- Order Templates                                                                                         -''
	''----------------------------------------------------------------------------------------------------------''
	Public Async Function GetOrderTemplateAsync(ByVal intOrderTemplateID As Integer) As Task(Of Client_OrderTemplate)
		' Fetches one order template with its items and clears the change flags on both levels,
		' using the active company's ID when one is set.
		Dim crReq As New ClientOrderTemplateGetRequest
		Dim crRes As ClientOrderTemplateGetResponse

		ReportProgress("Downloading order template")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.OrderTemplateID = intOrderTemplateID
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Await ProcessAsync(Of ClientOrderTemplateGetResponse)(m_strBaseUri, "client/ordertemplate/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.OrderTemplate.IsNew = False
		crRes.OrderTemplate.IsDirty = False
		For Each oti As Client_OrderTemplateItem In crRes.OrderTemplate.OrderTemplateItems
			oti.IsNew = False
			oti.IsDirty = False
		Next
		Return crRes.OrderTemplate
	End Function

	Public Function GetOrderTemplate(ByVal intOrderTemplateID As Integer) As Client_OrderTemplate
		Dim crReq As New ClientOrderTemplateGetRequest
		Dim crRes As ClientOrderTemplateGetResponse

		ReportProgress("Downloading order template")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.OrderTemplateID = intOrderTemplateID
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Process(Of ClientOrderTemplateGetResponse)(m_strBaseUri, "client/ordertemplate/get", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		crRes.OrderTemplate.IsNew = False
		crRes.OrderTemplate.IsDirty = False
		For Each oti As Client_OrderTemplateItem In crRes.OrderTemplate.OrderTemplateItems
			oti.IsNew = False
			oti.IsDirty = False
		Next
		Return crRes.OrderTemplate
	End Function

	''' <summary>
	''' Fetches all templates for the active company and resets the flags on each template and each
	''' of its items.
	''' </summary>
	Public Async Function GetAllOrderTemplatesAsync() As Task(Of SMSDataSource(Of Client_OrderTemplate))
		Dim crReq As New ClientOrderTemplateGetAllRequest
		Dim crRes As ClientOrderTemplateGetAllResponse

		ReportProgress("Downloading order templates")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Await ProcessAsync(Of ClientOrderTemplateGetAllResponse)(m_strBaseUri, "client/ordertemplate/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each ot As Client_OrderTemplate In crRes.OrderTemplates
			ot.IsNew = False
			ot.IsDirty = False
			For Each oti As Client_OrderTemplateItem In ot.OrderTemplateItems
				oti.IsNew = False
				oti.IsDirty = False
			Next
		Next
		Return crRes.OrderTemplates
	End Function

	Public Function GetAllOrderTemplates() As SMSDataSource(Of Client_OrderTemplate)
		Dim crReq As New ClientOrderTemplateGetAllRequest
		Dim crRes As ClientOrderTemplateGetAllResponse

		ReportProgress("Downloading order templates")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Process(Of ClientOrderTemplateGetAllResponse)(m_strBaseUri, "client/ordertemplate/getall", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each ot As Client_OrderTemplate In crRes.OrderTemplates
			ot.IsNew = False
			ot.IsDirty = False
			For Each oti As Client_OrderTemplateItem In ot.OrderTemplateItems
				oti.IsNew = False
				oti.IsDirty = False
			Next
		Next
		Return crRes.OrderTemplates
	End Function

	''' <summary>
	''' Reads the template headers endpoint. Only the template-level flags are reset here.
	''' </summary>
	Public Async Function GetOrderTemplateHeadersAsync() As Task(Of SMSDataSource(Of Client_OrderTemplate))
		Dim crReq As New ClientOrderTemplateGetHeadersRequest
		Dim crRes As ClientOrderTemplateGetHeadersResponse

		ReportProgress("Downloading order template headers")
		Await CheckSessionAsync()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Await ProcessAsync(Of ClientOrderTemplateGetHeadersResponse)(m_strBaseUri, "client/ordertemplate/getheaders", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each ot As Client_OrderTemplate In crRes.OrderTemplates
			ot.IsNew = False
			ot.IsDirty = False
		Next
		Return crRes.OrderTemplates
	End Function

	Public Function GetOrderTemplateHeaders() As SMSDataSource(Of Client_OrderTemplate)
		Dim crReq As New ClientOrderTemplateGetHeadersRequest
		Dim crRes As ClientOrderTemplateGetHeadersResponse

		ReportProgress("Downloading order template headers")
		CheckSession()
		crReq.SessionKey = m_strSessionKey
		crReq.CompanyID = If(m_ccCompany Is Nothing, CType(Nothing, Integer?), m_ccCompany.CompanyID)
		crRes = Process(Of ClientOrderTemplateGetHeadersResponse)(m_strBaseUri, "client/ordertemplate/getheaders", crReq)
		m_dtLastRequestUtc = Date.UtcNow

		For Each ot As Client_OrderTemplate In crRes.OrderTemplates
			ot.IsNew = False
			ot.IsDirty = False
		Next
		Return crRes.OrderTemplates
	End Function

	''' <summary>
	''' Backing field for JsonSettings; it stays Nothing until the first read.
	''' </summary>
	Private m_jssSettings As JsonSerializerSettings
	Private ReadOnly Property JsonSettings() As JsonSerializerSettings
		Get
			' Built once and reused. Properties equal to their type's default or Nothing are left
			' out when serialising, and Color values go through JsonColorConverter.
			If m_jssSettings Is Nothing Then
				m_jssSettings = New JsonSerializerSettings
				m_jssSettings.DefaultValueHandling = DefaultValueHandling.Ignore
				m_jssSettings.NullValueHandling = NullValueHandling.Ignore
				m_jssSettings.Converters.Add(New JsonColorConverter)
			End If
			Return m_jssSettings
		End Get
	End Property

	''' <summary>
	''' Serialises one request object to UTF-8 JSON, uploads it to the base URI plus the path, and
	''' deserialises the whole reply into T. The reply is returned only when its Success flag is
	''' set. The method is Shared and reads no session state, so callers must put the session key
	''' into the request object themselves.
	''' </summary>
	Private Shared Function Process(Of T As ApiResponse)(ByVal strBaseUri As String, ByVal strPath As String, ByVal objRequest As Object) As T
		Dim jsRes As T
		Dim strJson As String
		Dim bytRequest() As Byte
		Dim bytResponse() As Byte

		' Make sure Base URI has a slash at the end
		If Not strBaseUri.EndsWith("/") AndAlso Not strBaseUri.EndsWith("\") Then
			strBaseUri &= "/"
		End If

		' Serialise request and convert to byte array
		strJson = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings())
		bytRequest = System.Text.Encoding.UTF8.GetBytes(strJson)

		' Upload data 
		Using wcClient As New TimeoutWebClient
			wcClient.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			wcClient.Encoding = System.Text.Encoding.UTF8
			wcClient.Timeout = TimeSpan.FromMinutes(30)
			' The Uri(Uri, String) constructor resolves strPath relative to the base, as described
			' above. A path starting with / would instead replace the whole base path.
			bytResponse = wcClient.UploadData(New Uri(New Uri(strBaseUri), strPath), bytRequest)
		End Using

		' Convert response to string and deserialize to data object
		jsRes = JsonConvert.DeserializeObject(Of T)(System.Text.Encoding.UTF8.GetString(bytResponse), JsonConfig.GetSettings())

		' Check for success and return result
		If jsRes.Success Then
			Return jsRes
		Else
			' A reply that parses but reports failure becomes an ApiException carrying the
			' server's ErrorType and ErrorMessage.
			Throw New ApiException(jsRes.ErrorType, jsRes.ErrorMessage)
		End If
	End Function

	''' <summary>
	''' Async twin of Process. It uses UploadDataTaskAsync, and the client is disposed once the
	''' awaited upload completes.
	''' </summary>
	Private Shared Async Function ProcessAsync(Of T As ApiResponse)(ByVal strBaseUri As String, ByVal strPath As String, ByVal objRequest As Object) As Task(Of T)
		Dim jsRes As T
		Dim strJson As String
		Dim bytRequest() As Byte
		Dim bytResponse() As Byte

		' Make sure Base URI has a slash at the end
		If Not strBaseUri.EndsWith("/") AndAlso Not strBaseUri.EndsWith("\") Then
			strBaseUri &= "/"
		End If

		' Serialise request and convert to byte array
		strJson = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings())
		bytRequest = System.Text.Encoding.UTF8.GetBytes(strJson)

		' Upload data 
		Using wcClient As New TimeoutWebClient
			wcClient.Headers.Add(HttpRequestHeader.ContentType, "application/json")
			wcClient.Encoding = System.Text.Encoding.UTF8
			wcClient.Timeout = TimeSpan.FromMinutes(30)
			bytResponse = Await wcClient.UploadDataTaskAsync(New Uri(New Uri(strBaseUri), strPath), bytRequest)
		End Using

		' Convert response to string and deserialize to data object
		jsRes = JsonConvert.DeserializeObject(Of T)(System.Text.Encoding.UTF8.GetString(bytResponse), JsonConfig.GetSettings())

		' Check for success and return result
		If jsRes.Success Then
			Return jsRes
		Else
			Throw New ApiException(jsRes.ErrorType, jsRes.ErrorMessage)
		End If
	End Function

	''' <summary>
	''' Closes the server session only on explicit disposal. The flag makes repeat calls do nothing
	''' further, and Close itself skips the delete when not logged in.
	''' </summary>
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If Not Me.m_blnDisposed Then
			If disposing Then
				Me.Close()
			End If
		End If
		Me.m_blnDisposed = True
	End Sub

	''' <summary>
	''' Set by the first Dispose call, whether or not Close ran.
	''' </summary>
	Private m_blnDisposed As Boolean
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' Should use SuppressFinalize(). However, this class doesn't use Finalise() or Destruct().
		Dispose(True)
	End Sub

	''----------------------------------------------------------------------------------------------------------''
	''- Request and response classes                                                                            -''
	''----------------------------------------------------------------------------------------------------------''
	Private Class ApiResponse
		''' <summary>
		''' The common reply envelope for Process. Process returns the reply only when Success is
		''' True.
		''' </summary>
		Public Property Success As Boolean
		Public Property ErrorType As String
		Public Property ErrorMessage As String
	End Class

	Private Class ClientUnitOfMeasureGetRequest
		''' <summary>
		''' Every request body carries the session key itself; Process adds only a content-type
		''' header.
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
		''' Initialised with New, so the collection exists even when a reply omits it, and the loops
		''' over it never meet Nothing.
		''' </summary>
		Public ReadOnly Property UnitsOfMeasure As New SMSDataSource(Of Client_UnitOfMeasure)
	End Class

	Private Class ClientProductGetRequest
		Public Property SessionKey As String
		''' <summary>
		''' Nullable so that "no active company" can be sent. The data methods set it to Nothing
		''' when m_ccCompany is Nothing.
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

		Public ReadOnly Property Products As New SMSDataSource(Of Client_Product)
	End Class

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
		''' Sent as given; GetAllOrders defaults it to OrderState.Any.
		''' </summary>
		Public Property OrderState As OrderState
	End Class

	Private Class ClientOrderGetAllResponse
		Inherits ApiResponse

		Public ReadOnly Property Orders As New SMSDataSource(Of Client_Order)
	End Class

	Private Class ClientOrderGetHeadersRequest
		Public Property SessionKey As String
		Public Property CompanyID As Integer?
		Public Property OrderState As OrderState
	End Class

	Private Class ClientOrderGetHeadersResponse
		Inherits ApiResponse

		Public ReadOnly Property Orders As New SMSDataSource(Of Client_Order)
	End Class

	Private Class ClientOrderRemoveRequest
		Public Property SessionKey As String
		''' <summary>
		''' Filled from the order's own CompanyID rather than from the active company.
		''' </summary>
		Public Property CompanyID As Integer?
		Public Property OrderID As Integer
	End Class

	Private Class ClientOrderAddRequest
		Public Property SessionKey As String
		''' <summary>
		''' The whole client order object is serialised into the body.
		''' </summary>
		Public Property Order As Client_Order
	End Class

	Private Class ClientOrderAddResponse
		Inherits ApiResponse

		Public Property OrderID As Integer
		Public Property TotalExTax As Decimal
		Public Property TotalTax As Decimal
		Public Property TotalIncTax As Decimal
		Public Property FreightExTax As Decimal
		Public Property FreightTax As Decimal
		Public Property FreightIncTax As Decimal
		''' <summary>
		''' The property has no setter, so Json.NET adds parsed entries to this existing List. Each
		''' entry is applied to the order item at the same index.
		''' </summary>
		Public ReadOnly Property LineTotals As New List(Of ClientOrderAddResponse_Item)
	End Class

	''' <summary>
	''' Prices for the order item at the matching position in OrderItems.
	''' </summary>
	Private Class ClientOrderAddResponse_Item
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

		Public Property TotalExTax As Decimal
		Public Property TotalTax As Decimal
		Public Property TotalIncTax As Decimal
		Public Property FreightExTax As Decimal
		Public Property FreightTax As Decimal
		Public Property FreightIncTax As Decimal
		''' <summary>
		''' Applied by position in the same way as the add response's LineTotals.
		''' </summary>
		Public ReadOnly Property LineTotals As New List(Of ClientOrderUpdateResponse_Item)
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
		Public Property CompanyID As Integer?
		''' <summary>
		''' Filled from the order being submitted, which must already have a positive ID.
		''' </summary>
		Public Property OrderID As Integer
	End Class

	Private Class ClientOrderTemplateGetRequest
		Public Property SessionKey As String
		Public Property CompanyID As Integer?
		''' <summary>
		''' Template lookups send the active company's ID, or Nothing when none is selected.
		''' </summary>
		Public Property OrderTemplateID As Integer
	End Class

	Private Class ClientOrderTemplateGetResponse
		Inherits ApiResponse

		Public Property OrderTemplate As Client_OrderTemplate
	End Class

	Private Class ClientOrderTemplateGetAllRequest
		Public Property SessionKey As String
		Public Property CompanyID As Integer?
	End Class

	Private Class ClientOrderTemplateGetAllResponse
		Inherits ApiResponse

		Public ReadOnly Property OrderTemplates As New SMSDataSource(Of Client_OrderTemplate)
	End Class

	Private Class ClientOrderTemplateGetHeadersRequest
		Public Property SessionKey As String
		Public Property CompanyID As Integer?
	End Class

	Private Class ClientOrderTemplateGetHeadersResponse
		Inherits ApiResponse

		Public ReadOnly Property OrderTemplates As New SMSDataSource(Of Client_OrderTemplate)
	End Class

	Private Class JsonColorConverter
		Inherits JsonConverter

		Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
			' Only System.Drawing.Color itself is matched, because Type.Equals does not match
			' Nullable(Of Color).
			Return objectType.Equals(GetType(Color))
		End Function

		Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
			' Parses the token text as a decimal integer and forces alpha to 255 by ORing in the
			' top byte, so "255" becomes &HFF0000FF, opaque blue. A token whose value is not a
			' String fails the DirectCast, and non-numeric text fails Integer.Parse.
			Return Color.FromArgb(Integer.Parse(DirectCast(reader.Value, String)) Or &HFF000000)
		End Function

		Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
			Dim clrValue As Color = DirectCast(value, Color)
			' Writes six hex digits RRGGBB and drops alpha, so R 255, G 128, B 0 is written as
			' "FF8000".
			writer.WriteValue(clrValue.R.ToString("X2") & clrValue.G.ToString("X2") & clrValue.B.ToString("X2"))
		End Sub
	End Class

	''' <summary>
	''' Body of both auth posts. SupplierID is Nothing for Open and the chosen supplier's ID for
	''' LogIn.
	''' </summary>
	Private Class Client_Auth
		Public Property Username As String
		Public Property Password As String
		Public Property SupplierID As Integer?

		Public Sub New(ByVal strUsername As String, ByVal strPassword As String, ByVal intSupplierID As Integer?)
			Username = strUsername
			Password = strPassword
			SupplierID = intSupplierID
		End Sub
	End Class

	''' <summary>
	''' Reply of the auth endpoint. Open reads only AvailableSuppliers, and LogIn reads the other
	''' four properties.
	''' </summary>
	Private Class Client_AuthResponse
		Public ReadOnly Property AvailableSuppliers As New List(Of Client_Supplier)
		Public Property Supplier As Client_Supplier
		Public ReadOnly Property AvailableCompanies As New List(Of Client_Company)
		Public Property Company As Client_Company
		Public Property SessionKey As String
	End Class

End Class
