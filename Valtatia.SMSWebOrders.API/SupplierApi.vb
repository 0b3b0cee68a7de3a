Imports System.Diagnostics.CodeAnalysis

Partial Public Class SupplierApi
	Implements IDisposable

#Region "Public Events"

	''' <summary>
	''' Fires when the API is about to call a particular operation.
	''' </summary>
	Public Event OperationProgress As OperationProgressEventHandler

#End Region

#Region "Private Constants"

	''' <summary>
	''' Time in seconds after last API call that the API will verify
	''' that the session is still open before making the next call.
	''' 5 minutes is a reasonable value.
	''' </summary>
	Private Const SESSION_CHECK_TIMEOUT As Integer = 300

#End Region

#Region "Private Variables"

	Private m_strBaseUri As String
	Private m_strApiKey As String
	Private m_strApiPassword As String

	Private m_blnOpen As Boolean

	Private m_strSessionKey As String

	Private m_blnDisposed As Boolean

	''' <summary>
	''' Stores time of last action - save or load.
	''' </summary>
	Private m_dtLastRequestUtc As Date

#End Region

#Region "Public Properties"

	''' <summary>
	''' Base URI of the API.
	''' If there is no trailing "/", it will be added.
	''' Cannot be changed while a connection is open.
	''' </summary>
	Public Property BaseUri As String
		Get
			Return m_strBaseUri
		End Get
		Set(strBaseUri As String)
			If m_blnOpen Then
				Throw New Exception("Cannot change BaseUri while connection is open.")
			Else
				m_strBaseUri = strBaseUri
			End If
		End Set
	End Property

	''' <summary>
	''' API key from SMS system. Cannot be changed while a connection is open.
	''' </summary>
	Public Property ApiKey As String
		Get
			Return m_strApiKey
		End Get
		Set(strApiKey As String)
			If m_blnOpen Then
				Throw New Exception("Cannot change ApiKey while connection is open.")
			Else
				m_strApiKey = strApiKey
			End If
		End Set
	End Property

	''' <summary>
	''' API password from SMS system. Cannot be changed while a connection is open.
	''' </summary>
	Public Property ApiPassword As String
		Get
			Return m_strApiPassword
		End Get
		Set(strApiPassword As String)
			If m_blnOpen Then
				Throw New Exception("Cannot change ApiPassword while connection is open.")
			Else
				m_strApiPassword = strApiPassword
			End If
		End Set
	End Property


	Public Property SessionKey As String
		Get
			Return m_strSessionKey
		End Get
		Set(strSessionKey As String)
			m_strSessionKey = strSessionKey
			' Any non-Nothing key counts as an open session. The last-request time is not updated
			' here, so the next CheckSession will verify the key with the server before using it.
			m_blnOpen = strSessionKey IsNot Nothing
		End Set
	End Property

	''' <summary>
	''' Used as LimitCount for each getalllimit request. The download loop stops on the first empty
	''' batch.
	''' </summary>
	Public Property BatchSizeProductDownload As Integer = 500

	''' <summary>
	''' Also used as the batch size for product deletions. A value of 1 or less sends one product
	''' per request, because the count check runs after each Add.
	''' </summary>
	Public Property BatchSizeProductUpload As Integer = 20

	Public Property BatchSizeCompanyDownload As Integer = 1000

#End Region

#Region "Constructors"

	''' <summary>
	''' Initialises the object with the default parameters for the API.
	''' </summary>
	Public Sub New()
		' Do nothing
	End Sub

	''' <summary>
	''' Initialises the object with the default parameters for the API other than the specified base URI.
	''' </summary>
	''' <param name="strBaseUri">Base URI.</param>
	Public Sub New(strBaseUri As String)
		m_strBaseUri = strBaseUri
	End Sub

	''' <summary>
	''' Initialises the object with the specified ApiKey and Password other than the default base URI.
	''' </summary>
	''' <param name="strApiKey">API key from SMS system.</param>
	''' <param name="strApiPassword">API password from SMS system.</param>
	Public Sub New(strApiKey As String, strApiPassword As String)
		m_strApiKey = strApiKey
		m_strApiPassword = strApiPassword
	End Sub

	''' <summary>
	''' Initialises the object with the specified base URI, ApiKey, and Password.
	''' </summary>
	''' <param name="strBaseUri">Base URI.</param>
	''' <param name="strApiKey">API key from SMS system.</param>
	''' <param name="strApiPassword">API password from SMS system.</param>
	Public Sub New(strBaseUri As String, strApiKey As String, strApiPassword As String)
		m_strBaseUri = strBaseUri
		m_strApiKey = strApiKey
		m_strApiPassword = strApiPassword
	End Sub

#End Region

#Region "Session"

	''' <summary>
	''' Opens an API session. If a previous session is open
	''' it is closed first.
	''' </summary>
	Public Sub Open()
		Dim shoRequest As New SupplierSessionOpenRequest

		' Close runs before the credential checks, so a missing key or password still leaves the
		' object closed.
		Close()
		If String.IsNullOrEmpty(m_strApiKey) Then Throw New Exception("ApiKey not set.")
		If String.IsNullOrEmpty(m_strApiPassword) Then Throw New Exception("ApiPassword not set.")

		ReportProgress("Opening API")

		shoRequest.ApiKey = m_strApiKey
		shoRequest.ApiPassword = m_strApiPassword

		' If this call throws, m_blnOpen stays False and the session key is unchanged, so the next
		' CheckSession tries Open again.
		With Process(Of SupplierSessionOpenResponse)(m_strBaseUri, "supplier/session/open", shoRequest)
			m_strSessionKey = .SessionKey
		End With

		m_blnOpen = True

		m_dtLastRequestUtc = DateTime.UtcNow

	End Sub

	''' <summary>
	''' Opens an API session with the specified API key and password.
	''' If a previous session is open it is closed first. 
	''' </summary>
	''' <param name="strApiKey">API key.</param>
	''' <param name="strApiPassword">API password.</param>
	Public Sub Open(strApiKey As String, strApiPassword As String)
		Call Close()
		m_strApiKey = strApiKey
		m_strApiPassword = strApiPassword
		Call Open()
	End Sub

	''' <summary>
	''' Closes the API session if active.
	''' </summary>
	Public Sub Close()
		Dim shcRequest As SupplierSessionCloseRequest
		If m_blnOpen And Not String.IsNullOrEmpty(m_strSessionKey) Then
			ReportProgress("Closing API")
			shcRequest = New SupplierSessionCloseRequest
			shcRequest.SessionKey = m_strSessionKey
			' An ApiException from the server is swallowed so the local state below is still
			' cleared. Any other exception leaves the session marked open.
			Try
				Process(Of ApiResponse)(m_strBaseUri, "supplier/session/close", shcRequest)
			Catch eaeException As ApiException
				' Do nothing.
			End Try
			m_strSessionKey = Nothing
			m_blnOpen = False

			' Resetting the time means a later CheckSession cannot skip its check because of a
			' recent request.
			m_dtLastRequestUtc = DateTime.MinValue

		End If
	End Sub

	''' <summary>
	''' Tests whether the session is currently OK, and if it is not, 
	''' tries to open it.
	''' <para>Tries to check the session with the Sms API if the API
	''' is currently open and a session check has not been performed
	''' in the past SESSION_CHECK_TIMEOUT seconds. If the session
	''' is no longer open, it attempts to re-open it.</para>
	''' <para>If not within the timeout period, no action is taken.</para>
	''' </summary>
	<SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
	Private Sub CheckSession()
		Dim shcRequest As New SupplierSessionCheckRequest

		' Math.Abs keeps a clock set backwards from skipping the check forever. After Close the
		' time is DateTime.MinValue, so the elapsed time is far above 300 seconds.
		If Math.Abs((DateTime.UtcNow - m_dtLastRequestUtc).TotalSeconds) > SESSION_CHECK_TIMEOUT _
		OrElse Not m_blnOpen Then

			' Only ApiException is read as an expired session. Any other exception leaves
			' m_blnOpen as it was and goes to the caller.
			If m_blnOpen Then
				shcRequest.SessionKey = m_strSessionKey
				Try
					Process(Of ApiResponse)(m_strBaseUri, "supplier/session/check", shcRequest)
					' If it got here, it was OK.
					m_dtLastRequestUtc = DateTime.UtcNow
				Catch eaeException As ApiException
					' Problem with calling the session check or the test
					' failed as the session had expired.
					m_blnOpen = False
				End Try
			End If

			' A failed check leaves m_blnOpen False, so the Close inside Open sends no close
			' request for the dead key.
			If Not m_blnOpen Then
				Open()
			End If
		End If

	End Sub

#End Region

#Region "Units Of Measure"

	''' <summary>
	''' Downloads all units of measure and returns them in an SMSDataSource.
	''' </summary>
	''' <returns>SMSDataSource containing all units of measure.</returns>
	Public Function LoadUnitsOfMeasure() As SMSDataSource(Of Supplier_UnitOfMeasure)
		
		Dim lstMeasures As List(Of Supplier_UnitOfMeasure)
		Dim sdsMeasures As New SMSDataSource(Of Supplier_UnitOfMeasure)

		CheckSession()

		ReportProgress("Downloading UOMs")

		lstMeasures = GetAllUnitsOfMeasure()

		For Each uomMeasure As Supplier_UnitOfMeasure In lstMeasures
			sdsMeasures.Add(uomMeasure)
		Next

		Return sdsMeasures

	End Function

	''' <summary>
	''' Saves all units of measure in the specified SMSDataSource. 
	''' </summary>
	''' <param name="sdsMeasures">SMSDataSource containing units of measure to be saved.</param>
	Public Sub SaveUnitsOfMeasure(sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure))

		CheckSession()
		' Deletions go first. If one fails, the exception stops the save before any changes are
		' uploaded.
		SaveDeletedUnitsOfMeasure(sdsMeasures)
		SaveChangedUnitsOfMeasure(sdsMeasures)

	End Sub

	''' <summary>
	''' Sends all deleted units of measure to the API, then clears
	''' the list of deleted units of measure in the SMSDataSource.
	''' Does not attempt to remove new items.
	''' </summary>
	''' <param name="sdsMeasures">SMSDataSource containing the units of measure.</param>
	Private Sub SaveDeletedUnitsOfMeasure(sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure))
		
		If sdsMeasures.DeletedItems.Count > 0 Then
			ReportProgress("Deleting UOMs")
			' Items still marked IsNew were never sent to the server, so only their IDs are left
			' out. The local list is cleared regardless.
			RemoveListUnitOfMeasure((From uomMeasure As Supplier_UnitOfMeasure In sdsMeasures.DeletedItems
								Where Not uomMeasure.IsNew
								Select uomMeasure.UnitOfMeasureID).ToList)
		End If
		' This line is not reached if the remove call throws, so deleted items are kept for a
		' retry.
		sdsMeasures.DeletedItems.Clear()
		
	End Sub

	''' <summary>
	''' Sends all changed units of measure to the API and then
	''' sets all DirtyItems and NewItems to false.
	''' </summary>
	''' <param name="sdsMeasures">SMSDataSource containing the units of measure.</param>
	Private Sub SaveChangedUnitsOfMeasure(sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure))
		Dim lstMeasures As New List(Of Supplier_UnitOfMeasure)

		For Each uomMeasure As Supplier_UnitOfMeasure In sdsMeasures
			If uomMeasure.IsNew Or uomMeasure.IsDirty Then lstMeasures.Add(uomMeasure)
		Next

		If lstMeasures.Count > 0 Then
			ReportProgress("Uploading UOMs")
			' All changed units of measure go in one request, with no batching.
			PutAllUnitsOfMeasure(lstMeasures)
		End If

	End Sub

	Private Sub PutAllUnitsOfMeasure(lstMeasures As List(Of Supplier_UnitOfMeasure))
		Dim spmRequest As New SupplierUnitOfMeasurePutAllRequest

		spmRequest.SessionKey = m_strSessionKey

		spmRequest.UnitsOfMeasure = lstMeasures
		Process(Of ApiResponse)(m_strBaseUri, "supplier/uom/putall", spmRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		' Flags are reset only after Process returns without an exception. A failed upload leaves
		' every item new or dirty for the next save.
		For Each uomMeasure As Supplier_UnitOfMeasure In lstMeasures
			uomMeasure.IsNew = False
			uomMeasure.IsDirty = False
		Next
	End Sub

	''' <summary>
	''' Retrieves a list of all available units of measure from the API.
	''' </summary>
	Private Function GetAllUnitsOfMeasure() As List(Of Supplier_UnitOfMeasure)
		Dim spgRequest As New SupplierUnitOfMeasureGetAllRequest
		Dim spgResponse As SupplierUnitOfMeasureGetAllResponse

		spgRequest.SessionKey = m_strSessionKey

		spgResponse = Process(Of SupplierUnitOfMeasureGetAllResponse)(m_strBaseUri, "supplier/uom/getall", spgRequest)
		m_dtLastRequestUtc = DateTime.UtcNow

		' Downloaded records are marked clean so that a Save straight after a Load uploads
		' nothing.
		For Each uomMeasure As Supplier_UnitOfMeasure In spgResponse.UnitsOfMeasure
			uomMeasure.IsNew = False
			uomMeasure.IsDirty = False
		Next

		Return spgResponse.UnitsOfMeasure

	End Function

	Private Sub RemoveListUnitOfMeasure(lstUnitOfMeasureIDs As List(Of Integer))
		Dim spgRequest As New SupplierUnitOfMeasureRemoveListRequest

		spgRequest.SessionKey = m_strSessionKey

		spgRequest.UnitOfMeasureIDs = lstUnitOfMeasureIDs
		Process(Of ApiResponse)(m_strBaseUri, "supplier/uom/removelist", spgRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
	End Sub

#End Region

#Region "Price Lists"

	''' <summary>
	''' Downloads all Price Lists and returns them in an SMSDataSource.
	''' </summary>
	''' <returns>SMSDataSource containing all Price Lists.</returns>
	Public Function LoadPriceLists() As SMSDataSource(Of Supplier_PriceList)

		Dim lstPriceLists As List(Of Supplier_PriceList)
		Dim sdsPriceLists As New SMSDataSource(Of Supplier_PriceList)

		CheckSession()

		ReportProgress("Downloading price lists")

		lstPriceLists = GetAllPriceLists()

		For Each splPriceList As Supplier_PriceList In lstPriceLists
			sdsPriceLists.Add(splPriceList)
		Next

		Return sdsPriceLists

	End Function

	''' <summary>
	''' Saves all price lists in the specified SMSDataSource. 
	''' </summary>
	''' <param name="sdsPriceLists">SMSDataSource containing Price lists to be saved.</param>
	Public Sub SavePriceLists(sdsPriceLists As SMSDataSource(Of Supplier_PriceList))

		CheckSession()
		SaveDeletedPriceLists(sdsPriceLists)
		SaveChangedPriceLists(sdsPriceLists)

	End Sub

	''' <summary>
	''' Sends all deleted Price Lists to the API, then clears
	''' the list of deleted Price Lists in the SMSDataSource.
	''' Does not attempt to remove new items.
	''' </summary>
	''' <param name="sdsPriceLists">SMSDataSource containing the price lists.</param>
	Private Sub SaveDeletedPriceLists(sdsPriceLists As SMSDataSource(Of Supplier_PriceList))
		Dim lstPriceLists As New List(Of Supplier_PriceList)
		Dim intPosition As Integer

		If sdsPriceLists.DeletedItems.Count > 0 Then

			For Each splPriceList As Supplier_PriceList In sdsPriceLists.DeletedItems
				If Not splPriceList.IsNew Then lstPriceLists.Add(splPriceList)
			Next

			' Progress is reported once with position 0 before the first call, then after each
			' item.
			ReportProgress("Deleting price lists", intPosition, lstPriceLists.Count)
			For Each splPriceList As Supplier_PriceList In lstPriceLists
				RemovePriceList(splPriceList.PriceListID)

				intPosition += 1
				ReportProgress("Deleting price lists", intPosition, lstPriceLists.Count)
			Next

			' If a remove throws, this Clear is skipped. Price lists already removed stay in
			' DeletedItems and are sent again on the next save.
			sdsPriceLists.DeletedItems.Clear()
		End If

	End Sub

	''' <summary>
	''' Sends all changed Price lists to the API and then
	''' sets all DirtyItems and NewItems to false.
	''' </summary>
	''' <param name="sdsCompanies">SMSDataSource containing the Price lists.</param>
	Private Sub SaveChangedPriceLists(sdsCompanies As SMSDataSource(Of Supplier_PriceList))
		Dim lstPriceList As New List(Of Supplier_PriceList)
		Dim intPosition As Integer

		For Each splPriceList As Supplier_PriceList In sdsCompanies
			If splPriceList.IsNew Or splPriceList.IsDirty Then lstPriceList.Add(splPriceList)
		Next

		If lstPriceList.Count > 0 Then
			ReportProgress("Uploading price lists", intPosition, lstPriceList.Count)
			For Each splPriceList As Supplier_PriceList In lstPriceList
				PutPriceList(splPriceList)

				intPosition += 1
				ReportProgress("Uploading price lists", intPosition, lstPriceList.Count)
			Next
		End If
	End Sub

	Private Sub PutPriceList(splPriceList As Supplier_PriceList)
		Dim sppRequest As New SupplierPriceListPutRequest

		sppRequest.SessionKey = m_strSessionKey

		sppRequest.PriceList = splPriceList
		Process(Of ApiResponse)(m_strBaseUri, "supplier/pricelist/put", sppRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		' Flags are reset one price list at a time. If a later put fails, the earlier ones are
		' already clean and are not sent again.
		splPriceList.IsDirty = False
		splPriceList.IsNew = False

	End Sub

	''' <summary>
	''' Retrieves a list of all available price lists from the API.
	''' </summary>
	Private Function GetAllPriceLists() As List(Of Supplier_PriceList)
		Dim sppRequest As New SupplierPriceListGetAllRequest
		Dim sppResponse As SupplierPriceListGetAllResponse

		sppRequest.SessionKey = m_strSessionKey

		sppResponse = Process(Of SupplierPriceListGetAllResponse)(m_strBaseUri, "supplier/pricelist/getall", sppRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		Dim splPriceList As Supplier_PriceList

		For Each splPriceList In sppResponse.PriceLists
			splPriceList.IsNew = False
			splPriceList.IsDirty = False
		Next

		Return sppResponse.PriceLists

	End Function

	Private Sub RemovePriceList(intPriceListID As Integer)
		Dim spgRequest As New SupplierPriceListRemoveRequest

		spgRequest.SessionKey = m_strSessionKey

		spgRequest.PriceListID = intPriceListID
		Process(Of ApiResponse)(m_strBaseUri, "supplier/pricelist/remove", spgRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
	End Sub


#End Region

#Region "Products"

	''' <summary>
	''' Downloads all products and returns them in an SMSDataSource.
	''' </summary>
	''' <returns>SMSDataSource containing all products.</returns>
	Public Function LoadProducts(Optional blnIncludeImage As Boolean = False) As SMSDataSource(Of Supplier_Product)

		Dim lstProducts As List(Of Supplier_Product)
		Dim sdsProducts As New SMSDataSource(Of Supplier_Product)

		Dim intLastID As Integer
		Dim intTotal As Integer
		Dim intPosition As Integer

		CheckSession()

		' -1 is passed for both position and total while the count is fetched.
		ReportProgress("Getting product count", -1, -1)

		intTotal = GetAllCountProducts()

		ReportProgress("Downloading products", intPosition, intTotal)

		' Paging by last ID: GetAllLimitProducts updates intLastID ByRef after each batch. The
		' loop always makes one extra request that returns no rows. For example, 1200 products
		' with a batch size of 500 give batches of 500, 500, 200 and 0, so four requests.
		Do
			lstProducts = GetAllLimitProducts(BatchSizeProductDownload, blnIncludeImage, intLastID)

			For Each sprProduct As Supplier_Product In lstProducts
				sdsProducts.Add(sprProduct)
			Next

			intPosition += lstProducts.Count
			' Math.Max keeps the total from falling below the position when more rows arrive than
			' the earlier count. For example, with a count of 1200 and 1210 received, the last
			' report shows 1210 of 1210.
			ReportProgress("Downloading products", intPosition, Math.Max(intPosition, intTotal))

		Loop While lstProducts.Count <> 0

		Return sdsProducts

	End Function

	''' <summary>
	''' Saves all products in the specified SMSDataSource. 
	''' </summary>
	''' <param name="sdsProducts">SMSDataSource containing products to be saved.</param>
	Public Sub SaveProducts(sdsProducts As SMSDataSource(Of Supplier_Product))

		CheckSession()
		SaveDeletedProducts(sdsProducts)
		SaveChangedProducts(sdsProducts)

	End Sub

	''' <summary>
	''' Sends all deleted products to the API, then clears
	''' the list of deleted products in the SMSDataSource.
	''' Does not attempt to remove new items.
	''' </summary>
	''' <param name="sdsProducts">SMSDataSource containing the products.</param>
	Private Sub SaveDeletedProducts(sdsProducts As SMSDataSource(Of Supplier_Product))
		Dim lstProducts As New List(Of Supplier_Product)
		Dim lstProductIDs As New List(Of Integer)
		Dim intPosition As Integer

		If sdsProducts.DeletedItems.Count > 0 Then

			For Each sprProduct As Supplier_Product In sdsProducts.DeletedItems
				If Not sprProduct.IsNew Then lstProducts.Add(sprProduct)
			Next

			ReportProgress("Deleting products", intPosition, lstProducts.Count)
			For Each sprProduct As Supplier_Product In lstProducts
				lstProductIDs.Add(sprProduct.ProductID)
				' The IDs are sent in groups of BatchSizeProductUpload. For example, 45 deletions
				' with a size of 20 give 20, 20, and then 5 from the remainder block below.
				If lstProductIDs.Count >= BatchSizeProductUpload Then
					RemoveListProduct(lstProductIDs)
					intPosition += lstProductIDs.Count
					' The request holds this same list instance, so it may only be cleared after
					' RemoveListProduct has returned.
					lstProductIDs.Clear()
					ReportProgress("Deleting products", intPosition, lstProducts.Count)
				End If
			Next
			' Sends the remainder that did not fill a whole batch.
			If lstProductIDs.Count > 0 Then
				RemoveListProduct(lstProductIDs)
				intPosition += lstProductIDs.Count
				lstProductIDs.Clear()
				ReportProgress("Deleting products", intPosition, lstProducts.Count)
			End If

			' If any batch throws, this Clear is skipped. Products from batches already removed
			' stay in DeletedItems and are sent again on the next save.
			sdsProducts.DeletedItems.Clear()
		End If

	End Sub

	''' <summary>
	''' Sends all changed products to the API and then
	''' sets all DirtyItems and NewItems to false.
	''' </summary>
	''' <param name="sdsProducts">SMSDataSource containing the products.</param>
	Private Sub SaveChangedProducts(sdsProducts As SMSDataSource(Of Supplier_Product))
		Dim lstRecords As New List(Of Supplier_Product)
		Dim lstProducts As New List(Of Supplier_Product)
		Dim intPosition As Integer


		For Each sprProduct As Supplier_Product In sdsProducts
			If sprProduct.IsNew Or sprProduct.IsDirty Then lstRecords.Add(sprProduct)
		Next

		If lstRecords.Count > 0 Then
			ReportProgress("Uploading products", intPosition, lstRecords.Count)
			For Each sprProduct As Supplier_Product In lstRecords
				lstProducts.Add(sprProduct)
				' Same batching as the deletions. Batches that succeed are marked clean even if a
				' later batch fails.
				If lstProducts.Count >= BatchSizeProductUpload Then
					PutAllProducts(lstProducts)
					intPosition += lstProducts.Count
					' PutAllProducts resets the flags through this list, so it must not be cleared
					' before that call returns.
					lstProducts.Clear()
					ReportProgress("Uploading products", intPosition, lstRecords.Count)
				End If
			Next
			If lstProducts.Count > 0 Then
				PutAllProducts(lstProducts)
				intPosition += lstProducts.Count
				lstProducts.Clear()
				ReportProgress("Uploading products", intPosition, lstRecords.Count)
			End If
		End If

	End Sub

	Private Sub PutAllProducts(lstProducts As List(Of Supplier_Product))
		Dim sppRequest As New SupplierProductPutAllRequest

		sppRequest.SessionKey = m_strSessionKey

		sppRequest.Products = lstProducts
		Process(Of ApiResponse)(m_strBaseUri, "supplier/product/putall", sppRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		For Each sprProduct As Supplier_Product In lstProducts
			sprProduct.IsDirty = False
			sprProduct.IsNew = False
		Next

	End Sub

	Private Function GetAllCountProducts() As Integer
		Dim sppRequest As New SupplierProductGetAllCountRequest
		Dim sppResponse As SupplierProductGetAllCountResponse

		sppRequest.SessionKey = m_strSessionKey

		sppResponse = Process(Of SupplierProductGetAllCountResponse)(m_strBaseUri, "supplier/product/getallcount", sppRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		Return sppResponse.Count

	End Function

	Private Function GetAllLimitProducts(intLimitCount As Integer, blnIncludeImage As Boolean, ByRef intLastID As Integer) As List(Of Supplier_Product)
		Dim sppRequest As New SupplierProductGetAllLimitRequest
		Dim sppResponse As SupplierProductGetAllLimitResponse

		sppRequest.SessionKey = m_strSessionKey

		sppRequest.LimitCount = intLimitCount
		sppRequest.LastID = intLastID
		sppRequest.IncludeImage = blnIncludeImage

		sppResponse = Process(Of SupplierProductGetAllLimitResponse)(m_strBaseUri, "supplier/product/getalllimit", sppRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		For Each sprProduct As Supplier_Product In sppResponse.Products
			sprProduct.IsNew = False
			sprProduct.IsDirty = False
		Next
		' The server's LastID becomes the start point for the next page. The caller's variable
		' must carry over between calls.
		intLastID = sppResponse.LastID
		Return sppResponse.Products

	End Function

	Private Sub RemoveListProduct(lstProductIDs As List(Of Integer))
		Dim sprRequest As New SupplierProductRemoveListRequest

		sprRequest.SessionKey = m_strSessionKey

		sprRequest.ProductIDs = lstProductIDs
		Process(Of ApiResponse)(m_strBaseUri, "supplier/product/removelist", sprRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
	End Sub

#End Region

#Region "Companies"

	''' <summary>
	''' Downloads all companies and returns them in an SMSDataSource.
	''' </summary>
	''' <returns>SMSDataSource containing all companies.</returns>
	Public Function LoadCompanies() As SMSDataSource(Of Supplier_Company)

		Dim lstCompanies As List(Of Supplier_Company)
		Dim sdsCompanies As New SMSDataSource(Of Supplier_Company)

		Dim intLastID As Integer
		Dim intTotal As Integer
		Dim intPosition As Integer

		CheckSession()

		ReportProgress("Getting company count")

		intTotal = GetAllCountCompanies()

		' Same paging and stop rule as LoadProducts, with BatchSizeCompanyDownload. For example,
		' 2500 companies with a batch size of 1000 take four requests.
		ReportProgress("Downloading companies", intPosition, intTotal)

		Do
			lstCompanies = GetAllLimitCompanies(BatchSizeCompanyDownload, intLastID)

			For Each scrCompany As Supplier_Company In lstCompanies
				sdsCompanies.Add(scrCompany)
			Next

			intPosition += lstCompanies.Count
			ReportProgress("Downloading companies", intPosition, Math.Max(intPosition, intTotal))

		Loop While lstCompanies.Count <> 0

		Return sdsCompanies

	End Function


	Public Sub SaveCompanies(sdsCompanies As SMSDataSource(Of Supplier_Company))

		CheckSession()
		SaveDeletedCompanies(sdsCompanies)
		SaveChangedCompanies(sdsCompanies)

	End Sub

	''' <summary>
	''' Sends all deleted companies to the API, then clears
	''' the list of deleted companies in the SMSDataSource.
	''' Does not attempt to remove new items.
	''' </summary>
	''' <param name="sdsCompanies">SMSDataSource containing the companies.</param>
	Private Sub SaveDeletedCompanies(sdsCompanies As SMSDataSource(Of Supplier_Company))
		Dim lstCompanies As New List(Of Supplier_Company)
		Dim intPosition As Integer

		If sdsCompanies.DeletedItems.Count > 0 Then

			For Each scrCompany As Supplier_Company In sdsCompanies.DeletedItems
				If Not scrCompany.IsNew Then lstCompanies.Add(scrCompany)
			Next

			ReportProgress("Deleting companies", intPosition, lstCompanies.Count)
			For Each scrCompany As Supplier_Company In lstCompanies
				RemoveCompany(scrCompany.CompanyID)

				intPosition += 1
				ReportProgress("Deleting companies", intPosition, lstCompanies.Count)
			Next

			' If a remove throws, this Clear is skipped. Companies already removed stay in
			' DeletedItems and are sent again on the next save.
			sdsCompanies.DeletedItems.Clear()
		End If

	End Sub

	''' <summary>
	''' Sends all changed companies to the API and then
	''' sets all DirtyItems and NewItems to false.
	''' </summary>
	''' <param name="sdsCompanies">SMSDataSource containing the companies.</param>
	Private Sub SaveChangedCompanies(sdsCompanies As SMSDataSource(Of Supplier_Company))
		Dim lstCompanies As New List(Of Supplier_Company)
		Dim intPosition As Integer

		For Each scrCompany As Supplier_Company In sdsCompanies
			If scrCompany.IsNew Or scrCompany.IsDirty Then lstCompanies.Add(scrCompany)
		Next

		If lstCompanies.Count > 0 Then
			ReportProgress("Uploading companies", intPosition, lstCompanies.Count)
			For Each scrCompany As Supplier_Company In lstCompanies
				PutCompany(scrCompany)

				intPosition += 1
				ReportProgress("Uploading companies", intPosition, lstCompanies.Count)
			Next
		End If
	End Sub

	Private Sub PutCompany(scCompany As Supplier_Company)
		Dim scpRequest As New SupplierCompanyPutRequest

		scpRequest.SessionKey = m_strSessionKey

		scpRequest.Company = scCompany
		Process(Of ApiResponse)(m_strBaseUri, "supplier/company/put", scpRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		' Company prices are sent inside the company request, so their flags are reset with the
		' company.
		For Each scpPrice As Supplier_CompanyPrice In scCompany.CompanyPrices
			scpPrice.IsNew = False
			scpPrice.IsDirty = False
		Next
		scCompany.IsNew = False
		scCompany.IsDirty = False
	End Sub

	Private Function GetAllCountCompanies() As Integer
		Dim scpRequest As New SupplierCompanyGetAllCountRequest
		Dim scpResponse As SupplierCompanyGetAllCountResponse

		scpRequest.SessionKey = m_strSessionKey

		scpResponse = Process(Of SupplierCompanyGetAllCountResponse)(m_strBaseUri, "supplier/company/getallcount", scpRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		Return scpResponse.Count

	End Function

	Private Function GetAllLimitCompanies(intLimitCount As Integer, ByRef intLastID As Integer) As List(Of Supplier_Company)
		Dim scpRequest As New SupplierCompanyGetAllLimitRequest
		Dim scpResponse As SupplierCompanyGetAllLimitResponse

		scpRequest.SessionKey = m_strSessionKey

		scpRequest.LimitCount = intLimitCount
		scpRequest.LastID = intLastID

		scpResponse = Process(Of SupplierCompanyGetAllLimitResponse)(m_strBaseUri, "supplier/company/getalllimit", scpRequest)
		m_dtLastRequestUtc = DateTime.UtcNow
		' Nested company prices are also marked clean, so that saving an unchanged company list
		' uploads nothing.
		For Each scpCompany As Supplier_Company In scpResponse.Companies
			For Each scpPrice As Supplier_CompanyPrice In scpCompany.CompanyPrices
				scpPrice.IsNew = False
				scpPrice.IsDirty = False
			Next
			scpCompany.IsNew = False
			scpCompany.IsDirty = False
		Next
		intLastID = scpResponse.LastID
		Return scpResponse.Companies

	End Function

#End Region

End Class
