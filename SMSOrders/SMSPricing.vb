' Prices one SMS product for one SMS company from data loaded at construction: config settings,
' the product lists held by a ProductResolver, active IXRORIO retail specials, active SMS price
' exceptions, companies and IXRORIO retail rows. The constructor reads the SMS config table first
' and fills the settings from it, writing any missing key back with its default, before it loads
' the lists. PriceItem combines a tier price, specials and exceptions, a rebate markup, a
' customization and retail-ready cost rules into one Decimal. The other public members check
' products and companies or resolve an order's items against the same lists.
Imports SMSOrders.Data

''' <summary>
''' An instance is a snapshot: every lookup after construction uses the lists and settings read
''' then, so a long-lived instance does not see later database changes.
''' </summary>
Public Class SMSPricing
	Private m_prResolver As ProductResolver
	''' <summary>
	''' Holds only rows returned by LoadAllActive; the date window is still checked on each lookup.
	''' </summary>
	Private m_lstIxrorioSpecials As List(Of DbIxrorioProductRetailSpecial)
	Private m_lstSmsExceptions As List(Of DbSmsProductException)
	Private m_lstSmsCompanies As List(Of DbSmsCompany)
	Private m_lstIxrorioRetails As List(Of DbIxrorioProductRetail)
	Private m_dicSmsConfig As Dictionary(Of String, String)
	Private m_strCustomization As String
	Private m_blnSpecialsCheckoutDate As Boolean
	Private m_blnRetailReadyEnable As Boolean
	Private m_blnRetailReadySpecialsOnly As Boolean
	Private m_blnRetailReadySpecialsCheckoutDate As Boolean
	Private m_strInvoiceNoPrefix As String
	Private m_intImportEmployeeID As Integer
	Private m_intImportLocationID As Integer
	''' <summary>
	''' True makes PriceItem, GetSmsProduct and the SMS side of IxrorioSmsProductIDExists skip
	''' inactive rows, while ResolveProducts reads the same True as accepting inactive products.
	''' </summary>
	Public Property IgnoreInactiveProducts As Boolean
	Public ReadOnly Property InvoiceNoPrefix As String
		Get
			Return m_strInvoiceNoPrefix
		End Get
	End Property
	Public ReadOnly Property ImportEmployeeID As Integer
		Get
			Return m_intImportEmployeeID
		End Get
	End Property
	Public ReadOnly Property ImportLocationID As Integer
		Get
			Return m_intImportLocationID
		End Get
	End Property
	''' <summary>
	''' Reads everything without a transaction, and any config defaults are saved the same way.
	''' </summary>
	Public Sub New(scIxrorioConnection As SqlClient.SqlConnection, scSmsConnection As SqlClient.SqlConnection)
		' Must run first, because the GetConfig helpers below read from and add to this
		' dictionary.
		m_dicSmsConfig = DbSmsConfig.GetConfigDictionary(scSmsConnection, Nothing)
		m_strCustomization = GetConfigString("DefaultCustomerCustomization", "", scSmsConnection)
		m_blnSpecialsCheckoutDate = GetConfigBoolean("DefaultSpecialsCheckoutDate", True, scSmsConnection)
		m_blnRetailReadyEnable = GetConfigBoolean("DefaultRetailReadyEnable", False, scSmsConnection)
		m_blnRetailReadySpecialsOnly = GetConfigBoolean("DefaultRetailReadySpecialsOnly", False, scSmsConnection)
		m_blnRetailReadySpecialsCheckoutDate = GetConfigBoolean("DefaultRetailReadySpecialsCheckOutDate", False, scSmsConnection)
		m_strInvoiceNoPrefix = GetConfigString("InvoiceNoPrefix", "", scSmsConnection)
		' LoadFirst runs on every construction, even when the key already exists; its ID, or 0
		' when it returns Nothing, is used only as the default for a missing key.
		m_intImportEmployeeID = GetConfigInteger("DefaultOrderImportEmployeeID", If(DbSmsEmployee.LoadFirst(scSmsConnection, Nothing)?.EmployeeID, 0), scSmsConnection)
		m_intImportLocationID = GetConfigInteger("DefaultOrderImportLocationID", If(DbSmsProductLocation.LoadFirst(scSmsConnection, Nothing)?.ProductLocationID, 0), scSmsConnection)
		m_prResolver = New ProductResolver(scIxrorioConnection, scSmsConnection)
		m_lstIxrorioSpecials = DbIxrorioProductRetailSpecial.LoadAllActive(scIxrorioConnection, Nothing)
		m_lstSmsExceptions = DbSmsProductException.LoadAllActive(scSmsConnection, Nothing)
		m_lstSmsCompanies = DbSmsCompany.LoadAll(scSmsConnection, Nothing)
		m_lstIxrorioRetails = DbIxrorioProductRetail.LoadAll(scIxrorioConnection, Nothing)
	End Sub
	''' <summary>
	''' Same sequence as the constructor above, with each SMS read and config default save on
	''' stSmsTransaction and each IXRORIO read on stIxrorioTransaction.
	''' </summary>
	Public Sub New(scIxrorioConnection As SqlClient.SqlConnection, stIxrorioTransaction As SqlClient.SqlTransaction, scSmsConnection As SqlClient.SqlConnection, stSmsTransaction As SqlClient.SqlTransaction)
		m_dicSmsConfig = DbSmsConfig.GetConfigDictionary(scSmsConnection, stSmsTransaction)
		m_strCustomization = GetConfigString("DefaultCustomerCustomization", "", scSmsConnection, stSmsTransaction)
		m_blnSpecialsCheckoutDate = GetConfigBoolean("DefaultSpecialsCheckoutDate", True, scSmsConnection, stSmsTransaction)
		m_blnRetailReadyEnable = GetConfigBoolean("DefaultRetailReadyEnable", False, scSmsConnection, stSmsTransaction)
		m_blnRetailReadySpecialsOnly = GetConfigBoolean("DefaultRetailReadySpecialsOnly", False, scSmsConnection, stSmsTransaction)
		m_blnRetailReadySpecialsCheckoutDate = GetConfigBoolean("DefaultRetailReadySpecialsCheckOutDate", False, scSmsConnection, stSmsTransaction)
		m_strInvoiceNoPrefix = GetConfigString("InvoiceNoPrefix", "", scSmsConnection, stSmsTransaction)
		m_intImportEmployeeID = GetConfigInteger("DefaultOrderImportEmployeeID", If(DbSmsEmployee.LoadFirst(scSmsConnection, stSmsTransaction)?.EmployeeID, 0), scSmsConnection, stSmsTransaction)
		m_intImportLocationID = GetConfigInteger("DefaultOrderImportLocationID", If(DbSmsProductLocation.LoadFirst(scSmsConnection, stSmsTransaction)?.ProductLocationID, 0), scSmsConnection, stSmsTransaction)
		m_prResolver = New ProductResolver(scIxrorioConnection, stIxrorioTransaction, scSmsConnection, stSmsTransaction)
		m_lstIxrorioSpecials = DbIxrorioProductRetailSpecial.LoadAllActive(scIxrorioConnection, stIxrorioTransaction)
		m_lstSmsExceptions = DbSmsProductException.LoadAllActive(scSmsConnection, stSmsTransaction)
		m_lstSmsCompanies = DbSmsCompany.LoadAll(scSmsConnection, stSmsTransaction)
		m_lstIxrorioRetails = DbIxrorioProductRetail.LoadAll(scIxrorioConnection, stIxrorioTransaction)
	End Sub
	''' <summary>
	''' Returns the stored value parsed with Boolean.Parse, which throws FormatException for text
	''' other than True or False. A missing key is added to the cache and saved as a new config row
	''' holding the default, so the next construction finds it.
	''' </summary>
	Private Function GetConfigBoolean(strConfigName As String, blnDefault As Boolean, scSmsConnection As SqlClient.SqlConnection, Optional stSmsTransaction As SqlClient.SqlTransaction = Nothing) As Boolean
		Dim blnReturn As Boolean
		If m_dicSmsConfig.ContainsKey(strConfigName) = True Then
			blnReturn = Boolean.Parse(m_dicSmsConfig.Item(strConfigName))
		Else
			blnReturn = blnDefault
			m_dicSmsConfig.Add(strConfigName, blnDefault)
			Dim cCustomizationConfig As New DbSmsConfig With {.fldConfigKey = strConfigName, .fldConfigValue = blnReturn}
			cCustomizationConfig.Save(scSmsConnection, stSmsTransaction)
		End If
		Return blnReturn
	End Function
	''' <summary>
	''' Same cache-or-save rule as GetConfigBoolean; Integer.Parse throws on a stored value that is
	''' not a whole number, such as "12.5".
	''' </summary>
	Private Function GetConfigInteger(strConfigName As String, intDefault As Integer, scSmsConnection As SqlClient.SqlConnection, Optional stSmsTransaction As SqlClient.SqlTransaction = Nothing) As Integer
		Dim intReturn As Integer
		If m_dicSmsConfig.ContainsKey(strConfigName) = True Then
			intReturn = Integer.Parse(m_dicSmsConfig.Item(strConfigName))
		Else
			intReturn = intDefault
			m_dicSmsConfig.Add(strConfigName, intDefault)
			Dim cCustomizationConfig As New DbSmsConfig With {.fldConfigKey = strConfigName, .fldConfigValue = intReturn}
			cCustomizationConfig.Save(scSmsConnection, stSmsTransaction)
		End If
		Return intReturn
	End Function
	''' <summary>
	''' Same cache-or-save rule without parsing, so stored text is returned as it is.
	''' </summary>
	Private Function GetConfigString(strConfigName As String, strDefault As String, scSmsConnection As SqlClient.SqlConnection, Optional stSmsTransaction As SqlClient.SqlTransaction = Nothing) As String
		Dim strReturn As String
		If m_dicSmsConfig.ContainsKey(strConfigName) = True Then
			strReturn = m_dicSmsConfig.Item(strConfigName)
		Else
			strReturn = strDefault
			m_dicSmsConfig.Add(strConfigName, strReturn)
			Dim cCustomizationConfig As New DbSmsConfig With {.fldConfigKey = strConfigName, .fldConfigValue = strReturn}
			cCustomizationConfig.Save(scSmsConnection, stSmsTransaction)
		End If
		Return strReturn
	End Function
	''' <summary>
	''' Returns (found in SMS, found in IXRORIO). IXRORIO is looked up only after SMS succeeds, so a missing
	''' SMS product gives (False, False). The IXRORIO lookup keeps its default, so inactive IXRORIO rows
	''' count as found.
	''' </summary>
	Public Function IxrorioSmsProductIDExists(intSmsProductID As Integer) As (Boolean, Boolean)
		Dim sp As DbSmsProduct
		Dim spp As DbIxrorioProduct = Nothing
		' With IgnoreInactiveProducts True, an inactive SMS product reports (False, False).
		sp = m_prResolver.GetSmsProductByID(intSmsProductID, IgnoreInactiveProducts)
		If sp Is Nothing = False Then
			spp = m_prResolver.GetIxrorioProduct(sp.ProductPLUCode)
		End If
		Return (sp Is Nothing = False, spp Is Nothing = False)
	End Function
	''' <summary>
	''' True only when the company list loaded at construction holds this ID.
	''' </summary>
	Public Function SmsCompanyExists(intSmsCompanyID As Integer) As Boolean
		Return GetSmsCompany(intSmsCompanyID) Is Nothing = False
	End Function
	''' <summary>
	''' Delegates with the current IgnoreInactiveProducts; the resolver may rewrite the order's
	''' items in place.
	''' </summary>
	Public Function ResolveProducts(soOrder As Data.SMSOrder) As List(Of Data.SMSOrderFailedItem)
		Return m_prResolver.ResolveProducts(soOrder, IgnoreInactiveProducts)
	End Function
	''' <summary>
	''' Steps run in this order: tier price, special or exception, rebate markup, customization,
	''' retail-ready cost, zero fallback. Each later step replaces the earlier result when it
	''' applies. Throws ArgumentException when the company, SMS product or IXRORIO product is not found.
	''' </summary>
	Public Function PriceItem(intSmsCompanyID As Integer, intSmsProductID As Integer, dNow As Date) As Decimal
		'SMS Company
		Dim sc As DbSmsCompany = GetSmsCompany(intSmsCompanyID)
		If sc Is Nothing Then Throw New ArgumentException($"Company ID {intSmsCompanyID} not found in SMS")
		'SMS Product
		Dim sp As DbSmsProduct = m_prResolver.GetSmsProductByID(intSmsProductID, IgnoreInactiveProducts)
		If sp Is Nothing Then Throw New ArgumentException($"Product ID {intSmsProductID} not found in SMS")
		'IXRORIO Product
		Dim pp As DbIxrorioProduct = m_prResolver.GetIxrorioProduct(sp.ProductPLUCode, IgnoreInactiveProducts)
		' The IXRORIO product is looked up with the same flag, and later only its retail cost is
		' used, in the retail-ready step.
		If pp Is Nothing Then Throw New ArgumentException($"Product code '{sp.ProductPLUCode}' not found in IXRORIO")
		'SMS Exception
		Dim spe As DbSmsProductException = GetSmsException(intSmsCompanyID, intSmsProductID, dNow)
		'IXRORIO Special
		Dim dblPrice, dblExceptionPrice As Decimal
		' Tier price: level 0 uses the base ProductPrice, and any other level indexes
		' ProductPricingLevel, e.g. level 3 reads ProductPricingLevel(3).
		If sc.CompanyPricingLevel = 0 Then
			dblPrice = sp.ProductPrice 'number as price
		Else
			dblPrice = sp.ProductPricingLevel(sc.CompanyPricingLevel) 'other number as price (1 - 10)
		End If
		' The two branches differ only in the special's date: dNow when the checkout-date setting
		' is on, otherwise the current clock, while the exception always uses dNow. A priced
		' special competes with an exception and the lower wins, ties going to the special; e.g.
		' special 8.50 against exception 9.00 gives 8.50. With no priced special an exception
		' replaces the tier price, and with neither the tier price stands.
		If m_blnSpecialsCheckoutDate Then
			'Check for special applying
			Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, dNow)
			If pps Is Nothing = False Then
				If pps.ProductRetailSpecialPrice Is Nothing = False Then
					If spe Is Nothing = False Then 'exception price applies
						dblExceptionPrice = spe.ExceptionPrice
						'Compare special price to exception price, and take the best
						If dblExceptionPrice < pps.ProductRetailSpecialPrice.Value Then
							dblPrice = spe.ExceptionPrice
						Else
							dblPrice = pps.ProductRetailSpecialPrice.Value
						End If
					Else
						dblPrice = pps.ProductRetailSpecialPrice.Value
					End If
				Else 'special price is null
					If spe Is Nothing = False Then
						dblPrice = spe.ExceptionPrice
					End If
				End If
			Else
				If spe Is Nothing = False Then
					dblPrice = spe.ExceptionPrice
				End If
			End If
		Else
			Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, Date.Now)
			If pps Is Nothing = False Then
				If pps.ProductRetailSpecialPrice Is Nothing = False Then
					If spe Is Nothing = False Then 'exception price applies
						dblExceptionPrice = spe.ExceptionPrice
						'Compare special price to exception price, and take the best
						If dblExceptionPrice < pps.ProductRetailSpecialPrice.Value Then
							dblPrice = spe.ExceptionPrice
						Else
							dblPrice = pps.ProductRetailSpecialPrice.Value
						End If
					Else
						dblPrice = pps.ProductRetailSpecialPrice.Value
					End If
				Else 'special price is null
					If spe Is Nothing = False Then
						dblPrice = spe.ExceptionPrice
					End If
				End If
			Else
				If spe Is Nothing = False Then
					dblPrice = spe.ExceptionPrice
				End If
			End If
		End If
		Dim dblReturn As Decimal = dblPrice
		'SMS company rebate markup
		If sc.CompanyRebate Is Nothing = False Then
			If sc.CompanyRebate > 0 Then
				dblReturn = (dblPrice * (100 / (100 - sc.CompanyRebate.Value)))
			ElseIf sc.CompanyRebate < 0 Then
				dblReturn = (dblPrice * ((sc.CompanyRebate.Value / 100) + 1))
			End If
		End If
		'Pricing customization
		If m_strCustomization = "GARRAVEX" Then
			'Customer-specific pricing customization (taxes and fees to be added back)
			If sc.GroupID Is Nothing = False Then
				If sc.GroupID.Value = 20 Then 'VIP account group
					If String.IsNullOrEmpty(sp.ProductCustomText5) = False Then
						Dim decFees As Decimal
						If Decimal.TryParse(sp.ProductCustomText5, decFees) = True Then
							' Starts again from the pre-rebate price, so it replaces the rebate
							' result rather than adding to it: price 100, text 5 and rebate 20
							' give (100 + 5) / 0.8 = 131.25. A null rebate counts as 0, and text
							' that does not parse as a Decimal leaves the rebate result.
							dblReturn = ((dblPrice + decFees) / (1 - (sc.CompanyRebate.GetValueOrDefault() / 100)))
						End If
					End If
				End If
			End If
		End If
		'Retail Ready Level
		If m_blnRetailReadyEnable = True Then
			' Retail-ready replaces the price with a cost figure. With specials-only on, only a
			' matching special's non-null cost is used, dated by dNow or the clock according to
			' the retail-ready checkout-date setting; otherwise the earlier result stands.
			If m_blnRetailReadySpecialsOnly = True Then
				If m_blnRetailReadySpecialsCheckoutDate = True Then
					'Check for special applying
					Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, dNow)
					If pps Is Nothing = False Then
						If pps.fldProductRetailSpecialCost Is Nothing = False Then
							dblReturn = pps.fldProductRetailSpecialCost.Value
						End If
					End If
				Else
					'Check for special applying
					Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, Date.Now)
					If pps Is Nothing = False Then
						If pps.fldProductRetailSpecialCost Is Nothing = False Then
							dblReturn = pps.fldProductRetailSpecialCost.Value
						End If
					End If
				End If
			Else
				'Check for company retail readiness level (1-10)
				Dim ppr As DbIxrorioProductRetail = GetIxrorioRetail(intSmsCompanyID)
				If ppr Is Nothing = False Then
					' A company retail level of 1 to 10 uses the product's retail cost only when
					' that level's fldPriceRetail entry is non-null, and level 0 uses the retail
					' cost whenever it is set. Any other level, or no retail row for the company,
					' leaves the price.
					If ppr.fldProductRetailLevel >= 1 AndAlso ppr.fldProductRetailLevel <= 10 Then
						If pp.fldPriceRetailCost Is Nothing = False Then
							If pp.fldPriceRetail(ppr.fldProductRetailLevel) Is Nothing = False Then
								dblReturn = pp.fldPriceRetailCost.Value
							End If
						End If
					ElseIf ppr.fldProductRetailLevel = 0 Then
						If pp.fldPriceRetailCost Is Nothing = False Then
							dblReturn = pp.fldPriceRetailCost.Value
						End If
					End If
				End If
				' Runs whether or not the retail-level step applied, so a matching special with a
				' cost overrides it.
				If m_blnRetailReadySpecialsCheckoutDate = True Then
					'Check for special applying
					Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, dNow)
					If pps Is Nothing = False Then
						If pps.fldProductRetailSpecialCost Is Nothing = False Then
							dblReturn = pps.fldProductRetailSpecialCost.Value
						End If
					End If
				Else
					'Check for special applying
					Dim pps As DbIxrorioProductRetailSpecial = GetIxrorioSpecial(intSmsCompanyID, sp.ProductPLUCode, Date.Now)
					If pps Is Nothing = False Then
						If pps.fldProductRetailSpecialCost Is Nothing = False Then
							dblReturn = pps.fldProductRetailSpecialCost.Value
						End If
					End If
				End If
			End If
		End If
		'prevent zero-price out scenarios
		'i.e. if product has to come off of a special, manual, etc
		'but nothing is entered to set a non-zero price
		'this handles the order of operations so replacing product will not throw errors
		If dblReturn = 0 AndAlso sp.ProductPrice > 0 Then
			dblReturn = sp.ProductPrice
		End If
		Return dblReturn
	End Function
	Friend Function GetSmsProduct(intSmsProductID As Integer) As DbSmsProduct
		Return m_prResolver.GetSmsProductByID(intSmsProductID, IgnoreInactiveProducts)
	End Function
	Friend Function GetIxrorioSpecial(intSmsCompanyID As Integer, strProductPLU As String, dNow As Date) As DbIxrorioProductRetailSpecial
		' First special in load order for this company and PLU that either ignores dates or has
		' dNow inside its window, start inclusive and end exclusive. When several match, list
		' order decides, and Nothing means no special.
		Return m_lstIxrorioSpecials.Where(Function(pprs)
										  Return pprs.fldProductRetailSpecialCompanyID = intSmsCompanyID _
										  AndAlso pprs.fldProductCode = strProductPLU _
										  AndAlso (pprs.fldProductRetailSpecialDateDependent = False OrElse (dNow >= pprs.fldProductRetailSpecialStartDate AndAlso dNow < pprs.fldProductRetailSpecialEndDate))
									  End Function).FirstOrDefault
	End Function
	Friend Function GetSmsException(intSmsCompanyID As Integer, intSmsProductID As Integer, dNow As Date) As DbSmsProductException
		' Same date window and first-match rule as GetIxrorioSpecial.
		Return m_lstSmsExceptions.Where(Function(dspe)
											Return dspe.CompanyID = intSmsCompanyID _
											AndAlso dspe.ProductID = intSmsProductID _
											AndAlso (dspe.ExceptionDateRequired = False OrElse (dNow >= dspe.ExceptionStartDate AndAlso dNow < dspe.ExceptionEndDate))
										End Function).FirstOrDefault
	End Function
	''' <summary>
	''' Nothing for an unknown ID, which PriceItem turns into an ArgumentException and
	''' SmsCompanyExists into False.
	''' </summary>
	Friend Function GetSmsCompany(intSmsCompanyID As Integer) As DbSmsCompany
		Return m_lstSmsCompanies.Where(Function(sc) sc.CompanyID = intSmsCompanyID).FirstOrDefault
	End Function
	''' <summary>
	''' First retail row for the company; Nothing skips the retail-level part of PriceItem.
	''' </summary>
	Friend Function GetIxrorioRetail(intSmsCompanyID As Integer) As DbIxrorioProductRetail
		Return m_lstIxrorioRetails.Where(Function(ppr) ppr.fldProductRetailCompanyID = intSmsCompanyID).FirstOrDefault
	End Function
End Class
